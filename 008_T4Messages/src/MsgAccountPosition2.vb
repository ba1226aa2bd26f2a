''' <summary>
''' Holds one account's position figures for one market and converts them to and from a fixed binary
''' layout and an XML element. Each property setter marks the public Changed flag when it stores a
''' new value, and both constructors leave that flag False. BuildMessageBytes and ParseMessageBytes
''' must keep exactly the same field order. BuildMessageXML emits the same fields as attributes, in
''' its own order. Parsing assigns the backing fields directly, so it never goes through the
''' setters.
''' </summary>
Public Class MsgAccountPosition2
	Inherits Message

	''' <summary>
	''' Latest layout version, passed to the base by both constructors. The receiving constructor
	''' also passes the version the bytes were written in.
	''' </summary>
	Private Const mciMessageVersion As Short = 6

	''' <summary>
	''' AccountID and MarketID are plain fields, not properties, so editing them never raises
	''' Changed. InitMessageData starts both as empty strings.
	''' </summary>
	Public AccountID As String
	Public MarketID As String


	Private miBuys As Integer
	Private miSells As Integer
	Private miWorkingBuys As Integer
	Private miWorkingSells As Integer
	Private mdblRPL As Double
	Private mdblOvernightUPL As Double
	Private mdblMargin As Double
	Private mdblMP As Double
	Private mdblAverageOpenTicks As Double
	Private miOvernightPosition As Integer
	Private mdblTotalBuyFillTicks As Double
	Private mdblTotalSellFillTicks As Double
	Private mdblCurrencyRate As Double
	Private mdTradeDate As Date
	Public mdblPremium As Double
	Private mdblTotalOpenTicks As Double
	Private miTotalOpenVolume As Integer
	Private mdblLongMP As Double
	Private mdblShortMP As Double
	Private mdblFeesAndCommissions As Double

	''' <summary>
	''' Raised by the setters. This class clears it only in its constructors, so the owner resets it
	''' after acting on a change.
	''' </summary>
	Public Changed As Boolean


	Public Property Buys() As Integer
		Get
			Return miBuys
		End Get
		Set(ByVal piVal As Integer)
			' Same guard in every setter: assigning Buys = 5 twice raises Changed at most once.
			' For Double properties a NaN compares unequal to itself, so assigning NaN raises
			' Changed every time.
			If miBuys <> piVal Then
				miBuys = piVal
				Changed = True
			End If
		End Set
	End Property


	Public Property Sells() As Integer
		Get
			Return miSells
		End Get
		Set(ByVal piVal As Integer)
			If miSells <> piVal Then
				miSells = piVal
				Changed = True
			End If
		End Set
	End Property


	Public Property WorkingBuys() As Integer
		Get
			Return miWorkingBuys
		End Get
		Set(ByVal piVal As Integer)
			If miWorkingBuys <> piVal Then
				miWorkingBuys = piVal
				Changed = True
			End If
		End Set
	End Property


	Public Property WorkingSells() As Integer
		Get
			Return miWorkingSells
		End Get
		Set(ByVal piVal As Integer)
			If miWorkingSells <> piVal Then
				miWorkingSells = piVal
				Changed = True
			End If
		End Set
	End Property


	Public Property RPL() As Double
		Get
			Return mdblRPL
		End Get
		Set(ByVal Value As Double)
			If mdblRPL <> Value Then
				mdblRPL = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property OvernightUPL() As Double
		Get
			Return mdblOvernightUPL
		End Get
		Set(ByVal Value As Double)
			If mdblOvernightUPL <> Value Then
				mdblOvernightUPL = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property Margin() As Double
		Get
			Return mdblMargin
		End Get
		Set(ByVal Value As Double)
			If mdblMargin <> Value Then
				mdblMargin = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property MP() As Double
		Get
			Return mdblMP
		End Get
		Set(ByVal Value As Double)
			If mdblMP <> Value Then
				mdblMP = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property LongMP() As Double
		Get
			Return mdblLongMP
		End Get
		Set(ByVal Value As Double)
			If mdblLongMP <> Value Then
				mdblLongMP = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property ShortMP() As Double
		Get
			Return mdblShortMP
		End Get
		Set(ByVal Value As Double)
			If mdblShortMP <> Value Then
				mdblShortMP = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property AverageOpenTicks() As Double
		Get
			Return mdblAverageOpenTicks
		End Get
		Set(ByVal Value As Double)
			If mdblAverageOpenTicks <> Value Then
				mdblAverageOpenTicks = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property OvernightPosition() As Integer
		Get
			Return miOvernightPosition
		End Get
		Set(ByVal Value As Integer)
			If miOvernightPosition <> Value Then
				miOvernightPosition = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property TotalBuyFillTicks() As Double
		Get
			Return mdblTotalBuyFillTicks
		End Get
		Set(ByVal Value As Double)
			If mdblTotalBuyFillTicks <> Value Then
				mdblTotalBuyFillTicks = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property TotalSellFillTicks() As Double
		Get
			Return mdblTotalSellFillTicks
		End Get
		Set(ByVal Value As Double)
			If mdblTotalSellFillTicks <> Value Then
				mdblTotalSellFillTicks = Value
				Changed = True
			End If
		End Set
	End Property


	''' <summary>
	''' The Obsolete attribute only makes callers get a compiler warning. The field still keeps its
	''' slot in the binary layout, between OvernightPosition and TotalBuyFillTicks, so dropping it
	''' would shift every later field on both sides.
	''' </summary>
	<Obsolete("This can be removed when 4.1.13 is the minimum version")> _
	Public Property CurrencyRate() As Double
		Get
			Return mdblCurrencyRate
		End Get
		Set(ByVal Value As Double)
			If mdblCurrencyRate <> Value Then
				mdblCurrencyRate = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property TradeDate() As Date
		Get
			Return mdTradeDate
		End Get
		Set(ByVal Value As Date)
			' Date inequality compares ticks only, so two dates with equal ticks but a different
			' Kind count as equal and leave Changed untouched.
			If mdTradeDate <> Value Then
				mdTradeDate = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property Premium() As Double
		Get
			Return mdblPremium
		End Get
		Set(ByVal Value As Double)
			If mdblPremium <> Value Then
				mdblPremium = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property TotalOpenTicks() As Double
		Get
			Return mdblTotalOpenTicks
		End Get
		Set(ByVal Value As Double)
			If mdblTotalOpenTicks <> Value Then
				mdblTotalOpenTicks = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property TotalOpenVolume() As Integer
		Get
			Return miTotalOpenVolume
		End Get
		Set(ByVal Value As Integer)
			If miTotalOpenVolume <> Value Then
				miTotalOpenVolume = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property FeesAndCommissions() As Double
		Get
			Return mdblFeesAndCommissions
		End Get
		Set(ByVal Value As Double)
			If mdblFeesAndCommissions <> Value Then
				mdblFeesAndCommissions = Value
				Changed = True
			End If
		End Set
	End Property


	Public Sub New()
		' Builds an outgoing message at the latest layout version.
		MyBase.New(MessageType.AccountPosition2, MessageCategory.Account, mciMessageVersion)
		Changed = False
	End Sub


	''' <summary>
	''' Builds a received message: piMessageVersion is the version the bytes were written in, and
	''' mciMessageVersion is the newest this class knows.
	''' </summary>
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.AccountPosition2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
		Changed = False
	End Sub


	''' <summary>
	''' Only the two strings get values here, so they are empty rather than Nothing. The numeric
	''' fields and TradeDate are not touched.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		AccountID = ""
		MarketID = ""
	End Sub


	''' <summary>
	''' After the two short strings, writes 136 bytes of little-endian values: four Int32 counts
	''' (16), four Doubles (32), OvernightPosition (4), three Doubles (24), TradeDate ticks (8),
	''' three Doubles (24), TotalOpenVolume (4), FeesAndCommissions (8) and LongMP/ShortMP (16).
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim moMemoryStream As New System.IO.MemoryStream
		Dim moWriter As New System.IO.BinaryWriter(moMemoryStream, System.Text.Encoding.UTF8)

		WriteShortString(moWriter, AccountID)
		WriteShortString(moWriter, MarketID)
		moWriter.Write(miBuys)
		moWriter.Write(miSells)
		moWriter.Write(miWorkingBuys)
		moWriter.Write(miWorkingSells)
		moWriter.Write(mdblRPL)
		moWriter.Write(mdblOvernightUPL)
		moWriter.Write(mdblMargin)
		moWriter.Write(mdblAverageOpenTicks)
		moWriter.Write(miOvernightPosition)
		moWriter.Write(mdblCurrencyRate)
		moWriter.Write(mdblTotalBuyFillTicks)
		moWriter.Write(mdblTotalSellFillTicks)
		' Only the raw Int64 tick count is stored, not the date's Kind, so the parsed date comes
		' back with Unspecified Kind.
		moWriter.Write(mdTradeDate.Ticks)
		moWriter.Write(mdblMP)
		moWriter.Write(mdblPremium)
		moWriter.Write(mdblTotalOpenTicks)
		moWriter.Write(miTotalOpenVolume)
		moWriter.Write(mdblFeesAndCommissions)

		' LongMP and ShortMP sit at the tail, after FeesAndCommissions rather than next to MP. The
		' parser reads them from this same tail position.
		moWriter.Write(mdblLongMP)
		moWriter.Write(mdblShortMP)

		Return moMemoryStream.ToArray
	End Function


	''' <summary>
	''' Reads the layout of BuildMessageBytes into the backing fields; the constructor then clears
	''' Changed.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim moMemoryStream As New System.IO.MemoryStream(pbData)
		Dim moReader As New System.IO.BinaryReader(moMemoryStream, System.Text.Encoding.UTF8)

		' Every field is read unconditionally in the writer's order, so the buffer must hold the
		' full layout. A shorter buffer makes BinaryReader throw EndOfStreamException.
		AccountID = ReadShortString(moReader)
		MarketID = ReadShortString(moReader)
		miBuys = moReader.ReadInt32
		miSells = moReader.ReadInt32
		miWorkingBuys = moReader.ReadInt32
		miWorkingSells = moReader.ReadInt32
		mdblRPL = moReader.ReadDouble
		mdblOvernightUPL = moReader.ReadDouble
		mdblMargin = moReader.ReadDouble
		mdblAverageOpenTicks = moReader.ReadDouble
		miOvernightPosition = moReader.ReadInt32
		mdblCurrencyRate = moReader.ReadDouble
		mdblTotalBuyFillTicks = moReader.ReadDouble
		mdblTotalSellFillTicks = moReader.ReadDouble
		' Rebuilds the date from its ticks. A tick count outside the Date range makes the
		' constructor throw ArgumentOutOfRangeException.
		mdTradeDate = New Date(moReader.ReadInt64)
		mdblMP = moReader.ReadDouble
		mdblPremium = moReader.ReadDouble
		mdblTotalOpenTicks = moReader.ReadDouble
		miTotalOpenVolume = moReader.ReadInt32
		mdblFeesAndCommissions = moReader.ReadDouble

		mdblLongMP = moReader.ReadDouble
		mdblShortMP = moReader.ReadDouble
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim moDoc As New Xml.XmlDocument
		Dim moMainNode As System.Xml.XmlNode

		' The root element is named after the message type, and only that element's OuterXml is
		' returned, not a whole document.
		moMainNode = moDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		moDoc.AppendChild(moMainNode)

		XMLUtil.SaveAttribute(moMainNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(moMainNode, "MarketID", MarketID)
		XMLUtil.SaveAttribute(moMainNode, "Buys", miBuys.ToString)
		XMLUtil.SaveAttribute(moMainNode, "Sells", miSells.ToString)
		XMLUtil.SaveAttribute(moMainNode, "WorkingBuys", miWorkingBuys.ToString)
		XMLUtil.SaveAttribute(moMainNode, "WorkingSells", miWorkingSells.ToString)
		' Numbers and the date pass through ToString with the current culture, so 1234.5 may
		' appear as 1234,5, and the date format varies by machine.
		XMLUtil.SaveAttribute(moMainNode, "RPL", mdblRPL.ToString)
		XMLUtil.SaveAttribute(moMainNode, "OvernightUPL", mdblOvernightUPL.ToString)
		XMLUtil.SaveAttribute(moMainNode, "Margin", mdblMargin.ToString)
		XMLUtil.SaveAttribute(moMainNode, "MP", mdblMP.ToString)
		XMLUtil.SaveAttribute(moMainNode, "LongMP", mdblLongMP.ToString)
		XMLUtil.SaveAttribute(moMainNode, "ShortMP", mdblShortMP.ToString)
		XMLUtil.SaveAttribute(moMainNode, "AverageOpenTicks", mdblAverageOpenTicks.ToString)
		XMLUtil.SaveAttribute(moMainNode, "OvernightPosition", miOvernightPosition.ToString)
		XMLUtil.SaveAttribute(moMainNode, "CurrencyRate", mdblCurrencyRate.ToString)
		XMLUtil.SaveAttribute(moMainNode, "TotalBuyFillTicks", mdblTotalBuyFillTicks.ToString)
		XMLUtil.SaveAttribute(moMainNode, "TotalSellFillTicks", mdblTotalSellFillTicks.ToString)
		XMLUtil.SaveAttribute(moMainNode, "TradeDate", mdTradeDate.ToString)
		XMLUtil.SaveAttribute(moMainNode, "Premium", mdblPremium.ToString)
		XMLUtil.SaveAttribute(moMainNode, "TotalOpenTicks", mdblTotalOpenTicks.ToString)
		XMLUtil.SaveAttribute(moMainNode, "TotalOpenVolume", miTotalOpenVolume.ToString)
		XMLUtil.SaveAttribute(moMainNode, "FeesAndCommissions", mdblFeesAndCommissions.ToString)

		Return moMainNode.OuterXml
	End Function

End Class
