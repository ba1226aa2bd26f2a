' Carries a request ID, a path, a file name, a zip-file name and the raw bytes of a file. It
' writes these in a binary layout and summarizes them as XML. The four strings go first as
' length-prefixed UTF-8, followed by an Int32 byte count and then the bytes themselves.
' ParseMessageBytes reads them back in the same order. The XML records only the data's length, not
' its contents.
Imports System.IO
Imports System.Text

Public Class MsgRDSaveFile
  Inherits Message
  Private Const mciMessageVersion As Short = 2
  Public RequestID As String
  Public Path As String
  Public File As String
  Public ZipFile As String
  Public FileData() As Byte

  Public Sub New()
    MyBase.New(MessageType.RDSaveFile, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(MessageType.RDSaveFile, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub 'New

  Protected Overrides Sub InitMessageData()
    RequestID = ""
    Path = ""
    File = ""
    ZipFile = ""
    FileData = Convert.FromBase64String("")
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMemStream As New MemoryStream
    Dim oBinaryWriter As New BinaryWriter(oMemStream, Encoding.UTF8)

    ' IfNull with an empty default is applied to each string because BinaryWriter.Write(String)
    ' throws ArgumentNullException for Nothing.
    oBinaryWriter.Write(IfNull(Me.RequestID, ""))
    oBinaryWriter.Write(IfNull(Me.Path, ""))
    oBinaryWriter.Write(IfNull(Me.File, ""))
    oBinaryWriter.Write(IfNull(Me.ZipFile, ""))
    ' The Int32 length tells the reader where the data ends; a 10-byte file writes 10 and then its
    ' ten bytes.
    oBinaryWriter.Write(FileData.Length)
    oBinaryWriter.Write(FileData)

    Return oMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim oMemStream As New MemoryStream(pbData)
    Dim oBinReader As New BinaryReader(oMemStream, Encoding.UTF8)
    ' Upper-cased on decode only, so a lower-case RequestID comes back changed.
    RequestID = UCase(oBinReader.ReadString())
    Path = oBinReader.ReadString()
    File = oBinReader.ReadString()
    ZipFile = oBinReader.ReadString()
    Dim iLen As Integer = oBinReader.ReadInt32()
    ' ReadBytes returns fewer than iLen bytes if the stream ends early, and it throws for a
    ' negative length.
    FileData = oBinReader.ReadBytes(iLen)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oNewDoc As New System.Xml.XmlDocument
    Dim oNewNode As System.Xml.XmlNode = oNewDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    oNewDoc.AppendChild(oNewNode)

    XMLUtil.SaveAttribute(oNewNode, "RequestID", RequestID)
    XMLUtil.SaveAttribute(oNewNode, "Path", Path)
    XMLUtil.SaveAttribute(oNewNode, "File", File)
    XMLUtil.SaveAttribute(oNewNode, "ZipFile", ZipFile)
    XMLUtil.SaveAttribute(oNewNode, "Length", FileData.Length.ToString)

    Return oNewNode.OuterXml
  End Function
End Class
