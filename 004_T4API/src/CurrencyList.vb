' Keeps one Currency per upper-cased currency code in a concurrent dictionary, creating it with a
' rate of 1.0 the first time a code is asked for. Account currency messages are routed to that
' object, and any rate change it reports is raised again as this list's RateChange.
Imports System.Collections.Concurrent

Public Class CurrencyList

#Region "Constructors"

  Friend Sub New()
    MyBase.New()
  End Sub

#End Region

  ''' <summary>
  ''' Raised when the exchange rate for one of our currencies changes
  ''' </summary>
  Public Event RateChange(ByVal poCurrency As Currency)

#Region "Public Methods and Properties"

  Public Function GetCurrency(ByVal psCurrency As String) As Currency
    Dim sCcy As String = psCurrency.ToUpper
    Dim oCurrency As Currency = Nothing
    If moHash.TryGetValue(sCcy, oCurrency) = False Then
      ' GetOrAdd returns whichever Currency was stored first if another thread added the code
      ' meanwhile, so all callers share one instance.
      oCurrency = moHash.GetOrAdd(sCcy, New Currency(sCcy))
    End If
    Return oCurrency
  End Function

#End Region

#Region "Friend Methods"

  Friend Sub ProcessAccountCurrency(ByVal poMessage As Messages.MsgAccountCurrency)
    Dim oCurrency As Currency = GetCurrency(poMessage.Currency)
    Dim bRateChange As Boolean = oCurrency.ProcessCurrency(poMessage)
    Trace.WriteLine("CurrencyList::ProcessCurrency Updated currency " & poMessage.Currency, "API")
    If bRateChange Then
      RaiseEvent RateChange(oCurrency)
    End If
  End Sub

#End Region

#Region "Private"

  Private moHash As New ConcurrentDictionary(Of String, Currency)

#End Region

End Class
