' Frees disk space by deleting files that match a filter in one folder on a thread-pool thread,
' and reads a path's free space through WMI with a drive-info fallback. DeleteOldFiles packs its
' arguments into a DeleteItem and queues the private worker. The worker takes a named lock for the
' folder-and-filter pair, deletes files older than a moving cutoff, and calls GetDiskSpace after
' each pass to decide whether to stop.
Option Strict On
Option Explicit On
Option Infer On

Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Management
Imports System.Threading

Namespace DALLEDEX
Public Class FileUtil
#Region " Delete Old Files "
   Public Shared Sub DeleteOldFiles(ByVal psPath As String, ByVal psFilter As String, ByVal piKeepOldFilesMinDays As Integer, Optional ByVal pdecMinFreeDiskSpace As Decimal = 1000000000D)
      ' Returns at once; the caller never sees results or errors, which go only to Trace.
      ThreadPool.QueueUserWorkItem(AddressOf DeleteOldFiles, New DeleteItem(psPath, psFilter, piKeepOldFilesMinDays, pdecMinFreeDiskSpace))
   End Sub
   Private Shared Sub DeleteOldFiles(ByVal state As Object)
      ' Static local, so every call shares this one SyncController.
      Static oSyncLock As SyncController = New SyncController("FileUtil::DeleteOldFiles")
      Dim oItem As DeleteItem = DirectCast(state, DeleteItem)
      Dim sLockName As String = String.Format("{0}\{1}", oItem.Path, oItem.Filter)

      ' The lock name is the folder plus filter. When TryEnterLock fails, this request does
      ' nothing, while other pairs can still run.
      If oSyncLock.TryEnterLock(sLockName) Then
         Try
            ' The cutoff moves from 8 days old toward the kept minimum, one day per pass, and
            ' stops early once free space is above the minimum. Example: KeepOldFilesMinDays = 3
            ' gives six passes, with cutoffs now-8, now-7 and so on down to now-3. Any value above
            ' 8 gives no pass.
            For i As Integer = 8 To oItem.KeepOldFilesMinDays Step -1
               Dim dtOldDate As Date = Now.AddDays(0 - i)

               Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Deleting {0}\{1} files older than {2:o}", oItem.Path, oItem.Filter, dtOldDate))

               For Each sFilePath As String In Directory.GetFiles(oItem.Path, oItem.Filter)
                  Dim dtFileDate As Date = File.GetLastWriteTime(sFilePath)
                  If dtFileDate < dtOldDate Then
                     ' A file that can't be deleted is traced and skipped, so the rest of the pass
                     ' continues.
                     Try
                        Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Deleting old trace file: {0}, {1:o}", sFilePath, dtFileDate))
                        File.Delete(sFilePath)

                     Catch ex As Exception
                        Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Error deleting old trace file {0}, {1:o}: {2}", sFilePath, dtFileDate, ex.ToString()))
                     End Try
                  End If
               Next

               ' GetDiskSpace gives -1 on failure, which never exceeds a non-negative minimum, so
               ' the passes run on to the newest cutoff.
               Dim pdecCurrentFreeDiskSpace As Decimal = GetDiskSpace(oItem.Path)
               If pdecCurrentFreeDiskSpace > oItem.MinFreeDiskSpace Then
                  ' Bytes are divided by 1,000,000 for megabytes, so the default minimum of
                  ' 1,000,000,000 bytes reads as 1,000mb.
                  Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Current Free Disk Space: {0:#,###,##0}mb", pdecCurrentFreeDiskSpace / 1000000D))
                  Return
               Else
                  Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Current Free Disk Space: {0:#,###,##0}mb", pdecCurrentFreeDiskSpace / 1000000D), "Error")
               End If
            Next

         Catch ex As Exception
            Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Error deleting old trace files {0}: {1}", oItem.Path, ex.ToString()))

         Finally
            oSyncLock.ExitLock(sLockName)
         End Try
      End If
   End Sub

   ''' <summary>
   ''' Carries the four arguments through the single Object state parameter of the thread-pool
   ''' callback.
   ''' </summary>
   Private Class DeleteItem
      Public ReadOnly Path As String
      Public ReadOnly Filter As String
      Public ReadOnly KeepOldFilesMinDays As Integer
      Public ReadOnly MinFreeDiskSpace As Decimal

      Public Sub New(psPath As String, psFilter As String, piKeepOldFilesMinDays As Integer, pdecMinFreeDiskSpace As Decimal)
         Path = psPath
         Filter = psFilter
         KeepOldFilesMinDays = piKeepOldFilesMinDays
         MinFreeDiskSpace = pdecMinFreeDiskSpace
      End Sub
   End Class
#End Region

#Region " Free Disk Space "
   ''' <summary>
   ''' Matches the first two characters, uppercased, against logical disk names such as "C:".
   ''' Returns free bytes, or -1 when no disk matches or the query fails. A UNC path never matches.
   ''' Without WMI the free space of the path's root drive is returned.
   ''' </summary>
   Public Shared Function GetDiskSpace(ByVal psDisk As String) As Decimal

      Try
         Dim lsDrive As String = UCase(Left(psDisk, 2))
         Using oClass As New ManagementClass("Win32_LogicalDisk")
            Using oDrives As ManagementObjectCollection = oClass.GetInstances()

               For Each oDrive As ManagementObject In oDrives
                  Using oDrive
                     If CStr(oDrive("Name")) = lsDrive Then
                        ' FreeSpace is read as an unsigned 64-bit value, and Decimal holds its
                        ' full range.
                        Return CDec(CULng(oDrive("FreeSpace")).ToString())
                     End If
                  End Using
               Next
            End Using
         End Using

      Catch ex As Exception
         Trace.WriteLine(String.Format("FileUtil::GetDiskSpace Error: {0}", ex.ToString()), "Error")
         ' Where WMI is not available the drive's own figure is used.
         Try
            Return CDec(New DriveInfo(Path.GetPathRoot(psDisk)).AvailableFreeSpace)
         Catch
         End Try
      End Try

      Return -1D
   End Function
#End Region
End Class
End Namespace
