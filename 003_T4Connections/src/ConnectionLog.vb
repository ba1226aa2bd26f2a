' Writes connection message traffic to rolling trace files. Callers enqueue items with LogMessage
' or Rename, and the queue hands them in collections to OnMessages, which handles renames in line
' with writes and filters other messages through LogType before WriteItem. The constructors set
' the per-category switches and the retention days, and Construct resolves the trace folder and
' the size cap before creating the queue. NewStream opens a new timestamped file and prunes old
' ones, RenameImp moves the open file to a new name, and Dispose shuts the queue down before Close
' releases the stream.
Imports T4.Messages
Imports T4.Util
Imports T4.Definitions
Imports System.IO
Imports System.Security.Principal
Imports System.Runtime.InteropServices

Partial Public Class ConnectionLog
    Implements IDisposable

#Region " Data Members "
    Private moFileStream As FileStream
    Private msPath As String = ""
    ''' <summary>
    ''' Byte limit derived in Construct from a size given in millions of bytes.
    ''' </summary>
    Private mlMaxFileSize As Long
    Private mbLogOrders As Boolean
    Private mbLogDepth As Boolean
    Private mbLogAccounts As Boolean
    Private mbLogMisc As Boolean
    ''' <summary>
    ''' Reset to zero by NewStream each time a new file is opened.
    ''' </summary>
    Private mlFileSize As Long
    Private msName As String = ""
    ''' <summary>
    ''' Empty for the path-based constructors; when set, GetFileName adds the Server/Client tag and
    ''' this value to the file name.
    ''' </summary>
    Private msGUID As String = ""
    Private msFilename As String = ""
    Private mbServer As Boolean
    Private mlLastTicks As Long = 0
    ''' <summary>
    ''' Stays Nothing until Construct finishes and again after Dispose, so LogMessage and Rename
    ''' drop items in those windows.
    ''' </summary>
    Private moQueue As EventQueue
    Private miKeepOldFilesMinDays As Integer = 7 '0 - delete all log files if you want to keep the last 5 log files.
    Private mbInvalidPath As Boolean = False    'in a crash the drive could have been unmounted so you may not know the trace path on a restart
    ''' <summary>
    ''' One queued entry; a Rename entry carries no message and holds the new name as ASCII bytes in
    ''' Data.
    ''' </summary>
    Private Class LogItem
        Public ReadOnly Message As T4.Messages.Message
        Public ReadOnly Type As LogMessageType
        Public ReadOnly Data As Byte()
        Public ReadOnly Time As DateTime
        Public Sub New(ByVal poMessage As T4.Messages.Message, ByVal penType As LogMessageType, ByVal pbData As Byte())
            ' Stamped in UTC when the item is queued, so it records when the event was logged
            ' rather than when it was written.
            Time = DateTime.UtcNow
            Message = poMessage
            Type = penType
            Data = pbData
        End Sub
    End Class
#End Region

#Region " Code "
#Region " Construction / Destruction "
    Public Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal psGUID As String, ByVal psName As String, ByVal pbServer As Boolean, ByVal piKeepOldFilesMinDays As Integer)
        Dim log_path As String = ""

        msGUID = psGUID
        msName = psName
        ' Each switch can be forced on by the ConnectionLog app setting "-1", whatever the
        ' per-server configuration says.
        mbLogOrders = CBool(poConfig.Item("LogOrders")) OrElse System.Configuration.ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        mbLogAccounts = CBool(poConfig.Item("LogAccounts")) OrElse System.Configuration.ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        mbLogDepth = CBool(poConfig.Item("LogDepth")) OrElse System.Configuration.ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        mbLogMisc = CBool(poConfig.Item("LogMisc")) OrElse System.Configuration.ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        mbServer = pbServer
        miKeepOldFilesMinDays = piKeepOldFilesMinDays

        log_path = poConfig.Item("LogPath")

        Try
            Dim data_path As String = System.Configuration.ConfigurationManager.AppSettings("DataPath")

            ' A missing DataPath setting compares equal to "" in VB, so LogPath from the
            ' configuration is then kept.
            If data_path <> "" Then
                data_path = data_path.Replace("%CommonApplicationData%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
                data_path = data_path.Replace("%LocalApplicationData%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))
                Dim server_type As String = Trim(System.Configuration.ConfigurationManager.AppSettings("ServerType"))
                data_path = data_path.Replace("%ServerType%", server_type)
                ' DataPath, once its placeholders are expanded, replaces LogPath with its own
                ' Trace subfolder; any failure here is swallowed and LogPath stands.
                log_path = data_path.TrimEnd("\"c) & "\Trace\"
            End If

        Catch ex As Exception
        End Try

        ' LogMaxFileSize is taken in millions of bytes (see Construct).
        Construct(log_path, Convert.ToInt64(poConfig.Item("LogMaxFileSize")))
    End Sub

    Public Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal piKeepOldFilesMinDays As Integer)
        ' Defaults log orders, accounts and misc, leave depth off and cap files at 5, which is
        ' 5,000,000 bytes.
        Me.New(psName, psLogPath, True, True, False, True, 5, piKeepOldFilesMinDays)
    End Sub

    Public Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal pbLogOrders As Boolean, ByVal pbLogAccounts As Boolean, ByVal pbLogDepth As Boolean, ByVal pbLogMisc As Boolean, ByVal plLogMaxFileSize As Long, ByVal piKeepOldFilesMinDays As Integer)
        msGUID = ""
        msName = psName
        mbLogOrders = pbLogOrders OrElse System.Configuration.ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        mbLogAccounts = pbLogAccounts OrElse System.Configuration.ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        mbLogDepth = pbLogDepth OrElse System.Configuration.ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        mbLogMisc = pbLogMisc OrElse System.Configuration.ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        ' Path-based logs never carry the Server tag or a GUID in their file names.
        mbServer = False
        miKeepOldFilesMinDays = piKeepOldFilesMinDays

        Construct(psLogPath, plLogMaxFileSize)
    End Sub

    Private Sub Construct(ByVal psLogPath As String, ByVal plLogMaxFileSize As Long)
        'firstly, get the path to trace to
        'if the path doesn't include a ":\" then should assume it is a directory under the normal location of \Trace\
        Try
            ' A path without ":\" or a leading "/" is taken as a subfolder of Trace under the application folder,
            ' with a trailing "bin" removed. For example, a startup path of C:\App\bin with
            ' LogPath "X" gives C:\App\Trace\X\.
            If InStr(psLogPath, ":\") = 0 AndAlso Left(psLogPath, 1) <> "/" Then
                Dim application_start_path As String = Windows.Forms.Application.StartupPath

                If Right(application_start_path, 1) = "\" Then application_start_path = Left(application_start_path, Len(application_start_path) - 1)
                ' The check is case-insensitive, so "Bin" and "BIN" are both stripped before Trace
                ' is appended.
                If UCase(Right(application_start_path, 3)) = "BIN" Then application_start_path = Left(application_start_path, Len(application_start_path) - 3)
                If Right(application_start_path, 1) = "\" Then application_start_path = Left(application_start_path, Len(application_start_path) - 1)

                msPath = application_start_path & "\Trace\"

                If Trim(psLogPath) <> "" Then msPath = msPath & psLogPath & "\"
            Else
                msPath = psLogPath

                If Right(msPath, 1) <> "\" Then msPath &= "\"
            End If
        Catch ex As Exception
        End Try

        'secondly.  ensure the drive exists, if it doesn't then revert to a local drive
        Dim drive_exists As Boolean = False
        ' Compares the path prefix with each drive root such as "D:\", ignoring case.
        For Each drive As String In Directory.GetLogicalDrives()
            If msPath.ToUpper.StartsWith(drive.ToUpper) Then
                drive_exists = True
                Exit For
            End If
        Next

        ' An unknown drive letter is swapped for C, so "Q:\Logs\" becomes "C:\Logs\".
        If Not drive_exists Then msPath = "C" & msPath.Substring(1)

        Try
            ' A failure here is ignored; NewStream will meet it later as
            ' DirectoryNotFoundException.
            Directory.CreateDirectory(msPath)
        Catch ex As Exception
        End Try

        ' With plLogMaxFileSize = 5 the limit is 5 * 1000000 = 5,000,000 bytes.
        mlMaxFileSize = plLogMaxFileSize * 1000000

        ' Created last, so no item can reach OnMessages before the path and limits are set.
        moQueue = New EventQueueLockFreeThread("ConnectionLog", AddressOf OnMessages)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If moQueue IsNot Nothing Then
                ' The queue is joined and disposed before the stream is closed, so Close does not
                ' race the queue's calls into OnMessages.
                moQueue.JoinAndDispose()
                moQueue = Nothing
            End If
            Me.Close()
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " Stream support "
    Private Sub NewStream()
        ' Once the folder has been found missing, no further file is opened for the life of this
        ' object.
        If mbInvalidPath Then Exit Sub

        Try
            If moFileStream IsNot Nothing Then
                moFileStream.Flush()
                moFileStream.Close()
            End If

            msFilename = GetFileName()
            ' Append reuses a same-named file created in the same second, and FileShare.Read lets
            ' other readers open the file while it is written.
            moFileStream = New FileStream(msPath & msFilename, FileMode.Append, FileAccess.Write, FileShare.Read)
            ' The count starts at zero even when appending to a file that already holds data.
            mlFileSize = 0

            ' Pruning of older trace files runs on every new file, with the retention days given
            ' at construction.
            FileUtil.DeleteOldFiles(msPath, "*.T4ConnectionLog*", miKeepOldFilesMinDays, 1000000000D)
        Catch ex As System.IO.DirectoryNotFoundException
            ' Only a missing directory disables the log; other errors are traced and the next call
            ' tries again.
            mbInvalidPath = True
            Trace.WriteLine("ConnectionLog::NewStream Error: " & ex.ToString, "Error")
        Catch ex As Exception
            Trace.WriteLine("ConnectionLog::NewStream Error: " & ex.ToString, "Error")
        End Try
    End Sub
#End Region

#Region " Logging "
    'NB: * denotes a method that must remain ThreadSafe
    '*
    Public Sub LogMessage(ByVal poMessage As T4.Messages.Message, ByVal penType As LogMessageType, ByVal pbData As Byte())
        If moQueue Is Nothing Then Return
        ' Only the queue touches the stream, so callers on any thread never block on file I/O.
        moQueue.Enqueue(New LogItem(poMessage, penType, pbData))
    End Sub

    '*
    Private Sub OnMessages(ByVal poMsgs As ICollection)
        Dim oItem As LogItem

        For Each oItem In poMsgs
            ' Renames travel through the same queue, so earlier items are written under the old
            ' name and later items under the new one.
            If oItem.Type = LogMessageType.Rename Then
                RenameImp(oItem)
            ElseIf LogType(oItem.Message) Then
                WriteItem(oItem)
            End If
        Next
    End Sub

    '*
    Private Function LogType(ByVal poMessage As T4.Messages.Message) As Boolean
        ' On an exception the function ends without a Return and so yields False, which drops the
        ' item.
        Try
            Select Case poMessage.MessageType
                ' Heartbeats and failed logins are never written, whatever the switches say.
                Case T4.Messages.MessageType.Heartbeat, T4.Messages.MessageType.LoginFailed
                    Return False
            End Select

            ' Categories are bit flags; an account message with LogAccounts off falls through to
            ' the later checks and is still written when LogMisc is on.
            If (poMessage.MessageCategory And Messages.MessageCategory.Account) = Messages.MessageCategory.Account _
            AndAlso Me.mbLogAccounts Then
                Return True
            End If

            If (poMessage.MessageCategory And Messages.MessageCategory.Order) = Messages.MessageCategory.Order _
            AndAlso Me.mbLogOrders Then
                Return True
            End If

            If (poMessage.MessageCategory And Messages.MessageCategory.Depth) = Messages.MessageCategory.Depth _
            AndAlso Me.mbLogDepth Then
                Return True
            End If

            ' Anything not caught by an enabled category is decided by the misc switch alone.
            Return Me.mbLogMisc
        Catch ex As Exception
            Trace.WriteLine("ConnectionLog::LogType Error: " & ex.ToString, "Error")
        End Try
    End Function
#End Region

#Region " Renaming "
    '*
    Public Sub Rename(ByVal psName As String)
        If moQueue Is Nothing Then Return
        ' ASCII encoding turns any non-ASCII characters in the name into "?".
        moQueue.Enqueue(New LogItem(Nothing, LogMessageType.Rename, System.Text.Encoding.ASCII.GetBytes(psName)))
    End Sub

    ''' <summary>
    ''' Runs on the queue side, so msName and the stream change only between writes.
    ''' </summary>
    Private Sub RenameImp(ByVal poItem As LogItem)
        msName = System.Text.Encoding.ASCII.GetString(poItem.Data)

        Dim sFile As String = GetFileName()

        Try
            ' With no open stream only msName changes, and the next NewStream picks up the new
            ' name.
            If moFileStream IsNot Nothing Then
                moFileStream.Flush()
                moFileStream.Close()
                ' The current file moves to the new name with a fresh timestamp, and appending
                ' then continues in it.
                If msFilename <> "" Then System.IO.File.Move(msPath & msFilename, msPath & sFile)
                msFilename = sFile
                moFileStream = New FileStream(msPath & msFilename, FileMode.Append, FileAccess.Write, FileShare.Read)
            End If
        Catch ex As Exception
            Trace.WriteLine("ConnectionLog::Rename Error: " & ex.ToString, "Error")
        End Try
    End Sub
#End Region

#Region " File Name "
    '*
    Private Function GetFileName() As String
        ' A name already ending in ".T4ConnectionLog" is used verbatim, without timestamp or tag.
        If msName.EndsWith(".T4ConnectionLog") Then Return msName

        If msGUID <> "" Then
            ' Gives the form Name_Server_yyyyMMdd_HHmmss_GUID.T4ConnectionLog in local time, with
            ' Now read separately for the date and the time parts.
            Return String.Format("{0}_{1}_{2:yyyyMMdd}_{3:HHmmss}_{4}.T4ConnectionLog", msName, CStr(IIf(mbServer, "Server", "Client")), Now, Now, msGUID)
        Else
            Return String.Format("{0}_{1:yyyyMMdd}_{2:HHmmss}.T4ConnectionLog", msName, Now, Now)
        End If
    End Function
#End Region

#Region " Close "
    Public Sub Close()
        Try
            ' Setting the stream to Nothing makes any later Close do nothing.
            If moFileStream IsNot Nothing Then
                moFileStream.Flush()
                moFileStream.Close()
                moFileStream = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
#End Region

#Region " Properties "
    Public ReadOnly Property Name() As String
        Get
            ' Updated only when the queue processes a Rename, so it can briefly show the old name
            ' after Rename returns.
            Return msName
        End Get
    End Property
#End Region
End Class
