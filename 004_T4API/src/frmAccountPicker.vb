''' <summary>
''' A modal dialog that lists a host's accounts and returns either one chosen account or a list of
''' chosen accounts. DisplaySingle and DisplayMultiple fill the list, preselect the caller's
''' defaults and show the form with ShowDialog. Once OK, Cancel or a double-click hides the form,
''' they read the selection. Account detail updates raised by the account list are marshalled onto
''' the form's thread and re-added to the list.
''' </summary>
Friend Class frmAccountPicker

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    initializeScreenText()

  End Sub

  Private WithEvents moAccounts As AccountList

#Region "Public Methods"

  Friend Function DisplaySingle(ByRef poHost As Host, ByRef poDefault As Account) As Account
    Text = ResourceManager.GetResourceString(Me.GetType, "Account Picker")
    lblPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please select an Account", ResourceStringFormatType.None)
    lstAccount.SelectionMode = SelectionMode.One
    moHost = poHost
    moAccounts = poHost.Accounts
    DisplayAccounts()
    SelectAccount(poDefault)
    ' Reset before showing, so that a cancelled or closed dialog returns the default; only OK and
    ' a double-click set it to True.
    mbOK = False
    TopMost = True
    ' ShowDialog returns when a handler calls Hide, and the form and its selection are left intact
    ' to be read below.
    ShowDialog()
    If mbOK Then
      ' If nothing is selected when the dialog is confirmed, SelectedItem is Nothing and so is the
      ' result.
      DisplaySingle = CType(lstAccount.SelectedItem, Account)
    Else
      DisplaySingle = poDefault
    End If
    Close()
  End Function

  Public Function DisplayMultiple(ByRef poHost As Host, ByRef poDefault As ArrayList) As ArrayList
    Text = ResourceManager.GetResourceString(Me.GetType, "Account Picker")
    lblPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please select Accounts", ResourceStringFormatType.None)
    lstAccount.SelectionMode = SelectionMode.MultiExtended
    moHost = poHost
    moAccounts = poHost.Accounts
    DisplayAccounts()
    SelectAccounts(poDefault)
    mbOK = False
    TopMost = True
    ShowDialog()
    If mbOK Then
      Dim oSelected As Account
      Dim oResults As New ArrayList
      ' SelectedItems is copied into a new ArrayList, so the result holds the accounts in the list
      ' box's order.
      For Each oSelected In lstAccount.SelectedItems
        oResults.Add(oSelected)
      Next
      DisplayMultiple = oResults
    Else
      DisplayMultiple = poDefault
    End If
    Close()
  End Function

#End Region

#Region "Private Methods"

  Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
    mbOK = False
    Me.Hide()
  End Sub

  Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
    mbOK = True
    Me.Hide()
  End Sub

  Private Sub lstAccount_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstAccount.DoubleClick
    mbOK = True
    Me.Hide()
  End Sub

  Private Sub DisplayAccounts()
    lstAccount.Items.Clear()
    For Each oAccount As Account In moAccounts
      lstAccount.Items.Add(oAccount)
    Next
  End Sub

  Private Sub SelectAccount(ByRef poAccount As Account)
    ' Any exception while selecting the default is ignored, so a default that cannot be selected
    ' does not stop the dialog.
    If poAccount IsNot Nothing Then
      Try
        lstAccount.SelectedItem = poAccount
      Catch
      End Try
    End If
  End Sub

  Private Sub SelectAccounts(ByRef poAccounts As ArrayList)
    If (poAccounts IsNot Nothing) Then
      Dim oAccount As Account
      Dim i As Integer
      For i = 0 To (poAccounts.Count - 1)
        oAccount = CType(poAccounts.Item(i), Account)
        If (oAccount IsNot Nothing) Then
          Try
            ' IndexOf gives -1 for an account not in the list, and the exception SetSelected then
            ' throws is swallowed, so that account is skipped.
            lstAccount.SetSelected(lstAccount.Items.IndexOf(oAccount), True)
          Catch
          End Try
        End If
      Next i
    End If
  End Sub

  Private Delegate Sub AccountDetailsDelegate(poAccounts As AccountList.UpdateList)

  Private Sub moAccounts_AccountDetails(ByVal poAccounts As AccountList.UpdateList) Handles moAccounts.AccountDetails
    ' Events may arrive off the UI thread, so once a handle exists the update is queued with
    ' BeginInvoke; before that, the list is updated directly.
    If Me.IsHandleCreated Then
      Me.BeginInvoke(New AccountDetailsDelegate(AddressOf AccountDetails), poAccounts)
    Else
      AccountDetails(poAccounts)
    End If
  End Sub

  Private Sub AccountDetails(ByVal poAccounts As AccountList.UpdateList)
    Try
      For Each oAccount As Account In poAccounts
        ' Removing and then re-adding moves an updated account to the end of the list and
        ' refreshes its displayed text. Any error during the update is ignored.
        If lstAccount.Items.Contains(oAccount) Then
          lstAccount.Items.Remove(oAccount)
        End If
        lstAccount.Items.Add(oAccount)
      Next
    Catch ex As Exception
    End Try
  End Sub

  Protected Sub initializeScreenText()
    cmdOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")
    cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
  End Sub

#End Region

#Region "Private Member Variables"

  Private mbOK As Boolean
  Private moHost As Host

#End Region

End Class
