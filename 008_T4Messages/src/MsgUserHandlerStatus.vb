''' <summary>
''' Carries a status report made of an ID, a machine name, a DriverMode, a ConnectionSvrState, a
''' Double Stress value and a timestamp, as a Misc-category Message of type UserHandlerStatus.
''' BuildMessageBytes writes these fields in a fixed binary order, and ParseMessageBytes reads them
''' back in that same order. BuildMessageXML renders the same values as attributes of one element.
''' There is only version 1 and no version gating, so any added field has to be appended at the end
''' of both the writer and the reader.
''' </summary>
Public Class MsgUserHandlerStatus
    Inherits Message

    Private Const mciMessageVersion As Short = 1

#Region "Member vars"
    Public ID As String
    Public MachineName As String
    Public DriverMode As DriverMode
    Public ConnectionState As ConnectionSvrState
    Public Stress As Double
    Public Time As DateTime
#End Region

#Region "Constructors"

    'Not inheriting from MsgStatus because need to send slightly different info
    Sub New()
        MyBase.New(MessageType.UserHandlerStatus, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.UserHandlerStatus, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region "Protected Methods"

    Protected Overrides Sub InitMessageData()
        Me.ID = ""
        Me.MachineName = ""
        ' Time starts as the current local time, so a message sent without setting Time carries
        ' the moment its data was initialised.
        Me.Time = Now
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        'Create memory stream and binary writer
        Dim oMemStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)

        'Write the data to the stream
        oWriter.Write(Message.IfNull(Me.ID))
        oWriter.Write(Message.IfNull(Me.MachineName))

        ' Both enums go out as 4-byte Int32 values, and ParseMessageBytes casts them back with
        ' ReadInt32, so changing an enum's underlying values changes what older peers decode.
        oWriter.Write(CType(Me.DriverMode, Integer))
        oWriter.Write(CType(Me.ConnectionState, Integer))
        oWriter.Write(Me.Stress)
        ' Only the tick count is written, so the DateTimeKind is dropped: New DateTime(ticks) in
        ' ParseMessageBytes gives a value of Unspecified kind, even when Now produced a Local one.
        oWriter.Write(Me.Time.Ticks)
        Return oMemStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        ' The read order has to match the write order exactly, because BinaryReader has no field
        ' markers and a single shift corrupts every later value.
        Me.ID = oReader.ReadString
        Me.MachineName = oReader.ReadString
        Me.DriverMode = CType(oReader.ReadInt32, DriverMode)
        Me.ConnectionState = CType(oReader.ReadInt32, ConnectionSvrState)
        Me.Stress = oReader.ReadDouble
        Me.Time = New DateTime(oReader.ReadInt64)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oXMLNode As Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)

        ' Attribute order here differs from the binary layout, with ID last. That does no harm,
        ' because XML attributes are looked up by name.
        XMLUtil.SaveAttribute(oXMLNode, "MachineName", Me.MachineName)
        XMLUtil.SaveAttribute(oXMLNode, "DriverMode", Me.DriverMode.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "ConnectionState", Me.ConnectionState.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "Stress", Me.Stress.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "Time", Me.Time.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "ID", Me.ID)

        Return oXMLNode.OuterXml
    End Function

#End Region

End Class
