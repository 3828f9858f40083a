Imports CodeLib.Html

''' <summary>
''' Plays the browser's part: loads a page into the browser control and calls Connect as the
''' context menu's script does.
''' </summary>
Module Program

    <STAThread()>
    Sub Main(ByVal args As String())
        ' Every command reads args(1), so fewer than two arguments prints the usage and exits;
        ' "sel" and "pic" also read args(2).
        If args.Length < 2 Then
            Console.WriteLine("usage: save <page> | link <address> | sel <page> <element id> | pic <page> <image number> | browse <address>")
            Return
        End If
        ' Browse returns before the Connect object is created, so that command never touches it.
        If args(0) = "browse" Then
            Browse(args(1))
            Return
        End If
        ' The library's class, created by its ProgId as the menu's script creates it.
        GetType(CodeLibWeb.Connect).ToString()
        ' Held as Object, so OnSaveLink, OnSave and the other calls bind late at run time, as they
        ' do from the menu's script.
        Dim connect As Object = CreateObject("CodeLibWeb.Connect")
        If args(0) = "link" Then
            connect.OnSaveLink(args(1))
            Return
        End If
        Dim browser As New HtmlControl
        browser.Navigate(args(1))
        ' The page is loaded before any save call, since each of the three commands hands this
        ' page to Connect.
        Dim page As HtmlPage = browser.Document
        Select Case args(0)
            Case "save"
                connect.OnSave(page)
            Case "sel"
                ' The element is selected first so that OnSaveSel finds it as the page's current
                ' selection.
                page.SelectElement(page.GetElementById(args(2)))
                connect.OnSaveSel(page)
            Case "pic"
                ' The image number is 1-based: "pic page 1" takes ElementAt(0), the first IMG.
                Dim image As HtmlElement = page.all.tags("IMG").Cast(Of HtmlElement)().ElementAt(CInt(args(2)) - 1)
                ' A click 10 pixels into the image becomes objEvent, the event OnSavePic reads, as
                ' the menu sets it.
                connect.objEvent = page.Click(image, 10, 10)
                connect.OnSavePic(page)
        End Select
    End Sub

    Private Sub Browse(ByVal address As String)
        Dim window As New Form With {.Text = "Browse", .Width = 640, .Height = 360}
        Dim host As New CodeLibWeb.WebBrowserHost With {.Dock = DockStyle.Fill}
        window.Controls.Add(host)
        AddHandler host.Navigating, Sub(s, e) Console.WriteLine("Navigating " & e.Url)
        AddHandler host.NavigateCancel, Sub(s, e) Console.WriteLine("NavigateCancel " & e.Url)
        AddHandler host.StatusChange, Sub(s, e) Console.WriteLine("StatusChange " & e.Text)
        AddHandler host.ProgressChange, Sub(s, e) Console.WriteLine("ProgressChange " & e.Progress & "/" & e.ProgressMax)
        AddHandler host.TitleChange, Sub(s, e) Console.WriteLine("TitleChange " & e.Title)
        AddHandler host.Navigated, Sub(s, e) Console.WriteLine("Navigated " & e.Url)
        ' Navigation starts once the window is first shown, after every handler is attached, so
        ' events from the first load are printed.
        AddHandler window.Shown, Sub() host.Navigate(address)
        Application.Run(window)
    End Sub

End Module
