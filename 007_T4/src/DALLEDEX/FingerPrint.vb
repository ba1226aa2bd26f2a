' Builds a machine fingerprint by hashing hardware identifiers read through WMI, and decides
' whether the machine is virtual by scanning selected WMI classes for marker strings. Each result
' is computed once and kept in a shared field guarded by its own SyncController, so later calls
' return the cached value. CalcFingerPrint warms both caches, either on a pool thread or on the
' caller's thread. The fingerprint text joins cpuId, biosId and baseId, each read through
' identifier, and is hashed with MD5 and formatted as dash-grouped hex.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports System.Diagnostics
Imports System.Management
Imports System.Text
Imports System.Security.Cryptography
Imports System.Threading

Namespace DALLEDEX
Public Class FingerPrint
#Region " Private Members "
   ''' <summary>
   ''' Empty means not yet computed; FingerPrint fills it once and returns it on every later call.
   ''' </summary>
   Private Shared msfingerPrint As String = String.Empty
   Private Shared ReadOnly moSyncLockFingerPrint As SyncController = New SyncController("FingerPrint")

   ''' <summary>
   ''' Nothing means not yet checked; once it is set, even to False after a failed query, it is
   ''' never recomputed.
   ''' </summary>
   Private Shared mbIsVirtualMachine As Boolean? = Nothing
   Private Shared ReadOnly moSyncLockVirtualMachine As SyncController = New SyncController("VirtualMachine")
#End Region

#Region " FingerPrint "
   Public Shared Function FingerPrint() As String
      ' Held across the empty check and the fill, and released in Finally even when computing
      ' throws.
      moSyncLockFingerPrint.EnterLock("FingerPrint")
      Try
         If String.IsNullOrEmpty(msfingerPrint) Then
            Trace.WriteLine("FingerPrint::FingerPrint Starting")
            Dim poTimer = New PerformanceTimer(True)
            ' Each part is labelled and on its own line. A part is empty when WMI gives nothing,
            ' and the hash is still made from the rest.
            msfingerPrint = GetHash("CPU >> " + cpuId() + vbLf + "BIOS >> " + biosId() + vbLf + "BASE >> " + baseId())

            Trace.WriteLine(String.Format("FingerPrint::FingerPrint duration: {0:#,##0.0}ms", poTimer.StopMilliseconds()))
         End If

      Finally
         moSyncLockFingerPrint.ExitLock("FingerPrint")
      End Try

      Return msfingerPrint
   End Function

#End Region

#Region " Calculate FingerPrint "
   Public Shared Sub CalcFingerPrint(Optional ByVal pbBackground As Boolean = True)

      If pbBackground Then
         ' Returns at once; both caches fill in the background.
         ThreadPool.QueueUserWorkItem(AddressOf CalcFingerPrintImp)

      Else
         CalcFingerPrintImp(Nothing)
      End If
   End Sub
   Private Shared Sub CalcFingerPrintImp(ByVal state As Object)

      ' Called only to fill the caches; the return values are discarded.
      FingerPrint()
      IsVirtualMachine()
   End Sub
#End Region

#Region " GetHash "
   Private Shared Function GetHash(ByVal s As String) As String
      ' ASCII encoding turns each non-ASCII character into '?', so identifiers that differ only in
      ' such characters hash the same.
      Dim sm As MD5 = New MD5CryptoServiceProvider()
      Dim ue As ASCIIEncoding = New ASCIIEncoding()
      Dim byteSourceText As Byte() = ue.GetBytes(s)

      Return GetHexString(sm.ComputeHash(byteSourceText))
   End Function

   ''' <summary>
   ''' Each byte becomes two uppercase hex digits, high nibble first, with a dash after every second
   ''' byte except the last. Example: byte 171 gives 171 &gt;&gt; 4 = 10, which is 'A', and 171 And
   ''' 15 = 11, which is 'B', so "AB". A 16-byte MD5 digest gives 8 groups of 4 digits, 39
   ''' characters in all.
   ''' </summary>
   Private Shared Function GetHexString(ByVal bt As Byte()) As String
      Dim s As String = String.Empty

      For i As Integer = 0 To bt.Length - 1
         Dim b As Byte = bt(i)
         Dim n As Integer = CInt(b)
         Dim n1 As Integer = n And 15
         Dim n2 = n >> 4 And 15

         If n2 > 9 Then
            s += (ChrW(n2 - 10 + 65)).ToString
         Else
            s += n2.ToString()
         End If
         If n1 > 9 Then
            s += (ChrW(n1 - 10 + 65)).ToString
         Else
            s += n1.ToString()
         End If
         If (i + 1) <> bt.Length AndAlso (i + 1) Mod 2 = 0 Then
            s += "-"
         End If
      Next

      Return s
   End Function

#Region " Fingerprint - cpu, mainboard "

   ''' <summary>
   ''' Returns the property of the first instance where it is not Nothing, or an empty string.
   ''' Errors reading one property are swallowed; a failing query (no WMI) is traced and gives an
   ''' empty string, so the fingerprint is made from what can be read.
   ''' </summary>
   Private Shared Function identifier(ByVal wmiClass As String, ByVal wmiProperty As String) As String
      Dim result As String = ""
      Try
         Dim mc As New ManagementClass(wmiClass)
         Dim moc As ManagementObjectCollection = mc.GetInstances()
         For Each [mo] As ManagementObject In moc
            ' A value whose text is empty leaves result empty, so the next instance is tried.
            ' Later instances are still enumerated but ignored once a value is found.
            If result = "" Then
               Try
                  If mo(wmiProperty) IsNot Nothing Then
                     result = mo(wmiProperty).ToString()
                  End If
               Catch
               End Try
            End If
         Next
      Catch ex As Exception
         Trace.WriteLine(String.Format("FingerPrint::identifier [{0}.{1}] Error: {2}", wmiClass, wmiProperty, ex.Message), "Warning")
      End Try
      Return result
   End Function

   ''' <summary>
   ''' Tries UniqueId, then ProcessorId, then Name, then Manufacturer. MaxClockSpeed is appended
   ''' only when both UniqueId and ProcessorId are empty.
   ''' </summary>
   Private Shared Function cpuId() As String
      'Uses first CPU identifier available in order of preference
      'Don't get all identifiers, as it is very time consuming
      Dim retVal As String = identifier("Win32_Processor", "UniqueId")
      If retVal = "" Then 'If no UniqueID, use ProcessorID
         retVal = identifier("Win32_Processor", "ProcessorId")
         If retVal = "" Then 'If no ProcessorId, use Name
            retVal = identifier("Win32_Processor", "Name")
            If retVal = "" Then 'If no Name, use Manufacturer
               retVal = identifier("Win32_Processor", "Manufacturer")
            End If
            'Add clock speed for extra security
            retVal += identifier("Win32_Processor", "MaxClockSpeed")
         End If
      End If
      Return retVal
   End Function

   'BIOS Identifier
   Private Shared Function biosId() As String
      ' Values are joined without separators, so an empty one simply drops out.
      Return identifier("Win32_BIOS", "Manufacturer") + identifier("Win32_BIOS", "SerialNumber")
   End Function

   'Main board Identifier
   Private Shared Function baseId() As String
      Return identifier("Win32_BaseBoard", "Model") + identifier("Win32_BaseBoard", "Manufacturer") + identifier("Win32_BaseBoard", "Name") + identifier("Win32_BaseBoard", "SerialNumber")
   End Function

#End Region

#End Region

#Region " VirtualMachine "
   Public Shared Function IsVirtualMachine() As Boolean
      Dim flag As Boolean

      ' If the lock can't be taken, the scan is skipped and the cached value is returned, or False
      ' when there is none.
      If moSyncLockVirtualMachine.TryEnterLock("IsVirtualMachine") Then
         Try
            flag = Not mbIsVirtualMachine Is Nothing

            If flag = False Then
               Trace.WriteLine("FingerPrint::IsVirtualMachine Starting")
               Dim poTimer = New PerformanceTimer(True)

               ' Set before scanning, so a query failure leaves False cached and later calls don't
               ' rescan.
               mbIsVirtualMachine = False

               ' meta_class lists the class definitions in the default namespace. Only the eight
               ' listed classes found there are probed, so a class absent on this machine is never
               ' queried.
               Dim searcher As New ManagementObjectSearcher("Select * from meta_class")
               For Each meta As ManagementObject In searcher.Get()
                  Dim prop As PropertyData = meta.Properties("__CLASS")
                  If prop.Type = CimType.String Then
                     Dim strClassName As String = DirectCast(prop.Value, String)
                     Select Case strClassName
                        Case "Win32_ComputerSystem",
                           "Win32_DiskDrive",
                           "Win32_CDROMDrive",
                           "Win32_BIOS",
                           "Win32_BaseBoard",
                           "Win32_NetworkAdapter",
                           "MSFT_NetAdapter",
                           "Win32_VideoController"

                           If CheckForVMIdentifiers(strClassName) Then
                              mbIsVirtualMachine = True
                              ' Leaves the class loop at the first match, so later classes are not
                              ' probed.
                              Exit For
                           End If
                     End Select
                  End If
               Next

               Trace.WriteLine("FingerPrint::IsVirtualMachine duration: " & poTimer.StopMilliseconds().ToString("#,##0.0") & "ms")
            End If

         Catch ex As Exception
            ' No WMI: the cached False stands.
            Trace.WriteLine("FingerPrint::IsVirtualMachine Error: " & ex.Message, "Warning")

         Finally
            moSyncLockVirtualMachine.ExitLock("IsVirtualMachine")
         End Try

      Else
         Trace.WriteLine("FingerPrint::IsVirtualMachine Timeout obtaining lock", "Warning")
      End If

      ' Still Nothing only when no call has yet obtained the lock and scanned.
      Return If(mbIsVirtualMachine Is Nothing, False, CBool(mbIsVirtualMachine))
   End Function
   Private Shared Function CheckForVMIdentifiers(ByVal psManagementClass As String) As Boolean

      Try
         Dim searcher As New ManagementObjectSearcher("Select * from " & psManagementClass)
         For Each result As ManagementObject In searcher.Get()
            ' Only string-typed properties are read, and each element of an array value is
            ' checked. An error on one property is traced and the next property is tried.
            For Each prop As PropertyData In result.Properties
               If prop.Type = CimType.String Then
                  Try
                     Dim value As Object = result(prop.Name)
                     If IsArray(value) Then
                        ' RedHat VMware Machine
                        For Each stringValue As String In DirectCast(value, String())
                           If HasVMIdentifier(stringValue, psManagementClass, prop.Name) Then Return True
                        Next

                     ElseIf value IsNot Nothing Then
                        Dim stringValue = CStr(value)
                        If HasVMIdentifier(stringValue, psManagementClass, prop.Name) Then Return True
                     End If

                  Catch ex As Exception
                     Trace.WriteLine(ex.ToString())
                  End Try
               End If
            Next
         Next

      Catch mgmtException As ManagementException
         ' Ignored

      Catch ex As Exception
         Trace.WriteLine($"FingerPrint::CheckForVMIdentifiers [{psManagementClass}] Error: {ex.ToString()}")
      End Try
      ' False is returned when nothing matched or the query failed. A ManagementException is
      ' dropped silently, while other errors are traced.
      Return False
   End Function
   Private Shared Function HasVMIdentifier(ByVal psValue As String, ByVal psManagementClass As String, psPropertyName As String) As Boolean
      ' Lowercased so matching ignores case. Each marker is a plain substring test, so a marker
      ' inside a longer word also matches.
      Dim sValue As String = psValue.ToLower()
      Dim bIsVirtualMachine As Boolean = False

      If sValue.Contains("vmware") Then
         bIsVirtualMachine = True

      ElseIf sValue.Contains("virtualbox") Then
         bIsVirtualMachine = True

      ElseIf sValue.Contains("vbox") Then
         bIsVirtualMachine = True

      ElseIf sValue.Contains("virtual pc") Then
         bIsVirtualMachine = True

      ElseIf sValue.Contains("virtualpc") Then
         bIsVirtualMachine = True

      ElseIf sValue.Contains("vmware") Then
         bIsVirtualMachine = True

      ElseIf sValue.Contains("qemu") Then
         bIsVirtualMachine = True

      ElseIf sValue.Contains("xen") Then
         bIsVirtualMachine = True

      ElseIf sValue.Contains("parallels") Then
         bIsVirtualMachine = True
      End If

      ' Traces the class, the property and the lowercased value of each match.
      If bIsVirtualMachine Then Trace.WriteLine($"FingerPrint::HasVMIdentifier [{psManagementClass}], [{psPropertyName}], [{sValue}]")

      Return bIsVirtualMachine
   End Function
#End Region
End Class
End Namespace
