Imports System.Collections.Generic
Imports System.Net.Sockets
Imports CodeLibWeb
Imports CodeLib.Html
Imports MimeKit

''' <summary>
''' Saves pages through Connect and the MainForm dialog into a fresh library, then reads the CodeWeb
''' row back and unpacks its MIME multipart to check which resources were kept and how their
''' references were rewritten.
''' </summary>
Public Class CaptureTests

    ''' <summary>
    ''' Both arrays are compared byte for byte with stored parts, which shows a resource was copied
    ''' unchanged and not re-encoded.
    ''' </summary>
    Private Shared ReadOnly Picture As Byte() = {137, 80, 78, 71, 0, 1, 2, 3}
    Private Shared ReadOnly Background As Byte() = {71, 73, 70, 0, 9, 8, 7}

    ''' <summary>A page with a linked sheet whose url() is an image, an image, and a script.</summary>
    Private Shared Function NewSite() As String
        Dim folder As String = NewFolder()
        System.IO.File.WriteAllBytes(Path.Combine(folder, "pic.png"), Picture)
        System.IO.File.WriteAllBytes(Path.Combine(folder, "bg.gif"), Background)
        System.IO.File.WriteAllText(Path.Combine(folder, "style.css"), "body { background: url(bg.gif) }")
        ' Intro sits outside div#pick, while the image, a script and "Picked text" sit inside it,
        ' so the selection tests can tell the picked subtree from the rest of the page.
        System.IO.File.WriteAllText(Path.Combine(folder, "page.html"), "<html><head><title>Site</title><link rel=""stylesheet"" href=""style.css""></head>" &
            "<body><p>Intro</p><div id=""pick""><img src=""pic.png""><script>alert(1)</script>Picked text</div></body></html>")
        Return Path.Combine(folder, "page.html")
    End Function

    ''' <summary>Saves through the dialog into a new node under a fresh library; gives the library.</summary>
    Private Shared Function SaveWith(ByVal start As Action, Optional ByVal prepare As Action(Of MainForm) = Nothing) As String
        ' Each save gets its own new library, so the Single() queries below can't be satisfied by
        ' rows from another test.
        Dim library As String = NewLibrary()
        Remember(library)
        WithDialog(Of MainForm)(start,
            Sub(form)
                ' The first child of the root node is chosen as the place to save; prepare runs
                ' after that, so it can still change the title or mode or set up message answers
                ' before Save is clicked.
                form.CodeItemsTree.SelectedNode = form.CodeItemsTree.Nodes(0).Nodes(0)
                If prepare IsNot Nothing Then prepare(form)
                form.SaveButton.PerformClick()
            End Sub)
        Return library
    End Function

    ''' <summary>The stored page of the library's one CodeWeb row, and its parts by location.</summary>
    Private Shared Function StoredPage(ByVal library As String, ByRef parts As Dictionary(Of String, Byte())) As String
        ' Single() fails the test when the save stored no CodeWeb row or more than one.
        Dim row As Object() = Query(library, "SELECT FILE FROM CodeWeb").Single()
        ' FILE holds a whole MIME message; part 0 of its multipart body is the page's HTML, and
        ' each later part is a resource keyed by its Content-Location header.
        Dim related As Multipart = CType(MimeMessage.Load(New MemoryStream(CType(row(0), Byte()))).Body, Multipart)
        parts = New Dictionary(Of String, Byte())
        For Each part As MimePart In related.Skip(1)
            Dim data As New MemoryStream
            ' DecodeTo undoes the part's transfer encoding, so the dictionary holds raw bytes that
            ' can equal Picture or Background.
            part.Content.DecodeTo(data)
            parts(part.Headers(HeaderId.ContentLocation)) = data.ToArray()
        Next
        Return CType(related(0), TextPart).Text
    End Function

    Private Shared Function Sources(ByVal html As String, ByVal pattern As String) As String()
        ' Gives group 1 of every match in document order; callers use Single() when exactly one
        ' reference must exist.
        Return System.Text.RegularExpressions.Regex.Matches(html, pattern).Cast(Of System.Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub ASavedPageHoldsItsImageAndItsSheetsImageAtTheAddressesItUses()
        Dim page As HtmlPage = HtmlPage.Load(NewSite())
        Dim library As String = SaveWith(Sub() Call New Connect().OnSave(page))
        Dim parts As Dictionary(Of String, Byte()) = Nothing
        Dim html As String = StoredPage(library, parts)
        ' The image is looked up by the src the stored HTML uses, not by pic.png, so the saver may
        ' rename parts as long as the page points at them.
        Assert.Equal(Picture, parts(Sources(html, "<img src=""([^""]+)""").Single()))
        ' The stored sheet is itself a part, and the url() inside it must name another part
        ' holding Background, so references inside CSS are followed and rewritten as well.
        Dim sheet As String = System.Text.Encoding.Default.GetString(parts(Sources(html, "href=""([^""]+\.css)""").Single()))
        Assert.Equal(Background, parts(Sources(sheet, "url\(([^)]+)\)").Single()))
        ' Both the web row's Title and the item's Description come from the page's title element.
        Dim row As Object() = Query(library, "SELECT w.Title, w.TextBody, w.Size, i.Description FROM CodeWeb w JOIN CodeItems i ON i.ID = w.CodeID").Single()
        Assert.Equal({"Site", "Site"}, {row(0), row(3)})
        Assert.Contains("Picked text", CStr(row(1)))
        ' Size must equal SQLite's length(FILE), the byte count of the stored archive.
        Assert.Equal(CLng(Query(library, "SELECT length(FILE) FROM CodeWeb").Single()(0)), row(2))
    End Sub

    <Fact>
    Public Sub ASheetsImportPointsAtItsCopyAndADataImportStays()
        Dim page As String = NewSite()
        System.IO.File.WriteAllText(Path.Combine(Path.GetDirectoryName(page), "more.css"), "p { color: blue }")
        ' The sheet now imports a relative file by a quoted string and a data: URL by url(), to
        ' check that the two are treated differently.
        System.IO.File.WriteAllText(Path.Combine(Path.GetDirectoryName(page), "style.css"), "@import ""more.css"";" & vbLf & "@import url(data:text/css,b{color:red});")
        Dim library As String = SaveWith(Sub() Call New Connect().OnSave(HtmlPage.Load(page)))
        Dim parts As Dictionary(Of String, Byte()) = Nothing
        Dim html As String = StoredPage(library, parts)
        Dim sheet As String = System.Text.Encoding.Default.GetString(parts(Sources(html, "href=""([^""]+\.css)""").Single()))
        ' The data: import is kept verbatim, while the relative import is rewritten into url(...)
        ' naming a stored part that holds more.css's text.
        Assert.Contains("@import url(data:text/css,b{color:red});", sheet)
        Assert.Contains("p { color: blue }", System.Text.Encoding.Default.GetString(parts(Sources(sheet, "@import url\(([^)]+\.css)\)").Single())))
    End Sub

    <Fact>
    Public Sub AnArchiveThatCantBeWrittenIsReportedOnceAndNothingStored()
        Dim reported As Timer = Nothing
        Dim upgrade As Timer = Nothing
        Dim library As String = SaveWith(Sub() Call New Connect().OnSave(HtmlPage.Load(NewSite())),
            Sub(form)
                ' A directory sitting at the cache path plus 1.mht blocks writing the archive file
                ' there, so the save fails.
                Directory.CreateDirectory(MainForm.CacheFolder & "1.mht")
                reported = AnswerMessage("Error")
                upgrade = AnswerMessage("Upgrade Ver 7.2/7.7")
            End Sub)
        ' The Error answer must have been used while the Upgrade answer is still waiting, so the
        ' failure shows the error box and not the upgrade message; the unused timer is disposed
        ' here.
        Assert.False(reported.Enabled)
        Assert.True(upgrade.Enabled)
        upgrade.Dispose()
        ' A failed archive write must leave no CodeWeb row behind.
        Assert.Empty(Query(library, "SELECT ID FROM CodeWeb"))
    End Sub

    <Fact>
    Public Sub ASavedFramesetHoldsBothFramesTextAndPages()
        Dim folder As String = NewFolder()
        System.IO.File.WriteAllBytes(Path.Combine(folder, "pic.png"), Picture)
        System.IO.File.WriteAllText(Path.Combine(folder, "left.html"), "<html><head><title>L</title></head><body>Left side<img src=""pic.png""></body></html>")
        System.IO.File.WriteAllText(Path.Combine(folder, "right.html"), "<html><head><title>R</title></head><body>Right side</body></html>")
        System.IO.File.WriteAllText(Path.Combine(folder, "page.html"), "<html><head><title>Framed</title></head>" &
            "<frameset cols=""50%,50%""><frame src=""left.html""><frame src=""right.html""></frameset></html>")
        Dim library As String = SaveWith(Sub() Call New Connect().OnSave(HtmlPage.Load(Path.Combine(folder, "page.html"))))
        ' The top page has only a frameset, so the stored TextBody must be built from the text of
        ' both frame pages.
        Dim body As String = CStr(Query(library, "SELECT TextBody FROM CodeWeb").Single()(0))
        Assert.Contains("Left side", body)
        Assert.Contains("Right side", body)
        Dim parts As Dictionary(Of String, Byte()) = Nothing
        Dim html As String = StoredPage(library, parts)
        ' The stored HTML keeps both frame tags, each src naming a part with that frame's page;
        ' the left frame's image must be stored too, even though only the frame page refers to it.
        Dim frames As String() = Sources(html, "<frame src=""([^""]+)""")
        Assert.Equal(2, frames.Length)
        Assert.Contains("Left side", System.Text.Encoding.UTF8.GetString(parts(frames(0))))
        Assert.Contains("Right side", System.Text.Encoding.UTF8.GetString(parts(frames(1))))
        Assert.Contains(Picture, parts.Values)
    End Sub

    <Fact>
    Public Sub ASavedSelectionKeepsItsImageAndLosesItsScript()
        Dim page As HtmlPage = HtmlPage.Load(NewSite())
        ' Selecting div#pick limits the save to that element: its image is kept, its script is
        ' dropped and Intro is left out.
        page.SelectElement(page.GetElementById("pick"))
        Dim library As String = SaveWith(Sub() Call New Connect().OnSaveSel(page))
        Dim parts As Dictionary(Of String, Byte()) = Nothing
        Dim html As String = StoredPage(library, parts)
        Assert.Equal(Picture, parts(Sources(html, "<img src=""([^""]+)""").Single()))
        Assert.DoesNotContain("<script", html)
        Assert.DoesNotContain("Intro", html)
        Assert.Equal("Picked text", CStr(Query(library, "SELECT TextBody FROM CodeWeb").Single()(0)).Trim())
    End Sub

    <Fact>
    Public Sub ASavedPictureIsTheClickedImageAlone()
        Dim page As HtmlPage = HtmlPage.Load(NewSite())
        Dim connect As New Connect
        ' The click on the page's only image, at 12,34, is kept as objEvent; OnSavePic takes the
        ' picture from this stored event.
        connect.objEvent = page.Click(page.all.tags("IMG").Cast(Of HtmlElement)().Single(), 12, 34)
        Dim library As String = SaveWith(Sub() connect.OnSavePic(page))
        Dim parts As Dictionary(Of String, Byte()) = Nothing
        Dim html As String = StoredPage(library, parts)
        ' The picture page is written with a single-quoted src, unlike the copied HTML, so this
        ' pattern differs from the others.
        Assert.Equal(Picture, parts(Sources(html, "<img src='([^']+)'").Single()))
        Assert.DoesNotContain("Picked text", html)
    End Sub

    <Fact>
    Public Sub APictureOnAPageNotYetLoadedGetsTheMessageAndNoDialog()
        Dim page As HtmlPage = HtmlPage.Load(NewSite())
        ' With readyState "loading" OnSavePic must refuse; since WhenShown catches every form, a
        ' save dialog would also have been recorded, and only one form titled CodeLib is expected.
        page.readyState = "loading"
        Dim shown As New List(Of String)
        WhenShown(Function(f) True,
            Sub(f)
                shown.Add(f.Text)
                f.Close()
            End Sub)
        Call New Connect().OnSavePic(page)
        Assert.Equal({"CodeLib"}, shown.ToArray())
    End Sub

    <Fact>
    Public Sub ALinkToAMovieStoresTheMoviesBytes()
        Dim folder As String = NewFolder()
        Dim movie As Byte() = {70, 87, 83, 6, 0, 0, 0, 1}
        System.IO.File.WriteAllBytes(Path.Combine(folder, "movie.swf"), movie)
        Dim port As Integer = FreePort()
        ' A python3 http.server bound to loopback on a free port serves the folder, so the link is
        ' fetched over http; Kill in Finally stops the server even when an assertion fails.
        Using server As Process = Process.Start(New ProcessStartInfo("python3", "-m http.server " & port & " --bind 127.0.0.1 --directory " & folder) With {.UseShellExecute = False})
            Try
                WaitForPort(port)
                Dim address As String = "http://127.0.0.1:" & port & "/movie.swf"
                Dim library As String = SaveWith(Sub() Call New Connect().OnSaveLink(address))
                ' A link save stores the fetched bytes as FILE, the address as Description and the
                ' last path segment as Title.
                Dim row As Object() = Query(library, "SELECT FILE, Description, Title FROM CodeWeb").Single()
                Assert.Equal(movie, row(0))
                Assert.Equal({address, "movie.swf"}, {row(1), row(2)})
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LinkOnlyStoresACodeUrlRow()
        Dim page As HtmlPage = HtmlPage.Load(NewSite())
        ' In LinkOnly mode only a CodeURL row with the page's title and url is written, and no
        ' archive.
        Dim library As String = SaveWith(Sub() Call New Connect().OnSave(page), Sub(form) form.ModeComboBox.SelectedIndex = MainForm._WebSaveMode.LinkOnly)
        Dim row As Object() = Query(library, "SELECT u.Title, u.URL, i.Description FROM CodeURL u JOIN CodeItems i ON i.ID = u.CodeID").Single()
        Assert.Equal({"Site", page.url, "Site"}, row)
        Assert.Empty(Query(library, "SELECT ID FROM CodeWeb"))
    End Sub

    <Fact>
    Public Sub AnEmptyTitleIsRefusedAndNothingStored()
        Dim message As Boolean = False
        Dim library As String = SaveWith(Sub() Call New Connect().OnSave(HtmlPage.Load(NewSite())),
            Sub(form)
                ' A title of a single space is refused: the "Invalid Item title" box must appear
                ' and neither a CodeItems nor a CodeWeb row may be written.
                form.NodeText.Text = " "
                WhenShown(Function(f) f.Text = "Invalid Item title",
                    Sub(f)
                        message = True
                        f.Close()
                    End Sub)
            End Sub)
        Assert.True(message)
        Assert.Empty(Query(library, "SELECT ID FROM CodeItems"))
        Assert.Empty(Query(library, "SELECT ID FROM CodeWeb"))
    End Sub

    Private Shared Function FreePort() As Integer
        ' Binding to port 0 lets the system choose a free port; stopping the listener releases it
        ' for the server.
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Sub WaitForPort(ByVal port As Integer)
        ' Tries to connect up to 100 times, 100 ms apart, about ten seconds, and returns on the
        ' first success; if the port never opens it returns quietly and the save fails later.
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

End Class
