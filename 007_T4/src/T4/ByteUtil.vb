Option Compare Binary
Option Explicit On
Option Strict On

Imports System.Text

Namespace T4
  ''' <summary>
  ''' Number to text conversions for compact text formats.
  ''' </summary>
  Public Class ByteUtil

    ''' <summary>
    ''' First character of a base 224 digit. Digits run from ChrW(32) to ChrW(255), so they never
    ''' hold a tab, a line break or a T4C record type character (1 to 20).
    ''' </summary>
    Private Const mciBase224First As Integer = 32
    Private Const mciBase224 As Integer = 224

    Private Const msBase36Digits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    ''' <summary>
    ''' Base 224, most significant digit first. The sign is folded into the lowest bit (0 -> 0,
    ''' -1 -> 1, 1 -> 2, -2 -> 3, ...) so that small negative deltas stay short.
    ''' </summary>
    Public Shared Function ToBase224(ByVal plValue As Long) As String
      Dim luValue As ULong = BitConverter.ToUInt64(BitConverter.GetBytes((plValue << 1) Xor (plValue >> 63)), 0)
      Dim loDigits As New StringBuilder

      Do
        loDigits.Insert(0, ChrW(mciBase224First + CInt(luValue Mod CULng(mciBase224))))
        luValue = luValue \ CULng(mciBase224)
      Loop While luValue > 0UL

      Return loDigits.ToString()
    End Function

    ''' <summary>
    ''' Inverse of ToBase224.
    ''' </summary>
    Public Shared Function FromBase224(ByVal psValue As String) As Long
      Dim luValue As ULong = 0UL

      For Each lcDigit As Char In psValue
        luValue = luValue * CULng(mciBase224) + CULng(AscW(lcDigit) - mciBase224First)
      Next

      Return CLng(luValue >> 1) Xor -CLng(luValue And 1UL)
    End Function

    ''' <summary>
    ''' Base 36 (0-9, A-Z), with a leading "-" for negative values.
    ''' </summary>
    Public Shared Function ToBase36(ByVal piValue As Integer) As String
      Dim llValue As Long = Math.Abs(CLng(piValue))
      Dim loDigits As New StringBuilder

      Do
        loDigits.Insert(0, msBase36Digits(CInt(llValue Mod 36)))
        llValue = llValue \ 36
      Loop While llValue > 0

      If piValue < 0 Then loDigits.Insert(0, "-")
      Return loDigits.ToString()
    End Function

  End Class
End Namespace
