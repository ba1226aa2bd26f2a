Imports System.Text
Imports System.Xml

''' <summary>
''' Requests a cross for an instrument of a market segment
''' </summary>
Public Class MsgFIXMarketDataCrossRequest
    Inherits MsgFIXBase

    ''' <summary>Identifier for Market segment.
    ''' </summary>
    Public MarketSegmentID As String

    ''' <summary>Unique For ETI,EMDI
    ''' Unique identifier of the instrument as assigned by an exchange.
    ''' </summary>
    Public SecurityID As String


    ''' <summary>"8" - ETI,EMDI
    ''' Exchange level identifier of financial instruments.
    ''' </summary>
    Public SecurityIDSource As String


    ''' <summary>
    ''' To Enter a cross order
    ''' </summary>
    Public OrderQty As String

    '''	<summary>
    ''' Time of message transmission (always expressed in UTC (Universal Time Coordinated)) GMTTransactTime (60)
    ''' </summary>
    ''' <remarks>eg. YYYYMMDDHH:MM:SS.sss</remarks>
    Public TransactTime As String

    'Tag	Tag Name	R/R			Req'd	Vers	Id/Name	Format	Length
    '25015	RegulatoryText	Optional	Y	FIX40+	Rules=Regulatory text in case of automated trading (as consented by the provided AlgorithmID)	String	<=200
    Public RegulatoryText As String


    ''' <summary>Creates a new instance of the class</summary>
    Public Sub New()
        MyBase.New(MessageType.FIXMarketDataCrossRequest, MessageCategory.Order)
    End Sub

    ''' <summary>Creates a new instance of the class using the given data</summary>
    ''' <param name="piMessageVersion">The MessageVersion of the new message</param>
    ''' <param name="pbData">The data to use to initialize the new class</param>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.FIXMarketDataCrossRequest, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>Initializes the class members</summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        MarketSegmentID = ""
        SecurityID = ""
        SecurityIDSource = ""
        ' Held as text with no numeric check, and sent as tag 38.
        OrderQty = ""
        TransactTime = ""
        RegulatoryText = ""
    End Sub

    ''' <summary>Populates MessageBytes from class members</summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsMessage As New StringBuilder
        lsMessage.Append(BaseBuildMessage())

        Dim loVersion As FIXUtil.FixMessageVersion = MessageVersion

        ' Only EurexEMDI gets a body; any other version sends the base header alone.
        Select Case loVersion
            Case FIXUtil.FixMessageVersion.EurexEMDI
                ' MarketSegmentID 1300, SecurityID 48 and OrderQty 38 are passed without the
                ' True flag, unlike the other three tags.
                AddTag(lsMessage, "1300", MarketSegmentID)
                AddTag(lsMessage, "48", SecurityID)
                ' Expected to be "8" for ETI and EMDI per the field comment; the value is sent
                ' as set.
                AddTag(lsMessage, "22", SecurityIDSource, True)
                AddTag(lsMessage, "38", OrderQty)
                AddTag(lsMessage, "60", TransactTime, True)
                ' Passed as set; the spec table on the field limits it to 200 characters.
                AddTag(lsMessage, "25015", RegulatoryText, True)
        End Select

        Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString)
    End Function

    ''' <summary>Return the XML containing all data members</summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc = New XmlDocument
        Dim loNode As XmlNode
        loNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

        loXMLDoc.AppendChild(loNode)
        SaveBaseAttributes(loNode)

        XMLUtil.SaveAttribute(loNode, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(loNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(loNode, "SecurityIDSource", Me.SecurityIDSource)
        XMLUtil.SaveAttribute(loNode, "OrderQty", Me.OrderQty)
        XMLUtil.SaveAttribute(loNode, "TransactTime", Me.TransactTime)
        XMLUtil.SaveAttribute(loNode, "RegulatoryText", Me.RegulatoryText)

        Return loNode.OuterXml
    End Function

    ''' <summary>
    ''' Reads the same tags EurexEMDI writes, whatever the message version; other tags return
    ''' False.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        Select Case piTag
            Case 1300 : MarketSegmentID = psValue
            Case 48 : SecurityID = psValue
            Case 22 : SecurityIDSource = psValue
            Case 38 : OrderQty = psValue
            Case 60 : TransactTime = psValue
            Case 25015 : RegulatoryText = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function

End Class
