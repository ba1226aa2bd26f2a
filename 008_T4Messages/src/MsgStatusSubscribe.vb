''' <summary>
''' Carries one flag. The body is a single byte from BinaryWriter.Write(Boolean), with no
''' version-gated fields.
''' </summary>
Public Class MsgStatusSubscribe
    Inherits Message
    Const mciMessageVersion As Short = 1

#Region "Member vars"
    Public Subscribe As Boolean
#End Region

#Region "Constructors"
    '''<summary>
    ''' Initializes new instnace of the class
    '''</summary>
    Sub New()
        MyBase.New(MessageType.StatusSubscribe, MessageCategory.Misc, mciMessageVersion)
    End Sub

    '''<summary>
    ''' Initializes new instnace of the class and populates fields
    '''</summary>
    '''<param name="piMessageVersion">Message version from incoming message </param>
    '''<param name="pbData">encoded incoming binary message data </param>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.StatusSubscribe, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' Nothing to reset here, so Subscribe is left as it is.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        'Create memory stream and binary writer
        Dim oMemStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)

        'Write the data to the stream
        oWriter.Write(Subscribe)
        Return oMemStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Create memory stream and binary reader
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)
        ' Any nonzero byte reads as True. An empty body throws EndOfStreamException.
        Subscribe = oReader.ReadBoolean
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oXMLNode As Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)

        XMLUtil.SaveAttribute(oXMLNode, "Subscribe", Subscribe.ToString)

        Return oXMLNode.OuterXml
    End Function
#End Region

End Class
