''' <summary>
''' Carries one account's settings: reporting codes (CTI, Origin, AccountCode and BillingFee, plus
''' secondary copies), allocation and reference strings, an open/close flag and SMPID.
''' BuildMessageBytes writes the fields in a fixed order. Strings use BinaryWriter's length-prefixed
''' UTF-8 form and enums are written as Int32. ParseMessageBytes must read them back in exactly that
''' order, because nothing in the stream marks where one field ends and the next begins. It checks
''' MessageVersion to decide whether OpenClose and SMPID are read, and BuildMessageXML renders the
''' same fields as attributes of one element.
''' </summary>
Public Class MsgAccountInstruction
    Inherits Message
    '- constants ------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Int16 = 3

    '- properties -----------------------------------------
    Public AccountID As String                                  'unique within TPM to identify account (<ExchangeID>.<Token>)
    Public ExchangeID As String                                 'exchange login ID
    Public CTI As CTI                                           'account code for SIAC reporting
    Public Origin As Origin                                     'cmta for INET reporting
    Public AccountCode As AccountCode
    Public MemberAllocation As String
    Public TraderAllocation As String
    Public CustomerReference As String
    Public BillingFee As BillingFee
    Public OmnibusAccount As String
    Public ExecutingGroupID As String
    Public AlternateAccount As String
    Public PrimaryUsers As String                                   'made it plural, seems to be settable value when modifying account
    'ver 2 is the first with the secondary origin , which was AccountEx before
    Public SecondaryCTI As CTI
    Public SecondaryOrigin As Origin
    Public SecondaryAccountCode As AccountCode
    'ver 3 added SMPID
    Public SecondaryBillingFee As BillingFee
    Public OpenClose As OpenClose

    Public SMPID As String
    '- construction / destruction -------------------------
    Public Sub New()
        'compose the message
        MyBase.New(MessageType.AccountInstruction, MessageCategory.Account, mciMessageVersion)

    End Sub
    ''' <summary>
    ''' Receiving constructor: it hands the base both the sender's version and this class's current
    ''' version (3) together with the raw bytes, and ParseMessageBytes later branches on
    ''' MessageVersion to cope with older layouts.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        'parse the data 
        MyBase.New(MessageType.AccountInstruction, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    '- message maintenance --------------------------------
    Protected Overrides Sub InitMessageData()
        ' Only the string fields get defaults here; the enum fields keep their type's zero value
        ' until set or parsed.
        AccountID = ""
        ExchangeID = ""
        MemberAllocation = ""
        TraderAllocation = ""
        CustomerReference = ""
        OmnibusAccount = ""
        ExecutingGroupID = ""
        AlternateAccount = ""
        PrimaryUsers = ""
        SMPID = ""

    End Sub

    ''' <summary>
    ''' The write order below is the wire layout, so any new field belongs at the end, with its read
    ''' in ParseMessageBytes gated on a new MessageVersion check, or older payloads would be
    ''' misread.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBW As IO.BinaryWriter

        loMS = New IO.MemoryStream
        loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

        loBW.Write(IfNull(AccountID, ""))
        loBW.Write(IfNull(ExchangeID, ""))
        ' Enums go out as their numeric value, so a member with value 2 becomes the four
        ' little-endian bytes 02 00 00 00.
        loBW.Write(Convert.ToInt32(CTI))
        loBW.Write(Convert.ToInt32(Origin))
        loBW.Write(Convert.ToInt32(AccountCode))
        loBW.Write(IfNull(MemberAllocation, ""))
        loBW.Write(IfNull(TraderAllocation, ""))
        loBW.Write(IfNull(CustomerReference, ""))
        loBW.Write(Convert.ToInt32(BillingFee))
        loBW.Write(IfNull(OmnibusAccount, ""))
        loBW.Write(IfNull(ExecutingGroupID, ""))
        loBW.Write(IfNull(AlternateAccount, ""))
        loBW.Write(IfNull(PrimaryUsers, ""))
        ' The secondary codes and OpenClose are written at every send, with nothing conditional on
        ' version.
        loBW.Write(Convert.ToInt32(SecondaryCTI))
        loBW.Write(Convert.ToInt32(SecondaryOrigin))
        loBW.Write(Convert.ToInt32(SecondaryAccountCode))
        loBW.Write(Convert.ToInt32(SecondaryBillingFee))
        loBW.Write(Convert.ToInt32(OpenClose))

        ' SMPID goes through WriteShortString rather than BinaryWriter.Write, so the reader must
        ' use the matching ReadShortString to stay aligned.
        WriteShortString(loBW, SMPID)


        Return loMS.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBR As IO.BinaryReader

        '- parse the data --------------------------------
        loMS = New IO.MemoryStream(pbData)
        loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

        ' AccountID and ExecutingGroupID are upper-cased on receipt, so an ID sent as "ab.x" is
        ' held as "AB.X" by the receiver while the sender's copy keeps its case.
        AccountID = UCase(loBR.ReadString)
        ExchangeID = loBR.ReadString
        ' CType does not check that the integer is a defined member, so an unknown code is kept as
        ' a bare number and BuildMessageXML prints it as that number.
        CTI = CType(loBR.ReadInt32, CTI)
        Origin = CType(loBR.ReadInt32, Origin)
        AccountCode = CType(loBR.ReadInt32, AccountCode)
        MemberAllocation = loBR.ReadString
        TraderAllocation = loBR.ReadString
        CustomerReference = loBR.ReadString
        BillingFee = CType(loBR.ReadInt32, BillingFee)
        OmnibusAccount = loBR.ReadString
        ExecutingGroupID = UCase(loBR.ReadString)
        AlternateAccount = loBR.ReadString
        PrimaryUsers = loBR.ReadString
        '- ver 2 -----------------------------------------
        SecondaryCTI = CType(loBR.ReadInt32, CTI)
        SecondaryOrigin = CType(loBR.ReadInt32, Origin)
        SecondaryAccountCode = CType(loBR.ReadInt32, AccountCode)
        SecondaryBillingFee = CType(loBR.ReadInt32, BillingFee)
        'if message version 2 read int from stream else nothing was written to the stream
        If MessageVersion > 1 Then
            OpenClose = CType(loBR.ReadInt32, OpenClose)
        Else
            ' For version 1 no OpenClose value is read from the stream, and the field is set to
            ' Open instead.
            OpenClose = OpenClose.Open
        End If

        '- ver 3 -----------------------------------------
        If MessageVersion > 2 Then
            ' SMPID is read only from version 3 payloads; older ones leave it empty, matching the
            ' InitMessageData default.
            SMPID = ReadShortString(loBR)
        Else
            SMPID = ""
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        '- local data ----------------------------------
        Dim loXMLDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode

        ' The root element is named after the MessageType text, and every field becomes a string
        ' attribute on it, with enums written by member name.
        loRoot = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loRoot)

        '- build the xml string -----------------------
        XMLUtil.SaveAttribute(loRoot, "AccountID", AccountID)
        XMLUtil.SaveAttribute(loRoot, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loRoot, "CTI", CTI.ToString)
        XMLUtil.SaveAttribute(loRoot, "Origin", Origin.ToString)
        XMLUtil.SaveAttribute(loRoot, "AccountCode", AccountCode.ToString)
        XMLUtil.SaveAttribute(loRoot, "MemberAllocation", MemberAllocation)
        XMLUtil.SaveAttribute(loRoot, "TraderAllocation", TraderAllocation)
        XMLUtil.SaveAttribute(loRoot, "CustomerReference", CustomerReference)
        XMLUtil.SaveAttribute(loRoot, "BillingFee", BillingFee.ToString)
        XMLUtil.SaveAttribute(loRoot, "OmnibusAccount", OmnibusAccount)
        XMLUtil.SaveAttribute(loRoot, "ExecutingGroupID", ExecutingGroupID)
        XMLUtil.SaveAttribute(loRoot, "AlternateAccount", AlternateAccount)
        XMLUtil.SaveAttribute(loRoot, "PrimaryUsers", PrimaryUsers)
        XMLUtil.SaveAttribute(loRoot, "SecondaryCTI", SecondaryCTI.ToString)
        XMLUtil.SaveAttribute(loRoot, "SecondaryOrigin", SecondaryOrigin.ToString)
        XMLUtil.SaveAttribute(loRoot, "SecondaryAccountCode", SecondaryAccountCode.ToString)
        XMLUtil.SaveAttribute(loRoot, "SecondaryBillingFee", SecondaryBillingFee.ToString)
        XMLUtil.SaveAttribute(loRoot, "OpenClose", OpenClose.ToString)
        XMLUtil.SaveAttribute(loRoot, "SMPID", SMPID)

        ' OuterXml returns just the element markup, without an XML declaration.
        Return loRoot.OuterXml
    End Function


End Class
