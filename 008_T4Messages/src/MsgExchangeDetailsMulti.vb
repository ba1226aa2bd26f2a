''' <summary>
''' Message array for exchange details that adds no fields of its own and passes its type and Depth
''' category to MessageArray.
''' </summary>
<Obsolete("This class not needed when 4.1.0 is minimum version.")>
Public Class MsgExchangeDetailsMulti
    Inherits MessageArray

    Public Sub New()
        MyBase.New(MessageType.ExchangeDetailsMulti, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ExchangeDetailsMulti, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

End Class
