' Compresses and decompresses whole byte arrays with the one-shot compress and uncompress
' functions of the native zlib1 library. The buffer capacity is passed in through destLen, zlib
' writes back the number of bytes it produced, and the array is trimmed to that count. Any status
' other than OK throws, except a data error during decompression when the caller asks to ignore
' it.
Imports System.Runtime.InteropServices

Namespace T4
  Public Class ZipUtil

    ''' <summary>
    ''' Values match zlib's return codes, so the native result converts directly.
    ''' </summary>
    Private Enum zlibStatus
      OK = 0
      StreamEnd = 1
      NeedDict = 2
      ErrNo = -1
      StreamError = -2
      DataError = -3
      MemError = -4
      BufError = -5
      VersionError = -6
    End Enum
    <DllImport("zlib1", EntryPoint:="compress", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function Compress(ByVal Dest As Byte(),
                                      ByRef destLen As Integer,
                                      ByVal Src As Byte(),
                                      ByVal srcLen As Integer) As Integer
    End Function
    <DllImport("zlib1", EntryPoint:="uncompress", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function Uncompress(ByVal Dest As Byte(),
                                      ByRef destLen As Integer,
                                      ByVal Src As Byte(),
                                      ByVal srcLen As Integer) As Integer
    End Function

    ''' <summary>
    ''' Capacity is piDestLen plus the larger of 1000 and a tenth of piDestLen. The default 8000
    ''' gives 9000, and 20000 gives 22000. If the output needs more room, zlib returns BufError,
    ''' which throws.
    ''' </summary>
    Public Shared Function UncompressBytes(pbSrc As Byte(), Optional piDestLen As Integer = 8000, Optional pbIgnoreDataErrors As Boolean = False) As Byte()
      Dim iDestLen As Integer = piDestLen + Math.Max(1000, CInt(piDestLen / 10))
      Dim bDest As Byte() = New Byte(iDestLen - 1) {}
      Dim iRet As zlibStatus = CType(Uncompress(bDest, iDestLen, pbSrc, pbSrc.Length), zlibStatus)
      ' And binds tighter than Or, so this reads OK Or (pbIgnoreDataErrors And DataError).
      If iRet = zlibStatus.OK Or pbIgnoreDataErrors And iRet = zlibStatus.DataError Then
        ReDim Preserve bDest(iDestLen - 1)
        Return bDest
      Else
        Throw New Exception("zlib::uncompress returned " & iRet.ToString)
      End If
    End Function

    ''' <summary>
    ''' Produces zlib format that UncompressBytes reads. The original length is not stored in the
    ''' result, so the caller must keep it and pass it there.
    ''' </summary>
    Public Shared Function CompressBytes(pbSrc As Byte(), Optional piDestLen As Integer = 8000) As Byte()
      Dim iDestLen As Integer = piDestLen + Math.Max(1000, CInt(piDestLen / 10))
      Dim bDest As Byte() = New Byte(iDestLen - 1) {}
      Dim iRet As zlibStatus = CType(Compress(bDest, iDestLen, pbSrc, pbSrc.Length), zlibStatus)
      If iRet = zlibStatus.OK Then
        ReDim Preserve bDest(iDestLen - 1)
        Return bDest
      Else
        Throw New Exception("zlib::compress returned " & iRet.ToString)
      End If
    End Function


  End Class
End Namespace
