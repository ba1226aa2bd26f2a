''' <summary>
''' Pairs an AccountID with a Name string. Both are written as length-prefixed UTF-8 strings in that
''' order and read back the same way, with AccountID upper-cased on receipt. BuildMessageXML shows
''' them as two attributes.
''' </summary>
Public Class MsgAccountName
    Inherits Message
    '- constants ------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Int16 = 1

    '- properties -----------------------------------------
    Public AccountID As String
    Public Name As String

    '- construction / destruction -------------------------
    Public Sub New()
        'compose the message
        MyBase.New(MessageType.AccountName, MessageCategory.Account, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        'parse the data 
        MyBase.New(MessageType.AccountName, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    '- message maintenance --------------------------------
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        Name = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBW As IO.BinaryWriter

        loMS = New IO.MemoryStream
        loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

        ' The order AccountID then Name must match ParseMessageBytes; if only one side were
        ' swapped, the name would land in AccountID.
        loBW.Write(IfNull(AccountID, ""))
        loBW.Write(IfNull(Name, ""))
        Return loMS.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBR As IO.BinaryReader

        '- parse the data --------------------------------
        loMS = New IO.MemoryStream(pbData)
        loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

        ' Only the ID is upper-cased, so an account "ab" named "Main" arrives as "AB" and "Main".
        AccountID = UCase(loBR.ReadString)
        ' Name is the last field read; any bytes after it are left unread.
        Name = loBR.ReadString

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        '- local data ----------------------------------
        Dim loXMLDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode

        loRoot = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "AccountID", AccountID)
        XMLUtil.SaveAttribute(loRoot, "Name", Name)

        Return loRoot.OuterXml
    End Function

End Class
