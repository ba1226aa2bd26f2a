''' <summary>
''' Abstract base for market messages that adds a MarketID string and a MarketIdent integer to
''' Message and forwards both construction paths unchanged to the base class.
''' </summary>
Public MustInherit Class MsgMarketBase
    Inherits Message

    'Persistent Message Data:
    Public MarketID As String
    Public MarketIdent As Integer

    Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short)
        MyBase.new(penType, penCategory, piMessageVersion)
    End Sub

    ''' <summary>
    ''' Forwards the parse and keep-binary flags with their defaults of True and False.
    ''' </summary>
    Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData As Byte(), Optional ByVal pbParse As Boolean = True, Optional ByVal pbKeepBinary As Boolean = False)
        MyBase.new(penType, penCategory, piReadMessageVersion, piLatestMessageVersion, pbData, pbParse, pbKeepBinary)
    End Sub

End Class
