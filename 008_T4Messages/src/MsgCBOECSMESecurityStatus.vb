Imports System.Xml
Imports System.IO

''' <summary>
''' Body is 13 bytes: ClassKey, SecurityID and RptSeq as 4-byte integers, then
''' SecurityTradingStatus as one byte.
''' </summary>
Public Class MsgCBOECSMESecurityStatus
    Inherits MsgCBOECSM

#Region " Message properties "
    Private Const mciMessageVersion As Int16 = 1

    Public Property ClassKey As Integer
    Public Property SecurityID As Integer
    Public Property RptSeq As Integer
    Public Property SecurityTradingStatus As Integer

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Create the message to be filled before sending.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.CBOECSMSecurityStatus, MessageCategory.Misc, mciMessageVersion)
    End Sub
    ''' <summary>
    ''' Process a received message
    ''' </summary>
    ''' <param name="piMessageVersion">Version of message to use when parsing</param>
    ''' <param name="pbData">Data containing the message</param>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMSecurityStatus, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#End Region
#Region " Public Methods "
    ''' <summary>
    ''' Initialize the message members to defaults
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.ClassKey = 0
        Me.SecurityID = 0
        Me.RptSeq = 0
        Me.SecurityTradingStatus = 0
    End Sub

    ''' <summary>
    ''' Build the message from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Write order must match the fixed offsets in ParseMessageBytes, because no tags or
        ' lengths separate the fields.
        Dim oStream As MemoryStream = New MemoryStream()
        Dim oBinaryWriter As BinaryWriter = New BinaryWriter(oStream)

        ' Save the message data
        MsgCBOECSM.EncodeUint32(Me.ClassKey, oBinaryWriter)
        MsgCBOECSM.EncodeUint32(Me.SecurityID, oBinaryWriter)
        MsgCBOECSM.EncodeUint32(Me.RptSeq, oBinaryWriter)
        ' The parser reads the status back as one byte. A status outside 0 to 255 does not
        ' come back as sent.
        MsgCBOECSM.EncodeUint8(Me.SecurityTradingStatus, oBinaryWriter)

        BuildMessageBytes = oStream.ToArray()
    End Function

    ''' <summary>
    ''' Parse the message into the message members
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim iPos As Integer = 0

        ' Offsets are 0, 4, 8, and 12 for the status byte. A body shorter than 13 bytes throws
        ' when reading past the end, and extra bytes are ignored.
        Me.ClassKey = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, iPos))
        iPos += 4
        Me.SecurityID = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, iPos))
        iPos += 4
        Me.RptSeq = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, iPos))
        iPos += 4
        Me.SecurityTradingStatus = Convert.ToInt32(pbData(iPos))
        iPos += 1
    End Sub
    ''' <summary>
    ''' Build the message XML from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As XmlDocument = New XmlDocument()
        Dim oXmlMsg As XmlNode = oXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXmlDoc.AppendChild(oXmlMsg)

        XMLUtil.SaveAttribute(oXmlMsg, "ClassKey", Me.ClassKey)
        XMLUtil.SaveAttribute(oXmlMsg, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(oXmlMsg, "RptSeq", Me.RptSeq)
        XMLUtil.SaveAttribute(oXmlMsg, "SecurityTradingStatus", Me.SecurityTradingStatus)

        BuildMessageXML = oXmlMsg.OuterXml
    End Function

#End Region
End Class
