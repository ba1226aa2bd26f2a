Partial Friend Class frmContractPicker
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If components IsNot Nothing Then
        components.Dispose()
      End If
      moContracts = Nothing
      moMarkets = Nothing
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.lblExchange = New System.Windows.Forms.Label
    Me.cboExchange = New System.Windows.Forms.ComboBox
    Me.lblSearch = New System.Windows.Forms.Label
    Me.txtSearch = New System.Windows.Forms.TextBox
    Me.chkDescription = New System.Windows.Forms.CheckBox
    Me.lstContract = New System.Windows.Forms.ListBox
    Me.lstMarket = New System.Windows.Forms.ListBox
    Me.cmdOK = New System.Windows.Forms.Button
    Me.cmdCancel = New System.Windows.Forms.Button
    Me.SuspendLayout()
    '
    'lblExchange
    '
    Me.lblExchange.Location = New System.Drawing.Point(8, 12)
    Me.lblExchange.Name = "lblExchange"
    Me.lblExchange.Size = New System.Drawing.Size(80, 20)
    Me.lblExchange.TabIndex = 0
    '
    'cboExchange
    '
    Me.cboExchange.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cboExchange.Location = New System.Drawing.Point(96, 8)
    Me.cboExchange.Name = "cboExchange"
    Me.cboExchange.Size = New System.Drawing.Size(392, 21)
    Me.cboExchange.TabIndex = 1
    '
    'lblSearch
    '
    Me.lblSearch.Location = New System.Drawing.Point(8, 40)
    Me.lblSearch.Name = "lblSearch"
    Me.lblSearch.Size = New System.Drawing.Size(80, 20)
    Me.lblSearch.TabIndex = 2
    '
    'txtSearch
    '
    Me.txtSearch.Location = New System.Drawing.Point(96, 36)
    Me.txtSearch.Name = "txtSearch"
    Me.txtSearch.Size = New System.Drawing.Size(200, 20)
    Me.txtSearch.TabIndex = 3
    '
    'chkDescription
    '
    Me.chkDescription.Location = New System.Drawing.Point(304, 36)
    Me.chkDescription.Name = "chkDescription"
    Me.chkDescription.Size = New System.Drawing.Size(184, 20)
    Me.chkDescription.TabIndex = 4
    '
    'lstContract
    '
    Me.lstContract.IntegralHeight = False
    Me.lstContract.Location = New System.Drawing.Point(8, 64)
    Me.lstContract.Name = "lstContract"
    Me.lstContract.Size = New System.Drawing.Size(236, 240)
    Me.lstContract.TabIndex = 5
    '
    'lstMarket
    '
    Me.lstMarket.IntegralHeight = False
    Me.lstMarket.Location = New System.Drawing.Point(252, 64)
    Me.lstMarket.Name = "lstMarket"
    Me.lstMarket.Size = New System.Drawing.Size(236, 240)
    Me.lstMarket.TabIndex = 6
    '
    'cmdOK
    '
    Me.cmdOK.Location = New System.Drawing.Point(332, 312)
    Me.cmdOK.Name = "cmdOK"
    Me.cmdOK.Size = New System.Drawing.Size(75, 23)
    Me.cmdOK.TabIndex = 7
    '
    'cmdCancel
    '
    Me.cmdCancel.Location = New System.Drawing.Point(413, 312)
    Me.cmdCancel.Name = "cmdCancel"
    Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
    Me.cmdCancel.TabIndex = 8
    Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    '
    'frmContractPicker
    '
    Me.AcceptButton = Me.cmdOK
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.CancelButton = Me.cmdCancel
    Me.ClientSize = New System.Drawing.Size(496, 343)
    Me.Controls.Add(Me.cmdCancel)
    Me.Controls.Add(Me.cmdOK)
    Me.Controls.Add(Me.lstMarket)
    Me.Controls.Add(Me.lstContract)
    Me.Controls.Add(Me.chkDescription)
    Me.Controls.Add(Me.txtSearch)
    Me.Controls.Add(Me.lblSearch)
    Me.Controls.Add(Me.cboExchange)
    Me.Controls.Add(Me.lblExchange)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmContractPicker"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Contract Picker"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

  Friend WithEvents lblExchange As System.Windows.Forms.Label
  Friend WithEvents cboExchange As System.Windows.Forms.ComboBox
  Friend WithEvents lblSearch As System.Windows.Forms.Label
  Friend WithEvents txtSearch As System.Windows.Forms.TextBox
  Friend WithEvents chkDescription As System.Windows.Forms.CheckBox
  Friend WithEvents lstContract As System.Windows.Forms.ListBox
  Friend WithEvents lstMarket As System.Windows.Forms.ListBox
  Friend WithEvents cmdOK As System.Windows.Forms.Button
  Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
