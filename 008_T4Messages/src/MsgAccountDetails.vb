' Carries the full settings of one account as a message in three forms: a binary layout written by
' BuildMessageBytes and read back by ParseMessageBytes, one XML element from BuildMessageXML, and
' a field merge in Assign. The writer emits every field each time. The reader stops at fields
' newer than the MessageVersion it is given and assigns defaults in their place. Both methods must
' therefore list fields in exactly the same order, and a field appended at the end is read only
' behind a version gate whose number no earlier field uses.
Imports System.Xml
Imports T4

Public Class MsgAccountDetails
    Inherits Message
    ''' <summary>
    ''' Current layout version, 16. ParseMessageBytes has gates up to MessageVersion &gt; 15, so 16
    ''' is the lowest version whose data includes WideMarket, the last field written.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = &H10

    Public AccountID As String
    Public Account As String
    Public AccountName As String
    ''' <summary>
    ''' Goes into the binary form twice. The first copy is a boolean that is True only for
    ''' AccountEnabled.Enabled. The second is the exact enum value in one byte, written after
    ''' MaxContractMargin.
    ''' </summary>
    Public Enabled As AccountEnabled
    Public Deleted As Boolean
    Public MaxClipSize As Integer
    Public PreTradeDisabled As Boolean
    Public PositionRollover As Boolean
    Public PLRollover As Boolean
    Public FirmID As String
    Public MinBalance As Double
    Public MarginPC As Integer
    Public OvernightMarginPC As Integer
    Public LossLimit As Double
    Public LossLimitPC As Integer
    Public MaxPosition As Integer
    Public OrderRouting As Boolean
    Public ActiveTimeStart As String
    Public ActiveTimeStop As String
    Public StrategyMaxClipSize As Integer
    Public StrategyMaxPosition As Integer
    Public WarningThresholdPL As Integer
    Public WarningThresholdLossLimit As Integer
    Public WarningThresholdMargin As Integer
    Public Firm As String
    Public ParentFirmID As String
    Public TotalPitTrades As Integer
    Public StrategyTotalPitTrades As Integer
    Public Mode As AccountMode
    Public RiskDebug As Boolean
    Public MaxContractMargin As Double
    Public BlockExpiring As Integer
    Public MaxAccountPosition As Integer
    Public EditMargin As Boolean
    Public UsePLForMargin As Boolean
    Public DayLossLimit As Double
    Public Fees As CommissionAndFees
    Public Commission As Double
    Public DisplayName As String
    Public RiskAlerts As Boolean
    Public EMail As String
    Public WideMarket As Integer

    ''' <summary>
    ''' Starts an outgoing message at mciMessageVersion. The public fields are then set directly
    ''' before the bytes are built.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.AccountDetails, MessageCategory.Account, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Passes both the received version and the current one to the base class. ParseMessageBytes
    ''' branches on MessageVersion to decide which trailing fields the data holds.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        ' properties will be provided by parsing the provided bytes
        MyBase.New(MessageType.AccountDetails, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Only the string fields are reset to empty. Numbers, booleans and enums keep their .NET
    ''' defaults of zero or False until they are parsed or assigned.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        Account = ""
        AccountName = ""
        FirmID = ""
        ActiveTimeStart = ""
        ActiveTimeStop = ""
        Firm = ""
        ParentFirmID = ""
        DisplayName = ""
        EMail = ""
    End Sub

    ''' <summary>
    ''' Writes the whole current layout unconditionally, whatever version a parsed instance arrived
    ''' with. Plain strings use BinaryWriter's length-prefixed UTF-8 form, Integer takes 4 bytes,
    ''' Double 8 and Boolean 1. Fields written through the Message helpers take the encoding those
    ''' helpers use.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

        ' The order AccountID, AccountName, Account differs from the field declarations but
        ' matches the reads in ParseMessageBytes.
        oWriter.Write(IfNull(AccountID, ""))
        oWriter.Write(IfNull(AccountName, ""))
        oWriter.Write(IfNull(Account, ""))
        ' Any Enabled value other than AccountEnabled.Enabled goes out here as False.
        If Enabled = AccountEnabled.Enabled Then
            oWriter.Write(True)
        Else
            oWriter.Write(False)
        End If
        oWriter.Write(Deleted)
        oWriter.Write(MaxClipSize)
        oWriter.Write(PreTradeDisabled)
        oWriter.Write(PositionRollover)
        oWriter.Write(PLRollover)
        oWriter.Write(IfNull(FirmID, ""))
        oWriter.Write(MinBalance)
        oWriter.Write(MarginPC)
        oWriter.Write(LossLimit)
        oWriter.Write(LossLimitPC)
        oWriter.Write(MaxPosition)
        oWriter.Write(OvernightMarginPC)
        oWriter.Write(OrderRouting)
        oWriter.Write(IfNull(ActiveTimeStart, ""))
        oWriter.Write(IfNull(ActiveTimeStop, ""))
        oWriter.Write(StrategyMaxClipSize)
        oWriter.Write(StrategyMaxPosition)
        oWriter.Write(WarningThresholdPL)
        oWriter.Write(WarningThresholdLossLimit)
        oWriter.Write(WarningThresholdMargin)
        oWriter.Write(IfNull(Firm, ""))
        oWriter.Write(IfNull(ParentFirmID, ""))
        ' From TotalPitTrades onward, ParseMessageBytes reads each field only above some version
        ' number, so this order must follow the order of those gates.
        oWriter.Write(TotalPitTrades)
        oWriter.Write(StrategyTotalPitTrades)
        Message.WriteInt(oWriter, Convert.ToInt32(Mode), Message.IntSize.Byte)
        Message.WriteBoolean(oWriter, RiskDebug)
        ' This constant False fills the slot that ParseMessageBytes reads and discards ahead of
        ' MaxContractMargin. Removing it would shift every later field.
        Message.WriteBoolean(oWriter, False)
        oWriter.Write(MaxContractMargin)
        ' Second, exact copy of Enabled. For data of version 6 and up it replaces the
        ' boolean-derived value in ParseMessageBytes.
        Message.WriteInt(oWriter, Convert.ToInt32(Enabled), Message.IntSize.Byte)
        ' BlockExpiring travels at Short width, unlike the Integer fields written with
        ' oWriter.Write.
        Message.WriteInt(oWriter, BlockExpiring, Message.IntSize.Short)
        oWriter.Write(MaxAccountPosition)
        Message.WriteBoolean(oWriter, EditMargin)
        Message.WriteBoolean(oWriter, UsePLForMargin)
        Message.WriteBoolean(oWriter, RiskAlerts)
        oWriter.Write(DayLossLimit)
        Message.WriteInt(oWriter, Convert.ToInt32(Fees), Message.IntSize.Byte)
        oWriter.Write(Commission)
        oWriter.Write(IfNull(DisplayName, ""))
        ' EMail goes through Message.WriteShortString, while DisplayName above uses BinaryWriter's
        ' own string form. The reader mirrors each choice, so the two encodings cannot be swapped.
        Message.WriteShortString(oWriter, EMail)
        oWriter.Write(WideMarket)

        Return oStream.ToArray
    End Function

    ''' <summary>
    ''' Reads fields in write order. Everything through ParentFirmID is unconditional, so even
    ''' version 1 data must hold it, and BinaryReader throws EndOfStreamException if the bytes end
    ''' early. Example: version 5 data supplies fields through MaxContractMargin. Enabled then keeps
    ''' its boolean-derived value, BlockExpiring becomes 0 and MaxAccountPosition -1. EditMargin,
    ''' UsePLForMargin and RiskAlerts become True, DayLossLimit and Commission 0, and Fees None.
    ''' DisplayName and EMail are left empty and WideMarket is -1.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

        ' IDs are upper-cased only on read, so an AccountID sent as acct1 arrives as ACCT1. FirmID
        ' below gets the same treatment.
        AccountID = UCase(oReader.ReadString)
        AccountName = oReader.ReadString
        Account = oReader.ReadString
        If oReader.ReadBoolean Then
            Enabled = AccountEnabled.Enabled
        Else
            Enabled = AccountEnabled.Disabled
        End If
        Deleted = oReader.ReadBoolean
        MaxClipSize = oReader.ReadInt32
        PreTradeDisabled = oReader.ReadBoolean
        PositionRollover = oReader.ReadBoolean
        PLRollover = oReader.ReadBoolean
        FirmID = UCase(oReader.ReadString)
        MinBalance = oReader.ReadDouble
        MarginPC = oReader.ReadInt32
        LossLimit = oReader.ReadDouble
        LossLimitPC = oReader.ReadInt32
        MaxPosition = oReader.ReadInt32
        OvernightMarginPC = oReader.ReadInt32
        OrderRouting = oReader.ReadBoolean
        ActiveTimeStart = oReader.ReadString
        ActiveTimeStop = oReader.ReadString
        StrategyMaxClipSize = oReader.ReadInt32
        StrategyMaxPosition = oReader.ReadInt32
        WarningThresholdPL = oReader.ReadInt32
        WarningThresholdLossLimit = oReader.ReadInt32
        WarningThresholdMargin = oReader.ReadInt32
        Firm = oReader.ReadString
        ParentFirmID = oReader.ReadString
        ' Each gate reads a field only when the data's version exceeds its number and otherwise
        ' assigns a fixed default. This pair has no else branch, so version 1 data leaves both
        ' counts at whatever they held before.
        If MessageVersion > 1 Then
            TotalPitTrades = oReader.ReadInt32
            StrategyTotalPitTrades = oReader.ReadInt32
        End If
        ' Data below version 3 carries no mode and is treated as AccountMode.Simulation.
        If MessageVersion > 2 Then
            Mode = CType(Convert.ToInt32(Message.ReadInt(oReader, Message.IntSize.Byte)), AccountMode)
        Else
            Mode = AccountMode.Simulation
        End If
        If MessageVersion > 3 Then
            RiskDebug = Message.ReadBoolean(oReader)
        Else
            RiskDebug = False
        End If
        If MessageVersion > 4 Then
            ' Discards the constant boolean that BuildMessageBytes writes before
            ' MaxContractMargin.
            Message.ReadBoolean(oReader)
            MaxContractMargin = oReader.ReadDouble
        Else
            MaxContractMargin = -1
        End If
        If MessageVersion > 5 Then
            ' Overwrites the boolean-derived Enabled with the exact enum value the sender held.
            Enabled = CType(Convert.ToInt32(Message.ReadInt(oReader, Message.IntSize.Byte)), AccountEnabled)
        End If
        If MessageVersion > 6 Then
            BlockExpiring = Message.ReadInt(oReader, Message.IntSize.Short)
        Else
            BlockExpiring = 0
        End If
        If MessageVersion > 7 Then
            MaxAccountPosition = oReader.ReadInt32
        Else
            MaxAccountPosition = -1
        End If
        If MessageVersion > 8 Then
            EditMargin = Message.ReadBoolean(oReader)
        Else
            ' For older data EditMargin defaults to True, which makes Assign return the new
            ' message unchanged.
            EditMargin = True
        End If
        If MessageVersion > 9 Then
            UsePLForMargin = Message.ReadBoolean(oReader)
        Else
            UsePLForMargin = True
        End If
        If MessageVersion > 10 Then
            RiskAlerts = Message.ReadBoolean(oReader)
        Else
            RiskAlerts = True
        End If
        If MessageVersion > 11 Then
            DayLossLimit = oReader.ReadDouble
        Else
            DayLossLimit = 0.0R
        End If
        If MessageVersion > 12 Then
            ' Fees arrives as one byte and is cast back to CommissionAndFees. Commission follows
            ' it directly, and both are gated at the same version.
            Fees = CType(Convert.ToInt32(Message.ReadInt(oReader, Message.IntSize.Byte)), CommissionAndFees)
            Commission = oReader.ReadDouble
        Else
            Fees = CommissionAndFees.None
            Commission = 0
        End If
        If MessageVersion > 13 Then
            DisplayName = oReader.ReadString
        Else
            DisplayName = ""
        End If
        If MessageVersion > 14 Then
            EMail = Message.ReadShortString(oReader)
        Else
            EMail = ""
        End If
        If MessageVersion > 15 Then
            WideMarket = oReader.ReadInt32
        Else
            WideMarket = -1
        End If

    End Sub

    ''' <summary>
    ''' Builds one element named after MessageType, with every field as an attribute. Attribute
    ''' order differs from the binary layout (DisplayName follows AccountName, DayLossLimit follows
    ''' LossLimitPC), which does not matter in XML. Double values use ToString with the current
    ''' culture.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oRoot As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oRoot)

        XMLUtil.SaveAttribute(oRoot, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oRoot, "AccountName", AccountName)
        XMLUtil.SaveAttribute(oRoot, "DisplayName", DisplayName)
        XMLUtil.SaveAttribute(oRoot, "Account", Account)
        XMLUtil.SaveAttribute(oRoot, "Enabled", Enabled.ToString)
        XMLUtil.SaveAttribute(oRoot, "Deleted", Deleted.ToString)
        XMLUtil.SaveAttribute(oRoot, "MaxClipSize", MaxClipSize.ToString)
        XMLUtil.SaveAttribute(oRoot, "PreTradeDisabled", PreTradeDisabled.ToString)
        XMLUtil.SaveAttribute(oRoot, "PositionRollover", PositionRollover.ToString)
        XMLUtil.SaveAttribute(oRoot, "PLRollover", PLRollover.ToString)
        XMLUtil.SaveAttribute(oRoot, "FirmID", FirmID)
        XMLUtil.SaveAttribute(oRoot, "MinBalance", MinBalance.ToString)
        XMLUtil.SaveAttribute(oRoot, "MarginPC", MarginPC.ToString)
        XMLUtil.SaveAttribute(oRoot, "LossLimit", LossLimit.ToString)
        XMLUtil.SaveAttribute(oRoot, "LossLimitPC", LossLimitPC.ToString)
        XMLUtil.SaveAttribute(oRoot, "DayLossLimit", DayLossLimit.ToString)
        XMLUtil.SaveAttribute(oRoot, "MaxPosition", MaxPosition.ToString)
        XMLUtil.SaveAttribute(oRoot, "OvernightMarginPC", OvernightMarginPC.ToString)
        XMLUtil.SaveAttribute(oRoot, "OrderRouting", OrderRouting.ToString)
        XMLUtil.SaveAttribute(oRoot, "ActiveTimeStart", ActiveTimeStart)
        XMLUtil.SaveAttribute(oRoot, "ActiveTimeStop", ActiveTimeStop)
        XMLUtil.SaveAttribute(oRoot, "StrategyMaxClipSize", StrategyMaxClipSize.ToString)
        XMLUtil.SaveAttribute(oRoot, "StrategyMaxPosition", StrategyMaxPosition.ToString)
        XMLUtil.SaveAttribute(oRoot, "WarningThresholdPL", WarningThresholdPL.ToString)
        XMLUtil.SaveAttribute(oRoot, "WarningThresholdLossLimit", WarningThresholdLossLimit.ToString)
        XMLUtil.SaveAttribute(oRoot, "WarningThresholdMargin", WarningThresholdMargin.ToString)
        XMLUtil.SaveAttribute(oRoot, "Firm", Firm)
        XMLUtil.SaveAttribute(oRoot, "ParentFirmID", ParentFirmID)
        XMLUtil.SaveAttribute(oRoot, "TotalPitTrades", TotalPitTrades.ToString)
        XMLUtil.SaveAttribute(oRoot, "StrategyTotalPitTrades", StrategyTotalPitTrades.ToString)
        XMLUtil.SaveAttribute(oRoot, "Mode", Mode.ToString)
        XMLUtil.SaveAttribute(oRoot, "RiskDebug", RiskDebug.ToString)
        XMLUtil.SaveAttribute(oRoot, "MaxContractMargin", MaxContractMargin.ToString)
        XMLUtil.SaveAttribute(oRoot, "BlockExpiring", BlockExpiring.ToString)
        XMLUtil.SaveAttribute(oRoot, "MaxAccountPosition", MaxAccountPosition.ToString)
        XMLUtil.SaveAttribute(oRoot, "EditMargin", EditMargin.ToString)
        XMLUtil.SaveAttribute(oRoot, "UsePLForMargin", UsePLForMargin.ToString)
        XMLUtil.SaveAttribute(oRoot, "RiskAlerts", RiskAlerts.ToString)
        XMLUtil.SaveAttribute(oRoot, "Fees", Fees.ToString)
        XMLUtil.SaveAttribute(oRoot, "Commission", Commission.ToString)
        XMLUtil.SaveAttribute(oRoot, "EMail", EMail)
        XMLUtil.SaveAttribute(oRoot, "WideMarket", WideMarket.ToString)

        Return oRoot.OuterXml
    End Function

    ''' <summary>
    ''' If poNew has EditMargin set, it is returned as is and poExisting is untouched. Otherwise
    ''' poExisting is changed in place and returned, taking every field from poNew except AccountID,
    ''' MarginPC, OvernightMarginPC and EditMargin, which keep their existing values. Example:
    ''' existing MarginPC 25 and new MarginPC 40 with EditMargin False give a result with MarginPC
    ''' 25.
    ''' </summary>
    Public Shared Function Assign(ByVal poNew As MsgAccountDetails, ByVal poExisting As MsgAccountDetails) As MsgAccountDetails
        ' Note - this shouldn't be called if we allow firm to edit the margin
        If poNew.EditMargin Then
            Return poNew
        End If

        poExisting.AccountName = poNew.AccountName
        poExisting.DisplayName = poNew.DisplayName
        poExisting.Account = poNew.Account
        poExisting.Enabled = poNew.Enabled
        poExisting.Deleted = poNew.Deleted
        poExisting.MaxClipSize = poNew.MaxClipSize
        poExisting.PreTradeDisabled = poNew.PreTradeDisabled
        poExisting.PositionRollover = poNew.PositionRollover
        poExisting.PLRollover = poNew.PLRollover
        poExisting.FirmID = poNew.FirmID
        poExisting.MinBalance = poNew.MinBalance
        poExisting.LossLimit = poNew.LossLimit
        poExisting.DayLossLimit = poNew.DayLossLimit
        poExisting.LossLimitPC = poNew.LossLimitPC
        poExisting.MaxPosition = poNew.MaxPosition
        poExisting.OrderRouting = poNew.OrderRouting
        poExisting.ActiveTimeStart = poNew.ActiveTimeStart
        poExisting.ActiveTimeStop = poNew.ActiveTimeStop
        poExisting.StrategyMaxClipSize = poNew.StrategyMaxClipSize
        poExisting.StrategyMaxPosition = poNew.StrategyMaxPosition
        poExisting.WarningThresholdPL = poNew.WarningThresholdPL
        poExisting.WarningThresholdLossLimit = poNew.WarningThresholdLossLimit
        poExisting.WarningThresholdMargin = poNew.WarningThresholdMargin
        poExisting.Firm = poNew.Firm
        poExisting.ParentFirmID = poNew.ParentFirmID
        poExisting.TotalPitTrades = poNew.TotalPitTrades
        poExisting.StrategyTotalPitTrades = poNew.StrategyTotalPitTrades
        poExisting.Mode = poNew.Mode
        poExisting.RiskDebug = poNew.RiskDebug
        poExisting.MaxContractMargin = poNew.MaxContractMargin
        poExisting.BlockExpiring = poNew.BlockExpiring
        poExisting.MaxAccountPosition = poNew.MaxAccountPosition
        poExisting.UsePLForMargin = poNew.UsePLForMargin
        poExisting.RiskAlerts = poNew.RiskAlerts
        poExisting.Fees = poNew.Fees
        poExisting.Commission = poNew.Commission
        poExisting.EMail = poNew.EMail
        poExisting.WideMarket = poNew.WideMarket
        Return poExisting
    End Function
End Class
