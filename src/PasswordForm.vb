' Shows a dialog that either records the password for the current Jet database or sets a new one
' by compacting the file. The caller sets PasswordMode and then calls ShowPasswordDialog, which
' shows the form modally and returns whether a password was stored. AppSettings is shared state:
' DatabasePasswords holds a connection-string suffix for each database name. IsBusy blocks
' repeated Enter presses and is cleared by the OK handler before it returns.
Imports System.Runtime.InteropServices

Imports CodeLib
Imports PinkieControls
Imports UtilityLibrary

<ClassInterface(ClassInterfaceType.None)> _
<ProgId("CodeLibWeb.frmPassword")> _
<Guid("AE5F476A-0DF4-4a72-B912-7E92EF305D45")> _
Public Class PasswordForm
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Stays False unless OK succeeds, so closing through Cancel or the window makes
  ''' ShowPasswordDialog return False.
  ''' </summary>
  Private passwordSet As Boolean
  ''' <summary>
  ''' A value of 1 only records a password; any other value sets a new one by compacting.
  ''' </summary>
  Public PasswordMode As Integer = 0

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

  End Sub

  Private Sub CancelBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CancelBtn.Click
    Me.Close()
  End Sub

  Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkButton.Click
    Dim lcPass As String
    Dim strMessage As String = "The password was not correctly confirmed. Please ensure that the password and confirmation match exactly"
    Dim strCaption As String = "Set Password for " + AppSettings.CurrentDatabaseName
    If Me.PasswordMode = 1 Then
      ' Stores only the suffix; the password is not checked against the file here.
      AppSettings.DatabasePasswords.Item(AppSettings.CurrentDatabaseName) = ";Jet OLEDB:Database Password=" + Me.NewPasswordBox.Text.Trim
      Me.passwordSet = True
    Else
      lcPass = Me.NewPasswordBox.Text.Trim()
      If lcPass <> Me.ConfirmBox.Text.Trim() Then
        Me.NewPasswordBox.Clear()
        Me.ConfirmBox.Clear()
        MessageBox.Show(strMessage, strCaption + "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Me.NewPasswordBox.Focus()
        AppSettings.IsBusy = False
        Exit Sub
      End If
      ' Appends "2" to the path, so data.mdb becomes data.mdb2; a file left at that path is
      ' deleted first because compacting needs a new target.
      Dim lcTempFileName As String = AppSettings.CurrentDatabasePath + "2"
      Dim lcJet As New JRO.JetEngine
      Me.Visible = False
      Try
        If System.IO.File.Exists(lcTempFileName) Then
          System.IO.File.Delete(lcTempFileName)
        End If
        ' Opens the source with the stored old suffix and writes the copy with the new password.
        lcJet.CompactDatabase(AppSettings.ConnectionString + AppSettings.CurrentDatabasePath + AppSettings.DatabasePasswords(AppSettings.CurrentDatabaseName).ToString + ";", AppSettings.ConnectionString + lcTempFileName + ";Jet OLEDB:Database Password=" + lcPass + ";")
        ' Replaces the original only after compacting has succeeded.
        System.IO.File.Delete(AppSettings.CurrentDatabasePath)
        System.IO.File.Move(lcTempFileName, AppSettings.CurrentDatabasePath)
        Me.passwordSet = True
        AppSettings.DatabasePasswords.Item(AppSettings.CurrentDatabaseName) = ";Jet OLEDB:Database Password=" + lcPass
        MessageBox.Show("The password has been set.", "Set Password for " + AppSettings.CurrentDatabaseName + "", MessageBoxButtons.OK, MessageBoxIcon.Information)
      Catch ex As Exception
        ' On failure the stored suffix is not changed, so later connections still use the old
        ' password; the failure is shown.
        Me.passwordSet = False
        MessageBox.Show(ex.Message, strCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
      End Try
    End If
    AppSettings.IsBusy = False
    Me.Close()
  End Sub

  Public Function ShowPasswordDialog() As Boolean
    Me.ShowDialog()
    Return Me.passwordSet
  End Function

  Private Sub PasswordForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    If Me.PasswordMode = 1 Then
      Me.NewLabel.Text = "Enter Password:"
      Me.ConfirmLabel.Visible = False
      Me.ConfirmBox.Visible = False
    End If
  End Sub

  Private Sub NewPasswordBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles NewPasswordBox.KeyDown
    Select Case e.KeyCode
      Case Keys.Enter
        ' Sets IsBusy before calling the OK handler, which clears it, so further Enter presses are
        ' ignored until the handler finishes.
        If AppSettings.IsBusy Then
          e.Handled = True
          Exit Sub
        Else
          AppSettings.IsBusy = True
        End If

        Me.OkButton_Click(Me, Nothing)
    End Select
  End Sub
End Class
