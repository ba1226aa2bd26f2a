' Turns trace, performance and port-status messages from the host into public events, and manages
' the trace subscription that makes the host send them. ProcessTrace takes each message, picks a
' read-only wrapper class by message type and raises the matching event through a guarded raiser.
' SubscribeTrace records that trace data is wanted and sends one subscribe message.
' InitialiseConnectionData sends it again whenever it runs after that flag is set. The nested data
' classes hold the cast message and expose its fields as properties, and the lock members only
' forward to the owning Host.
Option Explicit On
Option Strict On
Imports T4.Messages

''' <summary>
''' Created only within the assembly, together with its Host, which it keeps for sending messages
''' and for the forwarding members.
''' </summary>
Public Class PerformanceMonitor
    Implements System.IDisposable

    ''' <summary>
    ''' Raising inside Try stops an exception thrown by a subscriber from reaching ProcessTrace's
    ''' caller; the error is written to trace output under the Error category instead, and handlers
    ''' after the one that threw are not called for that message.
    ''' </summary>
    Public Event TraceMessage(ByVal poMessage As TraceMessageData)
    Private Sub RaiseTraceMessage(ByVal poMessage As TraceMessageData)
        Try
            RaiseEvent TraceMessage(poMessage)
        Catch ex As Exception
            Trace.WriteLine("PerformanceMonitor::RaiseTraceMessage Error: " & ex.ToString, Tracing.Category.Error)
        End Try
    End Sub

    Public Event TracePerformance(ByVal poPerf As TracePerformanceData)
    ''' <summary>
    ''' Same guard as RaiseTraceMessage, applied to performance snapshots.
    ''' </summary>
    Private Sub RaiseTracePerformance(ByVal poPerf As TracePerformanceData)
        Try
            RaiseEvent TracePerformance(poPerf)
        Catch ex As Exception
            Trace.WriteLine("PerformanceMonitor::RaiseTracePerformance Error: " & ex.ToString, Tracing.Category.Error)
        End Try
    End Sub

    Public Event TracePortStatus(ByVal poPerf As TracePortStatusData)
    ''' <summary>
    ''' Same guard again, for port status messages.
    ''' </summary>
    Private Sub RaiseTracePortStatus(ByVal poPerf As TracePortStatusData)
        Try
            RaiseEvent TracePortStatus(poPerf)
        Catch ex As Exception
            Trace.WriteLine("PerformanceMonitor::RaiseTracePortStatus Error: " & ex.ToString, Tracing.Category.Error)
        End Try
    End Sub

    Private moHost As Host
    ''' <summary>
    ''' Set by SubscribeTrace and never cleared in this class; InitialiseConnectionData reads it to
    ''' decide whether to subscribe again.
    ''' </summary>
    Private mbTraceSubscribed As Boolean = False

    ''' <summary>
    ''' InitialiseConnectionData runs here while mbTraceSubscribed is still False, so construction
    ''' sends nothing.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host)
        moHost = poHost
        InitialiseConnectionData()
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
    End Sub

    ''' <summary>
    ''' Only the first call sends a subscribe message; the flag is set before sending, so later
    ''' calls are ignored even if no reply has come yet.
    ''' </summary>
    Public Sub SubscribeTrace()
        If mbTraceSubscribed = False Then
            mbTraceSubscribed = True
            Dim loMsg As New T4.Messages.MsgTraceSubscribe
            moHost.SendMessage(loMsg, False)
        End If
    End Sub

    ''' <summary>
    ''' Sends the subscription again only once SubscribeTrace has set the flag, so calling this on
    ''' each new connection never subscribes a client that did not ask for trace data.
    ''' </summary>
    Friend Sub InitialiseConnectionData()
        If mbTraceSubscribed Then
            Dim loMsg As New T4.Messages.MsgTraceSubscribe
            moHost.SendMessage(loMsg, False)
        End If
    End Sub

    Friend Sub DeInitialiseConnectionData()
    End Sub

    ''' <summary>
    ''' Dispatches by MessageType, and any other type is ignored without notice. Each wrapper
    ''' constructor casts the message, so a message whose type tag does not match its class throws
    ''' InvalidCastException here, outside the Try blocks of the raisers.
    ''' </summary>
    Friend Sub ProcessTrace(ByVal poMessage As Message)
        Select Case poMessage.MessageType
            Case T4.Messages.MessageType.TraceMessage
                RaiseTraceMessage(New TraceMessageData(poMessage))

            Case T4.Messages.MessageType.TracePerformanceMulti
                RaiseTracePerformance(New TracePerformanceData(poMessage))

            Case T4.Messages.MessageType.TracePortStatus
                RaiseTracePortStatus(New TracePortStatusData(poMessage))
        End Select
    End Sub

#Region " Wrapper Methods "

    ' These methods are redundant and just pass through to the Host object

    <System.Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public ReadOnly Property SyncRoot() As Object
        Get
            ' Returns the host's own lock object, so locking on it serialises with all other code
            ' that locks the host.
            Return moHost.SyncRoot
        End Get
    End Property

    <System.Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub EnterLock()
        moHost.EnterLock()
    End Sub

    <System.Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub EnterLock(ByVal psTag As String)
        moHost.EnterLock(psTag)
    End Sub

    <System.Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub ExitLock()
        moHost.ExitLock()
    End Sub

    <System.Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub ExitLock(ByVal psTag As String)
        moHost.ExitLock(psTag)
    End Sub

#End Region

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    ''' <summary>
    ''' Read-only view of one trace message; every property reads from the held message on each call
    ''' instead of keeping its own copy.
    ''' </summary>
    Public Class TraceMessageData
        Dim moMsg As T4.Messages.MsgTraceMessage

        Friend Sub New(ByVal poMessage As Message)
            ' DirectCast needs a MsgTraceMessage or a derived type; ProcessTrace calls this only
            ' for the TraceMessage type.
            moMsg = DirectCast(poMessage, T4.Messages.MsgTraceMessage)
        End Sub

        Public ReadOnly Property MachineName() As String
            Get
                Return moMsg.MachineName
            End Get
        End Property

        Public ReadOnly Property Category() As String
            Get
                Return moMsg.Category
            End Get
        End Property

        Public ReadOnly Property Message() As String
            Get
                Return moMsg.Message
            End Get
        End Property

        Public ReadOnly Property MessageID() As String
            Get
                Return moMsg.MessageID
            End Get
        End Property

        Public ReadOnly Property Thread() As String
            Get
                Return moMsg.Thread
            End Get
        End Property

        Public ReadOnly Property Time() As DateTime
            Get
                Return moMsg.Time
            End Get
        End Property

        Public ReadOnly Property TraceFile() As String
            Get
                Return moMsg.TraceFile
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Wraps a multi-server performance message; Count and the indexer expose its per-server
    ''' entries.
    ''' </summary>
    Public Class TracePerformanceData
        Dim moMsg As T4.Messages.MsgTracePerformanceMulti

        Friend Sub New(ByVal poMessage As Message)
            moMsg = DirectCast(poMessage, T4.Messages.MsgTracePerformanceMulti)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return moMsg.Count
            End Get
        End Property

        ''' <summary>
        ''' Each access wraps the indexed entry in a new TracePerformanceServer, so two reads of the
        ''' same index give separate objects over the same message; range checking is left to
        ''' moMsg.Item.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As TracePerformanceServer
            Get
                Dim loMsg As T4.Messages.Message = moMsg.Item(index)

                ' The constructor casts this entry to MsgTracePerformance, so every entry must be
                ' of that type.
                Return New TracePerformanceServer(loMsg)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One server's figures from a performance snapshot, each read from the wrapped message when
    ''' the property is called.
    ''' </summary>
    Public Class TracePerformanceServer
        Dim moMsg As T4.Messages.MsgTracePerformance

        Friend Sub New(ByVal poMessage As Message)
            moMsg = DirectCast(poMessage, T4.Messages.MsgTracePerformance)
        End Sub

        Public ReadOnly Property MachineName() As String
            Get
                Return moMsg.MachineName
            End Get
        End Property

        Public ReadOnly Property Group() As String
            Get
                Return moMsg.Group
            End Get
        End Property

        Public ReadOnly Property AvailableMemory() As Single
            Get
                Return moMsg.AvailableMemory
            End Get
        End Property

        <Obsolete("This property has been replaced by Connections2")> _
        Public ReadOnly Property Connections() As Integer
            Get
                ' Always returns 0 and never reads the message; the count is available as a Long
                ' through Connections2.
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Reads the same Connections field that the obsolete property ignores, as a Long like
        ''' MaxConnections.
        ''' </summary>
        Public ReadOnly Property Connections2() As Long
            Get
                Return moMsg.Connections
            End Get
        End Property

        Public ReadOnly Property MaxConnections() As Long
            Get
                Return moMsg.MaxConnections
            End Get
        End Property

        Public ReadOnly Property CPUUsage() As Single
            Get
                Return moMsg.CPUUsage
            End Get
        End Property

        Public ReadOnly Property CPUFreqUsage() As Single
            Get
                Return moMsg.CPUFreqUsage
            End Get
        End Property

        Public ReadOnly Property MemoryUsage() As Single
            Get
                Return moMsg.MemoryUsage
            End Get
        End Property

        Public ReadOnly Property NICBandwidth() As Single
            Get
                Return moMsg.NICBandwidth
            End Get
        End Property

        Public ReadOnly Property NICUsage() As Single
            Get
                Return moMsg.NICUsage
            End Get
        End Property

        Public ReadOnly Property NumberOfCPUs() As Integer
            Get
                Return moMsg.NumberOfCPUs
            End Get
        End Property

        Public ReadOnly Property SystemThreads() As Single
            Get
                Return moMsg.SystemThreads
            End Get
        End Property

        Public ReadOnly Property Time() As DateTime
            Get
                Return moMsg.Time
            End Get
        End Property

        Public ReadOnly Property Ping() As Long
            Get
                Return moMsg.Ping
            End Get
        End Property

        Public ReadOnly Property PingStatus() As String
            Get
                Return moMsg.PingStatus
            End Get
        End Property

        Public ReadOnly Property Connected() As Boolean
            Get
                Return moMsg.Connected
            End Get
        End Property

        Public ReadOnly Property UDPDatagramsReceived() As Long
            Get
                Return moMsg.UDPDatagramsReceived
            End Get
        End Property

        Public ReadOnly Property UDPDatagramsSent() As Long
            Get
                Return moMsg.UDPDatagramsSent
            End Get
        End Property

        Public ReadOnly Property UDPDatagramsErrors() As Long
            Get
                Return moMsg.UDPDatagramsErrors
            End Get
        End Property

        Public ReadOnly Property UDPListeners() As Integer
            Get
                Return moMsg.UDPListeners
            End Get
        End Property

        Public ReadOnly Property IPReceivedPackets() As Long
            Get
                Return moMsg.IPReceivedPackets
            End Get
        End Property

        Public ReadOnly Property IPReceivedDiscards() As Long
            Get
                Return moMsg.IPReceivedDiscards
            End Get
        End Property

        Public ReadOnly Property IPSentPackets() As Long
            Get
                Return moMsg.IPSentPackets
            End Get
        End Property

        Public ReadOnly Property IPSentDiscards() As Long
            Get
                Return moMsg.IPSentDiscards
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Read-only view of one port status message, filled only by ProcessTrace for the
    ''' TracePortStatus type.
    ''' </summary>
    Public Class TracePortStatusData
        Dim moMsg As T4.Messages.MsgTracePortStatus

        Friend Sub New(ByVal poMessage As Message)
            moMsg = DirectCast(poMessage, T4.Messages.MsgTracePortStatus)
        End Sub

        Public ReadOnly Property Time() As DateTime
            Get
                Return moMsg.Time
            End Get
        End Property

        Public ReadOnly Property InOctetsPerSecond() As Long
            Get
                Return moMsg.InOctetsPerSecond
            End Get
        End Property

        Public ReadOnly Property OutOctetsPerSecond() As Long
            Get
                Return moMsg.OutOctetsPerSecond
            End Get
        End Property

        ''' <summary>
        ''' Reads the message's InUPacketsPerSecond field; OutPacketsPerSecond likewise reads
        ''' OutUPacketsPerSecond, while the InM and OutM properties below read the M fields.
        ''' </summary>
        Public ReadOnly Property InPacketsPerSecond() As Long
            Get
                Return moMsg.InUPacketsPerSecond
            End Get
        End Property

        Public ReadOnly Property OutPacketsPerSecond() As Long
            Get
                Return moMsg.OutUPacketsPerSecond
            End Get
        End Property

        Public ReadOnly Property InMPacketsPerSecond() As Long
            Get
                Return moMsg.InMPacketsPerSecond
            End Get
        End Property

        Public ReadOnly Property OutMPacketsPerSecond() As Long
            Get
                Return moMsg.OutMPacketsPerSecond
            End Get
        End Property

        Public ReadOnly Property OctetPerSecondLimit() As Long
            Get
                Return moMsg.OctetPerSecondLimit
            End Get
        End Property

        Public ReadOnly Property InErrorsPerSecond() As Long
            Get
                Return moMsg.InErrorsPerSecond
            End Get
        End Property

        Public ReadOnly Property OutErrorsPerSecond() As Long
            Get
                Return moMsg.OutErrorsPerSecond
            End Get
        End Property

        Public ReadOnly Property OutQueueDropsPerSecond() As Long
            Get
                Return moMsg.OutQueueDropsPerSecond
            End Get
        End Property

        Public ReadOnly Property PortName() As String
            Get
                Return moMsg.PortName
            End Get
        End Property

        Public ReadOnly Property PortDescription() As String
            Get
                Return moMsg.PortDescription
            End Get
        End Property

        Public ReadOnly Property Group() As String
            Get
                Return moMsg.Group
            End Get
        End Property

        ''' <summary>
        ''' Passes the message's PortStatus value through unchanged.
        ''' </summary>
        Public ReadOnly Property PortStatus() As PortStatus
            Get
                Return moMsg.PortStatus
            End Get
        End Property

    End Class

End Class
