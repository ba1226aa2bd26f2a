Imports System.Text
Imports System.Xml

''' <summary>
''' Initiate the termination of FIX session
''' </summary>
Public Class MsgFIXLogout
    Inherits MsgFIXBase

    ''' <summary>Reason / Any test. For backword compatibility use ErrorMessage</summary>
    Public Text As String
    ''' <summary>
    ''' Sent only by T1, as tag 789.
    ''' </summary>
    Public NextExpectedMsgSeqNum As String
    ''' <summary>
    ''' Sent only by T7, as tag 98.
    ''' </summary>
    Public EncryptMethod As String
    ''' <summary>
    ''' Read from tags 30354 and 30355 and reported in XML; no version sends these.
    ''' </summary>
    Public VarTextLen As String
    Public VarText As String

    ''' <summary>Creates a new instance of the class</summary>
    Public Sub New()
        MyBase.New(MessageType.FIXLogout, MessageCategory.Misc)
    End Sub

    ''' <summary>Creates a new instance of the class using the given data</summary>
    ''' <param name="piMessageVersion">The MessageVersion of the new message</param>
    ''' <param name="pbData">The data to use to initialize the new class</param>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.FIXLogout, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>Initializes the class members</summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        Text = ""
        NextExpectedMsgSeqNum = ""
        EncryptMethod = ""
        VarTextLen = ""
        VarText = ""
    End Sub

    ''' <summary>Populates MessageBytes from class members</summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsMessage As New StringBuilder
        lsMessage.Append(BaseBuildMessage)

        ' Every listed version except EurexEMDI sends Text 58. Versions not listed send the
        ' base header only.
        Select Case MessageVersion
            Case FIXUtil.FixMessageVersion.CTIForts        'CTI - Forts
                'Tag	Tag Name	R/R			Req'd	Vers	Id/Name	Format	Length
                '58	Text	Optional	Y	FIX40+	-			String	<=200
                'Usage
                ' - Pattern: ЪЦ√ВХ’œ““…ıфБфв Itype# 09.07.2014 12:21:23,xxx.,¬’ЭД¬УЕФБфв YYYYMMDD-HH:MM:SS.sss
                AddTag(lsMessage, "58", Text, True)
            Case FIXUtil.FixMessageVersion.T1     'T1
                'Tag	Tag Name	R/R			Req'd	Vers	Id/Name	Format	Length
                '789	NextExpectedMsgSeqNum	Optional	Y	FIX40+	-			SeqNum	<=16
                '58	Text	Optional	Y	FIX40+	-			String	<=200
                AddTag(lsMessage, "58", Text, True)
                ' T1 writes 789 after 58 and, unlike 58, without the True flag.
                AddTag(lsMessage, "789", NextExpectedMsgSeqNum)

            ' EurexEMDI sends only ApplID 1180 from MsgFIXBase and no Text.
            Case FIXUtil.FixMessageVersion.EurexEMDI   'Eurex - EMDI
                'Tag	Tag Name	R/R			Req'd	Vers	Id/Name	Format	Length
                '1180	ApplID	Optional	Y	FIX40+	-			String	<=20
                'Usage
                ' - ApplID identifies Message Category "Admin".
                ' - 1 = OrderMassActionReport
                ' - 2 = newsMessage
                ' - 3 = UserRequestResponse		
                AddTag(lsMessage, "1180", ApplID, True)

            Case FIXUtil.FixMessageVersion.HKOMD
                AddTag(lsMessage, "58", Text, True)

            Case FIXUtil.FixMessageVersion.SAXESophisFullService
                AddTag(lsMessage, "58", Text, True)

            Case FIXUtil.FixMessageVersion.ICE  'ICE Futures
                AddTag(lsMessage, "58", Text, True)

            Case FIXUtil.FixMessageVersion.T7
                AddTag(lsMessage, "58", Text, True)
                ' T7 is the only venue that adds EncryptMethod 98 to the logout.
                AddTag(lsMessage, "98", EncryptMethod)

            Case FIXUtil.FixMessageVersion.ASX
                AddTag(lsMessage, "58", Text, True)

        End Select

        Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString)
    End Function

    ''' <summary>Populates class members from MessageBytes</summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        Select Case piTag
            ' Values are kept as received; tags outside this set return False.
            Case 58 : Text = psValue
            Case 789 : NextExpectedMsgSeqNum = psValue
            Case 98 : EncryptMethod = psValue
            Case 30354 : VarTextLen = psValue
            Case 30355 : VarText = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>Returns the XML containing all data members</summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc = New XmlDocument
        Dim loNode As XmlNode
        loNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

        loXMLDoc.AppendChild(loNode)

        SaveBaseAttributes(loNode)
        XMLUtil.SaveAttribute(loNode, "Text", Text)
        XMLUtil.SaveAttribute(loNode, "NextExpectedMsgSeqNum", NextExpectedMsgSeqNum)

        XMLUtil.SaveAttribute(loNode, "EncryptMethod", EncryptMethod)

        XMLUtil.SaveAttribute(loNode, "VarTextLen", VarTextLen)
        XMLUtil.SaveAttribute(loNode, "VarText", VarText)

        Return loNode.OuterXml
    End Function

End Class
