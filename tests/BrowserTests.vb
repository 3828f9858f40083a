Imports System.Collections.Generic
Imports CodeLibWeb
Imports CodeLib.Html

''' <summary>
''' Records each navigation event handled by WebBrowserHost into one list, so the assertions check
''' both which events fire and their order.
''' </summary>
Public Class BrowserTests

    <Fact>
    Public Sub NavigateRelaysTheTitleAndThenNavigated()
        Dim file As String = Path.Combine(NewFolder(), "page.html")
        IO.File.WriteAllText(file, "<html><head><title>Hello</title></head><body>Hi</body></html>")
        Dim heard As New List(Of String)
        Using host As New WebBrowserHost
            AddHandler host.TitleChange, Sub(s, e) heard.Add("title " & e.Title)
            AddHandler host.Navigated, Sub(s, e) heard.Add("navigated " & e.Url)
            host.Navigate(file)
        End Using
        ' Navigated reports the absolute file URI of the path passed in, built the same way as New
        ' Uri(file).AbsoluteUri, and it comes only after TitleChange has carried the page's title.
        Assert.Equal({"title Hello", "navigated " & New Uri(file).AbsoluteUri}, heard.ToArray())
    End Sub

    <Fact>
    Public Sub ANavigationCancelledInNavigatingIsNotLoaded()
        Dim heard As New List(Of String)
        Using host As New WebBrowserHost
            AddHandler host.Navigating, Sub(s, e) e.Cancel = True
            AddHandler host.NavigateCancel, Sub(s, e) heard.Add("cancelled " & e.Url)
            AddHandler host.TitleChange, Sub(s, e) heard.Add("title")
            AddHandler host.Navigated, Sub(s, e) heard.Add("navigated")
            host.Navigate("page.html")
        End Using
        ' Setting Cancel in Navigating stops the load: only NavigateCancel fires, with the address
        ' exactly as given, and neither TitleChange nor Navigated is heard.
        Assert.Equal({"cancelled page.html"}, heard.ToArray())
    End Sub

End Class
