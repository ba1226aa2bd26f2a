Imports System.Reflection

Public Class RoundTripTests

    ''' <summary>
    ''' Gives each public field and settable property of a plain type its own non-default value.
    ''' </summary>
    Private Shared Function Filled(Of T As {Message, New})() As T
        Dim loMsg As New T
        ' The counter starts at 3 and is raised before each member gets its value, so the first
        ' member gets 4 (for example "S4" for a String or 4 for an Integer), the next 5, and so
        ' on, and no two members of one type share a value.
        Dim i = 3
        For Each loMember As MemberInfo In GetType(T).GetMembers(BindingFlags.Public Or BindingFlags.Instance)
            Dim loField = TryCast(loMember, FieldInfo), loProp = TryCast(loMember, PropertyInfo)
            ' Read-only and indexed properties, and properties declared directly on Message, are
            ' skipped, so only the message's own settable data is filled; fields declared on
            ' Message are not skipped by this test.
            If loProp IsNot Nothing AndAlso (Not loProp.CanWrite OrElse loProp.DeclaringType Is GetType(Message) OrElse loProp.GetIndexParameters.Length > 0) Then Continue For
            ' Methods, events, constructors and nested types come back from GetMembers too and are
            ' dropped here.
            If loField Is Nothing AndAlso loProp Is Nothing Then Continue For
            Dim loType = If(loField IsNot Nothing, loField.FieldType, loProp.PropertyType)
            ' The counter moves on even for a member whose type is not handled below, so values
            ' depend on member order and not only on the handled members.
            i += 1
            Dim loValue As Object = Nothing
            ' Any type not listed, such as an enum, Byte, Char or a list, leaves loValue Nothing,
            ' so that member keeps the value New gave it.
            Select Case loType
                Case GetType(String) : loValue = "S" & i
                Case GetType(Integer) : loValue = i
                Case GetType(Short) : loValue = CShort(i)
                ' Long values are scaled to stand apart from the Integer ones; with i at 6 a Long
                ' gets 6000.
                Case GetType(Long) : loValue = i * 1000L
                Case GetType(Decimal) : loValue = i + 0.5D
                Case GetType(Double) : loValue = i + 0.25
                Case GetType(Boolean) : loValue = True
                ' The minute is taken Mod 60 so it stays a valid minute however many members the
                ' type has; with i at 65 the minute is 5.
                Case GetType(Date) : loValue = New Date(2024, 3, 15, 10, i Mod 60, 0)
            End Select
            If loValue Is Nothing Then Continue For
            If loField IsNot Nothing Then loField.SetValue(loMsg, loValue) Else loProp.SetValue(loMsg, loValue)
        Next
        ' Runs once, after every member is set, so it works on the filled values.
        loMsg.Unprepared()
        Return loMsg
    End Function

    Private Shared Function Back(ByVal poMsg As Message) As Message
        ' Rebuilds a message from only its type, version and bytes, as a receiver would.
        Dim loBack = Message.GetMessageFromMessageType(poMsg.MessageType, poMsg.MessageVersion, poMsg.Bytes)
        ' IsType demands the exact runtime type, so a factory that returned a base or sibling
        ' class fails here.
        Assert.IsType(poMsg.GetType, loBack)
        Return loBack
    End Function

    Private Shared Sub RoundTrip(Of T As {Message, New})()
        Dim loMsg = Filled(Of T)()
        ' Proves that Filled changed something that ToXML shows; without it, a message whose
        ' fields all stayed at default would pass the round trip trivially.
        Assert.NotEqual(New T().ToXML, loMsg.ToXML)
        ' Only what ToXML writes is compared, so a member that ToXML leaves out is not checked.
        Assert.Equal(loMsg.ToXML, Back(loMsg).ToXML)
    End Sub

    ''' <summary>
    ''' One message of each family goes to bytes and back through the factory unchanged.
    ''' </summary>
    <Fact>
    Public Sub OneMessageOfEachFamily()
        RoundTrip(Of MsgLogin)()                    ' session
        RoundTrip(Of MsgAccountUpdate2)()           ' account
        RoundTrip(Of MsgOrderUpdateStatus)()        ' order, base fields in the original layout
        RoundTrip(Of MsgExOrderUpdateStatus)()      ' exchange order update
        RoundTrip(Of MsgMarketDepthSubscribe)()     ' market
        RoundTrip(Of MsgChartDataDay)()             ' chart, four-byte WriteInt
        RoundTrip(Of MsgTracePerformance)()         ' trace
        RoundTrip(Of MsgEurexETIUserLogon)()        ' Eurex ETI
        RoundTrip(Of MsgICEImpactLogin)()           ' ICE Impact
        RoundTrip(Of MsgLiffeXDPMarketStatus)()     ' Liffe XDP
        RoundTrip(Of MsgCBOECSMMarketUpdate)()      ' CBOE CSM, one-byte fields
        RoundTrip(Of MsgDUMMYMarketDepth)()         ' DUMMY exchange
        RoundTrip(Of MsgRDGetFile)()                ' RD
    End Sub

    ''' <summary>
    ''' Messages that carry legs read each leg back where the builder wrote it.
    ''' </summary>
    <Fact>
    Public Sub MessagesWithLegs()
        Dim loReplace As New MsgEurexETIReplaceOrderMultiLeg With {.OrderID = 41, .FreeText1 = "LEGS"}
        loReplace.LegOrds.Add(New ETILegOrd With {.LegAccount = "A1", .LegPositionEffect = "C"c})
        Dim loStrategy As New MsgICEImpactFuturesStrategyDefinition With {.MarketID = 7, .ContractSymbol = "BRN", .TradingStatus = "O", .MinQty = 5}
        For Each liMarket In {8, 9}
            ' LegRatio is liMarket minus 10, so the legs carry -2 and -1, and negative Short
            ' ratios take part in the round trip.
            loStrategy.Legs.Add(New MsgICEImpactFuturesStrategyDefinition.StrategyLeg With {.LegMarketID = liMarket, .LegRatio = CShort(liMarket - 10), .LegSide = "B"})
        Next
        For Each loMsg As Message In {loReplace, loStrategy}
            Assert.Equal(loMsg.ToXML, Back(loMsg).ToXML)
        Next
    End Sub

    <Fact>
    Public Sub CompactOrderUpdateCarriesTheBaseFields()
        Dim loUpdate = Filled(Of MsgOrderUpdateStatus)()
        ' The filled status update is wrapped in the compact message, and its fields are read back
        ' through the Update it carries.
        Dim loBack = CType(Back(New MsgOrderUpdateStatus2(loUpdate)), MsgOrderUpdateStatus2)
        Assert.Equal(loUpdate.UniqueID, loBack.Update.UniqueID)
        Assert.Equal(loUpdate.UserSvr, loBack.Update.UserSvr)
        Assert.Equal(loUpdate.LastExchangeTag, loBack.Update.LastExchangeTag)
        Assert.Equal(loUpdate.ExchangeTime, loBack.Update.ExchangeTime)
    End Sub

    ''' <summary>
    ''' The WinTrader text messages do not parse, NtKN reads its JSON back whole into DataType, and
    ''' the NtKN messages whose body is the text [] read it back.
    ''' </summary>
    <Fact>
    Public Sub TextFamiliesParseAsWritten()
        Dim loWT = Filled(Of MsgWTHeartbeat)()
        ' ThrowsAny takes any exception type, but the message text must be exactly this.
        Assert.Equal("Not implemented", Assert.ThrowsAny(Of Exception)(Function() Back(loWT)).Message)
        Dim loKN = Filled(Of MsgNtKNLogin)()
        ' The expected JSON pair is built from the filled LoginID, so a LoginID of "S5" must
        ' appear as "login_id":"S5".
        Assert.Contains("""login_id"":""" & loKN.LoginID & """", CType(Back(loKN), MsgNtKNLogin).DataType)
        For Each loEmpty As Message In {New MsgNtKNDelete, New MsgNtKNStatus, New MsgNtKNUpdate}
            ' These are left unfilled, and only the absence of an exception is checked.
            Back(loEmpty)
        Next
    End Sub

    <Theory>
    <InlineData(5000)>
    <InlineData(65000)>
    Public Sub CompressedThroughZlib(ByVal piLength As Integer)
        ' The text is exactly piLength characters long: for 5000 that is 4990 x's and then the ten
        ' digits, which also show whether the tail survives.
        Dim loRaw As New MsgRawData(New String("x"c, piLength - 10) & "0123456789")
        Dim loPacked = MsgCompressed.Compress(loRaw)
        Assert.IsType(Of MsgCompressed)(loPacked)
        ' The packed message must be under a tenth of the text length, that is, under 500 bytes
        ' for 5000 and under 6500 for 65000.
        Assert.True(loPacked.Bytes.Length < piLength \ 10)
        Dim loInner = CType(Back(loPacked), MsgCompressed).Message
        Assert.Equal(loRaw.Text, CType(loInner, MsgRawData).Text)
    End Sub

    <Fact>
    Public Sub ArrayCompressedTogether()
        Dim loMsgs As New List(Of Message) From {Filled(Of MsgLogin)(), Filled(Of MsgTracePerformance)(), New MsgRawData(New String("y"c, 3000))}
        ' A list compresses into one MsgCompressed whose unpacked Message is a MessageArray, in
        ' the list's order.
        Dim loArray = CType(CType(Back(MsgCompressed.Compress(loMsgs)), MsgCompressed).Message, MessageArray)
        Assert.Equal(3, loArray.Count)
        For i = 0 To 2
            Assert.Equal(loMsgs(i).ToXML, loArray(i).ToXML)
        Next
    End Sub

    ''' <summary>
    ''' FIX fields go out under their standard tag numbers and come back through ParseTag.
    ''' </summary>
    <Fact>
    Public Sub FixTagsUseStandardNumbers()
        ' MessageVersion is set to ICE before the FIX fields, along with the values to check.
        Dim loMsg As New MsgFIXSecurityStatus With {.MessageVersion = FIXUtil.FixMessageVersion.ICE,
            .SecurityID = "5123", .HighPx = "101.5", .LowPx = "99.25", .SecurityTradingStatus = "17", .HaltReason = "2"}
        loMsg.Symbols.Add("ES")
        Dim lsFix = Text.Encoding.ASCII.GetString(loMsg.Bytes)
        For Each lsTag In {"55=ES", "48=5123", "332=101.5", "333=99.25", "326=17", "327=2"}
            ' The delimiter on both sides keeps "48=5123" from matching inside a longer tag number
            ' such as 448 or inside a longer value.
            Assert.Contains(FIXUtil.Delim & lsTag & FIXUtil.Delim, lsFix)
        Next
        Assert.Equal(loMsg.ToXML, Back(loMsg).ToXML)
    End Sub

    ''' <summary>
    ''' Eurex ETI variable text goes out padded up to the next multiple of 8 bytes.
    ''' </summary>
    <Fact>
    Public Sub EurexVarTextPadsToEightBytes()
        For Each loNew In New Func(Of String, Message)() {
                Function(s) New MsgEurexETINews With {.VarText = s},
                Function(s) New MsgEurexETISessionLogoutNotification With {.VarText = s},
                Function(s) New MsgEurexETIReject With {.VarText = s},
                Function(s) New MsgEurexETILegalNotification With {.VarText = s},
                Function(s) New MsgEurexETIGapFill With {.VarText = s}}
            ' "ABCDEFGH" is exactly 8 bytes and "ABCDE" is 5, so both must pad to the same 8;
            ' without padding the second message would be 3 bytes shorter.
            Assert.Equal(loNew("ABCDEFGH").Bytes.Length, loNew("ABCDE").Bytes.Length)
        Next
    End Sub

    <Fact>
    Public Sub ContractDetailsBuildInAnyCulture()
        Dim loCulture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' ar-SA's default calendar is not Gregorian in .NET, so a date built through
            ' culture-dependent parsing or formatting would come out with a different hour or
            ' would fail.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ar-SA")
            Assert.Equal(18, New MsgContractDetails2().DayChangeTime.Hour)
        Finally
            ' The culture is put back even when the assertion fails, so later tests on this thread
            ' run in the culture they expect.
            Threading.Thread.CurrentThread.CurrentCulture = loCulture
        End Try
    End Sub

    ''' <summary>
    ''' New messages whose text or list fields are left unset still give their bytes and XML.
    ''' </summary>
    <Fact>
    Public Sub UnsetFieldsStillBuild()
        ' Data set to Nothing must still give a length of zero and no exception.
        Assert.Contains("DataLength=""0""", New MsgChartDataDay With {.Data = Nothing}.ToXML)
        Assert.Contains("DataLength=""0""", New MsgChartData With {.Data = Nothing}.ToXML)
        Assert.Contains("MarketID", New MsgICEImpactIntervalPriceLimits().ToXML)
        ' The symbol must survive the bytes even though every other field is left unset.
        Assert.Equal("VIX", CType(Back(New MsgCBOECSMIndexValue With {.Symbol = "VIX"}), MsgCBOECSMIndexValue).Symbol)
    End Sub

End Class
