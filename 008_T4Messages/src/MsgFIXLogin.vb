Imports System.Text
Imports System.Xml

''' <summary>
''' Login messsage for establishing an initial connection between two FIX engines
''' </summary>
Public Class MsgFIXLogin
    Inherits MsgFIXBase
    ''' <summary>User name: maximum 6 characters</summary>
    Public UserName As String
    ''' <summary>
    ''' Sent as tag 96; the XML summary shows it only as ***.
    ''' </summary>
    Public RawData As String
    ''' <summary>
    ''' 0 = No encryption
    ''' 1 = PGP, Pretty Good Privacy (RFC 1991)
    ''' 2 = DES, Data Encryption Standard (available for backward compatibility)
    ''' 3 = PGP/DES, PGP & DES (per RFC 1423)
    ''' 4 = PGP/DES-MD5, PGP & DES; key exchange with MD5 README (per RFC 1423)
    ''' 5 = PEM/DES-MD5, PEM with 1024 bit RSA key exchange4 (per RFC 1421 & 1424)
    ''' 6 = DES, Data Encryption Standard (per FIPS XX PUB)
    ''' 8 = AES
    ''' 9 = Universally Assigned
    ''' </summary>
    Public EncryptMethod As String

    ''' <summary>Heart Bt Int.
    ''' Interval of HEARTBEAT messages
    ''' The recommended value is 20 (seconds)
    ''' Allowed value: 5-300
    ''' </summary>
    Public HeartBtInt As String

    ''' <summary>Reset Seq Num flag.
    ''' Reset sequence numbers on each side? 
    ''' Y = Sequence number reset
    ''' N = No sequence number reset
    ''' </summary>
    Public ResetSeqNumFlag As String

    ''' <summary>
    ''' Sent only by HKOMD, as tag 789.
    ''' </summary>
    Public NextExpectedMsgSeqNum As String

    ''' <summary>Used if UserName is not enough to authenticate user (e.g. if digital signature is used)</summary>
    Public Password As String
    ''' <summary>
    ''' Sent only by ASX, as tag 925; masked in the XML summary like Password.
    ''' </summary>
    Public NewPassword As String

    ''' <summary>Always "Y" to ensure that test is distinguished from normal session.
    ''' Value: Y</summary>
    Public TestMessageIndicator As String

    ''' <summary>
    ''' Sent only by ICE, as tag 9003.
    ''' </summary>
    Public UDFSupportIndicator As String

    ''' <summary>
    ''' Sent only by ICE, as tag 9191.
    ''' </summary>
    Public SuppressOrderStatus As String

    ''' <summary>
    ''' Sent only by T7, as tag 6867.
    ''' </summary>
    Public CancelOnDisconnect As String

    ''' <summary>
    ''' Sent only by T1, as tags 1603 to 1605.
    ''' </summary>
    Public TradingSystemName As String
    Public TradingSystemVersion As String
    Public TradingSystemVendor As String

    ''' <summary>
    ''' Sent only by ASX, as tag 1409.
    ''' </summary>
    Public SessionStatus As String

    ''' <summary>
    ''' Read from incoming tag 20055 and reported in XML; no version sends it.
    ''' </summary>
    Public PartyIDSessionID As String
    Public DefaultCstmApplVerID As String
    Public DefaultApplExtID As String

    ''' <summary>
    ''' Read from incoming tags and reported in XML; no version sends these.
    ''' </summary>
    Public ApplUsageOrders As String
    Public ApplUsageQuotes As String
    Public OrderRoutingIndicator As String

    ''' <summary>
    ''' Read from tags 1600 to 1602 and reported in XML; no version sends these.
    ''' </summary>
    Public FIXEngineName As String
    Public FIXEngineVersion As String
    Public FIXEngineVendor As String

    Public ApplicationSystemName As String
    Public ApplicationSystemVersion As String
    Public ApplicationSystemVendor As String

    ''' <summary>
    ''' Read from tags 1614, 1613 and 25002 and reported in XML; no version sends these.
    ''' </summary>
    Public ThrottleTimeInterval As String
    Public ThrottleNoMsgs As String
    Public ThrottleDisconnectLimit As String

    ''' <summary>
    ''' Read from tags 25004 and 339 and reported in XML; no version sends these.
    ''' </summary>
    Public SessionInstanceID As String
    Public TradSesMode As String

    ''' <summary>
    ''' Repeating group, sent only by ASX; each entry starts with tag 372.
    ''' </summary>
    Public MsgTypes As List(Of FIXMsgType)

    ''' <summary>Creates a new instance of the class</summary>
    Public Sub New()
        MyBase.New(MessageType.FIXLogin, MessageCategory.Misc)
    End Sub

    ''' <summary>Creates a new instance of the class using the given data</summary>
    ''' <param name="piMessageVersion">The MessageVersion of the new message</param>
    ''' <param name="pbData">The data to use to initialize the new class</param>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.FIXLogin, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>Initializes the class members</summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        UserName = ""
        RawData = ""
        EncryptMethod = ""
        HeartBtInt = ""
        ResetSeqNumFlag = ""
        NextExpectedMsgSeqNum = ""
        Password = ""
        NewPassword = ""
        TestMessageIndicator = ""
        UDFSupportIndicator = ""
        SuppressOrderStatus = ""
        CancelOnDisconnect = ""
        TradingSystemName = ""
        TradingSystemVersion = ""
        TradingSystemVendor = ""

        SessionStatus = ""

        PartyIDSessionID = ""
        DefaultCstmApplVerID = ""
        DefaultApplExtID = ""

        ApplUsageOrders = ""
        ApplUsageQuotes = ""
        OrderRoutingIndicator = ""

        FIXEngineName = ""
        FIXEngineVersion = ""
        FIXEngineVendor = ""

        ApplicationSystemName = ""
        ApplicationSystemVersion = ""
        ApplicationSystemVendor = ""

        ThrottleTimeInterval = ""
        ThrottleNoMsgs = ""
        ThrottleDisconnectLimit = ""

        SessionInstanceID = ""
        TradSesMode = ""

        ' Starts as an empty list so ParseTag can append group entries.
        MsgTypes = New List(Of FIXMsgType)
    End Sub

    ''' <summary>Populates MessageBytes from class members</summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsMessage As New StringBuilder
        lsMessage.Append(BaseBuildMessage)

        ' Each venue has its own tag set and order. A version not listed here sends only the
        ' base header.
        Select Case MessageVersion
            ' CTIForts sends UserName 553 and RawData 96 with no RawDataLength 95 and no
            ' Password.
            Case FIXUtil.FixMessageVersion.CTIForts       'CTI - Forts
                'Tag	Tag Name	R/R			Req'd	Vers	Id/Name	Format	Length
                '	Messagebody (Undefined)			Y	FIX40+	-			Non-Ascii	<=400
                '98	EncryptMethod	Required	Y	FIX40+	Rules=NMTOKEN
                ' - 0 = NONE_OTHER
                ' - 1 = PKCS (Proprietary)
                ' - 2 = DES (Data Encryption Standard)
                ' - 3 = PKCS_DES (Proprietary)
                ' - 4 = PGP_DES (Pretty Good Privacy)
                ' - 5 = PGP_DES_MD5 (Pretty Good Privacy)
                ' - 6 = PEM_DES_MD5 (Privacy Enhanced Mail)	Int	1
                '108	HeartBtInt	Required	Y	FIX40+	-			Int	<=30
                '141	ResetSeqNumFlag	Optional	Y	FIX40+	Rules=Boolean - Y = Yes
                ' - N = No	Boolean	1

                AddTag(lsMessage, "553", UserName)
                AddTag(lsMessage, "96", RawData)

                AddTag(lsMessage, "98", EncryptMethod)
                AddTag(lsMessage, "108", HeartBtInt)
                AddTag(lsMessage, "141", ResetSeqNumFlag, True)

            ' T1 sends RawDataLength 95 as RawData.Length, which is a character count. It
            ' equals the byte count only while RawData is ASCII, as the final encoding
            ' assumes. For example, a 12-character RawData gives 95=12.
            Case FIXUtil.FixMessageVersion.T1    'T1
                'Tag	Tag Name	R/R			Req'd	Vers	Id/Name	Format	Length
                '95	RawDataLength	Conditional	Y	FIX40+	-			Length	<=2
                '96	RawData	Conditional	Y	FIX40+	Rules=Raw data with no embedded <SOH> characters
                '98	EncryptMethod	Required	Y	FIX40+	Rules=NMTOKEN
                ' - 0 = NONE_OTHER
                ' - 1 = PKCS (Proprietary)
                ' - 2 = DES (Data Encryption Standard)
                ' - 3 = PKCS_DES (Proprietary)
                ' - 4 = PGP_DES (Pretty Good Privacy)
                ' - 5 = PGP_DES_MD5 (Pretty Good Privacy)
                ' - 6 = PEM_DES_MD5 (Privacy Enhanced Mail)	Int	1
                '108	HeartBtInt	Required	Y	FIX40+	-			Int	<=30
                '141	ResetSeqNumFlag	Optional	Y	FIX40+	Rules=Boolean - Y = Yes
                ' - N = No	Boolean	1
                '1603	TradingSystemName	Optional	Y	FIX42+	-			String	<=32
                '1604	TradingSystemVersion	Optional	Y	FIX42+	-			String	<=8
                '1605	TradingSystemVendor	Optional	Y	FIX42+	-			String	<=20

                AddTag(lsMessage, "95", RawData.Length)
                AddTag(lsMessage, "96", RawData)

                AddTag(lsMessage, "98", EncryptMethod)
                AddTag(lsMessage, "108", HeartBtInt)
                AddTag(lsMessage, "141", ResetSeqNumFlag, True)

                AddTag(lsMessage, "1603", TradingSystemName)
                AddTag(lsMessage, "1604", TradingSystemVersion)
                AddTag(lsMessage, "1605", TradingSystemVendor)

            ' EurexEMDI authenticates with UserName and Password and sends no RawData.
            Case FIXUtil.FixMessageVersion.EurexEMDI    'Eurex - EMDI
                'Tag	Tag Name	R/R			Req'd	Vers	Id/Name	Format	Length
                '553	Username	Required	Y	FIX40+	-			String	<=6
                '554	Password	Optional	Y	FIX40+	-			Non-Ascii	<=128
                '98	EncryptMethod	Required	Y	FIX40+	Rules=NMTOKEN
                ' - 0 = NONE_OTHER
                ' - 1 = PKCS (Proprietary)
                ' - 2 = DES (Data Encryption Standard)
                ' - 3 = PKCS_DES (Proprietary)
                ' - 4 = PGP_DES (Pretty Good Privacy)
                ' - 5 = PGP_DES_MD5 (Pretty Good Privacy)
                ' - 6 = PEM_DES_MD5 (Privacy Enhanced Mail)	Int	1
                '108	HeartBtInt	Required	Y	FIX40+	-			Int	<=30
                '141	ResetSeqNumFlag	Optional	Y	FIX40+	Rules=Boolean - Y = Yes
                ' - N = No	Boolean	1

                AddTag(lsMessage, "553", UserName)
                AddTag(lsMessage, "554", Password)

                AddTag(lsMessage, "98", EncryptMethod)
                AddTag(lsMessage, "108", HeartBtInt)
                AddTag(lsMessage, "141", ResetSeqNumFlag, True)
            ' HKOMD puts 98 and 108 first, then 95 and 96, and is the only venue that adds 789
            ' and 464.
            Case FIXUtil.FixMessageVersion.HKOMD
                AddTag(lsMessage, "98", EncryptMethod)
                AddTag(lsMessage, "108", HeartBtInt)
                ' As for T1, the length is the character count of RawData.
                AddTag(lsMessage, "95", RawData.Length)
                AddTag(lsMessage, "96", RawData)
                AddTag(lsMessage, "141", ResetSeqNumFlag, True)
                AddTag(lsMessage, "789", NextExpectedMsgSeqNum, True)
                AddTag(lsMessage, "464", TestMessageIndicator, True)
                AddTag(lsMessage, "553", UserName)
                AddTag(lsMessage, "554", Password)
            Case FIXUtil.FixMessageVersion.SAXESophisFullService
                AddTag(lsMessage, "98", EncryptMethod)
                AddTag(lsMessage, "108", HeartBtInt)
                AddTag(lsMessage, "553", UserName)
                AddTag(lsMessage, "554", Password)
                AddTag(lsMessage, "141", ResetSeqNumFlag, True)
            Case FIXUtil.FixMessageVersion.ICE   'ICE Futures
                ' TargetSubID comes from MsgFIXBase; ICE sends no UserName or Password.
                AddTag(lsMessage, "57", TargetSubID)
                AddTag(lsMessage, "98", EncryptMethod)
                AddTag(lsMessage, "108", HeartBtInt)
                AddTag(lsMessage, "9003", UDFSupportIndicator, True)
                AddTag(lsMessage, "9191", SuppressOrderStatus, True)
            Case FIXUtil.FixMessageVersion.T7
                AddTag(lsMessage, "108", HeartBtInt)
                AddTag(lsMessage, "98", EncryptMethod)
                ' SenderSubID and DefaultApplVerID come from MsgFIXBase; T7 sends HeartBtInt
                ' before EncryptMethod.
                AddTag(lsMessage, "50", SenderSubID)
                AddTag(lsMessage, "6867", CancelOnDisconnect, True)
                AddTag(lsMessage, "1137", DefaultApplVerID, True)
            Case FIXUtil.FixMessageVersion.ASX
                AddTag(lsMessage, "98", EncryptMethod)
                AddTag(lsMessage, "108", HeartBtInt)
                AddTag(lsMessage, "141", ResetSeqNumFlag, True)

                AddTag(lsMessage, "553", UserName)
                AddTag(lsMessage, "554", Password)
                ' NewPassword 925 goes out only for ASX.
                AddTag(lsMessage, "925", NewPassword, True) 'Optional for Attribute ' OmniBasis Logon Fail

                AddTag(lsMessage, "1409", SessionStatus, True)

                AddTag(lsMessage, "1408", DefaultCstmApplVerID, True)
                AddTag(lsMessage, "1407", DefaultApplExtID, True)

                'MsgTypes
                If MsgTypes.Count > 0 Then
                    ' NoMsgTypes 384 carries the entry count ahead of the group. An empty list
                    ' sends neither the count nor any entry.
                    AddTag(lsMessage, "384", MsgTypes.Count) '384	NoMsgTypes	-	-	-			-	-
                    'MsgTypeGrp
                    '  372	RefMsgType	Optional	Y	FIX40+	-			String	<=4
                    '  385	MsgDirection	Optional	Y	FIX40+	Rules=Char - S = Send
                    ' R = Receive	Char	1
                    '  1130	RefApplVerID	Optional	Y	FIX42+	Rules=char - see FIXVF page 3 - 25 for enumerations; <default> is "9 - FIX50SP1"	String	1
                    '  1406	RefApplExtID	NA	Y	FIX42+	-			Int	4
                    '  1131	RefCstmApplVerID	NA	Y	FIX42+	-			String	<=32
                    '  1410	DefaultVerIndicator	Optional	Y	FIX42+	Rules=Boolean - Y = Yes
                    ' - N = No	Boolean	1

                    For Each loMsgType In MsgTypes

                        ' RefMsgType 372 must stay first in each entry, because ParseTag opens
                        ' a new FIXMsgType on 372 and assigns the following group tags to it.
                        AddTag(lsMessage, "372", loMsgType.RefMsgType)
                        AddTag(lsMessage, "385", loMsgType.MsgDirection, True)
                        AddTag(lsMessage, "1130", loMsgType.RefApplVerID, True)
                        AddTag(lsMessage, "1406", loMsgType.RefApplExtID, True)
                        AddTag(lsMessage, "1131", loMsgType.RefCstmApplVerID, True)
                        AddTag(lsMessage, "1410", loMsgType.DefaultVerIndicator, True)

                    Next
                End If
        End Select

        ' ASCII encoding turns any non-ASCII character, for example in a password, into '?'.
        Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString)
    End Function

    ''' <summary>Populates class members from MessageBytes</summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        Select Case piTag
            Case 553 : UserName = psValue
            ' RawDataLength is accepted but not stored; building takes the length from RawData
            ' itself.
            Case 95 ' RawDataLength
            Case 96 : RawData = psValue
            Case 98 : EncryptMethod = psValue
            Case 108 : HeartBtInt = psValue
            Case 141 : ResetSeqNumFlag = psValue
            Case 789 : NextExpectedMsgSeqNum = psValue
            Case 464 : TestMessageIndicator = psValue
            Case 554 : Password = psValue
            Case 925 : NewPassword = psValue
            Case 9003 : UDFSupportIndicator = psValue
            Case 9191 : SuppressOrderStatus = psValue
            Case 6867 : CancelOnDisconnect = psValue
            Case 1603 : TradingSystemName = psValue
            Case 1604 : TradingSystemVersion = psValue
            Case 1605 : TradingSystemVendor = psValue
            Case 1409 : SessionStatus = psValue
            ' The group count is not stored; MsgTypes.Count rebuilds it from the 372 entries.
            Case 384 ' NoMsgTypes
            Case 372 ' RefMsgType
                ' Each 372 opens a new entry, so N entries on the wire yield N items whatever
                ' 384 said.
                MsgTypes.Add(New FIXMsgType)
                MsgTypes(MsgTypes.Count - 1).RefMsgType = psValue
            Case 385 ' MsgDirection
                ' Group tags attach to the latest entry and need a 372 before them. With an
                ' empty list the index is -1 and List throws ArgumentOutOfRangeException.
                MsgTypes(MsgTypes.Count - 1).MsgDirection = psValue
            Case 1130 ' RefApplVerID
                MsgTypes(MsgTypes.Count - 1).RefApplVerID = psValue
            Case 1406 ' RefApplExtID
                MsgTypes(MsgTypes.Count - 1).RefApplExtID = psValue
            Case 1131 ' RefCstmApplVerID
                MsgTypes(MsgTypes.Count - 1).RefCstmApplVerID = psValue
            Case 1410 ' DefaultVerIndicator
                MsgTypes(MsgTypes.Count - 1).DefaultVerIndicator = psValue
            ' This tag and 1600 to 1602, 1613, 1614, the 25xxx tags and 339 below are only
            ' read; no version builds them.
            Case 20055 : PartyIDSessionID = psValue
            ' ASX sends these two back out as 1408 and 1407.
            Case 1408 : DefaultCstmApplVerID = psValue
            Case 1407 : DefaultApplExtID = psValue
            Case 25012 : ApplUsageOrders = psValue
            Case 25013 : ApplUsageQuotes = psValue
            Case 25014 : OrderRoutingIndicator = psValue
            Case 1600 : FIXEngineName = psValue
            Case 1601 : FIXEngineVersion = psValue
            Case 1602 : FIXEngineVendor = psValue
            Case 1603 : ApplicationSystemName = psValue
            Case 1604 : ApplicationSystemVersion = psValue
            Case 1605 : ApplicationSystemVendor = psValue
            Case 1614 : ThrottleTimeInterval = psValue
            Case 1613 : ThrottleNoMsgs = psValue
            Case 25002 : ThrottleDisconnectLimit = psValue
            Case 25004 : SessionInstanceID = psValue
            Case 339 : TradSesMode = psValue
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

        ' RawData is masked as *** and left out when blank, so the summary never holds its
        ' value; an absent attribute means nothing was set.
        If Not String.IsNullOrWhiteSpace(RawData) Then
            XMLUtil.SaveAttribute(loNode, "RawData", "***")
        End If

        XMLUtil.SaveAttribute(loNode, "EncryptMethod", EncryptMethod)
        XMLUtil.SaveAttribute(loNode, "HeartBtInt", HeartBtInt)
        XMLUtil.SaveAttribute(loNode, "ResetSeqNumFlag", ResetSeqNumFlag)
        XMLUtil.SaveAttribute(loNode, "NextExpectedMsgSeqNum", NextExpectedMsgSeqNum)
        XMLUtil.SaveAttribute(loNode, "TestMessageIndicator", TestMessageIndicator)

        XMLUtil.SaveAttribute(loNode, "UserName", UserName)
        ' Both passwords are masked the same way, while UserName above is logged in clear.
        If Not String.IsNullOrWhiteSpace(Password) Then
            XMLUtil.SaveAttribute(loNode, "Password", "***")
        End If
        If Not String.IsNullOrWhiteSpace(NewPassword) Then
            XMLUtil.SaveAttribute(loNode, "NewPassword", "***")
        End If

        XMLUtil.SaveAttribute(loNode, "UDFSupportIndicator", UDFSupportIndicator)
        XMLUtil.SaveAttribute(loNode, "SuppressOrderStatus", SuppressOrderStatus)

        XMLUtil.SaveAttribute(loNode, "CancelOnDisconnect", CancelOnDisconnect)
        XMLUtil.SaveAttribute(loNode, "TradingSystemName", TradingSystemName)
        XMLUtil.SaveAttribute(loNode, "TradingSystemVersion", TradingSystemVersion)
        XMLUtil.SaveAttribute(loNode, "TradingSystemVendor", TradingSystemVendor)
        XMLUtil.SaveAttribute(loNode, "SessionStatus", SessionStatus)

        XMLUtil.SaveAttribute(loNode, "PartyIDSessionID", PartyIDSessionID)
        XMLUtil.SaveAttribute(loNode, "DefaultCstmApplVerID", DefaultCstmApplVerID)
        XMLUtil.SaveAttribute(loNode, "DefaultApplExtID", DefaultApplExtID)
        XMLUtil.SaveAttribute(loNode, "ApplUsageOrders", ApplUsageOrders)
        XMLUtil.SaveAttribute(loNode, "ApplUsageQuotes", ApplUsageQuotes)
        XMLUtil.SaveAttribute(loNode, "OrderRoutingIndicator", OrderRoutingIndicator)

        XMLUtil.SaveAttribute(loNode, "FIXEngineName", FIXEngineName)
        XMLUtil.SaveAttribute(loNode, "FIXEngineVersion", FIXEngineVersion)
        XMLUtil.SaveAttribute(loNode, "FIXEngineVendor", FIXEngineVendor)

        XMLUtil.SaveAttribute(loNode, "ApplicationSystemName", ApplicationSystemName)
        XMLUtil.SaveAttribute(loNode, "ApplicationSystemVersion", ApplicationSystemVersion)
        XMLUtil.SaveAttribute(loNode, "ApplicationSystemVendor", ApplicationSystemVendor)

        XMLUtil.SaveAttribute(loNode, "ThrottleTimeInterval", ThrottleTimeInterval)
        XMLUtil.SaveAttribute(loNode, "ThrottleNoMsgs", ThrottleNoMsgs)
        XMLUtil.SaveAttribute(loNode, "ThrottleDisconnectLimit", ThrottleDisconnectLimit)

        XMLUtil.SaveAttribute(loNode, "SessionInstanceID", SessionInstanceID)
        XMLUtil.SaveAttribute(loNode, "TradSesMode", TradSesMode)


        ' Each group entry adds its own XML under this node, in list order.
        For Each loMsgType As FIXMsgType In MsgTypes
            loMsgType.AddMessageXML(loNode)
        Next

        Return loNode.OuterXml
    End Function

End Class
