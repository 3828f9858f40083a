' Wraps an inner WebBrowser control in a user control exposed to COM. Each browser event is
' re-raised as this control's own event, with the same sender and arguments. Dock and size changes
' on the host are pushed to the inner browser so it fills the host. Navigate hands the location
' straight to the browser.
Imports CodeLib
Imports CodeLib.Html
Imports System.Web
Imports System.Runtime.InteropServices

''' <summary>
''' With ClassInterfaceType.None, COM clients get no generated class interface for this type.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("CodeLibWeb.WebOCHostCtrl")> _
<Guid("180DC037-A308-40af-A765-7B64C361465E")> _
Public Class WebBrowserHost
    Inherits System.Windows.Forms.UserControl

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        '在呼叫 InitializeComponent() 之後加入任何建構函式程式碼

    End Sub

    ''' <summary>
    ''' The location is passed through as given, with no checks.
    ''' </summary>
    Public Sub Navigate(ByVal sLoc As String)
        Me.WebBrowser.Navigate(sLoc)
    End Sub

    ''' <summary>
    ''' Forwards the sender it received, so subscribers see the inner browser rather than this host
    ''' as sender.
    ''' </summary>
    Private Sub BrowserTitleChange(ByVal sender As Object, ByVal e As CodeLib.Html.BrowserTitleChangeEventArgs) Handles WebBrowser.TitleChange
        RaiseEvent TitleChange(sender, e)
    End Sub

    Private Sub BrowserStatusChange(ByVal sender As Object, ByVal e As BrowserStatusChangeEventArgs) Handles WebBrowser.StatusChange
        RaiseEvent StatusChange(sender, e)
    End Sub
    ''' <summary>
    ''' The inner CanNavigate event surfaces as Navigating, using the same args type as Navigated.
    ''' </summary>
    Private Sub BrowserNavigating(ByVal sender As Object, ByVal e As BrowserNavigateEventArgs) Handles WebBrowser.CanNavigate
        RaiseEvent Navigating(sender, e)
    End Sub
    Private Sub BrowserNavigateCancel(ByVal sender As Object, ByVal e As BrowserNavigateCancelEventArgs) Handles WebBrowser.CancelNavigate
        RaiseEvent NavigateCancel(sender, e)
    End Sub

    Private Sub BrowserProgressChange(ByVal sender As Object, ByVal e As BrowserProgressChangeEventArgs) Handles WebBrowser.ProgressChange
        RaiseEvent ProgressChange(sender, e)
    End Sub

    Private Sub BrowserNavigated(ByVal sender As Object, ByVal e As BrowserNavigateEventArgs) Handles WebBrowser.NavigateComplete
        RaiseEvent Navigated(sender, e)
    End Sub
    ' § 事件定義
    Public Event ProgressChange As ProgressChangeHandler
    Public Event TitleChange As TitleChangeHandler
    Public Event Navigated As NavigatedHandler
    Public Event StatusChange As StatusChangeHandler
    Public Event Navigating As NavigatingHandler
    Public Event NavigateCancel As NavigateCancelHandler

    ''' <summary>
    ''' Any Dock change, whatever its new value, sets the inner browser to fill the host from the
    ''' origin.
    ''' </summary>
    Private Sub WebBrowserHost_DockChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DockChanged
        Me.WebBrowser.Dock = DockStyle.Fill
        Me.WebBrowser.Location = New Point(0, 0)
    End Sub

    Private Sub WebBrowserHost_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        ' The Equals check skips the assignment when the sizes already match.
        If Not Me.Size.Equals(Me.WebBrowser.Size) Then Me.WebBrowser.Size = Me.Size
    End Sub

    ''' <summary>
    ''' Each delegate takes the CodeLib.Html args type of the browser event it mirrors.
    ''' </summary>
    Public Delegate Sub StatusChangeHandler(ByVal sender As Object, ByVal e As CodeLib.Html.BrowserStatusChangeEventArgs)
    Public Delegate Sub NavigatingHandler(ByVal sender As Object, ByVal e As CodeLib.Html.BrowserNavigateEventArgs)
    Public Delegate Sub TitleChangeHandler(ByVal sender As Object, ByVal e As CodeLib.Html.BrowserTitleChangeEventArgs)
    Public Delegate Sub NavigateCancelHandler(ByVal sender As Object, ByVal e As CodeLib.Html.BrowserNavigateCancelEventArgs)
    Public Delegate Sub NavigatedHandler(ByVal sender As Object, ByVal e As CodeLib.Html.BrowserNavigateEventArgs)
    Public Delegate Sub ProgressChangeHandler(ByVal sender As Object, ByVal e As CodeLib.Html.BrowserProgressChangeEventArgs)

End Class
