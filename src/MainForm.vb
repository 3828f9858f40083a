Imports System.Threading
Imports UtilityLibrary.CommandBars
Imports UtilityLibrary.WinControls
Imports UtilityLibrary


#Region "MainForm"

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' A fixed-size dialog that shows code items from one or more .mdb databases in a sorted tree,
    ''' with a Title box, a read-only Url box, a "Save To" choice between a new node and the
    ''' selected node, Save and Cancel buttons, a status bar and a Unicode check box. Shared helpers
    ''' set up toolbar items and fetch bitmaps and icons from the shared ToolBarResources. Click
    ''' handlers start CodeLib.exe, open databases through LoadTree, close through CloseDatabase and
    ''' reload through LoadTree followed by LoadSelectedNode. Application settings hold an access
    ''' counter and an AccessRun flag that SaveAccessSettingAndWait polls.
    ''' </summary>
    Friend WithEvents ModeComboBox As UtilityLibrary.WinControls.TextComboBox
    ''' <summary>
    ''' Starting folder for the database dialog opened by BrowseDatabases.
    ''' </summary>
    Private _initDir As String
    ''' <summary>
    ''' One manager shared by every instance, so LoadBitmap and LoadIcon can run without a form.
    ''' </summary>
    Private Shared ToolBarResources As System.Resources.ResourceManager


#Region " Windows Form Designer generated code "

    Friend WithEvents CodeItemsTree As System.Windows.Forms.TreeView
    Friend WithEvents SecondLabel As System.Windows.Forms.Label
    Friend WithEvents SaveButton As PinkieControls.ButtonXP
    Friend WithEvents ItemRadio As System.Windows.Forms.RadioButton
    Friend WithEvents StatusPanel As System.Windows.Forms.StatusBarPanel
    Friend WithEvents UnicodeCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ToolImages As System.Windows.Forms.ImageList
    Friend WithEvents NodeText As System.Windows.Forms.TextBox
    Friend WithEvents UrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FirstLabel As System.Windows.Forms.Label
    Friend WithEvents LeftPanel As System.Windows.Forms.Panel
    Friend WithEvents RightPanel As System.Windows.Forms.Panel
    Friend WithEvents ModeGroupBox As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' Shadows Form.CancelButton; InitializeComponent also assigns it to MyBase.CancelButton, so
    ''' pressing Esc clicks it, and its DialogResult of Cancel closes the form when shown modally.
    ''' </summary>
    Friend Shadows WithEvents CancelButton As PinkieControls.ButtonXP
    Friend WithEvents NewRadio As System.Windows.Forms.RadioButton
    Friend WithEvents WebStatusBar As System.Windows.Forms.StatusBar
    Friend WithEvents OpenDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveDialog As System.Windows.Forms.SaveFileDialog
    ''' <summary>
    ''' Container the ImageList is created in.
    ''' </summary>
    Private _components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me._components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MainForm))
        Me.CodeItemsTree = New System.Windows.Forms.TreeView
        Me.ToolImages = New System.Windows.Forms.ImageList(Me._components)
        Me.NodeText = New System.Windows.Forms.TextBox
        Me.FirstLabel = New System.Windows.Forms.Label
        Me.LeftPanel = New System.Windows.Forms.Panel
        Me.RightPanel = New System.Windows.Forms.Panel
        Me.SecondLabel = New System.Windows.Forms.Label
        Me.UrlTextBox = New System.Windows.Forms.TextBox
        Me.ModeGroupBox = New System.Windows.Forms.GroupBox
        Me.SaveButton = New PinkieControls.ButtonXP
        Me.CancelButton = New PinkieControls.ButtonXP
        Me.ItemRadio = New System.Windows.Forms.RadioButton
        Me.NewRadio = New System.Windows.Forms.RadioButton
        Me.WebStatusBar = New System.Windows.Forms.StatusBar
        Me.StatusPanel = New System.Windows.Forms.StatusBarPanel
        Me.OpenDialog = New System.Windows.Forms.OpenFileDialog
        Me.SaveDialog = New System.Windows.Forms.SaveFileDialog
        Me.UnicodeCheckBox = New System.Windows.Forms.CheckBox
        Me.LeftPanel.SuspendLayout()
        Me.RightPanel.SuspendLayout()
        Me.ModeGroupBox.SuspendLayout()
        CType(Me.StatusPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tvCodeItems
        '
        Me.CodeItemsTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CodeItemsTree.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CodeItemsTree.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CodeItemsTree.HideSelection = False
        Me.CodeItemsTree.HotTracking = True
        Me.CodeItemsTree.ImageIndex = 2
        Me.CodeItemsTree.ImageList = Me.ToolImages
        Me.CodeItemsTree.ItemHeight = 18
        Me.CodeItemsTree.Location = New System.Drawing.Point(0, 0)
        Me.CodeItemsTree.Name = "tvCodeItems"
        Me.CodeItemsTree.SelectedImageIndex = 2
        Me.CodeItemsTree.ShowRootLines = False
        Me.CodeItemsTree.Size = New System.Drawing.Size(350, 276)
        Me.CodeItemsTree.Sorted = True
        Me.CodeItemsTree.TabIndex = 2
        '
        'ToolImages
        '
        Me.ToolImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.ToolImages.ImageSize = New System.Drawing.Size(16, 16)
        Me.ToolImages.ImageStream = CType(resources.GetObject("imageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ToolImages.TransparentColor = System.Drawing.Color.Transparent
        '
        'tbNode
        '
        Me.NodeText.Location = New System.Drawing.Point(39, 3)
        Me.NodeText.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NodeText.Name = "tbNode"
        Me.NodeText.Size = New System.Drawing.Size(305, 20)
        Me.NodeText.TabIndex = 3
        Me.NodeText.Text = ""
        '
        'Label1
        '
        Me.FirstLabel.Location = New System.Drawing.Point(7, 5)
        Me.FirstLabel.Name = "Label1"
        Me.FirstLabel.Size = New System.Drawing.Size(29, 16)
        Me.FirstLabel.TabIndex = 4
        Me.FirstLabel.Text = "Title:"
        '
        'Panel1
        '
        Me.LeftPanel.Controls.Add(Me.CodeItemsTree)
        Me.LeftPanel.Controls.Add(Me.RightPanel)
        Me.LeftPanel.Controls.Add(Me.ModeGroupBox)
        Me.LeftPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LeftPanel.Location = New System.Drawing.Point(2, 2)
        Me.LeftPanel.Name = "Panel1"
        Me.LeftPanel.Size = New System.Drawing.Size(350, 364)
        Me.LeftPanel.TabIndex = 5
        '
        'Panel2
        '
        Me.RightPanel.Controls.Add(Me.SecondLabel)
        Me.RightPanel.Controls.Add(Me.UrlTextBox)
        Me.RightPanel.Controls.Add(Me.FirstLabel)
        Me.RightPanel.Controls.Add(Me.NodeText)
        Me.RightPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.RightPanel.Location = New System.Drawing.Point(0, 276)
        Me.RightPanel.Name = "Panel2"
        Me.RightPanel.Size = New System.Drawing.Size(350, 50)
        Me.RightPanel.TabIndex = 11
        '
        'Label2
        '
        Me.SecondLabel.Location = New System.Drawing.Point(7, 29)
        Me.SecondLabel.Name = "Label2"
        Me.SecondLabel.Size = New System.Drawing.Size(29, 16)
        Me.SecondLabel.TabIndex = 9
        Me.SecondLabel.Text = "Url:"
        '
        'tbUrl
        '
        Me.UrlTextBox.Location = New System.Drawing.Point(39, 27)
        Me.UrlTextBox.Name = "tbUrl"
        Me.UrlTextBox.ReadOnly = True
        Me.UrlTextBox.Size = New System.Drawing.Size(305, 20)
        Me.UrlTextBox.TabIndex = 8
        Me.UrlTextBox.Text = ""
        '
        'GroupBox2
        '
        Me.ModeGroupBox.Controls.Add(Me.SaveButton)
        Me.ModeGroupBox.Controls.Add(Me.CancelButton)
        Me.ModeGroupBox.Controls.Add(Me.ItemRadio)
        Me.ModeGroupBox.Controls.Add(Me.NewRadio)
        Me.ModeGroupBox.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ModeGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ModeGroupBox.Location = New System.Drawing.Point(0, 326)
        Me.ModeGroupBox.Name = "GroupBox2"
        Me.ModeGroupBox.Size = New System.Drawing.Size(350, 38)
        Me.ModeGroupBox.TabIndex = 10
        Me.ModeGroupBox.TabStop = False
        Me.ModeGroupBox.Text = "Save To"
        '
        'btnSave
        '
        Me.SaveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(233, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.SaveButton.DefaultScheme = True
        Me.SaveButton.DialogResult = System.Windows.Forms.DialogResult.None
        Me.SaveButton.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SaveButton.Hint = ""
        Me.SaveButton.Location = New System.Drawing.Point(220, 11)
        Me.SaveButton.Name = "btnSave"
        Me.SaveButton.Scheme = PinkieControls.ButtonXP.Schemes.Silver
        Me.SaveButton.Size = New System.Drawing.Size(56, 24)
        Me.SaveButton.TabIndex = 7
        Me.SaveButton.Text = "&Save"
        '
        'btnCancel
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(233, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.CancelButton.DefaultScheme = True
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CancelButton.Hint = ""
        Me.CancelButton.Location = New System.Drawing.Point(284, 11)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Scheme = PinkieControls.ButtonXP.Schemes.Silver
        Me.CancelButton.Size = New System.Drawing.Size(56, 24)
        Me.CancelButton.TabIndex = 6
        Me.CancelButton.Text = "Cancel"
        '
        'rbSelect
        '
        Me.ItemRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ItemRadio.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ItemRadio.Location = New System.Drawing.Point(118, 16)
        Me.ItemRadio.Name = "rbSelect"
        Me.ItemRadio.Size = New System.Drawing.Size(94, 16)
        Me.ItemRadio.TabIndex = 1
        Me.ItemRadio.Text = "Selected Node"
        '
        'rbNew
        '
        Me.NewRadio.Checked = True
        Me.NewRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.NewRadio.Location = New System.Drawing.Point(12, 16)
        Me.NewRadio.Name = "rbNew"
        Me.NewRadio.Size = New System.Drawing.Size(96, 16)
        Me.NewRadio.TabIndex = 0
        Me.NewRadio.TabStop = True
        Me.NewRadio.Text = "New Node"
        '
        'sbWeb
        '
        Me.WebStatusBar.Location = New System.Drawing.Point(2, 366)
        Me.WebStatusBar.Name = "sbWeb"
        Me.WebStatusBar.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.StatusPanel})
        Me.WebStatusBar.ShowPanels = True
        Me.WebStatusBar.Size = New System.Drawing.Size(350, 20)
        Me.WebStatusBar.SizingGrip = False
        Me.WebStatusBar.TabIndex = 8
        '
        'efPanel5
        '
        Me.StatusPanel.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.StatusPanel.Width = 350
        '
        'cbUnicode
        '
        Me.UnicodeCheckBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.UnicodeCheckBox.Location = New System.Drawing.Point(284, 371)
        Me.UnicodeCheckBox.Name = "cbUnicode"
        Me.UnicodeCheckBox.Size = New System.Drawing.Size(68, 14)
        Me.UnicodeCheckBox.TabIndex = 10
        Me.UnicodeCheckBox.Text = "Unicode"
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        MyBase.CancelButton = Me.CancelButton
        Me.ClientSize = New System.Drawing.Size(354, 388)
        Me.Controls.Add(Me.UnicodeCheckBox)
        Me.Controls.Add(Me.LeftPanel)
        Me.Controls.Add(Me.WebStatusBar)
        Me.DockPadding.All = 2
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CodeLibWeb"
        Me.LeftPanel.ResumeLayout(False)
        Me.RightPanel.ResumeLayout(False)
        Me.ModeGroupBox.ResumeLayout(False)
        CType(Me.StatusPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

    ' ----------------------------------------------------------------
    ' Summary:  CreateToolBarItem: set up a toolbar item with its style,
    '           image, tooltip, tag and click handler
    ' ----------------------------------------------------------------
    Public Shared Function CreateToolBarItem( _
      ByVal item As ToolBarItem, _
      ByVal Style As ToolBarItemStyle, _
      ByVal ClickHandler As System.EventHandler, _
      ByVal Tag As String, _
      ByVal ToolTip As String, Optional ByVal Image As Drawing.Image = Nothing) As ToolBarItem

        With item
            .Style = Style
            ' Passing Nothing leaves the item's current image in place.
            If Not Image Is Nothing Then .Image = Image
            .ToolTip = ToolTip
            .Tag = Tag
            ' The item is enabled on every call, even one that was disabled before.
            .Enabled = True
            ' Each call adds another handler, so passing the same item twice makes one click
            ' run the handler twice.
            AddHandler .Click, ClickHandler
        End With
        ' *** Returning the item is unnecessary, but helps code look somewhat similar everywhere
        Return item
    End Function

    ''' <summary>
    ''' ToolBarResources is Shared and must be assigned before this or LoadIcon is called.
    ''' </summary>
    Public Shared Function LoadBitmap(ByVal sKey As String) As System.Drawing.Bitmap
        ' *** Accesses cached images stored in the Resource file
        Return CType(ToolBarResources.GetObject(sKey), Drawing.Bitmap)
    End Function

    ''' <summary>
    ''' ResourceManager.GetObject returns Nothing for a missing key, which yields Nothing here,
    ''' while a resource of another type makes CType throw.
    ''' </summary>
    Public Shared Function LoadIcon(ByVal sKey As String) As System.Drawing.Icon
        ' *** Accesses cached images stored in the Resource file
        Return CType(ToolBarResources.GetObject(sKey), Drawing.Icon)
    End Function


    Private Sub LaunchCodeLib(ByVal Sender As Object, ByVal e As EventArgs)
        Try
            ' Starts CodeLib.exe from the folder that holds the config file. A failed start is
            ' shown.
            Process.Start(System.IO.Path.GetDirectoryName(AppSettings.ConfigPath) & _
                    System.IO.Path.DirectorySeparatorChar & "CodeLib.exe")
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BrowseDatabases(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' The filter, name, folder and multiselect are set anew on each call, so nothing left from
        ' an earlier use of the dialog carries over.
        OpenDialog.Filter = "Database (*.mdb)|*.mdb"

        OpenDialog.FileName = ""
        OpenDialog.InitialDirectory = _initDir
        OpenDialog.Multiselect = True
        ' Cancelling the dialog loads nothing.
        If OpenDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim i As Integer
            For i = 0 To OpenDialog.FileNames.Length - 1
                ' Every selected file is loaded in turn, in the order the dialog returns them.
                Me.LoadTree(OpenDialog.FileNames(i), True)
            Next


        End If
    End Sub

    ''' <summary>
    ''' The setting goes through CInt, so a stored value that is not numeric throws instead of
    ''' restarting the count.
    ''' </summary>
    Private Function IncrementAccessCount() As String
        Dim n As Integer
        ' A missing Access value counts as 0, so the first call returns "1"; a stored "4"
        ' returns "5".
        n = CInt(GetSetting(AppSettings.AppName, "WEB", "Access", "0")) + 1
        ' The new count is stored before it is returned, so the next call continues from it.
        SaveSetting(AppSettings.AppName, "WEB", "Access", n.ToString)
        Return n.ToString
    End Function

    ' -------------------------------------------------------------------
    ' Summary:  SaveAccessSettingAndWait
    ' ......................................................................
    Private Sub SaveAccessSettingAndWait(ByVal section As String, ByVal settingName As String, ByVal message As String, Optional ByVal wait As Boolean = True)
        ' When wait is False, only the message is stored and the call returns at once.
        Dim i As Integer
        ' The message is stored under the given section, while the wait always checks the
        ' WEB section.
        SaveSetting(AppSettings.AppName, section, settingName, message)
        i = 0
        ' Polls the AccessRun flag every 500 ms, at most 20 times (about 10 seconds). A
        ' missing flag reads as True, so the wait lasts until the flag turns False or the
        ' limit sets it False.
        While wait AndAlso CBool(GetSetting(AppSettings.AppName, "WEB", "AccessRun", "True"))
            System.Threading.Thread.Sleep(500)
            i += 1
            If i >= 20 Then
                ' Writing False here keeps the next call from waiting out the full limit again
                ' unless something sets the flag back to True.
                SaveSetting(AppSettings.AppName, "WEB", "AccessRun", "False")
                Exit While
            End If
        End While
    End Sub

    Private Sub OnCloseClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Me.CloseDatabase("", True)

    End Sub


    Private Sub OnReloadClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' The tree is rebuilt from the current database path first, and LoadSelectedNode runs only
        ' after that rebuild.
        Me.LoadTree(AppSettings.CurrentDatabasePath, True)
        LoadSelectedNode()

    End Sub


End Class
#End Region '-----------------------------------------------------------------
