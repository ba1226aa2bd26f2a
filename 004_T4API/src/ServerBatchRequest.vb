''' <summary>
''' Holds a request ID and date range fixed at construction, together with a PerformanceTimer
''' created alongside them.
''' </summary>
Friend Class ServerBatchRequest

#Region "Public Methods and Properties"

  Public Sub New(ByVal psReqID As String, ByVal poReqDates As DateRange)
    Me.RequestID = psReqID
    Me.RequestDates = poReqDates
    Me.Timer = New PerformanceTimer(True)
  End Sub

  Public ReadOnly RequestID As String
  Public ReadOnly RequestDates As DateRange
  Public ReadOnly Timer As PerformanceTimer

#End Region

End Class
