' Shared helpers that write to System.Diagnostics trace listeners, filtered by configured
' switches. Error and warning messages are always written, but info and verbose ones only when the
' TraceLevelSwitch level allows. Each message carries a category string from the nested Category
' class.
Option Explicit On 
Option Strict On

Imports System.ComponentModel
Imports System.Diagnostics

Friend Class Tracing
    ''' <summary>
    ''' The level is read from application configuration under this switch name; TraceInfo and
    ''' TraceVerbose test it on every call.
    ''' </summary>
    Private Shared ReadOnly Switch1 As New TraceSwitch("TraceLevelSwitch", "Trace Data")
    ''' <summary>
    ''' The default value "1" leaves performance tracing enabled unless configuration sets this
    ''' switch.
    ''' </summary>
    Private Shared ReadOnly Switch_Performance As New BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1")

    Public Shared Sub ErrorTrace(ByVal message As String)
        System.Diagnostics.Trace.WriteLine(message, Tracing.Category.Error)
    End Sub

    ''' <summary>
    ''' String.Format always runs here, so a format string with more placeholders than args throws
    ''' FormatException.
    ''' </summary>
    Public Shared Sub ErrorTrace(ByVal format As String, ByVal ParamArray args() As Object)
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), Tracing.Category.Error)
    End Sub

    Public Shared Sub WarnTrace(ByVal message As String)
        System.Diagnostics.Trace.WriteLine(message, Tracing.Category.Warning)
    End Sub

    Public Shared Sub WarnTrace(ByVal format As String, ByVal ParamArray args() As Object)
        System.Diagnostics.Trace.WriteLine(String.Format(format, args), Tracing.Category.Warning)
    End Sub

    Public Shared Sub InfoTrace(ByVal message As String)
        If TraceInfo Then System.Diagnostics.Trace.WriteLine(message, Tracing.Category.Component)
    End Sub

    Public Shared Sub InfoTrace(ByVal format As String, ByVal ParamArray args() As Object)
        ' The switch is tested before formatting, so when info tracing is off the String.Format
        ' work is skipped.
        If TraceInfo Then System.Diagnostics.Trace.WriteLine(String.Format(format, args), Tracing.Category.Component)
    End Sub

    Public Shared Sub Trace(ByVal message As String)
        If TraceVerbose Then System.Diagnostics.Trace.WriteLine(message, Tracing.Category.Component)
    End Sub

    Public Shared Sub Trace(ByVal format As String, ByVal ParamArray args() As Object)
        If TraceVerbose Then System.Diagnostics.Trace.WriteLine(String.Format(format, args), Tracing.Category.Component)
    End Sub

    Public Shared ReadOnly Property TraceInfo() As Boolean
        Get
            Return Switch1.TraceInfo
        End Get
    End Property

    Public Shared ReadOnly Property TraceVerbose() As Boolean
        Get
            Return Switch1.TraceVerbose
        End Get
    End Property

    Public Shared ReadOnly Property TracePerformance() As Boolean
        Get
            Return Switch_Performance.Enabled
        End Get
    End Property

    ''' <summary>
    ''' The private constructor leaves only the Shared members in use, so the class cannot be
    ''' instantiated.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' These strings go as the category argument of Trace.WriteLine, which listeners write ahead of
    ''' the message; Component marks the info and verbose output.
    ''' </summary>
    Public Class Category
        ' Most common trace categories
        Public Shared ReadOnly [Error] As [String] = "Error"
        Public Shared ReadOnly Warning As [String] = "Warning"
        Public Shared ReadOnly Component As [String] = "API"
        Public Shared ReadOnly Timing As [String] = "Timing"
        Public Shared ReadOnly Validation As [String] = "Validation"

        Private Sub New()

        End Sub
    End Class
End Class
