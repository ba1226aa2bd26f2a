Imports T4
Imports T4.API

''' <summary>
''' Each dialog opens on this thread (under Xvfb) against the stand-in T4 server and is filled in
''' from a timer that ticks inside its modal loop.
''' </summary>
Public Class DialogTests
    Inherits StandInTests

    ''' <summary>
    ''' Calls poStep with the open form named psForm on every tick until it returns True.
    ''' </summary>
    Private Shared Function Drive(ByVal psForm As String, ByVal poStep As Func(Of Form, Boolean)) As Timer
        ' A Windows Forms timer ticks on this thread's message loop. The modal loop of ShowDialog
        ' pumps that loop, so the steps run while Login or a picker call is still blocked.
        Dim loTimer As New Timer With {.Interval = 200}
        AddHandler loTimer.Tick, Sub()
                                     ' Copied to an array because a step may close a form, which
                                     ' changes OpenForms during the loop.
                                     For Each loForm As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToArray
                                         ' Keeps ticking while the step returns False, so a step
                                         ' can wait for lists that load from the server.
                                         If loForm.Name = psForm AndAlso loForm.Visible AndAlso poStep(loForm) Then loTimer.Stop()
                                     Next
                                 End Sub
        loTimer.Start()
        ' Returned so a caller can stop a timer whose step never returns True.
        Return loTimer
    End Function

    Private Shared Function Ctl(Of T As Control)(ByVal poForm As Form, ByVal psName As String) As T
        ' Searches nested controls as well. An unknown name fails with an index error, which ends
        ' the test.
        Return DirectCast(poForm.Controls.Find(psName, True)(0), T)
    End Function

    ''' <summary>
    ''' Clicks OK; False while a message box keeps the button from taking the click.
    ''' </summary>
    Private Shared Function Click(ByVal poForm As Form) As Boolean
        Dim loOK As Button = Ctl(Of Button)(poForm, "cmdOK")
        If Not loOK.CanSelect Then Return False
        ' PerformClick runs the form's OK handler within this tick.
        loOK.PerformClick()
        Return True
    End Function

    ''' <summary>
    ''' Selects the first item of the list that poMatch accepts; False while there is none.
    ''' </summary>
    Private Shared Function Pick(ByVal poList As ListControl, ByVal poMatch As Func(Of Object, Boolean)) As Boolean
        ' ListControl has no Items collection, so the list is cast to its concrete type.
        Dim loItems As IList = If(TypeOf poList Is ListBox, CType(CType(poList, ListBox).Items, IList), CType(CType(poList, ComboBox).Items, IList))
        For Each loItem As Object In loItems
            If poMatch(loItem) Then
                ' Assigning only when the index differs leaves an existing selection alone on
                ' later ticks.
                If poList.SelectedIndex <> loItems.IndexOf(loItem) Then poList.SelectedIndex = loItems.IndexOf(loItem)
                Return True
            End If
        Next
        Return False
    End Function

    <Fact>
    Public Sub TheLoginDialogRenewsAnExpiredPasswordAndGivesAConnectedHost()
        Drive("frmLogin", Function(poForm)
                              Ctl(Of TextBox)(poForm, "txtFirm").Text = "DemoFirm"
                              Ctl(Of TextBox)(poForm, "txtUsername").Text = "expired"
                              Ctl(Of TextBox)(poForm, "txtPassword").Text = "Expired1"
                              Return Click(poForm)
                          End Function)
        ' Message boxes have no name: each one ("Password Expired", "Password Changed") is closed.
        Dim loBoxes As Timer = Drive("", Function(poForm)
                                             poForm.Close()
                                             Return False
                                         End Function)
        Drive("frmLogin", Function(poForm)
                              ' Waits until the login form shows its password change panel after
                              ' the expired notice, then submits the new password.
                              If Not Ctl(Of Panel)(poForm, "pnlChangePass").Visible Then Return False
                              Ctl(Of TextBox)(poForm, "txtOldPass").Text = "Expired1"
                              Ctl(Of TextBox)(poForm, "txtNewPass").Text = "Renewed22"
                              Ctl(Of TextBox)(poForm, "txtNewPass2").Text = "Renewed22"
                              Return Click(poForm)
                          End Function)
        ' Blocks in the login dialog while the three timers drive it, and returns only after the
        ' renewal.
        Dim loHost As Host = Host.Login(APIServerType.Live, mcsApp, mcsLicense)
        loBoxes.Stop()
        Assert.NotNull(loHost)
        moHosts.Add(loHost)
        Assert.Equal("U1004", loHost.UserID)
        Assert.True(loHost.IsInRole("Trading"))
    End Sub

    <Fact>
    Public Sub TheChangePasswordDialogGivesTheServersResult()
        Dim loHost As Host = Login("demo", "Demo1234")
        Drive("frmChangePassword", Function(poForm)
                                       Ctl(Of TextBox)(poForm, "txtOldPass").Text = "Demo1234"
                                       Ctl(Of TextBox)(poForm, "txtNewPass").Text = "Newpass12"
                                       Ctl(Of TextBox)(poForm, "txtNewPass2").Text = "Newpass12"
                                       Return Click(poForm)
                                   End Function)
        Assert.True(loHost.ChangePassword())
        Assert.Equal("Newpass12", moServer.World.Firms(0).GetUser("demo").Password)
    End Sub

    <Fact>
    Public Sub TheAccountPickerGivesTheChosenAccount()
        Dim loHost As Host = Login("demo", "Demo1234")
        ' AndAlso clicks OK only once the account has been selected. Until it appears, the step
        ' returns False and retries on the next tick.
        Drive("frmAccountPicker", Function(poForm) Pick(Ctl(Of ListBox)(poForm, "lstAccount"), Function(a) CType(a, Account).AccountID = "D1002") AndAlso Click(poForm))
        Assert.Equal("D1002", loHost.Accounts.AccountPicker(Nothing).AccountID)
    End Sub

    <Fact>
    Public Sub TheContractAndMarketPickersLoadFromTheServerAndGiveTheChosenItem()
        Dim loHost As Host = Login("demo", "Demo1234")
        ' Selecting the exchange loads its contracts. The contract step waits until CL is listed,
        ' and OK is clicked only after both are picked.
        Drive("frmContractPicker", Function(poForm)
                                       Return Pick(Ctl(Of ComboBox)(poForm, "cboExchange"), Function(e) CType(e, Exchange).ExchangeID = "NYMEX") AndAlso
                                              Pick(Ctl(Of ListBox)(poForm, "lstContract"), Function(c) CType(c, Contract).ContractID = "CL") AndAlso
                                              Click(poForm)
                                   End Function)
        Assert.Equal("CL", loHost.MarketData.ContractPicker(Nothing).ContractID)

        ' The market picker shows the market list, so selecting ES loads its markets, and the
        ' market step waits until the wanted market appears.
        Drive("frmContractPicker", Function(poForm)
                                       Return Pick(Ctl(Of ComboBox)(poForm, "cboExchange"), Function(e) CType(e, Exchange).ExchangeID = "CME_Eq") AndAlso
                                              Pick(Ctl(Of ListBox)(poForm, "lstContract"), Function(c) CType(c, Contract).ContractID = "ES") AndAlso
                                              Pick(Ctl(Of ListBox)(poForm, "lstMarket"), Function(m) CType(m, Market).MarketID = "XCME_Eq ES (M27)") AndAlso Click(poForm)
                                   End Function)
        Dim loMarket As Market = loHost.MarketData.MarketPicker(Nothing)
        Assert.Equal("XCME_Eq ES (M27)", loMarket.MarketID)
        Assert.Equal(25, loMarket.Numerator)
    End Sub

End Class
