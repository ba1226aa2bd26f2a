Partial Friend Class frmChangePassword
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If components IsNot Nothing Then
        components.Dispose()
      End If
      moUser = Nothing
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.lblOldPass = New System.Windows.Forms.Label
    Me.txtOldPass = New System.Windows.Forms.TextBox
    Me.lblNewPass = New System.Windows.Forms.Label
    Me.txtNewPass = New System.Windows.Forms.TextBox
    Me.lblNewPass2 = New System.Windows.Forms.Label
    Me.txtNewPass2 = New System.Windows.Forms.TextBox
    Me.lblDescription = New System.Windows.Forms.Label
    Me.lblStatus = New System.Windows.Forms.Label
    Me.cmdOK = New System.Windows.Forms.Button
    Me.cmdCancel = New System.Windows.Forms.Button
    Me.SuspendLayout()
    '
    'lblOldPass
    '
    Me.lblOldPass.Location = New System.Drawing.Point(8, 12)
    Me.lblOldPass.Name = "lblOldPass"
    Me.lblOldPass.Size = New System.Drawing.Size(110, 20)
    Me.lblOldPass.TabIndex = 0
    '
    'txtOldPass
    '
    Me.txtOldPass.Location = New System.Drawing.Point(120, 8)
    Me.txtOldPass.Name = "txtOldPass"
    Me.txtOldPass.Size = New System.Drawing.Size(170, 20)
    Me.txtOldPass.TabIndex = 1
    Me.txtOldPass.UseSystemPasswordChar = True
    '
    'lblNewPass
    '
    Me.lblNewPass.Location = New System.Drawing.Point(8, 40)
    Me.lblNewPass.Name = "lblNewPass"
    Me.lblNewPass.Size = New System.Drawing.Size(110, 20)
    Me.lblNewPass.TabIndex = 2
    '
    'txtNewPass
    '
    Me.txtNewPass.Location = New System.Drawing.Point(120, 36)
    Me.txtNewPass.Name = "txtNewPass"
    Me.txtNewPass.Size = New System.Drawing.Size(170, 20)
    Me.txtNewPass.TabIndex = 3
    Me.txtNewPass.UseSystemPasswordChar = True
    '
    'lblNewPass2
    '
    Me.lblNewPass2.Location = New System.Drawing.Point(8, 68)
    Me.lblNewPass2.Name = "lblNewPass2"
    Me.lblNewPass2.Size = New System.Drawing.Size(110, 20)
    Me.lblNewPass2.TabIndex = 4
    '
    'txtNewPass2
    '
    Me.txtNewPass2.Location = New System.Drawing.Point(120, 64)
    Me.txtNewPass2.Name = "txtNewPass2"
    Me.txtNewPass2.Size = New System.Drawing.Size(170, 20)
    Me.txtNewPass2.TabIndex = 5
    Me.txtNewPass2.UseSystemPasswordChar = True
    '
    'lblDescription
    '
    Me.lblDescription.Location = New System.Drawing.Point(8, 92)
    Me.lblDescription.Name = "lblDescription"
    Me.lblDescription.Size = New System.Drawing.Size(282, 80)
    Me.lblDescription.TabIndex = 6
    '
    'lblStatus
    '
    Me.lblStatus.Location = New System.Drawing.Point(8, 176)
    Me.lblStatus.Name = "lblStatus"
    Me.lblStatus.Size = New System.Drawing.Size(282, 32)
    Me.lblStatus.TabIndex = 7
    '
    'cmdOK
    '
    Me.cmdOK.Location = New System.Drawing.Point(134, 212)
    Me.cmdOK.Name = "cmdOK"
    Me.cmdOK.Size = New System.Drawing.Size(75, 23)
    Me.cmdOK.TabIndex = 8
    '
    'cmdCancel
    '
    Me.cmdCancel.Location = New System.Drawing.Point(215, 212)
    Me.cmdCancel.Name = "cmdCancel"
    Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
    Me.cmdCancel.TabIndex = 9
    Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    '
    'frmChangePassword
    '
    Me.AcceptButton = Me.cmdOK
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.CancelButton = Me.cmdCancel
    Me.ClientSize = New System.Drawing.Size(298, 243)
    Me.Controls.Add(Me.cmdCancel)
    Me.Controls.Add(Me.cmdOK)
    Me.Controls.Add(Me.lblStatus)
    Me.Controls.Add(Me.lblDescription)
    Me.Controls.Add(Me.txtNewPass2)
    Me.Controls.Add(Me.lblNewPass2)
    Me.Controls.Add(Me.txtNewPass)
    Me.Controls.Add(Me.lblNewPass)
    Me.Controls.Add(Me.txtOldPass)
    Me.Controls.Add(Me.lblOldPass)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmChangePassword"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Change Password"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

  Friend WithEvents lblOldPass As System.Windows.Forms.Label
  Friend WithEvents txtOldPass As System.Windows.Forms.TextBox
  Friend WithEvents lblNewPass As System.Windows.Forms.Label
  Friend WithEvents txtNewPass As System.Windows.Forms.TextBox
  Friend WithEvents lblNewPass2 As System.Windows.Forms.Label
  Friend WithEvents txtNewPass2 As System.Windows.Forms.TextBox
  Friend WithEvents lblDescription As System.Windows.Forms.Label
  Friend WithEvents lblStatus As System.Windows.Forms.Label
  Friend WithEvents cmdOK As System.Windows.Forms.Button
  Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
