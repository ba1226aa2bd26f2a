''' <summary>
''' This class is used to send file data 
''' </summary>
Public Class MsgRDFile
    Inherits Message
    Const mciMessageVersion As Short = 1

#Region "Member vars"
    'used to link request and response 
    Public RequestID As String
    'full path of the file 
    Public File As String
    'error message 
    Public ErrorMsg As String
    'array containing file data 
    Public FileData() As Byte
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes new instnace of the class
    ''' </summary>
    Sub New()
        MyBase.New(MessageType.RDFile, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Initializes new instnace of the class and populates fields
    ''' </summary>
    ''' <param name="piMessageVersion">Message version from incoming message </param>
    ''' <param name="pbData">encoded incoming binary message data </param>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.RDFile, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' Resets all fields 
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.RequestID = ""
        Me.File = ""
        Me.ErrorMsg = ""
        ' FileData starts as a zero-length array rather than Nothing, because BuildMessageBytes
        ' and BuildMessageXML read its Length.
        Me.FileData = Convert.FromBase64String("")
    End Sub

    ''' <summary>
    ''' Encodes message data into BinaryWriter
    ''' </summary>
    ''' <returns> Byte array containing encoded message data</returns>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Create memory stream and binary writer
        Dim oMemStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)

        ' Write the data to the stream
        oWriter.Write(Message.IfNull(Me.RequestID))
        oWriter.Write(Message.IfNull(Me.File))
        oWriter.Write(Message.IfNull(Me.ErrorMsg))
        ' An Int32 length prefix, little-endian, then the raw bytes. A 3-byte file becomes 03 00
        ' 00 00 followed by its 3 bytes. FileData must not be Nothing, since its Length is read
        ' first.
        oWriter.Write(Me.FileData.Length)
        oWriter.Write(Me.FileData)
        Return oMemStream.ToArray
    End Function

    ''' <summary>
    ''' Parses message bytes into fields
    ''' </summary>
    ''' <param name="pbData">encoded incoming binary message data </param>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Create memory stream and binary reader
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)
        Dim liLen As Integer
        ' RequestID is upper-cased on read. Code matching a response to its request should compare
        ' IDs in upper case or without regard to case.
        Me.RequestID = UCase(oReader.ReadString)
        Me.File = oReader.ReadString
        Me.ErrorMsg = oReader.ReadString
        ' A negative length makes ReadBytes throw. A length past the end of the data yields a
        ' shorter array rather than an error.
        liLen = oReader.ReadInt32
        Me.FileData = oReader.ReadBytes(liLen)
    End Sub

    ''' <summary>
    ''' Encodes message data into XML structure
    ''' </summary>
    ''' <returns> XML Node containing encoded message data</returns>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oXMLNode As Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)

        XMLUtil.SaveAttribute(oXMLNode, "RequestID", Me.RequestID)
        XMLUtil.SaveAttribute(oXMLNode, "File", Me.File)
        XMLUtil.SaveAttribute(oXMLNode, "ErrorMsg", Me.ErrorMsg)
        ' Only the size of FileData goes into the XML, never its content.
        XMLUtil.SaveAttribute(oXMLNode, "Length", Me.FileData.Length.ToString)

        Return oXMLNode.OuterXml
    End Function
#End Region

End Class
