' Provides an abstract base for connection servers, built from a configuration whose "Type" value
' picks the subclass, and a web test server that checks a remote HTTPS page instead of accepting
' connections. StartListening sets the should-be-listening flag and calls OnListen. In
' WebTestConnectionSvr that opens an outbound raw SSL connection and waits on a shared
' AutoResetEvent for the Connected or ConnectFailed event. It then sends an HTTP GET, waits again
' for a Message event that stores the reply, and judges the reply by status code or HTML markers.
' The event handlers and the request code share moResponse and moWait, so each wait has to come
' after the call whose event it expects.
Option Explicit On

Imports System.Net.Sockets
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports T4.Messages

Public Class WebTestConnectionSvr
    Inherits ConnectionSvr

    ''' <summary>
    ''' Declared WithEvents so the handlers below attach automatically; a new connection is created
    ''' for each check and released in the Finally block.
    ''' </summary>
    Dim WithEvents moConnection As Connection
    ''' <summary>
    ''' Created unsignaled and auto-resetting, so each Set from a handler releases exactly one
    ''' WaitOne in GetSSLWebFile, for the connect wait and the reply wait in turn.
    ''' </summary>
    Dim moWait As AutoResetEvent
    ''' <summary>
    ''' Written only by the Message handler; GetSSLWebFile reads it after the reply wait.
    ''' </summary>
    Dim moResponse As MsgRawData

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig)
        moWait = New System.Threading.AutoResetEvent(False)
    End Sub

    Protected Overrides Function OnListen() As Boolean

        ' HostAddress holds a host followed by a path, such as "myhost/dir/page.htm", which
        ' GetSSLWebFile splits apart.
        Dim lsHostAddress As String = Config("HostAddress")

        Try
            If goSwitchTrace.TraceInfo Then Trace.WriteLine( _
                String.Format("WebTestConnectionSvr::OnListen Checking url [{0}]", lsHostAddress), _
                "Connection")

            ' The page check result becomes the listen result, which StartListening passes on to
            ' its caller.
            OnListen = Me.GetSSLWebFile(lsHostAddress)

            If goSwitchTrace.TraceInfo Then Trace.WriteLine( _
                String.Format("WebTestConnectionSvr::OnListen Listening on [{0}]", lsHostAddress), _
                "Connection")
        Catch loEx As Exception
            Trace.WriteLine( _
                String.Format("WebTestConnectionSvr::OnListen [{0}] Error: {1}", lsHostAddress, loEx.ToString), _
                "EMail")
            Return False
        End Try

    End Function

    Private Function GetSSLWebFile(ByVal psURL As String) As Boolean

        If goSwitchTrace.TraceInfo Then Trace.WriteLine( _
                String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}]", psURL), _
                "Connection")

        Try

            ' Splitting with a limit of 2 cuts only at the first slash, so "myhost/dir/page.htm"
            ' gives host "myhost" and file "dir/page.htm"; with no slash, index 1 does not exist
            ' and the exception path returns False.
            Dim lasURL As String() = psURL.Split(New Char() {"/"c}, 2)
            Dim lsHost As String = lasURL(0)
            Dim lsFile As String = lasURL(1)

            'Set up a connection to the host
            Dim loRequestHash As New System.Collections.Hashtable
            loRequestHash.Add("Type", "SSLConnectionRaw")
            loRequestHash.Add("HostAddress", lsHost)
            loRequestHash.Add("Timer", "1000")
            loRequestHash.Add("MaxPendingHeartbeats", "-1")
            ' A Nothing result is handled by the Else branch, which logs and returns False.
            Me.moConnection = Connection.CreateConnection(loRequestHash, False)

            If Not Me.moConnection Is Nothing Then
                Me.moConnection.Name = "WebTestConnectionSvr"
                Me.moConnection.Batching = Connection.BatchSetting.None
                'Allow messages straight away, don't wait for login
                Me.moConnection.ReadyForMessages = True
                'Connect
                Me.moConnection.Connect()
                ' Both Connected and ConnectFailed set the event, and a 5 second timeout also ends
                ' the wait, so the outcome is read from IsConnected rather than from the wait's
                ' return value.
                Me.moWait.WaitOne(5000, False)

                If Me.moConnection.IsConnected Then

                    'Can simulate a certificate failure by connecting to 
                    'another site, e.g. http://www.google.com

                    Dim lsRequest As String = String.Format("GET /{0} HTTP/1.1{1}Host: {2}{1}Connection: keep-alive{1}User-Agent: WebTestConnectionSvr{1}{1}", lsFile, vbCrLf, lsHost)
                    ' Cleared before sending so that a Nothing after the wait means no data
                    ' message arrived in time.
                    Me.moResponse = Nothing
                    ' The request line and Host header are separated by CRLF, and the doubled CRLF
                    ' at the end marks the end of the headers, which a server needs before it will
                    ' reply.
                    If Me.moConnection.SendMessage(New MsgRawData(lsRequest)) Then
                        ' The Message handler sets the event for any message type, so a non-data
                        ' message also ends this wait while moResponse stays Nothing.
                        Me.moWait.WaitOne(5000, False)
                        If Me.moResponse Is Nothing Then
                            Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] No response.", psURL), "Error")
                            Return False
                        Else
                            If Me.ValidateHTTP(moResponse.Text) Then
                                If goSwitchTrace.TraceInfo Then
                                    ' The logged count is the length of the reply text in
                                    ' characters.
                                    Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Request succeeded, Bytes received: {1}", psURL, Me.moResponse.Text.Length), "Connection")
                                End If
                                Return True
                            Else
                                Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Request Failed: [{1}]", psURL, Me.moResponse.Text), "Error")
                                Return False
                            End If
                        End If
                    Else
                        Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Send failed for host: [{1}]", psURL, lsHost), "Error")
                        Return False
                    End If

                Else
                    Trace.WriteLine( _
                        String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Connect failed for host: [{1}]", psURL, lsHost), _
                        "Connection")
                    Return False
                End If

            Else
                Trace.WriteLine( _
                    String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Unable to create connection for host: [{1}]", psURL, lsHost), _
                    "Error")
                Return False
            End If

        Catch loEx As Exception
            Trace.WriteLine( _
                String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Error: {1}", psURL, loEx.ToString), _
                "Error")
            Return False
        Finally
            ' Runs on every return and exception path; dispose errors are swallowed, and setting
            ' the WithEvents field to Nothing detaches the handlers before the next check.
            If Not Me.moConnection Is Nothing Then
                Try : Me.moConnection.Dispose() : Catch poEx As Exception : End Try
                Me.moConnection = Nothing
            End If
        End Try

    End Function

    Protected Overrides Sub OnStopListening()

        If goSwitchTrace.TraceInfo Then Trace.WriteLine( _
            "WebTestConnectionSvr::OnStopListening", _
            "Connection")

    End Sub

    ''' <summary>
    ''' Returns False in every case, because the check finishes inside OnListen and keeps no socket
    ''' open afterward.
    ''' </summary>
    Public Overrides ReadOnly Property IsListening() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Codes 200 and 302 pass. Any other code, including the "0" meaning unparsed, passes only if
    ''' the text contains "&lt;html&gt;" or "&lt;/html&gt;" in any letter case, so a 404 reply with
    ''' an HTML error page still counts as success.
    ''' </summary>
    Private Function ValidateHTTP(ByVal Data As String) As Boolean
        Dim lsCode As String

        lsCode = Me.GetHTTPCode(Data)

        Select Case lsCode
            Case "200"
                'OK
                Return True
            Case "302"
                Return True
            Case Else
                If InStr(Data, "<html>", CompareMethod.Text) > 0 OrElse InStr(Data, "</html>", CompareMethod.Text) > 0 Then
                    'We have an HTML PAGE!
                    Return True
                Else
                    Return False
                End If
        End Select

    End Function

    ''' <summary>
    ''' Returns the text between the first and second spaces. For "HTTP/1.1 200 OK", Mid gives "200
    ''' OK", the next space is at position 4, and Mid(lsTemp, 1, 3) gives "200". A status line with
    ''' no second space, such as "HTTP/1.1 200" followed directly by CRLF, gives "0".
    ''' </summary>
    Private Function GetHTTPCode(ByVal Data As String) As String
        Dim lsTemp As String
        Dim liPos As Integer

        liPos = InStr(Data, " ", CompareMethod.Binary)
        If liPos = 0 Then
            'No space found
            Return "0"
        End If
        lsTemp = Mid(Data, liPos + 1)
        liPos = InStr(lsTemp, " ", CompareMethod.Binary)
        If liPos = 0 Then
            'No space found
            Return "0"
        End If

        Return Mid(lsTemp, 1, liPos - 1)

    End Function

    ''' <summary>
    ''' Releases the connect wait in GetSSLWebFile, which then finds IsConnected true.
    ''' </summary>
    Private Sub moConnection_Connected(ByVal poConnection As Connection) Handles moConnection.Connected

        If goSwitchTrace.TraceInfo Then Trace.WriteLine( _
            String.Format("WebTestConnectionSvr::moConnection_Connected [{0}] Connected", Config("HostAddress")), _
            "Connection")

        Me.moWait.Set()

    End Sub

    ''' <summary>
    ''' pbRetry is left as received; setting the event lets GetSSLWebFile stop waiting before the
    ''' timeout and fail on IsConnected.
    ''' </summary>
    Private Sub moConnection_ConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.ConnectFailed

        Trace.WriteLine(String.Format("WebTestConnectionSvr::moConnection_ConnectFailed [{0}] Connect failed: {1}", Config("HostAddress"), psReason), "Error")
        Me.moWait.Set()

    End Sub

    ''' <summary>
    ''' Each message overwrites moResponse and sets the event; other message types are only logged,
    ''' so they end the wait without a stored response.
    ''' </summary>
    Private Sub moConnection_Message(ByVal poConnection As Connection, ByVal poMessage As Message) Handles moConnection.Message

        Select Case poMessage.MessageType
            Case MessageType.Data
                'Store response
                Me.moResponse = CType(poMessage, MsgRawData)
            Case Else
                Trace.WriteLine(String.Format("WebTestConnectionSvr::moConnection_Message [{0}] Unexpected message type received: {1}", Config("HostAddress"), poMessage.MessageType), "Error")
        End Select

        Me.moWait.Set()

    End Sub

    ''' <summary>
    ''' Logs both the remote name and the expected domain so a certificate mismatch can be traced.
    ''' </summary>
    Private Sub moConnection_Verify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean) Handles moConnection.Verify

        'Keep the result of the connection's own certificate check
        If Not pbValid Then
            Trace.WriteLine(String.Format("WebTestConnectionSvr::moConnection_Verify [{0}] Certificate not valid for [{1}]", psRemoteName, psDomainName), "Error")
        End If

    End Sub

End Class

''' <summary>
''' Subclasses supply OnListen, OnStopListening and IsListening, while the public StartListening and
''' StopListening update the intent flag before calling them.
''' </summary>
Public MustInherit Class ConnectionSvr
    Implements IDisposable

    Event Connection(ByVal poConnectionSvr As ConnectionSvr, ByVal poConnection As Connection)
    ''' <summary>
    ''' Parameters are ByRef, so handlers can change Description and Source, and those changes flow
    ''' back through RaiseConnectionError to its caller's variables.
    ''' </summary>
    Event ConnectionError(ByVal poConnectionSvr As ConnectionSvr, ByRef Description As String, ByRef Source As String)
    Dim moConfig As ConnectionSvrConfiguration.ConnectionServer
    ''' <summary>
    ''' Set before OnListen or OnStopListening runs, so subclass code can read ShouldBeListening
    ''' during those calls; it records intent, not actual state.
    ''' </summary>
    Dim mbShouldBeListening As Boolean

    Public MustOverride ReadOnly Property IsListening() As Boolean
    Protected MustOverride Function OnListen() As Boolean
    Protected MustOverride Sub OnStopListening()

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        Me.moConfig = poConfig
    End Sub

    ''' <summary>
    ''' Disposing only stops listening, and any exception is swallowed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Try
            'Tell connections to stop listening
            Me.StopListening()
        Catch poEx As Exception
        End Try

    End Sub

    ''' <summary>
    ''' If OnListen throws, the error is logged and the function falls through, returning the
    ''' default False while the flag stays True.
    ''' </summary>
    Public Function StartListening() As Boolean

        Try
            mbShouldBeListening = True
            Return Me.OnListen()
        Catch loEx As Exception
            Trace.WriteLine("ConnectionSvr::StartListening Error: " & loEx.ToString, "Error")
        End Try

    End Function

    ''' <summary>
    ''' The flag is cleared before OnStopListening, and exceptions from the subclass are swallowed.
    ''' </summary>
    Public Sub StopListening()

        Try
            mbShouldBeListening = False
            Me.OnStopListening()
        Catch poEx As Exception
        End Try

    End Sub

    Public ReadOnly Property ShouldBeListening() As Boolean
        Get
            Return mbShouldBeListening
        End Get
    End Property

    Protected Sub RaiseConnection(ByVal poConnection As Connection)
        RaiseEvent Connection(Me, poConnection)
    End Sub

    Protected Sub RaiseConnectionError(ByRef Description As String, ByRef Source As String)
        RaiseEvent ConnectionError(Me, Description, Source)
    End Sub

    Public ReadOnly Property Config() As ConnectionSvrConfiguration.ConnectionServer
        Get
            Return Me.moConfig
        End Get
    End Property

    ''' <summary>
    ''' The Type value is compared in upper case on both sides, so "webtestconnectionsvr" still
    ''' creates WebTestConnectionSvr; an unknown type is logged and Nothing is returned, which
    ''' callers must check.
    ''' </summary>
    Public Shared Function CreateConnectionSvr(ByVal poConSvr As ConnectionSvrConfiguration.ConnectionServer) As ConnectionSvr

        Dim loSvr As ConnectionSvr = Nothing

        Select Case UCase(poConSvr("Type"))
            Case UCase("SocketConnectionSvr")
                loSvr = New SocketConnectionSvr(poConSvr)
            Case UCase("SocketConnectionRawSvr")
                loSvr = New SocketConnectionRawSvr(poConSvr)
            Case UCase("FIXSSLConnectionSvr")
                loSvr = New FIXSSLConnectionSvr(poConSvr)
            Case UCase("SSLConnectionSvr")
                loSvr = New SSLConnectionSvr(poConSvr)
            Case UCase("SSLConnectionRawSvr")
                loSvr = New SSLConnectionRawSvr(poConSvr)
            Case UCase("WebTestConnectionSvr")
                loSvr = New WebTestConnectionSvr(poConSvr)
            Case UCase("WebRedirectConnectionSvr")
                loSvr = New WebRedirectConnectionSvr(poConSvr)
            Case Else
                Trace.WriteLine("ConnectionSvr::CreateConnectionSvr Error: Type [" + poConSvr("Type") + "] not recognised", "Error")
        End Select

        Return loSvr

    End Function

End Class
