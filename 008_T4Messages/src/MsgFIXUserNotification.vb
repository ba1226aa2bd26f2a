' Carries a FIX user notification: user status, return code, text, security identifiers, a risk
' ID, and throttle and engine status fields, all as raw strings. ParseTag fills the fields from
' incoming tags, and BuildMessageBytes writes a subset of them back as tags for the LiffeUTP
' version only. BuildMessageXML outputs every field as an attribute.
Imports System
Imports System.Text


Imports T4.DataTypes
Imports System.Xml

Public Class MsgFIXUserNotification
    Inherits MsgFIXBase

    Public UserStatus As String
    Public ReturnCode As String
    Public Text As String
    Public SecurityIDSource As String
    Public SecurityID As String
    Public RiskID As String
    Public ThrottleTimeInterval As String
    Public ThrottleNoMsgs As String
    Public ThrottleDisconnectLimit As String
    Public MatchingEngineStatus As String
    Public TradeManagerStatus As String

#Region "Public Methods"
    ''' <summary>
    ''' Constructor for an outgoing notification; the category is Order.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FixUserNotification, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Constructor for a received notification: the version and raw bytes go to MsgFIXBase for
    ''' decoding.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FixUserNotification, MessageCategory.Order, piMessageVersion, pbData)
    End Sub
#End Region ' Public Methods

#Region "Message Handlers"
    'Build the anatomy of the message

    Protected Overrides Sub InitMessageData()
        ' The base fields are reset first, then all eleven own fields become empty strings.
        BaseInitMessageData()
        UserStatus = ""
        ReturnCode = ""
        Text = ""
        SecurityIDSource = ""
        SecurityID = ""
        RiskID = ""
        ThrottleTimeInterval = ""
        ThrottleNoMsgs = ""
        ThrottleDisconnectLimit = ""
        MatchingEngineStatus = ""
        TradeManagerStatus = ""
    End Sub ' InitMessageData

    ''' <summary>
    ''' Only LiffeUTP gets body tags, and only six of the eleven fields. The throttle and engine
    ''' status fields are parsed and saved to XML but are never written here, and other versions
    ''' yield just the base text.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New System.Text.StringBuilder
        sb.Append(BaseBuildMessage())

        Select Case CType(Me.MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.LiffeUTP
                AddTag(sb, "926", UserStatus, False)
                AddTag(sb, "5555", ReturnCode)
                AddTag(sb, "58", Text)
                AddTag(sb, "22", SecurityIDSource)
                AddTag(sb, "48", SecurityID)
                AddTag(sb, "5837", RiskID)
        End Select


        ' Encoding.ASCII replaces any character beyond 7-bit ASCII with '?'.
        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString)

    End Function ' BuildMessageBytes

    ''' <summary>
    ''' Each recognised tag overwrites its field, so a repeated tag keeps its last value; unknown
    ''' tags return False.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

        Select Case piTag
            Case 926 : UserStatus = psValue
            Case 5555 : ReturnCode = psValue
            Case 58 : Text = psValue
            Case 22 : SecurityIDSource = psValue
            Case 48 : SecurityID = psValue
            Case 5837 : RiskID = psValue
            Case 1614 : ThrottleTimeInterval = psValue
            Case 1613 : ThrottleNoMsgs = psValue
            Case 25002 : ThrottleDisconnectLimit = psValue
            Case 25005 : MatchingEngineStatus = psValue
            Case 25006 : TradeManagerStatus = psValue
            Case Else : Return False
        End Select

        Return True
    End Function ' ParseTag
#End Region ' Message Handlers

#Region " XML Functions"
    ''' <summary>
    ''' Unlike the byte form, every field is written here, each with False as the fourth argument to
    ''' SaveAttribute.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim docXML As New XmlDocument()
        Dim node As XmlNode = docXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        docXML.AppendChild(node)

        SaveBaseAttributes(node)

        XMLUtil.SaveAttribute(node, "UserStatus", UserStatus, False)
        XMLUtil.SaveAttribute(node, "ReturnCode", ReturnCode, False)
        XMLUtil.SaveAttribute(node, "Text", Text, False)
        XMLUtil.SaveAttribute(node, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(node, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(node, "RiskID", RiskID, False)
        XMLUtil.SaveAttribute(node, "ThrottleTimeInterval", ThrottleTimeInterval, False)
        XMLUtil.SaveAttribute(node, "ThrottleNoMsgs", ThrottleNoMsgs, False)
        XMLUtil.SaveAttribute(node, "ThrottleDisconnectLimit", ThrottleDisconnectLimit, False)
        XMLUtil.SaveAttribute(node, "MatchingEngineStatus", MatchingEngineStatus, False)
        XMLUtil.SaveAttribute(node, "TradeManagerStatus", TradeManagerStatus, False)

        Return node.OuterXml
    End Function
#End Region ' XML Functions
End Class
