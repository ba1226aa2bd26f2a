#If TRACE Then
Imports System.Diagnostics
Namespace T4
''' <summary>
''' Helps with tracing.
''' </summary>
Public Class WebTrace

  ''' <summary>Increases the current System.Diagnostics.TraceListener.IndentLevel by one.</summary>
  Public Overloads Shared Sub Indent()
    ' Every member forwards to System.Diagnostics.Trace. The class exists only when TRACE is
    ' defined, so code calling it fails to compile without TRACE instead of silently dropping
    ' output.
    Trace.Indent()
  End Sub

  ''' <summary>Decreases the current System.Diagnostics.TraceListener.IndentLevel by one.</summary>
  Public Overloads Shared Sub Unindent()
    ' Pair each Unindent with an Indent. At level zero the level stays at zero.
    Trace.Unindent()
  End Sub

  ''' <summary>Checks for a condition; if the condition is true, writes the message to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="condition">true to cause a message to be written; otherwise, false. </param>
  ''' <param name="message">The message to write to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</param>
  Public Overloads Shared Sub WriteIf(ByVal condition As Boolean, ByVal message As String)
    ' The message is built before the call even when condition is False. Costly formatting belongs
    ' behind an If at the caller.
    Trace.WriteIf(condition, message)
  End Sub

  ''' <summary>Writes a message to the trace listeners in the System.Diagnostics.Trace.Listeners collection using the specified message.</summary>
  ''' <param name="message">The message to write.</param>
  Public Overloads Shared Sub Write(ByVal message As String)
    ' Write adds no line terminator, so the next write continues the same line.
    Trace.Write(message)
  End Sub

  ''' <summary>Checks for a condition; if the condition is true, writes the message to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="condition">true to cause the message to be written; otherwise, false. </param>
  ''' <param name="message">The message to write to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</param>
  Public Overloads Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal message As String)
    Trace.WriteLineIf(condition, message)
  End Sub

  ''' <summary>Writes a message to the trace listeners in the System.Diagnostics.Trace.Listeners collection using the specified message.</summary>
  ''' <param name="message">The message to write.</param>
  Public Overloads Shared Sub WriteLine(ByVal message As String)
    ' Output goes to every listener in Trace.Listeners. After ShutdownTrace has emptied that
    ' collection, nothing is written.
    Trace.WriteLine(message)
  End Sub

  ''' <summary>Flushes the output buffer, and causes buffered data to be written to the System.Diagnostics.Trace.Listeners.</summary>
  Public Overloads Shared Sub Flush()
    ' Listeners that buffer their output write it only on Flush or disposal.
    Trace.Flush()
  End Sub

  ''' <summary>Checks for a condition; if the condition is true, writes a message and a category name to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="condition">true to cause the message to be written; otherwise, false.</param>
  ''' <param name="message">The message to write to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</param>
  ''' <param name="category">A category name used to organize the output.</param>
  Public Overloads Shared Sub WriteIf(ByVal condition As Boolean, ByVal message As String, ByVal category As String)
    Trace.WriteIf(condition, message, category)
  End Sub

  ''' <summary>Writes a category name and a message to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="message">The message to write.</param>
  ''' <param name="category">A category name used to organize the output.</param>
  Public Overloads Shared Sub Write(ByVal message As String, ByVal category As String)
    ' Listeners print the category ahead of the message, as "category: message".
    Trace.Write(message, category)
  End Sub

  ''' <summary>Checks for a condition; if the condition is true, writes the value of the object's System.Object.ToString method to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="condition">true to cause a message to be written; otherwise, false.</param>
  ''' <param name="o">An object whose name is sent to the System.Diagnostics.Trace.Listeners.</param>
  Public Overloads Shared Sub WriteIf(ByVal condition As Boolean, ByVal o As Object)
    Trace.WriteIf(condition, o)
  End Sub

  ''' <summary>Writes the value of the object's System.Object.ToString method to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="o">An System.Object whose name is sent to the System.Diagnostics.Trace.Listeners.</param>
  Public Overloads Shared Sub Write(ByVal o As Object)
    Trace.Write(o)
  End Sub

  ''' <summary>Checks for a condition; if the condition is true, writes a category name and the value of the object's System.Object.ToString method to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="condition">true to cause a message to be written; otherwise, false.</param>
  ''' <param name="o">An System.Object whose System.Object.ToString method is called and the resulting string is sent to the System.Diagnostics.Trace.Listeners.</param>
  ''' <param name="category">A category name used to organize the output.</param>
  ''' <filterpriority>1</filterpriority>
  Public Overloads Shared Sub WriteIf(ByVal condition As Boolean, ByVal o As Object, ByVal category As String)
    Trace.WriteIf(condition, o, category)
  End Sub

  ''' <summary>Writes a category name and the value of the object's System.Object.ToString method to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="o">An System.Object whose name is sent to the System.Diagnostics.Trace.Listeners.</param>
  ''' <param name="category">A category name used to organize the output.</param>
  Public Overloads Shared Sub Write(ByVal o As Object, ByVal category As String)
    Trace.Write(o, category)
  End Sub

  ''' <summary>Checks for a condition; if the condition is true, writes the value of the object's System.Object.ToString method to the trace listeners in the System.Diagnostics.Trace.Listeners collection followed by a line terminator. The default line terminator is a carriage return followed by a line feed (\r\n).</summary>
  ''' <param name="condition">true to cause a message to be written; otherwise, false.</param>
  ''' <param name="message">The message to write to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</param>
  ''' <param name="category">A category name used to organize the output.</param>
  ''' <filterpriority>1</filterpriority>
  Public Overloads Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal message As String, ByVal category As String)
    Trace.WriteLineIf(condition, message, category)
  End Sub

  ''' <summary>Writes the value of the object's System.Object.ToString method to the trace listeners in the System.Diagnostics.Trace.Listeners collection followed by a line terminator.</summary>
  ''' <param name="message">The message to write.</param>
  ''' <param name="category">A category name used to organize the output.</param>
  Public Overloads Shared Sub WriteLine(ByVal message As String, ByVal category As String)
    ' SyncController and TradeDate log with the categories "Warning" and "Error".
    Trace.WriteLine(message, category)
  End Sub

  ''' <summary>Checks for a condition; if the condition is true, prints a message to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="condition">true to cause a message to be written; otherwise, false.</param>
  ''' <param name="o">An object whose System.Object.ToString method is called and the resulting string is sent to the System.Diagnostics.Trace.Listeners.</param>
  Public Overloads Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal o As Object)
    Trace.WriteLineIf(condition, o)
  End Sub

  ''' <summary>Writes the value of the object's System.Object.ToString method to the trace listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="o">An System.Object whose System.Object.ToString method is called and the resulting string is sent to the System.Diagnostics.Trace.Listeners collection.</param>
  Public Overloads Shared Sub WriteLine(ByVal o As Object)
    Trace.WriteLine(o)
  End Sub

  ''' <summary>Checks for a condition; if the condition is true, writes a category name and the value of the object's System.Object.ToString method to the trace listeners in the System.Diagnostics.Trace.Listeners collection followed by a line terminator. The default line terminator is a carriage return followed by a line feed (\r\n).</summary>
  ''' <param name="condition">true to cause a message to be written; otherwise, false.</param>
  ''' <param name="o">An System.Object whose System.Object.ToString method is called and the resulting string is sent to the System.Diagnostics.Trace.Listeners collection.</param>
  ''' <param name="category">A category name used to organize the output.</param>
  Public Overloads Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal o As Object, ByVal category As String)
    Trace.WriteLineIf(condition, o, category)
  End Sub

  ''' <summary>Writes a category name and the value of the object's System.Object.ToString method to the trace listeners in the System.Diagnostics.Trace.Listeners collection followed by a line terminator.</summary>
  ''' <param name="o">An System.Object whose System.Object.ToString method is called and the resulting string is sent to the System.Diagnostics.Trace.Listeners.</param>
  ''' <param name="category">A category name used to organize the output.</param>
  Public Overloads Shared Sub WriteLine(ByVal o As Object, ByVal category As String)
    Trace.WriteLine(o, category)
  End Sub

  ''' <summary>Emits an error message to the listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="message">An error message to emit.</param>
  Public Overloads Shared Sub Fail(ByVal message As String)
    ' With the default listener and its assert UI enabled, Fail can show a dialog that blocks the
    ' calling thread until it is dismissed.
    Trace.Fail(message)
  End Sub

  ''' <summary>Emits an error message and a detailed error message to the listeners in the System.Diagnostics.Trace.Listeners collection.</summary>
  ''' <param name="message">An error message to emit.</param>
  ''' <param name="detailMessage">A detailed error message to emit.</param>
  ''' <filterpriority>1</filterpriority>
  Public Overloads Shared Sub Fail(ByVal message As String, ByVal detailMessage As String)
    Trace.Fail(message, detailMessage)
  End Sub

End Class
End Namespace
#End If
