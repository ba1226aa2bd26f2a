' Keeps the host's users in a store keyed by upper-cased username, plus a second table keyed by
' the user ID that a login response supplies. LoginUser and CreateMasterUser reuse or create a
' User and route its login events through this list, so callers can subscribe once here; only
' LoginUser starts the user's connection. Login responses find their user by username, while
' change-password, settings and accounts messages find it by user ID, so those reach a user only
' after its login response has stored an ID. A comparer that orders UserExchange objects by
' exchange description and the chart data request interface sit alongside.
Option Strict On
Option Explicit On

Imports T4.Messages
Imports T4.Collections

Friend Class UserExchangeComparer
  Implements IComparer

  ' Used to sort the UserExchanges object.

  Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

    Dim loUserEx1 As UserExchange
    Dim loUserEx2 As UserExchange

    ' The same reference, including two Nothing values, compares equal. Two exchanges order by
    ' description through String.Compare. In a mixed pair the UserExchange sorts first. A pair
    ' with no UserExchange at all throws.
    If x Is y Then Return 0
    If TypeOf x Is UserExchange AndAlso TypeOf y Is UserExchange Then
      loUserEx1 = CType(x, UserExchange)
      loUserEx2 = CType(y, UserExchange)
      Return String.Compare(loUserEx1.Exchange.Description, loUserEx2.Exchange.Description)
    End If
    If TypeOf x Is UserExchange Then Return -1
    If TypeOf y Is UserExchange Then Return 1

    Throw New Exception("UserExchangeComparer::Compare Error - Neither object an exchange.")

  End Function

End Class

Public Class UserList
  Implements ICollection

  ''' <summary>
  ''' Users by upper-cased username, so every lookup must upper-case its name too, making "abc" and
  ''' "ABC" the same user.
  ''' </summary>
  Private moHA As New HashArrayList
  ''' <summary>
  ''' Users by user ID. Entries are added only in ProcessLoginResponse, and only once the user has a
  ''' non-empty ID.
  ''' </summary>
  Private moHashID As New Hashtable

  Private moHost As Host

  Public Event LoginSuccess(ByVal poUser As User)
  ''' <summary>
  ''' Errors thrown by subscribers are traced rather than passed back to the User that raised the
  ''' event.
  ''' </summary>
  Private Sub RaiseLoginSuccess(ByVal poUser As User)
    Try
      RaiseEvent LoginSuccess(poUser)
    Catch loEx As Exception
      Trace.WriteLine("UserList::RaiseLoginSuccess Error: " & loEx.ToString, "Error")
    End Try
  End Sub

  Public Event LoginFailure(ByVal poUser As User, ByVal penReason As LoginResult)
  Private Sub RaiseLoginFailure(ByVal poUser As User, ByVal penReason As LoginResult)
    Try
      RaiseEvent LoginFailure(poUser, penReason)
    Catch loEx As Exception
      Trace.WriteLine("UserList::RaiseLoginFailure Error: " & loEx.ToString, "Error")
    End Try
  End Sub

  Friend Sub New(ByVal poHost As Host)
    moHost = poHost
  End Sub

  Friend Sub InitialiseConnectionData()
    If goSwitchTrace.TraceInfo Then Trace.WriteLine("UserList::InitialiseConnectionData Requesting User details", "API")

    Dim loUser As User

    For Each loUser In moHA
      loUser.InitialiseConnectionData()
    Next

  End Sub

  Friend Sub DeInitialiseConnectionData()

    Dim loUser As User

    For Each loUser In moHA
      loUser.DeInitialiseConnectionData()
    Next

  End Sub

  ''' <summary>
  ''' Unlike LoginUser, this neither starts a connection for a new user nor resets an existing one.
  ''' An existing user comes back unchanged and the passwords given are ignored.
  ''' </summary>
  Friend Function CreateMasterUser(ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String) As User
    Dim loUser As User
    Dim lsUsername As String
    Dim lsPassword As String
    Dim lsNewPassword As String

    ' Names and passwords are cut to 20 characters before lookup and creation, so a 25-character
    ' name is stored and found under its first 20 characters.
    lsUsername = Left(psUsername, 20)
    lsPassword = Left(psPassword, 20)
    lsNewPassword = Left(psNewPassword, 20)

    loUser = Me.Item(lsUsername)
    If loUser Is Nothing Then
      loUser = New User(moHost, lsUsername, lsPassword, lsNewPassword, True)
      AddHandler loUser.LoginSuccess, AddressOf Me.LoginSuccessHandler
      AddHandler loUser.LoginFailure, AddressOf Me.LoginFailureHandler
      moHA.Add(loUser, UCase(loUser.Username))
    End If

    Return loUser

  End Function

  Public Function LoginUser(ByVal psUsername As String, ByVal psPassword As String) As User
    ' Passes an empty new password.
    Return LoginUser(psUsername, psPassword, "")
  End Function

  Public Function LoginUser(ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String) As User
    'Top level login function.  Any user details are checked prior to being called.

    Dim loUser As User
    Dim lsUsername As String
    Dim lsPassword As String
    Dim lsNewPassword As String

    lsUsername = Left(psUsername, 20)
    lsPassword = Left(psPassword, 20)
    lsNewPassword = Left(psNewPassword, 20)

    'Find the User object for this user - create one if it doesn't exist - and initiate a login process.
    loUser = Me.Item(lsUsername)
    ' Three cases follow. An unknown name gets a new User that is stored and then started. A known
    ' user that has not logged in successfully gets its credentials reset and is restarted. A user
    ' already logged in is returned as it is, and the passwords are ignored.
    If loUser Is Nothing Then
      loUser = New User(moHost, lsUsername, lsPassword, lsNewPassword, False)
      AddHandler loUser.LoginSuccess, AddressOf Me.LoginSuccessHandler
      AddHandler loUser.LoginFailure, AddressOf Me.LoginFailureHandler
      moHA.Add(loUser, UCase(loUser.Username))

      loUser.InitialiseConnectionData()
    ElseIf loUser.LoginResult <> LoginResult.Success Then
      loUser.ResetLoginAttempt(lsPassword, lsNewPassword)

      loUser.InitialiseConnectionData()
    End If

    Return loUser

  End Function

  Friend Sub ProcessLoginResponse(ByVal poMessage As Message)

    Dim loLSR As MsgLoginResponse2
    Dim loUser As User

    ' The message is expected to be a MsgLoginResponse2; any other type makes CType throw.
    loLSR = CType(poMessage, MsgLoginResponse2)
    loUser = Me.Item(loLSR.UserName)
    If loUser IsNot Nothing Then
      loUser.ProcessLoginResponse(loLSR)
      ' The ID is recorded only after the User has processed the response, because that processing
      ' is what sets UserID. When two users report the same ID, the first one keeps the entry.
      If loUser.UserID <> "" Then
        If Not moHashID.Contains(loUser.UserID) Then
          moHashID.Add(loUser.UserID, loUser)
        End If
      End If
    Else
      ' Traced and dropped, because only users created by LoginUser or CreateMasterUser can be
      ' matched.
      Trace.WriteLine(String.Format("UserList::ProcessLoginResponse User object not found for username: [{0}]", loLSR.UserName), "Error")
    End If

  End Sub

  Friend Sub ProcessChangePasswordResponse(ByVal poMessage As Message)

    Dim loCPR As MsgChangePasswordResponse
    Dim loUser As User

    loCPR = CType(poMessage, MsgChangePasswordResponse)
    ' Looked up by ID, so a response that arrives before its user's login response has been
    ' processed is only traced.
    loUser = GetUserByID(loCPR.UserID)
    If loUser IsNot Nothing Then
      loUser.ProcessChangePasswordResponse(loCPR)
    Else
      Trace.WriteLine(String.Format("UserList::ProcessChangePasswordResponse User object not found for UserID: [{0}]", loCPR.UserID), "Error")
    End If

  End Sub

  Friend Sub ProcessUserSettings(ByVal poMessage As Message)

    Dim loUS As MsgUserSettings
    Dim loUser As User

    loUS = CType(poMessage, MsgUserSettings)
    loUser = GetUserByID(loUS.UserID)
    If loUser IsNot Nothing Then
      loUser.ProcessUserSettings(loUS)
    Else
      Trace.WriteLine(String.Format("UserList::ProcessUserSettings User object not found for UserID: [{0}]", loUS.UserID), "Error")
    End If

  End Sub

  Friend Sub ProcessUserAccounts(ByVal poMessage As Message)

    Dim loUA As MsgUserAccounts
    Dim loUser As User

    loUA = CType(poMessage, MsgUserAccounts)
    loUser = GetUserByID(loUA.UserID)
    If loUser IsNot Nothing Then
      loUser.ProcessUserAccounts(loUA)
    Else
      Trace.WriteLine(String.Format("UserList::ProcessUserAccounts User object not found for UserID: [{0}]", loUA.UserID), "Error")
    End If

  End Sub

  ''' <summary>
  ''' Forwards each user's event to this list's subscribers, because LoginUser and CreateMasterUser
  ''' attach this handler to every user they create.
  ''' </summary>
  Private Sub LoginSuccessHandler(ByVal poUser As User)
    RaiseLoginSuccess(poUser)
  End Sub

  Private Sub LoginFailureHandler(ByVal poUser As User, ByVal penReason As LoginResult)
    RaiseLoginFailure(poUser, penReason)
  End Sub

  ''' <summary>
  ''' Looks up by position in the store rather than by name.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal index As Integer) As User
    Get
      Return CType(moHA(index), User)
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal UserName As String) As User
    Get
      ' Upper-cases the name to match the stored key. LoginUser and CreateMasterUser treat a
      ' Nothing result as an unknown user.
      Return CType(moHA(UCase(UserName)), User)
    End Get
  End Property

  Public Function Contains(ByVal UserName As String) As Boolean
    Return moHA.Contains(UCase(UserName))
  End Function

  Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
    Get
      Return (moHA.Count)
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.ICollection.GetEnumerator
    Return moHA.GetEnumerator()
  End Function

  Public Function Clone() As Hashtable
    Return moHA.CloneHash()
  End Function

  Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
    moHA.CopyTo(array, index)
  End Sub

  ''' <summary>
  ''' Reports False because nothing here locks. Callers synchronise on SyncRoot, which is the host's
  ''' lock object, so locking the list and locking the host use the same lock.
  ''' </summary>
  Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
    Get
      Return (False)
    End Get
  End Property

  Public Function GetUserByID(ByVal psUserID As String) As User
    ' Hashtable returns Nothing for an unknown ID, and the Process methods rely on that to trace
    ' the miss.
    Return CType(moHashID.Item(psUserID), User)
  End Function

  Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
    Get
      Return moHost.SyncRoot
    End Get
  End Property

  ''' <summary>
  ''' Each of these four overloads forwards to the host, with or without the tag.
  ''' </summary>
  <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> Public Sub EnterLock()
    moHost.EnterLock()
  End Sub
  <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> Public Sub EnterLock(ByVal psTag As String)
    moHost.EnterLock(psTag)
  End Sub

  <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> Public Sub ExitLock()
    moHost.ExitLock()
  End Sub

  <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> Public Sub ExitLock(ByVal psTag As String)
    moHost.ExitLock(psTag)
  End Sub

  Public ReadOnly Property Host() As Host
    Get
      Return moHost
    End Get
  End Property

End Class

''' <summary>
''' Describes a chart data request. ChartDataComplete passes back the request itself, and the
''' properties report its status, the date ranges requested and processed, the data and the timing.
''' </summary>
Public Interface IChartDataRequest

  Event ChartDataComplete(ByVal poRequest As IChartDataRequest)

  ReadOnly Property Status() As ChartDataRequestStatus
  ReadOnly Property RequestedDataType() As ChartDataType
  ReadOnly Property RequestID() As String
  ReadOnly Property StatusMessage() As String
  ReadOnly Property TradeDatesRequested() As DateRange
  ReadOnly Property TradeDatesProcessed() As DateRange
  ReadOnly Property RequestedStartTime() As DateTime
  ReadOnly Property RequestedEndTime() As DateTime
  ReadOnly Property Data() As MarketChartData
  ReadOnly Property TradeDaysProcessed() As Integer
  ReadOnly Property TotalProcessTime() As Decimal

  Function GetMarket(ByVal psMarketID As String) As Market

End Interface
