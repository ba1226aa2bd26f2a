Imports T4.Message

Imports Microsoft.Win32

Imports System.Globalization

Partial Friend Class frmLogin

#Region "Private Members"

    Private WithEvents moHost As Host
    Private WithEvents moAccounts As AccountList

    Private msAppName As String
    Private msAppLicense As String
    Private menServer As APIServerType
    Private mbFirstPaint As Boolean = True
    Private mbFailed As Boolean = False
    Private mblnSubscribeToAccounts As Boolean

    ''' <summary>
    ''' Count of AccountComplete events, the count at the last load tick, and the number of load
    ''' ticks without progress.
    ''' </summary>
    Private miAccountsLoadedCount As Integer
    Private miLastAccountsLoadedCount As Integer
    Private miAccountLoadPass As Integer


    Private meLoginMode As LoginMode = LoginMode.Login

    Private mblnProcessLogin As Boolean = False

    Private moInitCultureInfo As CultureInfo

#End Region


#Region "Public Enums"

    ''' <summary>
    ''' Selects which panel Login reads. ChangePassword sends the new password to Host.
    ''' </summary>
    Public Enum LoginMode
        Login = 0
        ChangePassword = 1
    End Enum

#End Region

#Region "DelegatesAndEvents"

    Private Delegate Sub AccountCompleteDelegate(ByVal poAccounts As AccountList.UpdateList)
    Private Delegate Sub LoginFailureDelegate(ByVal penReason As LoginResult)
    Private Delegate Sub OnNotificationDelegate(ByVal psText As String)

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The culture list is still empty here, so this only loads the screen text for the current
        ' resource culture.
        ApplyCulture()

        ' These heights override the designer sizes. The login panel must fit lblLocks at 101 + 29
        ' = 130. The change panel must fit the link at 106 + 16 = 122.
        Me.pnlLogin.Height = 136
        Me.pnlChangePass.Height = 124

        Try
            Me.moInitCultureInfo = CultureInfo.CurrentUICulture

        Catch ex As Exception
            Trace.WriteLine("frmLogin::New Error: " & ex.ToString, "Error")
        End Try

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Shows the dialog modally and returns the connected Host, or Nothing on cancel or failure.
    ''' </summary>
    Public Function Display(ByVal penServer As APIServerType, _
                            ByVal psAppName As String, _
                            ByVal psAppLicense As String, _
                            ByVal pblnSubscribeToAccounts As Boolean, _
                            ByVal pbIncludeTestEnvironments As Boolean) As T4.API.Host


        If Control.IsKeyLocked(Keys.CapsLock) Then
            Me.lblLocks.Text = ResourceManager.GetResourceString(Me.GetType, "CapsLock on")
        Else
            Me.lblLocks.Text = ""
        End If

        Me.msAppName = psAppName
        Me.msAppLicense = psAppLicense
        Me.menServer = penServer

        Me.mblnSubscribeToAccounts = pblnSubscribeToAccounts

        Me.InitDialog(psAppName, pbIncludeTestEnvironments)
        Me.ShowDialog()

        If Me.moHost Is Nothing Then
            Display = Nothing
        Else
            Display = Me.moHost
        End If

        ' Setting a WithEvents field to Nothing unhooks its handlers, so after returning, this
        ' form no longer reacts to the caller's host. The caller now owns it.
        Me.moHost = Nothing

    End Function

    Private Sub InitDialog(ByVal psAppName As String, ByVal pbIncludeTestEnvironments As Boolean)
        Dim penStoredType As APIServerType

        Me.Text = ResourceManager.GetResourceString(Me.GetType, "Login")
        Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")

        ' When the caller fixes the server, the selector is hidden and the form shrinks by the
        ' selector's height. Otherwise the user picks, and the last used server is preselected.
        If Me.menServer = APIServerType.SERVER_TYPE_UNSET Then

            ' The stored server type must be read before GetLastFirm and GetLastUsername, because
            ' those choose their registry key from menServer.
            penStoredType = Me.GetLastServerType

            If penStoredType <> APIServerType.SERVER_TYPE_UNSET Then
                Me.menServer = penStoredType
            End If

            Me.cboServer.Items.Add(APIServerType.SERVER_TYPE_LIVE.ToString)
            Me.cboServer.Items.Add(APIServerType.SERVER_TYPE_SIMULATION.ToString)

            ' Test and Mirror are offered only when the caller asks for test environments.
            If pbIncludeTestEnvironments Then
                Me.cboServer.Items.Add(APIServerType.SERVER_TYPE_TEST.ToString)
                Me.cboServer.Items.Add(APIServerType.SERVER_TYPE_MIRROR.ToString)
            End If

            If Me.menServer <> APIServerType.SERVER_TYPE_UNSET Then
                Me.cboServer.SelectedItem = Me.menServer.ToString
                Me.txtFirm.Focus()
            Else
                ' With no stored or passed server, the first entry, Live, is preselected.
                Me.cboServer.SelectedIndex = 0
            End If

        Else

            Me.pnlServer.Visible = False
            Me.Height -= Me.pnlServer.Height
        End If

        Me.pnlLogin.Visible = True
        Me.meLoginMode = LoginMode.Login
        Me.pnlChangePass.Visible = False

        ' Firm and username are read once, from the environment chosen at this point.
        Me.txtFirm.Text = Trim(Me.GetLastFirm)
        Me.txtUsername.Text = Trim$(Me.GetLastUsername)


        Try

            Me.cboCultureName.Sorted = True
            Me.cboCultureName.Items.AddRange(ResourceManager.GetSupportedCultures)


            Dim moCurrentCultureInfo As Globalization.CultureInfo
            Dim lastCultureName As String = Me.GetLastCultureName

            moCurrentCultureInfo = CultureInfo.CurrentUICulture

            ' The language list is shown only when a saved culture differs from the current UI
            ' culture and is among the supported cultures.
            If moCurrentCultureInfo.Name <> lastCultureName Then
                For Each item As CultureItem In Me.cboCultureName.Items
                    If lastCultureName = item.Name Then
                        Me.cboCultureName.SelectedItem = item
                        Me.cboCultureName.Visible = True
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            Trace.WriteLine("frmLogin::InitDialog Culture Error: " & ex.ToString, "Error")
        End Try

        Me.txtPassword.Text = ""

    End Sub

    Private Sub frmLogin_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Once ProcessLogin has run, the host must survive closing so Display can return it.
        ' Before that point, closing disposes any half-connected host.
        If Not Me.mblnProcessLogin Then
            Me.tmrTimer.Stop()
            Me.Cursor = Cursors.Default

            If Me.moHost IsNot Nothing Then
                Me.moHost.Dispose()
                Me.moHost = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' KeyPreview is on, so this runs for keys typed into any child control. That keeps the Caps
    ''' Lock warning current.
    ''' </summary>
    Private Sub frmLogin_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If Control.IsKeyLocked(Keys.CapsLock) Then
            Me.lblLocks.Text = ResourceManager.GetResourceString(Me.GetType, "CapsLock on")
        Else
            Me.lblLocks.Text = ""
        End If

    End Sub

    Private Sub frmLogin_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        ' Focus calls made before the form is visible have no effect, so the first field to fill
        ' is chosen on the first paint.
        If Me.mbFirstPaint Then
            Me.mbFirstPaint = False
            If Me.txtFirm.Text <> "" Then
                If Me.txtUsername.Text <> "" Then
                    Me.txtPassword.Focus()
                Else
                    Me.txtUsername.Focus()
                End If
            Else
                Me.txtFirm.Focus()
            End If
        End If

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Me.Login()

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        ' Hiding the modal form ends ShowDialog in Display; FormClosing then disposes any host not
        ' yet handed over.
        Me.Hide()

    End Sub

    Private Sub cmdSkip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSkip.Click

        ' cmdSkip also carries DialogResult.Cancel, so the dialog closes after this click.
        ' ProcessLogin sets mblnProcessLogin first, so the host is kept.
        Me.ProcessLogin()

    End Sub

    Private Sub Password_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
            Handles txtPassword.KeyPress, txtNewPass.KeyPress, txtNewPass2.KeyPress

        If e.KeyChar = Microsoft.VisualBasic.Chr(Keys.Enter) Then
            Me.Login()
        End If

    End Sub

#End Region

#Region "T4 API Host"

    Private Sub moHost_Notification(ByVal psText As String, ByVal pbImportant As Boolean, ByVal psExchangeID As String, ByVal psMarketID As String) _
    Handles moHost.Notification

        ' Only important messages that are not tied to an exchange or market are shown during
        ' login.
        If pbImportant AndAlso String.IsNullOrEmpty(psExchangeID) AndAlso String.IsNullOrEmpty(psMarketID) Then

            ' BeginInvoke needs a window handle. Before the handle exists, the handler runs inline
            ' on the calling thread. After that, host events are marshalled to the UI thread.
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New OnNotificationDelegate(AddressOf OnNotification), New Object() {psText})
            Else
                Me.OnNotification(psText)
            End If

        End If

    End Sub

    Private Sub OnNotification(ByVal psText As String)

        Dim strButtons As MsgBoxStyle
        Dim strTitle As String
        Dim strPrompt As String

        ' TopMost is cleared so the system-modal box can appear above this dialog.
        Me.TopMost = False

        strTitle = ResourceManager.GetResourceString(Me.GetType, "Notification")
        strPrompt = psText

        strButtons = MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly + MsgBoxStyle.SystemModal
        MsgBox(strPrompt, strButtons, strTitle)

    End Sub

    Private Sub moHost_LoginFailure(ByVal penReason As LoginResult) Handles moHost.LoginFailure

        If Me.IsHandleCreated Then
            Me.BeginInvoke(New LoginFailureDelegate(AddressOf LoginFailure), New Object() {penReason})
        Else
            Me.LoginFailure(penReason)
        End If

    End Sub

    Private Sub LoginFailure(ByVal penReason As LoginResult)

        Select Case penReason

            Case LoginResult.IncorrectVersion

                Me.tmrTimer.Stop()

                Me.Cursor = System.Windows.Forms.Cursors.Default

                MsgBox(ResourceManager.GetResourceString(Me.GetType, "Login failed due to an incorrect version of the software, please install the latest version"), _
                                MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly + MsgBoxStyle.MsgBoxSetForeground, _
                                ResourceManager.GetResourceString(Me.GetType, "Incorrect Version"))

                ' Hiding the modal form ends ShowDialog in Display.
                Me.Hide()

            Case Else

                Me.LoginFailed(penReason)

        End Select

    End Sub

    Private Sub moHost_LoginSuccess() Handles moHost.LoginSuccess
        If Me.IsHandleCreated Then
            Me.BeginInvoke(New MethodInvoker(AddressOf LoginSuccess))
        Else
            Me.LoginSuccess()
        End If
    End Sub

    ''' <summary>
    ''' Saves the last choices, then either offers a password change when expiry is near or finishes
    ''' the login.
    ''' </summary>
    Private Sub LoginSuccess()

        Dim intDaysExpire As Integer
        Dim selectedCultureItem As CultureItem

        Me.tmrTimer.Stop()

        Try
            Me.SaveUsername(Me.moHost.Username)
            Me.SaveFirm(Me.moHost.Firm)
            Me.SaveLastServerType(Me.moHost.Server)

            If Me.cboCultureName.SelectedItem IsNot Nothing Then
                selectedCultureItem = DirectCast(Me.cboCultureName.SelectedItem, CultureItem)
                Me.SaveLastCultureName(selectedCultureItem.Name)
            End If

        Catch ex As Exception
            Trace.WriteLine("frmLogin::LoginSuccess Error: " & ex.ToString, "Error")
        End Try

        Me.Cursor = System.Windows.Forms.Cursors.Default

        ' TimeSpan.Days truncates toward zero, so the +1 counts a partial day as a whole one.
        ' Expiring in 2 days 5 hours gives 2 + 1 = 3. Expiring in 3 hours gives 0 + 1 = 1.
        intDaysExpire = (Me.moHost.Users(Me.moHost.Username).PwdExpiresAt - Now).Days + 1

        ' Being in ChangePassword mode at success means the Host was built with a new password, so
        ' the change went through.
        If Me.meLoginMode = LoginMode.ChangePassword Then
            MsgBox(ResourceManager.GetResourceString(Me.GetType, "Your password has been changed") & ".", MsgBoxStyle.Information, ResourceManager.GetResourceString(Me.GetType, "Password Changed"))
        End If

        ' A PwdExpiresAt of zero ticks means no expiry date is set, so those users are never
        ' prompted. Otherwise the prompt appears when 7 or fewer days remain.
        If Me.moHost.Users(Me.moHost.Username).PwdExpiresAt.Ticks > 0 AndAlso intDaysExpire <= 7 Then

            Dim strTitle As String
            Dim strPrompt As String
            Dim ctl As System.Windows.Forms.Control

            strTitle = ResourceManager.GetResourceString(Me.GetType, "Change Password")
            strPrompt = ResourceManager.GetResourceString(Me.GetType, "Your current password will expire in") & String.Format(" {0} ", intDaysExpire) & ResourceManager.GetResourceString(Me.GetType, "days") & "."
            Me.txtOldPass.Text = ""
            Me.txtNewPass.Text = ""
            Me.txtNewPass2.Text = ""

            Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter a new password")

            Me.pnlLogin.Visible = False
            Me.pnlChangePass.Visible = True
            Me.meLoginMode = LoginMode.ChangePassword
            ' Skipping is offered only here, because the current password still works.
            Me.cmdSkip.Visible = True
            ctl = Me.txtOldPass

            ' The order of these calls sets the docking order. After them pnlServer is the
            ' backmost control, so it docks first at the top, then pnlChangePass, then pnlLogin.
            ' Only one of the last two is visible at a time.
            Me.pnlLogin.SendToBack()
            Me.pnlChangePass.SendToBack()
            Me.pnlServer.SendToBack()

            Me.cmdSkip.BringToFront()
            Me.fraProgress.Visible = False
            Me.fraPrompt.Visible = True
            Me.cmdOK.Enabled = True
            Me.pnlPrompt.ResumeLayout()
            Me.ResumeLayout()

            If strPrompt <> "" Then
                Me.TopMost = False
                MsgBox(strPrompt, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly + MsgBoxStyle.MsgBoxSetForeground, strTitle)
                Me.TopMost = True
            End If

            If ctl IsNot Nothing Then
                ctl.Select()
            End If

        Else
            Me.ProcessLogin()

        End If

    End Sub

    Private Sub ProcessLogin()

        ' Set before Hide and before the dialog closes, so FormClosing leaves the host alive.
        Me.mblnProcessLogin = True

        If Me.moHost IsNot Nothing Then
            ' Assigning the WithEvents field hooks AccountComplete before any Subscribe call.
            Me.moAccounts = Me.moHost.Accounts

            If Me.mblnSubscribeToAccounts Then
                Me.SubscribeAccounts()
            Else
                Me.Hide()
            End If

        End If

    End Sub

    Private Sub ConnectFailed(ByVal psPrompt As String)

        Me.tmrTimer.Stop()

        Me.Cursor = System.Windows.Forms.Cursors.Default

        ' Both the connect timer and a host failure event can report failure for the same attempt.
        ' mbFailed lets only the first one act, and Login resets it for each attempt.
        If Not Me.mbFailed Then

            Me.mbFailed = True

            Me.SuspendLayout()
            Me.pnlPrompt.SuspendLayout()

            Me.pnlLogin.SendToBack()
            Me.pnlChangePass.SendToBack()
            Me.pnlServer.SendToBack()

            Me.fraProgress.Visible = False
            Me.fraPrompt.Visible = True
            Me.cmdOK.Enabled = True

            Me.pnlPrompt.ResumeLayout()
            Me.ResumeLayout()

            Me.TopMost = False
            MsgBox(psPrompt, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly + MsgBoxStyle.MsgBoxSetForeground, ResourceManager.GetResourceString(Me.GetType, "Login Failed"))
            Me.TopMost = True
            Me.txtUsername.Select()

        End If

    End Sub

    Private Sub LoginFailed(ByVal penReason As LoginResult)

        Dim lblnUserMessage As Boolean
        Dim strTitle As String
        Dim strPrompt As String
        Dim ctl As Control

        lblnUserMessage = False

        Me.tmrTimer.Stop()

        Me.Cursor = System.Windows.Forms.Cursors.Default

        If Not Me.mbFailed Then

            Me.mbFailed = True

            Me.SuspendLayout()
            Me.pnlPrompt.SuspendLayout()

            Select Case penReason

                Case LoginResult.PasswordExpired
                    strTitle = ResourceManager.GetResourceString(Me.GetType, "Password Expired")
                    strPrompt = ResourceManager.GetResourceString(Me.GetType, "Your current password has expired") & "."
                    Me.txtOldPass.Text = ""
                    Me.txtNewPass.Text = ""
                    Me.txtNewPass2.Text = ""
                    Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter a new password")
                    Me.pnlLogin.Visible = False
                    Me.pnlChangePass.Visible = True
                    Me.meLoginMode = LoginMode.ChangePassword
                    ' An expired password cannot be skipped, so the skip button is hidden here.
                    Me.cmdSkip.Visible = False
                    ctl = Me.txtOldPass

                ' The current password is kept; only the reused new password is cleared.
                Case LoginResult.PasswordAlreadyUsed
                    strTitle = ResourceManager.GetResourceString(Me.GetType, "Password Change Failed")
                    strPrompt = ResourceManager.GetResourceString(Me.GetType, "The new password you have entered has already been used") & "."
                    Me.txtNewPass.Text = ""
                    Me.txtNewPass2.Text = ""
                    Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter a new password")
                    Me.pnlLogin.Visible = False
                    Me.pnlChangePass.Visible = True
                    Me.meLoginMode = LoginMode.ChangePassword
                    Me.cmdSkip.Visible = False
                    ctl = Me.txtNewPass

                Case LoginResult.PasswordChangeFailed
                    strTitle = ResourceManager.GetResourceString(Me.GetType, "Password Change Failed")
                    ' If the local complexity check finds nothing, the likely cause is a wrong
                    ' current password, so that hint is shown instead.
                    strPrompt = Me.moHost.CheckPasswordComplexity(Trim(Me.txtUsername.Text), Trim(Me.txtNewPass.Text))
                    If strPrompt = "" Then
                        strPrompt = ResourceManager.GetResourceString(Me.GetType, "Be sure you have specified the correct current password") & "."
                    End If
                    Me.txtOldPass.Text = ""
                    Me.txtNewPass.Text = ""
                    Me.txtNewPass2.Text = ""
                    Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter a new password")
                    Me.pnlLogin.Visible = False
                    Me.pnlChangePass.Visible = True
                    Me.meLoginMode = LoginMode.ChangePassword
                    Me.cmdSkip.Visible = False
                    ctl = Me.txtOldPass

                ' Every login-type failure returns to the login panel with only the password
                ' cleared.
                Case LoginResult.LockedOut
                    lblnUserMessage = True
                    strPrompt = ResourceManager.GetResourceString(Me.GetType, "You have been locked out because of too many failed login attempts. Please contact your administrator to have them reset your user.")
                    strTitle = ResourceManager.GetResourceString(Me.GetType, "Login Failed")
                    Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")
                    Me.pnlChangePass.Visible = False
                    Me.pnlLogin.Visible = True
                    Me.meLoginMode = LoginMode.Login
                    Me.cmdSkip.Visible = False
                    Me.txtPassword.Text = ""
                    ctl = Me.txtPassword

                Case LoginResult.MarketDataNotSetup
                    lblnUserMessage = True
                    strPrompt = ResourceManager.GetResourceString(Me.GetType, "Login Failed") & " (" & penReason.ToString & "). " & ResourceManager.GetResourceString(Me.GetType, "Please login to") & String.Format(" {0} ", Me.moHost.FirmURL) & ResourceManager.GetResourceString(Me.GetType, "and complete the market data setup page.")
                    strTitle = ResourceManager.GetResourceString(Me.GetType, "Login Failed")
                    Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")
                    Me.pnlChangePass.Visible = False
                    Me.pnlLogin.Visible = True
                    Me.meLoginMode = LoginMode.Login
                    Me.cmdSkip.Visible = False
                    Me.txtPassword.Text = ""
                    ctl = Me.txtPassword

                Case Else

                    lblnUserMessage = True
                    strPrompt = ResourceManager.GetResourceString(Me.GetType, "Login Failed") & " (" & penReason.ToString & "). " & ResourceManager.GetResourceString(Me.GetType, "Please check that you have entered the correct username and password.")
                    strTitle = ResourceManager.GetResourceString(Me.GetType, "Login Failed")
                    Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")
                    Me.pnlChangePass.Visible = False
                    Me.pnlLogin.Visible = True
                    Me.meLoginMode = LoginMode.Login
                    Me.cmdSkip.Visible = False
                    Me.txtPassword.Text = ""
                    ctl = Me.txtPassword

            End Select


            Me.pnlLogin.SendToBack()
            Me.pnlChangePass.SendToBack()
            Me.pnlServer.SendToBack()

            Me.fraProgress.Visible = False
            Me.fraPrompt.Visible = True
            Me.cmdOK.Enabled = True

            Me.pnlPrompt.ResumeLayout()
            Me.ResumeLayout()

            If strPrompt <> "" Then
                Me.TopMost = False
                MsgBox(strPrompt, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly + MsgBoxStyle.MsgBoxSetForeground, strTitle)
                Me.TopMost = True
            End If

            If ctl IsNot Nothing Then
                ctl.Select()
            End If

        End If

    End Sub

#End Region

#Region "T4 API AccountList"

    Private Sub moAccounts_AccountComplete(ByVal poAccounts As AccountList.UpdateList) _
    Handles moAccounts.AccountComplete

        If Me.IsHandleCreated Then
            Me.BeginInvoke(New AccountCompleteDelegate(AddressOf AccountComplete), New Object() {poAccounts})
        Else
            Me.AccountComplete(poAccounts)
        End If

    End Sub

    Private Sub AccountComplete(ByVal poAccounts As AccountList.UpdateList)

        Try

            ' Progress is tracked only when this form subscribed the accounts itself.
            If Me.mblnSubscribeToAccounts Then

                If Me.moAccounts IsNot Nothing Then

                    Me.miAccountsLoadedCount += 1
                    ' ProgressBar rejects a Value above Maximum. Maximum is the account count set
                    ' in SubscribeAccounts, so extra completions are clamped.
                    Me.prgProgress.Value = Math.Min(Me.miAccountsLoadedCount, Me.prgProgress.Maximum)
                    ' Replace applies only to the literal "... {0} of {1}", before it is joined to
                    ' the resource text. For example, 3 loaded of 12 gives "Loading Account
                    ' Data... 3 of 12".
                    Me.lblProgress.Text = _
                                                ResourceManager.GetResourceString(Me.GetType, "Loading Account Data") & _
                                                "... {0} of {1}" _
                                                .Replace("{0}", Me.miAccountsLoadedCount).Replace("{1}", Me.moAccounts.Count)
                    Me.lblProgress.Refresh()

                End If
            End If

        Catch ex As Exception
            Trace.WriteLine("frmLogin::AccountComplete Error: " & ex.ToString, "Error")
        End Try

    End Sub

#End Region

#Region "User Preferences"

    Private Function GetLastUsername() As String

        Dim regRoot As RegistryKey
        Dim regT4Sys As RegistryKey

        Try

            regRoot = Registry.CurrentUser
            regT4Sys = Nothing

            Select Case Me.menServer
                Case APIServerType.SERVER_TYPE_LIVE
                    'Live
                    regT4Sys = regRoot.OpenSubKey(gcsRegLiveKeyPath)
                Case APIServerType.SERVER_TYPE_SIMULATION
                    'Sim
                    regT4Sys = regRoot.OpenSubKey(gcsRegSimKeyPath)
                Case APIServerType.SERVER_TYPE_TEST
                    'Test
                    regT4Sys = regRoot.OpenSubKey(gcsRegTestKeyPath)
                Case APIServerType.SERVER_TYPE_MIRROR
                    'Mirror
                    regT4Sys = regRoot.OpenSubKey(gcsRegMirrorKeyPath)
            End Select

            ' When menServer matches no case, or the key does not exist, regT4Sys is Nothing. The
            ' resulting exception is caught and an empty name is returned.
            GetLastUsername = CType(regT4Sys.GetValue("LastUser", ""), String)

        Catch
            GetLastUsername = ""
        Finally
            If regT4Sys IsNot Nothing Then
                regT4Sys.Close()
            End If
        End Try

    End Function

    Private Sub SaveUsername(ByVal psUsername As String)

        Dim regRoot As RegistryKey
        Dim regT4Sys As RegistryKey

        Try

            regRoot = Registry.CurrentUser
            regT4Sys = Nothing

            Select Case Me.menServer
                Case APIServerType.SERVER_TYPE_LIVE
                    'Live
                    regT4Sys = regRoot.OpenSubKey(gcsRegLiveKeyPath, True)
                Case APIServerType.SERVER_TYPE_SIMULATION
                    'Sim
                    regT4Sys = regRoot.OpenSubKey(gcsRegSimKeyPath, True)
                Case APIServerType.SERVER_TYPE_TEST
                    'Test
                    regT4Sys = regRoot.OpenSubKey(gcsRegTestKeyPath, True)
                Case APIServerType.SERVER_TYPE_MIRROR
                    'Mirror
                    regT4Sys = regRoot.OpenSubKey(gcsRegMirrorKeyPath, True)
            End Select

            ' The per-environment key is created on first save. If menServer is unset, regT4Sys
            ' stays Nothing, SetValue throws, and nothing is saved.
            If regT4Sys Is Nothing Then

                Select Case Me.menServer

                    Case APIServerType.SERVER_TYPE_LIVE
                        'Live
                        regT4Sys = regRoot.CreateSubKey(gcsRegLiveKeyPath)

                    Case APIServerType.SERVER_TYPE_SIMULATION
                        'Sim
                        regT4Sys = regRoot.CreateSubKey(gcsRegSimKeyPath)

                    Case APIServerType.SERVER_TYPE_TEST
                        'Test
                        regT4Sys = regRoot.CreateSubKey(gcsRegTestKeyPath)

                    Case APIServerType.SERVER_TYPE_MIRROR
                        'Mirror
                        regT4Sys = regRoot.CreateSubKey(gcsRegMirrorKeyPath)

                End Select

            End If

            regT4Sys.SetValue("LastUser", psUsername)

        Catch
        Finally
            If regT4Sys IsNot Nothing Then
                regT4Sys.Close()
            End If
        End Try

    End Sub



    Private Function GetLastCultureName() As String

        Dim regRoot As RegistryKey
        Dim regT4Sys As RegistryKey

        Try

            regRoot = Registry.CurrentUser
            regT4Sys = Nothing

            Select Case Me.menServer
                Case APIServerType.SERVER_TYPE_LIVE
                    'Live
                    regT4Sys = regRoot.OpenSubKey(gcsRegLiveKeyPath)
                Case APIServerType.SERVER_TYPE_SIMULATION
                    'Sim
                    regT4Sys = regRoot.OpenSubKey(gcsRegSimKeyPath)
                Case APIServerType.SERVER_TYPE_TEST
                    'Test
                    regT4Sys = regRoot.OpenSubKey(gcsRegTestKeyPath)
                Case APIServerType.SERVER_TYPE_MIRROR
                    'Mirror
                    regT4Sys = regRoot.OpenSubKey(gcsRegMirrorKeyPath)
            End Select

            GetLastCultureName = Trim$(CType(regT4Sys.GetValue("LastCultureName", ""), String))

        Catch
            GetLastCultureName = ""
        Finally
            If regT4Sys IsNot Nothing Then
                regT4Sys.Close()
            End If
        End Try

    End Function

    Private Sub SaveLastCultureName(ByVal psLanguage As String)

        Dim regRoot As RegistryKey
        Dim regT4Sys As RegistryKey

        Try

            regRoot = Registry.CurrentUser
            regT4Sys = Nothing

            Select Case Me.menServer
                Case APIServerType.SERVER_TYPE_LIVE
                    'Live
                    regT4Sys = regRoot.OpenSubKey(gcsRegLiveKeyPath, True)
                Case APIServerType.SERVER_TYPE_SIMULATION
                    'Sim
                    regT4Sys = regRoot.OpenSubKey(gcsRegSimKeyPath, True)
                Case APIServerType.SERVER_TYPE_TEST
                    'Test
                    regT4Sys = regRoot.OpenSubKey(gcsRegTestKeyPath, True)
                Case APIServerType.SERVER_TYPE_MIRROR
                    'Mirror
                    regT4Sys = regRoot.OpenSubKey(gcsRegMirrorKeyPath, True)
            End Select

            If regT4Sys Is Nothing Then

                Select Case Me.menServer

                    Case APIServerType.SERVER_TYPE_LIVE
                        'Live
                        regT4Sys = regRoot.CreateSubKey(gcsRegLiveKeyPath)

                    Case APIServerType.SERVER_TYPE_SIMULATION
                        'Sim
                        regT4Sys = regRoot.CreateSubKey(gcsRegSimKeyPath)

                    Case APIServerType.SERVER_TYPE_TEST
                        'Test
                        regT4Sys = regRoot.CreateSubKey(gcsRegTestKeyPath)

                    Case APIServerType.SERVER_TYPE_MIRROR
                        'Mirror
                        regT4Sys = regRoot.CreateSubKey(gcsRegMirrorKeyPath)

                End Select

            End If

            regT4Sys.SetValue("LastCultureName", psLanguage)

        Catch
        Finally
            If regT4Sys IsNot Nothing Then
                regT4Sys.Close()
            End If
        End Try

    End Sub

    Private Function GetLastServerType() As APIServerType

        Dim regRoot As RegistryKey
        Dim regT4Sys As RegistryKey
        Dim lsServerType As String

        Try

            regRoot = Registry.CurrentUser
            regT4Sys = Nothing


            ' The last server type lives under the common key, not under a per-environment key,
            ' because it picks the environment.
            regT4Sys = regRoot.OpenSubKey(gcsRegCommonKeyPath)

            lsServerType = CType(regT4Sys.GetValue("LastServerType", ""), String)

            ' Unknown or empty text maps to SERVER_TYPE_UNSET, which leaves the server choice to
            ' the combo's default.
            If Not [Enum].TryParse(Of APIServerType)(lsServerType, GetLastServerType) Then
                GetLastServerType = APIServerType.SERVER_TYPE_UNSET
            End If

        Catch
            GetLastServerType = APIServerType.SERVER_TYPE_UNSET
        Finally
            If regT4Sys IsNot Nothing Then
                regT4Sys.Close()
            End If
        End Try

    End Function

    Private Sub SaveLastServerType(ByVal peServerType As APIServerType)

        Dim regRoot As RegistryKey
        Dim regT4Sys As RegistryKey

        Try

            regRoot = Registry.CurrentUser
            regT4Sys = Nothing

            regT4Sys = regRoot.OpenSubKey(gcsRegCommonKeyPath, True)

            If regT4Sys Is Nothing Then
                regT4Sys = regRoot.CreateSubKey(gcsRegCommonKeyPath)
            End If

            regT4Sys.SetValue("LastServerType", peServerType.ToString)

        Catch
        Finally
            If regT4Sys IsNot Nothing Then
                regT4Sys.Close()
            End If
        End Try

    End Sub

    Private Function GetLastFirm() As String

        Dim regRoot As RegistryKey
        Dim regT4Sys As RegistryKey

        Try

            regRoot = Registry.CurrentUser
            regT4Sys = Nothing

            Select Case Me.menServer

                Case APIServerType.SERVER_TYPE_LIVE
                    'Live
                    regT4Sys = regRoot.OpenSubKey(gcsRegLiveKeyPath)

                Case APIServerType.SERVER_TYPE_SIMULATION
                    'Sim
                    regT4Sys = regRoot.OpenSubKey(gcsRegSimKeyPath)

                Case APIServerType.SERVER_TYPE_TEST
                    'Test
                    regT4Sys = regRoot.OpenSubKey(gcsRegTestKeyPath)

                Case APIServerType.SERVER_TYPE_MIRROR
                    'Mirror
                    regT4Sys = regRoot.OpenSubKey(gcsRegMirrorKeyPath)

            End Select

            GetLastFirm = CType(regT4Sys.GetValue("LastFirm", ""), String)

        Catch
            GetLastFirm = ""
        Finally
            If regT4Sys IsNot Nothing Then
                regT4Sys.Close()
            End If
        End Try

    End Function

    Private Sub SaveFirm(ByVal psFirm As String)

        Dim regRoot As RegistryKey
        Dim regT4Sys As RegistryKey

        Try

            regRoot = Registry.CurrentUser
            regT4Sys = Nothing

            Select Case Me.menServer
                Case APIServerType.SERVER_TYPE_LIVE
                    'Live
                    regT4Sys = regRoot.OpenSubKey(gcsRegLiveKeyPath, True)
                Case APIServerType.SERVER_TYPE_SIMULATION
                    'Sim
                    regT4Sys = regRoot.OpenSubKey(gcsRegSimKeyPath, True)
                Case APIServerType.SERVER_TYPE_TEST
                    'Test
                    regT4Sys = regRoot.OpenSubKey(gcsRegTestKeyPath, True)
                Case APIServerType.SERVER_TYPE_MIRROR
                    'Mirror
                    regT4Sys = regRoot.OpenSubKey(gcsRegMirrorKeyPath, True)
            End Select

            If regT4Sys Is Nothing Then


                Select Case Me.menServer

                    Case APIServerType.SERVER_TYPE_LIVE
                        'Live
                        regT4Sys = regRoot.CreateSubKey(gcsRegLiveKeyPath)

                    Case APIServerType.SERVER_TYPE_SIMULATION
                        'Sim
                        regT4Sys = regRoot.CreateSubKey(gcsRegSimKeyPath)

                    Case APIServerType.SERVER_TYPE_TEST
                        'Test
                        regT4Sys = regRoot.CreateSubKey(gcsRegTestKeyPath)

                    Case APIServerType.SERVER_TYPE_MIRROR
                        'Mirror
                        regT4Sys = regRoot.CreateSubKey(gcsRegMirrorKeyPath)

                End Select

            End If

            regT4Sys.SetValue("LastFirm", psFirm)

        Catch
        Finally
            If regT4Sys IsNot Nothing Then
                regT4Sys.Close()
            End If
        End Try

    End Sub

#End Region

#Region "Timers"

    ''' <summary>
    ''' With a 1000 ms interval, Step 1 and the designer Maximum of 30, the connection times out
    ''' after about 30 seconds. Reaching Maximum disposes the host and reports failure.
    ''' </summary>
    Private Sub tmrTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrTimer.Tick

        If Me.prgProgress.Value = Me.prgProgress.Maximum Then

            Me.tmrTimer.Stop()
            Me.tmrTimer.Enabled = False

            If Me.moHost IsNot Nothing Then
                Me.moHost.Dispose()
                Me.moHost = Nothing
            End If

            Me.ConnectFailed("Connection Failed")

        Else
            Me.prgProgress.Value += 1
        End If

    End Sub

    ''' <summary>
    ''' Closes the dialog once all accounts have loaded, or once loading has stalled.
    ''' </summary>
    Private Sub tmrAccountLoad_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrAccountLoad.Tick

        Dim blnMaxLoadTimeElapsed As Boolean

        blnMaxLoadTimeElapsed = False

        Try
            ' The timer is stopped while a tick runs and restarted only if loading is not
            ' finished, so ticks never overlap. If moAccounts is Nothing, the timer stays stopped.
            Me.tmrAccountLoad.Stop()

            If Me.moAccounts IsNot Nothing Then

                ' Any change in the completed count resets the idle counter, so the 15 second
                ' limit counts from the last account that loaded, not from the start.
                If Me.miLastAccountsLoadedCount = Me.miAccountsLoadedCount Then
                    Me.miAccountLoadPass += 1
                Else
                    Me.miAccountLoadPass = 0
                    Me.miLastAccountsLoadedCount = Me.miAccountsLoadedCount
                End If

                ' Loading ends when every account has reported or when no new account has
                ' completed for 15000 ms. With the 250 ms interval that is 15000 / 250 = 60 idle
                ' ticks. The division is floating point, so another interval, such as 400, gives
                ' 37.5, which takes 38 ticks.
                If Me.miAccountLoadPass >= (15000 / Me.tmrAccountLoad.Interval) OrElse Me.miAccountsLoadedCount = Me.moAccounts.Count Then
                    blnMaxLoadTimeElapsed = True
                End If

                If blnMaxLoadTimeElapsed Then
                    Me.tmrAccountLoad.Enabled = False
                    Me.Cursor = Cursors.Default
                    Me.Hide()
                Else
                    Me.tmrAccountLoad.Start()
                End If

            End If

        Catch ex As Exception
            Trace.WriteLine("tmrAccountLoad_Tick Error: " & ex.ToString, "Error")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Checks the inputs for the current mode, then builds a new Host. The result arrives through
    ''' the host's events.
    ''' </summary>
    Private Sub Login()

        Dim blnProcessLogin As Boolean = False
        Dim strCurrentPassword As String
        Dim strNewPassword As String
        Dim lsNewPasswordComplexityError As String
        Dim lsNewPassword As String


        ' The combo is read only when visible. Otherwise menServer keeps the value passed to
        ' Display.
        If Me.pnlServer.Visible Then

            Dim lsServerType As String = CStr(Me.cboServer.SelectedItem)

            If lsServerType = APIServerType.SERVER_TYPE_LIVE.ToString Then
                Me.menServer = APIServerType.SERVER_TYPE_LIVE
            ElseIf lsServerType = APIServerType.SERVER_TYPE_SIMULATION.ToString Then
                Me.menServer = APIServerType.SERVER_TYPE_SIMULATION
            ElseIf lsServerType = APIServerType.SERVER_TYPE_TEST.ToString Then
                Me.menServer = APIServerType.SERVER_TYPE_TEST
            ElseIf lsServerType = APIServerType.SERVER_TYPE_MIRROR.ToString Then
                Me.menServer = APIServerType.SERVER_TYPE_MIRROR
            End If

        End If

        If Trim(Me.txtFirm.Text) <> "" Then

            If Trim(Me.txtUsername.Text) <> "" Then

                strCurrentPassword = ""
                strNewPassword = ""

                If Me.meLoginMode = LoginMode.Login Then

                    strCurrentPassword = Trim(Me.txtPassword.Text)

                    If strCurrentPassword <> "" Then

                        blnProcessLogin = True

                    Else

                        MsgBox(ResourceManager.GetResourceString(Me.GetType, "Please enter your password"), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
                        Me.txtPassword.Select()

                    End If

                ElseIf Me.meLoginMode = LoginMode.ChangePassword Then

                    strCurrentPassword = Trim(Me.txtOldPass.Text)

                    If strCurrentPassword <> "" Then

                        If Trim(Me.txtNewPass.Text) <> Trim(Me.txtNewPass2.Text) Then

                            MsgBox(ResourceManager.GetResourceString(Me.GetType, "Your new passwords don't match") & ".  " & ResourceManager.GetResourceString(Me.GetType, "Try again."), _
                                                MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _
                                                ResourceManager.GetResourceString(Me.GetType, "Password Change Failed"))
                            Me.txtNewPass.Text = ""
                            Me.txtNewPass2.Text = ""
                            Me.txtNewPass.Select()

                        ElseIf Trim(Me.txtNewPass.Text) = Trim(Me.txtOldPass.Text) Then

                            MsgBox(ResourceManager.GetResourceString(Me.GetType, "Your new password can not be the same as your current password") & ".  " & ResourceManager.GetResourceString(Me.GetType, "Try again."), _
                                                MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _
                                                ResourceManager.GetResourceString(Me.GetType, "Password Change Failed"))
                            Me.txtNewPass.Text = ""
                            Me.txtNewPass2.Text = ""
                            Me.txtNewPass.Select()

                        Else

                            lsNewPasswordComplexityError = ""
                            lsNewPassword = Trim(Me.txtNewPass.Text)

                            ' The local complexity check needs a host from an earlier attempt.
                            ' Without one, the server alone judges the new password.
                            If Me.moHost IsNot Nothing Then
                                lsNewPasswordComplexityError = Me.moHost.CheckPasswordComplexity(Trim(Me.txtUsername.Text), lsNewPassword)
                            End If

                            If lsNewPasswordComplexityError = "" Then

                                strNewPassword = lsNewPassword
                                blnProcessLogin = True

                            Else

                                Dim lsComplexityMessage As String
                                lsComplexityMessage = Me.moHost.GetPasswordComplexityDescriptionDisplay

                                If lsComplexityMessage <> "" Then

                                    MsgBox(lsComplexityMessage, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ResourceManager.GetResourceString(Me.GetType, "Password Complexity Requirements"))

                                End If

                                Me.txtNewPass.Text = ""
                                Me.txtNewPass2.Text = ""
                                Me.txtNewPass.Select()

                            End If

                        End If

                    Else

                        MsgBox(ResourceManager.GetResourceString(Me.GetType, "Please enter your password"), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ResourceManager.GetResourceString(Me.GetType, "Password Change Failed"))
                        Me.txtOldPass.Select()

                    End If

                End If

                If blnProcessLogin Then

                    Try

                        Me.Cursor = System.Windows.Forms.Cursors.AppStarting
                        Me.lblProgress.Text = ResourceManager.GetResourceString(Me.GetType, "Connecting") & "..."
                        Me.prgProgress.Value = 0
                        Me.cmdOK.Enabled = False
                        Me.fraPrompt.Visible = False
                        Me.fraProgress.Visible = True

                        Me.Refresh()

                        ' The failure flag is cleared before the timer starts, so a timeout during
                        ' this attempt is reported.
                        Me.mbFailed = False
                        Me.tmrTimer.Start()

                        ' Any earlier host is disposed first, so at most one host exists at a
                        ' time.
                        If Me.moHost IsNot Nothing Then
                            Me.moHost.Dispose()
                            Me.moHost = Nothing
                        End If

                        If Me.meLoginMode = LoginMode.Login Then
                            Me.moHost = New Host(Me.menServer, Me.msAppName, Me.msAppLicense, Trim$(Me.txtFirm.Text), Trim$(Me.txtUsername.Text), strCurrentPassword)
                        Else
                            ' The extra new-password argument makes this login also change the
                            ' password.
                            Me.moHost = New Host(Me.menServer, Me.msAppName, Me.msAppLicense, Trim$(Me.txtFirm.Text), Trim$(Me.txtUsername.Text), strCurrentPassword, strNewPassword)
                        End If


                    Catch ex As Exception
                        Me.tmrTimer.Stop()
                        Me.tmrTimer.Enabled = False

                        If Me.moHost IsNot Nothing Then
                            Me.moHost.Dispose()
                            Me.moHost = Nothing
                        End If

                        MsgBox(ResourceManager.GetResourceString(Me.GetType, ex.Message), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ResourceManager.GetResourceString(Me.GetType, "Connection Failed"))
                        Me.Cursor = System.Windows.Forms.Cursors.Default
                        Me.mbFailed = True
                        Me.txtFirm.Focus()
                        Me.txtFirm.SelectAll()
                        Me.cmdOK.Enabled = True
                        Me.fraPrompt.Visible = True
                        Me.fraProgress.Visible = False
                        Me.Refresh()
                    End Try

                End If

            Else

                MsgBox(ResourceManager.GetResourceString(Me.GetType, "Please enter a username"), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
                Me.txtUsername.Select()

            End If

        Else

            MsgBox(ResourceManager.GetResourceString(Me.GetType, "Please enter a firm"), _
            MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
            Me.txtFirm.Select()

        End If

    End Sub

    ''' <summary>
    ''' Starts the stall timer before subscribing, so completions that arrive during the loop are
    ''' counted.
    ''' </summary>
    Private Sub SubscribeAccounts()

        Try

            With Me.tmrAccountLoad
                .Interval = 250
                .Enabled = True
            End With

            With Me.prgProgress
                .Minimum = 0
                ' Maximum equals the account count, so each AccountComplete advances the bar one
                ' step. With no accounts, the first load tick finds 0 = 0 and closes.
                .Maximum = Me.moAccounts.Count
                .Value = 0
            End With

            Me.lblProgress.Text = ResourceManager.GetResourceString(Me.GetType, "Loading Account Data") & "..."
            Me.lblProgress.Refresh()

            Me.tmrAccountLoad.Start()

            ' The host lock is held across every Subscribe call and released in Finally, even if a
            ' call throws.
            Me.moHost.EnterLock("frmLogin::SubscribeAccounts")

            For Each loAccount As Account In Me.moAccounts

                loAccount.Subscribe()

            Next

        Catch ex As Exception
            Trace.WriteLine("frmLogin::SubscribeAccounts Error: " & ex.ToString, "Error")

        Finally
            Me.moHost.ExitLock("frmLogin::SubscribeAccounts")

        End Try

    End Sub

#Region "ScreenText"

    Protected Sub InitializeScreenText()

        Try
            Me.cmdOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")
            Me.cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")

            Me.lblNewPassword.Text = ResourceManager.GetResourceString(Me.GetType, "New Password", ResourceStringFormatType.Colon)
            Me.lblConfirmPassword.Text = ResourceManager.GetResourceString(Me.GetType, "Confirm Password", ResourceStringFormatType.Colon)
            Me.lblCurrentPassword.Text = ResourceManager.GetResourceString(Me.GetType, "Current Password", ResourceStringFormatType.Colon)

            Me.lblUserName.Text = ResourceManager.GetResourceString(Me.GetType, "User Name", ResourceStringFormatType.Colon)
            Me.lblPassword.Text = ResourceManager.GetResourceString(Me.GetType, "Password", ResourceStringFormatType.Colon)
            Me.lblFirm.Text = ResourceManager.GetResourceString(Me.GetType, "Firm", ResourceStringFormatType.Colon)
            Me.lblSystem.Text = ResourceManager.GetResourceString(Me.GetType, "System", ResourceStringFormatType.Colon)

            Me.fraProgress.Text = ResourceManager.GetResourceString(Me.GetType, "Progress", ResourceStringFormatType.Colon)
            Me.lblProgress.Text = ResourceManager.GetResourceString(Me.GetType, "Connecting", ResourceStringFormatType.Ellipsis)

            Me.Text = ResourceManager.GetResourceString(Me.GetType, "Login")
            Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")

        Catch ex As Exception
            Trace.WriteLine("InitializeScreenText Error: " & ex.ToString, "Error")
        End Try

    End Sub

#End Region

    Private Sub llComplexity_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llComplexity.LinkClicked

        Try

            Dim lsComplexityRequirements As String

            lsComplexityRequirements = Me.moHost.GetPasswordComplexityDescriptionDisplay

            If lsComplexityRequirements <> "" Then

                MsgBox(lsComplexityRequirements, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ResourceManager.GetResourceString(Me.GetType, "Password Complexity Requirements"))

            End If


        Catch ex As Exception
            Trace.WriteLine("frmLogin::llComplexity_LinkClicked Error: " & ex.ToString, "Error")
        End Try


    End Sub

    Private Sub cboLanguages_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboCultureName.SelectedIndexChanged
        Try

            Me.ApplyCulture()

        Catch ex As Exception
            Trace.WriteLine("cboLanguages_SelectedIndexChanged Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Private Sub ApplyCulture()

        Try
            If Me.cboCultureName.SelectedItem IsNot Nothing Then

                Dim selectedCultureItem As CultureItem = DirectCast(Me.cboCultureName.SelectedItem, CultureItem)

                ' The culture must be set before InitializeScreenText so the labels are reread in
                ' the new language.
                ResourceManager.CurrentCulture = selectedCultureItem.Name

            End If

            Me.InitializeScreenText()


        Catch ex As Exception
            Trace.WriteLine("frmLogin::ApplyCulture Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Private Sub cboCultureName_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboCultureName.VisibleChanged
        ' The button that reveals the language list is disabled once the list is visible.
        Me.cmdCultureName.Enabled = Not Me.cboCultureName.Visible
    End Sub

    Private Sub cmdCultureName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCultureName.Click

        ' Selecting the first sorted entry raises SelectedIndexChanged, which applies that
        ' culture.
        Me.cboCultureName.SelectedIndex = 0
        Me.cboCultureName.Visible = True

    End Sub

    Private Sub cmdCultureName_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCultureName.GotFocus
        ' The language button never keeps focus, so Enter and typing stay with the form's fields
        ' and OK.
        Me.cmdOK.Focus()
    End Sub

End Class
