''' <summary>
''' Compares two <see cref="Account"/>s by their account number.
''' </summary>
Friend Class AccountComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' Identical references, including two Nothing values, compare equal here, before the type
        ' checks can throw.
        If x Is y Then Return 0

        If TypeOf x Is Account AndAlso TypeOf y Is Account Then
            Dim acc As Account = DirectCast(x, Account)
            Dim acc2 As Account = DirectCast(y, Account)
            ' Culture-sensitive, case-sensitive comparison; a Nothing account number sorts before
            ' any other string.
            Return String.Compare(acc.AccountNumber, acc2.AccountNumber)
        ElseIf TypeOf x Is Account Then
            ' Accounts sort before any non-Account value, including Nothing.
            Return -1
        ElseIf TypeOf y Is Account Then
            Return 1
        Else
            Throw New Exception("AccountComparer::Compare Error - Neither object an Account.")
        End If
    End Function
End Class
