Imports CodeLibWeb

''' <summary>
''' Calls MainForm members directly, without showing the form.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub DecodeUrlKeepsALiteralPlusAndDecodesSpaces()
        Using form As New MainForm
            ' %20 is decoded to a space, but a literal + stays as it is and does not become a
            ' space.
            Assert.Equal("file:///a+b c.htm", form.DecodeUrl("file:///a+b%20c.htm"))
        End Using
    End Sub

    <Fact>
    Public Sub CreateTempFolderEmptiesAnExistingFolder()
        Dim folder As String = MainForm.CreateTempFolder("clw-rules")
        File.WriteAllText(Path.Combine(folder, "old.txt"), "x")
        ' A second call with the same name returns the same path and leaves the folder empty.
        Assert.Equal(folder, MainForm.CreateTempFolder("clw-rules"))
        Assert.Empty(Directory.GetFileSystemEntries(folder))
    End Sub

    <Fact>
    Public Sub CollectNodesWalksDepthFirstAndSkipsUncheckedWhenAsked()
        Dim root As New TreeNode("root")
        Dim a As TreeNode = root.Nodes.Add("a")
        Dim a1 As TreeNode = a.Nodes.Add("a1")
        Dim b As TreeNode = root.Nodes.Add("b")
        a1.Checked = True
        b.Checked = True
        ' Four slots. CollectNodes writes from index 1, so slot 0 stays empty.
        Dim nodes(3) As TreeNode
        Dim count As Integer = 0
        MainForm.CollectNodes(a, nodes, count, False)
        ' Starting at a, the walk covers a and a1, then continues to the following sibling b,
        ' which gives 3.
        Assert.Equal(3, count)
        Assert.Equal({"a", "a1", "b"}, nodes.Skip(1).Select(Function(n) n.Text).ToArray())
        nodes = New TreeNode(3) {}
        count = 0
        ' With the flag True, only the checked nodes a1 and b are collected, in walk order.
        MainForm.CollectNodes(a, nodes, count, True)
        Assert.Equal(2, count)
        Assert.Same(a1, nodes(1))
        Assert.Same(b, nodes(2))
    End Sub

End Class
