' Stand-in for the Windows COM libraries CDO (an MHTML message) and ADODB (its stream), which
' can't be had here: the MIME work goes to MimeKit and the page's text to HtmlAgilityPack.
Imports MimeKit

Namespace CDO

    Public Enum CdoReferenceType
        cdoRefTypeLocation = 1
    End Enum

    <Flags()> Public Enum CdoMHTMLFlags
        cdoSuppressImages = 1
        cdoSuppressStyleSheets = 16
    End Enum

    Public Class Field
        Public Value As Object
    End Class

    ''' <summary>The root part's header fields; Update writes the content location.</summary>
    Public Class Fields
        Private ReadOnly _part As MimeEntity
        Private ReadOnly _location As New Field

        Friend Sub New(ByVal part As MimeEntity)
            _part = part
        End Sub

        Public ReadOnly Property Item(ByVal name As String) As Field
            Get
                ' Only the content-location field name is accepted here, and any other name throws
                ' ArgumentException, whereas CDO's Fields collection takes many other schema field
                ' names.
                If name <> "urn:schemas:mailheader:content-location" Then Throw New ArgumentException(name)
                Return _location
            End Get
        End Property

        Public Sub Update()
            If _location.Value IsNot Nothing Then _part.Headers(HeaderId.ContentLocation) = CStr(_location.Value)
        End Sub
    End Class

    Public Class BodyPart
        Public ReadOnly Fields As Fields

        Friend Sub New(ByVal part As MimeEntity)
            Fields = New Fields(part)
        End Sub
    End Class

    Public Interface Message
        ReadOnly Property BodyPart As BodyPart
        ReadOnly Property TextBody As String
        Sub AddRelatedBodyPart(ByVal url As String, ByVal reference As String, ByVal referenceType As CdoReferenceType, ByVal userName As String, ByVal password As String)
        Sub CreateMHTMLBody(ByVal url As String, ByVal flags As CdoMHTMLFlags, ByVal userName As String, ByVal password As String)
        Function GetStream() As Object
    End Interface

    ''' <summary>A multipart/related message: the page as its HTML root, then the parts added and
    ''' the page's frames. Its own images and sheets are never fetched, as with both suppress
    ''' flags.</summary>
    Public Class MessageClass
        Implements Message

        Private ReadOnly _related As New MultipartRelated
        Private _bodyPart As BodyPart
        Private _textBody As String = ""

        Public ReadOnly Property BodyPart As BodyPart Implements Message.BodyPart
            Get
                Return _bodyPart
            End Get
        End Property

        Public ReadOnly Property TextBody As String Implements Message.TextBody
            Get
                Return _textBody
            End Get
        End Property

        Public Sub AddRelatedBodyPart(ByVal url As String, ByVal reference As String, ByVal referenceType As CdoReferenceType, ByVal userName As String, ByVal password As String) Implements Message.AddRelatedBodyPart
            Dim part As New MimePart(MimeTypes.GetMimeType(url)) With {
                .Content = New MimeContent(New System.IO.MemoryStream(CodeLib.Win32.WindowsAPI.Fetch(url))),
                .ContentTransferEncoding = ContentEncoding.Base64}
            part.Headers(HeaderId.ContentLocation) = reference
            _related.Add(part)
        End Sub

        ''' <summary>
        ''' The flags, userName and password are ignored. Images and style sheets are never fetched
        ''' whatever the flags say, and frame sources are always added, unlike CDO, which embeds
        ''' images and sheets when their suppress flags are clear.
        ''' </summary>
        Public Sub CreateMHTMLBody(ByVal url As String, ByVal flags As CdoMHTMLFlags, ByVal userName As String, ByVal password As String) Implements Message.CreateMHTMLBody
            Dim html As String = New System.IO.StreamReader(New System.IO.MemoryStream(CodeLib.Win32.WindowsAPI.Fetch(url))).ReadToEnd()
            Dim root As New TextPart("html") With {.Text = html, .ContentTransferEncoding = ContentEncoding.QuotedPrintable}
            _related.Root = root
            _bodyPart = New BodyPart(root)
            Dim page As New HtmlAgilityPack.HtmlDocument
            page.LoadHtml(html)
            Dim body As HtmlAgilityPack.HtmlNode = If(page.DocumentNode.SelectSingleNode("//body"), page.DocumentNode)
            _textBody = HtmlAgilityPack.HtmlEntity.DeEntitize(body.InnerText)
            Dim frames As HtmlAgilityPack.HtmlNodeCollection = page.DocumentNode.SelectNodes("//frame[@src]|//iframe[@src]")
            If frames Is Nothing Then Return
            For Each frame As HtmlAgilityPack.HtmlNode In frames
                Dim src As String = frame.GetAttributeValue("src", "")
                Try
                    AddRelatedBodyPart(New Uri(New Uri(url), src).AbsoluteUri, src, CdoReferenceType.cdoRefTypeLocation, userName, password)
                Catch ex As Exception
                End Try
            Next
        End Sub

        Public Function GetStream() As Object Implements Message.GetStream
            Dim message As New MimeMessage
            message.Body = _related
            Dim data As New System.IO.MemoryStream
            message.WriteTo(data)
            Return New ADODB.Stream(data.ToArray())
        End Function
    End Class

End Namespace

Namespace ADODB

    Public Enum SaveOptionsEnum
        adSaveCreateOverWrite = 2
    End Enum

    Public Class Stream
        Private _data As Byte()

        Friend Sub New(ByVal data As Byte())
            _data = data
        End Sub

        Public Sub SaveToFile(ByVal fileName As String, ByVal options As SaveOptionsEnum)
            System.IO.File.WriteAllBytes(fileName, _data)
        End Sub

        Public Sub Close()
            _data = Nothing
        End Sub
    End Class

End Namespace
