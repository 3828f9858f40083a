' Maintains the code-library tree on the main form. A root node with no Tag holds one node per
' open library with Tag 0, and each library holds item nodes whose Tag is the item's ID in the
' CodeItems table. Adding, deleting, expanding and collapsing change the tree. Deleting also
' removes database rows and cached .mht files, and for a whole library it removes the database
' file and its entries in the XML config. Open libraries are ChildPage objects in ActiveInstances,
' keyed by name, and _currentItem is the one whose connection and Items lookup are in use.
' CloseDatabase and LoadSettings must therefore keep _currentItem, CurrentDatabaseName and
' CurrentDatabasePath in step.
Imports System.IO
Imports System.Xml
Imports System.Data.OleDb

Imports CodeLib.Win32.WindowsAPI

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Strings "
    ''' <summary>
    ''' Shared buffer for the SQL text. Each delete or update builds its statement here just before
    ''' creating the command.
    ''' </summary>
    Private _sqlText As String

    ''' <summary>
    ''' Item caches are found by appending "&lt;ID&gt;.mht" directly to this folder, so the value
    ''' must end with a path separator.
    ''' </summary>
    Public Shared CacheFolder As String
#End Region
#Region " Objects "
#Region " Collections "

    ''' <summary>
    ''' ChildPage objects keyed by library name, which is also each library node's Text and the key
    ''' used in DatabasePasswords.
    ''' </summary>
    Public Shared ActiveInstances As Collection
#End Region
#Region " Windows Objects "
    Private _toolBar As UtilityLibrary.CommandBars.ToolBarEx

    ''' <summary>
    ''' The library whose Connection runs the SQL here and whose Items collection maps Tag strings
    ''' to tree nodes; key "0" is the library's own node.
    ''' </summary>
    Private _currentItem As ChildPage

#End Region
#Region " Enumerations "

    ''' <summary>
    ''' Set from the combo box index, so the combo's item order must match the enumeration's values.
    ''' </summary>
    Public SaveMode As _WebSaveMode

    Dim _currentNode As TreeNode
    Dim _editingNode As TreeNode

#End Region
#End Region

    ''' <summary>
    ''' Adds a blank child under the selected node and leaves it in _editingNode, which the caller
    ''' then uses to start label editing.
    ''' </summary>
    Private Sub AddNewNode()

        _editingNode = CodeItemsTree.SelectedNode.Nodes.Add("")
        '
        With _editingNode
            ' This Tag is given to the node before it has a row ID, and it is greater than 0, so
            ' the node counts as an item rather than a library.
            .Tag = 99999998
            .ImageIndex = 5
            .SelectedImageIndex = 6
            .EnsureVisible()
        End With

        ' A root's Nothing Tag converts to 0 and a library's Tag is 0, so only an item parent gets
        ' icon 2.
        If CInt(_editingNode.Parent.Tag) > 0 Then
            _editingNode.Parent.ImageIndex = 2
            _editingNode.Parent.SelectedImageIndex = 2
        End If

    End Sub

    Private Sub OnAddNodeClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        ' _editingNode must be set before editing begins, so the node is created first.
        Call AddNewNode()

        CodeItemsTree.LabelEdit = True
        _editingNode.BeginEdit()
    End Sub


    Private Sub OnDeleteNodeClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim del_results As System.Windows.Forms.DialogResult
        '
        ' The root (no Tag) is neither a library nor an item, so there is nothing to delete.
        With CodeItemsTree
            If .SelectedNode Is Nothing OrElse .SelectedNode.Tag Is Nothing Then Return
        End With

        ' The answer is asked once, before the tree is frozen, and each branch below checks it.
        del_results = MessageBox.Show("Are you sure you want to delete?", "Confirm Node Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)

        CodeItemsTree.BeginUpdate()

        ' Kept in a field because the selection can change once CloseDatabase runs.
        _currentNode = CodeItemsTree.SelectedNode

        ' A Tag of 0 marks a library node. Any other Tag is an item ID.
        If CInt(_currentNode.Tag) = 0 Then

            If del_results = Windows.Forms.DialogResult.Yes Then
                Dim databasePath As String

                ' Captured before CloseDatabase, which can switch CurrentDatabasePath to another
                ' open library.
                databasePath = AppSettings.CurrentDatabasePath

                ' The database is closed before any of its files are deleted.
                CloseDatabase("", True)

                System.Threading.Thread.Sleep(500)

                ' Library caches are named after the database file name, so "lib.mdb" matches
                ' files such as "lib.mdb-12.mht". A file that fails to delete is skipped.
                Dim cache_files() As String = Directory.GetFiles(CacheFolder, Path.GetFileName(databasePath) & "-*.mht")

                For Each cache_file As String In cache_files
                    Try
                        Call IO.File.Delete(cache_file)
                    Catch ex As Exception
                        '
                    End Try
                Next

                Try
                    Call IO.File.Delete(databasePath)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

                ' The config is reread from disk so that only the removal below is saved on top of
                ' the current file.
                AppSettings.ConfigDocument.XmlResolver = Nothing
                AppSettings.ConfigDocument.Load(AppSettings.ConfigPath)
                AppSettings.CurrentNode = AppSettings.ConfigDocument.DocumentElement

                ' For a path such as C:\a'b.mdb the query reads [@name=concat('C:\a', "'",
                ' 'b.mdb', '')]. The trailing '' keeps concat at the two arguments XPath needs
                ' even when there is no apostrophe.
                With AppSettings.CurrentNode
                    ' Every DB entry whose name equals the full path is selected, so duplicates go
                    ' too. The path goes in as concat() of its pieces between apostrophes, so an
                    ' apostrophe in it stays part of the name.
                    AppSettings.NodeList = .SelectNodes("/CodeLib/DB[@name=concat('" & databasePath.Replace("'", "', ""'"", '") & "', '')]")
                End With

                Dim x As Integer

                For x = 0 To AppSettings.NodeList.Count - 1

                    Dim temp_node As XmlNode

                    ' Each match is removed through its own parent.
                    temp_node = AppSettings.NodeList.Item(x).ParentNode

                    temp_node.RemoveChild(AppSettings.NodeList(x))
                Next

                AppSettings.ConfigDocument.Save(AppSettings.ConfigPath)

            End If

        ElseIf del_results = Windows.Forms.DialogResult.Yes Then

            Try
                ' A node without children needs only its own cache file, row and Items entry
                ' removed.
                If _currentNode.LastNode Is Nothing Then

                    Try
                        Call IO.File.Delete(CacheFolder & _currentNode.Tag.ToString & ".mht")
                    Catch ex As Exception
                        '
                    End Try

                    ' The Tag goes through CInt, so only an integer reaches the SQL text.
                    _sqlText = "DELETE FROM [CodeItems] WHERE ID = " & CInt(_currentNode.Tag) & ""

                    AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)

                    AppSettings.DbCommand.ExecuteNonQuery()
                    '
                    AppSettings.DbCommand.Dispose()
                    '
                    _currentItem.Items.Remove(CStr(_currentNode.Tag))
                    '
                Else

                    ' GetNodeCount(True) counts every descendant, and the array is sized one
                    ' larger to hold the node itself. For 3 descendants the indexes run from 0 to
                    ' 3.
                    Dim ChildNodeCount As Integer = _currentNode.GetNodeCount(True)
                    '
                    Dim treenodes(ChildNodeCount) As System.Windows.Forms.TreeNode
                    Dim treenodes_idx As Integer

                    treenodes(0) = _currentNode

                    treenodes_idx = 0

                    ' CollectNodes starts at the first child with the node already at index 0. The
                    ' array is then cut down to the upper bound it leaves in treenodes_idx.
                    CollectNodes(_currentNode.Nodes(0), treenodes, treenodes_idx, False)

                    ReDim Preserve treenodes(treenodes_idx)
                    '
                    For Each child_node As System.Windows.Forms.TreeNode In treenodes
                        ' Every collected node goes through the same steps as a single deletion:
                        ' cache file, then row, then Items entry.
                        Try
                            Call IO.File.Delete(CacheFolder & child_node.Tag.ToString & ".mht")
                        Catch ex As Exception
                            '
                        End Try
                        '
                        _sqlText = "DELETE FROM [CodeItems] WHERE ID = " & CInt(child_node.Tag) & ""

                        AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)
                        '
                        AppSettings.DbCommand.ExecuteNonQuery()
                        '
                        AppSettings.DbCommand.Dispose()
                        '
                        _currentItem.Items.Remove(CStr(child_node.Tag))
                        '
                    Next

                End If

                ' The parent's Tag is used as a Boolean, so this runs only when the parent is an
                ' item (nonzero), not a library (0).
                If CInt(_currentNode.Parent.Tag) Then
                    _sqlText = "SELECT ID FROM [CodeItems] WHERE ParentID = " & CInt(_currentNode.Parent.Tag) & ""
                    AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)
                    ' ExecuteScalar returns Nothing when no row is left with this ParentID. The
                    ' parent is then marked with bChild = 1 and gets the childless icons 5 and 6
                    ' that AddNewNode uses.
                    If AppSettings.DbCommand.ExecuteScalar Is Nothing Then
                        AppSettings.DbCommand.Dispose()
                        _sqlText = "UPDATE CodeItems SET bChild = 1 WHERE ID = " & CInt(_currentNode.Parent.Tag) & ";"
                        AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)
                        AppSettings.DbCommand.ExecuteNonQuery()
                        AppSettings.DbCommand.Dispose()

                        _currentNode.Parent.ImageIndex = 5
                        _currentNode.Parent.SelectedImageIndex = 6
                    End If
                End If

            Catch ex As Exception
                MessageBox.Show(ex.Message, "[" & ex.Source & "] Error! :-(", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' In Finally, so the node leaves the tree even when a delete step threw and the
                ' error was shown.
                _currentNode.Remove()
            End Try

            If Not AppSettings.DbCommand Is Nothing Then
                AppSettings.DbCommand.Dispose()
            End If

        End If

        With CodeItemsTree
            ' Pairs with BeginUpdate on every path, including when the answer was No.
            .EndUpdate()
        End With

    End Sub


    ''' <summary>
    ''' Selects the root and collapses only its direct children, the library nodes.
    ''' GetNodeCount(False) counts those children alone, and the root stays expanded.
    ''' </summary>
    Private Sub CollapseAllNodes(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        With CodeItemsTree
            .BeginUpdate()

            Dim h, i As Integer

            Dim temp_node As Windows.Forms.TreeNode

            .SelectedNode = .Nodes.Item(0)

            h = .Nodes.Item(0).GetNodeCount(False) - 1

            For i = 0 To h
                temp_node = .Nodes.Item(0).Nodes.Item(i)
                temp_node.Collapse()
                '
            Next

            .EndUpdate()

        End With

    End Sub

    Private Sub OnExpandAllClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        With CodeItemsTree
            .BeginUpdate()
            .ExpandAll()
            '
            .EndUpdate()
        End With
    End Sub


    Private Sub OnSaveModeChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        SaveMode = CType(ModeComboBox.SelectedIndex, _WebSaveMode)

    End Sub


    ''' <summary>
    ''' Returns early if the tree already has WS_EX_TOOLWINDOW. Otherwise it writes the style with
    ''' that bit set and then writes it again without the bit, so the final value equals the one
    ''' first read.
    ''' </summary>
    Private Sub ApplyTreeWindowStyle(ByVal targetTree As TreeView)
        Const GWL_EXSTYLE As Integer = -20
        Const WS_EX_TOOLWINDOW As Long = 128

        Dim hMe As IntPtr
        Dim nExStyle As Long
        '
        hMe = targetTree.Handle
        nExStyle = GetWindowLong(hMe, GWL_EXSTYLE)

        If (nExStyle And WS_EX_TOOLWINDOW) <> 0 Then Return

        SetWindowLong(hMe, GWL_EXSTYLE, CInt(nExStyle Or WS_EX_TOOLWINDOW))

        SetWindowLong(hMe, GWL_EXSTYLE, CInt(nExStyle And Not WS_EX_TOOLWINDOW))

    End Sub


    ''' <summary>
    ''' Resets the tree to the root alone, with no Tag and image 14. This is the state CloseDatabase
    ''' returns to when no library is left open.
    ''' </summary>
    Private Sub BuildTree()

        With CodeItemsTree
            Dim topTreeNode() As Windows.Forms.TreeNode
            Dim tmpTreeNodeCol As Windows.Forms.TreeNodeCollection
            '
            tmpTreeNodeCol = .Nodes

            With tmpTreeNodeCol
                .Clear()

                topTreeNode = New Windows.Forms.TreeNode(0) {}
                '
                With topTreeNode
                    topTreeNode(0) = New Windows.Forms.TreeNode("Code Library", 14, 14)
                End With
                '
                .AddRange(topTreeNode)
            End With
            '
        End With

        ' These toolbar items stay disabled until a library is loaded, because no library is
        ' current after the reset.
        With _toolBar
            .Items(1).Enabled = False
            .Items(2).Enabled = False
            .Items(5).Enabled = False
            '
            .Items(7).Enabled = False
            .Items(8).Enabled = False
        End With

        '
        AppSettings.CurrentDatabaseName = ""
        '
        LoadSelectedNode()
        '
    End Sub


    ''' <summary>
    ''' Builds the folder from the temp path, which already ends with a separator, for example
    ''' %TEMP%\ZipTemp. It empties any existing copy and makes the folder the current directory.
    ''' Failures are swallowed, so the path is returned even if the folder could not be created.
    ''' </summary>
    Public Shared Function CreateTempFolder(Optional ByVal EndTempDirectory As String = "ZipTemp") As String
        '
        Dim TempDirectory As String
        '
        TempDirectory = Path.GetTempPath & EndTempDirectory
        '
        Try
            If Directory.Exists(TempDirectory) Then
                Directory.Delete(TempDirectory, True)
            End If

            Directory.CreateDirectory(TempDirectory)
        Catch ex As System.Exception
        End Try
        '
        Try
            Directory.SetCurrentDirectory(TempDirectory)
        Catch ex As System.Exception
        End Try
        '
        Return TempDirectory

    End Function


    ''' <summary>
    ''' The toolbar stays disabled while libraries are loaded and the saved selection is restored.
    ''' The function returns True on every path.
    ''' </summary>
    Private Function LoadSettings() As Boolean
        Dim previousItem As ChildPage = Nothing

        With _toolBar
            .Enabled = False
        End With
        '
        Dim MyRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
        ' The location where GetSetting and SaveSetting keep values for this application. Each
        ' value under DB holds a library path.
        Dim subKey As String = "Software\VB and VBA Program Settings\" & AppSettings.AppName & "\Settings\DB"
        '
        Dim RegKey As Microsoft.Win32.RegistryKey

        Dim stateId As String
        Dim ourKey As String

        Dim regKeys() As String

        Dim stateDatabase As String

        ' Opened writable so that values pointing to missing files can be deleted.
        RegKey = MyRegKey.OpenSubKey(subKey, True)

        If Not (RegKey Is Nothing) Then

            regKeys = RegKey.GetValueNames()

            For Each ourKey In regKeys

                If File.Exists(RegKey.GetValue(ourKey, "").ToString()) Then

                    ' Only paths that still exist are loaded. A missing file's value is removed,
                    ' so it is not tried again next time.
                    Call LoadTree(RegKey.GetValue(ourKey, "").ToString(), False)
                Else
                    ' delete from registry
                    RegKey.DeleteValue(ourKey, False)

                End If

            Next
            RegKey.Close()
        End If


        If CBool(GetSetting(AppSettings.AppName, "Settings", "SaveState", "False")) = True Then

            stateId = GetSetting(AppSettings.AppName, "Settings", "StateID", "0").ToString

            stateDatabase = GetSetting(AppSettings.AppName, "Settings", "StateDB", "").ToString

            ' Only when both settings still hold their defaults is the root selected. A nonzero ID
            ' with an empty database name falls into the Try branch and fails there.
            If stateId = "0" AndAlso stateDatabase = "" Then

                Dim FirstTreeNode As Windows.Forms.TreeNode

                FirstTreeNode = CodeItemsTree.Nodes.Item(0)
                FirstTreeNode.Expand()

                CodeItemsTree.SelectedNode = CodeItemsTree.Nodes.Item(0)
                '
            Else

                Try
                    previousItem = _currentItem

                    ' The VB Collection indexer throws for a missing key, so an unknown StateDB or
                    ' StateID ends in the Catch branch.
                    _currentItem = CType(ActiveInstances(stateDatabase), ChildPage)

                    AppSettings.CurrentDatabasePath = _currentItem.DatabasePath
                    AppSettings.CurrentDatabaseName = _currentItem.Text

                    SaveAccessSettingAndWait("WEB\Access", IncrementAccessCount() & "-MoveDB", AppSettings.CurrentDatabaseName, False)

                    CodeItemsTree.SelectedNode = CType(_currentItem.Items(stateId), Windows.Forms.TreeNode)
                Catch ex As Exception
                    ' Switches back to the library that was current before the attempt and records
                    ' that change again. If there was none, only the root is expanded.
                    _currentItem = previousItem

                    If Not previousItem Is Nothing Then
                        AppSettings.CurrentDatabasePath = _currentItem.DatabasePath
                        AppSettings.CurrentDatabaseName = _currentItem.Text

                        SaveAccessSettingAndWait("WEB\Access", IncrementAccessCount() & "-MoveDB", AppSettings.CurrentDatabaseName, False)
                    End If

                    CodeItemsTree.Nodes(0).Expand()
                End Try

            End If

            _currentNode = CodeItemsTree.SelectedNode

            previousItem = Nothing
        Else

            CodeItemsTree.Nodes(0).Expand()

        End If


        With _toolBar
            .Enabled = True
        End With

        Return True
    End Function


    ''' <summary>
    ''' With no name, closes the current library. With a name, closes the instance whose Text
    ''' matches, or does nothing if none does.
    ''' </summary>
    Private Sub CloseDatabase(Optional ByVal databaseName As String = "",
                              Optional ByVal restoreSelection As Boolean = True)

        If ActiveInstances Is Nothing Then Exit Sub

        With ActiveInstances
            '
            If .Count = 0 Then

                Exit Sub

            End If

            '
            If databaseName <> "" Then

                Dim found As Boolean

                found = False

                For Each page As ChildPage In ActiveInstances
                    '
                    If Not (page.Text = databaseName) Then
                        Continue For
                    Else
                        ' The matched instance becomes current because every following step acts
                        ' on _currentItem and CurrentDatabaseName.
                        _currentItem = CType(ActiveInstances(databaseName), ChildPage)

                        AppSettings.CurrentDatabaseName = databaseName
                        '
                        found = True
                        '
                        Exit For
                        '
                    End If

                Next

                If found = False Then Exit Sub
                '
            End If

        End With

        ' The closing is recorded before the connection and shared reader and command are
        ' released.
        SaveAccessSettingAndWait("WEB\Access", IncrementAccessCount() & "-CloseDB", AppSettings.CurrentDatabaseName, True)

        If Not AppSettings.DbReader Is Nothing Then
            AppSettings.DbReader.Close()
        End If

        If Not AppSettings.DbCommand Is Nothing Then
            AppSettings.DbCommand.Dispose()
        End If

        _currentItem.CloseConnection()

        ' ActiveInstances and DatabasePasswords are both keyed by CurrentDatabaseName.
        ActiveInstances.Remove(AppSettings.CurrentDatabaseName)

        ' The library's own node, key "0", is found before Items is replaced, since afterwards it
        ' can no longer be looked up.
        CodeItemsTree.SelectedNode = CType(_currentItem.Items(CStr(0)), TreeNode)

        If _currentItem.Items.Count > 0 Then
            _currentItem.Items = New Collection()
        End If

        AppSettings.DatabasePasswords.Remove(AppSettings.CurrentDatabaseName)

        ' Removing the library node first means the lookup below picks a library that is still
        ' open.
        CodeItemsTree.SelectedNode.Remove()

        _currentNode = Nothing

        If ActiveInstances.Count > 0 Then
            ' The first remaining library node in the tree becomes current, found through its Text
            ' as the ActiveInstances key.
            _currentItem = CType(ActiveInstances(CodeItemsTree.Nodes(0).Nodes(0).Text), ChildPage)

            AppSettings.CurrentDatabaseName = _currentItem.Text
            AppSettings.CurrentDatabasePath = _currentItem.DatabasePath

            SaveAccessSettingAndWait("WEB\Access", IncrementAccessCount() & "-MoveDB", AppSettings.CurrentDatabaseName, True)
        End If

        If ActiveInstances Is Nothing OrElse ActiveInstances.Count = 0 Then
            ' With no library left the tree goes back to the root alone.
            BuildTree()
        End If

        ' _currentNode was cleared above, so this restores the selection to the current library's
        ' own node, and only when the caller asks for it.
        If _currentItem.Items.Count > 0 AndAlso restoreSelection Then
            CodeItemsTree.SelectedNode = Nothing

            If _currentNode Is Nothing Then
                CodeItemsTree.SelectedNode = CType(_currentItem.Items(CStr(0)), TreeNode)
            Else
                CodeItemsTree.SelectedNode = CType(_currentItem.Items(CStr(_currentNode.Tag)), TreeNode)
            End If
        End If

    End Sub

End Class
