Imports T4.Connections
Imports T4.Messages

''' <summary>
''' Sends chart data requests to one of the chart data servers of the host's server list
''' (APIConfiguration.ChartDataConnections) and raises ProcessChartData for each response. The
''' connection opens on the first request and logs in as the host's master user; requests made
''' meanwhile are sent once the login succeeds. When the connection fails or drops, each request
''' still waiting gets a Failed response.
''' </summary>
Friend Class ChartManager

    Public Event ProcessChartData(ByVal poMessage As MsgChartDataResponseBase)

    Private ReadOnly moHost As Host
    Private WithEvents moConnection As Connection
    Private mbLoggedIn As Boolean
    Private ReadOnly moPending As New List(Of Message)
    Private ReadOnly moSync As New Object

    Public Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub

    ''' <summary>
    ''' True when the request was sent or queued for the connection being opened.
    ''' </summary>
    Public Function RequestChartData(ByVal poRequest As Message) As Boolean
        SyncLock moSync
            If mbLoggedIn Then Return moConnection.SendMessage(poRequest)
            If moConnection Is Nothing AndAlso Not Connect() Then Return False
            moPending.Add(poRequest)
            Return True
        End SyncLock
    End Function

    Public Sub Disconnect()
        SyncLock moSync
            mbLoggedIn = False
            If moConnection IsNot Nothing Then
                Dim loConnection As Connection = moConnection
                moConnection = Nothing
                loConnection.Dispose()
            End If
        End SyncLock
    End Sub

    Private Function Connect() As Boolean
        Dim loServers As ConnectionSvrConfiguration = Nothing
        If moHost.Config IsNot Nothing Then loServers = moHost.Config.ChartDataConnections
        If loServers Is Nothing OrElse loServers.Count = 0 Then
            Trace.WriteLine("ChartManager::Connect No chart data server configured.", "Error")
            Return False
        End If

        Dim loServer As ConnectionSvrConfiguration.ConnectionServer = loServers(New Random().Next(loServers.Count))
        moConnection = Connection.CreateConnection(loServer, False)
        If moConnection Is Nothing Then
            Trace.WriteLine("ChartManager::Connect Unknown connection type: " & loServer("Type"), "Error")
            Return False
        End If
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("ChartManager::Connect " & loServer.Description, "API")
        moConnection.Name = "ChartData"
        moConnection.Batching = Connection.BatchSetting.ImmediateAndNoBatching
        ' The login response comes as an ordinary message, so messages are delivered at once.
        moConnection.ReadyForMessages = True
        moConnection.Connect()
        Return True
    End Function

    ''' <summary>
    ''' Drops the connection and answers every waiting request with a Failed response.
    ''' </summary>
    Private Sub FailPending(ByVal psReason As String)
        Dim loPending As List(Of Message)
        SyncLock moSync
            loPending = New List(Of Message)(moPending)
            moPending.Clear()
        End SyncLock
        Disconnect()
        Trace.WriteLine("ChartManager::FailPending " & psReason, "Error")

        For Each loRequest As MsgChartDataRequestBase In loPending
            Dim loResponse As MsgChartDataResponseBase
            If TypeOf loRequest Is MsgChartContractDataRequest Then
                loResponse = New MsgChartContractData
            Else
                loResponse = New MsgChartDataBatch
            End If
            loResponse.RequestID = loRequest.RequestID
            loResponse.Status = ChartRequestStatus.Failed
            RaiseEvent ProcessChartData(loResponse)
        Next
    End Sub

#Region " Connection events "

    Private Sub moConnection_Connected(ByVal poConnection As Connection) Handles moConnection.Connected
        poConnection.SendMessage(moHost.MasterUser.GetLoginMaster)
    End Sub

    Private Sub moConnection_ConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.ConnectFailed
        pbRetry = False
        FailPending("Connect failed: " & psReason)
    End Sub

    Private Sub moConnection_Disconnected(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.Disconnected
        pbRetry = False
        FailPending("Disconnected: " & psReason)
    End Sub

    Private Sub moConnection_Message(ByVal poConnection As Connection, ByVal poMessage As Message) Handles moConnection.Message
        If TypeOf poMessage Is MsgLoginResponse2 Then
            Dim loResponse As MsgLoginResponse2 = DirectCast(poMessage, MsgLoginResponse2)
            If loResponse.Result <> LoginResult.Success Then
                FailPending("Login failed: " & loResponse.Result.ToString)
                Return
            End If
            SyncLock moSync
                mbLoggedIn = True
                For Each loRequest As Message In moPending
                    poConnection.SendMessage(loRequest)
                Next
                moPending.Clear()
            End SyncLock
        ElseIf TypeOf poMessage Is MsgChartDataResponseBase Then
            RaiseEvent ProcessChartData(DirectCast(poMessage, MsgChartDataResponseBase))
        End If
    End Sub

#End Region

End Class
