''' <summary>
''' Carries an AccountID and a Boolean Load flag that defaults to True. The binary layout is
''' AccountID, then an empty string slot, then the flag as one byte. ParseMessageBytes reads the
''' slot and throws it away, so both sides must keep the slot to stay aligned.
''' </summary>
Public Class MsgAccountLoad
    Inherits Message
    '- constants ------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Int16 = 1

    '- properties -----------------------------------------
    Public AccountID As String
    Public Load As Boolean

    '- construction / destruction -------------------------
    Public Sub New()
        'compose the message
        MyBase.New(MessageType.AccountLoad, MessageCategory.Account, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        'parse the data 
        MyBase.New(MessageType.AccountLoad, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    '- message maintenance --------------------------------
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        Load = True
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBW As IO.BinaryWriter

        loMS = New IO.MemoryStream
        loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

        loBW.Write(IfNull(AccountID, ""))
        ' This is always an empty string, a single zero length byte, and it holds the position the
        ' reader expects before the flag.
        loBW.Write("")
        ' BinaryWriter writes a Boolean as one byte: 1 for True, 0 for False.
        loBW.Write(Load)
        Return loMS.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBR As IO.BinaryReader

        '- parse the data --------------------------------
        loMS = New IO.MemoryStream(pbData)
        loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

        ' Because of the upper-casing, the receiver's AccountID may differ in case from what the
        ' sender set.
        AccountID = UCase(loBR.ReadString)
        ' The slot's value is discarded; without this read, ReadBoolean would take the slot's zero
        ' length byte as the flag and yield False.
        loBR.ReadString()
        Load = loBR.ReadBoolean

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        '- local data ----------------------------------
        Dim loXMLDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode

        loRoot = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "AccountID", AccountID)
        ' The empty slot has no counterpart in the XML; only the two real fields appear.
        XMLUtil.SaveAttribute(loRoot, "Load", Load.ToString)
        Return loRoot.OuterXml
    End Function


End Class
