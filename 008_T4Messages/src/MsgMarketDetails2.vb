' Packs a market's details and its contract's details into one compact message and unpacks them
' again, so a single message carries both a MsgMarketDetails and a MsgContractDetails2.
' BuildMessageBytes and ParseMessageBytes must walk exactly the same field order, using Message's
' short-string, sized-integer and boolean helpers. The yield data, RTS pricing and strategy legs
' are optional blocks, present only when a flag or value says so. Fields added after version 1 are
' always written but are read only when the incoming MessageVersion is high enough, and the XML
' form is simply the market details' own XML.
Option Strict On
Option Explicit On 

Imports System.IO
Imports System.Text
Imports T4.Definitions

<Obsolete("This class not needed when 2.0.70 is minimum version.")> _
Public Class MsgMarketDetails2
	Inherits MsgMarketBase

#Region " Message Format Version "

	Private Const mciMessageVersion As Int16 = 3
	'V2 changes ----------------
	'V3 changes ----------------

#End Region

#Region " Declarations "

	''' <summary>
	''' Supplies most fields of the byte form. It is set by the two-object constructor or rebuilt by
	''' ParseMessageBytes.
	''' </summary>
	Public Details As MsgMarketDetails
	''' <summary>
	''' Supplies currency, day change time and its exceptions, yield data and category.
	''' ParseMessageBytes creates a fresh instance.
	''' </summary>
	Public Contract As MsgContractDetails2

#End Region

#Region " Constructors "

	Public Sub New()

		MyBase.New(MessageType.MarketDetails2, MessageCategory.Depth, mciMessageVersion)

	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

		MyBase.New(MessageType.MarketDetails2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)

	End Sub

	Public Sub New(ByVal poDetails As MsgMarketDetails, ByVal poContract As MsgContractDetails2)

		MyBase.New(MessageType.MarketDetails2, MessageCategory.Depth, mciMessageVersion)

		Details = poDetails
		Contract = poContract

	End Sub

#End Region

#Region " Overrides "

	''' <summary>
	''' Empty, so Details and Contract stay Nothing until the constructor or ParseMessageBytes
	''' assigns them, and BuildMessageBytes reads both.
	''' </summary>
	Protected Overrides Sub InitMessageData()

	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim lbResult() As Byte
		Dim lbHasYield As Boolean
           Dim lbHasRts As Boolean
           Dim liLeg As Integer
           Dim loLeg As MsgMarketDetails.LegItem
           Dim loMemoryStream As MemoryStream
           Dim loWriter As BinaryWriter

           Try

               loMemoryStream = New MemoryStream()
               loWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

               'V1
               Message.WriteShortString(loWriter, Details.MarketID)									'S
               Message.WriteShortString(loWriter, Details.Description)
               Message.WriteShortString(loWriter, Details.ExchangeID)
               Message.WriteShortString(loWriter, Details.ContractID)
               loWriter.Write(Details.ExpiryDate)
               loWriter.Write(Details.LastTradingDate.Ticks)
               loWriter.Write(Details.Numerator)
               loWriter.Write(Details.Denominator)
               Message.WriteShortString(loWriter, Details.PriceCode)                   'S
               Message.WriteShortString(loWriter, Contract.Currency)
               loWriter.Write(Details.TickValue)
               loWriter.Write(Details.OrderTypes)
               Message.WriteInt(loWriter, Convert.ToInt32(Details.ContractType), Message.IntSize.Byte)
               Message.WriteInt(loWriter, Convert.ToInt32(Details.StrategyType), Message.IntSize.Byte)
               loWriter.Write(Contract.DayChangeTime.Ticks)
               ' The yield block is written only when YieldYears is above zero. A flag goes first
               ' so the reader knows whether the seven yield fields follow.
               lbHasYield = Contract.YieldYears > 0
               Message.WriteBoolean(loWriter, lbHasYield)
               If lbHasYield Then
                   Message.WriteInt(loWriter, Contract.YieldYears, Message.IntSize.Byte)
                   loWriter.Write(Contract.YieldParValue)
                   loWriter.Write(Contract.YieldRate)
                   loWriter.Write(Contract.YieldValueDenominator)
                   loWriter.Write(Contract.YieldRedemption)
                   loWriter.Write(Contract.YieldPaymentsPerYear)
                   Message.WriteInt(loWriter, Contract.YieldBasis, Message.IntSize.Byte)
               End If
               ' The RTS block follows only when RTSNumerator is above zero. Otherwise the parser
               ' fills the RTS fields with empty and zero values.
               lbHasRts = Details.RTSNumerator > 0
               Message.WriteBoolean(loWriter, lbHasRts)
               If lbHasRts Then
                   Message.WriteShortString(loWriter, Details.RTSPriceCode)            'S
                   loWriter.Write(Details.RTSNumerator)
                   loWriter.Write(Details.RTSDenominator)
                   loWriter.Write(Details.RTSTickValue)
               End If
               Message.WriteShortString(loWriter, Details.MarketRef)                   'S
               Message.WriteInt(loWriter, Convert.ToInt32(Contract.Category), Message.IntSize.Byte)
               Message.WriteInt(loWriter, Details.RealDecimals, Message.IntSize.Byte)
               ' A zero is written into the slot that the parser reads into liSymbolDecimals and
               ' then discards.
               Message.WriteInt(loWriter, 0, Message.IntSize.Byte)
               Message.WriteShortString(loWriter, Contract.DayChangeTimeExceptions)    'S
               Message.WriteInt(loWriter, Details.VolumeIncrement, Message.IntSize.Short)
               Message.WriteBoolean(loWriter, Details.Disabled)
               ' Strategy ratio and legs are written only for a non-zero StrategyType, the same
               ' test the parser applies before reading them.
               If Details.StrategyType <> 0 Then
                   loWriter.Write(Details.StrategyRatio)
                   Message.WriteInt(loWriter, Details.Legs.Count, Message.IntSize.Byte)
                   For liLeg = 0 To Details.Legs.Count - 1
                       loLeg = Details.Legs(liLeg)
                       ' A Nothing leg is still written as an empty ID, zero volume and empty
                       ' reference, so the leg count written above matches the entries that
                       ' follow.
                       If loLeg IsNot Nothing Then
                           Message.WriteShortString(loWriter, loLeg.MarketID)
                           Message.WriteInt(loWriter, loLeg.Volume, Message.IntSize.Short)
                           Message.WriteShortString(loWriter, loLeg.MarketRef)
                       Else
                           Message.WriteShortString(loWriter, "")
                           Message.WriteInt(loWriter, 0, Message.IntSize.Short)
                           Message.WriteShortString(loWriter, "")
                       End If
                   Next
               End If

               'V2.4 Messages ----------
               Message.WriteShortString(loWriter, Details.Details)
               Message.WriteShortString(loWriter, Details.VTT)
               'V2.4 Messages ----------

               'V4 Messages ----------
               Message.WriteInt(loWriter, Details.DisplayDecimals, Message.IntSize.Byte)
               'V4 Messages ----------

               lbResult = loMemoryStream.ToArray()

           Catch ex As Exception

               Dim lsDetails As String

               ' Building the XML can itself fail, so it is wrapped. In that case its error text
               ' goes into the trace, and the original exception is not replaced.
               Try
                   lsDetails = Details.ToXML
               Catch ex2 As Exception
                   lsDetails = "Error generating xml: " & ex2.ToString
               End Try

               ' Traces only when goSwitchTrace.TraceError is on. The exception is rethrown either
               ' way, so callers still see the failure.
               If goSwitchTrace.TraceError Then _
                 Trace.WriteLine("MsgMarketDetails2::BuildMessageBytes [" & Details.MarketID & "] Error building message: " & vbCrLf & ex.ToString & vbCrLf & "Source: " & lsDetails, "Error")

               Throw ex

           End Try

           Return lbResult

       End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Dim lbHasRts As Boolean       'V2
		Dim ldLastTradeDate As Date     'V2
		Dim loCategory As CategoryType  'V2
		Dim liSymbolDecimals As Integer  'V2
		Dim lsVolumeSetting As String   'V2
		Dim lsDayChangeTimeExceptions As String   'V2
		Dim liYears As Integer        'V2
		Dim ldParValue As Double     'V2
		Dim lbHasYield As Boolean     'V2
		Dim ldRate As Double     'V2
		Dim liYieldDenom As Integer        'V2
		Dim ldRedemption As Double     'V2
		Dim ldPaymentsPerYear As Double     'V2
		Dim liBasis As Integer        'V2
		Dim loMemoryStream As MemoryStream
		Dim loReader As BinaryReader

		loMemoryStream = New MemoryStream(pbData)
		loReader = New BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

		'Version 1
		'Details properties are in v1.9 version order
		Details = New MsgMarketDetails()
		' The base MarketID is copied from the parsed details, so the message names the same
		' market as its payload.
		Details.MarketID = Message.ReadShortString(loReader)
		MarketID = Details.MarketID
		Details.Description = Message.ReadShortString(loReader)
		Details.ExchangeID = Message.ReadShortString(loReader)
		Details.ContractID = Message.ReadShortString(loReader)
		Details.ExpiryDate = loReader.ReadInt32()
		Details.LastTradingDate = New Date(loReader.ReadInt64())
		Details.Numerator = loReader.ReadInt32()
		Details.Denominator = loReader.ReadInt32()
		Details.PriceCode = Message.ReadShortString(loReader)
		' This string is the one written from Contract.Currency, and it is stored back there once
		' the contract object is built.
		lsVolumeSetting = Message.ReadShortString(loReader)
		Details.TickValue = loReader.ReadDouble()
		Details.OrderTypes = loReader.ReadInt32()
		Details.ContractType = CType(Message.ReadInt(loReader, Message.IntSize.Byte), Definitions.ContractType)
		Details.StrategyType = CType(Message.ReadInt(loReader, Message.IntSize.Byte), Definitions.StrategyType)
		' This value was written from Contract.DayChangeTime.Ticks and is assigned to
		' Contract.DayChangeTime below.
		ldLastTradeDate = New Date(loReader.ReadInt64())
		lbHasYield = Message.ReadBoolean(loReader)
		' When the flag is false, the yield locals keep their default zeros, and the contract gets
		' zero yield values.
		If lbHasYield Then
			liYears = Message.ReadInt(loReader, Message.IntSize.Byte)
			ldParValue = loReader.ReadDouble()
			ldRate = loReader.ReadDouble()
			liYieldDenom = loReader.ReadInt32()
			ldRedemption = loReader.ReadDouble()
			ldPaymentsPerYear = loReader.ReadDouble()
			liBasis = Message.ReadInt(loReader, Message.IntSize.Byte)
		End If
		lbHasRts = Message.ReadBoolean(loReader)
		If lbHasRts Then
			Details.RTSPriceCode = Message.ReadShortString(loReader)
			Details.RTSNumerator = loReader.ReadInt32()
			Details.RTSDenominator = loReader.ReadInt32()
			Details.RTSTickValue = loReader.ReadDouble()
		Else
			Details.RTSPriceCode = ""
			Details.RTSNumerator = 0
			Details.RTSDenominator = 0
			Details.RTSTickValue = 0
		End If
		Details.MarketRef = Message.ReadShortString(loReader)
		loCategory = CType(Message.ReadInt(loReader, Message.IntSize.Byte), Definitions.CategoryType)
		Details.RealDecimals = Message.ReadInt(loReader, Message.IntSize.Byte)
		' Reads the placeholder byte that BuildMessageBytes writes as zero. The value is not used.
		liSymbolDecimals = Message.ReadInt(loReader, Message.IntSize.Byte)
		lsDayChangeTimeExceptions = Message.ReadShortString(loReader)
		Details.VolumeIncrement = Message.ReadInt(loReader, Message.IntSize.Short)
		Details.Disabled = Message.ReadBoolean(loReader)
		' Contract values were read into locals as they appeared between Details fields, and they
		' are copied into a new MsgContractDetails2 here.
		Contract = New MsgContractDetails2()
		Contract.Currency = lsVolumeSetting
		Contract.DayChangeTime = ldLastTradeDate
		Contract.YieldYears = liYears
		Contract.YieldParValue = ldParValue
		Contract.YieldRate = ldRate
		Contract.YieldValueDenominator = liYieldDenom
		Contract.YieldRedemption = ldRedemption
		Contract.YieldPaymentsPerYear = ldPaymentsPerYear
		Contract.YieldBasis = liBasis
		Contract.Category = loCategory
		Contract.DayChangeTimeExceptions = lsDayChangeTimeExceptions
           If Not Details.StrategyType = 0 Then
               Details.StrategyRatio = loReader.ReadDouble()
               Dim liCount As Integer = Message.ReadInt(loReader, Message.IntSize.Byte)
               For liLeg As Integer = 0 To liCount - 1
                   Dim lsID As String = Message.ReadShortString(loReader)
                   Dim liVolume As Integer = Message.ReadInt(loReader, Message.IntSize.Short)
                   Dim lsMarketRef As String = Message.ReadShortString(loReader)
                   ' Each leg gets its loop position as its index. A count of zero leaves Legs
                   ' unchanged.
                   Details.Legs.Add(liLeg, lsID, liVolume, lsMarketRef)
               Next
           End If

           'V2.4 Messages ----------
           If MessageVersion > 1 Then
               ' Version 1 payloads end before these strings, so they are read only when
               ' MessageVersion is above 1, and are empty otherwise.
               Details.Details = Message.ReadShortString(loReader)
               Details.VTT = Message.ReadShortString(loReader)
           Else
               Details.Details = ""
               Details.VTT = ""
           End If
           'V2.4 Messages ----------

           'V4 Messages ----------
           If MessageVersion > 2 Then
               ' DisplayDecimals is read only for version 3 and later payloads, and is zero for
               ' older ones.
               Details.DisplayDecimals = Message.ReadInt(loReader, Message.IntSize.Byte)
           Else
               Details.DisplayDecimals = 0
           End If
           'V4 Messages ----------

	End Sub

	Protected Overrides Function BuildMessageXML() As String

		' Delegates entirely to the market details, so contract-only fields do not appear in the
		' XML.
		Return Details.ToXML

	End Function

#End Region

End Class
