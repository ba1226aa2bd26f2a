' Holds the request ID, status and flags common to chart data replies and forwards both
' constructor forms to Message. The parsing form passes the read version, the subclass's latest
' version and the raw bytes.
Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory

Public Class MsgChartDataResponseBase
    Inherits Message

    Public RequestID As String
    Public Status As ChartRequestStatus
    Public Flags As ChartDataResponseFlags

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Short)
        MyBase.new(penMsgType, penCatagory, piMessageVersion)
    End Sub

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piReadMessageVersion, piLatestMessageVersion, pbData, True, False)
    End Sub

End Class
