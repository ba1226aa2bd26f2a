' Builds and reads the login request, whose body depends on MessageVersion. Version 1 carries the
' request sequence id, user name, password, a feed version and eight on/off options; version 2
' carries only the sequence id, user name and password. BuildMessageBytes and ParseMessageBytes
' both branch on the version and must keep matching layouts, and any other version writes an empty
' body and reads nothing. InitMessageData supplies the defaults, and BuildMessageXML always writes
' every field whatever the version.
Imports T4.Messages
Imports System.IO
Imports System.Xml
Imports System.Linq


    'Begin class definitions for MsgICEImpactLogin

    Public Class MsgICEImpactLogin
        Inherits MsgICEImpactRequestMessageBase

        Public Sub New()
            MyBase.New(MessageType.ICEImpactLogin, MessageCategory.Misc)
        End Sub

        Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
            MyBase.New(MessageType.ICEImpactLogin, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        ''' <summary>
        ''' Six options start on, while GetMarketEventMessages and GetStripInfoMessages start off.
        ''' The strings start empty so the XML can be written before they are set.
        ''' </summary>
        Protected Overrides Sub InitMessageData()
            BaseInitMessageData()
            Me.UserName = String.Empty
            Me.Password = String.Empty
            Me.GetMarketStatsUpdate = True
            Me.MktDataBuffering = True
            Me.FeedVersion = String.Empty
            Me.GetMessageBundleMarker = True
            Me.GetImpliedOrders = True
            Me.GetUnofficialSettlementPrices = True
            Me.GetQvMessages = True
            Me.GetMarketEventMessages = False
            Me.GetStripInfoMessages = False
        End Sub


        Public UserName As String
        Public Password As String
        Public GetMarketStatsUpdate As Boolean
        Public MktDataBuffering As Boolean ' false: Streaming / true: Buffered Mode
        Public FeedVersion As String
        Public GetMessageBundleMarker As Boolean
        Public GetImpliedOrders As Boolean ' Send Implied Orders.
        Public GetUnofficialSettlementPrices As Boolean
        Public GetQvMessages As Boolean ' Send Quote Volume Messages.
        Public GetMarketEventMessages As Boolean
        Public GetStripInfoMessages As Boolean


        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim lMemoryStream As New MemoryStream()
            Dim lBinaryWriter As New BinaryWriter(lMemoryStream)

            Select Case Me.MessageVersion

                Case 1
                    ' RequestSeqID is not declared in this class; it comes from
                    ' MsgICEImpactRequestMessageBase.
                    EncodeIntegerValue(Me.RequestSeqID, lBinaryWriter)
                    ' User name and password each fill 30-character slots, which puts the password
                    ' at 34 and the first option at 64.
                    EncodeStringValue(Me.UserName, 30, lBinaryWriter)
                    EncodeStringValue(Me.Password, 30, lBinaryWriter)
                    ' Each Boolean takes one byte, as the parser's back-to-back offsets 64 and 65
                    ' show.
                    EncodeBooleanValue(Me.GetMarketStatsUpdate, lBinaryWriter)
                    EncodeBooleanValue(Me.MktDataBuffering, lBinaryWriter)
                    ' FeedVersion fills 12 characters at bytes 66 to 77. The remaining six options
                    ' follow at 78 through 83, so the version 1 body is 84 bytes.
                    EncodeStringValue(Me.FeedVersion, 12, lBinaryWriter)
                    EncodeBooleanValue(Me.GetMessageBundleMarker, lBinaryWriter)
                    EncodeBooleanValue(Me.GetImpliedOrders, lBinaryWriter)
                    EncodeBooleanValue(Me.GetUnofficialSettlementPrices, lBinaryWriter)
                    EncodeBooleanValue(Me.GetQvMessages, lBinaryWriter)
                    EncodeBooleanValue(Me.GetMarketEventMessages, lBinaryWriter)
                    EncodeBooleanValue(Me.GetStripInfoMessages, lBinaryWriter)

                ' Version 2 stops after the password, which gives a 64-byte body; FeedVersion and
                ' the options are not sent.
                Case 2
                    EncodeIntegerValue(Me.RequestSeqID, lBinaryWriter)
                    EncodeStringValue(Me.UserName, 30, lBinaryWriter)
                    EncodeStringValue(Me.Password, 30, lBinaryWriter)

            End Select
            Return lMemoryStream.ToArray()

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

            Select Case Me.MessageVersion

                Case 1
                    Me.RequestSeqID = DecodeIntegerValue(pbData, 0)
                    Me.UserName = DecodeStringValue(pbData, 4, 30)
                    Me.Password = DecodeStringValue(pbData, 34, 30)
                    Me.GetMarketStatsUpdate = DecodeBooleanValue(pbData, 64)
                    Me.MktDataBuffering = DecodeBooleanValue(pbData, 65)
                    Me.FeedVersion = DecodeStringValue(pbData, 66, 12)
                    Me.GetMessageBundleMarker = DecodeBooleanValue(pbData, 78)
                    Me.GetImpliedOrders = DecodeBooleanValue(pbData, 79)
                    Me.GetUnofficialSettlementPrices = DecodeBooleanValue(pbData, 80)
                    Me.GetQvMessages = DecodeBooleanValue(pbData, 81)
                    Me.GetMarketEventMessages = DecodeBooleanValue(pbData, 82)
                    Me.GetStripInfoMessages = DecodeBooleanValue(pbData, 83)

                ' Only three fields are read for version 2. Nothing here resets FeedVersion or the
                ' options, so they keep whatever values this instance already held.
                Case 2
                    Me.RequestSeqID = DecodeIntegerValue(pbData, 0)
                    Me.UserName = DecodeStringValue(pbData, 4, 30)
                    Me.Password = DecodeStringValue(pbData, 34, 30)

            End Select

        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim lXMLDoc As New XmlDocument()
            Dim lXMLMsg As XmlNode = lXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
            lXMLDoc.AppendChild(lXMLMsg)

            ' Every field is written whatever the MessageVersion is. For version 2, the options
            ' shown are the values held on the instance, not values that were on the wire.
            XMLUtil.SaveAttribute(lXMLMsg, "RequestSeqID", Me.RequestSeqID.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "UserName", Me.UserName)
            XMLUtil.SaveAttribute(lXMLMsg, "Password", Me.Password)
            XMLUtil.SaveAttribute(lXMLMsg, "GetMarketStatsUpdate", Me.GetMarketStatsUpdate.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "MktDataBuffering", Me.MktDataBuffering.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "FeedVersion", Me.FeedVersion)
            XMLUtil.SaveAttribute(lXMLMsg, "GetMessageBundleMarker", Me.GetMessageBundleMarker.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "GetImpliedOrders", Me.GetImpliedOrders.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "GetUnofficialSettlementPrices", Me.GetUnofficialSettlementPrices.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "GetQvMessages", Me.GetQvMessages.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "GetMarketEventMessages", Me.GetMarketEventMessages.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "GetStripInfoMessages", Me.GetStripInfoMessages.ToString())

            Return lXMLMsg.OuterXml()

        End Function

    End Class

    ' End of class MsgICEImpactLogin

