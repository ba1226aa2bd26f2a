Imports System.Text
Imports System.Xml

''' <summary>
''' Flow the heartbeat message are used to ensure session stability, 
''' to prevent session timeouts when no messages have been transmitted recently, 
''' and to verify that the Application is available on both sides
''' </summary>
Public Class MsgFIXHeartbeat
    Inherits MsgFIXBase

    ''' <summary>
    ''' The addressee of the message should return a Heartbeat message containing this TestReqId. 
    ''' This tag is used when a Heartbeat is generated as a result of a Test Request message.
    ''' </summary>
    Public TestReqID As String

    ''' <summary>Creates a new instance of the class</summary>
    Public Sub New()
        MyBase.New(MessageType.FIXHeartbeat, MessageCategory.Misc)
    End Sub

    ''' <summary>Creates a new instance of the class using the given data</summary>
    ''' <param name="piMessageVersion">The MessageVersion of the new message</param>
    ''' <param name="pbData">The data to use to initialize the new class</param>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.FIXHeartbeat, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>Initializes the class members</summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        ' Stays empty until set by the caller or by ParseTag from tag 112.
        TestReqID = ""
    End Sub

    ''' <summary>Populates MessageBytes from class members</summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsMessage As New StringBuilder
        lsMessage.Append(BaseBuildMessage())
        ' Every listed venue sends TestReqID 112, while any other version gets the base header
        ' only. A new venue must be added here or its heartbeat carries no body.
        Select Case MessageVersion
            Case FIXUtil.FixMessageVersion.CTIForts       'CTI - Forts
                'Tag	Tag Name	R/R			Req'd	Vers	Id/Name	Format	Length
                '112	TestReqID	Required	Y	FIX40+	-			String	<=20
                'Usage
                'The addressee of the message should return a Heartbeat message containing this TestReqId. 
                'This tag is used when a Heartbeat is generated as a result of a Test Request message.
                AddTag(lsMessage, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.T1    'T1
                'Tag	Tag Name	R/R			Req'd	Vers	Id/Name	Format	Length
                '112	TestReqID	Required	Y	FIX40+	-			String	<=20
                'Usage
                'The addressee of the message should return a Heartbeat message containing this TestReqId. 
                'This tag is used when a Heartbeat is generated as a result of a Test Request message.
                AddTag(lsMessage, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.HKOMD
                '112	TestReqID	Required	Y	FIX40+	-			String	<=20
                AddTag(lsMessage, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.SAXESophisFullService
                '112	TestReqID	Required	Y	FIX40+	-			String	<=20
                AddTag(lsMessage, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.ICE
                'ICE Futures
                '112	TestReqID	Required	Y	FIX40+	-			String	<=20
                AddTag(lsMessage, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.T7
                '112	TestReqID	Required	Y	FIX40+	-			String	<=20
                AddTag(lsMessage, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.ASX
                '112	TestReqID	Required	Y	FIX40+	-			String	<=20
                AddTag(lsMessage, "112", TestReqID, True)
            Case FIXUtil.FixMessageVersion.T9
                '112	TestReqID	Required	Y	FIX40+	-			String	<=20
                AddTag(lsMessage, "112", TestReqID, True)

        End Select

        Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString)
    End Function

    ''' <summary>Populates class members from MessageBytes</summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        Select Case piTag
            ' 112 is the only body tag read back; any other tag returns False.
            Case 112 : TestReqID = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>Return the XML containing all data members</summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc = New XmlDocument
        Dim loNode As XmlNode
        loNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

        loXMLDoc.AppendChild(loNode)
        SaveBaseAttributes(loNode)

        XMLUtil.SaveAttribute(loNode, "TestReqID", TestReqID)

        Return loNode.OuterXml
    End Function
End Class
