' Asks for performance data as a bare message type with no payload. It has no fields, builds an
' empty byte array, and ignores any bytes it is given when parsed.
Option Strict On
Option Explicit On 

Imports System.IO

Public Class MsgPerformanceSubscribe
    Inherits Message

#Region " Message format version "

    Private Const mciMessageVersion As Int16 = 1
    'V2 changes ----------------
    'V3 changes ----------------

#End Region

#Region " Declarations "

#End Region

#Region " Constructors "

    Public Sub New()

        MyBase.New(MessageType.PerformanceSubscribe, MessageCategory.Misc, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(MessageType.PerformanceSubscribe, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)

    End Sub

#End Region

#Region " Overrides "

    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As MemoryStream

        loMemoryStream = New MemoryStream()

        ' An empty MemoryStream gives a zero-length array, so the message body is zero bytes long.
        Return loMemoryStream.ToArray()

    End Function

    ''' <summary>
    ''' Nothing is read, so any payload bytes are ignored.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

    End Sub

#End Region

End Class
