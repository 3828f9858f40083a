Imports CodeLibWeb
Imports CodeLib.Html

''' <summary>
''' Drives MainForm through Connect.OnSave to check the dialog's starting state, setting a library
''' password from the toolbar, and the log line left by starting CodeLib.
''' </summary>
Public Class DialogTests

    ''' <summary>
    ''' Each page gets its own new folder, so its file URL is unique.
    ''' </summary>
    Public Shared Function NewPage(ByVal html As String) As HtmlPage
        Dim file As String = Path.Combine(NewFolder(), "page.html")
        IO.File.WriteAllText(file, html)
        Return HtmlPage.Load(file)
    End Function

    <Fact>
    Public Sub OnSaveShowsThePageTitleAndAddressWithLibraryItemsDisabled()
        Remember()
        Dim page As HtmlPage = NewPage("<html><head><title>A page</title></head><body>text</body></html>")
        WithDialog(Of MainForm)(Sub() Call New Connect().OnSave(page),
            Sub(form)
                Assert.Equal("A page", form.NodeText.Text)
                Assert.Equal(page.url, form.UrlTextBox.Text)
                Assert.Equal("Code Library", form.CodeItemsTree.Nodes(0).Text)
                Dim items As ToolStripItemCollection = ToolBar(form).Items
                ' The Enabled states of the first 11 toolbar items are checked by index, so adding
                ' or reordering buttons changes this expected array.
                Assert.Equal({True, False, False, True, True, False, True, False, False, True, True}, Enumerable.Range(0, 11).Select(Function(i) items(i).Enabled).ToArray())
                Assert.Equal("Standard", form.ModeComboBox.Text)
            End Sub)
    End Sub

    ''' <summary>Sets the library's password with the toolbar's Password; gives the timer that
    ''' answers the dialog's message box.</summary>
    Private Shared Function SetPassword(ByVal library As String, ByVal password As String) As Timer
        ' Assigned only inside the PasswordForm handler, so it stays Nothing if that form never
        ' appears.
        Dim answer As Timer = Nothing
        Remember(library)
        WithDialog(Of MainForm)(Sub() Call New Connect().OnSave(NewPage("<html><body>x</body></html>")),
            Sub(form)
                WhenShown(Function(f) TypeOf f Is PasswordForm,
                    Sub(f)
                        Dim passwordForm As PasswordForm = CType(f, PasswordForm)
                        passwordForm.NewPasswordBox.Text = password
                        passwordForm.ConfirmBox.Text = password
                        ' The answer is set up before OK is clicked, so the message box that
                        ' follows setting the password is answered.
                        answer = AnswerMessage("Set Password for snips.mdb")
                        passwordForm.OkButton.PerformClick()
                    End Sub)
                ' Item 9 is taken by position as the Password button.
                ToolBar(form).Items(9).PerformClick()
            End Sub)
        Return answer
    End Function

    ''' <summary>Opens the library with the given password, as the dialog does.</summary>
    Private Shared Sub OpenWith(ByVal library As String, ByVal password As String)
        Dim page As New ChildPage With {.DatabasePath = library}
        AppSettings.CurrentDatabaseName = "check"
        ' The password is stored as a connection-string fragment starting with ";", which
        ' OpenConnection appends to the library's connection string.
        AppSettings.DatabasePasswords("check") = ";Jet OLEDB:Database Password=" & password
        page.OpenConnection()
        page.CloseConnection()
    End Sub

    <Fact>
    Public Sub SetPasswordGivesTheLibraryAPasswordThatALaterOpenNeeds()
        Dim library As String = NewLibrary()
        SetPassword(library, "secret")
        ' A wrong password must fail on open with exactly the message "Not a valid password.",
        ' while the right one opens without throwing.
        Assert.Equal("Not a valid password.", Assert.ThrowsAny(Of Exception)(Sub() OpenWith(library, "wrong")).Message)
        OpenWith(library, "secret")
    End Sub

    <Fact>
    Public Sub APasswordThatCantBeSetIsReportedAndTheLibraryKeepsNone()
        Dim library As String = NewLibrary()
        ' A directory named as the library path with 2 appended makes setting the password fail;
        ' afterwards any password must still open the library.
        IO.Directory.CreateDirectory(library & "2")
        Dim reported As Timer = SetPassword(library, "secret")
        Assert.False(reported.Enabled)
        reported.Dispose()
        OpenWith(library, "wrong")
    End Sub

    <Fact>
    Public Sub StartCodeLibLeavesALineInItsLog()
        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CodeLib.log")
        ' Counting the existing lines first lets the test work whether or not an earlier run left
        ' a log.
        Dim before As Integer = If(IO.File.Exists(log), IO.File.ReadAllLines(log).Length, 0)
        Remember()
        WithDialog(Of MainForm)(Sub() Call New Connect().OnSave(NewPage("<html><body>x</body></html>")),
            Sub(form) ToolBar(form).Items(6).PerformClick())
        Dim waited As Integer = 0
        ' The line may appear only after a delay, so the file is polled up to 100 times at 100 ms
        ' before exactly one new line is expected.
        While (Not IO.File.Exists(log) OrElse IO.File.ReadAllLines(log).Length = before) AndAlso waited < 100
            Threading.Thread.Sleep(100)
            waited += 1
        End While
        Assert.Equal(before + 1, IO.File.ReadAllLines(log).Length)
    End Sub

End Class
