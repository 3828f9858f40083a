Imports System.Collections.Generic
Imports System.Linq
Imports Mono.Data.Sqlite
Imports CodeLibWeb

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Libraries made from CodeLib.sql, and modal dialogs driven from a timer.</summary>
Public Module Support

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "clw-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Function NewLibrary(Optional ByVal name As String = "snips.mdb") As String
        Dim file As String = Path.Combine(NewFolder(), name)
        Query(file, IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CodeLib.sql")))
        Return file
    End Function

    ''' <summary>The rows an SQL statement gives, each as its values.</summary>
    Public Function Query(ByVal library As String, ByVal sql As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Using connection As New SqliteConnection("Data Source=" & library)
            connection.Open()
            Using reader As SqliteDataReader = New SqliteCommand(sql, connection).ExecuteReader()
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    rows.Add(values)
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>The libraries the dialog opens when it loads, as Settings\DB holds them.</summary>
    Public Sub Remember(ParamArray libraries As String())
        Try
            DeleteSetting("fishCodeLib", "Settings\DB")
        Catch ex As ArgumentException
        End Try
        For i As Integer = 0 To libraries.Length - 1
            SaveSetting("fishCodeLib", "Settings\DB", "Database" & i, libraries(i))
        Next
        SaveSetting("fishCodeLib", "WEB", "AccessRun", "False")
    End Sub

    ''' <summary>Runs step on the form on top once it fits, from the UI thread's timer, which is
    ''' given back: it stays enabled while no such form has shown.</summary>
    Public Function WhenShown(ByVal fits As Func(Of Form, Boolean), ByVal [step] As Action(Of Form)) As Timer
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim form As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible)
                If form Is Nothing OrElse Not fits(form) Then Return
                timer.Stop()
                timer.Dispose()
                [step](form)
            End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>Runs start, which shows a modal T; step runs once it is up, and the dialog is
    ''' closed after it unless step closed it. A failure in step is thrown here. With nested, a
    ''' dialog that T shows while it loads is answered first. MainForm has loaded once it shows
    ''' the page's title (its load lets timers run before that).</summary>
    Public Sub WithDialog(Of T As Form)(ByVal start As Action, ByVal [step] As Action(Of T), Optional ByVal nested As Action(Of Form) = Nothing)
        Dim failure As Exception = Nothing
        Dim whenUp As Action =
            Sub() WhenShown(Function(f) TypeOf f Is T AndAlso (Not TypeOf f Is MainForm OrElse CType(f, MainForm).NodeText.Text <> ""),
                Sub(f)
                    Try
                        [step](CType(f, T))
                    Catch ex As Exception
                        failure = ex
                    End Try
                    If Not f.IsDisposed AndAlso f.Visible Then f.Close()
                End Sub)
        If nested Is Nothing Then
            whenUp()
        Else
            WhenShown(Function(f) Not TypeOf f Is T,
                Sub(f)
                    nested(f)
                    whenUp()
                End Sub)
        End If
        start()
        If failure IsNot Nothing Then Throw New Exception("In the dialog", failure)
    End Sub

    ''' <summary>Answers the next message box with its caption, by its default button.</summary>
    Public Function AnswerMessage(ByVal caption As String, Optional ByVal answer As DialogResult = DialogResult.OK) As Timer
        Return WhenShown(Function(f) f.Text = caption,
            Sub(f)
                f.DialogResult = answer
                f.Close()
            End Sub)
    End Function

    Public Function ToolBar(ByVal form As Form) As ToolStrip
        Return form.Controls.OfType(Of ToolStrip)().Single()
    End Function

End Module
