Imports System.Xml
Imports T4.API

Public Class HashArrayListTests

    <Fact>
    Public Sub KeepsInsertionOrderAndFindsByKey()
        Dim loList As New HashArrayList
        loList.Add("a", "A")
        loList.Add("b", "B")
        loList.Add("c", "C")
        loList.Add("b2", "B")
        Assert.Equal(3, loList.Count)
        Assert.Equal("b2", loList(1))
        Assert.Equal("c", loList("C"))
        Assert.Null(loList("X"))

        loList.Remove(0)
        Assert.False(loList.Contains("A"))
        Assert.Null(loList("A"))
        Assert.Equal(New Object() {"b2", "c"}, loList.CloneArray.ToArray)
        Assert.Equal(2, loList.CloneHash.Count)
    End Sub

End Class

Public Class APIConfigurationTests

    Private Const mcsServers As String = "<T4API URL='http://firm.example' ServerDate='2026-12-14T08:30:00'>" &
        "<Connections><Server Description='One' Type='SocketConnection' HostAddress='127.0.0.1:1' Timer='1000' />" &
        "<Server Description='Two' Type='SocketConnection' HostAddress='127.0.0.1:2' /></Connections>" &
        "<ChartDataConnections><Server Description='Chart' Type='SocketConnection' HostAddress='127.0.0.1:3' /></ChartDataConnections>" &
        "<NewVersion Version='2.1.0' URL='http://firm.example/new' /></T4API>"

    <Fact>
    Public Sub ReadsTheServerList()
        Dim loDoc As New XmlDocument
        loDoc.LoadXml(mcsServers)
        Dim loConfig As New APIConfiguration(loDoc.DocumentElement)

        Assert.Equal(2, loConfig.Connections.Count)
        Assert.Equal("Two", loConfig.Connections(1).Description)
        Assert.Equal("1000", loConfig.Connections(0)("Timer"))
        Assert.Equal("127.0.0.1:3", loConfig.ChartDataConnections(0)("HostAddress"))
        Assert.Equal("2.1.0", loConfig.NewVerion("Version"))
        Assert.Equal("", loConfig.NewVerion("MinVersion"))
        Assert.Equal("http://firm.example", loConfig.URL)
        Assert.Equal(New Date(2026, 12, 14, 8, 30, 0), loConfig.ServerDate)

        loDoc.LoadXml("<T4API />")
        Assert.Equal(0, New APIConfiguration(loDoc.DocumentElement).ChartDataConnections.Count)
    End Sub

End Class
