''' <summary>
''' Asks for the current password and a new one twice, sends the change through the user and waits
''' for the server's answer. Display returns True only when the server accepted the new password.
''' </summary>
Friend Class frmChangePassword

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    initializeScreenText()

  End Sub

  Private WithEvents moUser As User

#Region "Public Methods"

  Friend Function Display(ByVal poHost As Host, ByVal poUser As User) As Boolean
    moUser = poUser
    mbSuccess = False
    lblDescription.Text = poHost.GetPasswordComplexityDescriptionDisplay
    TopMost = True
    ShowDialog()
    moUser = Nothing
    Return mbSuccess
  End Function

#End Region

#Region "Private Methods"

  Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
    If txtNewPass.Text <> txtNewPass2.Text Then
      ShowError(ResourceManager.GetResourceString(Me.GetType, "The new passwords do not match"))
      Return
    End If
    If txtNewPass.Text = txtOldPass.Text Then
      ShowError(ResourceManager.GetResourceString(Me.GetType, "Your new password can not be the same as your current password"))
      Return
    End If

    ' "" means the request went to the server; its answer arrives through PasswordChangeResponse.
    Dim lsError As String = moUser.ChangePassword(txtOldPass.Text, txtNewPass.Text)
    If lsError <> "" Then
      ShowError(lsError)
    Else
      SetWaiting(True)
    End If
  End Sub

  Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
    Me.Hide()
  End Sub

  Private Delegate Sub PasswordChangeDelegate(ByVal penResult As LoginResult)

  ''' <summary>
  ''' The answer arrives on the API's thread, so it is handled on the window's thread.
  ''' </summary>
  Private Sub moUser_PasswordChangeResponse(ByVal poUser As User, ByVal penResult As LoginResult) Handles moUser.PasswordChangeResponse
    If Me.IsHandleCreated Then
      Me.BeginInvoke(New PasswordChangeDelegate(AddressOf PasswordChanged), penResult)
    End If
  End Sub

  Private Sub PasswordChanged(ByVal penResult As LoginResult)
    SetWaiting(False)
    If penResult = LoginResult.Success Then
      mbSuccess = True
      Me.Hide()
    Else
      ShowError(ResourceManager.GetResourceString(Me.GetType, "Password Change Failed") & ": " & penResult.ToString)
    End If
  End Sub

  Private Sub ShowError(ByVal psText As String)
    lblStatus.Text = psText
    txtNewPass.Text = ""
    txtNewPass2.Text = ""
    txtNewPass.Select()
  End Sub

  Private Sub SetWaiting(ByVal pbWaiting As Boolean)
    cmdOK.Enabled = Not pbWaiting
    If pbWaiting Then lblStatus.Text = ResourceManager.GetResourceString(Me.GetType, "Please wait", ResourceStringFormatType.Ellipsis)
  End Sub

  Protected Sub initializeScreenText()
    Text = ResourceManager.GetResourceString(Me.GetType, "Change Password")
    lblOldPass.Text = ResourceManager.GetResourceString(Me.GetType, "Current Password", ResourceStringFormatType.Colon)
    lblNewPass.Text = ResourceManager.GetResourceString(Me.GetType, "New Password", ResourceStringFormatType.Colon)
    lblNewPass2.Text = ResourceManager.GetResourceString(Me.GetType, "Confirm Password", ResourceStringFormatType.Colon)
    cmdOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")
    cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
  End Sub

#End Region

#Region "Private Member Variables"

  Private mbSuccess As Boolean

#End Region

End Class
