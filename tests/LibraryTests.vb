Imports CodeLibWeb

''' <summary>
''' Each test writes a library, remembers it as the one to open, and drives the modal MainForm from
''' timers; any checks on the file come after the dialog has closed.
''' </summary>
Public Class LibraryTests

    ''' <summary>A library holding A (with the child B) and C.</summary>
    Private Shared Function LibraryWithItems(Optional ByVal name As String = "snips.mdb") As String
        Dim library As String = NewLibrary(name)
        ' A and C have ParentID 0, so they sit directly under the library, and B has ParentID 1,
        ' so it sits under A.
        Query(library, "INSERT INTO CodeItems (ID, Description, iSort, ParentID) VALUES (1, 'A', 1, 0), (2, 'B', 2, 1), (3, 'C', 3, 0)")
        Return library
    End Function

    Private Shared Sub WithLibraryDialog(ByVal [step] As Action(Of MainForm), Optional ByVal nested As Action(Of Form) = Nothing)
        ' WithDialog waits until MainForm shows the page's title, runs step on it and closes it;
        ' when nested is given, it first answers the dialog that MainForm raises while loading.
        WithDialog(Of MainForm)(Sub() Call New Connect().OnSave(DialogTests.NewPage("<html><body>x</body></html>")), [step], nested)
    End Sub

    Private Shared Function LibraryNode(ByVal form As MainForm) As TreeNode
        ' The library node is the first child of the single root, so it is the first remembered
        ' library.
        Return form.CodeItemsTree.Nodes(0).Nodes(0)
    End Function

    Private Shared Function Find(ByVal form As MainForm, ByVal text As String) As TreeNode
        ' Returns the first node whose Text matches, searching in preorder; First throws if no
        ' node has that text.
        Return form.CodeItemsTree.Nodes.Find("", True).Concat(All(form.CodeItemsTree.Nodes)).First(Function(n) n.Text = text)
    End Function

    Private Shared Function All(ByVal nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        ' Preorder: each node comes before its own subtree, recursing through every level.
        Return nodes.Cast(Of TreeNode)().SelectMany(Function(n) {n}.Concat(All(n.Nodes)))
    End Function

    ''' <summary>Ends a label edit with the text typed, as the tree does.</summary>
    Private Shared Sub EndEdit(ByVal form As MainForm, ByVal node As TreeNode, ByVal label As String)
        ' Calls the protected OnAfterLabelEdit by reflection, so the form's AfterLabelEdit
        ' handling runs with this label without a real edit session.
        GetType(TreeView).GetMethod("OnAfterLabelEdit", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.CodeItemsTree, {New NodeLabelEditEventArgs(node, label)})
    End Sub

    ''' <summary>Deletes a node with the toolbar's Delete, answering Yes.</summary>
    Private Shared Sub Delete(ByVal form As MainForm, ByVal node As TreeNode)
        form.CodeItemsTree.SelectedNode = node
        ' The timer must be armed before the click, because the confirmation box is modal and
        ' PerformClick does not return until the box is answered.
        AnswerMessage("Confirm Node Delete", DialogResult.Yes)
        ToolBar(form).Items(8).PerformClick()
    End Sub

    <Fact>
    Public Sub ARememberedLibraryOpensWithItsItemsNested()
        ' Remember stores the path under Settings\DB, where the dialog finds it when it loads.
        Remember(LibraryWithItems())
        WithLibraryDialog(
            Sub(form)
                Dim library As TreeNode = LibraryNode(form)
                Assert.Equal("snips.mdb", library.Text)
                ' Only the top-level rows appear directly under the library, in the order of
                ' iSort; B is nested under A.
                Assert.Equal({"A", "C"}, library.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
                Assert.Equal("B", Find(form, "A").Nodes(0).Text)
                ' Image 2 marks a node that has children; a later test expects 5 once its last
                ' child is gone.
                Assert.Equal(2, Find(form, "A").ImageIndex)
                Assert.True(ToolBar(form).Items(8).Enabled)
            End Sub)
    End Sub

    <Fact>
    Public Sub AddingANodeInsertsItsRowAndGivesItATag()
        Dim library As String = LibraryWithItems()
        Remember(library)
        WithLibraryDialog(
            Sub(form)
                form.CodeItemsTree.SelectedNode = Find(form, "C")
                ' Toolbar item 5 adds a new node under the selected one, C here, and the label
                ' edit then names it.
                ToolBar(form).Items(5).PerformClick()
                Dim added As TreeNode = Find(form, "")
                EndEdit(form, added, "New one")
                Dim node As TreeNode = Find(form, "New one")
                Assert.Equal("C", node.Parent.Text)
                Dim rows = Query(library, "SELECT ID, ParentID, iSort FROM CodeItems WHERE Description = 'New one'")
                ' The node's Tag carries the new row's ID.
                Assert.Equal(CStr(rows.Single()(0)), node.Tag.ToString())
                ' ParentID 3 is C's ID. Values come back from Sqlite as Long, hence 3L.
                Assert.Equal(3L, rows.Single()(1))
                ' The new row's iSort is expected to equal its own ID.
                Assert.Equal(rows.Single()(0), rows.Single()(2))
            End Sub)
    End Sub

    <Fact>
    Public Sub RenamingANodeUpdatesItsDescription()
        Dim library As String = LibraryWithItems()
        Remember(library)
        WithLibraryDialog(
            Sub(form)
                form.CodeItemsTree.SelectedNode = Find(form, "B")
                ' Toolbar item 7 starts the rename, and EndEdit commits the typed label.
                ToolBar(form).Items(7).PerformClick()
                EndEdit(form, Find(form, "B"), "B's new name")
                Assert.Equal("A", Find(form, "B's new name").Parent.Text)
            End Sub)
        ' Read after the dialog has closed, row ID 2 (B) holds the new description.
        Assert.Equal("B's new name", Query(library, "SELECT Description FROM CodeItems WHERE ID = 2").Single()(0))
    End Sub

    <Fact>
    Public Sub DeletingANodeRemovesItsSubtreeRows()
        Dim library As String = LibraryWithItems()
        Remember(library)
        WithLibraryDialog(
            Sub(form)
                Delete(form, Find(form, "A"))
                Assert.Equal({"C"}, LibraryNode(form).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
            End Sub)
        ' Only C's row survives, so B's row went with its parent A.
        Assert.Equal({3L}, Query(library, "SELECT ID FROM CodeItems").Select(Function(r) r(0)).ToArray())
    End Sub

    <Fact>
    Public Sub DeletingTheLastChildMarksItsParentALeaf()
        Dim library As String = LibraryWithItems()
        Remember(library)
        WithLibraryDialog(
            Sub(form)
                Delete(form, Find(form, "B"))
                Assert.Equal(5, Find(form, "A").ImageIndex)
            End Sub)
        ' The single row comes back as {ID, bChild}; row 1 is expected to read bChild = 1 once its
        ' only child is deleted.
        Assert.Equal({1L, 1L}, Query(library, "SELECT ID, bChild FROM CodeItems WHERE ID = 1").Single())
    End Sub

    <Fact>
    Public Sub TheRootIsNotDeletedAndNoQuestionAsked()
        Dim library As String = LibraryWithItems()
        Remember(library)
        WithLibraryDialog(
            Sub(form)
                form.CodeItemsTree.SelectedNode = form.CodeItemsTree.Nodes(0)
                ' WhenShown stops its timer only once a matching box appears, so a timer that is
                ' still enabled shows that no confirmation was asked.
                Dim asked As Timer = AnswerMessage("Confirm Node Delete", DialogResult.Yes)
                ToolBar(form).Items(8).PerformClick()
                Assert.True(asked.Enabled)
                ' Disposed so that it cannot answer a box raised later.
                asked.Dispose()
                Assert.Equal("snips.mdb", LibraryNode(form).Text)
            End Sub)
        Assert.True(IO.File.Exists(library))
    End Sub

    <Fact>
    Public Sub DeletingALibraryRemovesItsFileAndItsSettingsEntry()
        Dim library As String = LibraryWithItems("Bob's snips.mdb")
        ' The settings file lists this library and one other; after the delete, only the other
        ' entry should remain.
        IO.File.WriteAllText(AppSettings.ConfigPath, "<CodeLib><DB name=""" & library & """ /><DB name=""other.mdb"" /></CodeLib>")
        Remember(library)
        WithLibraryDialog(
            Sub(form)
                Delete(form, LibraryNode(form))
            End Sub)
        Assert.False(IO.File.Exists(library))
        Dim settings As New Xml.XmlDocument
        settings.Load(AppSettings.ConfigPath)
        Assert.Equal({"other.mdb"}, settings.SelectNodes("/CodeLib/DB").Cast(Of Xml.XmlElement)().Select(Function(e) e.GetAttribute("name")).ToArray())
    End Sub

    <Fact>
    Public Sub ClosingTheLastLibraryLeavesTheRootAloneWithItsItemsDisabled()
        Remember(LibraryWithItems())
        WithLibraryDialog(
            Sub(form)
                form.CodeItemsTree.SelectedNode = LibraryNode(form)
                ' Toolbar item 1 closes the selected library, which is the only one open.
                ToolBar(form).Items(1).PerformClick()
                Assert.Equal(0, form.CodeItemsTree.Nodes(0).Nodes.Count)
                ' With no library open, items 1, 2, 5, 7 and 8 are all expected to be disabled.
                Assert.Equal({False, False, False, False, False}, {1, 2, 5, 7, 8}.Select(Function(i) ToolBar(form).Items(i).Enabled).ToArray())
            End Sub)
    End Sub

    <Fact>
    Public Sub ALibraryWithAPasswordOpensOnceItIsGivenAndStaysClosedWhenCancelled()
        Dim plain As String = LibraryWithItems()
        Dim library As String = Path.Combine(Path.GetDirectoryName(plain), "locked.mdb")
        ' CompactDatabase copies the plain library into locked.mdb with the password pw set.
        Call New JRO.JetEngine().CompactDatabase(AppSettings.ConnectionString & plain, AppSettings.ConnectionString & library & ";Jet OLEDB:Database Password=pw")
        Remember(library)
        ' The nested action types pw into the PasswordForm before MainForm's own step runs.
        WithLibraryDialog(Sub(form) Assert.Equal("A", LibraryNode(form).Nodes(0).Text),
            Sub(f)
                CType(f, PasswordForm).NewPasswordBox.Text = "pw"
                CType(f, PasswordForm).OkButton.PerformClick()
            End Sub)
        ' On the second open, the password box is cancelled, so no library node, active instance
        ' or stored password should remain.
        WithLibraryDialog(
            Sub(form)
                Assert.Equal(0, form.CodeItemsTree.Nodes(0).Nodes.Count)
                Assert.Equal(0, MainForm.ActiveInstances.Count)
                Assert.False(AppSettings.DatabasePasswords.ContainsKey("locked.mdb"))
            End Sub,
            Sub(f) CType(f, PasswordForm).CancelBtn.PerformClick())
    End Sub

End Class
