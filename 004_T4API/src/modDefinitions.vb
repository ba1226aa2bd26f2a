Imports System.Diagnostics

''' <summary>
''' Values shared by the whole API.
''' </summary>
Module modDefinitions

    ''' <summary>
    ''' Level from the "TraceLevelSwitch" entry of the system.diagnostics configuration; Off when
    ''' it is not configured.
    ''' </summary>
    Friend goSwitchTrace As TraceSwitch = New TraceSwitch("TraceLevelSwitch", "Trace data")

    ''' <summary>
    ''' HKEY_CURRENT_USER sub-keys where the login dialog remembers its last choices: the common
    ''' key holds the language and server type, one key per server type the last firm and user.
    ''' </summary>
    Friend Const gcsRegCommonKeyPath As String = "Software\T4\API"
    Friend Const gcsRegLiveKeyPath As String = "Software\T4\API\Live"
    Friend Const gcsRegSimKeyPath As String = "Software\T4\API\Sim"
    Friend Const gcsRegTestKeyPath As String = "Software\T4\API\Test"
    Friend Const gcsRegMirrorKeyPath As String = "Software\T4\API\Mirror"

End Module
