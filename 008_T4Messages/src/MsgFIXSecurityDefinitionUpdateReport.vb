''' <summary>
''' Reuses MsgFIXSecurityDefinition with its own message type and no members of its own, so all
''' building and parsing comes from that class.
''' </summary>
Public Class MsgFIXSecurityDefinitionUpdateReport
    Inherits MsgFIXSecurityDefinition

    Public Sub New()
        MyBase.New(MessageType.FIXSecurityDefinitionUpdateReport)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.FIXSecurityDefinitionUpdateReport, piMessageVersion, pbData)
    End Sub
End Class
