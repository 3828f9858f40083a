Partial Public Class PasswordForm

  'Form overrides dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not (components Is Nothing) Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  Friend WithEvents NewPasswordBox As UtilityLibrary.WinControls.TextBoxEx
  Friend WithEvents ConfirmLabel As System.Windows.Forms.Label
  Friend WithEvents ConfirmBox As UtilityLibrary.WinControls.TextBoxEx
  Friend WithEvents OkButton As PinkieControls.ButtonXP
  Friend WithEvents NewLabel As System.Windows.Forms.Label
  Friend WithEvents CancelBtn As PinkieControls.ButtonXP
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.NewPasswordBox = New UtilityLibrary.WinControls.TextBoxEx
    Me.OkButton = New PinkieControls.ButtonXP
    Me.CancelBtn = New PinkieControls.ButtonXP
    Me.ConfirmBox = New UtilityLibrary.WinControls.TextBoxEx
    Me.NewLabel = New System.Windows.Forms.Label
    Me.ConfirmLabel = New System.Windows.Forms.Label
    Me.SuspendLayout()
    '
    'NewPasswordBox
    '
    Me.NewPasswordBox.AcceptsReturn = True
    Me.NewPasswordBox.Location = New System.Drawing.Point(116, 10)
    Me.NewPasswordBox.MaxLength = 24
    Me.NewPasswordBox.Name = "tbNew"
    Me.NewPasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.NewPasswordBox.Size = New System.Drawing.Size(168, 21)
    Me.NewPasswordBox.TabIndex = 0
    Me.NewPasswordBox.Text = ""
    '
    'OkButton
    '
    Me.OkButton.Location = New System.Drawing.Point(80, 80)
    Me.OkButton.Name = "btnOK"
    Me.OkButton.Size = New System.Drawing.Size(64, 21)
    Me.OkButton.TabIndex = 2
    Me.OkButton.Text = "OK"
    '
    'CancelBtn
    '
    Me.CancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.CancelBtn.Location = New System.Drawing.Point(152, 80)
    Me.CancelBtn.Name = "btnCancel"
    Me.CancelBtn.Size = New System.Drawing.Size(64, 21)
    Me.CancelBtn.TabIndex = 3
    Me.CancelBtn.Text = "Cancel"
    '
    'ConfirmBox
    '
    Me.ConfirmBox.AcceptsReturn = True
    Me.ConfirmBox.Location = New System.Drawing.Point(116, 40)
    Me.ConfirmBox.MaxLength = 24
    Me.ConfirmBox.Name = "tbConfirm"
    Me.ConfirmBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.ConfirmBox.Size = New System.Drawing.Size(168, 21)
    Me.ConfirmBox.TabIndex = 1
    Me.ConfirmBox.Text = ""
    '
    'NewLabel
    '
    Me.NewLabel.AutoSize = True
    Me.NewLabel.Font = New System.Drawing.Font("Tahoma", 8)
    Me.NewLabel.Location = New System.Drawing.Point(12, 12)
    Me.NewLabel.Name = "Label1"
    Me.NewLabel.Size = New System.Drawing.Size(78, 16)
    Me.NewLabel.TabIndex = 5
    Me.NewLabel.Text = "New Password:"
    '
    'ConfirmLabel
    '
    Me.ConfirmLabel.AutoSize = True
    Me.ConfirmLabel.Font = New System.Drawing.Font("Tahoma", 8)
    Me.ConfirmLabel.Location = New System.Drawing.Point(12, 42)
    Me.ConfirmLabel.Name = "Label2"
    Me.ConfirmLabel.Size = New System.Drawing.Size(95, 16)
    Me.ConfirmLabel.TabIndex = 6
    Me.ConfirmLabel.Text = "Confirm Password:"
    '
    'PasswordForm
    '
    Me.AcceptButton = Me.OkButton
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
    Me.CancelButton = Me.CancelBtn
    Me.ClientSize = New System.Drawing.Size(296, 112)
    Me.Controls.Add(Me.ConfirmLabel)
    Me.Controls.Add(Me.NewLabel)
    Me.Controls.Add(Me.ConfirmBox)
    Me.Controls.Add(Me.NewPasswordBox)
    Me.Controls.Add(Me.CancelBtn)
    Me.Controls.Add(Me.OkButton)
    Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
    Me.Name = "frmPassword"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Set Password for"
    Me.ResumeLayout(False)

  End Sub

End Class
