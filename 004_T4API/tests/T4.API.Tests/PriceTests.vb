Imports T4.API

Public Class PriceConversionTests

    <Fact>
    Public Sub DecimalCodesDivideByTheDenominatorAndUseTheMarketFormat()
        ' With an empty code the price is ticks divided by the denominator: 1421 ÷ 100 = 14.21.
        Assert.Equal(14.21, PriceConversion.ConvertTicks(1421, "", 100), 9)
        ' The reverse conversion: 14.21 × 100 = 1421.
        Assert.Equal(1421, PriceConversion.ConvertPrice(14.21, "0", 100))
        ' 14210 ÷ 1000 = 14.21, shown through the format as 14.210.
        Assert.Equal("14.210", PriceConversion.ConvertTicksDisplay(14210, "I3", 1000, "0.000"))
    End Sub

    <Fact>
    Public Sub FractionCodesShowTheWholePriceAndAReducedFraction()
        ' 57 quarters is 14 whole and 1/4.
        Assert.Equal("14 1/4", PriceConversion.ConvertTicksDisplay(57, "F", 4, "0"))
        ' 3537 = 110 × 32 + 17, so the result is 110 17/32, with the sign placed in front.
        Assert.Equal("-110 17/32", PriceConversion.ConvertTicksDisplay(-3537, "F", 32, "0"))
        ' A zero remainder shows the whole number alone.
        Assert.Equal("110", PriceConversion.ConvertTicksDisplay(3520, "F", 32, "0"))
        ' Real decimals round the fraction's price and come back to the nearest step.
        Assert.Equal(110.531, PriceConversion.ConvertTicksToDecimal(3537, "F", 32, 1, 1000), 9)
        Assert.Equal(3537, PriceConversion.ConvertDecimalToTicks(110.531, "F", 32, 1, 1000))
    End Sub

    <Fact>
    Public Sub WithoutATableTheStepIsTheNumerator()
        ' 1425 is a multiple of 25, and 1430 is not.
        Assert.True(PriceConversion.ValidateTicks(1425, "", 100, 25, Nothing))
        Assert.False(PriceConversion.ValidateTicks(1430, "", 100, 25, Nothing))
        ' 1437 is 12 above 1425 and rounds down to it; 1438 is 12 below 1450 and rounds up to it.
        Assert.Equal(1425, PriceConversion.RoundTicks(1437, "", 100, 25, Nothing))
        Assert.Equal(1450, PriceConversion.RoundTicks(1438, "", 100, 25, Nothing))
        ' Rounding down goes toward minus infinity, so -10 becomes -25, not 0.
        Assert.Equal(-25, PriceConversion.RoundTicksDown(-10, "", 100, 25, Nothing))
        ' Two steps from the off-step 1430 give 1475, the same as two steps from 1425.
        Assert.Equal(1475, PriceConversion.TicksAdd(2, 1430, "", 100, 25, Nothing))
        Assert.Equal(1400, PriceConversion.TicksAdd(-1, 1425, "", 100, 25, Nothing))
    End Sub

    <Fact>
    Public Sub AVariableTickTableChangesTheStepAtEachBand()
        ' Steps of 0.01 below 10, 0.05 from 10 and 0.1 from 100, in ticks of 1/100.
        Dim loVTT As New VTT("0=0.01;10=0.05;100=0.1", "", 100)
        ' 999 lies in the 0.01 band, so one step up is 1000. From 1000 the 0.05 band applies,
        ' which gives 1005. Stepping down from 1000 uses the band below, which gives 999.
        Assert.Equal(1000, PriceConversion.TicksAdd(1, 999, "", 100, 1, loVTT))
        Assert.Equal(1005, PriceConversion.TicksAdd(1, 1000, "", 100, 1, loVTT))
        Assert.Equal(999, PriceConversion.TicksAdd(-1, 1000, "", 100, 1, loVTT))
        ' 9998 lies in the 5-tick band, so the next step up is 10000. From there the 10-tick band
        ' gives 10010.
        Assert.Equal(10000, PriceConversion.TicksAdd(1, 9998, "", 100, 1, loVTT))
        Assert.Equal(10010, PriceConversion.TicksAdd(1, 10000, "", 100, 1, loVTT))
        ' 1003 is not a multiple of the 5-tick step of its band, while 999 is on the 1-tick step.
        Assert.False(PriceConversion.ValidateTicks(1003, "", 100, 1, loVTT))
        Assert.True(PriceConversion.ValidateTicks(999, "", 100, 1, loVTT))
        ' 1003 is 2 below 1005 and 3 above 1000, so it rounds to 1005 and rounds down to 1000.
        Assert.Equal(1005, PriceConversion.RoundTicks(1003, "", 100, 1, loVTT))
        Assert.Equal(1000, PriceConversion.RoundTicksDown(1003, "", 100, 1, loVTT))
    End Sub

    <Fact>
    Public Sub CashValuesAndYield()
        ' A step of 25 ticks is worth 12.50.
        Assert.Equal(25.0, PriceConversion.ConvertTicksToCashValue(50, 25, 12.5), 9)
        Assert.Equal(50.0, PriceConversion.ConvertCashValueToTicks(25, 25, 12.5), 9)
        ' A bond bought at par yields its coupon; above par it yields less.
        Assert.Equal(6.0, PriceConversion.CalcYield(100, 10, 6, 100, 100, 2, 0), 6)
        Assert.InRange(PriceConversion.CalcYield(100, 10, 6, 110, 100, 2, 0), 4.7, 4.8)
    End Sub

End Class

Public Class PasswordTests

    <Fact>
    Public Sub ComplexityRules()
        ' With the complexity flag off, "abc" passes, but a blank password does not.
        Assert.Equal("", Password.CheckComplexity("abc", "bob", False))
        Assert.NotEqual("", Password.CheckComplexity(" ", "bob", False))
        ' With the flag on, each failing case differs from "Abcdefg1" in one respect: it is too
        ' short, it contains the user name in another case, or it has no capital letter.
        Assert.NotEqual("", Password.CheckComplexity("Ab1!", "bob", True))
        Assert.NotEqual("", Password.CheckComplexity("xxBOB123!", "bob", True))
        Assert.NotEqual("", Password.CheckComplexity("abcdefgh1", "bob", True))
        Assert.Equal("", Password.CheckComplexity("Abcdefg1", "bob", True))
    End Sub

    <Fact>
    Public Sub TheDescriptionListsOnlyTheRulesInForce()
        ' With no rule in force the text is empty.
        Assert.Equal("", Password.ComplexityDescriptionDisplay(False, 0, 0))
        ' Two nonzero limits give two child elements, one for each rule.
        Assert.Equal(2, Password.ComplexityDescription(False, 90, 365).DocumentElement.ChildNodes.Count)
        Dim lsText As String = Password.ComplexityDescriptionDisplay(True, 90, 0)
        Assert.Contains("90", lsText)
        ' Turning complexity on adds its rule, whose text includes 8, next to the limit of 90.
        Assert.Contains("8", lsText)
    End Sub

End Class
