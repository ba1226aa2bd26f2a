Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' MsgICEImpactOpenInterest
''' </summary>
Public Class MsgICEImpactOpenInterest
    Inherits MsgICEImpactMarketMessage

    Public OpenInterest As Integer
    Public OpenInterestChange As Integer
    Public [DateTime] As Int64
    Public OpenInterestDate As String

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactOpenInterest, MessageCategory.Depth)
    End Sub

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOpenInterest, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Set Message Version specific defaults for the message fields.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.BaseInitMessageData()
        'START UserCode(InitMessageData)

        'END UserCode
    End Sub

    ''' <summary>
    ''' Builds the message in to a byte array to be sent from this class's public instance
    ''' variables. Overrides method in base class.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        'START UserCode(BuildMessageBytes)
        Dim oStream As New MemoryStream()
        Dim oWriter As New BinaryWriter(oStream)

        ' ParseMessageBytes reads these at MarketID 0, OpenInterest 4, OpenInterestChange 8
        ' and DateTime 12.
        Me.EncodeIntegerValue(MarketID, oWriter)   'Base
        Me.EncodeIntegerValue(OpenInterest, oWriter)
        Me.EncodeIntegerValue(OpenInterestChange, oWriter)
        Me.EncodeLongValue([DateTime], oWriter)

        Return oStream.ToArray
        'END UserCode
    End Function

    ''' <summary>
    ''' Parse the message data in the specified byte array and load it into the
    ''' corresponding local public instance variables. Overrides base class.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'START UserCode(ParseMessageBytes)
        Me.MarketID = Me.DecodeIntegerValue(pbData, 0)
        ' Only the date read below is guarded; fewer than 20 bytes makes one of these decodes
        ' throw.
        Me.OpenInterest = Me.DecodeIntegerValue(pbData, 4)
        Me.OpenInterestChange = Me.DecodeIntegerValue(pbData, 8)
        Me.DateTime = Me.DecodeLongValue(pbData, 12)
        ' The date is an optional 10-byte text at offset 20, after 4 + 4 + 4 + 8 bytes of
        ' numbers. If the payload ends before a zero byte within that width the read throws,
        ' the exception is dropped and OpenInterestDate keeps whatever value it already held.
        Try
            Me.OpenInterestDate = Me.DecodeStringValue(pbData, 20, 10)
        Catch ex As Exception
            'Do nothing - this is a non-essential field
        End Try
        'END UserCode
    End Sub

    ''' <summary>
    ''' Parse the public instance variables of the message as XML.
    ''' Overrides base class.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        'START UserCode(BuildMessageXml)
        Dim XMLDoc As New XmlDocument
        Dim MsgNode As XmlNode = XMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        XMLDoc.AppendChild(MsgNode)

        XMLUtil.SaveAttribute(MsgNode, "MarketID", Me.MarketID.ToString)
        XMLUtil.SaveAttribute(MsgNode, "OpenInterest", Me.OpenInterest.ToString)
        XMLUtil.SaveAttribute(MsgNode, "OpenInterestChange", Me.OpenInterestChange.ToString)
        XMLUtil.SaveAttribute(MsgNode, "DateTime", Me.DateTime.ToString)
        XMLUtil.SaveAttribute(MsgNode, "OpenInterestDate", Me.OpenInterestDate)
        Return MsgNode.OuterXml
        'END UserCode
    End Function

End Class
