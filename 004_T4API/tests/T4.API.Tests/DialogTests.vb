Imports System.Windows.Forms
Imports T4
Imports T4.API
Imports T4.Messages

''' <summary>
''' Each dialog opens on this thread (under Xvfb) and is filled in from a timer that ticks inside
''' its modal loop, while the server end answers on another thread.
''' </summary>
Public Class DialogTests

    ''' <summary>
    ''' Calls poStep with the open form named psForm on every tick until it returns True.
    ''' </summary>
    Private Shared Sub Drive(ByVal psForm As String, ByVal poStep As Func(Of Form, Boolean))
        Dim loTimer As New Timer With {.Interval = 200}
        AddHandler loTimer.Tick, Sub()
                                     For Each loForm As Form In System.Windows.Forms.Application.OpenForms
                                         If loForm.Name = psForm AndAlso loForm.Visible AndAlso poStep(loForm) Then loTimer.Stop()
                                     Next
                                 End Sub
        loTimer.Start()
    End Sub

    Private Shared Function Ctl(Of T As Control)(ByVal poForm As Form, ByVal psName As String) As T
        Return DirectCast(poForm.Controls.Find(psName, True)(0), T)
    End Function

    <Fact>
    Public Sub TheLoginDialogGivesAConnectedHost()
        Using loServer As New LoopbackServer
            Dim loAnswer As Task = Task.Run(AddressOf loServer.AnswerLogin)
            Drive("frmLogin", Function(poForm)
                                  Ctl(Of TextBox)(poForm, "txtFirm").Text = "Firm"
                                  Ctl(Of TextBox)(poForm, "txtUsername").Text = "trader"
                                  Ctl(Of TextBox)(poForm, "txtPassword").Text = "secret"
                                  Ctl(Of Button)(poForm, "cmdOK").PerformClick()
                                  Return True
                              End Function)
            Dim loHost As Host = Host.Login(APIServerType.Simulator, "TestApp", Guid.NewGuid.ToString)
            Try
                Assert.True(loAnswer.Wait(10000))
                Assert.NotNull(loHost)
                Assert.True(loHost.IsInRole("Trading"))
            Finally
                If loHost IsNot Nothing Then loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheChangePasswordDialogGivesTheServersResult()
        Using loServer As New LoopbackServer
            Dim loHost As Host = loServer.Login()
            Try
                Dim loAnswer As Task = Task.Run(Sub()
                                                    Dim loChange As MsgChangePassword = loServer.Read(Of MsgChangePassword)()
                                                    Assert.Equal("secret", loChange.Password)
                                                    Assert.Equal("Newpass12", loChange.NewPassword)
                                                    loServer.Send(New MsgChangePasswordResponse With {.UserID = "U1", .Result = LoginResult.Success})
                                                End Sub)
                Drive("frmChangePassword", Function(poForm)
                                               Ctl(Of TextBox)(poForm, "txtOldPass").Text = "secret"
                                               Ctl(Of TextBox)(poForm, "txtNewPass").Text = "Newpass12"
                                               Ctl(Of TextBox)(poForm, "txtNewPass2").Text = "Newpass12"
                                               Ctl(Of Button)(poForm, "cmdOK").PerformClick()
                                               Return True
                                           End Function)
                Assert.True(loHost.ChangePassword())
                Assert.True(loAnswer.Wait(10000))
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheAccountPickerGivesTheChosenAccount()
        Using loServer As New LoopbackServer
            Dim loHost As Host = loServer.Login()
            Try
                Drive("frmAccountPicker", Function(poForm)
                                              Ctl(Of ListBox)(poForm, "lstAccount").SelectedIndex = 0
                                              Ctl(Of Button)(poForm, "cmdOK").PerformClick()
                                              Return True
                                          End Function)
                Assert.Equal("A1", loHost.Accounts.AccountPicker(Nothing).AccountID)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheMarketPickerLoadsContractsAndMarketsAndGivesTheChosenMarket()
        Using loServer As New LoopbackServer
            Dim loHost As Host = loServer.Login()
            Try
                Dim loAnswer As Task = Task.Run(Sub()
                                                    Assert.Equal("X", loServer.Read(Of MsgContractRequest)().ExchangeID)
                                                    Dim loContracts As New MsgContractDetailsMulti With {.ExchangeID = "X"}
                                                    loContracts.Add(New MsgContractDetails2 With {.ExchangeID = "X", .ContractID = "C", .Description = "Contract C", .ContractType = ContractType.Future})
                                                    loServer.Send(loContracts)
                                                    Dim loFilter As MsgMarketFilterRequest = loServer.Read(Of MsgMarketFilterRequest)()
                                                    Dim loMarkets As New MsgMarketDetailsMulti With {.FilterID = loFilter.FilterID, .ExchangeID = "X", .ContractID = "C"}
                                                    loMarkets.Add(New MsgMarketDetails With {.MarketID = "M1", .ExchangeID = "X", .ContractID = "C", .Description = "C Mar27", .ContractType = ContractType.Future, .Numerator = 1, .Denominator = 100})
                                                    loServer.Send(loMarkets)
                                                End Sub)
                Drive("frmContractPicker", Function(poForm)
                                               Dim loContracts As ListBox = Ctl(Of ListBox)(poForm, "lstContract")
                                               Dim loMarkets As ListBox = Ctl(Of ListBox)(poForm, "lstMarket")
                                               If loMarkets.Items.Count > 0 Then
                                                   loMarkets.SelectedIndex = 0
                                                   Ctl(Of Button)(poForm, "cmdOK").PerformClick()
                                                   Return True
                                               End If
                                               If loContracts.Items.Count > 0 AndAlso loContracts.SelectedIndex < 0 Then loContracts.SelectedIndex = 0
                                               Return False
                                           End Function)
                Dim loMarket As Market = loHost.MarketData.MarketPicker(Nothing)
                Assert.True(loAnswer.Wait(10000))
                Assert.NotNull(loMarket)
                Assert.Equal("M1", loMarket.MarketID)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

End Class
