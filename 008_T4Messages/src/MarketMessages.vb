' Defines market-data messages that each turn their fields into a binary payload and back, and
' into a single XML element for display. Every class pairs BuildMessageBytes with
' ParseMessageBytes: one writes fields in a fixed order through a BinaryWriter over a MemoryStream
' with UTF-8 text, and the other reads them back in exactly that order, so the two methods must
' always change together. The parameterless constructor serves a message being built for sending,
' while the version-and-bytes constructor passes a received payload and its version to the base
' class. The "2" classes wrap a MsgMarketHighLow or MsgMarketSettlement and carry a numeric
' MarketIdent in place of the string MarketID. MsgMarketDetailsMulti packs other messages, each
' with its own type, version and length, into one payload.
Imports Message = T4.Messages.Message
Imports MessageArray = T4.Messages.MessageArray
Imports MessageType = T4.Messages.MessageType
Imports MessageCategory = T4.Messages.MessageCategory
Imports System.xml

''' <summary>
''' Carries a string MarketID together with its Int32 MarketIdent; for a MarketID of "ES" the
''' payload is 7 bytes: a 1-byte length prefix, 2 UTF-8 bytes, then 4 bytes of MarketIdent.
''' </summary>
Public Class MsgMarketIdent
    Inherits MsgMarketBase
    'MsgMarketIdent
    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.New(MessageType.MarketIdent, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketIdent, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        'No init necessary
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8())

        ' The String overload of Write puts a length prefix before the UTF-8 bytes, and ReadString
        ' in ParseMessageBytes reads that prefix back, so the two sides must use the same
        ' overload.
        loWriter.Write(IfNull(MarketID, ""))
        loWriter.Write(MarketIdent)

        Return loMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As New System.IO.MemoryStream(pbData)
        Dim loReader As New IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

        ' Read in write order; reading the Int32 before the string would take the length prefix as
        ' part of the number.
        MarketID = loReader.ReadString
        MarketIdent = loReader.ReadInt32
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode

        ' The element is named after the message type and holds every field as an attribute;
        ' OuterXml returns just that element, without an XML declaration.
        loNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loNode, "MarketIdent", MarketIdent.ToString)

        Return loNode.OuterXml
    End Function
End Class

''' <summary>
''' Layout is MarketID, High, Low and Open ticks, an Int64 slot and two dates; after a MarketID of
''' "ES" (3 bytes) come 12 bytes of ticks and 24 bytes of Int64s, 39 bytes in all.
''' </summary>
Public Class MsgMarketHighLow
    Inherits MsgMarketBase
    'MsgMarketHighLow
    Private Const mciMessageVersion As Short = 3

    Public OpenTicks As Integer
    Public HighTicks As Integer
    Public LowTicks As Integer
    Public TradeDate As Date
    Public Time As Date

    Public Sub New()
        MyBase.New(MessageType.MarketHighLow, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketHighLow, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8())

        loWriter.Write(IfNull(MarketID, ""))
        loWriter.Write(HighTicks)
        loWriter.Write(LowTicks)
        loWriter.Write(OpenTicks)
        ' The slot always holds -2 when written, and every parser here reads and discards 8 bytes
        ' at this position; removing it would shift TradeDate and Time by 8 bytes for any reader.
        loWriter.Write(CLng(-2))
        ' Only the Ticks count travels, so a date read back by New Date(ticks) has DateTimeKind
        ' Unspecified whatever kind it was sent with.
        loWriter.Write(TradeDate.Ticks)
        loWriter.Write(Time.Ticks)

        Return loMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As New IO.MemoryStream(pbData)
        Dim loReader As New IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

        ' The ticks are read High, Low, Open to match the write order, not the Open, High, Low
        ' order of the field declarations.
        MarketID = loReader.ReadString
        HighTicks = loReader.ReadInt32
        LowTicks = loReader.ReadInt32
        OpenTicks = loReader.ReadInt32
        ' Steps over the fixed Int64 -2.
        loReader.ReadInt64()
        TradeDate = New Date(loReader.ReadInt64)
        Time = New Date(loReader.ReadInt64)
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode

        loNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loNode, "MarketIdent", MarketIdent)

        XMLUtil.SaveAttribute(loNode, "HighTicks", HighTicks.ToString)
        XMLUtil.SaveAttribute(loNode, "LowTicks", LowTicks.ToString)
        XMLUtil.SaveAttribute(loNode, "OpenTicks", OpenTicks.ToString)
        XMLUtil.SaveAttribute(loNode, "TradeDate", TradeDate.ToString)
        XMLUtil.SaveAttribute(loNode, "Time", Time.ToString)

        Return loNode.OuterXml
    End Function
End Class

''' <summary>
''' Carries the same values as MsgMarketHighLow but keys them by the Int32 MarketIdent, giving a
''' fixed 40-byte payload: 4 for MarketIdent, 12 for the ticks and 24 for the Int64 slot and two
''' dates.
''' </summary>
Public Class MsgMarketHighLow2
    Inherits MsgMarketBase
    'MsgMarketHighLow2
    Private Const mciMessageVersion As Short = 2

    Public HighLow As MsgMarketHighLow

    Public Sub New()
        MyBase.New(MessageType.MarketHighLow2, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketHighLow2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Used when sending: the wrapped message supplies the values and this message supplies the
    ''' numeric identifier.
    ''' </summary>
    Public Sub New(ByVal piMarketIdent As Integer, ByVal poHighLow As MsgMarketHighLow)
        MyBase.New(MessageType.MarketHighLow2, MessageCategory.Depth, mciMessageVersion)

        MarketIdent = piMarketIdent
        HighLow = poHighLow
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As New System.IO.MemoryStream
        Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8())

        ' After MarketIdent the fields follow the same order as in MsgMarketHighLow after its
        ' MarketID, including the -2 slot.
        loWriter.Write(MarketIdent)
        loWriter.Write(HighLow.HighTicks)
        loWriter.Write(HighLow.LowTicks)
        loWriter.Write(HighLow.OpenTicks)
        loWriter.Write(CLng(-2))
        loWriter.Write(HighLow.TradeDate.Ticks)
        loWriter.Write(HighLow.Time.Ticks)

        Return loMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As New IO.MemoryStream(pbData)
        Dim loReader As New IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

        MarketIdent = loReader.ReadInt32
        ' Each parse creates a new MsgMarketHighLow and fills only its public tick and date
        ' fields, so any earlier HighLow object is replaced, not updated.
        HighLow = New MsgMarketHighLow
        HighLow.HighTicks = loReader.ReadInt32
        HighLow.LowTicks = loReader.ReadInt32
        HighLow.OpenTicks = loReader.ReadInt32
        loReader.ReadInt64()
        HighLow.TradeDate = New Date(loReader.ReadInt64)
        HighLow.Time = New Date(loReader.ReadInt64)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        ' The XML comes from the wrapped message, so the element carries that message's type name
        ' and attributes, not this wrapper's type name.
        Return HighLow.ToXML
    End Function
End Class

''' <summary>
''' Holds settlement, held settlement, open interest, cleared volume and VWAP values in private
''' fields, with properties that raise one of five public change flags when a value actually
''' changes.
''' </summary>
Public Class MsgMarketSettlement
    Inherits MsgMarketBase
    'MsgMarketSettlement
    Private Const mciMessageVersion As Short = 6

    Private miTicks As Int32
    Private mdTime As Date
    Public ExchangeID As String
    Public TradeDate As Date
    Private miHeldTicks As Int32
    Private miOpenInterest As Int32
    Private mdOpenInterestTime As Date
    Private miPrevOpenInterest As Int32
    Private mdPrevOpenInterestTime As Date
    Private miClearedVolume As Int32
    Private mdClearedVolumeTime As Date
    Private miVWAP As Integer
    Private mdVWAPTime As Date

    ''' <summary>
    ''' The flags start False; only the property setters set them True, and only the Changed setter
    ''' clears them.
    ''' </summary>
    Public SettlementChanged As Boolean = False
    Public HeldSettlementChanged As Boolean = False
    Public ClearedVolumeChanged As Boolean = False
    Public OpenInterestChanged As Boolean = False
    Public VWAPChanged As Boolean = False

    Public Sub New()
        MyBase.New(MessageType.MarketSettlement, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketSettlement, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8())

        loWriter.Write(IfNull(MarketID, ""))
        loWriter.Write(miTicks)
        loWriter.Write(mdTime.Ticks)
        ' The -2 slot here sits after the settlement Time and before ExchangeID, and
        ' ParseMessageBytes skips it at the same point.
        loWriter.Write(CLng(-2))
        loWriter.Write(IfNull(ExchangeID, ""))
        loWriter.Write(TradeDate.Ticks)
        loWriter.Write(miHeldTicks)

        ' The write order is the quantities first and then their times, which is not the order of
        ' the XML attributes; excluding the two strings, the numeric fields take 80 bytes.
        loWriter.Write(miOpenInterest)
        loWriter.Write(miClearedVolume)
        loWriter.Write(miVWAP)

        loWriter.Write(mdOpenInterestTime.Ticks)
        loWriter.Write(miPrevOpenInterest)
        loWriter.Write(mdPrevOpenInterestTime.Ticks)

        loWriter.Write(mdClearedVolumeTime.Ticks)
        loWriter.Write(mdVWAPTime.Ticks)

        Return loMemoryStream.ToArray
    End Function

    ''' <summary>
    ''' Fills the backing fields, so the change flags stay as they are.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As New IO.MemoryStream(pbData)
        Dim loReader As New IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

        MarketID = loReader.ReadString
        miTicks = loReader.ReadInt32
        mdTime = New Date(loReader.ReadInt64)
        loReader.ReadInt64()
        ExchangeID = loReader.ReadString
        TradeDate = New Date(loReader.ReadInt64)
        miHeldTicks = loReader.ReadInt32

        miOpenInterest = loReader.ReadInt32
        miClearedVolume = loReader.ReadInt32
        miVWAP = loReader.ReadInt32

        mdOpenInterestTime = New Date(loReader.ReadInt64)
        miPrevOpenInterest = loReader.ReadInt32
        mdPrevOpenInterestTime = New Date(loReader.ReadInt64)

        mdClearedVolumeTime = New Date(loReader.ReadInt64)
        mdVWAPTime = New Date(loReader.ReadInt64)
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode

        loNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loNode, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(loNode, "Ticks", miTicks)
        XMLUtil.SaveAttribute(loNode, "Time", mdTime)
        XMLUtil.SaveAttribute(loNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loNode, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(loNode, "HeldTicks", miHeldTicks)
        XMLUtil.SaveAttribute(loNode, "OpenInterest", miOpenInterest)
        XMLUtil.SaveAttribute(loNode, "OpenInterestTime", mdOpenInterestTime)
        XMLUtil.SaveAttribute(loNode, "ClearedVolume", miClearedVolume)
        XMLUtil.SaveAttribute(loNode, "ClearedVolumeTime", mdClearedVolumeTime)
        XMLUtil.SaveAttribute(loNode, "VWAP", miVWAP)
        XMLUtil.SaveAttribute(loNode, "VWAPTime", mdVWAPTime)

        Return loNode.OuterXml
    End Function

    ''' <summary>
    ''' Reads True when any of the five flags is set. Assigning any value, True or False, clears all
    ''' five; for example, setting Ticks from 0 to 1250 makes Changed True, and Changed = False then
    ''' resets it.
    ''' </summary>
    Public Property Changed As Boolean
        Get
            If SettlementChanged Or HeldSettlementChanged Or ClearedVolumeChanged Or OpenInterestChanged Or VWAPChanged Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal pbChanged As Boolean)
            SettlementChanged = False
            HeldSettlementChanged = False
            ClearedVolumeChanged = False
            OpenInterestChanged = False
            VWAPChanged = False
        End Set
    End Property

    Public Property Ticks As Integer
        Get
            Return miTicks
        End Get
        Set(ByVal piValue As Integer)
            ' Comparing before assigning means that writing the same value again leaves the flag
            ' as it was, so repeated identical updates are not counted as changes.
            If miTicks <> piValue Then
                miTicks = piValue
                SettlementChanged = True
            End If
        End Set
    End Property

    Public Property Time As Date
        Get
            Return mdTime
        End Get
        Set(ByVal pdValue As Date)
            If mdTime <> pdValue Then
                mdTime = pdValue
                SettlementChanged = True
            End If
        End Set
    End Property

    Public Property HeldTicks As Integer
        Get
            Return miHeldTicks
        End Get
        Set(ByVal piValue As Integer)
            If miHeldTicks <> piValue Then
                miHeldTicks = piValue
                HeldSettlementChanged = True
            End If
        End Set
    End Property

    Public Property OpenInterest As Integer
        Get
            Return miOpenInterest
        End Get
        Set(ByVal piValue As Integer)
            If miOpenInterest <> piValue Then
                miOpenInterest = piValue
                OpenInterestChanged = True
            End If
        End Set
    End Property

    Public Property OpenInterestTime As Date
        Get
            Return mdOpenInterestTime
        End Get
        Set(ByVal pdValue As Date)
            If mdOpenInterestTime <> pdValue Then
                mdOpenInterestTime = pdValue
                OpenInterestChanged = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' PrevOpenInterest and both open-interest times share OpenInterestChanged with OpenInterest,
    ''' so the flag cannot tell which of the four values changed.
    ''' </summary>
    Public Property PrevOpenInterest As Integer
        Get
            Return miPrevOpenInterest
        End Get
        Set(ByVal piValue As Integer)
            If miPrevOpenInterest <> piValue Then
                miPrevOpenInterest = piValue
                OpenInterestChanged = True
            End If
        End Set
    End Property

    Public Property PrevOpenInterestTime As Date
        Get
            Return mdPrevOpenInterestTime
        End Get
        Set(ByVal pdValue As Date)
            If mdPrevOpenInterestTime <> pdValue Then
                mdPrevOpenInterestTime = pdValue
                OpenInterestChanged = True
            End If
        End Set
    End Property


    Public Property ClearedVolume As Integer
        Get
            Return miClearedVolume
        End Get
        Set(ByVal piValue As Integer)
            If miClearedVolume <> piValue Then
                miClearedVolume = piValue
                ClearedVolumeChanged = True
            End If
        End Set
    End Property

    Public Property ClearedVolumeTime As Date
        Get
            Return mdClearedVolumeTime
        End Get
        Set(ByVal pdValue As Date)
            If mdClearedVolumeTime <> pdValue Then
                mdClearedVolumeTime = pdValue
                ClearedVolumeChanged = True
            End If
        End Set
    End Property

    Public Property VWAP As Integer
        Get
            Return miVWAP
        End Get
        Set(piValue As Integer)
            If miVWAP <> piValue Then
                miVWAP = piValue
                VWAPChanged = True
            End If
        End Set
    End Property

    Public Property VWAPTime As Date
        Get
            Return mdVWAPTime
        End Get
        Set(ByVal pdValue As Date)
            If mdVWAPTime <> pdValue Then
                mdVWAPTime = pdValue
                VWAPChanged = True
            End If
        End Set
    End Property

End Class

''' <summary>
''' Carries a MsgMarketSettlement keyed by the Int32 MarketIdent in place of the string MarketID;
''' the field order otherwise follows MsgMarketSettlement.
''' </summary>
Public Class MsgMarketSettlement2
    Inherits MsgMarketBase
    'MsgMarketSettlement2
    Private Const mciMessageVersion As Short = 5

    Public Settlement As MsgMarketSettlement

    Public Sub New()
        MyBase.New(MessageType.MarketSettlement2, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketSettlement2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Public Sub New(ByVal piMarketIdent As Integer, ByVal poSettlement As MsgMarketSettlement)
        MyBase.New(MessageType.MarketSettlement2, MessageCategory.Depth, mciMessageVersion)

        MarketIdent = piMarketIdent
        Settlement = poSettlement
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As New System.IO.MemoryStream
        Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8())

        loWriter.Write(MarketIdent)
        loWriter.Write(Settlement.Ticks)
        loWriter.Write(Settlement.Time.Ticks)
        loWriter.Write(CLng(-2))
        ' ExchangeID is written with WriteShortString here, but with the plain string overload in
        ' MsgMarketSettlement, so the two layouts differ at this field; ParseMessageBytes reads it
        ' with ReadShortString.
        Message.WriteShortString(loWriter, Settlement.ExchangeID)
        loWriter.Write(Settlement.TradeDate.Ticks)
        loWriter.Write(Settlement.HeldTicks)
        loWriter.Write(Settlement.OpenInterest)
        loWriter.Write(Settlement.ClearedVolume)
        loWriter.Write(Settlement.VWAP)
        loWriter.Write(Settlement.OpenInterestTime.Ticks)
        loWriter.Write(Settlement.PrevOpenInterest)
        loWriter.Write(Settlement.PrevOpenInterestTime.Ticks)
        loWriter.Write(Settlement.ClearedVolumeTime.Ticks)
        loWriter.Write(Settlement.VWAPTime.Ticks)

        Return loMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As New IO.MemoryStream(pbData)
        Dim loReader As New IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

        MarketIdent = loReader.ReadInt32
        ' Unlike MsgMarketSettlement's own parser, this one assigns through the properties, so on
        ' the new object a received value that differs from the default sets its flag. For
        ' example, Ticks 1250 sets SettlementChanged, while Ticks 0 leaves it False.
        Settlement = New MsgMarketSettlement
        Settlement.Ticks = loReader.ReadInt32
        Settlement.Time = New Date(loReader.ReadInt64)
        loReader.ReadInt64()
        Settlement.ExchangeID = Message.ReadShortString(loReader)
        Settlement.TradeDate = New Date(loReader.ReadInt64)
        Settlement.HeldTicks = loReader.ReadInt32
        Settlement.OpenInterest = loReader.ReadInt32
        Settlement.ClearedVolume = loReader.ReadInt32
        Settlement.VWAP = loReader.ReadInt32
        Settlement.OpenInterestTime = New Date(loReader.ReadInt64)
        Settlement.PrevOpenInterest = loReader.ReadInt32
        Settlement.PrevOpenInterestTime = New Date(loReader.ReadInt64)
        Settlement.ClearedVolumeTime = New Date(loReader.ReadInt64)
        Settlement.VWAPTime = New Date(loReader.ReadInt64)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Return Settlement.ToXML
    End Function
End Class

''' <summary>
''' Writes its own header of MarketID, Mode and DueToConnection, then lets the MessageArray base
''' write its list.
''' </summary>
Public Class MsgMarketSnapshot
    Inherits MessageArray
    'MsgMarketSnapshot
    Public MarketID As String
    Public Mode As MarketMode
    Public DueToConnection As Boolean

    Public Sub New()
        MyBase.New(MessageType.MarketSnapshot, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketSnapshot, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The base data is initialised first, then MarketID is set to an empty string so a new
    ''' snapshot writes an empty ID.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        MarketID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8())

        ' The header has to come before BaseBuildMessageBytes, because ParseMessageBytes reads the
        ' header before calling BaseParseMessageBytes; swapping either side would misalign the
        ' list.
        WriteShortString(loWriter, MarketID)
        ' Mode goes out through WriteInt with IntSize.Byte and is read back by ReadInt with the
        ' same size; both calls must name the same size.
        WriteInt(loWriter, Mode, IntSize.Byte)
        WriteBoolean(loWriter, DueToConnection)

        BaseBuildMessageBytes(loWriter)

        Return loMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As New IO.MemoryStream(pbData)
        Dim loReader As New IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8())

        MarketID = ReadShortString(loReader)
        Mode = ReadInt(loReader, IntSize.Byte)
        DueToConnection = ReadBoolean(loReader)

        BaseParseMessageBytes(loReader)
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode

        loNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loNode, "Mode", Mode.ToString)
        XMLUtil.SaveAttribute(loNode, "DueToConnection", DueToConnection.ToString)

        ' ListToXML adds the base list's content to the same element after the header attributes.
        ListToXML(loNode)

        Return loNode.OuterXml
    End Function

End Class

''' <summary>
''' Layout is MarketID, High and Low ticks, the high-limit flag, the -2 slot, the low-limit flag and
''' Time; after MarketID the fixed part is 26 bytes (4+4+1+8+1+8).
''' </summary>
Public Class MsgMarketPriceLimits
    Inherits MsgMarketBase
    'MsgMarketPriceLimits
    Private Const mciMessageVersion As Short = 3

    Public HighTicks As Integer
    Public LowTicks As Integer
    Public HasHighLimit As Boolean
    Public HasLowLimit As Boolean
    Public Time As Date

    Public Sub New()
        MyBase.New(MessageType.MarketPriceLimits, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketPriceLimits, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8())

        loWriter.Write(IfNull(MarketID, ""))
        loWriter.Write(HighTicks)
        loWriter.Write(LowTicks)
        loWriter.Write(HasHighLimit)
        ' In this message the -2 slot sits between the two Boolean flags, and ParseMessageBytes
        ' skips it at that same position.
        loWriter.Write(CLng(-2))
        loWriter.Write(HasLowLimit)
        loWriter.Write(Time.Ticks)

        Return loMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As New IO.MemoryStream(pbData)
        Dim loReader As New IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

        MarketID = loReader.ReadString
        HighTicks = loReader.ReadInt32
        LowTicks = loReader.ReadInt32
        HasHighLimit = loReader.ReadBoolean
        loReader.ReadInt64()
        HasLowLimit = loReader.ReadBoolean
        Time = New Date(loReader.ReadInt64)
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode

        loNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loNode, "MarketIdent", MarketIdent)

        XMLUtil.SaveAttribute(loNode, "HighTicks", HighTicks.ToString)
        XMLUtil.SaveAttribute(loNode, "LowTicks", LowTicks.ToString)
        XMLUtil.SaveAttribute(loNode, "HasHighLimit", HasHighLimit.ToString)
        XMLUtil.SaveAttribute(loNode, "HasLowLimit", HasLowLimit.ToString)
        XMLUtil.SaveAttribute(loNode, "Time", Time.ToString)

        Return loNode.OuterXml
    End Function

End Class

''' <summary>
''' Mixes WriteShortString strings with plain Int32 and Int64 values; ContractID comes last, after
''' the -2 slot and Time.
''' </summary>
Public Class MsgMarketRFQ
    Inherits MsgMarketBase
    'MsgMarketRFQ
    Private Const mciMessageVersion As Short = 2

    Public BuySell As BuySell
    Public Volume As Integer
    Public RFQID As String
    Public ExchangeID As String
    Public ContractID As String
    Public Time As Date

    Public Sub New()
        MyBase.New(MessageType.MarketRFQ, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketRFQ, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Strings start empty, so a message built without setting them writes empty short strings.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MarketID = ""
        RFQID = ""
        ExchangeID = ""
        ContractID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8())

        WriteShortString(loWriter, MarketID)
        ' BuySell takes one byte; ParseMessageBytes reads it with the matching ReadInt size and
        ' casts it back to BuySell.
        WriteInt(loWriter, BuySell, IntSize.Byte)
        loWriter.Write(Volume)
        WriteShortString(loWriter, RFQID)
        WriteShortString(loWriter, ExchangeID)
        loWriter.Write(CLng(-2))
        loWriter.Write(Time.Ticks)
        WriteShortString(loWriter, ContractID)

        Return loMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As New IO.MemoryStream(pbData)
        Dim loReader As New IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

        MarketID = ReadShortString(loReader)
        BuySell = CType(ReadInt(loReader, IntSize.Byte), BuySell)
        Volume = loReader.ReadInt32
        RFQID = ReadShortString(loReader)
        ExchangeID = ReadShortString(loReader)
        loReader.ReadInt64()
        Time = New Date(loReader.ReadInt64)
        ContractID = ReadShortString(loReader)
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode

        loNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loNode, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(loNode, "BuySell", BuySell.ToString)
        XMLUtil.SaveAttribute(loNode, "Volume", Volume.ToString)
        XMLUtil.SaveAttribute(loNode, "RFQID", RFQID)
        XMLUtil.SaveAttribute(loNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(loNode, "Time", Time.ToString)

        Return loNode.OuterXml
    End Function
End Class

''' <summary>
''' Carries the filter values that select markets; its version 2 layout adds IncludeExpired at the
''' end.
''' </summary>
Public Class MsgMarketFilterRequest
    Inherits Message

    Private Const mciMessageVersion As Short = 2
    ' Message class for MarketFilterRequest Message

    Public FilterID As String
    Public MarketID As String
    Public ExchangeID As String
    Public ContractID As String
    Public ExpiryDate As Int32
    Public ContractType As ContractType
    Public StrategyType As StrategyType
    Public IncludeExpired As Boolean
    ''' <summary>
    ''' StrikePrice is private, so outside code cannot set it; ParseMessageBytes sets it, and a new
    ''' instance writes 0.0 because InitMessageData leaves it at its default.
    ''' </summary>
    Private StrikePrice As Double

    Public Sub New()
        MyBase.New(MessageType.MarketFilterRequest, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketFilterRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ' *****************************************
    ' *****************************************
    ' Overriding Class Functions
    ' Class Function - InitMessageData
    ' - overrides base to initialise the message data before parsing
    ' - or before writing to ensure you have default values where required
    Protected Overrides Sub InitMessageData()
        ' implementations for message initialisation/setting default values
        FilterID = ""
        MarketID = ""
        ExchangeID = ""
        ContractID = ""

        IncludeExpired = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Create Memory Stream
        Dim loMemoryStream As New System.IO.MemoryStream
        Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8())

        loWriter.Write(IfNull(FilterID, ""))
        loWriter.Write(IfNull(MarketID, ""))
        loWriter.Write(IfNull(ExchangeID, ""))
        loWriter.Write(IfNull(ContractID, ""))
        loWriter.Write(ExpiryDate)
        ' Written as an 8-byte Double, between ExpiryDate and ContractType, and read back with
        ' ReadDouble at the same point.
        loWriter.Write(StrikePrice)
        ' Both enums go out as 4-byte Int32 values and are converted back from ReadInt32 in
        ' ParseMessageBytes.
        loWriter.Write(CInt(ContractType))
        loWriter.Write(CInt(StrategyType))
        loWriter.Write(IncludeExpired)

        Return loMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Create Memory Stream
        Dim loMemoryStream As New System.IO.MemoryStream(pbData)
        Dim loReader As New System.IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8())

        ' FilterID is upper-cased only on parse; for example, "abc" is written as is but reads
        ' back as "ABC".
        FilterID = UCase(loReader.ReadString)
        MarketID = loReader.ReadString
        ExchangeID = loReader.ReadString
        ContractID = loReader.ReadString
        ExpiryDate = loReader.ReadInt32
        StrikePrice = loReader.ReadDouble
        ContractType = loReader.ReadInt32
        StrategyType = DirectCast(loReader.ReadInt32, StrategyType)

        ' A version 1 payload ends after StrategyType, so IncludeExpired is read only when
        ' MessageVersion is above 1; BuildMessageBytes always writes it.
        If MessageVersion > 1 Then
            IncludeExpired = loReader.ReadBoolean
        Else
            IncludeExpired = False
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        ' Create XMLDocument and root node
        Dim loXMLDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode

        loNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "FilterID", FilterID)
        XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(loNode, "ExpiryDate", ExpiryDate.ToString)
        XMLUtil.SaveAttribute(loNode, "StrikePrice", StrikePrice.ToString)
        XMLUtil.SaveAttribute(loNode, "ContractType", ContractType.ToString)
        XMLUtil.SaveAttribute(loNode, "StrategyType", StrategyType.ToString)
        XMLUtil.SaveAttribute(loNode, "IncludeExpired", IncludeExpired.ToString)

        Return loNode.OuterXml
    End Function
End Class

''' <summary>
''' Nests any number of messages, each packed as Int16 type, the message version, an Int32 length
''' and its bytes. FilterID comes before the list, and ExchangeID, ContractID and Expired come after
''' it.
''' </summary>
Public Class MsgMarketDetailsMulti
    Inherits Message
    'MsgMarketDetailsMulti
    'Sends Multiple MsgMarketDetails messages in a single message

    Private Const mciMessageVersion As Short = 2

    Public FilterID As String
    Public ExchangeID As String
    Public ContractID As String
    Public Expired As Boolean

    ''' <summary>
    ''' Holds Message objects. InitMessageData creates it, and ParseMessageBytes replaces it with a
    ''' new list before filling it.
    ''' </summary>
    Private moCol As ArrayList

    Public Sub New()
        MyBase.New(MessageType.MarketDetailsMulti, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketDetailsMulti, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()

        moCol = New ArrayList
        FilterID = ""
        ExchangeID = ""
        ContractID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim i As Integer
        Dim loMemoryStream As New System.IO.MemoryStream
        Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8())
        Dim loMessage As Message

        loWriter.Write(IfNull(FilterID, ""))

        ' Starts as Nothing so the trace can show whether a failure happened before any entry was
        ' taken from the list.
        loMessage = Nothing
        ' Exceptions in this block are traced and then rethrown, so no payload with a
        ' mismatched count is returned.
        Try
            ' CShort throws OverflowException for more than 32767 messages; the Catch below
            ' traces and rethrows it.
            loWriter.Write(CShort(moCol.Count))
            For i = 0 To moCol.Count - 1
                loMessage = DirectCast(moCol.Item(i), Message)
                ' Each entry has an 8-byte header before its payload; two entries of 10 and 20
                ' bytes take 2 (count) + 2×8 + 30 = 48 bytes after FilterID.
                loWriter.Write(CShort(loMessage.MessageType))
                loWriter.Write(loMessage.MessageVersion)
                loWriter.Write(loMessage.Bytes.Length)
                loWriter.Write(loMessage.Bytes)
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("MsgMarketDetailsMulti::BuildMessageBytes Count: {0}, i: {1}, omsg=nothing: {2}, Error: {3}", moCol.Count, i, loMessage Is Nothing, ex.ToString, "Error"))
            Throw
        End Try

        WriteShortString(loWriter, ExchangeID)
        WriteShortString(loWriter, ContractID)
        WriteBoolean(loWriter, Expired)

        Return loMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim i As Integer
        Dim liSize As Integer
        Dim loMemoryStream As New System.IO.MemoryStream(pbData)
        Dim loReader As New System.IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8())
        Dim lbPayLoad() As Byte
        Dim lCount As Int16
        Dim lMsgType As Short
        Dim lMsgVersion As Short
        Dim loMessage As Message

        FilterID = UCase(loReader.ReadString)

        moCol = New ArrayList
        ' The count is an Int16; a count of zero or below makes the loop read nothing.
        lCount = loReader.ReadInt16
        For i = 0 To lCount - 1
            lMsgType = loReader.ReadInt16
            lMsgVersion = loReader.ReadInt16
            liSize = loReader.ReadInt32
            lbPayLoad = loReader.ReadBytes(liSize)
            ' Each payload is decoded by its own message type and version; Add drops a Nothing
            ' result, so Count can end up lower than lCount.
            loMessage = Message.GetMessageFromMessageType(lMsgType, lMsgVersion, lbPayLoad)
            Add(loMessage)
        Next

        ' Version 1 payloads end after the list, so these fields get defaults; BuildMessageBytes
        ' always writes them.
        If MessageVersion > 1 Then
            ExchangeID = ReadShortString(loReader)
            ContractID = ReadShortString(loReader)
            Expired = ReadBoolean(loReader)
        Else
            ExchangeID = ""
            ContractID = ""
            Expired = False
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode
        Dim i As Integer
        Dim loMessage As Message
        Dim loStringBuilder As System.Text.StringBuilder = New System.Text.StringBuilder()

        loNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "FilterID", FilterID)
        XMLUtil.SaveAttribute(loNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(loNode, "Expired", Expired)
        XMLUtil.SaveAttribute(loNode, "Count", moCol.Count.ToString)
        For i = 0 To moCol.Count - 1
            loMessage = Me(i)
            loStringBuilder.Append(loMessage.ToXML)
        Next
        ' Assigning InnerXml parses the joined XML strings of the nested messages into child
        ' elements of this node.
        loNode.InnerXml = loStringBuilder.ToString

        Return loNode.OuterXml
    End Function

    'Add a message to th multi collection
    Public Sub Add(ByVal poMessage As Message)
        If poMessage IsNot Nothing Then
            moCol.Add(poMessage)

            ' The container keeps the timestamp tag with the earliest StartTime among itself and
            ' its messages; Add, unlike AddRange, leaves MessageCategory unchanged.
            If poMessage.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then
                moTagTimestamp = poMessage.moTagTimestamp
            End If
        End If
    End Sub

    'Add a set of messages to th multi collection
    Public Sub AddRange(ByVal poCol As ICollection)
        Dim loMessage As Message

        For Each loMessage In poCol
            moCol.Add(loMessage)
            If loMessage.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then
                moTagTimestamp = loMessage.moTagTimestamp
            End If
            ' Merges category bits so the container covers each added message; for example,
            ' container bits 01 and message bits 10 give 11.
            If (Me.MessageCategory And loMessage.MessageCategory) <> loMessage.MessageCategory Then
                Me.MessageCategory = Me.MessageCategory Or loMessage.MessageCategory
            End If
        Next

    End Sub

    'Count of Multis
    Public ReadOnly Property Count() As Integer
        Get
            Return moCol.Count
        End Get
    End Property

    'Array index property to expose the multis
    Default Public ReadOnly Property Item(ByVal index As Integer) As Message
        Get
            ' ArrayList throws ArgumentOutOfRangeException for an index outside 0 to Count - 1.
            Return DirectCast(moCol.Item(index), Message)
        End Get
    End Property

    ' Remove the message at index position from the multi-list
    Public Sub Remove(ByVal index As Integer)
        moCol.RemoveAt(index)
    End Sub

    'Clear the multi-list.
    'Essentially recycles the list for sending more multiple messages
    Public Sub Clear()
        ' Only the list is emptied; FilterID, the other fields, the timestamp tag and
        ' MessageCategory keep their values.
        moCol.Clear()
    End Sub

    'Expose enumerator so collection can be enumrated using For Each loop.
    Public Function GetEnumerator() As System.Collections.IEnumerator
        ' Lets For Each walk the list; changing the list during that loop makes the ArrayList
        ' enumerator throw InvalidOperationException.
        Return moCol.GetEnumerator()
    End Function

End Class
