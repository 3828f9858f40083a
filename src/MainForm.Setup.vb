Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Data.OleDb
Imports CodeLib.Html
Imports UtilityLibrary.CommandBars

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ' Each address of the page being saved, with the local copy it was given.
    Private _urlMap As Hashtable

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ToolBarResources = New System.Resources.ResourceManager(GetType(MainForm))
        ActiveInstances = New Collection
        ' CreateTempFolder deletes any existing CodeWeb folder, recreates it and makes it the
        ' current directory. The trailing separator lets callers write CacheFolder & tag & ".mht".
        CacheFolder = CreateTempFolder("CodeWeb") & Path.DirectorySeparatorChar
        ' Gives slots 0 to 100. FormatUrl doubles the array once _threadCount passes the upper
        ' bound.
        ReDim _workerThreads(100)
        _urlMap = New Hashtable

        Const Options As RegexOptions = RegexOptions.IgnoreCase
        ' Group 1 is the img src value, ending at a quote, whitespace or '>'.
        _imgRegex = New Regex("<img[^>]+src\s*=\s*[""']?([^""'\s>]+)", Options)
        _hrefPattern = New Regex("<link[^>]+href\s*=\s*[""']?([^""'\s>]+)", Options)
        ' The lookahead requires rel=stylesheet somewhere in the link tag before the href is
        ' captured, so other link tags are not matched.
        _cssUrlRegex = New Regex("<link(?=[^>]*rel\s*=\s*[""']?stylesheet)[^>]*href\s*=\s*[""']?([^""'\s>]+)[^>]*>", Options)
        ' Matches @import both with and without url(. Group 3 holds the bare address without
        ' quotes.
        _importPattern = New Regex("@import\s*(url\()?\s*([""']?([^""'\s;)]+)[""']?)", Options)
        ' Group 2 is the raw text inside url(...), quotes included, which is why FormatUrl trims
        ' quotes itself.
        _backgroundImageRegex = New Regex("(url)\(([^)]*)\)", Options)
        _alphaImageRegex = New Regex("AlphaImageLoader\([^)]*src\s*=\s*[""']?([^""',)]+)", Options)
        ' Takes a whole object element up to the first </object> (lazy match), or an embed tag
        ' with an optional closing tag.
        _objectRegex = New Regex("<object[\s\S]*?</object>|<embed[^>]*>(\s*</embed>)?", Options)
        ' Group 1 is an embed src or the value of a param named movie.
        _embedRegex = New Regex("(?:<embed[^>]+src|<param[^>]+name\s*=\s*[""']?movie[""']?[^>]+value)\s*=\s*[""']?([^""'\s>]+)", Options)
        _matchPattern = New Regex("<html[^>]+xmlns\s*=\s*[""']?http://www\.w3\.org/1999/xhtml", Options)

        _toolBar = New ToolBarEx
        _toolBar.Dock = DockStyle.Top
        _toolBar.LayoutStyle = ToolStripLayoutStyle.Flow
        ' handlers, names and tips are read by the same index i, so the three arrays must keep the
        ' same length and order.
        Dim handlers As System.EventHandler() = {AddressOf BrowseDatabases, AddressOf OnCloseClick, AddressOf OnReloadClick, AddressOf OnExpandAllClick, AddressOf CollapseAllNodes, AddressOf OnAddNodeClick, AddressOf LaunchCodeLib, AddressOf StartNodeEdit, AddressOf OnDeleteNodeClick, AddressOf OnSetPasswordClick, AddressOf OnExitClicked}
        Dim names As String() = {"Open", "Close", "Reload", "Expand", "Collapse", "Add", "CodeLib", "Rename", "Delete", "Password", "Exit"}
        Dim tips As String() = {"Open libraries", "Close the current library", "Reload the current library", "Expand all nodes", "Collapse all nodes", "Add a node under the selected one", "Start CodeLib", "Rename the selected node", "Delete the selected node", "Set the current library's password", "Exit"}
        For i As Integer = 0 To handlers.Length - 1
            Dim item As New ToolBarItem
            item.Text = names(i)
            ' Every button gets the same "Blank" bitmap. Its position in Items follows the arrays,
            ' so Close, Reload, Rename and Delete sit at 1, 2, 7 and 8, the indexes LoadTree
            ' enables. BuildTree disables those four and Add at 5.
            _toolBar.Items.Add(CreateToolBarItem(item, ToolBarItemStyle.PushButton, handlers(i), names(i), tips(i), LoadBitmap("Blank")))
        Next

        ModeComboBox = New UtilityLibrary.WinControls.TextComboBox
        ModeComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' The combo lists the enum names in declaration order. OnSaveModeChanged casts
        ' SelectedIndex straight back to _WebSaveMode, so position i must equal the value of the
        ' i-th name.
        ModeComboBox.Items.AddRange([Enum].GetNames(GetType(_WebSaveMode)))
        _toolBar.Items.Add(New ToolStripControlHost(ModeComboBox))
        Me.Controls.Add(_toolBar)

        AddHandler ModeComboBox.SelectedIndexChanged, AddressOf OnSaveModeChanged
        AddHandler CodeItemsTree.AfterSelect, AddressOf OnNodeAfterSelect
        AddHandler CodeItemsTree.AfterExpand, AddressOf SetSelectedNodeImages
        AddHandler CodeItemsTree.AfterCollapse, AddressOf SetCollapsedNodeImages
        AddHandler CodeItemsTree.AfterLabelEdit, AddressOf OnNodeLabelEdited
        AddHandler SaveButton.Click, AddressOf SaveItem
        AddHandler NodeText.KeyDown, AddressOf HandleEnterKey
        AddHandler Me.Closing, AddressOf OnDialogClosing
    End Sub

    ''' <summary>
    ''' For a link: its target is loaded in the browser, and its document is the one saved.
    ''' </summary>
    Public Sub New(ByVal URL As String)
        ' The parameterless constructor runs first, so the toolbar, maps and regexes exist before
        ' Document is set.
        Me.New()
        Using host As New WebBrowserHost
            host.Navigate(URL)
            ' Document is read inside the Using block, before host is disposed.
            Document = host.WebBrowser.Document
        End Using
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' This is set before MyBase.OnLoad, so Load handlers see the combo matching SaveMode. The
        ' SelectedIndexChanged it raises writes the same value back.
        ModeComboBox.SelectedIndex = SaveMode
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Sets the current library's password; the connection is reopened with whatever password
    ''' the library then has.
    ''' </summary>
    Private Sub OnSetPasswordClick(ByVal sender As Object, ByVal e As EventArgs)
        ' With no open library there is no _currentItem. The connection is reopened whatever the
        ' dialog returns.
        If ActiveInstances.Count = 0 Then Return
        _currentItem.CloseConnection()
        Dim passwordDialog As New PasswordForm
        passwordDialog.ShowPasswordDialog()
        passwordDialog.Dispose()
        _currentItem.OpenConnection()
    End Sub

    ''' <summary>
    ''' Opens a library (or rebuilds one already open) under the root, asking for its password
    ''' while the engine refuses it. With selectLibrary, its node becomes the selected node.
    ''' </summary>
    Private Sub LoadTree(ByVal databasePath As String, ByVal selectLibrary As Boolean)
        ' ActiveInstances and DatabasePasswords are keyed by the file name alone, not the full
        ' path.
        Dim name As String = Path.GetFileName(databasePath)
        Dim page As ChildPage
        If ActiveInstances.Contains(name) Then
            page = CType(ActiveInstances(name), ChildPage)
            ' Reload branch: only the old library node (key "0") and the item map are dropped. The
            ' connection stays open.
            CType(page.Items("0"), TreeNode).Remove()
            page.Items = New Collection
        Else
            Dim previousSetting As String = AppSettings.CurrentDatabaseName
            page = New ChildPage
            page.DatabasePath = Path.GetFullPath(databasePath)
            page.Text = name
            ' If the user cancels, the blank password entry is removed and the previous current
            ' name is restored, so a failed open leaves the settings as they were.
            AppSettings.DatabasePasswords(name) = ""
            AppSettings.CurrentDatabaseName = name
            Do
                Try
                    page.OpenConnection()
                    Exit Do
                Catch ex As OleDbException When ex.Message = "Not a valid password."
                    Dim passwordDialog As New PasswordForm
                    passwordDialog.PasswordMode = 1
                    If Not passwordDialog.ShowPasswordDialog() Then
                        AppSettings.DatabasePasswords.Remove(name)
                        AppSettings.CurrentDatabaseName = previousSetting
                        Return
                    End If
                End Try
            Loop
            ActiveInstances.Add(page, name)
        End If
        _currentItem = page
        AppSettings.CurrentDatabaseName = name
        AppSettings.CurrentDatabasePath = page.DatabasePath

        ' Nodes(0) is the root that BuildTree creates. The library node's Tag 0 and key "0" are
        ' what the tree code uses to recognise a library.
        Dim libraryNode As TreeNode = CodeItemsTree.Nodes(0).Nodes.Add(name)
        libraryNode.Tag = 0
        page.Items.Add(libraryNode, "0")
        Dim parents As New Hashtable
        AppSettings.DbCommand = New OleDbCommand("SELECT ID, Description, ParentID FROM [CodeItems] ORDER BY iSort", page.Connection)
        AppSettings.DbReader = AppSettings.DbCommand.ExecuteReader(CommandBehavior.SingleResult)
        While AppSettings.DbReader.Read
            Dim node As New TreeNode(AppSettings.DbReader("Description").ToString)
            node.Tag = CInt(AppSettings.DbReader("ID"))
            page.Items.Add(node, CStr(node.Tag))
            ' Val turns an empty or non-numeric ParentID into 0, giving "0", the library node's
            ' key, so that item lands under the library node. ParentID 12 gives "12".
            parents(node) = CStr(Val(AppSettings.DbReader("ParentID").ToString))
        End While
        AppSettings.DbReader.Close()
        AppSettings.DbCommand.Dispose()
        ' A second pass is needed because a child's row may come before its parent's row in iSort
        ' order. A parent ID absent from Items also falls back to the library node.
        For Each node As TreeNode In page.Items
            If parents.Contains(node) Then
                If page.Items.Contains(CStr(parents(node))) Then
                    CType(page.Items(CStr(parents(node))), TreeNode).Nodes.Add(node)
                Else
                    libraryNode.Nodes.Add(node)
                End If
            End If
        Next
        For Each node As TreeNode In page.Items
            ' This runs for the library node as well as the items.
            SetCollapsedNodeImages(Me, New TreeViewEventArgs(node))
        Next

        For Each index As Integer In New Integer() {1, 2, 7, 8}
            _toolBar.Items(index).Enabled = True
        Next
        If selectLibrary Then CodeItemsTree.SelectedNode = libraryNode
    End Sub

    ''' <summary>
    ''' Gives the local copy of an address of the page, fetched into the cache folder once per
    ''' address (on a worker thread with onWorker); subPath gets the resolved address. "" for what
    ''' can't be fetched.
    ''' </summary>
    Private Function FormatUrl(ByVal url As String, ByRef sb As StringBuilder, ByVal webPath As String, ByRef subPath As String, ByVal onWorker As Boolean, ByVal tag As String) As String
        ' Whitespace, then quote characters, are trimmed and the result is HTML-decoded (&amp;
        ' becomes &). Empty, fragment-only, data:, javascript: and about: addresses give "".
        Dim address As String = HttpUtility.HtmlDecode(url.Trim.Trim(""""c, "'"c))
        Dim lower As String = address.ToLower
        If address = "" OrElse address.StartsWith("#") OrElse lower.StartsWith("data:") OrElse lower.StartsWith("javascript:") OrElse lower.StartsWith("about:") Then Return ""
        ' An address that already equals a local path returned earlier comes back unchanged and is
        ' not downloaded again.
        If _urlMap.ContainsValue(address) Then Return address
        If lower.StartsWith("http://") OrElse lower.StartsWith("https://") OrElse lower.StartsWith("file:") Then
        ElseIf address.StartsWith("//") Then
            address = webPath.Substring(0, webPath.IndexOf(":") + 1) & address
        Else
            ResolveUrl(address, webPath)
        End If
        ' subPath is left untouched on the earlier returns.
        subPath = address
        If _urlMap.Contains(address) Then Return CStr(_urlMap(address))

        Dim localPath As String = Path.GetDirectoryName(_filePath) & Path.DirectorySeparatorChar & _
            Path.GetFileNameWithoutExtension(_filePath) & "_" & _urlMap.Count & Path.GetExtension(address.Split("?"c, "#"c)(0))
        ' The address is mapped before the download starts, so a repeat call returns this path
        ' even if the fetch fails.
        _urlMap(address) = localPath
        Dim downloader As New FileDownloader
        downloader.Url = address
        downloader.Destination = localPath
        If onWorker Then
            ' With the initial 101 slots, the array grows to 202 when _threadCount reaches 101.
            If _threadCount > _workerThreads.GetUpperBound(0) Then ReDim Preserve _workerThreads(_threadCount * 2)
            _workerThreads(_threadCount) = New Threading.Thread(AddressOf downloader.Download)
            _workerThreads(_threadCount).Name = address
            ' The thread is not joined here, so the returned file may not exist yet.
            _workerThreads(_threadCount).Start()
            _threadCount += 1
        Else
            downloader.Download()
        End If
        Return localPath
    End Function

    ''' <summary>
    ''' Makes a document's markup in sb stand alone: its style sheets, url()s, images, links and
    ''' linked sheets point at local copies.
    ''' </summary>
    Private Function BuildDocument(ByVal doc As IHTMLDocument2, ByVal sb As StringBuilder) As String
        ' Each step gets the same sb and doc.url. The sheets gathered by ProcessStyleSheet go to
        ' both RewriteCssUrls and RewriteScripts, and the result is sb after all the steps.
        Dim sheets As New ArrayList
        For Each sheet As IHTMLStyleSheet In doc.styleSheets
            ProcessStyleSheet(sheet, sheets, sb, doc.url)
        Next
        RewriteCssUrls(sheets, sb, doc.url)
        RewriteReferences(sb, doc.url)
        RewriteScripts(sheets, sb, doc.url)
        Return sb.ToString
    End Function

End Class
