Imports System.Xml

''' <summary>
''' A heartbeat carries no fields: its message type is its whole content, so the body is empty
''' both ways.
''' </summary>
Public Class MsgCBOECSMHeartbeat
    Inherits MsgCBOECSM

#Region " Message properties "
    Private Const mciMessageVersion As Int16 = 1

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Create the message to be filled before sending.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.CBOECSMHeartbeat, MessageCategory.Misc, mciMessageVersion)
    End Sub
    ''' <summary>
    ''' Process a received message
    ''' </summary>
    ''' <param name="piMessageVersion">Version of message to use when parsing</param>
    ''' <param name="pbData">Data containing the message</param>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMHeartbeat, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#End Region
#Region " Public Methods "
    ''' <summary>
    ''' Initialize the message members to defaults
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    ''' <summary>
    ''' Build the message from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' An upper bound of -1 gives a zero-length array rather than Nothing.
        Return New Byte(-1) {}
    End Function

    ''' <summary>
    ''' Parse the message into the message members
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    End Sub
    ''' <summary>
    ''' Build the message XML from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As XmlDocument = New XmlDocument()
        ' The XML is a bare element named after the message type, with no attributes.
        Dim oXmlMsg As XmlNode = oXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXmlDoc.AppendChild(oXmlMsg)

        BuildMessageXML = oXmlMsg.OuterXml
    End Function

#End Region
End Class
