' Carries a list of ResourceManager.MissingResource entries, each with a culture, source, resource
' name and value, as a Misc-category message. InitMessageData starts with an empty list.
' BuildMessageBytes writes a 32-bit count followed by each entry's four strings, and
' ParseMessageBytes reads that layout back into a new list. BuildMessageXML makes one Resource
' child element per entry. Builder and parser must keep the same field order and the same write
' and read method for each field.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports T4.Messages.MessageType

''' <summary>
''' MissingResource
''' Initiator:Client
''' Security Token:Not Required
''' </summary>
Public Class MsgMissingResource : Inherits Message

#Region " Private Constants "

    Private Const mciMessageVersion As Short = 1

#End Region

#Region " Private Members "

    Public Resources As List(Of ResourceManager.MissingResource)

#End Region

#Region " Constructors "

    Public Sub New()
        ' MissingResource here is the MessageType member, reachable without qualification through
        ' the Imports of MessageType.
        MyBase.New(MissingResource, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, _
     ByVal pbData() As Byte)
        MyBase.New(MissingResource, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, _
         False)
    End Sub

#End Region

#Region " Overridable Methods "

    Protected Overrides Sub InitMessageData()
        Resources = New List(Of ResourceManager.MissingResource)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As New MemoryStream
        Dim loBinaryWriter As New BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

        ' Resources.Count is an Integer, so this writes four bytes that ParseMessageBytes reads
        ' back with ReadInt32; an empty list sends only this count of 0.
        loBinaryWriter.Write(Resources.Count)

        For Each loResource As ResourceManager.MissingResource In Resources
            WriteShortString(loBinaryWriter, loResource.Culture)
            WriteString(loBinaryWriter, loResource.Source)
            WriteString(loBinaryWriter, loResource.ResName)
            ' ResValue goes through BinaryWriter.Write(String), a length-prefixed UTF-8 string, so
            ' the parser must use BinaryReader.ReadString for it, not the ReadString helper used
            ' for Source and ResName; a Nothing value throws here.
            loBinaryWriter.Write(loResource.ResValue)
        Next

        Return loMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As New MemoryStream(pbData)
        Dim loBinaryReader As New BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

        ' The list is replaced, not appended to, so parsing into a message that already holds
        ' entries leaves only the parsed ones.
        Resources = New List(Of ResourceManager.MissingResource)
        Dim liCount As Integer = loBinaryReader.ReadInt32()
        For i As Integer = 0 To liCount - 1
            Dim lsCulture As String = ReadShortString(loBinaryReader)
            Dim lsSource As String = ReadString(loBinaryReader)
            Dim lsResName As String = ReadString(loBinaryReader)
            Dim lsResValue As String = loBinaryReader.ReadString()
            Resources.Add(New ResourceManager.MissingResource(lsCulture, lsSource, lsResName, lsResValue))
        Next
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXmlDocument As New XmlDocument
        Dim loXmlNode As XmlNode = _
         loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loXmlNode)

        For Each loResource As ResourceManager.MissingResource In Resources
            Dim loXmlResourceNode As XmlNode = loXmlDocument.CreateNode(XmlNodeType.Element, "Resource", "")
            loXmlNode.AppendChild(loXmlResourceNode)
            XMLUtil.SaveAttribute(loXmlResourceNode, "Culture", loResource.Culture)
            XMLUtil.SaveAttribute(loXmlResourceNode, "Source", loResource.Source)
            XMLUtil.SaveAttribute(loXmlResourceNode, "ResName", loResource.ResName)
            XMLUtil.SaveAttribute(loXmlResourceNode, "ResValue", loResource.ResValue)
        Next

        Return loXmlNode.OuterXml

    End Function

#End Region

End Class
