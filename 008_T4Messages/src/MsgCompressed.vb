' Wraps another message and stores its serialized bytes compressed through ZipUtil in 30000-byte
' chunks, restoring the inner message when those bytes are parsed back. Compress decides whether
' to wrap: it reads a size threshold once from configuration, wraps only messages larger than it,
' and turns a collection of several messages into a MessageArray first. BuildMessageBytes and
' ParseMessageBytes share one header and chunk layout, and both record the total compressed size
' in miCompressedLen for CompressedLength and the XML view.
Imports T4.Messages
Imports System
Imports System.IO
Imports System.Collections
Imports System.Xml
Imports System.IO.Compression
Imports System.Configuration

Public Class MsgCompressed
    Inherits Message

#Region " Message Data "
    Private Const mciMessageVersion As Int16 = 1

    ''' <summary>
    ''' The wrapped message; set by the wrapping constructor or rebuilt in ParseMessageBytes, since
    ''' InitMessageData leaves it alone.
    ''' </summary>
    Private moMessage As Message

    Public ReadOnly Property Message() As Message
        Get
            Return moMessage
        End Get
    End Property
#End Region

#Region " Construction/Init "
    <Obsolete("Use Compress Method instead")> _
    Public Sub New()
        MyBase.New(MessageType.Compressed, MessageCategory.None, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.Compressed, MessageCategory.None, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Takes the inner message's category and timestamp so the wrapper reports the same ones as the
    ''' message it carries.
    ''' </summary>
    Public Sub New(ByVal poMessage As Message)
        MyBase.New(MessageType.Compressed, poMessage.MessageCategory, mciMessageVersion)
        Me.moMessage = poMessage
        Me.moTagTimestamp = poMessage.moTagTimestamp
    End Sub
#End Region


    ''' <summary>
    ''' Sum of the compressed chunk sizes, 0 until bytes are built or parsed.
    ''' </summary>
    Private miCompressedLen As Integer

    Public ReadOnly Property CompressedLength() As Integer
        Get
            Return miCompressedLen
        End Get
    End Property

#Region " Compression/Serialization "
    Private Const mciChunkSize As Integer = 30000

    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMem As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMem, System.Text.Encoding.UTF8)

        ' Header is the inner type, inner version, uncompressed length and chunk count, matching
        ' the reads in ParseMessageBytes.
        oWriter.Write(CType(Me.Message.MessageType, Int16))
        oWriter.Write(Me.Message.MessageVersion)
        oWriter.Write(Me.Message.Bytes.Length)
        Dim piChunks As Int16
        ' One chunk per whole 30000 bytes plus one: 65000 bytes gives 2 + 1 = 3 chunks of 30000,
        ' 30000 and 5000, while exactly 60000 also gives 3, with an empty last chunk written as
        ' length 0.
        piChunks = CType(Int(Me.Message.Bytes.Length / mciChunkSize) + 1, Int16)
        oWriter.Write(piChunks)
        miCompressedLen = 0

        Dim i As Integer
        Dim piChunkLen As Integer
        Dim piOffset As Integer
        Dim pbChunk() As Byte
        Dim pbCompressed() As Byte
        For i = 0 To piChunks - 1
            piOffset = i * mciChunkSize
            piChunkLen = Math.Min(mciChunkSize, Me.Message.Bytes.Length - piOffset)
            If piChunkLen > 0 Then
                ReDim pbChunk(piChunkLen - 1)
                System.Array.Copy(Me.Message.Bytes, piOffset, pbChunk, 0, piChunkLen)

                pbCompressed = ZipUtil.CompressBytes(pbChunk, mciChunkSize)
                miCompressedLen += pbCompressed.Length

                oWriter.Write(pbCompressed.Length)
                oWriter.Write(pbCompressed)
            Else
                ' Empty chunk marker; the parser counts it but decompresses nothing.
                oWriter.Write(0)
            End If
        Next

        If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine("MsgCompressed::BuildMessageBytes MsgType: " & Me.Message.MessageType.ToString & ", Length: " & Me.Message.Bytes.Length & " compressed to " & miCompressedLen & ", Ratio: " & Format((miCompressedLen * 100) / Me.Message.Bytes.Length, "#") & "%", "Message")
        End If
        Return oMem.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMem As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMem, System.Text.Encoding.UTF8)

        Dim pnType As Int16
        Dim piMsgVersion As Int16
        Dim piLen As Integer

        Dim pbImage() As Byte
        pnType = oReader.ReadInt16
        piMsgVersion = oReader.ReadInt16
        piLen = oReader.ReadInt32

        Dim piChunks As Int16
        piChunks = oReader.ReadInt16

        ' The chunk count must equal what BuildMessageBytes would have written for the declared
        ' length, recomputed here with integer division.
        If piLen < 0 OrElse piChunks <> piLen \ mciChunkSize + 1 Then
            Throw New InvalidDataException("Compressed message header is inconsistent.")
        End If

        Dim oImage As New IO.MemoryStream

        miCompressedLen = 0

        Dim i As Integer
        Dim piChunkLen As Integer
        Dim piOffset As Integer
        Dim pbChunk() As Byte
        Dim pbUncompressed() As Byte
        For i = 0 To piChunks - 1
            piOffset = i * mciChunkSize
            piChunkLen = oReader.ReadInt32
            ' Each declared chunk length must fit in the bytes left in the payload.
            If piChunkLen < 0 OrElse piChunkLen > oMem.Length - oMem.Position Then
                Throw New EndOfStreamException("Compressed chunk length exceeds message data.")
            End If
            miCompressedLen += piChunkLen
            If piChunkLen > 0 Then

                pbChunk = oReader.ReadBytes(piChunkLen)
                pbUncompressed = ZipUtil.UncompressBytes(pbChunk, mciChunkSize, False)
                ' The offset test requires every earlier chunk to have expanded to a full 30000
                ' bytes, and the size test stops the image growing past the declared length; with
                ' piLen 65000 the third chunk starts at 60000 and may add at most 5000.
                If piOffset <> oImage.Length OrElse pbUncompressed.Length > piLen - piOffset Then
                    Throw New InvalidDataException("Compressed chunk does not match message length.")
                End If
                oImage.Write(pbUncompressed, 0, pbUncompressed.Length)

            End If
        Next

        ' A short or missing final chunk leaves the image smaller than declared and is rejected
        ' here.
        If oImage.Length <> piLen Then
            Throw New InvalidDataException("Compressed message data does not match message length.")
        End If
        pbImage = oImage.ToArray


        ' Rebuilds the inner message from its type and version and copies its category onto the
        ' wrapper.
        moMessage = Message.GetMessageFromMessageType(pnType, piMsgVersion, pbImage)
        Me.MessageCategory = Me.Message.MessageCategory
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oElem As System.Xml.XmlNode
        Dim oAttr As System.Xml.XmlNode

        oElem = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oElem)


        XMLUtil.SaveAttribute(oElem, "MsgType", Me.Message.MessageType.ToString)
        XMLUtil.SaveAttribute(oElem, "Length", Me.Message.Length.ToString)
        ' Reports the size from the last build or parse, 0 if neither has run.
        XMLUtil.SaveAttribute(oElem, "Compressed", miCompressedLen.ToString)

        oElem.InnerXml = Me.Message.ToXML
        Return oElem.OuterXml
    End Function
#End Region

    ''' <summary>
    ''' Cached for the process once non-zero; 0 means the setting has not been read yet.
    ''' </summary>
    Private Shared miSizeThreshold As Integer = 0

    Public Shared Function Compress(ByVal poMessage As Message) As Message

        If miSizeThreshold = 0 Then
            Try
                ' A missing setting converts to 0 and a non-numeric one throws, and both end at
                ' 1000; a negative value is kept, so every message gets wrapped.
                miSizeThreshold = Convert.ToInt32(ConfigurationManager.AppSettings("CompressSizeThreshold"))
                If miSizeThreshold = 0 Then
                    miSizeThreshold = 1000
                End If
            Catch ex As Exception
                miSizeThreshold = 1000
            End Try
        End If

        ' Only payloads strictly larger than the threshold are wrapped: with 1000, a 1001-byte
        ' message is compressed and a 1000-byte one comes back unchanged; a message already of
        ' type Compressed is not wrapped again.
        If poMessage.Bytes.Length > miSizeThreshold AndAlso poMessage.MessageType <> MessageType.Compressed Then
            Return New MsgCompressed(poMessage)
        Else
            Return poMessage
        End If

    End Function
    Public Shared Function Compress(ByVal poMessages As ICollection) As Message
        Dim oMessage As Message = Nothing

        ' Several messages are bundled into one MessageArray, which is compressed only if its own
        ' bytes exceed the threshold; a single message goes through the one-message overload, and
        ' an empty collection returns Nothing.
        If poMessages.Count > 1 Then
            Dim oArray As New MessageArray(poMessages)
            oMessage = Compress(oArray)
        ElseIf poMessages.Count = 1 Then

            For Each oMessage In poMessages
                Return MsgCompressed.Compress(oMessage)
            Next

        End If

        Return oMessage
    End Function


End Class
