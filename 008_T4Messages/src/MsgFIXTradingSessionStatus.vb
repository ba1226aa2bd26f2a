' Carries a trading session status in the Depth category. It holds a session ID and a status,
' fields used only by version 10, and three more that are only read in. ParseTag maps each
' incoming tag onto a field, and BuildMessageBytes writes a version-dependent tag list after the
' base fields. BuildMessageXML writes every field as an attribute, and InitMessageData resets all
' ten fields to empty strings.
Imports System.Text
Imports System.Xml

Public Class MsgFIXTradingSessionStatus
    Inherits MsgFIXBase

#Region " Standard Fields (Version Specific) "
    Public TradSesReqID As String   'Versions 5
#End Region

#Region " Custom Fields (Version Specific) "
    Public TradingSessionID As String   'Versions 5 and 10
    Public TradSessStatus As String     'Versions 5, 10
    Public MarketSegmentID As String    'Versions 10
    Public TradingSessionSubID As String    'Versions 10
    Public FastMarketIndicator As String    'Versions 10
    Public TransactTime As String           'Versions 10
    ''' <summary>
    ''' ParseTag fills these three from tags 75, 1368 and 28722, and the XML saves them, but no
    ''' BuildMessageBytes branch writes them. They are therefore dropped when the message is rebuilt
    ''' as bytes.
    ''' </summary>
    Public TradeDate As String
    Public TradSesEvent As String
    Public RefApplLastMsgID As String
#End Region

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXTradingSessionStatus, T4.Messages.MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXTradingSessionStatus, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        TradSesReqID = ""
        TradingSessionID = ""
        TradSessStatus = ""
        MarketSegmentID = ""
        TradingSessionSubID = ""
        FastMarketIndicator = ""
        TransactTime = ""
        TradeDate = ""
        TradSesEvent = ""
        RefApplLastMsgID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        'Derived classes must add each field in order

        Dim lsMessage As New Text.StringBuilder
        lsMessage.Append(BaseBuildMessage())

        ' Version 5 writes 335, 336 and 340. Version 10 leaves out the request ID and writes 1300,
        ' 336, 625, 340, 28828 and 60 in that order. Any other version produces the base part
        ' only.
        Select Case MessageVersion
            Case 5
                AddTag(lsMessage, "335", TradSesReqID, False)
                AddTag(lsMessage, "336", TradingSessionID, False)
                AddTag(lsMessage, "340", TradSessStatus, False)
            Case 10
                AddTag(lsMessage, "1300", MarketSegmentID, False)
                AddTag(lsMessage, "336", TradingSessionID, False)
                AddTag(lsMessage, "625", TradingSessionSubID, False)
                AddTag(lsMessage, "340", TradSessStatus, False)
                AddTag(lsMessage, "28828", FastMarketIndicator, False)
                AddTag(lsMessage, "60", TransactTime, False)
        End Select

        Return Encoding.ASCII.GetBytes(lsMessage.ToString())
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                           ByVal psValue As String) As Boolean

        ' Tags are taken whatever the version. A version 10 field parsed while MessageVersion is 5
        ' is kept and appears in the XML, but not in the rebuilt bytes.
        Select Case piTag
            Case 335
                TradSesReqID = psValue
            Case 336
                TradingSessionID = psValue
            Case 340
                TradSessStatus = psValue
            Case 1300
                MarketSegmentID = psValue
            Case 625
                TradingSessionSubID = psValue
            Case 28828
                FastMarketIndicator = psValue
            Case 60
                TransactTime = psValue
            Case 75
                TradeDate = psValue
            Case 1368
                TradSesEvent = psValue
            Case 28722
                RefApplLastMsgID = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim xmldoc As New XmlDocument
        Dim root As XmlNode

        'Root node is message type
        root = xmldoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xmldoc.AppendChild(root)

        SaveBaseAttributes(root)

        ' All fields are saved whatever the version, in three groups: the version 5 fields, the
        ' version 10 fields, and the fields that are only parsed.
        XMLUtil.SaveAttribute(root, "TradSesReqID", TradSesReqID, False)
        XMLUtil.SaveAttribute(root, "TradingSessionID", TradingSessionID, False)
        XMLUtil.SaveAttribute(root, "TradSessStatus", TradSessStatus, False)

        XMLUtil.SaveAttribute(root, "MarketSegmentID", MarketSegmentID, False)
        XMLUtil.SaveAttribute(root, "TradingSessionSubID", TradingSessionSubID, False)
        XMLUtil.SaveAttribute(root, "FastMarketIndicator", FastMarketIndicator, False)
        XMLUtil.SaveAttribute(root, "TransactTime", TransactTime, False)

        XMLUtil.SaveAttribute(root, "TradeDate", TradeDate, False)
        XMLUtil.SaveAttribute(root, "TradSesEvent", TradSesEvent, False)
        XMLUtil.SaveAttribute(root, "RefApplLastMsgID", RefApplLastMsgID, False)

        Return root.OuterXml
    End Function

End Class
