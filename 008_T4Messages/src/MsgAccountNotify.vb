''' <summary>
''' Carries a text notice for an account with two flags, AckRequired and Important. The fields are
''' written in the order AccountID, Text, AckRequired, Important. ParseMessageBytes reads Important
''' only for version 2 and above and sets it to False for older senders. AccountID is upper-cased on
''' receipt, while Text keeps its case.
''' </summary>
Public Class MsgAccountNotify
    Inherits Message
    '- constants ------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Int16 = 2

    '- properties -----------------------------------------
    Public AccountID As String
    Public Text As String
    Public AckRequired As Boolean
    Public Important As Boolean

    '- construction / destruction -------------------------
    Public Sub New()
        'compose the message
        MyBase.New(MessageType.AccountNotify, MessageCategory.Account, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        'parse the data 
        MyBase.New(MessageType.AccountNotify, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub


    '- message maintenance --------------------------------
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        Text = ""
        AckRequired = False
        Important = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBW As IO.BinaryWriter

        loMS = New IO.MemoryStream
        loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

        loBW.Write(IfNull(AccountID, ""))
        loBW.Write(IfNull(Text, ""))
        ' Each Boolean takes one byte, so the payload ends with two flag bytes after the two
        ' strings.
        loBW.Write(AckRequired)
        loBW.Write(Important)
        Return loMS.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBR As IO.BinaryReader

        '- parse the data --------------------------------
        loMS = New IO.MemoryStream(pbData)
        loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

        AccountID = UCase(loBR.ReadString)
        Text = loBR.ReadString
        AckRequired = loBR.ReadBoolean
        If MessageVersion > 1 Then
            ' A version 1 payload is read only up to AckRequired, and Important falls back to
            ' False, the same value InitMessageData gives it.
            Important = loBR.ReadBoolean
        Else
            Important = False
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        '- local data ----------------------------------
        Dim loXMLDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode

        loRoot = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "AccountID", AccountID)
        XMLUtil.SaveAttribute(loRoot, "Text", Text)
        XMLUtil.SaveAttribute(loRoot, "AckRequired", AckRequired.ToString)
        ' Important appears in the XML whatever version it was parsed from, as False when it was
        ' not read.
        XMLUtil.SaveAttribute(loRoot, "Important", Important.ToString)

        Return loRoot.OuterXml
    End Function

End Class
