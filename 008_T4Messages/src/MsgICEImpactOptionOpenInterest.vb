Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' MsgICEImpactOptionOpenInterest
''' </summary>
Public Class MsgICEImpactOptionOpenInterest
    Inherits MsgICEImpactMarketMessage

    ''' <summary>
    ''' Unlike MsgICEImpactOpenInterest there is no OpenInterestChange, so DateTime sits at
    ''' offset 8 and the date at 16.
    ''' </summary>
    Public OpenInterest As Int32
    Public [DateTime] As Int64
    Public OpenInterestDate As String

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactOptionOpenInterest, MessageCategory.Misc)
    End Sub

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOptionOpenInterest, MessageCategory.Misc, piMessageVersion, pbData)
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

        Me.EncodeIntegerValue(Me.MarketID, oWriter)   'Base
        Me.EncodeIntegerValue(Me.OpenInterest, oWriter)
        Me.EncodeLongValue(Me.DateTime, oWriter)
        ' The date always takes its full 10-byte width, giving a 26-byte payload.
        Me.EncodeStringValue(Me.OpenInterestDate, 10, oWriter)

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
        ' Fewer than 16 bytes makes a numeric decode throw; only the date read below is
        ' guarded.
        Me.OpenInterest = Me.DecodeIntegerValue(pbData, 4)
        Me.DateTime = Me.DecodeLongValue(pbData, 8)
        ' If the payload ends inside the date's width before a zero byte, the read throws and
        ' the date becomes an empty string, while the fields above keep their decoded values.
        Try
            Me.OpenInterestDate = Me.DecodeStringValue(pbData, 16, 10)
        Catch ex As Exception
            Me.OpenInterestDate = ""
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

        XMLUtil.SaveAttribute(MsgNode, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(MsgNode, "OpenInterest", Me.OpenInterest)
        XMLUtil.SaveAttribute(MsgNode, "DateTime", Me.DateTime)
        XMLUtil.SaveAttribute(MsgNode, "OpenInterestDate", Me.OpenInterestDate)
        Return MsgNode.OuterXml
        'END UserCode
    End Function

End Class
