Namespace T4
  ''' <summary>
  ''' Unknown is -1, so an unassigned LoginResult holds Success (0), not Unknown.
  ''' </summary>
  Public Enum LoginResult
    Unknown = -1
    Success
    Failed
    ApplicationNotValid
    FirmNotAllowed
    UserNotAllowed
    IncorrectVersion
    LoggedInElsewhere
    Logout
    UnexpectedDisconnect
    Unauthorized
    UnexpectedError
    RoleNotSupported
    APIMessageBacklog
    ServerMessageBacklog
    PasswordExpired
    ''' <summary>
    ''' PasswordExpired is 14, so fixing this at 16 leaves 15 unnamed; the members below continue at
    ''' 17 to 20.
    ''' </summary>
    PasswordChangeFailed = 16
    PasswordAlreadyUsed
    LockedOut
    AdditionalUsersNotAllowed
    MarketDataNotSetup
  End Enum
  Public Enum LoginState
    ''' <summary>State is unknown.</summary>
    Unknown
    '''<summary>System is Out of Active Times and it is too early to start up</summary>
    OutOfActiveTime
    ''' <summary>Starting, just a few seconds.</summary>
    Starting
    ''' <summary>Stopping, just a few seconds.</summary>
    Stopping
    ''' <summary>Logged in and OK.</summary>
    LoggedInOK
    ''' <summary>Login failed.</summary>
    LoginFailed
    ''' <summary>Stopped.</summary>
    Stopped
    ''' <summary>Some drivers are OK.</summary>
    SomeLoggedInOK
    ''' <summary>This driver is OK on the primary connection.</summary>
    LoggedInOKPrimary
    ''' <summary>This driver is OK on the backup connection.</summary>
    LoggedInOKBackup
    ''' <summary>This driver has reached a critical failure state.</summary>
    DriverFailure
    ''' <summary>Login attempt is gated by the driver's start delay setting.</summary>
    DelayingStart
    NoActiveTimes
  End Enum
End Namespace
