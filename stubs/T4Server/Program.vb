' Starts the stand-in for the remote T4 trading server (see Server.vb) on this machine.
Imports System.Threading

Module Program

    ''' <summary>
    ''' Arguments: [world file] [HTTP port] [TCP port]; defaults T4World.xml beside the program and
    ''' ports 26701 and 26702. Point the T4 API at it with the appSetting T4ServerURL.
    ''' </summary>
    Sub Main(ByVal psArgs As String())
        Dim lsWorld As String = If(psArgs.Length > 0, psArgs(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "T4World.xml"))
        Dim liHttp As Integer = If(psArgs.Length > 1, CInt(psArgs(1)), 26701)
        Dim liTcp As Integer = If(psArgs.Length > 2, CInt(psArgs(2)), 26702)
        Trace.Listeners.Add(New TextWriterTraceListener(Console.Out))
        Trace.AutoFlush = True
        Using loServer As New Server(lsWorld, liHttp, liTcp)
            Console.WriteLine("T4 stand-in server: T4ServerURL=" & loServer.URL & " (messages on 127.0.0.1:" & loServer.TcpPort & ")")
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub

End Module
