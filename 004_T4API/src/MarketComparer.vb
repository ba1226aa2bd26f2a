''' <summary>
''' Compares two <see cref="Market"/>s by expiry date, then by description.
''' </summary>
Friend Class MarketComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        If x Is y Then Return 0

        ' Two markets are ordered by expiry date, and same-day expiries by description through
        ' String.Compare.
        If TypeOf x Is Market AndAlso TypeOf y Is Market Then
            Dim loM1 As Market = DirectCast(x, Market)
            Dim loM2 As Market = DirectCast(y, Market)
            If loM1.ExpiryDate <> loM2.ExpiryDate Then Return loM1.ExpiryDate.CompareTo(loM2.ExpiryDate)
            Return String.Compare(loM1.Description, loM2.Description)
        ElseIf TypeOf x Is Market Then
            Return -1
        ElseIf TypeOf y Is Market Then
            Return 1
        Else
            Throw New Exception("MarketComparer::Compare Error - Neither object a market.")
        End If
    End Function
End Class
