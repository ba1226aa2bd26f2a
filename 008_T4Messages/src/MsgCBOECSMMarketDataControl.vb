Imports System.Xml
Imports System.IO

''' <summary>
''' Body is a single byte holding MDControlType.
''' </summary>
Public Class MsgCBOECSMMarketDataControl
    Inherits MsgCBOECSM

#Region " Message properties "
    Private Const mciMessageVersion As Int16 = 1

    Public Property MDControlType() As Integer

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Create the message to be filled before sending.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.CBOECSMMarketDataControl, MessageCategory.Misc, mciMessageVersion)
    End Sub
    ''' <summary>
    ''' Process a received message
    ''' </summary>
    ''' <param name="piMessageVersion">Version of message to use when parsing</param>
    ''' <param name="pbData">Data containing the message</param>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMMarketDataControl, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#End Region
#Region " Public Methods "
    ''' <summary>
    ''' Initialize the message members to defaults
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' Parsing can only produce 0 to 255, so a value still at -1 did not come from a
        ' received message.
        Me.MDControlType = -1
    End Sub

    ''' <summary>
    ''' Build the message from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Only one byte carries the value, and the parser reads it back as 0 to 255. Negative
        ' or larger values do not round-trip.
        Dim oStream As MemoryStream = New MemoryStream()
        Dim oBinaryWriter As BinaryWriter = New BinaryWriter(oStream)

        ' Save the message data
        MsgCBOECSM.EncodeUint8(Me.MDControlType, oBinaryWriter)

        BuildMessageBytes = oStream.ToArray()
    End Function

    ''' <summary>
    ''' Parse the message into the message members
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim iPos As Integer = 0

        ' An empty body throws here when reading past the end, and any bytes after the first
        ' are ignored.
        Me.MDControlType = Convert.ToInt32(pbData(iPos))
        iPos += 1
    End Sub
    ''' <summary>
    ''' Build the message XML from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As XmlDocument = New XmlDocument()
        Dim oXmlMsg As XmlNode = oXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXmlDoc.AppendChild(oXmlMsg)

        XMLUtil.SaveAttribute(oXmlMsg, "MDControlType", Me.MDControlType)

        BuildMessageXML = oXmlMsg.OuterXml
    End Function

#End Region
End Class
