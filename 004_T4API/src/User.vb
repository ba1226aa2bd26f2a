' Holds one user's identity, credentials, roles, password policy, settings and exchange
' permissions, and drives the login exchange with the host. GetLoginMaster builds a master user's
' login message for the caller to send, while a non-master user sends its own through
' InitialiseConnectionData. ProcessLoginResponse stores the reply and passes it to the account and
' exchange lists. It then raises LoginSuccess, or on the first login asks for stored settings and
' waits for ProcessUserSettings before raising it. A pending new password stays in a field until a
' success response makes it the current one, so later logins send it.
Option Explicit On 
Option Strict On

Imports T4.Messages

Public Class User

    ''' <summary>
    ''' As with the other raisers, an exception from a subscriber is logged instead of being passed
    ''' back into response processing.
    ''' </summary>
    Public Event LoginSuccess(ByVal poUser As User)
    Private Sub RaiseLoginSuccess()
        Try
            RaiseEvent LoginSuccess(Me)
        Catch ex As Exception
            Trace.WriteLine("User::RaiseLoginSuccess Error: " & ex.ToString, Tracing.Category.Error)
        End Try
    End Sub

    Public Event LoginFailure(ByVal poUser As User, ByVal penReason As LoginResult)
    Private Sub RaiseLoginFailure(ByVal penReason As LoginResult)
        Try
            RaiseEvent LoginFailure(Me, penReason)
        Catch ex As Exception
            Trace.WriteLine("User::RaiseLoginFailure Error: " & ex.ToString, Tracing.Category.Error)
        End Try
    End Sub

    Public Event PasswordChangeResponse(ByVal poUser As User, ByVal penResult As LoginResult)
    Private Sub RaisePasswordChangeResponse(ByVal penResult As LoginResult)
        Try
            RaiseEvent PasswordChangeResponse(Me, penResult)
        Catch ex As Exception
            Trace.WriteLine("User::RaisePasswordChangeResponse Error: " & ex.ToString, Tracing.Category.Error)
        End Try
    End Sub

#Region " Member Variables "

    Private moHost As Host

    Private msUsername As String
    ''' <summary>
    ''' The current password, which every later login message sends; a successful login or password
    ''' change replaces it with msNewPassword.
    ''' </summary>
    Private msPassword As String
    ''' <summary>
    ''' The pending new password, cleared once a success response adopts it.
    ''' </summary>
    Private msNewPassword As String
    Private msUserID As String
    ''' <summary>
    ''' Pipe-delimited role list from the login response; IsInRole expects each role to have a pipe
    ''' on both sides.
    ''' </summary>
    Private msRoles As String

    ''' <summary>
    ''' True until the first successful login response. It decides whether settings are requested or
    ''' LoginSuccess is raised at once, and goes out in each login message.
    ''' </summary>
    Private mbFirstLogin As Boolean = True
    ''' <summary>
    ''' Unknown is held until a login response arrives. ResetLoginAttempt restores it before a
    ''' retry.
    ''' </summary>
    Private menLoginResult As LoginResult = LoginResult.Unknown
    ''' <summary>
    ''' Starts as an empty document; ProcessUserSettings loads into this same instance instead of
    ''' replacing it.
    ''' </summary>
    Private moUserSettings As New Xml.XmlDocument

    ''' <summary>
    ''' Marks the master user: it logs in through GetLoginMaster, disconnects the host when its
    ''' login fails, and Logoff skips it.
    ''' </summary>
    Private mbMaster As Boolean = False

#End Region

#Region " User Details "

    Public ReadOnly Property Username() As String
        Get
            Return msUsername
        End Get
    End Property

    Public ReadOnly Property UserID() As String
        Get
            Return msUserID
        End Get
    End Property

    Public ReadOnly Property Roles() As String()
        Get
            ' Split keeps empty entries, so a list such as "|A|B|" yields four elements, with the
            ' first and last empty.
            Return Split(msRoles, "|")
        End Get
    End Property

    Public Function IsInRole(ByVal psRole As String) As Boolean
        Dim blnRole As Boolean = False
        ' VB string comparison treats an unset UserID as empty, so until a login response supplies
        ' one this returns False without looking at the roles.
        If msUserID <> "" Then
            blnRole = IsInRole(msRoles, psRole)
        End If
        Return blnRole
    End Function

    ''' <summary>
    ''' Case-insensitive search for the trimmed role wrapped in pipes. Example: roles
    ''' "|Admin|Trader|" and role " trader " search for "|trader|", which is found, giving True. A
    ''' role at the very start or end of the list matches only if the list itself begins and ends
    ''' with a pipe.
    ''' </summary>
    Friend Shared Function IsInRole(ByVal psRoles As String, ByVal psRole As String) As Boolean
        Return InStr(psRoles, "|" & Trim(psRole) & "|", CompareMethod.Text) > 0
    End Function

#End Region

#Region " LoginResult "

    Public ReadOnly Property LoginResult() As LoginResult
        Get
            Return menLoginResult
        End Get
    End Property

#End Region

#Region " User Settings "

    Public Property UserSettings() As Xml.XmlDocument
        Get
            Return moUserSettings
        End Get
        Set(ByVal value As Xml.XmlDocument)
            moUserSettings = value
        End Set
    End Property

#End Region

#Region " Master "

    Public ReadOnly Property Master() As Boolean
        Get
            Return mbMaster
        End Get
    End Property

#End Region

#Region " Accounts "

    Private moAccountList As AccountList

    Public ReadOnly Property Accounts() As AccountList
        Get
            Return moAccountList
        End Get
    End Property

#End Region

#Region " Exchanges "

    Private moExchangeList As UserExchangeList

    Public ReadOnly Property Exchanges() As UserExchangeList
        Get
            Return moExchangeList
        End Get
    End Property

#End Region

#Region " ServerName "

    ''' <summary>
    ''' Stays empty until a login response sets it.
    ''' </summary>
    Private msServerName As String = ""

    Public ReadOnly Property ServerName() As String
        Get
            Return msServerName
        End Get
    End Property

#End Region

#Region " Password Complexity "

    Private mbPwdComplexity As Boolean
    Private miPwdExpireDays As Integer
    Private miPwdHistoryDays As Integer
    Private mdPwdExpiresAt As DateTime

    Public ReadOnly Property PwdComplexity() As Boolean
        Get
            Return mbPwdComplexity
        End Get
    End Property

    Public ReadOnly Property PwdExpireDays() As Integer
        Get
            Return miPwdExpireDays
        End Get
    End Property

    Public ReadOnly Property PwdHistoryDays() As Integer
        Get
            Return miPwdHistoryDays
        End Get
    End Property

    Public ReadOnly Property PwdExpiresAt() As DateTime
        Get
            Return mdPwdExpiresAt
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The account and exchange lists are created here and filled later by ProcessLoginResponse;
    ''' the exchange list keeps the host's MarketData, read at construction.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, _
    ByVal psUsername As String, _
    ByVal psPassword As String, _
    ByVal psNewPassword As String, _
    ByVal pbMaster As Boolean)
        moHost = poHost
        msUsername = psUsername
        msPassword = psPassword
        msNewPassword = psNewPassword
        mbMaster = pbMaster
        moAccountList = New AccountList(moHost, Me)
        moExchangeList = New UserExchangeList(moHost.MarketData)
    End Sub


    ''' <summary>
    ''' Builds the master login message but does not send it. NewPassword goes out only when it is
    ''' set and differs from the current password: a new "abc" with a current "abc" sends an empty
    ''' NewPassword. AdditionalUser False and the APISystem value set it apart from the non-master
    ''' message.
    ''' </summary>
    Friend Function GetLoginMaster() As MsgLogin
        Dim loMsg As MsgLogin
        loMsg = moHost.GenerateLoginMessage
        loMsg.Username = msUsername
        loMsg.Password = msPassword
        If msNewPassword <> "" AndAlso msNewPassword <> msPassword Then
            loMsg.NewPassword = msNewPassword
        Else
            loMsg.NewPassword = ""
        End If
        loMsg.FirstLogin = mbFirstLogin
        loMsg.AdditionalUser = False
        loMsg.APISystem = APISystem.API
        Return loMsg
    End Function

    Friend Sub InitialiseConnectionData()
        ' Non-master users send their own login with AdditionalUser True; for the master nothing
        ' happens here, since its login comes from GetLoginMaster.
        If Not mbMaster Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("User::InitialiseConnectionData Logging in [{0}]", msUsername), Tracing.Category.Component)
            Dim loMsg As MsgLogin
            loMsg = moHost.GenerateLoginMessage
            loMsg.Username = msUsername
            loMsg.Password = msPassword
            If msNewPassword <> "" AndAlso msNewPassword <> msPassword Then
                loMsg.NewPassword = msNewPassword
            Else
                loMsg.NewPassword = ""
            End If
            loMsg.FirstLogin = mbFirstLogin
            loMsg.AdditionalUser = True
            moHost.SendMessage(loMsg, False)
        End If
    End Sub

    Friend Sub DeInitialiseConnectionData()
        If Not mbMaster Then
        End If
    End Sub

    ''' <summary>
    ''' Setting the result back to Unknown lets the next login response be waited for again; the new
    ''' credentials take effect in the next login message built.
    ''' </summary>
    Friend Sub ResetLoginAttempt(ByVal psPassword As String, ByVal psNewPassword As String)
        msPassword = psPassword
        msNewPassword = psNewPassword
        menLoginResult = LoginResult.Unknown
    End Sub

    Friend Sub ProcessLoginResponse(ByVal poMessage As MsgLoginResponse2)
        ' Identity, roles, result and password policy are stored before the success test, so they
        ' reflect the latest response even when it is a failure.
        msUserID = poMessage.UserID
        msRoles = poMessage.Roles
        menLoginResult = poMessage.Result
        msServerName = poMessage.ServerName

        mbPwdComplexity = poMessage.PwdComplexity
        miPwdExpireDays = poMessage.PwdExpireDays
        miPwdHistoryDays = poMessage.PwdHistoryDays
        mdPwdExpiresAt = poMessage.PwdExpiresAt

        ' Success needs both the Success result and a non-empty UserID; a Success result with an
        ' empty UserID takes the failure branch.
        If poMessage.Result = LoginResult.Success AndAlso msUserID <> "" Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("User::ProcessLoginResponse Login Succeeded for " & msUsername, Tracing.Category.Component)

            ' Adopts the pending new password, so later logins send it as the current one.
            If msNewPassword <> "" Then
                msPassword = msNewPassword
                msNewPassword = ""
            End If

            ' The account and exchange lists are refreshed before any event fires, so LoginSuccess
            ' handlers see the new lists.
            Me.Accounts.ProcessLoginResponse(poMessage)
            Me.Exchanges.ProcessLoginResponse(poMessage)

            ' On a repeat login LoginSuccess fires at once. On the first, the brand name is set
            ' and a settings request with empty Settings is sent, and LoginSuccess then waits for
            ' ProcessUserSettings.
            If Not mbFirstLogin Then
                Me.RaiseLoginSuccess()
            Else
                moHost.Brand.SetBrandName(poMessage.BrandName)
                Dim loMsg As New MsgUserSettings
                loMsg.UserID = msUserID
                loMsg.Settings = ""
                moHost.SendMessage(loMsg, False)
                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("User::ProcessLoginResponse Success, waiting for settings", Tracing.Category.Component)
            End If
            ' Cleared on both success paths, so only the first successful response asks for
            ' settings.
            mbFirstLogin = False
        Else
            If poMessage.Result = LoginResult.MarketDataNotSetup Then
                Trace.WriteLine("User::ProcessLoginResponse Login Failed [" & poMessage.Result.ToString & "] for " & msUsername & ". The user has not completed the market data setup and should login to www.setup-portal.example and complete the setup page.", Tracing.Category.Error)
            Else
                Trace.WriteLine("User::ProcessLoginResponse Login Failed [" & poMessage.Result.ToString & "] for " & msUsername, Tracing.Category.Component)
            End If
            ' A failed master login disconnects the host before LoginFailure is raised.
            If mbMaster Then
                moHost.Disconnect()
            End If
            RaiseLoginFailure(poMessage.Result)
        End If
    End Sub

    Friend Sub ProcessChangePasswordResponse(ByVal poMessage As MsgChangePasswordResponse)
        ' Only a Success result moves the pending password into msPassword; every result is still
        ' reported through PasswordChangeResponse.
        If poMessage.Result = LoginResult.Success Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("User::ProcessChangePasswordResponse Change password Succeeded for " & msUsername, Tracing.Category.Component)
            If msNewPassword <> "" Then
                msPassword = msNewPassword
                msNewPassword = ""
            End If
        End If

        RaisePasswordChangeResponse(poMessage.Result)
    End Sub

    Friend Sub ProcessUserSettings(ByVal poMessage As MsgUserSettings)
        ' Empty settings leave the current document as it is. A parse error is logged and
        ' swallowed, and LoginSuccess is raised either way, so a bad settings payload does not
        ' hold up the login.
        If poMessage.Settings <> "" Then
            Try
                moUserSettings.LoadXml(poMessage.Settings)

            Catch ex As Exception
                Trace.WriteLine("User::ProcessUserSettings Error parsing xml: " & ex.ToString & vbCrLf & poMessage.Settings, Tracing.Category.Error)
            End Try
        End If
        Me.RaiseLoginSuccess()
    End Sub

    Friend Sub ProcessUserAccounts(ByVal poMessage As MsgUserAccounts)
        Me.Accounts.ProcessUserAccounts(poMessage)
    End Sub

    Public Function SaveUserSettings() As Boolean
        ' Settings of 1,000,000 characters or more are not sent, and the function then returns the
        ' default False; otherwise it returns the result of SendMessage.
        If moUserSettings.InnerXml.Length < 1000000 Then
            Dim loMsg As New MsgUserSettings
            loMsg.UserID = msUserID
            loMsg.Settings = moUserSettings.InnerXml
            Return moHost.SendMessage(loMsg, True)
        End If
    End Function

    Public Function ChangePassword(ByVal psOldPassword As String, ByVal psNewPassword As String) As String
        ' Returns "" if asynch response or an error message otherwise

        If Me.LoginResult <> LoginResult.Success Then
            Return "User not logged in"
        End If

        ' Check complexity of password
        Dim sPwdError As String = CheckPasswordComplexity(Me.Username, psNewPassword)
        If sPwdError <> "" Then
            Return sPwdError
        End If

        ' The pending password is stored before sending so ProcessChangePasswordResponse can adopt
        ' it when the success reply arrives.
        msNewPassword = psNewPassword

        Dim loMsg As New MsgChangePassword
        loMsg.UserID = Me.UserID
        loMsg.Password = psOldPassword
        loMsg.NewPassword = psNewPassword
        If moHost.SendMessage(loMsg, False) Then
            Return ""
        Else
            Return "Not connected"
        End If
    End Function

    Public Function CheckPasswordComplexity(ByVal psUsername As String, ByVal psNewPassword As String) As String
        ' The check uses the psUsername argument, not this user's name, together with the
        ' PwdComplexity flag from the last login response.
        Return Password.CheckComplexity(psNewPassword, psUsername, PwdComplexity)
    End Function

    Public Function GetPasswordComplexityDescription() As Xml.XmlDocument
        ' Both descriptions use the policy values from the last login response, which hold their
        ' defaults until a response arrives.
        Return Password.ComplexityDescription(PwdComplexity, PwdExpireDays, PwdHistoryDays)
    End Function
    Public Function GetPasswordComplexityDescriptionDisplay() As String
        Return Password.ComplexityDescriptionDisplay(PwdComplexity, PwdExpireDays, PwdHistoryDays)
    End Function

    Public Sub Logoff()
        ' Only a logged-in non-master user can log off. The state changes and LoginFailure
        ' (Logout) is raised only if the message was sent.
        If Not mbMaster AndAlso Me.LoginResult = LoginResult.Success Then

            ' Logout is signalled by sending a MsgLoginResponse2 that carries the Logout result
            ' for this UserID.
            Dim loMsg As New MsgLoginResponse2
            loMsg.UserID = msUserID
            loMsg.Result = LoginResult.Logout
            If moHost.SendMessage(loMsg, False) Then
                menLoginResult = LoginResult.Logout
                RaiseLoginFailure(menLoginResult)
            End If
        End If
    End Sub

End Class

''' <summary>
''' Exchanges the user may access, keyed by ExchangeID and rebuilt from each login response.
''' </summary>
Public Class UserExchangeList
    Implements System.Collections.ICollection

    ' Represents all Exchanges that a User has access to

    Private moData As MarketData
    ''' <summary>
    ''' Hashtable enumeration order is unspecified; GetSortedList gives an ordered copy.
    ''' </summary>
    Private moHash As New Hashtable

    Friend Sub New(ByVal poData As MarketData)
        moData = poData
    End Sub

    Public Default ReadOnly Property Item(ByVal ExchangeID As String) As UserExchange
        Get
            ' A missing ID gives Nothing instead of an exception, since Hashtable returns null for
            ' an absent key.
            Return CType(moHash.Item(ExchangeID), UserExchange)
        End Get
    End Property

    Public Function Contains(ExchangeID As String) As Boolean
        Return moHash.ContainsKey(ExchangeID)
    End Function

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return moHash.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.ICollection.GetEnumerator
        Return moHash.Values.GetEnumerator()
    End Function

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        moHash.Values.CopyTo(array, index)
    End Sub

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            ' Returns the host's lock, so callers that lock this collection serialise with the
            ' host.
            Return moData.Host.SyncRoot
        End Get
    End Property

    Public Function GetSortedList() As ArrayList
        Dim loList As ArrayList

        ' The values are copied into a new ArrayList and sorted with UserExchangeComparer, so
        ' changing the returned list does not affect the collection.
        loList = New ArrayList(moHash.Values)

        loList.Sort(New UserExchangeComparer)

        Return loList
    End Function

    Friend Sub ProcessLoginResponse(ByVal poMessage As MsgLoginResponse2)
        ' Clears, then rebuilds: each exchange in the response is fetched or created in
        ' MarketData's exchange list and paired with the user's market data type. A duplicate
        ' ExchangeID in one response makes Hashtable.Add throw, leaving the list partly filled.
        moHash.Clear()
        For Each loEx As MsgLoginResponse2.Exchange In poMessage.Exchanges
            Dim loExchange As Exchange = moData.Exchanges.GetOrAdd(loEx)
            moHash.Add(loEx.ExchangeID, New UserExchange(loExchange, loEx))
        Next
    End Sub

    Public ReadOnly Property Host() As Host
        Get
            Return moData.Host
        End Get
    End Property

End Class

''' <summary>
''' Links a shared Exchange object to this user's market data type for that exchange.
''' </summary>
Public Class UserExchange

    Public ReadOnly Exchange As Exchange

    Public ReadOnly Property ExchangeID() As String
        Get
            Return Exchange.ExchangeID
        End Get
    End Property

    Public ReadOnly Property MarketDataType() As MarketDataType
        Get
            Return menMarketDataType
        End Get
    End Property

    <Obsolete("This property has been replaced by MarketDataType and will be removed in a future version")> _
    Public ReadOnly Property HasPermission() As Boolean
        Get
            ' Deliberately ignoring chart permission 
            Return menMarketDataType <> MarketDataType.None
        End Get
    End Property

    <Obsolete("This property is not useful and will be removed in a future version")> _
    Public ReadOnly Property HasChartPermission() As Boolean
        Get
            ' Same test as HasPermission.
            Return menMarketDataType <> MarketDataType.None
        End Get
    End Property

    Private menMarketDataType As MarketDataType

    Friend Sub New(ByVal poExchange As Exchange, ByVal poEx As MsgLoginResponse2.Exchange)
        Exchange = poExchange
        menMarketDataType = poEx.MarketDataType
    End Sub

End Class
