' Carries a request ID and a list of file entries, and converts them to bytes, back from bytes,
' and to XML. Each entry holds a path, a file name, an alternate name, an importance flag and two
' zip-file names. Callers fill the list through Add and read it through the indexer, Count or For
' Each. ParseMessageBytes replaces the whole list with the entries it decodes. BuildMessageBytes
' and ParseMessageBytes must keep the same field order. This class has no reader for the XML form.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text

Public Class MsgRDGetFile
  Inherits Message
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Upper-cased when decoded from bytes but written exactly as given, so a mixed-case value comes
  ''' back changed after a round trip.
  ''' </summary>
  Public RequestID As String

  ''' <summary>
  ''' Holds only File objects, because Add and ParseMessageBytes are the only code that fills it;
  ''' the indexer's DirectCast depends on this.
  ''' </summary>
  Dim moCol As ArrayList

  'Empty constructor sets message type and current message version
  Public Sub New()
    MyBase.New(MessageType.RDGetFile, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(MessageType.RDGetFile, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub 'New

  Protected Overrides Sub InitMessageData()
    RequestID = ""
    moCol = New ArrayList
  End Sub

  ''' <summary>
  ''' Entries are appended in call order, and that order is kept in both the byte form and the XML.
  ''' </summary>
  Public Sub Add(psPath As String, psFile As String, psAltFile As String, pbImportant As Boolean, psZipFile As String, psAltZipFile As String)
    moCol.Add(New File(psPath, psFile, psAltFile, pbImportant, psZipFile, psAltZipFile))
  End Sub

  Public Class File
    Public ReadOnly Path As String
    Public ReadOnly Filename As String
    Public ReadOnly AltFilename As String
    Public ReadOnly Important As Boolean
    Public ReadOnly ZipFile As String
    Public ReadOnly AltZipFile As String

    ''' <summary>
    ''' Friend, so code outside this assembly can create entries only through Add or by parsing.
    ''' </summary>
    Friend Sub New(psPath As String, psFilename As String, psAltFilename As String, pbImportant As Boolean, psZipFile As String, psAltZipFile As String)
      Path = psPath
      Filename = psFilename
      AltFilename = psAltFilename
      Important = pbImportant
      ZipFile = psZipFile
      AltZipFile = psAltZipFile
    End Sub
  End Class

  ''' <summary>
  ''' Zero-based; an index outside 0 to Count - 1 raises the ArrayList's
  ''' ArgumentOutOfRangeException.
  ''' </summary>
  Default Public ReadOnly Property Item(index As Int32) As File
    Get
      Return DirectCast(moCol.Item(index), File)
    End Get
  End Property

  Public ReadOnly Property Count() As Int32
    Get
      Return moCol.Count()
    End Get
  End Property

  ''' <summary>
  ''' Lets For Each run over the message itself; the enumerator yields Object, so each item needs a
  ''' cast to File.
  ''' </summary>
  Public Function GetEnumerator() As System.Collections.IEnumerator
    Return moCol.GetEnumerator
  End Function

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMemStream As New MemoryStream
    Dim oBinaryWriter As New BinaryWriter(oMemStream, Encoding.UTF8)

    'Add data to the byte array
    WriteShortString(oBinaryWriter, RequestID)
    ' A four-byte Int32 count, written before the entries so the reader knows how many six-field
    ' groups follow; with two entries this writes 2 and then twelve fields.
    oBinaryWriter.Write(moCol.Count)

    For Each f As File In moCol
      WriteShortString(oBinaryWriter, f.Path)
      WriteShortString(oBinaryWriter, f.Filename)
      WriteShortString(oBinaryWriter, f.AltFilename)
      WriteBoolean(oBinaryWriter, f.Important)
      WriteShortString(oBinaryWriter, f.ZipFile)
      WriteShortString(oBinaryWriter, f.AltZipFile)
    Next

    Return oMemStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim oMemStream As New MemoryStream(pbData)
    Dim oBinReader As New BinaryReader(oMemStream, Encoding.UTF8)
    moCol = New ArrayList
    Dim bImportant As Boolean, iCount As Integer
    ' Fields must be read in exactly the order BuildMessageBytes wrote them: request ID, count,
    ' then Path, Filename, AltFilename, Important, ZipFile and AltZipFile for each entry.
    RequestID = UCase(ReadShortString(oBinReader))
    iCount = oBinReader.ReadInt32()

    ' A count of zero or less means this loop never runs, which leaves the list empty.
    For i = 0 To iCount - 1
      Dim sPath As String = ReadShortString(oBinReader)
      Dim sFile As String = ReadShortString(oBinReader)
      Dim sAltFile As String = ReadShortString(oBinReader)
      bImportant = ReadBoolean(oBinReader)
      Dim sZipFile As String = ReadShortString(oBinReader)
      Dim sAltZipFile As String = ReadShortString(oBinReader)
      moCol.Add(New File(sPath, sFile, sAltFile, bImportant, sZipFile, sAltZipFile))
    Next
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oNewDoc As New System.Xml.XmlDocument
    ' The root element is named after MessageType's string form, and each entry becomes a child
    ' File element with one attribute per field.
    Dim oNewNode As System.Xml.XmlNode = oNewDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    oNewDoc.AppendChild(oNewNode)

    XMLUtil.SaveAttribute(oNewNode, "RequestID", RequestID)
    XMLUtil.SaveAttribute(oNewNode, "Count", moCol.Count.ToString)

    For Each f As File In moCol
      Dim oNode As System.Xml.XmlNode = oNewDoc.CreateNode(Xml.XmlNodeType.Element, "File", "")
      oNewNode.AppendChild(oNode)
      XMLUtil.SaveAttribute(oNode, "Path", f.Path)
      XMLUtil.SaveAttribute(oNode, "Filename", f.Filename)
      XMLUtil.SaveAttribute(oNode, "AltFilename", f.AltFilename)
      XMLUtil.SaveAttribute(oNode, "Important", f.Important.ToString)
      XMLUtil.SaveAttribute(oNode, "ZipFile", f.ZipFile)
      XMLUtil.SaveAttribute(oNode, "AltZipFile", f.AltZipFile)
    Next

    Return oNewNode.OuterXml
  End Function
End Class
