''' <summary>
''' One currency and its rate to USD, replaced whole by each account currency message.
''' </summary>
Public Class Currency

#Region "Constructors"

  Friend Sub New(ByVal poMessage As Messages.MsgAccountCurrency)
    MyBase.New()
    moDetails = poMessage
  End Sub

  ''' <summary>
  ''' Code is upper-cased to match list keys. Rate and ImportFactor start at 1, so conversions
  ''' pass values through unchanged until a message arrives.
  ''' </summary>
  Friend Sub New(ByVal psCurrency As String)
    MyBase.New()
    moDetails.Currency = psCurrency.ToUpper
    moDetails.Rate = 1.0
    moDetails.ImportFactor = 1.0
  End Sub

#End Region

#Region "Public"

  ''' <summary>
  ''' Raised when the exchange rate for this currency changes
  ''' </summary>
  Public Event RateChange(ByVal poCurrency As Currency)

#End Region

#Region "Properties"

  ''' <summary>
  ''' The currency identifier
  ''' </summary>
  Public ReadOnly Property Currency() As String
    Get
      Return moDetails.Currency
    End Get
  End Property

  ''' <summary>
  ''' The conversion rate between this currency and USD
  ''' </summary>
  Public ReadOnly Property Rate() As Double
    Get
      Return moDetails.Rate
    End Get
  End Property

  ''' <summary>
  ''' Convert the supplied value from this currency to USD
  ''' </summary>
  Public Function ToUSD(ByVal pdblValue As Double) As Double
    ' USD always converts to itself, whatever rate is held.
    If moDetails.Currency = "USD" Then
      Return pdblValue
    End If
    Try
      ' Multiplies by the rate: 100 at a rate of 1.25 gives 125. FromUSD divides, so 125 gives
      ' back 100.
      Return pdblValue * moDetails.Rate
    Catch ex As Exception
      Trace.WriteLine("Currency::ToUSD Error converting " & moDetails.Currency & " " & CStr(pdblValue) & " using rate " & CStr(moDetails.Rate), "Error")
      Return pdblValue
    End Try
  End Function

  ''' <summary>
  ''' Convert the supplied value from USD to this currency
  ''' </summary>
  Public Function FromUSD(ByVal pdblValue As Double) As Double
    If moDetails.Currency = "USD" Then
      Return pdblValue
    End If
    Try
      Return pdblValue / moDetails.Rate
    Catch ex As Exception
      Trace.WriteLine("Currency::FromUSD Error converting " & moDetails.Currency & " " & CStr(pdblValue) & " using rate " & CStr(moDetails.Rate), "Error")
      Return pdblValue
    End Try
  End Function

#End Region

#Region "Friend Methods"

  Friend Function ProcessCurrency(ByVal poMessage As Messages.MsgAccountCurrency) As Boolean
    ' The comparison must be made before moDetails is replaced. The first message never raises
    ' RateChange, because there was no earlier rate to change from.
    Dim bRateChange As Boolean = (moDetails.Rate <> poMessage.Rate AndAlso mbHasRate)
    moDetails = poMessage
    mbHasRate = True
    If bRateChange Then
      RaiseEvent RateChange(Me)
    End If
    Return bRateChange
  End Function

#End Region

#Region "Private"

  Private moDetails As New Messages.MsgAccountCurrency
  Private mbHasRate As Boolean = False

#End Region

End Class
