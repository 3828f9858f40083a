' Saves a web page, a link or Flash content from the save dialog into the database of the current
' tab item. SaveItem checks the title and can create a new tree node first. It then branches on
' SaveMode: a link row in CodeURL, a .swf download, Flash embeds found with _embedRegex, or the
' page archived as MHTML into CodeWeb. After an archive it sets Title and Size, and adds those
' columns if the update fails. The Enter key and the node-selection handler both gate the save
' through SaveButton. Connect is the COM entry that opens this form modally with a document and a
' mode.
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Data
Imports CodeLib
Imports CodeLib.Html
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Text
Imports System.Text.RegularExpressions
Imports CodeLib.Win32
Imports UtilityLibrary

Partial Public Class MainForm
    Inherits Form

    Private _embedRegex As Regex

#Region " EXTENDER "

    ''' <summary>
    ''' Runs only while SaveButton is enabled and always closes the form at the end. A blank title
    ''' shows a warning and returns before any control is disabled.
    ''' </summary>
    Private Sub SaveItem(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sBody As String
        Dim oStr As StringBuilder
        Dim oConn As OleDbConnection
        Dim sUrl As String
        Dim bOK As Boolean
        Dim sFile As String
        Dim iID As Integer

        If SaveButton.Enabled = True Then
            If NodeText.Text.Trim = "" Then
                MessageBox.Show("You must enter a title.", "Invalid Item title", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                NodeText.Focus()
                Return
            End If
            Me.Cursor = Cursors.WaitCursor
            _toolBar.Enabled = False
            SaveButton.Enabled = False
            ' In new-item mode the node is added (in label edit, as Add node does) and its label
            ' committed before any insert, because every insert below takes its CodeID from
            ' _currentNode.Tag.
            If NewRadio.Checked = True Then
                OnAddNodeClick(Me, Nothing)
                Me.OnNodeLabelEdited(CodeItemsTree, New System.Windows.Forms.NodeLabelEditEventArgs(_editingNode, NodeText.Text))
            End If
            sUrl = UrlTextBox.Text.Trim
            ' Caps the URL at 240 characters; a 300-character URL keeps its first 240. This capped
            ' value is what the link insert, the Description column and SaveFlashFile receive.
            If sUrl.Length > 240 Then
                sUrl = sUrl.Substring(0, 240)
            End If
            If SaveMode = _WebSaveMode.LinkOnly Then
                ' Single quotes are doubled to fit inside the SQL string literal, so O'Brien is
                ' stored through 'O''Brien'.
                _sqlText = "INSERT INTO [CodeURL] ([CodeID], [Title], [URL]) VALUES (" & _
                   CInt(_currentNode.Tag) & ", '" & _
                   NodeText.Text.Trim.Replace("'", "''") & "', '" & _
                   sUrl.Replace("'", "''") & "')"
                AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)
                AppSettings.DbCommand.ExecuteNonQuery()
                If Not AppSettings.DbCommand Is Nothing Then
                    AppSettings.DbCommand.Dispose()
                End If
            ElseIf UrlTextBox.Text.ToLower.EndsWith(".swf") Then
                SaveFlashFile(sUrl)
            Else
                StatusPanel.Text = "Parsing Object..."
                If SaveMode = _WebSaveMode.FlashOnly Then
                    ' The outer HTML of the page root (the parent of body) is scanned with
                    ' _embedRegex, and group 1 of each match is taken as a Flash source.
                    GetOuterHtml(oStr, Document.body.parentElement)
                    Dim objMatches As MatchCollection = _embedRegex.Matches(oStr.ToString)

                    Dim mtch As Match
                    Dim sSource As String
                    For Each mtch In objMatches
                        If mtch.Success Then
                            sSource = mtch.Groups.Item(1).ToString.Trim
                            If sSource <> "" Then
                                If Not sSource.StartsWith("http://") Then
                                    ResolveUrl(sSource, UrlTextBox.Text)
                                End If
                                SaveFlashFile(sSource)
                            End If
                        End If
                    Next
                Else
                    Document.title = NodeText.Text.Trim
                    ' FILE and TextBody are left as @ parameters for InsertPageRecord to fill.
                    ' CodeID and Description are written into the text.
                    _sqlText = "INSERT INTO CodeWeb (CodeID, Description, [FILE], TextBody) VALUES (" & _
                       CInt(_currentNode.Tag) & ", '" & _
                       sUrl.Replace("'", "''") & "', @FILE, @TextBody)"
                    bOK = True
                    Try
                        ' An empty path from BuildPageHtml means nothing to archive. A thrown
                        ' error is shown to the user, and both cases skip the insert.
                        sFile = BuildPageHtml()
                        If sFile = "" Then
                            bOK = False
                        Else
                            sBody = SaveAsMhtml("file://" & sFile)
                        End If
                    Catch ex As Exception
                        bOK = False
                        MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                    If bOK Then
                        ' A non-blank _fallbackBody takes the place of the MHTML result.
                        If _fallbackBody.Trim <> "" Then
                            sBody = _fallbackBody
                        End If
                        ' A blank body, or IMAGEonly mode, stores a single space as TextBody.
                        If Not sBody Is Nothing AndAlso sBody.Trim <> "" AndAlso SaveMode <> _WebSaveMode.IMAGEonly Then
                            iID = InsertPageRecord(_sqlText, _filePath, _currentItem.Connection, sBody)
                        Else
                            iID = InsertPageRecord(_sqlText, _filePath, _currentItem.Connection, " ")
                        End If
                        Try
                            ' The returned ID targets the new row. Size is the byte length of the
                            ' file at _filePath.
                            _sqlText = "UPDATE [CodeWeb] SET [Title]='" & _
                               NodeText.Text.Trim.Replace("'", "''") & "', [Size]=" & _
                               New System.IO.FileInfo(_filePath).Length & " WHERE ID = " & _
                               iID & " AND CodeID = " & CInt(_currentNode.Tag)
                            AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)
                            AppSettings.DbCommand.ExecuteNonQuery()
                            AppSettings.DbCommand.Dispose()
                        Catch ex1 As Exception
                            ' A failed update is treated as missing columns. Title is added and
                            ' the update retried, then Size and iSort are added with an index and
                            ' Size is backfilled, then the update is tried once more. Each step
                            ' has its own Try, so a column that already exists does not stop the
                            ' later steps.
                            Try
                                AppSettings.DbCommand = New OleDbCommand("ALTER TABLE [CodeWeb] ADD [Title] nvarchar (255) WITH COMP NULL", _currentItem.Connection)
                                AppSettings.DbCommand.ExecuteNonQuery()
                                AppSettings.DbCommand.Dispose()
                                AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)
                                AppSettings.DbCommand.ExecuteNonQuery()
                                AppSettings.DbCommand.Dispose()
                            Catch ex2 As Exception
                            End Try
                            Try
                                AppSettings.DbCommand = New OleDbCommand("ALTER TABLE [CodeWeb] ADD [Size] int NOT NULL DEFAULT 0, [iSort] int NOT NULL DEFAULT 9999", _currentItem.Connection)
                                AppSettings.DbCommand.ExecuteNonQuery()
                                AppSettings.DbCommand.Dispose()
                                AppSettings.DbCommand = New OleDbCommand("CREATE INDEX ix_CodeWeb_iSort ON [CodeWeb] (iSort)", _currentItem.Connection)
                                AppSettings.DbCommand.ExecuteNonQuery()
                                AppSettings.DbCommand.Dispose()
                                AppSettings.DbCommand = New OleDbCommand("SELECT [ID], [FILE] FROM [CodeWeb]", _currentItem.Connection)
                                AppSettings.DbReader = AppSettings.DbCommand.ExecuteReader(CommandBehavior.SingleResult)
                                ' A second connection runs the per-row updates because the reader
                                ' keeps _currentItem.Connection busy until it is closed.
                                oConn = New OleDbConnection(_currentItem.Connection.ConnectionString)
                                oConn.Open()
                                While AppSettings.DbReader.Read
                                    ' Size becomes the FILE blob length; a 2048-byte blob sets
                                    ' Size=2048. A NULL FILE makes the cast throw, which ends the
                                    ' backfill in the empty Catch.
                                    AppSettings.DbCommand = New OleDbCommand("UPDATE [CodeWeb] SET [Size]=" & _
                                       CType(AppSettings.DbReader("FILE"), Byte()).Length & " WHERE ID=" & _
                                       CInt(AppSettings.DbReader("ID")), oConn)
                                    AppSettings.DbCommand.ExecuteNonQuery()
                                    AppSettings.DbCommand.Dispose()
                                End While
                            Catch ex3 As Exception
                            Finally
                                ' oConn is Nothing here when the failure came before it was
                                ' created.
                                If Not oConn Is Nothing Then
                                    oConn.Close()
                                End If
                                If Not AppSettings.DbReader Is Nothing Then
                                    AppSettings.DbReader.Close()
                                End If
                            End Try
                            Try
                                ' Last retry of the Title/Size update; if it still fails, its
                                ' message is shown.
                                AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)
                                AppSettings.DbCommand.ExecuteNonQuery()
                                AppSettings.DbCommand.Dispose()
                            Catch ex4 As Exception
                                MessageBox.Show(ex4.Message, "Upgrade Ver 7.2/7.7", MessageBoxButtons.OK)
                            End Try
                        End Try
                    End If
                End If
            End If
            ' Only item mode records an entry under WEB\Access. The key is the incremented counter
            ' plus "-AddURL" or "-AddItem", and the value is the node tag.
            If ItemRadio.Checked Then
                If SaveMode = _WebSaveMode.LinkOnly Then
                    SaveSetting(AppSettings.AppName, "WEB\Access", IncrementAccessCount() & "-AddURL", _currentNode.Tag.ToString)
                Else
                    SaveSetting(AppSettings.AppName, "WEB\Access", IncrementAccessCount() & "-AddItem", _currentNode.Tag.ToString)
                End If
            End If
            ' Restores Standard mode and the UI state before the form closes.
            SaveMode = _WebSaveMode.Standard
            StatusPanel.Text = ""
            SaveButton.Enabled = True
            _toolBar.Enabled = True
            Me.Cursor = Cursors.Default
            Me.Close()
        End If
    End Sub

#End Region

#Region " RICHTEXT "

    Private Sub HandleEnterKey(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter
                ' IsBusy guards against re-entry. Enter starts a save only when none is
                ' already running through this handler; otherwise the key is marked handled.
                If Not AppSettings.IsBusy Then
                    AppSettings.IsBusy = True
                    SaveItem(Me, Nothing)
                    AppSettings.IsBusy = False
                Else
                    e.Handled = True
                    Return
                End If
        End Select
    End Sub

#End Region

#Region " TREEVIEW "


    ''' <summary>
    ''' Also wired to NewRadio.CheckedChanged, so it runs again when the mode toggles. Save needs a
    ''' selected node with a Tag. In item mode a tag of 0 keeps the button disabled, while new-item
    ''' mode accepts any tagged node.
    ''' </summary>
    Private Sub HandleNodeSelected(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewRadio.CheckedChanged
        If Not CodeItemsTree.SelectedNode Is Nothing Then
            If CodeItemsTree.SelectedNode.Tag Is Nothing Then
                SaveButton.Enabled = False
            Else
                Select Case ItemRadio.Checked
                    Case True
                        If CInt(CodeItemsTree.SelectedNode.Tag) = 0 Then
                            SaveButton.Enabled = False
                        Else
                            SaveButton.Enabled = True
                        End If
                    Case Else
                        SaveButton.Enabled = True
                End Select
            End If
        Else
            SaveButton.Enabled = False
        End If

    End Sub

#End Region

#Region " CLASS "

    ''' <summary>
    ''' Set Url and Destination, then call Download, which passes zero for the other
    ''' URLDownloadToFile arguments and discards its return value.
    ''' </summary>
    Private Class FileDownloader

#Region " DECLARATION "

        Public WriteOnly Property Url() As String
            Set(ByVal value As String)
                _url = value
            End Set
        End Property

        Public WriteOnly Property Destination() As String
            Set(ByVal value As String)
                _destination = value
            End Set
        End Property

        Private _url As String
        Private _destination As String

#End Region

#Region " METHOD "

        Public Sub Download()

            CodeLib.Win32.WindowsAPI.URLDownloadToFile(0, _url, _destination, 0, 0)

        End Sub

#End Region

    End Class

#End Region

#Region " ENUMPLACE "

    Public Enum SaveStep
        Idle
        Validate
        Prepare
        Connect
        Update
        Insert
        Attach
        Size
        Index
        Query
        Read
        Close2
        Done
    End Enum

    ''' <summary>
    ''' SaveItem branches on LinkOnly, FlashOnly and IMAGEonly, and every other value takes the
    ''' page-archive path. Connect sets Standard, Selected and SelImage.
    ''' </summary>
    Public Enum _WebSaveMode
        Standard
        HTMLonly
        IMAGEonly
        FlashOnly
        Full
        LinkOnly
        Selected
        SelImage
    End Enum

#End Region

End Class

#Region " CONNECT "

''' <summary>
''' Each method builds a new MainForm, shows it modally and disposes it after the dialog returns.
''' </summary>
<Guid("5F25A490-6687-4e68-B4F0-FEB6DE3B83A4"), _
ProgId("CodeLibWeb.Connect")> Public Class Connect

    ''' <summary>
    ''' Must hold an IHTMLEventObj, or Nothing, before OnSavePic; DirectCast throws on any other
    ''' type.
    ''' </summary>
    Public objEvent As Object

    Public Sub OnSave(ByVal obj As Object)

        Dim myMain As New MainForm

        With myMain
            .Document = obj
            .SaveMode = MainForm._WebSaveMode.Standard
            .ShowDialog()
            .Dispose()
        End With

    End Sub

    Public Sub OnSaveLink(ByVal URL As String)

        ' Opens the form from a bare URL, with no Document assigned.
        Dim myMain As New MainForm(URL)

        With myMain
            .SaveMode = MainForm._WebSaveMode.Standard
            .ShowDialog()
            .Dispose()
        End With

    End Sub

    Public Sub OnSaveSel(ByVal obj As Object)

        Dim myMain As New MainForm

        With myMain
            .Document = obj
            .SaveMode = MainForm._WebSaveMode.Selected
            ' Selection and picture saves disable the mode box, so the preset mode cannot be
            ' changed.
            .ModeComboBox.Enabled = False
            .ShowDialog()
            .Dispose()
        End With

    End Sub

    Public Sub OnSavePic(ByVal obj As Object)

        Dim myMain As New MainForm

        myMain.Document = obj
        With myMain
            .CurrentEvent = DirectCast(Me.objEvent, CodeLib.Html.IHTMLEventObj)

            ' A picture is saved only once the page reports "complete". Otherwise a notice is
            ' shown, and the form is disposed without being displayed.
            If myMain.Document.readyState = "complete" Then
                myMain.SaveMode = MainForm._WebSaveMode.SelImage
                myMain.ModeComboBox.Enabled = False
                myMain.ShowDialog()
            Else
                MessageBox.Show( _
                 "The Web page has not completely loaded yet." & vbCrLf & _
                 "Please retry later.", "CodeLib", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End With
        myMain.Dispose()

    End Sub

End Class

#End Region
