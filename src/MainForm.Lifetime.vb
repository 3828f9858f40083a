' Handles the main form's lifetime and the downloading and link-resolving work around it. On load
' it reads the initial folder from the registry, builds the tree, loads settings, waits briefly
' for the browser document, and fills the title and address boxes. On closing it can save the
' selected node and always records every open database path before closing each connection and
' clearing shared state. SaveFlashFile stores a downloaded .swf as a CodeWeb record, and
' ResolveUrl turns a relative link into an absolute one against the page URL.
Imports Microsoft.Win32
Imports CodeLib.Win32
Imports System.IO
Imports System.Data.OleDb

Imports CodeLib.Html

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

	#Region "CodeWeb Members Declarations"

    ''' <summary>
    ''' Registry path under HKEY_CURRENT_USER that OnFormLoad opens, creating it if absent, to read
    ''' InitDir.
    ''' </summary>
    Private Const MruRegistryKey As String = "Software\VB and VBA Program Settings\fishCodeLib\MRUFile"

    #End Region

    #Region "CodeWeb Methods"

    Private Sub OnFormLoad(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Dim regKey As RegistryKey = Nothing
        Try
            regKey = Registry.CurrentUser.CreateSubKey(MruRegistryKey)
            ' When InitDir is not stored, it defaults to the "db" folder beside the executable.
            _initDir = CStr(regKey.GetValue("InitDir", Application.StartupPath & Path.DirectorySeparatorChar & "db"))
        Catch ex As Exception
            Trace.WriteLine("LoadSettingsFromRegistry failed")
        Finally
            ' Closing in Finally releases the key even when reading it failed.
            If Not regKey Is Nothing Then
                regKey.Close()
            End If
        End Try

        Dim sTitle As String

        Call BuildTree()

        ' A failed LoadSettings skips tree styling and all document handling.
        If Not LoadSettings() Then Exit Sub

        ApplyTreeWindowStyle(CodeItemsTree)
        Application.DoEvents()
        If Document.body Is Nothing Then Exit Sub

        ' iWait grows by 100 per pass while each pass sleeps 200 ms, so the loop gives up after 20
        ' passes, about 4 seconds of sleep.
        Dim iWait As Integer = 0
        Do While Document.readyState <> "complete"
            iWait += 100
            Application.DoEvents()
            System.Threading.Thread.Sleep(200)
            If iWait >= 2000 Then Exit Do
        Loop

        sTitle = Document.title.Trim
        NodeText.Text = IIf(sTitle = "", Document.url.Trim, Document.title.Trim).ToString
        ' Local file URLs are decoded before display, while other URLs are shown as they are.
        If Document.url.Trim.StartsWith("file://") Then
            UrlTextBox.Text = DecodeUrl(Document.url.Trim)
        Else
            UrlTextBox.Text = Document.url.Trim
        End If
    End Sub

    Private Sub OnDialogClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs)
        ' SaveState is stored as text and parsed by CBool, defaulting to "False".
        Dim bSaveState As Boolean = CBool(GetSetting(AppSettings.AppName, "Settings", "SaveState", "False"))
        If bSaveState Then
            If Not CodeItemsTree.SelectedNode Is Nothing AndAlso Not CodeItemsTree.SelectedNode.Tag Is Nothing Then
                SaveSetting(AppSettings.AppName, "Settings", "StateID", CodeItemsTree.SelectedNode.Tag.ToString)
                ' Element 1 of the "\"-separated full path is the node one level below the root,
                ' and it is saved as StateDB.
                Dim saNodePath As String() = Split(CodeItemsTree.SelectedNode.FullPath, "\")
                SaveSetting(AppSettings.AppName, "Settings", "StateDB", saNodePath(1))
            Else
                SaveSetting(AppSettings.AppName, "Settings", "StateID", "0")
                SaveSetting(AppSettings.AppName, "Settings", "StateDB", "")
            End If
        End If

        Try
            ' Removing the whole section first means DatabaseN entries left over from an earlier
            ' session with more databases do not survive; the call throws when the section is
            ' missing, and that is ignored.
            Call DeleteSetting(AppSettings.AppName, "Settings\DB")
        Catch ex As Exception

        End Try

        Dim index As Integer = 0
        Dim page As ChildPage
        For Each page In ActiveInstances
            _currentItem = CType(ActiveInstances(page.Text), ChildPage)
            ' Paths are saved as Database0, Database1, … in collection order, each page being
            ' looked up by its Text as key.
            SaveSetting(AppSettings.AppName, "Settings\DB", "Database" & index, CType(ActiveInstances(page.Text), ChildPage).DatabasePath)
            Call CType(ActiveInstances(page.Text), ChildPage).CloseConnection()
            index += 1
        Next

        CreateTempFolder("CodeWeb")

        ' Replacing the collection drops every page reference after their connections were closed
        ' above.
        ActiveInstances = New Collection
        Call AppSettings.DatabasePasswords.Clear()
        Call MemoryManager.TrimWorkingSet()
    End Sub

    Private Sub OnExitClicked(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        Me.Close()

    End Sub

    Private Sub SaveFlashFile(ByVal sURL As String)

        Dim sCachePath As String
        Dim downloadedFile As FileInfo

        ' The cache file is named after the current node's Tag, the CodeID that is also inserted
        ' below.
        sCachePath = CacheFolder & _currentNode.Tag.ToString
        _filePath = sCachePath & ".swf"

        'make temp file remote file
        Dim hResult As Integer = WindowsAPI.URLDownloadToFile(0, sURL, _filePath, 0, 0)
        downloadedFile = New FileInfo(_filePath)

        ' A record is inserted only when the download succeeded, so an older cached file is not
        ' stored in its place.
        If hResult = 0 AndAlso downloadedFile.Exists Then
            ' Keeps the URL only up to and including ".swf" (in either case), which drops any
            ' query string; a URL without it is kept whole. The title is the file name after the
            ' last "/".
            If sURL.ToLower.IndexOf(".swf") >= 0 Then sURL = sURL.Substring(0, sURL.ToLower.IndexOf(".swf") + 4)
            _sqlText = "INSERT INTO CodeWeb (CodeID, [FILE], TextBody, Title, Description, [Size]) VALUES (" & CInt(_currentNode.Tag) & ", @FILE, " & "@TextBody, '" & sURL.Substring(sURL.LastIndexOf("/"c) + 1).Replace("'", "''") & _
                "', '" & sURL.Replace("'", "''") & "', " & downloadedFile.Length & ")"
            ' The downloaded file path and a single-space text body go to InsertPageRecord on the
            ' current page's connection.
            Call InsertPageRecord(_sqlText, _filePath, _currentItem.Connection, " ")
        End If

    End Sub


    Private Sub ResolveUrl(ByRef sHREF As String, ByVal sURL As String)
        Dim sSplit() As String

        Dim sExpandedHREF As String

        Dim sRoot As String

        Dim sBase() As String

        Dim iReturn As Integer

        sBase = sHREF.Split("/"c)

        If sURL.LastIndexOf("?") <> -1 Then
            ' Cutting at the last "/" before "?" keeps slashes inside the query string from
            ' counting as path levels.
            sURL = sURL.Substring(0, sURL.LastIndexOf("/"c, sURL.LastIndexOf("?"c)) + 1)
        Else
            If sURL.StartsWith("file://") Then
                sURL = sURL.Replace("\", "/")
                sURL = sURL.Substring(0, sURL.LastIndexOf("/"c) + 1)
            Else
                sURL = sURL.Substring(0, sURL.LastIndexOf("/"c) + 1)
            End If
        End If

        sSplit = sURL.Split("/"c)
        iReturn = sSplit.Length - 2

        If sSplit(sSplit.Length - 1).StartsWith("#") Then
            ReDim Preserve sSplit(iReturn)
        End If

        If sHREF.StartsWith("/") Then
            iReturn = 2
            sExpandedHREF = sHREF
        Else
            For n As Integer = 0 To sBase.Length - 1
                ' Each ".." climbs one level; in the example iReturn drops from 4 to 3.
                If sBase(n) = ".." Then
                    iReturn -= 1
                Else
                    sExpandedHREF = sExpandedHREF & "/" & sBase(n)
                End If
            Next
            ' Raising the value to 2 keeps at least the scheme, the empty part and the host
            ' (indices 0 to 2).
            If iReturn <= 1 Then
                iReturn = 2
            End If
        End If

        For i As Integer = 0 To iReturn
            sRoot = sRoot & "/" & sSplit(i)
        Next

        If sRoot.EndsWith("/") Then
            ' The collapsing of "//" is applied only to the link part, so the scheme's "//" in
            ' sRoot is kept.
            sHREF = sRoot.Substring(1, sRoot.Length - 2) & sExpandedHREF.Replace("/./", "/").Replace("//", "/")
        Else
            sHREF = (sRoot & sExpandedHREF.Replace("/./", "/").Replace("//", "/")).Substring(1)
        End If

    End Sub

	#End Region

End Class
