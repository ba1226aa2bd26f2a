Imports System.Reflection

''' <summary>
''' Each message of the client-server conversation reads back through the factory what it writes,
''' and text outside ASCII survives each length-prefixed string writer.
''' </summary>
Public Class ParseTests

    ''' <summary>
    ''' Shared by every Value call: each call advances it first, so the Integer, Long, Double,
    ''' Single, String and Date results differ from member to member. Skipped members still use up a
    ''' step.
    ''' </summary>
    Private miNext As Integer

    ''' <summary>
    ''' Gives each public field and settable property of simple type, outside the Message and
    ''' MsgMarketBase members, its own non-default value; numbers stay within one byte.
    ''' </summary>
    Private Sub Fill(ByVal poObject As Object)
        For Each loMember In poObject.GetType.GetMembers(BindingFlags.Public Or BindingFlags.Instance)
            ' Members declared on Message or MsgMarketBase keep their constructor values. Build
            ' sets the market identifier itself once Fill returns.
            If loMember.DeclaringType Is GetType(Message) OrElse loMember.DeclaringType Is GetType(MsgMarketBase) Then Continue For
            Dim loField = TryCast(loMember, FieldInfo), loProp = TryCast(loMember, PropertyInfo)
            ' Read-only fields, and at the next line properties with no setter or with index
            ' parameters, are left alone. The lists behind them are filled item by item in Build
            ' instead.
            If loField IsNot Nothing AndAlso loField.IsInitOnly Then Continue For
            If loProp IsNot Nothing AndAlso (Not loProp.CanWrite OrElse loProp.GetIndexParameters.Length > 0) Then Continue For
            If loField Is Nothing AndAlso loProp Is Nothing Then Continue For
            ' Value returns Nothing for any type it does not handle, and that member is skipped.
            ' For example, a Nullable(Of Integer) or Byte field keeps its default, because its
            ' Type matches no case.
            Dim loValue = Value(If(loField IsNot Nothing, loField.FieldType, loProp.PropertyType))
            If loValue Is Nothing Then Continue For
            If loField IsNot Nothing Then loField.SetValue(poObject, loValue) Else loProp.SetValue(poObject, loValue)
        Next
    End Sub

    ''' <summary>
    ''' Returns a boxed sample for an exact type, or Nothing when there is no case for it. Numeric
    ''' results come from miNext, but enum results never do.
    ''' </summary>
    Private Function Value(ByVal poType As Type) As Object
        ' The counter runs 1 to 100 and wraps. Trace: 0 becomes 1, 99 becomes 100, and 100 gives
        ' 100 Mod 100 + 1 = 1.
        miNext = miNext Mod 100 + 1
        If poType.IsEnum Then
            ' Takes the first enum member whose numeric value lies between 1 and 127. For members
            ' 0, 1 and 2 this is 1, so every field of that enum gets the same value. An enum with
            ' no such member gives Nothing, and Fill skips it.
            For Each loItem In [Enum].GetValues(poType)
                If Convert.ToInt64(loItem) > 0 AndAlso Convert.ToInt64(loItem) < 128 Then Return loItem
            Next
            Return Nothing
        End If
        ' Each case compares Type objects for equality, so derived types and Nullable wrappers
        ' match no case.
        Select Case poType
            Case GetType(String) : Return "S" & miNext
            Case GetType(Integer) : Return miNext
            ' For example, miNext = 7 gives 7000.
            Case GetType(Long) : Return miNext * 1000L
            ' The fractions 0.25 and 0.5 are exact binary fractions, so the sample holds no
            ' rounding error of its own.
            Case GetType(Double) : Return miNext + 0.25
            Case GetType(Single) : Return CSng(miNext + 0.5)
            Case GetType(Boolean) : Return True
            ' Gives whole minutes on a fixed day. For example, miNext = 75 gives 10:15:00, because
            ' 75 Mod 60 = 15.
            Case GetType(Date) : Return New Date(2024, 3, 15, 10, miNext Mod 60, 0)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' One line per public value reachable from poObject: fields, properties, list items and the
    ''' parameterless Get* accessors. Change flags, locks and timers are left out.
    ''' </summary>
    Private Shared Sub Dump(ByVal poObject As Object, ByVal psPath As String, ByVal poOut As List(Of String))
        ' Leaf values print as path=value. Convert.ToString turns Nothing into an empty string, so
        ' Nothing and "" give the same line.
        If poObject Is Nothing OrElse TypeOf poObject Is String OrElse TypeOf poObject Is Date OrElse poObject.GetType.IsPrimitive OrElse poObject.GetType.IsEnum Then
            ' The invariant culture keeps decimal points and date formats the same whatever the
            ' machine's locale.
            poOut.Add(psPath & "=" & Convert.ToString(poObject, Globalization.CultureInfo.InvariantCulture))
            Return
        End If
        Dim loType = poObject.GetType
        Dim loEnumerator = loType.GetMethod("GetEnumerator", Type.EmptyTypes)
        ' A type counts as a collection when it implements IEnumerable or merely has a public
        ' parameterless GetEnumerator. Items get an indexed path such as Name.Legs(0).
        If TypeOf poObject Is IEnumerable OrElse loEnumerator IsNot Nothing Then
            Dim loItems = If(TypeOf poObject Is IEnumerable, CType(poObject, IEnumerable).GetEnumerator, CType(loEnumerator.Invoke(poObject, Nothing), IEnumerator)), i = 0
            While loItems.MoveNext
                Dump(loItems.Current, psPath & "(" & i & ")", poOut)
                i += 1
            End While
            ' An IEnumerable stops after its items. A type with only a GetEnumerator method goes
            ' on to have its own members dumped as well.
            If TypeOf poObject Is IEnumerable Then Return
        End If
        ' Recursion continues only into types of the T4.Messages namespace and into KeyValuePair.
        ' The pairs produced by enumerating a dictionary therefore still show their Key and Value.
        If loType.Namespace <> "T4.Messages" AndAlso Not loType.Name.StartsWith("KeyValuePair") Then Return
        For Each loMember In loType.GetMembers(BindingFlags.Public Or BindingFlags.Instance)
            If loMember.DeclaringType Is GetType(Message) OrElse loMember.Name.EndsWith("Changed") Then Continue For
            Dim loField = TryCast(loMember, FieldInfo), loProp = TryCast(loMember, PropertyInfo), loMethod = TryCast(loMember, MethodInfo)
            If loField IsNot Nothing Then
                Dump(loField.GetValue(poObject), psPath & "." & loMember.Name, poOut)
            ElseIf loProp IsNot Nothing AndAlso loProp.CanRead AndAlso loProp.GetIndexParameters.Length = 0 Then
                Dump(loProp.GetValue(poObject), psPath & "." & loMember.Name, poOut)
            ElseIf loMethod IsNot Nothing AndAlso loMethod.Name.StartsWith("Get") AndAlso loMethod.DeclaringType Is loType AndAlso loMethod.GetParameters.Length = 0 AndAlso loMethod.Name <> "GetEnumerator" Then
                Dump(loMethod.Invoke(poObject, Nothing), psPath & "." & loMember.Name, poOut)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes a new instance through the factory from the original's type, version and bytes.
    ''' Reading Bytes serializes the original.
    ''' </summary>
    Private Shared Function Back(ByVal poMsg As Message) As Message
        Return Message.GetMessageFromMessageType(poMsg.MessageType, poMsg.MessageVersion, poMsg.Bytes)
    End Function

    ''' <summary>
    ''' A filled message with every nested list holding items; fields that the message does not
    ''' put on the wire stay at their defaults.
    ''' </summary>
    Private Function Build(ByVal poType As Type) As Message
        ' The type needs a public parameterless constructor, or CreateInstance throws.
        Dim loMsg = CType(Activator.CreateInstance(poType), Message)
        Fill(loMsg)
        ' These three market classes get the numeric MarketIdent, and every other MsgMarketBase
        ' gets the string MarketID. Fill never touches either, because it skips MsgMarketBase
        ' members.
        If TypeOf loMsg Is MsgMarketHighLow2 OrElse TypeOf loMsg Is MsgMarketSettlement2 OrElse TypeOf loMsg Is MsgMarketDepth2 Then
            CType(loMsg, MsgMarketBase).MarketIdent = 7
        ElseIf TypeOf loMsg Is MsgMarketBase Then
            CType(loMsg, MsgMarketBase).MarketID = "M7"
        End If
        ' The value Fill gave this member is replaced with Nothing.
        If TypeOf loMsg Is MsgChartDataRequestBase Then CType(loMsg, MsgChartDataRequestBase).MostRecentAllowedTime = Nothing
        ' Only the first case whose TypeOf test is true runs. A class that passes two tests gets
        ' only the earlier case.
        Select Case True
            Case TypeOf loMsg Is MsgLoginResponse2
                Dim loLogin = CType(loMsg, MsgLoginResponse2), loEx As New MsgLoginResponse2.Exchange, loAcct As New MsgLoginResponse2.Account
                Fill(loEx) : Fill(loAcct)
                loLogin.Exchanges.Add(loEx) : loLogin.Accounts.Add(loAcct)
                ' Recursion builds a whole nested message, so the login response carries a filled
                ' message in its Messages list.
                loLogin.Messages.Add(Build(GetType(MsgAccountDayChange)))
            Case TypeOf loMsg Is MsgMarketDepth2
                Dim loDepth = CType(loMsg, MsgMarketDepth2)
                loDepth.Numerator = 1
                loDepth.DepthLevels = CType(255, DepthLevels)
                loDepth.SetChangeLevel(DepthLevels.Normal)
                ' The buffer and mode come from the enum branch of Value, so each is the first
                ' member of its enum in 1 to 127.
                loDepth.SetChangeBuffer(CType(Value(GetType(DepthBuffer)), DepthBuffer))
                loDepth.GetMode.Mode = CType(Value(GetType(MarketMode)), MarketMode)
                Fill(loDepth.GetTrade)
                For Each loLines In {loDepth.GetDepth.Bids, loDepth.GetDepth.Offers, loDepth.GetDepth.ImpliedBids, loDepth.GetDepth.ImpliedOffers}
                    ' Each of the four depth lists gets two lines. Their first arguments come from
                    ' successive Value calls, so no two lines are alike.
                    loLines.Add(New MsgMarketDepth2.DepthLine(CInt(Value(GetType(Integer))), 300))
                    loLines.Add(New MsgMarketDepth2.DepthLine(CInt(Value(GetType(Integer))), 2))
                Next
            Case TypeOf loMsg Is MsgMarketHighLow2
                CType(loMsg, MsgMarketHighLow2).HighLow = New MsgMarketHighLow
                Fill(CType(loMsg, MsgMarketHighLow2).HighLow)
            Case TypeOf loMsg Is MsgMarketSettlement2
                CType(loMsg, MsgMarketSettlement2).Settlement = New MsgMarketSettlement
                Fill(CType(loMsg, MsgMarketSettlement2).Settlement)
            Case TypeOf loMsg Is MsgMarketTradeVolume
                ' Two trades are queued, then FlushQueue is called before the message is
                ' serialized.
                CType(loMsg, MsgMarketTradeVolume).QueueUpdateTrade(101, 5, Now.Date, False)
                CType(loMsg, MsgMarketTradeVolume).QueueUpdateTrade(99, 3, Now.Date, False)
                CType(loMsg, MsgMarketTradeVolume).FlushQueue()
            Case TypeOf loMsg Is MsgMarketTradeHistory
                CType(loMsg, MsgMarketTradeHistory).QueueUpdateTrade(101, 5, Now.Date)
                CType(loMsg, MsgMarketTradeHistory).QueueUpdateTrade(99, 3, Now.Date)
                CType(loMsg, MsgMarketTradeHistory).FlushQueue()
            Case TypeOf loMsg Is MsgMarketDetails
                CType(loMsg, MsgMarketDetails).Legs.Add(0, "L0", 2, "R0", "0.5", "P0")
                CType(loMsg, MsgMarketDetails).Legs.Add(1, "L1", -1, "R1", "1", "P1")
            Case TypeOf loMsg Is MsgContractDetails2
                For i = 1 To 2
                    ' The loop runs for i = 1 and 2. It gives relations E1/C1 dated today to one
                    ' day ahead, and E2/C2 dated today to two days ahead.
                    CType(loMsg, MsgContractDetails2).Relations.Add(New MsgContractDetails2.Relation("E" & i, "C" & i, Now.Date, Now.Date.AddDays(i), ContractType.Future, i, "D" & i))
                Next
            Case TypeOf loMsg Is MsgChartContractData
                CType(loMsg, MsgChartContractData).Markets.Add(New MsgChartContractData.MarketData("M1", 5))
            Case TypeOf loMsg Is MsgChartDataBatch
                Dim loData As New MsgChartDataBatch.MarketData
                Fill(loData)
                loData.BinData = New Byte() {1, 2, 3}
                CType(loMsg, MsgChartDataBatch).BatchData.Add(loData)
            ' Add returns the new item, and Fill populates it in place. The order messages at
            ' these four lines each get exactly one filled item.
            Case TypeOf loMsg Is MsgOrderSubmission2 : Fill(CType(loMsg, MsgOrderSubmission2).Add())
            Case TypeOf loMsg Is MsgOrderRevision2 : Fill(CType(loMsg, MsgOrderRevision2).Add())
            Case TypeOf loMsg Is MsgOrderPull2 : Fill(CType(loMsg, MsgOrderPull2).Add())
            Case TypeOf loMsg Is MsgOrderStatusRequest : Fill(CType(loMsg, MsgOrderStatusRequest).Add())
            Case TypeOf loMsg Is MsgOrderUpdate
                CType(loMsg, MsgOrderUpdate).ExchangeTotalFillVolume = 0
                ' Parsed fills are numbered by position, so the built ones are too.
                CType(loMsg, MsgOrderUpdate).Trades.Add(0, 4, 101, 1, Now.Date, "T1", Now.Date, "CT", "CB", Now.Date)
                CType(loMsg, MsgOrderUpdate).TradeLegs.Add(0, 1, 4, 99, Now.Date, "T2", Now.Date, "CT", "CB", 1, Now.Date)
            Case TypeOf loMsg Is MsgOrderUpdate2
                ' The wrapper holds a fully built MsgOrderUpdate from the recursive call, and that
                ' update's AppType is then set back to Nothing.
                CType(loMsg, MsgOrderUpdate2).Update = CType(Build(GetType(MsgOrderUpdate)), MsgOrderUpdate)
                CType(loMsg, MsgOrderUpdate2).Update.AppType = Nothing
            Case TypeOf loMsg Is MsgOrderUpdateTrade2
                CType(loMsg, MsgOrderUpdateTrade2).Update = CType(Build(GetType(MsgOrderUpdateTrade)), MsgOrderUpdateTrade)
            Case TypeOf loMsg Is MsgOrderUpdateTradeLeg2
                CType(loMsg, MsgOrderUpdateTradeLeg2).Update = CType(Build(GetType(MsgOrderUpdateTradeLeg)), MsgOrderUpdateTradeLeg)
        End Select
        ' Unprepared follows the last field change before Bytes is read, as it does after UserName
        ' is reassigned in NonAsciiTextThroughEachStringWriter.
        loMsg.Unprepared()
        Return loMsg
    End Function

    ''' <summary>
    ''' Each InlineData type runs the round-trip test once with that type as poType.
    ''' </summary>
    <Theory>
    <InlineData(GetType(MsgLoginResponse2))>
    <InlineData(GetType(MsgMarketDetails))>
    <InlineData(GetType(MsgMarketDepth2))>
    <InlineData(GetType(MsgMarketDepthTrade2))>
    <InlineData(GetType(MsgMarketDepthSubscribeReject))>
    <InlineData(GetType(MsgMarketHighLow))>
    <InlineData(GetType(MsgMarketHighLow2))>
    <InlineData(GetType(MsgMarketPriceLimits))>
    <InlineData(GetType(MsgMarketRFQ))>
    <InlineData(GetType(MsgMarketSettlement))>
    <InlineData(GetType(MsgMarketSettlement2))>
    <InlineData(GetType(MsgMarketTradeHistory))>
    <InlineData(GetType(MsgMarketTradeVolume))>
    <InlineData(GetType(MsgContractDetails2))>
    <InlineData(GetType(MsgAccountDayChange))>
    <InlineData(GetType(MsgAccountPosition2))>
    <InlineData(GetType(MsgOrderUpdate))>
    <InlineData(GetType(MsgOrderUpdate2))>
    <InlineData(GetType(MsgOrderUpdateTrade))>
    <InlineData(GetType(MsgOrderUpdateTrade2))>
    <InlineData(GetType(MsgOrderUpdateTradeLeg))>
    <InlineData(GetType(MsgOrderUpdateTradeLeg2))>
    <InlineData(GetType(MsgOrderHistoryItem2))>
    <InlineData(GetType(MsgChartContractData))>
    <InlineData(GetType(MsgChartDataBatch))>
    <InlineData(GetType(MsgTraceMessage))>
    <InlineData(GetType(MsgTracePerformance))>
    <InlineData(GetType(MsgTracePortStatus))>
    <InlineData(GetType(MsgOrderSubmission2))>
    <InlineData(GetType(MsgOrderRevision2))>
    <InlineData(GetType(MsgOrderPull2))>
    <InlineData(GetType(MsgOrderStatusRequest))>
    <InlineData(GetType(MsgOrderTag))>
    <InlineData(GetType(MsgOrderHistoryRequest))>
    <InlineData(GetType(MsgTraceSubscribe))>
    <InlineData(GetType(MsgChartDataBatchRequest))>
    <InlineData(GetType(MsgChartContractDataRequest))>
    Public Sub ConversationMessageReadsBackWhatItWrites(ByVal poType As Type)
        Dim loMsg = Build(poType)
        Dim loBack = Back(loMsg)
        Assert.IsType(poType, loBack)
        Dim loSent As New List(Of String), loRead As New List(Of String), loEmpty As New List(Of String)
        ' The dumps of the sent message, the parsed copy and a freshly constructed default give
        ' three line lists that can be compared as text.
        Dump(loMsg, poType.Name, loSent)
        Dump(loBack, poType.Name, loRead)
        Dump(Activator.CreateInstance(poType), poType.Name, loEmpty)
        ' Requiring the sent dump to differ from a default instance stops the equality below from
        ' passing on dumps with nothing filled in.
        Assert.NotEqual(String.Join(vbLf, loEmpty), String.Join(vbLf, loSent))
        Assert.Equal(String.Join(vbLf, loSent), String.Join(vbLf, loRead))
    End Sub

    ''' <summary>
    ''' The length prefixes count UTF-8 bytes, and a cut at the short-string cap falls between
    ''' characters.
    ''' </summary>
    <Fact>
    Public Sub NonAsciiTextThroughEachStringWriter()
        ' U+00DC and U+03A9 take two UTF-8 bytes each, and U+6771 and U+4EAC take three each. The
        ' 13 characters are therefore 19 bytes, and a prefix that counts characters would cut the
        ' string short.
        Dim lsText = "Z" & ChrW(&HDC) & "RICH-1 " & ChrW(&H3A9) & " " & ChrW(&H6771) & ChrW(&H4EAC)
        Dim loLogin As New MsgLoginResponse2 With {.UserName = lsText, .Roles = lsText}
        Dim loLoginBack = CType(Back(loLogin), MsgLoginResponse2)
        Assert.Equal(lsText, loLoginBack.UserName)
        Assert.Equal(lsText, loLoginBack.Roles)
        Dim loMissing As New MsgMissingResource
        ' The same text goes into all four constructor arguments, but only Source is checked after
        ' the round trip.
        loMissing.Resources.Add(New DALLEDEX.ResourceManager.MissingResource(lsText, lsText, lsText, lsText))
        Assert.Equal(lsText, CType(Back(loMissing), MsgMissingResource).Resources(0).Source)
        ' 200 two-byte characters make 400 bytes. The expected 127 characters are 254 bytes, and
        ' one more would be 256, so the string is cut at a whole character.
        loLogin.UserName = New String(ChrW(&HDC), 200)
        loLogin.Unprepared()
        Assert.Equal(New String(ChrW(&HDC), 127), CType(Back(loLogin), MsgLoginResponse2).UserName)
    End Sub

    ''' <summary>
    ''' Gateway text and header fields go out as set: a Liffe XDP heartbeat's length counts its own
    ''' 16 header bytes, a tag value keeps an equals sign inside it, and a disconnected WebTrader
    ''' heartbeat says so with 1.
    ''' </summary>
    <Fact>
    Public Sub GatewayFieldsGoOutAsSet()
        Dim lbHeartbeat = New MsgLiffeXDPHeartbeat().Bytes
        Assert.Equal(16, lbHeartbeat.Length)
        ' The first two bytes are read as a big-endian length. Bytes 0 and 16 give 0 × 256 + 16 =
        ' 16, the full message size.
        Assert.Equal(16, lbHeartbeat(0) * 256 + lbHeartbeat(1))
        ' The value holds '=' and ';', and it must come back unchanged.
        Dim loInterest As New MsgLiffeXDPOpenInterest With {.InfoBlock = "LIMIT=5;SIDE=B"}
        Assert.Equal(loInterest.InfoBlock, CType(Back(loInterest), MsgLiffeXDPOpenInterest).InfoBlock)
        ' The heartbeat bytes are decoded as UTF-16 little-endian with Encoding.Unicode. Its first
        ' two fields, each followed by m_sDeliminator, must both be "1".
        Dim lsWT = Text.Encoding.Unicode.GetString(New MsgWTHeartbeat(True, True, LoginResult.Unknown).Bytes)
        Assert.StartsWith("1" & WTMessage.m_sDeliminator & "1" & WTMessage.m_sDeliminator, lsWT)
    End Sub

    ''' <summary>
    ''' An array, a market details list or an order update batch holding a message that can't be
    ''' built fails to build instead of giving a payload short of its count.
    ''' </summary>
    <Fact>
    Public Sub ArrayWithAnEmptyMessageFailsToBuild()
        Dim loArray As New MessageArray
        loArray.Add(New MsgHeartbeat)
        loArray.Add(New MsgContractTrade)
        ' The lambda delays reading Bytes so ThrowsAny can catch the build failure. A default
        ' MsgContractTrade inside the array causes it.
        Assert.ThrowsAny(Of Exception)(Function() loArray.Bytes)
        Dim loMulti As New MsgMarketDetailsMulti
        loMulti.Add(New MsgContractTrade)
        Assert.ThrowsAny(Of Exception)(Function() loMulti.Bytes)
        Dim loBatch As New MsgOrderUpdateMulti
        loBatch.Add(New MsgContractTrade)
        ' The failure must also show when the batch is wrapped in MsgOrderUpdateMulti2 and that
        ' wrapper is serialized.
        Assert.ThrowsAny(Of Exception)(Function() New MsgOrderUpdateMulti2(loBatch).Bytes)
    End Sub

    ''' <summary>
    ''' FIX messages read back every field and group entry they write: a value holding '=', a
    ''' group entry whose opening field is empty, and fields each layout writes under its own tag.
    ''' </summary>
    <Fact>
    Public Sub FixMessagesReadBackWhatTheyWrite()
        Dim loOrder As New MsgFIXNewOrder With {.MessageVersion = 8, .SecurityDesc = "ES Mar", .Text = "a=b"}
        ' Fields are split on the SOH character, Chr(1). Exactly one field must start with FIX tag
        ' 107, SecurityDesc, even though Text elsewhere holds "a=b".
        Assert.Single(Text.Encoding.ASCII.GetString(loOrder.Bytes).Split(Chr(1)), Function(s) s.StartsWith("107="))
        Dim loTrade As New MsgFIXExecutionReport With {.MessageVersion = 7}
        ' The two entries are added in order, and only the second has a source. The round trip
        ' must keep both entries and keep them apart.
        loTrade.TradeLegs.Add(New FIXTradeLeg With {.LegSecurityIDSource = "", .LegSecurityID = "L1"})
        loTrade.TradeLegs.Add(New FIXTradeLeg With {.LegSecurityIDSource = "8", .LegSecurityID = "L2"})
        Dim loDefinition As New MsgFIXSecurityDefinition With {.MessageVersion = 12}
        loDefinition.Symbol.SecurityAltIDs.Add(New FIXSecurityAltID With {.SecurityAltIDSource = "4"})
        Dim loList As New MsgFIXSecurityList With {.MessageVersion = 4}
        loList.Symbols.Add(New FIXSymbol With {.Symbol = "", .Currency = "USD"})
        Dim loQuoteSizes As New MsgFIXMarketDefinition With {.MessageVersion = FIXUtil.FixMessageVersion.EurexRDI}
        loQuoteSizes.QuoteSizeRules.Add(New FIXQuoteSizeRule With {.MinOfferSize = "5"})
        For Each loMsg As Message In {loOrder, loTrade, loDefinition, loList, loQuoteSizes,
                New MsgFIXNewOrder With {.MessageVersion = 7, .PriceType = "2", .TradeInputSource = "TS", .TradeInputDevice = "TD", .ClientInfo = "CI", .PostingAction = "PA"},
                New MsgFIXCancelReplace With {.MessageVersion = 4, .DiscretionMoveType = "1"}}
            ' The XML traces of the original and the reparsed message are compared, so every
            ' traced field and group entry must survive the byte round trip.
            Assert.Equal(loMsg.ToXML, Back(loMsg).ToXML)
        Next
    End Sub

    ''' <summary>
    ''' An acknowledgment's cancel sizes and entry status land on the entry of the set they follow.
    ''' </summary>
    <Fact>
    Public Sub FixQuoteAcknowledgmentReadsEntryStatus()
        ' A raw FIX payload built by hand: quote set 302, then entry 299, then the two cancel
        ' sizes and 1167. A trailing SOH ends the last field.
        Dim lsFix = String.Join(Chr(1), "302=S1", "299=E1", "28547=5", "28548=6", "1167=0") & Chr(1)
        ' This constructor parses the bytes at once, as version 1.
        Dim loAck As New MsgFIXQuoteAcknowledgment(1, Text.Encoding.ASCII.GetBytes(lsFix))
        Dim loEntry = loAck.QuoteSets.Single.QuoteEntries.Single
        ' All three values must land on the single entry that follows the single quote set.
        Assert.Equal({"5", "6", "0"}, {loEntry.BidCxlSize, loEntry.OfferCxlSize, loEntry.QuoteEntryStatus})
    End Sub

End Class
