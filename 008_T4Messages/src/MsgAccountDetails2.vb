' Sends the same account settings as MsgAccountDetails in a more compact binary form, holding a
' MsgAccountDetails instance in Details instead of its own fields. BuildMessageBytes reads from
' Details. ParseMessageBytes builds a fresh MsgAccountDetails and fills it. This layout narrows
' several integers to Short width, uses Message short strings, and writes the active times and
' warning thresholds only behind presence flags. Settings such as MaxPosition, the strategy
' limits, RiskDebug, MaxContractMargin, EditMargin, Fees, Commission and EMail are not part of it.
Imports T4

Public Class MsgAccountDetails2
    Inherits Message
    ''' <summary>
    ''' Version 7. The gates in ParseMessageBytes run up to MessageVersion &gt; 6, so WideMarket
    ''' appears only from version 7.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 7

    ''' <summary>
    ''' Stays Nothing after the parameterless constructor until it is assigned. BuildMessageBytes
    ''' and BuildMessageXML both dereference it, so it must be set first.
    ''' </summary>
    Public Details As MsgAccountDetails

    Public Sub New()
        MyBase.New(MessageType.AccountDetails2, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.AccountDetails2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Keeps a reference to poDetails, so later changes to that object show up in bytes built
    ''' afterwards.
    ''' </summary>
    Public Sub New(ByVal poDetails As MsgAccountDetails)
        MyBase.New(MessageType.AccountDetails2, MessageCategory.Account, mciMessageVersion)
        Details = poDetails
    End Sub

    ''' <summary>
    ''' There is nothing to reset here, because Details is either created by ParseMessageBytes or
    ''' supplied by the caller.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

        Message.WriteShortString(oWriter, Details.AccountID)
        Message.WriteShortString(oWriter, Details.AccountName)
        Message.WriteShortString(oWriter, Details.Account)
        If Details.Enabled = AccountEnabled.Enabled Then
            Message.WriteBoolean(oWriter, True)
        Else
            Message.WriteBoolean(oWriter, False)
        End If
        Message.WriteBoolean(oWriter, Details.Deleted)
        oWriter.Write(Details.MaxClipSize)
        Message.WriteBoolean(oWriter, Details.PreTradeDisabled)
        Message.WriteBoolean(oWriter, Details.PositionRollover)
        Message.WriteBoolean(oWriter, Details.PLRollover)
        Message.WriteShortString(oWriter, Details.FirmID)
        oWriter.Write(Details.MinBalance)
        ' Percentages go out at Short width here, where MsgAccountDetails writes them as Int32.
        Message.WriteInt(oWriter, Details.MarginPC, Message.IntSize.Short)
        oWriter.Write(Details.LossLimit)
        Message.WriteInt(oWriter, Details.LossLimitPC, Message.IntSize.Short)
        Message.WriteInt(oWriter, Details.OvernightMarginPC, Message.IntSize.Short)
        Message.WriteBoolean(oWriter, Details.OrderRouting)

        Dim bValue As Boolean
        ' When both times are empty, the flag is False and neither string is written. VB treats
        ' Nothing as equal to an empty string, so Nothing also counts as empty. Example: a start
        ' time with an empty stop sets the flag and writes both strings.
        If Details.ActiveTimeStart = "" AndAlso Details.ActiveTimeStop = "" Then
            bValue = False
        Else
            bValue = True
        End If
        Message.WriteBoolean(oWriter, bValue)
        If bValue Then
            Message.WriteShortString(oWriter, Details.ActiveTimeStart)
            Message.WriteShortString(oWriter, Details.ActiveTimeStop)
        End If

        Dim bPresent As Boolean
        ' The thresholds are omitted when all three are -1 or lower, and the reader then sets each
        ' to -1. So -5, -1, -1 comes back as -1, -1, -1. If any one of them is 0 or more, all
        ' three are written.
        If Details.WarningThresholdPL <= -1 AndAlso Details.WarningThresholdLossLimit <= -1 AndAlso Details.WarningThresholdMargin <= -1 Then
            bPresent = False
        Else
            bPresent = True
        End If
        Message.WriteBoolean(oWriter, bPresent)
        If bPresent Then
            Message.WriteInt(oWriter, Details.WarningThresholdPL, Message.IntSize.Short)
            Message.WriteInt(oWriter, Details.WarningThresholdLossLimit, Message.IntSize.Short)
            Message.WriteInt(oWriter, Details.WarningThresholdMargin, Message.IntSize.Short)
        End If
        Message.WriteShortString(oWriter, Details.Firm)
        ' Mode and the exact Enabled value follow as single bytes. The reader takes them only for
        ' versions above 1 and 2 respectively.
        Message.WriteInt(oWriter, Convert.ToInt32(Details.Mode), Message.IntSize.Byte)
        Message.WriteInt(oWriter, Convert.ToInt32(Details.Enabled), Message.IntSize.Byte)
        oWriter.Write(Details.MaxAccountPosition)
        oWriter.Write(Details.DayLossLimit)
        Message.WriteShortString(oWriter, Details.DisplayName)
        oWriter.Write(Details.WideMarket)
        Return oStream.ToArray
    End Function

    ''' <summary>
    ''' Always replaces Details with a new MsgAccountDetails. Fields this layout omits are left as
    ''' that new instance holds them.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

        Details = New MsgAccountDetails
        ' IDs are upper-cased on read, as in MsgAccountDetails.
        Details.AccountID = UCase(Message.ReadShortString(oReader))
        Details.AccountName = Message.ReadShortString(oReader)
        Details.Account = Message.ReadShortString(oReader)
        If Message.ReadBoolean(oReader) Then
            Details.Enabled = AccountEnabled.Enabled
        Else
            Details.Enabled = AccountEnabled.Disabled
        End If
        Details.Deleted = Message.ReadBoolean(oReader)
        Details.MaxClipSize = oReader.ReadInt32
        Details.PreTradeDisabled = Message.ReadBoolean(oReader)
        Details.PositionRollover = Message.ReadBoolean(oReader)
        Details.PLRollover = Message.ReadBoolean(oReader)
        Details.FirmID = UCase(Message.ReadShortString(oReader))
        Details.MinBalance = oReader.ReadDouble
        Details.MarginPC = Message.ReadInt(oReader, Message.IntSize.Short)
        Details.LossLimit = oReader.ReadDouble
        Details.LossLimitPC = Message.ReadInt(oReader, Message.IntSize.Short)
        Details.OvernightMarginPC = Message.ReadInt(oReader, Message.IntSize.Short)
        Details.OrderRouting = Message.ReadBoolean(oReader)

        Dim bValue As Boolean
        bValue = Message.ReadBoolean(oReader)
        If bValue Then
            Details.ActiveTimeStart = Message.ReadShortString(oReader)
            Details.ActiveTimeStop = Message.ReadShortString(oReader)
        Else
            Details.ActiveTimeStart = ""
            Details.ActiveTimeStop = ""
        End If

        Dim bPresent As Boolean
        bPresent = Message.ReadBoolean(oReader)
        If bPresent Then
            Details.WarningThresholdPL = Message.ReadInt(oReader, Message.IntSize.Short)
            Details.WarningThresholdLossLimit = Message.ReadInt(oReader, Message.IntSize.Short)
            Details.WarningThresholdMargin = Message.ReadInt(oReader, Message.IntSize.Short)
        Else
            Details.WarningThresholdPL = -1
            Details.WarningThresholdLossLimit = -1
            Details.WarningThresholdMargin = -1
        End If
        Details.Firm = Message.ReadShortString(oReader)
        ' Older data defaults Mode to Simulation, MaxAccountPosition and WideMarket to -1,
        ' DayLossLimit to 0 and DisplayName to empty. With version 2 data, Enabled keeps only the
        ' boolean-derived value.
        If MessageVersion > 1 Then
            Details.Mode = CType(Convert.ToInt32(Message.ReadInt(oReader, Message.IntSize.Byte)), AccountMode)
        Else
            Details.Mode = AccountMode.Simulation
        End If
        If MessageVersion > 2 Then
            Details.Enabled = CType(Convert.ToInt32(Message.ReadInt(oReader, Message.IntSize.Byte)), AccountEnabled)
        End If
        If MessageVersion > 3 Then
            Details.MaxAccountPosition = oReader.ReadInt32
        Else
            Details.MaxAccountPosition = -1
        End If
        If MessageVersion > 4 Then
            Details.DayLossLimit = oReader.ReadDouble
        Else
            Details.DayLossLimit = 0.0R
        End If
        If MessageVersion > 5 Then
            Details.DisplayName = Message.ReadShortString(oReader)
        Else
            Details.DisplayName = ""
        End If
        If MessageVersion > 6 Then
            Details.WideMarket = oReader.ReadInt32
        Else
            Details.WideMarket = -1
        End If
    End Sub

    ''' <summary>
    ''' Delegates to Details.ToXML instead of building its own element.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Return Details.ToXML()
    End Function
End Class
