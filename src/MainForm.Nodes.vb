' Manages the code-item tree of the main form and saves framed web pages to disk. Selecting a node
' runs OnNodeAfterSelect, then LoadSelectedNode, then UpdateSelectedPage, which sets _currentNode
' and _filePath and switches the active page and database when needed. Renaming or creating an
' item goes through OnNodeLabelEdited, which inserts a database row for a placeholder node before
' SaveNodeLabel writes the description and rebuilds the node. ProcessFrames saves each frame's
' document with SaveDocument and points the outer markup at the saved files, sharing _filePath,
' _frameCounter and _fallbackBody with those methods.
Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports CodeLib.Html
Imports System.IO
Imports System.Data.OleDb
Imports UtilityLibrary.CommandBars

Partial Public Class MainForm
    Inherits Form

#Region "Fields"
    Public Document As IHTMLDocument2
    Private _filePath As String
    ''' <summary>
    ''' When this matches the HTML being saved, an XHTML Transitional DOCTYPE is written before it.
    ''' </summary>
    Private _matchPattern As Regex
    ''' <summary>
    ''' Replaced by a fresh empty list at the start of each ProcessFrames call.
    ''' </summary>
    Private _pendingItems As ArrayList
    ''' <summary>
    ''' Holds the URL text between the first slash after the scheme and the last slash, as computed
    ''' in ProcessFrames.
    ''' </summary>
    Private _baseFolder As String
    ''' <summary>
    ''' Numbers the saved frame files f0.htm, f1.htm and so on. It is reset to zero for each page
    ''' and advances only when a frame body was actually saved.
    ''' </summary>
    Private _frameCounter As Integer
    ''' <summary>
    ''' Collects the trimmed body text of every saved frame, or a caller's suffix, and is cleared at
    ''' the start of ProcessFrames.
    ''' </summary>
    Private _fallbackBody As String
#End Region

#Region "Methods"

    ''' <summary>
    ''' Puts the node's full path in the title bar. For tagged nodes, the second backslash-separated
    ''' path segment names the child page, so "Root\Snippets\Loops" gives "Snippets". A tagged node
    ''' must therefore sit at least one level below a root. A change of page makes that page current
    ''' and copies its database path and caption into AppSettings.
    ''' </summary>
    Private Sub UpdateSelectedPage()
        If _currentNode IsNot Nothing AndAlso _currentNode.Tag IsNot Nothing Then
            Me.Text = _currentNode.FullPath
            Dim pageName As String = Split(_currentNode.FullPath, "\")(1)
            If pageName <> AppSettings.CurrentDatabaseName Then
                Try
                    ' Any exception from the lookup or cast is discarded, which leaves
                    ' _currentItem as it was before the following lines read it.
                    _currentItem = CType(ActiveInstances(Split(_currentNode.FullPath, "\")(1)), ChildPage)
                Catch ex As Exception
                End Try
                AppSettings.CurrentDatabasePath = _currentItem.DatabasePath
                AppSettings.CurrentDatabaseName = _currentItem.Text
                ' Records the switch under a key built from the incremented access count plus
                ' "-MoveDB", waiting for the write to finish.
                SaveAccessSettingAndWait("WEB\Access", IncrementAccessCount() & "-MoveDB", AppSettings.CurrentDatabaseName, True)
            End If
        Else
            ' An untagged node, such as a folder, or no selection at all restores the default
            ' title.
            Me.Text = "Code Library"
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first in pre-order over node and all its following siblings, storing
    ''' each node at intX + 1 and leaving intX at the last filled slot. Starting with intX = -1, a
    ''' root with children A and B fills slots 0, 1 and 2. When bIsChecked is set, only checked
    ''' nodes are stored, but the children of unchecked nodes are still visited. The caller must
    ''' size arr_node large enough.
    ''' </summary>
    Public Shared Sub CollectNodes(ByVal node As TreeNode, ByRef arr_node() As TreeNode, ByRef intX As Integer, ByVal bIsChecked As Boolean)
        While (Not node Is Nothing)
            If bIsChecked Then
                If node.Checked Then
                    intX = intX + 1
                    arr_node(intX) = node
                End If
            Else
                intX = intX + 1
                arr_node(intX) = node
            End If


            ' Recursing into the first child is enough, because the recursive call's own loop then
            ' covers that child's siblings.
            If Not node.Nodes Is Nothing AndAlso node.Nodes.Count > 0 Then
                CollectNodes(node.Nodes(0), arr_node, intX, bIsChecked)
            End If
            node = node.NextNode
        End While
    End Sub

    ''' <summary>
    ''' Requires a selected node. The node is remembered in _editingNode so that SaveNodeLabel can
    ''' later clone and replace it.
    ''' </summary>
    Private Sub StartNodeEdit(ByVal sender As Object, ByVal e As System.EventArgs)
        CodeItemsTree.LabelEdit = True
        _editingNode = CodeItemsTree.SelectedNode
        _editingNode.BeginEdit()
    End Sub

    ''' <summary>
    ''' Untagged nodes get image 14 and tag 0 gets image 1. Other tags get the 5/6 pair when they
    ''' have no children, or image 3 otherwise. This differs from SetCollapsedNodeImages only in
    ''' using 1 and 3 where that handler uses 0 and 2. Tags must convert with CInt.
    ''' </summary>
    Private Sub SetSelectedNodeImages(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        If e.Node.Tag Is Nothing Then
            e.Node.ImageIndex = 14
            e.Node.SelectedImageIndex = 14
        Else
            Select Case CInt(e.Node.Tag)
                Case 0
                    e.Node.ImageIndex = 1
                    e.Node.SelectedImageIndex = 1
                Case Else
                    If e.Node.LastNode Is Nothing Then
                        e.Node.ImageIndex = 5
                        e.Node.SelectedImageIndex = 6
                    Else
                        e.Node.ImageIndex = 3
                        e.Node.SelectedImageIndex = 3
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Mirrors SetSelectedNodeImages, using image 0 for tag 0 and image 2 for tagged nodes that
    ''' have children.
    ''' </summary>
    Private Sub SetCollapsedNodeImages(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        If e.Node.Tag Is Nothing Then
            e.Node.ImageIndex = 14
            e.Node.SelectedImageIndex = 14
        Else
            Select Case CInt(e.Node.Tag)
                Case 0
                    e.Node.ImageIndex = 0
                    e.Node.SelectedImageIndex = 0
                Case Else
                    If e.Node.LastNode Is Nothing Then
                        e.Node.ImageIndex = 5
                        e.Node.SelectedImageIndex = 6
                    Else
                        e.Node.ImageIndex = 2
                        e.Node.SelectedImageIndex = 2
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Enables toolbar item 5 and disables Save before syncing the page. A tagged node points
    ''' _filePath at CacheFolder &amp; tag &amp; ".mht", so tag 42 gives CacheFolder &amp; "42.mht".
    ''' An untagged node leaves _filePath at its previous value.
    ''' </summary>
    Private Sub LoadSelectedNode()
        CodeItemsTree.Focus()
        ' IsBusy stays True only while the selection loads.
        AppSettings.IsBusy = True
        Me.Cursor = Cursors.WaitCursor
        _currentNode = CodeItemsTree.SelectedNode
        _toolBar.Items(5).Enabled = True
        SaveButton.Enabled = False
        UpdateSelectedPage()
        ' Toolbar item 5 is turned back off when no tagged item is selected.
        If _currentNode Is Nothing OrElse _currentNode.Tag Is Nothing Then
            _toolBar.Items(5).Enabled = False
        Else
            _filePath = CacheFolder & _currentNode.Tag.ToString() & ".mht"
        End If

        ' Called with a Nothing event argument, so HandleNodeSelected works from the state set
        ' above.
        HandleNodeSelected(Me, Nothing)
        AppSettings.IsBusy = False
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' AfterSelect: Keeps track of the selected node
    ''' </summary>
    Private Sub OnNodeAfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        ' SaveNodeLabel detaches this handler while it removes the edited node, so that the
        ' removal does not trigger a reload.
        LoadSelectedNode()
    End Sub

    ''' <summary>
    ''' A Nothing label means the user abandoned the edit. An unchanged or blank trimmed label
    ''' cancels the edit, and longer labels are cut to 200 characters. A node tagged 99999998 is a
    ''' placeholder with no database row yet, so it is first inserted and then given its real ID.
    ''' </summary>
    Private Sub OnNodeLabelEdited(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs)
        Dim isNew As Boolean = False
        If e.Label IsNot Nothing Then
            Dim label As String = e.Label.Trim()
            If label = e.Node.Text.Trim() OrElse label = "" Then
                e.CancelEdit = True
            Else
                If label.Length > 200 Then
                    label = label.Substring(0, 200)
                End If
                If CInt(e.Node.Tag) = 99999998 Then
                    Dim sqlParts(6) As String
                    sqlParts(0) = "INSERT INTO [CodeItems] (Description, iSort , ParentID, Syntax) VALUES ('_New Code item', "
                    sqlParts(1) = CStr(99999998)
                    sqlParts(2) = ", "
                    sqlParts(3) = CStr(CInt(e.Node.Parent.Tag))
                    sqlParts(4) = ", "
                    ' Syntax stores the position of the page caption in AppSettings.Languages,
                    ' which is -1 if the caption is not listed.
                    sqlParts(5) = CStr(Array.IndexOf(AppSettings.Languages, _currentItem.Caption))
                    sqlParts(6) = ");"
                    _sqlText = String.Concat(sqlParts)
                    AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)
                    AppSettings.DbCommand.ExecuteNonQuery()
                    If AppSettings.DbCommand IsNot Nothing Then
                        AppSettings.DbCommand.Dispose()
                    End If
                    ' @@IDENTITY returns the last identity generated on this connection, so it
                    ' must run on the same connection directly after the INSERT.
                    AppSettings.DbCommand = New OleDbCommand("SELECT @@IDENTITY", _currentItem.Connection)
                    ' The tag becomes the new ID as a string, and later CInt calls convert it
                    ' back.
                    e.Node.Tag = AppSettings.DbCommand.ExecuteScalar().ToString()
                    sqlParts = New String(4) {}
                    sqlParts(0) = "UPDATE [CodeItems] SET iSort = "
                    ' With a new ID of 57 this builds "UPDATE [CodeItems] SET iSort = 57 WHERE ID
                    ' = 57;", replacing the temporary 99999998 sort value.
                    sqlParts(1) = CStr(CInt(e.Node.Tag))
                    sqlParts(2) = " WHERE ID = "
                    sqlParts(3) = CStr(CInt(e.Node.Tag))
                    sqlParts(4) = ";"
                    _sqlText = String.Concat(sqlParts)
                    AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)
                    AppSettings.DbCommand.ExecuteNonQuery()
                    If AppSettings.DbCommand IsNot Nothing Then
                        AppSettings.DbCommand.Dispose()
                    End If
                    ' A parent tagged 0 has no row to flag, so only a real parent gets bChild
                    ' reset.
                    If CInt(e.Node.Parent.Tag) <> 0 Then
                        _sqlText = "UPDATE CodeItems SET bChild = 0 WHERE ID = " & CStr(CInt(e.Node.Parent.Tag)) & ";"
                        AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)
                        AppSettings.DbCommand.ExecuteNonQuery()
                        If AppSettings.DbCommand IsNot Nothing Then
                            AppSettings.DbCommand.Dispose()
                        End If
                    End If
                    isNew = True
                End If
                SaveNodeLabel(isNew, label, e)
                If isNew Then
                    ' Logs the addition under an incremented key with the new item's ID as the
                    ' value.
                    SaveSetting(AppSettings.AppName, "WEB\Access", IncrementAccessCount() & "-AddNode", CInt(e.Node.Tag).ToString())
                End If
            End If
        End If

        ' After a successful insert the tag holds the real ID, so this only catches placeholders
        ' that were never saved. Such a node is removed, and a tagged parent left with no children
        ' gets the childless 5/6 images back.
        If e.Node.Tag Is Nothing OrElse CInt(e.Node.Tag) = 99999998 Then
            If Not isNew OrElse Not e.CancelEdit Then
                Dim parentNode As TreeNode = e.Node.Parent
                e.Node.Remove()
                If CInt(parentNode.Tag) > 0 Then
                    If parentNode.LastNode Is Nothing Then
                        parentNode.ImageIndex = 5
                        parentNode.SelectedImageIndex = 6
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The description goes in as a positional OleDb "?" parameter, while the ID is concatenated
    ''' into the SQL text. The node is then replaced by a clone so that it lands at the end of its
    ''' parent's children and is re-registered in _currentItem.Items under its tag.
    ''' </summary>
    Private Sub SaveNodeLabel(ByVal isNew As Boolean, ByVal label As String, ByRef e As System.Windows.Forms.NodeLabelEditEventArgs)
        Dim sqlParts(2) As String
        sqlParts(0) = "UPDATE CodeItems SET Description = ? WHERE ID = "
        sqlParts(1) = CStr(CInt(e.Node.Tag))
        sqlParts(2) = ";"
        _sqlText = String.Concat(sqlParts)
        AppSettings.DbCommand = New OleDbCommand(_sqlText, _currentItem.Connection)
        AppSettings.DbCommand.Parameters.AddWithValue("@Description", label)
        AppSettings.DbCommand.ExecuteNonQuery()
        If AppSettings.DbCommand IsNot Nothing Then
            AppSettings.DbCommand.Dispose()
        End If
        ' Cancelling stops the TreeView from applying the raw typed text; the trimmed and
        ' truncated label is set directly instead.
        e.CancelEdit = True
        CodeItemsTree.BeginUpdate()
        e.Node.Text = label
        CodeItemsTree.LabelEdit = False
        ' The clone, including its child nodes, is taken after the new text is set, so it carries
        ' the new label.
        Dim newNode As TreeNode = CType(_editingNode.Clone(), TreeNode)
        If Not isNew Then
            ' For a rename, the clone is re-added under the parent of the selected node, so it
            ' moves to the last position among its siblings.
            _currentNode = CodeItemsTree.SelectedNode.Parent
        End If
        RemoveHandler CodeItemsTree.AfterSelect, AddressOf OnNodeAfterSelect
        _editingNode.Remove()
        AddHandler CodeItemsTree.AfterSelect, AddressOf OnNodeAfterSelect
        If isNew Then
            CodeItemsTree.SelectedNode.Nodes.Add(newNode)
        Else
            _currentNode.Nodes.Add(newNode)
            ' The old entry keyed by the tag is dropped before the clone is added under the same
            ' key.
            _currentItem.Items.Remove(CStr(e.Node.Tag))
        End If
        CodeItemsTree.EndUpdate()
        _currentItem.Items.Add(newNode, CStr(e.Node.Tag), Nothing, Nothing)
        ' The handler is attached again by now, so this selection runs LoadSelectedNode for the
        ' clone.
        CodeItemsTree.SelectedNode = newNode
    End Sub

    ''' <summary>
    ''' Each call replaces builder with the outerHTML of the given element and then repeats for its
    ''' parent. The caller therefore receives, through the ByRef builder, the markup of the topmost
    ''' ancestor reached.
    ''' </summary>
    Private Function GetOuterHtml(ByRef builder As StringBuilder, ByVal element As IHTMLElement) As String
        StatusPanel.Text = "Getting HTML..."
        builder = New StringBuilder(element.outerHTML)
        If element.parentElement IsNot Nothing Then
            GetOuterHtml(builder, element.parentElement)
        End If
    End Function

    ''' <summary>
    ''' Writes into the folder GetShortDirectoryPath derives from _filePath and returns the full
    ''' file path. Encoding is UTF-8 when the Unicode box is checked; otherwise it follows the
    ''' document charset, falling back to UTF-8 if that name is unknown to Encoding.GetEncoding. For
    ''' example, fileName "f0.htm" is written beside the page's cached .mht file.
    ''' </summary>
    Private Function SaveDocument(ByVal html As String, ByVal doc As IHTMLDocument2, ByVal fileName As String) As String
        Dim folder As String = GetShortDirectoryPath(_filePath) & CStr(Path.DirectorySeparatorChar)
        Dim fullPath As String = folder & fileName
        Dim writer As StreamWriter
        If UnicodeCheckBox.Checked Then
            writer = New StreamWriter(fullPath, False, Encoding.UTF8)
        Else
            Try
                writer = New StreamWriter(fullPath, False, Encoding.GetEncoding(doc.charset))
            Catch ex As Exception
                writer = New StreamWriter(fullPath, False, Encoding.UTF8)
            End Try
        End If
        If _matchPattern.IsMatch(html) Then
            writer.WriteLine("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN""")
            writer.WriteLine("  ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">")
        End If
        writer.Write(html)
        ' The file is flushed and closed before its path is returned and substituted into the
        ' parent page.
        writer.Flush()
        writer.Close()
        ' The body may have no outer text, in which case nothing is appended.
        If doc.body.outerText IsNot Nothing Then
            _fallbackBody = _fallbackBody & doc.body.outerText.Trim()
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' Writes the file exactly as SaveDocument does but appends the given suffix to _fallbackBody
    ''' instead of the body text. The two methods must be kept in step.
    ''' </summary>
    Private Function SaveDocumentWithSuffix(ByVal html As String, ByVal doc As IHTMLDocument2, ByVal fileName As String, ByVal suffix As String) As String
        Dim folder As String = GetShortDirectoryPath(_filePath) & CStr(Path.DirectorySeparatorChar)
        Dim fullPath As String = folder & fileName
        Dim writer As StreamWriter
        If UnicodeCheckBox.Checked Then
            writer = New StreamWriter(fullPath, False, Encoding.UTF8)
        Else
            Try
                writer = New StreamWriter(fullPath, False, Encoding.GetEncoding(doc.charset))
            Catch ex As Exception
                writer = New StreamWriter(fullPath, False, Encoding.UTF8)
            End Try
        End If
        If _matchPattern.IsMatch(html) Then
            writer.WriteLine("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN""")
            writer.WriteLine("  ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">")
        End If
        writer.Write(html)
        writer.Flush()
        writer.Close()
        _fallbackBody = _fallbackBody & suffix
        Return fullPath
    End Function

    Private Function ProcessFrames(ByVal doc As IHTMLDocument2) As String
        Dim builder As StringBuilder = Nothing
        Dim startIndex As Integer = UrlTextBox.Text.IndexOf("/"c, 8) + 1
        Dim endIndex As Integer = UrlTextBox.Text.LastIndexOf("/"c) + 1
        _baseFolder = UrlTextBox.Text.Substring(startIndex, endIndex - startIndex)
        _pendingItems = New ArrayList()
        GetOuterHtml(builder, doc.body.parentElement)
        ' Only FRAME tags are collected here; IFRAME elements are not included.
        Dim frames As IHTMLElementCollection = CType(doc.all.tags("FRAME"), IHTMLElementCollection)
        _frameCounter = 0
        _fallbackBody = ""
        For Each frame As HTMLIFrame In frames
            Dim source As String = CType(frame, DispHTMLIFrame).src
            ' Frames with an empty src are skipped and do not advance the counter.
            If source <> "" Then
                Try
                    Dim frameDoc As IHTMLDocument2 = CType(frame, DispHTMLIFrame).contentWindow.document
                    If frameDoc.body IsNot Nothing Then
                        ' The source is matched in its HTML-encoded form because that is how it
                        ' appears inside the outer markup, so "a.htm?x=1&y=2" is found as
                        ' "a.htm?x=1&amp;y=2". That text is then replaced with the path of the
                        ' saved f0.htm, f1.htm and so on.
                        builder.Replace(HttpUtility.HtmlEncode(source), SaveDocument(ProcessDocument(frameDoc), frameDoc, "f" & CStr(_frameCounter) & ".htm"))
                        _frameCounter = _frameCounter + 1
                    End If
                Catch ex As Exception
                    ' If reading or saving the frame's document throws, the frame's source is
                    ' pointed at about:blank instead.
                    builder.Replace(HttpUtility.HtmlEncode(source), "about:blank")
                End Try
            End If
        Next
        Return BuildDocument(doc, builder)
    End Function

#End Region

End Class
