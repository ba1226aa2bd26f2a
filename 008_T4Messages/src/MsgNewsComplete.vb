' Message with no payload: it serializes to zero bytes, reads nothing from the bytes it is given,
' and renders as a bare element named after its type, so only its MessageType carries meaning.
Imports T4.Messages
Public Class MsgNewsComplete
    Inherits Message

    Private Const mciMessageVersion As Int16 = 1

#Region " Construction/Init "
    Public Sub New()
        MyBase.New(MessageType.NewsComplete, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.NewsComplete, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()

    End Sub
#End Region

#Region " Serialization "

    ''' <summary>
    ''' Returns an empty array, since no field is written.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMem As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMem, System.Text.Encoding.UTF8)

        Return oMem.ToArray
    End Function

    ''' <summary>
    ''' No fields are read, so any non-null payload, whatever its length, parses without error.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMem As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMem, System.Text.Encoding.UTF8)
    End Sub
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oElem As System.Xml.XmlNode
        Dim oAttr As System.Xml.XmlNode

        oElem = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oElem)

        Return oElem.OuterXml
    End Function

#End Region

End Class
