Public Class FactoryTests

    ''' <summary>
    ''' Each number the factory handles builds a message reporting that number, and each message
    ''' class is built back by the factory from its own number.
    ''' </summary>
    <Fact>
    Public Sub EachTypeNumberBuildsItsOwnClass()
        Dim loWrong As New List(Of String)
        For Each lenType As MessageType In [Enum].GetValues(GetType(MessageType))
            Dim loMsg = Message.GetMessageFromMessageType(lenType, 1S, New Byte() {})
            If loMsg IsNot Nothing AndAlso loMsg.MessageType <> lenType Then loWrong.Add(lenType.ToString & " builds " & loMsg.GetType.Name)
        Next
        For Each loType In GetType(Message).Assembly.GetTypes()
            If loType.IsAbstract OrElse Not GetType(Message).IsAssignableFrom(loType) OrElse loType.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
            Dim lenOwn = CType(Activator.CreateInstance(loType), Message).MessageType
            Dim loBuilt = Message.GetMessageFromMessageType(lenOwn, 1S, New Byte() {})
            If loBuilt Is Nothing OrElse loBuilt.GetType IsNot loType Then loWrong.Add(loType.Name & " not built from " & lenOwn.ToString)
        Next
        Assert.Empty(loWrong)
    End Sub

End Class
