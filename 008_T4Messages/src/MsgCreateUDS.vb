''' <summary>
''' Carries a request with account, user and executing identifiers plus an embedded market-details
''' message, and serializes it in its version 2 layout while still parsing version 1 payloads. The
''' embedded message is framed as its type, version, byte length and raw bytes, so the parser can
''' rebuild it through GetMessageFromMessageType without knowing its layout. Version 2 fields are
''' appended after that frame, so the version 1 layout is an unchanged prefix of version 2.
''' </summary>
Public Class MsgCreateUDS
    Inherits Message

    'Persistent Message Data 
    Private Const mciMessageVersion As Short = 2
    Public RequestID As String
    Public AccountID As String
    Public UserID As String
    Public ExecutingGroupID As String
    Public ExecutingLoginID As String

    'end of original version

    Public ExchangeLoginID As String
    Public ExchangeLocation As String
    Public PrimaryUser As PrimaryUserType
    Public AppType As ApplicationType
    Public SessionID As String


    'Current Market Details
    Public Details As MsgMarketDetails

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CreateUDS, MessageCategory.Order, MsgCreateUDS.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CreateUDS, MessageCategory.Order, piMessageVersion, MsgCreateUDS.mciMessageVersion, pbData)
    End Sub

#End Region

    Protected Overrides Sub InitMessageData()
        ' A new upper-case GUID; the parser also upper-cases RequestID, so comparisons see one
        ' casing either way.
        RequestID = System.Guid.NewGuid.ToString.ToUpper
        AccountID = ""
        UserID = ""
        ExecutingGroupID = ""
        ExecutingLoginID = ""
        ExchangeLoginID = ""
        ExchangeLocation = ""
        SessionID = ""
        'Current Market Details
        Details = New MsgMarketDetails
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loDataStream As New IO.MemoryStream
        Dim loDataWriter As New IO.BinaryWriter(loDataStream, System.Text.Encoding.UTF8)

        Message.WriteShortString(loDataWriter, RequestID)
        Message.WriteShortString(loDataWriter, AccountID)
        Message.WriteShortString(loDataWriter, UserID)
        Message.WriteShortString(loDataWriter, ExecutingGroupID)
        Message.WriteShortString(loDataWriter, ExecutingLoginID)
        ' Framing for the embedded message: a 2-byte type, a 2-byte version and a 4-byte length
        ' written before the raw bytes. The length lets the reader take exactly that many bytes
        ' and then continue with the version 2 fields.
        loDataWriter.Write(CShort(Details.MessageType))
        loDataWriter.Write(Details.MessageVersion)
        loDataWriter.Write(Details.Bytes.Length)
        loDataWriter.Write(Details.Bytes)
        ' next 5 are new with version 2 
        Message.WriteShortString(loDataWriter, ExchangeLoginID)
        Message.WriteShortString(loDataWriter, ExchangeLocation)
        ' PrimaryUser and AppType each take one byte via WriteInt's Byte size, matching the Byte
        ' reads in ParseMessageBytes.
        WriteInt(loDataWriter, CInt(PrimaryUser), Message.IntSize.Byte)
        WriteInt(loDataWriter, CInt(AppType), Message.IntSize.Byte)
        Message.WriteShortString(loDataWriter, SessionID)

        Return loDataStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loDataStream As New IO.MemoryStream(pbData)
        Dim loDataReader As New IO.BinaryReader(loDataStream, System.Text.Encoding.UTF8)

        RequestID = Message.ReadShortString(loDataReader).ToUpper
        AccountID = Message.ReadShortString(loDataReader)
        UserID = Message.ReadShortString(loDataReader)
        ExecutingGroupID = Message.ReadShortString(loDataReader)
        ExecutingLoginID = Message.ReadShortString(loDataReader)

        ' Reads the frame in the order it was written: type, version, length, and then exactly
        ' that many bytes.
        Dim lsngMessageType As Short = loDataReader.ReadInt16
        Dim lintMessageVersion As Short = loDataReader.ReadInt16
        Dim lintByteCount As Integer = loDataReader.ReadInt32
        Dim lbytMessageData() As Byte = loDataReader.ReadBytes(lintByteCount)

        ' The inner message is rebuilt from its own type and version, so it can be of an older
        ' version than this outer message.
        Details = GetMessageFromMessageType(lsngMessageType, lintMessageVersion, lbytMessageData)

        ' A version 1 payload ends after the embedded message, so these fields are not read and
        ' keep whatever values they already had.
        If MessageVersion > 1 Then
            ExchangeLoginID = Message.ReadShortString(loDataReader)
            ExchangeLocation = Message.ReadShortString(loDataReader)
            PrimaryUser = CType(ReadInt(loDataReader, Message.IntSize.Byte), PrimaryUserType)
            AppType = CType(ReadInt(loDataReader, Message.IntSize.Byte), ApplicationType)
            ' SessionID is upper-cased on parse but written as given, so a lower-case value does
            ' not survive a round trip unchanged.
            SessionID = UCase(Message.ReadShortString(loDataReader))
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDocument.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, NameOf(RequestID), RequestID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(AccountID), AccountID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(UserID), UserID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(ExecutingGroupID), ExecutingGroupID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(ExecutingLoginID), ExecutingLoginID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(ExchangeLocation), ExchangeLocation)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(ExchangeLoginID), ExchangeLoginID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(PrimaryUser), PrimaryUser.ToString)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(AppType), AppType.ToString)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(SessionID), SessionID)
        ' Setting InnerXml replaces the element's children with the embedded message's XML while
        ' keeping the attributes saved above.
        oMsgNode.InnerXml = Details.ToXML
        Return oMsgNode.OuterXml
    End Function

End Class
