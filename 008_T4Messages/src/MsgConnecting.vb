Imports System

Imports System.IO

' NOTE: MsgConnecting and MsgDisconnecting are never saved nor transmitted
Public Class MsgConnecting
    Inherits Message

    ''' <summary>
    ''' This is the version this class writes. The parsing constructor passes both the received
    ''' version and this one to the base.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

#Region " Public Methods"
    Public Sub New()
        MyBase.New(MessageType.Connecting, MessageCategory.Misc, mciMessageVersion)
    End Sub ' New

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.Connecting, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub ' New
#End Region ' Public Methods

#Region "Message Handlers"
    Protected Overrides Sub InitMessageData()
        ' nothing
    End Sub ' InitMessageData

    ''' <summary>
    ''' The message has no body, so the payload is always an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mdStream As New MemoryStream

        Return mdStream.ToArray()
    End Function ' BuildMessageBytes

    ''' <summary>
    ''' Any received payload is ignored, since there are no fields to fill.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' nothing
    End Sub ' ParseMessageBytes
#End Region ' Message Handlers

End Class ' MsgConnecting
