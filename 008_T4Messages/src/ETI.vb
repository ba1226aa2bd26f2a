''' <summary>
''' Holds fill, instrument-leg, leg-execution, leg-order and not-affected-order values as bare
''' public fields with no behaviour. Every field except LegAccount is a nullable value type, so
''' Nothing marks a value that was never set, as distinct from zero.
''' </summary>
<CLSCompliant(False)> _
Public Class ETIFill
    Public FillPx? As Double
    Public FillQty? As Integer
    ''' <summary>
    ''' Unsigned fields such as this one are not CLS types, which is why these classes carry
    ''' CLSCompliant(False).
    ''' </summary>
    Public FillMatchID? As UInt32
    Public FillExecID? As Integer
    Public FillLiquidityInd? As Byte
End Class

<CLSCompliant(False)> _
Public Class ETIInstrumentLeg
    Public LegSecurityID? As Int64
    Public LegPrice? As Double
    Public LegSymbol? As Int32
    Public LegRatioQty? As Int32
    Public LegSide? As Byte
    Public LegSecurityType? As Byte
End Class

<CLSCompliant(False)> _
Public Class ETIInstrumentLegExec
    Public LegSecurityID? As Int64
    Public LegLastPx? As Double
    Public LegLastQty? As Int32
    Public LegExecID? As Int32
    Public LegSide? As Byte
    Public NoFillsIndex? As Byte
End Class

<CLSCompliant(False)> _
Public Class ETILegOrd
    Public LegAccount As String = Nothing
    Public LegPositionEffect? As Char
End Class

<CLSCompliant(False)> _
Public Class ETINotAffectedOrder
    Public NotAffectedOrderID? As UInt64
    Public NotAffOrigClOrdID? As UInt64
End Class
