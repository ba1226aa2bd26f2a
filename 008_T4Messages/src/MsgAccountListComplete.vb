''' <summary>
''' Carries only a UserID, written as one length-prefixed BinaryWriter string. ParseMessageBytes
''' reads that string only when MessageVersion is above 1; a version 1 payload is ignored and UserID
''' stays empty. BuildMessageXML puts the same value on a single element.
''' </summary>
<Obsolete("This class not needed when 4.0.10 is minimum version.", False)> _
Public Class MsgAccountListComplete
    Inherits Message
    '- constants ------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Int16 = 2

    '- properties -----------------------------------------
    Public UserID As String                      'id of user requesting the complete list


    '- construction / destruction -------------------------
    Public Sub New()
        'compose the message
        MyBase.New(MessageType.AccountListComplete, MessageCategory.Account, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        'parse the data 
        MyBase.New(MessageType.AccountListComplete, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    '- message maintenance --------------------------------
    Protected Overrides Sub InitMessageData()
        UserID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBW As IO.BinaryWriter

        loMS = New IO.MemoryStream
        loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

        ' The whole payload is this one string, so "AB" becomes the three bytes 02 41 42: a length
        ' of 2 followed by the UTF-8 characters.
        loBW.Write(IfNull(UserID, ""))

        Return loMS.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBR As IO.BinaryReader


        '- parse the data --------------------------------
        loMS = New IO.MemoryStream(pbData)
        loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

        ' For version 1 nothing is read from pbData, and UserID is left empty as InitMessageData
        ' sets it.
        If MessageVersion > 1 Then
            UserID = loBR.ReadString
        Else
            UserID = ""
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        '- local data ----------------------------------
        Dim loXMLDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode

        loRoot = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "UserID", UserID)

        Return loRoot.OuterXml
    End Function


End Class
