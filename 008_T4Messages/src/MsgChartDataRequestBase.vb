' Holds the fields shared by the chart request messages and forwards both constructor forms to
' Message. Subclasses serialise RequestID, ExchangeID and ContractID themselves, and in the
' subclasses here MostRecentAllowedTime appears only in their XML.
Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory

Public Class MsgChartDataRequestBase
    Inherits Message

    Public RequestID As String
    Public ExchangeID As String
    Public ContractID As String
    Public MostRecentAllowedTime As Date

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Short)
        MyBase.new(penMsgType, penCatagory, piMessageVersion)
    End Sub

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piReadMessageVersion, piLatestMessageVersion, pbData, True, False)
    End Sub

End Class
