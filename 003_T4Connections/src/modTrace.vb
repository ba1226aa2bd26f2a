Imports System.Diagnostics

Module modTrace

	''' <summary>
	''' The switch name is a key in the system.diagnostics configuration. When it is not configured,
	''' the level is Off.
	''' </summary>
	Friend goSwitchTrace As TraceSwitch = New TraceSwitch("TraceLevelSwitch", "Trace data")

End Module
