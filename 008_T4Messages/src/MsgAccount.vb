' Defines two account-level messages, a lock request and its result, that share the same
' three-field body: an account identifier, a boolean flag and a lock identifier. Each class turns
' its public fields into a binary body in BuildMessageBytes, restores them in ParseMessageBytes,
' and renders them as one XML element in BuildMessageXML. The order one method writes must be the
' order the other reads. The two identifiers come back upper-cased after parsing.
Imports System.IO

Public Class MsgAccountLock
  Inherits Message

  ''' <summary>
  ''' Version this class writes. The receiving constructor passes it to the base together with the
  ''' version that arrived with the data.
  ''' </summary>
  Private Const mciMessageVersion As Int16 = 1

  Public AccountID As String
  Public Lock As Boolean
  Public LockID As String


  Public Sub New()
    MyBase.New(MessageType.AccountLock, MessageCategory.Account, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Used for received messages. It pairs the incoming piMessageVersion and raw pbData with this
  ''' class's own version when calling the base.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.AccountLock, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Only the strings are reset here. Lock is not touched, so a fresh instance starts with the
  ''' Boolean default of False.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    AccountID = ""
    LockID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As MemoryStream = New MemoryStream
    Dim loBinWriter As BinaryWriter = New BinaryWriter(loStream, System.Text.Encoding.UTF8)

    ' BinaryWriter writes each string as a 7-bit length prefix followed by UTF-8 bytes, and writes
    ' a Boolean as one byte. For AccountID "AB", Lock True and LockID "", the body is 02 41 42 01
    ' 00, five bytes. A Nothing string goes through Message.IfNull with "" as the fallback before
    ' it is written.
    loBinWriter.Write(Message.IfNull(AccountID, ""))
    loBinWriter.Write(Lock)
    loBinWriter.Write(Message.IfNull(LockID, ""))
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loStream As MemoryStream = New MemoryStream(pbData)
    Dim loBinaryReader As BinaryReader = New BinaryReader(loStream, System.Text.Encoding.UTF8)

    ' Reads in the same order BuildMessageBytes writes. Because of UCase, an ID sent as "ab12" is
    ' held as "AB12", so build-then-parse does not keep the original casing.
    AccountID = UCase(loBinaryReader.ReadString)
    Lock = loBinaryReader.ReadBoolean
    LockID = UCase(loBinaryReader.ReadString)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXmlDoc As Xml.XmlDocument = New Xml.XmlDocument()
    Dim loXmlNode As Xml.XmlNode = loXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    loXmlDoc.AppendChild(loXmlNode)

    XMLUtil.SaveAttribute(loXmlNode, "AccountID", AccountID)
    XMLUtil.SaveAttribute(loXmlNode, "Lock", Lock.ToString)
    XMLUtil.SaveAttribute(loXmlNode, "LockID", LockID)

    Return XMLUtil.FormatXML(loXmlNode.OuterXml)
  End Function
End Class

'--------------------------------------------------------------------------------------
' MessageType.AccountLockResult
'--------------------------------------------------------------------------------------
Public Class MsgAccountLockResult
  Inherits Message

  Private Const mciMessageVersion As Int16 = 1

  Public AccountID As String
  Public Locked As Boolean
  Public LockID As String

  Public Sub New()
    MyBase.New(MessageType.AccountLockResult, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.AccountLockResult, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    AccountID = ""
    LockID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As MemoryStream = New MemoryStream
    Dim loBinWriter As BinaryWriter = New BinaryWriter(loStream, System.Text.Encoding.UTF8)

    loBinWriter.Write(Message.IfNull(AccountID, ""))
    loBinWriter.Write(Locked)
    loBinWriter.Write(Message.IfNull(LockID, ""))
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loStream As MemoryStream = New MemoryStream(pbData)
    Dim loBinaryReader As BinaryReader = New BinaryReader(loStream, System.Text.Encoding.UTF8)

    ' Same wire layout as the lock request, with Locked in the flag position. The two classes
    ' differ only in MessageType and in the XML attribute name for the flag.
    AccountID = UCase(loBinaryReader.ReadString)
    Locked = loBinaryReader.ReadBoolean
    LockID = UCase(loBinaryReader.ReadString)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXmlDoc As Xml.XmlDocument = New Xml.XmlDocument()
    Dim loXmlNode As Xml.XmlNode = loXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    loXmlDoc.AppendChild(loXmlNode)

    XMLUtil.SaveAttribute(loXmlNode, "AccountID", AccountID)
    XMLUtil.SaveAttribute(loXmlNode, "Locked", Locked.ToString)
    XMLUtil.SaveAttribute(loXmlNode, "LockID", LockID)

    Return XMLUtil.FormatXML(loXmlNode.OuterXml)
  End Function

End Class
