' Shared trace settings: category names for trace output, plus two switches whose level and on/off
' state System.Diagnostics reads by name from the application configuration.
Imports System.Diagnostics

Module modTrace

	Friend Const gcsCatagory As String = "Message"
	Friend Const gcsWarningCatagory As String = "Warning"
	Friend Const gcsErrorCatagory As String = "Error"
	Friend Const gcsTimingCatagory As String = "Timing"
	Friend Const gcsEMailCatagory As String = "EMail"

	Friend goSwitchTrace As TraceSwitch = New TraceSwitch("TraceLevelSwitch", "Trace data")
	Friend goSwitchMsgTrace As BooleanSwitch = New BooleanSwitch("TraceMessageSwitch", "Trace message")

End Module
