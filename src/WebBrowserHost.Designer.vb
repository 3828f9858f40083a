Partial Class WebBrowserHost
#Region " Windows 窗體設計工具產生的程式碼 "

    '使用者控制項覆寫 Dispose 以清除元件清單。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    '為 Windows 窗體設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows 窗體設計工具所需的程序
    '可以使用 Windows 窗體設計工具進行修改。
    '請不要使用程式碼編輯器修改它。
    Friend WithEvents WebBrowser As CodeLib.Html.HtmlControl
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(WebBrowserHost))
        Me.WebBrowser = New CodeLib.Html.HtmlControl
        CType(Me.WebBrowser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'webBrowser
        '
        Me.WebBrowser.AllowInPlaceNavigation = False
        Me.WebBrowser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.WebBrowser.Body = ""
        Me.WebBrowser.Border3d = True
        Me.WebBrowser.Enabled = True
        Me.WebBrowser.FlatScrollBars = True
        Me.WebBrowser.Html = ""
        Me.WebBrowser.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowser.Name = "webBrowser"
        Me.WebBrowser.OcxState = CType(resources.GetObject("webBrowser.OcxState"), System.Windows.Forms.AxHost.State)
        Me.WebBrowser.ScriptEnabled = False
        Me.WebBrowser.ScriptObject = Nothing
        Me.WebBrowser.ScrollBarsEnabled = True
        Me.WebBrowser.Size = New System.Drawing.Size(616, 320)
        Me.WebBrowser.TabIndex = 0
        '
        'WebOCHostCtrl
        '
        Me.Controls.Add(Me.WebBrowser)
        Me.Name = "WebOCHostCtrl"
        Me.Size = New System.Drawing.Size(616, 320)
        CType(Me.WebBrowser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
