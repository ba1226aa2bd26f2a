Imports System.Globalization

''' <summary>
''' Shared conversions between a market's integer ticks, prices, display strings and cash values.
''' Ticks count units of 1/Denominator of the price, so a price is ticks / Denominator; the
''' smallest price step is Numerator ticks, worth TickValue. Price codes "", "0" and "I0" to "I9"
''' are decimal and display with the market's format (e.g. "0.00"); every other code displays the
''' whole price and the remaining ticks as a reduced fraction of the denominator, e.g. 57 ticks at
''' Denominator 4 give "14 1/4". A variable tick table (VTT) replaces the fixed Numerator step.
''' </summary>
Public Class PriceConversion

    Private Sub New()
    End Sub

#Region " Prices "

    ''' <summary>
    ''' True for the price codes whose prices display as decimals.
    ''' </summary>
    Private Shared Function IsDecimal(ByVal psPriceCode As String) As Boolean
        If String.IsNullOrEmpty(psPriceCode) OrElse psPriceCode = "0" Then Return True
        Return psPriceCode.Length = 2 AndAlso psPriceCode.Chars(0) = "I"c AndAlso Char.IsDigit(psPriceCode.Chars(1))
    End Function

    Public Shared Function ConvertTicks(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer) As Double
        Return CDbl(piTicks) / piDenominator
    End Function

    ''' <summary>
    ''' The nearest whole tick to the price, e.g. 14.21 at Denominator 100 gives 1421.
    ''' </summary>
    Public Shared Function ConvertPrice(ByVal pdblPrice As Double, ByVal psPriceCode As String, ByVal piDenominator As Integer) As Integer
        Return CInt(Math.Round(pdblPrice * piDenominator, MidpointRounding.AwayFromZero))
    End Function

    Public Shared Function ConvertTicksDisplay(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal psFormat As String) As String
        If IsDecimal(psPriceCode) OrElse piDenominator <= 1 Then
            Return ConvertTicks(piTicks, psPriceCode, piDenominator).ToString(psFormat)
        End If

        ' Fraction: whole part, then the remaining ticks over the denominator in lowest terms.
        Dim liRest As Integer
        Dim liWhole As Integer = Math.DivRem(Math.Abs(piTicks), piDenominator, liRest)
        Dim lsSign As String = If(piTicks < 0, "-", "")
        If liRest = 0 Then Return lsSign & liWhole.ToString(psFormat)

        Dim liDivisor As Integer = GreatestCommonDivisor(liRest, piDenominator)
        Return String.Format("{0}{1} {2}/{3}", lsSign, liWhole.ToString(psFormat), liRest \ liDivisor, piDenominator \ liDivisor)
    End Function

    Private Shared Function GreatestCommonDivisor(ByVal piA As Integer, ByVal piB As Integer) As Integer
        Do While piB <> 0
            Dim liRest As Integer = piA Mod piB
            piA = piB
            piB = liRest
        Loop
        Return piA
    End Function

    ''' <summary>
    ''' The price rounded to the market's real decimals (piRealDecimalDivider = 10 ^ RealDecimals);
    ''' a divider of 0 means no real decimals and gives the plain price.
    ''' </summary>
    Public Shared Function ConvertTicksToDecimal(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal piRealDecimalDivider As Integer) As Double
        Dim ldblPrice As Double = ConvertTicks(piTicks, psPriceCode, piDenominator)
        If piRealDecimalDivider <= 0 Then Return ldblPrice
        Return Math.Round(ldblPrice * piRealDecimalDivider, MidpointRounding.AwayFromZero) / piRealDecimalDivider
    End Function

    ''' <summary>
    ''' The reverse of ConvertTicksToDecimal: a rounded real decimal price goes back to the nearest
    ''' whole price step (Numerator ticks).
    ''' </summary>
    Public Shared Function ConvertDecimalToTicks(ByVal pdblValue As Double, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal piRealDecimalDivider As Integer) As Double
        If piRealDecimalDivider <= 0 OrElse piNumerator <= 0 Then Return ConvertPrice(pdblValue, psPriceCode, piDenominator)
        Return Math.Round(pdblValue * piDenominator / piNumerator, MidpointRounding.AwayFromZero) * piNumerator
    End Function

#End Region

#Region " Cash values "

    ''' <summary>
    ''' Each step of Numerator ticks is worth TickValue. A market without a numerator has no value.
    ''' </summary>
    Public Shared Function ConvertTicksToCashValue(ByVal pdblTicks As Double, ByVal piNumerator As Integer, ByVal pdblTickValue As Double) As Double
        If piNumerator = 0 Then Return 0
        Return pdblTicks / piNumerator * pdblTickValue
    End Function

    Public Shared Function ConvertCashValueToTicks(ByVal pdblValue As Double, ByVal piNumerator As Integer, ByVal pdblTickValue As Double) As Double
        If pdblTickValue = 0 Then Return 0
        Return pdblValue / pdblTickValue * piNumerator
    End Function

    ''' <summary>
    ''' Yield in percent of a bond paying pdblRate percent of pdblParValue a year in
    ''' pdblPaymentsPerYear coupons for piYears years and then pdblRedemption, bought at pdblValue:
    ''' the rate that discounts those payments to pdblValue. Whole coupon periods are used, so the
    ''' day-count basis does not change the result.
    ''' </summary>
    Public Shared Function CalcYield(ByVal pdblParValue As Double, ByVal piYears As Integer, ByVal pdblRate As Double, ByVal pdblValue As Double, ByVal pdblRedemption As Double, ByVal pdblPaymentsPerYear As Double, ByVal piBasis As Integer) As Double
        Dim ldblFrequency As Double = If(pdblPaymentsPerYear > 0, pdblPaymentsPerYear, 1)
        Dim liPeriods As Integer = CInt(piYears * ldblFrequency)
        If liPeriods <= 0 OrElse pdblValue <= 0 Then Return 0
        Dim ldblCoupon As Double = pdblParValue * pdblRate / 100 / ldblFrequency

        ' The present value falls as the yield rises, so halve the range until it fits the value.
        Dim ldblLow As Double = -0.99 * ldblFrequency
        Dim ldblHigh As Double = 10
        For liStep As Integer = 1 To 200
            Dim ldblYield As Double = (ldblLow + ldblHigh) / 2
            Dim ldblDiscount As Double = 1 + ldblYield / ldblFrequency
            Dim ldblPresent As Double = pdblRedemption / Math.Pow(ldblDiscount, liPeriods)
            For liPeriod As Integer = 1 To liPeriods
                ldblPresent += ldblCoupon / Math.Pow(ldblDiscount, liPeriod)
            Next
            If ldblPresent > pdblValue Then
                ldblLow = ldblYield
            Else
                ldblHigh = ldblYield
            End If
        Next
        Return (ldblLow + ldblHigh) / 2 * 100
    End Function

#End Region

#Region " Tick steps "

    ''' <summary>
    ''' Moves piTicks by piAdd valid price steps (negative moves down). A price between steps first
    ''' moves to the next step in that direction.
    ''' </summary>
    Public Shared Function TicksAdd(ByVal piAdd As Integer, ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal poVTT As VTT) As Integer
        Dim loTable As VTT = GetTable(piNumerator, poVTT)
        Dim liTicks As Integer = piTicks
        For liStep As Integer = 1 To Math.Abs(piAdd)
            If piAdd > 0 Then
                liTicks = loTable.RoundUp(liTicks + 1)
            Else
                liTicks = loTable.RoundDown(liTicks - 1)
            End If
        Next
        Return liTicks
    End Function

    Public Shared Function ValidateTicks(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal poVTT As VTT) As Boolean
        Return GetTable(piNumerator, poVTT).RoundDown(piTicks) = piTicks
    End Function

    ''' <summary>
    ''' The nearest valid price step; halfway rounds up.
    ''' </summary>
    Public Shared Function RoundTicks(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal poVTT As VTT) As Integer
        Dim loTable As VTT = GetTable(piNumerator, poVTT)
        Dim liDown As Integer = loTable.RoundDown(piTicks)
        Dim liUp As Integer = loTable.RoundUp(piTicks)
        If piTicks - liDown < liUp - piTicks Then Return liDown
        Return liUp
    End Function

    Public Shared Function RoundTicksDown(ByVal piTicks As Integer, ByVal psPriceCode As String, ByVal piDenominator As Integer, ByVal piNumerator As Integer, ByVal poVTT As VTT) As Integer
        Return GetTable(piNumerator, poVTT).RoundDown(piTicks)
    End Function

    ''' <summary>
    ''' The market's VTT, or a single step of Numerator ticks when it has none.
    ''' </summary>
    Private Shared Function GetTable(ByVal piNumerator As Integer, ByVal poVTT As VTT) As VTT
        If poVTT IsNot Nothing AndAlso poVTT.Count > 0 Then Return poVTT
        Return New VTT(0, Math.Max(piNumerator, 1))
    End Function

#End Region

End Class

''' <summary>
''' Variable tick table: the price step changes with the price. The table string lists
''' "price=step" bands separated by ";", prices and steps as invariant decimal prices, e.g.
''' "0=0.01;10=0.05;100=0.1": steps of 0.01 below 10, of 0.05 from 10 and of 0.1 from 100. Prices
''' below the first band use the first band's step.
''' </summary>
Public Class VTT
    Private miStart() As Integer
    Private miStep() As Integer

    Public Sub New(ByVal psVTT As String, ByVal psPriceCode As String, ByVal piDenominator As Integer)
        Dim loBands As New SortedList(Of Integer, Integer)
        For Each lsBand As String In psVTT.Split(";"c)
            Dim lsParts() As String = lsBand.Split("="c)
            Dim ldblPrice, ldblStep As Double
            Dim liStep As Integer = 0
            If lsParts.Length = 2 AndAlso _
               Double.TryParse(lsParts(0).Trim, NumberStyles.Float, CultureInfo.InvariantCulture, ldblPrice) AndAlso _
               Double.TryParse(lsParts(1).Trim, NumberStyles.Float, CultureInfo.InvariantCulture, ldblStep) Then
                liStep = PriceConversion.ConvertPrice(ldblStep, psPriceCode, piDenominator)
            End If
            If liStep > 0 Then
                loBands(PriceConversion.ConvertPrice(ldblPrice, psPriceCode, piDenominator)) = liStep
            ElseIf lsBand.Trim <> "" Then
                Trace.WriteLine(String.Format("VTT::New Invalid band '{0}' in '{1}'", lsBand, psVTT), "Error")
            End If
        Next
        miStart = New List(Of Integer)(loBands.Keys).ToArray
        miStep = New List(Of Integer)(loBands.Values).ToArray
    End Sub

    Friend Sub New(ByVal piStart As Integer, ByVal piStep As Integer)
        miStart = New Integer() {piStart}
        miStep = New Integer() {piStep}
    End Sub

    ''' <summary>
    ''' Number of bands.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return miStart.Length
        End Get
    End Property

    Private Function Band(ByVal piTicks As Integer) As Integer
        Dim liBand As Integer = 0
        Do While liBand + 1 < miStart.Length AndAlso miStart(liBand + 1) <= piTicks
            liBand += 1
        Loop
        Return liBand
    End Function

    ''' <summary>
    ''' The highest valid price at or below piTicks.
    ''' </summary>
    Friend Function RoundDown(ByVal piTicks As Integer) As Integer
        Dim liBand As Integer = Band(piTicks)
        Return miStart(liBand) + CInt(Math.Floor((CDbl(piTicks) - miStart(liBand)) / miStep(liBand))) * miStep(liBand)
    End Function

    ''' <summary>
    ''' The lowest valid price at or above piTicks; a band's start is always valid.
    ''' </summary>
    Friend Function RoundUp(ByVal piTicks As Integer) As Integer
        Dim liBand As Integer = Band(piTicks)
        Dim liTicks As Integer = miStart(liBand) + CInt(Math.Ceiling((CDbl(piTicks) - miStart(liBand)) / miStep(liBand))) * miStep(liBand)
        If liBand + 1 < miStart.Length AndAlso liTicks > miStart(liBand + 1) Then liTicks = miStart(liBand + 1)
        Return liTicks
    End Function

End Class
