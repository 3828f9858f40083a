' Stand-in for the browser's document interfaces (MSHTML) and its browser control, which can't be
' had here. No layout, script or drawing: a page is fetched, parsed with HtmlAgilityPack, and its
' text shown. HtmlPage is the document; the host may select an element or click one at a point.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Text
Imports HtmlAgilityPack

Namespace CodeLib.Html

    Public Interface IHTMLElement
        ReadOnly Property outerHTML As String
        ReadOnly Property outerText As String
        ReadOnly Property parentElement As IHTMLElement
        ReadOnly Property tagName As String
    End Interface

    Public Interface IHTMLImgElement
        ReadOnly Property src As String
    End Interface

    Public Interface IHTMLWindow2
        ReadOnly Property document As IHTMLDocument2
    End Interface

    Public Interface DispHTMLIFrame
        ReadOnly Property src As String
        ReadOnly Property contentWindow As IHTMLWindow2
    End Interface

    Public Interface HTMLIFrame
        Inherits DispHTMLIFrame
    End Interface

    Public Interface IHTMLElementCollection
        Inherits IEnumerable
        Function tags(ByVal tagName As String) As IHTMLElementCollection
    End Interface

    Public Interface IHTMLStyleSheet
        ReadOnly Property href As String
        ReadOnly Property cssText As String
    End Interface

    Public Interface IHTMLTxtRange
        ReadOnly Property htmlText As String
        ReadOnly Property text As String
    End Interface

    Public Interface IHTMLSelectionObject
        ReadOnly Property type As String
        Function createRange() As Object
    End Interface

    Public Interface IHTMLEventObj
        ReadOnly Property clientX As Integer
        ReadOnly Property clientY As Integer
    End Interface

    Public Interface IHTMLDocument2
        ReadOnly Property body As IHTMLElement
        ReadOnly Property all As IHTMLElementCollection
        ReadOnly Property charset As String
        Property title As String
        ReadOnly Property url As String
        ReadOnly Property readyState As String
        ReadOnly Property selection As IHTMLSelectionObject
        ReadOnly Property styleSheets As IEnumerable
        Function elementFromPoint(ByVal x As Integer, ByVal y As Integer) As IHTMLElement
    End Interface

    ''' <summary>An element of a page: any tag, and an image or a frame where it is one.</summary>
    Public Class HtmlElement
        Implements IHTMLElement, IHTMLImgElement, HTMLIFrame

        Private ReadOnly _page As HtmlPage
        Friend ReadOnly Node As HtmlNode
        Private _frame As HtmlPage

        Friend Sub New(ByVal page As HtmlPage, ByVal node As HtmlNode)
            _page = page
            Me.Node = node
        End Sub

        Public ReadOnly Property outerHTML As String Implements IHTMLElement.outerHTML
            Get
                Return Node.OuterHtml
            End Get
        End Property

        Public ReadOnly Property outerText As String Implements IHTMLElement.outerText
            Get
                Return HtmlEntity.DeEntitize(Node.InnerText)
            End Get
        End Property

        Public ReadOnly Property parentElement As IHTMLElement Implements IHTMLElement.parentElement
            Get
                If Node.ParentNode Is Nothing OrElse Node.ParentNode.NodeType <> HtmlNodeType.Element Then Return Nothing
                Return New HtmlElement(_page, Node.ParentNode)
            End Get
        End Property

        Public ReadOnly Property tagName As String Implements IHTMLElement.tagName
            Get
                Return Node.Name.ToUpperInvariant()
            End Get
        End Property

        ''' <summary>An image's address is absolute; a frame's is as written.</summary>
        Public ReadOnly Property src As String Implements IHTMLImgElement.src, DispHTMLIFrame.src
            Get
                Dim value As String = Node.GetAttributeValue("src", "")
                If tagName = "IMG" AndAlso value <> "" Then Return _page.Resolve(value)
                Return value
            End Get
        End Property

        Public ReadOnly Property contentWindow As IHTMLWindow2 Implements DispHTMLIFrame.contentWindow
            Get
                If _frame Is Nothing Then _frame = HtmlPage.Load(_page.Resolve(Node.GetAttributeValue("src", "")))
                Return _frame
            End Get
        End Property
    End Class

    Public Class HtmlElementCollection
        Implements IHTMLElementCollection

        Private ReadOnly _page As HtmlPage
        Private ReadOnly _nodes As List(Of HtmlNode)

        Friend Sub New(ByVal page As HtmlPage, ByVal nodes As IEnumerable(Of HtmlNode))
            _page = page
            _nodes = nodes.ToList()
        End Sub

        Public Function tags(ByVal tagName As String) As IHTMLElementCollection Implements IHTMLElementCollection.tags
            Return New HtmlElementCollection(_page, _nodes.Where(Function(n) String.Equals(n.Name, tagName, StringComparison.OrdinalIgnoreCase)))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _nodes.Select(Function(n) New HtmlElement(_page, n)).GetEnumerator()
        End Function
    End Class

    Public Class HtmlStyleSheet
        Implements IHTMLStyleSheet

        Private ReadOnly _page As HtmlPage
        Private ReadOnly _node As HtmlNode

        Friend Sub New(ByVal page As HtmlPage, ByVal node As HtmlNode)
            _page = page
            _node = node
        End Sub

        ''' <summary>A linked sheet's href as written in the page; Nothing for a style block.</summary>
        Public ReadOnly Property href As String Implements IHTMLStyleSheet.href
            Get
                If _node.Name = "style" Then Return Nothing
                Return _node.GetAttributeValue("href", "")
            End Get
        End Property

        Public ReadOnly Property cssText As String Implements IHTMLStyleSheet.cssText
            Get
                If _node.Name = "style" Then Return _node.InnerText
                Return HtmlPage.ReadText(_page.Resolve(href), Nothing)
            End Get
        End Property
    End Class

    ''' <summary>What is selected: the chosen element's markup and text, or nothing.</summary>
    Public Class HtmlSelection
        Implements IHTMLSelectionObject, IHTMLTxtRange

        Private ReadOnly _element As HtmlElement

        Friend Sub New(ByVal element As HtmlElement)
            _element = element
        End Sub

        Public ReadOnly Property type As String Implements IHTMLSelectionObject.type
            Get
                ' Gives lowercase "none" or "text", while MSHTML's selection type is capitalized
                ' ("None", "Text", "Control"), so a host comparing case-sensitively sees a
                ' difference; a control selection never occurs here.
                Return If(_element Is Nothing, "none", "text")
            End Get
        End Property

        Public Function createRange() As Object Implements IHTMLSelectionObject.createRange
            Return Me
        End Function

        Public ReadOnly Property htmlText As String Implements IHTMLTxtRange.htmlText
            Get
                Return If(_element Is Nothing, Nothing, _element.outerHTML)
            End Get
        End Property

        Public ReadOnly Property text As String Implements IHTMLTxtRange.text
            Get
                Return If(_element Is Nothing, "", _element.outerText)
            End Get
        End Property
    End Class

    Public Class HtmlEventObj
        Implements IHTMLEventObj

        Private ReadOnly _x, _y As Integer

        Friend Sub New(ByVal x As Integer, ByVal y As Integer)
            _x = x
            _y = y
        End Sub

        Public ReadOnly Property clientX As Integer Implements IHTMLEventObj.clientX
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property clientY As Integer Implements IHTMLEventObj.clientY
            Get
                Return _y
            End Get
        End Property
    End Class

    ''' <summary>A loaded page. Content that is not HTML (a binary file) gives an empty body.</summary>
    Public Class HtmlPage
        Implements IHTMLDocument2, IHTMLWindow2

        Private ReadOnly _doc As New HtmlAgilityPack.HtmlDocument
        Private ReadOnly _url As String
        Private ReadOnly _charset As String
        Private _selected As HtmlElement
        Private _clicked As HtmlElement
        Private _clickPoint As Drawing.Point

        ''' <summary>"complete" once loaded; a host may set another state.</summary>
        Public Property readyState As String = "complete" Implements IHTMLDocument2.readyState

        Public Sub New(ByVal html As String, ByVal url As String, Optional ByVal charset As String = "utf-8")
            _doc.LoadHtml(html)
            _url = url
            _charset = charset
        End Sub

        ''' <summary>Fetches an http, https or file address, or a local path.</summary>
        Public Shared Function Load(ByVal address As String) As HtmlPage
            Dim uri As Uri = Nothing
            If Not Uri.TryCreate(address, UriKind.Absolute, uri) Then uri = New Uri(IO.Path.GetFullPath(address))
            Dim encoding As Encoding = Nothing
            Dim text As String = ReadText(uri.AbsoluteUri, encoding)
            If text.IndexOf(ChrW(0)) >= 0 Then text = "<html><head></head><body></body></html>"
            Return New HtmlPage(text, uri.AbsoluteUri, encoding.WebName)
        End Function

        ''' <summary>The text at an address, in the charset its page names or else UTF-8; "" when it
        ''' can't be fetched.</summary>
        Friend Shared Function ReadText(ByVal address As String, ByRef encoding As Encoding) As String
            Dim data() As Byte
            Try
                data = Win32.WindowsAPI.Fetch(address)
            Catch ex As Exception
                encoding = Encoding.UTF8
                Return ""
            End Try
            encoding = Encoding.UTF8
            Dim text As String = encoding.GetString(data)
            Dim found As RegularExpressions.Match = RegularExpressions.Regex.Match(text, "<meta[^>]+charset\s*=\s*[""']?([\w-]+)", RegularExpressions.RegexOptions.IgnoreCase)
            If found.Success Then
                Try
                    encoding = Encoding.GetEncoding(found.Groups(1).Value)
                    text = encoding.GetString(data)
                Catch ex As ArgumentException
                End Try
            End If
            Return text
        End Function

        Friend Function Resolve(ByVal address As String) As String
            Return New Uri(New Uri(_url), address).AbsoluteUri
        End Function

        ''' <summary>The BODY element, or on a page made of frames its FRAMESET, as the browser gives.</summary>
        Public ReadOnly Property body As IHTMLElement Implements IHTMLDocument2.body
            Get
                Dim node As HtmlNode = If(_doc.DocumentNode.SelectSingleNode("//body"), _doc.DocumentNode.SelectSingleNode("//frameset"))
                Return If(node Is Nothing, Nothing, New HtmlElement(Me, node))
            End Get
        End Property

        Public ReadOnly Property all As IHTMLElementCollection Implements IHTMLDocument2.all
            Get
                Return New HtmlElementCollection(Me, _doc.DocumentNode.Descendants().Where(Function(n) n.NodeType = HtmlNodeType.Element))
            End Get
        End Property

        Public ReadOnly Property charset As String Implements IHTMLDocument2.charset
            Get
                Return _charset
            End Get
        End Property

        Public Property title As String Implements IHTMLDocument2.title
            Get
                Dim node As HtmlNode = _doc.DocumentNode.SelectSingleNode("//title")
                Return If(node Is Nothing, "", HtmlEntity.DeEntitize(node.InnerText))
            End Get
            Set(ByVal value As String)
                Dim node As HtmlNode = _doc.DocumentNode.SelectSingleNode("//title")
                If node Is Nothing Then
                    Dim head As HtmlNode = _doc.DocumentNode.SelectSingleNode("//head")
                    If head Is Nothing Then Return
                    node = head.AppendChild(_doc.CreateElement("title"))
                End If
                node.InnerHtml = HtmlDocument.HtmlEncode(value)
            End Set
        End Property

        Public ReadOnly Property url As String Implements IHTMLDocument2.url
            Get
                Return _url
            End Get
        End Property

        Public ReadOnly Property selection As IHTMLSelectionObject Implements IHTMLDocument2.selection
            Get
                Return New HtmlSelection(_selected)
            End Get
        End Property

        Public ReadOnly Property styleSheets As IEnumerable Implements IHTMLDocument2.styleSheets
            Get
                Return _doc.DocumentNode.Descendants().Where(Function(n) n.Name = "style" OrElse (n.Name = "link" AndAlso n.GetAttributeValue("rel", "").ToLowerInvariant().Contains("stylesheet"))).Select(Function(n) New HtmlStyleSheet(Me, n)).ToList()
            End Get
        End Property

        ''' <summary>
        ''' There is no hit test here, unlike MSHTML, which gives the element under the point. The
        ''' last clicked element comes back only for exactly the point passed to Click, and any
        ''' other point gives body, which is Nothing when the page has neither a BODY nor a
        ''' FRAMESET.
        ''' </summary>
        Public Function elementFromPoint(ByVal x As Integer, ByVal y As Integer) As IHTMLElement Implements IHTMLDocument2.elementFromPoint
            If _clicked IsNot Nothing AndAlso _clickPoint = New Drawing.Point(x, y) Then Return _clicked
            Return body
        End Function

        Private ReadOnly Property document As IHTMLDocument2 Implements IHTMLWindow2.document
            Get
                Return Me
            End Get
        End Property

        Public Function GetElementById(ByVal id As String) As HtmlElement
            Dim node As HtmlNode = _doc.GetElementbyId(id)
            Return If(node Is Nothing, Nothing, New HtmlElement(Me, node))
        End Function

        ''' <summary>Selects the element, as the user's drag over it would; Nothing clears.</summary>
        Public Sub SelectElement(ByVal element As HtmlElement)
            _selected = element
        End Sub

        ''' <summary>Clicks the element at a point and gives the click's event.</summary>
        Public Function Click(ByVal element As HtmlElement, ByVal x As Integer, ByVal y As Integer) As IHTMLEventObj
            _clicked = element
            _clickPoint = New Drawing.Point(x, y)
            Return New HtmlEventObj(x, y)
        End Function
    End Class

    Public Class BrowserNavigateEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Url As String
        Public Sub New(ByVal url As String)
            Me.Url = url
        End Sub
    End Class

    Public Class BrowserNavigateCancelEventArgs
        Inherits EventArgs
        Public ReadOnly Url As String
        Public Sub New(ByVal url As String)
            Me.Url = url
        End Sub
    End Class

    Public Class BrowserTitleChangeEventArgs
        Inherits EventArgs
        Public ReadOnly Title As String
        Public Sub New(ByVal title As String)
            Me.Title = title
        End Sub
    End Class

    Public Class BrowserStatusChangeEventArgs
        Inherits EventArgs
        Public ReadOnly Text As String
        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub
    End Class

    Public Class BrowserProgressChangeEventArgs
        Inherits EventArgs
        Public ReadOnly Progress, ProgressMax As Integer
        Public Sub New(ByVal progress As Integer, ByVal progressMax As Integer)
            Me.Progress = progress
            Me.ProgressMax = progressMax
        End Sub
    End Class

    ''' <summary>The browser control: it loads pages and shows their text.</summary>
    Public Class HtmlControl
        Inherits TextBox
        Implements ISupportInitialize

        Public Event CanNavigate(ByVal sender As Object, ByVal e As BrowserNavigateEventArgs)
        Public Event CancelNavigate(ByVal sender As Object, ByVal e As BrowserNavigateCancelEventArgs)
        Public Event StatusChange(ByVal sender As Object, ByVal e As BrowserStatusChangeEventArgs)
        Public Event ProgressChange(ByVal sender As Object, ByVal e As BrowserProgressChangeEventArgs)
        Public Event TitleChange(ByVal sender As Object, ByVal e As BrowserTitleChangeEventArgs)
        Public Event NavigateComplete(ByVal sender As Object, ByVal e As BrowserNavigateEventArgs)

        Public Property AllowInPlaceNavigation As Boolean
        Public Property Border3d As Boolean
        Public Property FlatScrollBars As Boolean
        Public Property OcxState As AxHost.State
        Public Property ScriptEnabled As Boolean
        Public Property ScriptObject As Object
        Public Property ScrollBarsEnabled As Boolean
        Public Property Document As HtmlPage

        Public Sub New()
            Multiline = True
            [ReadOnly] = True
            ScrollBars = Windows.Forms.ScrollBars.Vertical
        End Sub

        Public Sub Navigate(ByVal location As String)
            Dim e As New BrowserNavigateEventArgs(location)
            RaiseEvent CanNavigate(Me, e)
            If e.Cancel Then
                RaiseEvent CancelNavigate(Me, New BrowserNavigateCancelEventArgs(location))
                Return
            End If
            RaiseEvent StatusChange(Me, New BrowserStatusChangeEventArgs("Opening " & location))
            RaiseEvent ProgressChange(Me, New BrowserProgressChangeEventArgs(0, 100))
            Display(HtmlPage.Load(location))
        End Sub

        Public WriteOnly Property Html As String
            Set(ByVal value As String)
                Display(New HtmlPage(value, "about:blank"))
            End Set
        End Property

        Public WriteOnly Property Body As String
            Set(ByVal value As String)
                Html = "<html><head></head><body>" & value & "</body></html>"
            End Set
        End Property

        Private Sub Display(ByVal page As HtmlPage)
            Document = page
            Text = If(page.body Is Nothing, "", page.body.outerText.Trim())
            RaiseEvent TitleChange(Me, New BrowserTitleChangeEventArgs(page.title))
            RaiseEvent ProgressChange(Me, New BrowserProgressChangeEventArgs(100, 100))
            RaiseEvent StatusChange(Me, New BrowserStatusChangeEventArgs("Done"))
            RaiseEvent NavigateComplete(Me, New BrowserNavigateEventArgs(page.url))
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
