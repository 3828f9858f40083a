' Saves the page shown in the embedded browser: as HTML (the whole page with its frames, the
' current selection, or only the selected images), as an MHTML archive built with CDO, or as a
' binary record in an OLE DB table. BuildPageHtml resets and fills _pendingItems with local image
' paths in the selection modes. SaveAsMhtml then adds each of those paths that exists on disk to
' the archive it writes to _filePath. Before packing, SaveAsMhtml waits on the threads recorded in
' _workerThreads and _threadCount. It then resets both for the next save.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports CodeLib
Imports CodeLib.Html

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Mouse event whose clientX/clientY locate the element under the pointer when the selection
    ''' holds no HTML; it must be set before BuildPageHtml takes that path.
    ''' </summary>
    Public CurrentEvent As IHTMLEventObj
    ''' <summary>
    ''' Must be assigned before BuildPageHtml's selection mode runs; if it is Nothing the Matches
    ''' call throws, and the catch turns the result into "".
    ''' </summary>
    Private _objectRegex As Regex
    ''' <summary>
    ''' Threads started elsewhere; only the first _threadCount slots are kept and waited on by
    ''' SaveAsMhtml, which then reallocates 101 empty slots and zeroes the count.
    ''' </summary>
    Private _workerThreads() As Threading.Thread
    Private _threadCount As Integer

#Region "自定义方法"
    ''' <summary>
    ''' Serialises the top document, replaces each FRAME element's src with a separately saved frame
    ''' file, and passes the combined markup to BuildDocument.
    ''' </summary>
    Private Function InlineFrames(ByVal IE_Doc As IHTMLDocument2) As String
        Dim strResult As StringBuilder
        Dim intBegin As Integer = UrlTextBox.Text.IndexOf("/"c, 8) + 1
        Dim intEnd As Integer = UrlTextBox.Text.LastIndexOf("/"c) + 1
        _baseFolder = UrlTextBox.Text.Substring(intBegin, intEnd - intBegin)
        Dim ele As IHTMLElement = IE_Doc.body.parentElement
        ' GetOuterHtml receives the still-unassigned builder and the page's root element; the
        ' Replace calls below work on whatever it leaves there.
        GetOuterHtml(strResult, ele)
        ' Only elements whose tag is FRAME are visited; each is read through the HTMLIFrame
        ' interface to reach its src and content window.
        For Each o As Object In CType(IE_Doc.all.tags("FRAME"), IHTMLElementCollection)
            Dim tmpIframe As HTMLIFrame = CType(o, HTMLIFrame)
            Dim strSrc As String = tmpIframe.src
            ' Frames with an empty src or no loaded body are left as they are in the outer markup
            ' and use no frame number.
            If strSrc <> "" Then
                Dim iFrameDoc As IHTMLDocument2 = tmpIframe.contentWindow.document
                If Not iFrameDoc.body Is Nothing Then
                    Dim iFramesResult As StringBuilder
                    GetOuterHtml(iFramesResult, iFrameDoc.body.parentElement)
                    ' The frame's src appears HTML-encoded in the outer HTML (an "&" as
                    ' "&amp;"), so the encoded form is what gets replaced with the saved frame
                    ' file. Frame files are named 0.htm, 1.htm and so on; the counter is not
                    ' reset here, so numbering continues across calls.
                    strResult.Replace(HttpUtility.HtmlEncode(strSrc), SaveDocument(iFramesResult.ToString, iFrameDoc, CStr(_frameCounter) & ".htm"))
                    _frameCounter += 1
                End If
            End If
        Next
        Return BuildDocument(IE_Doc, strResult)
    End Function

    ''' <summary>
    ''' UrlDecode turns "+" into a space, so plus signs are parked as a placeholder character and
    ''' restored afterwards: "a+b%20c" becomes "a+b c", not "a b c".
    ''' </summary>
    Public Function DecodeUrl(ByVal url As String) As String
        If url.IndexOf("+") >= 0 Then
            url = url.Replace("+", "昌")
        End If
        url = HttpUtility.UrlDecode(url)
        If url.IndexOf("昌") >= 0 Then
            url = url.Replace("昌", "+")
        End If
        Return url
    End Function

    ''' <summary>
    ''' Returns the short (8.3) form of the folder that would hold the given file path, creating
    ''' that folder first.
    ''' </summary>
    Friend Shared Function GetShortDirectoryPath(ByVal str As String) As String
        Dim shortPath As New StringBuilder(260)
        ' Drops a query string, so "C:\s\p.htm?x=1" yields the folder "C:\s"; a "?" at index 0 or
        ' 1 is not treated as one.
        If str.IndexOf("?"c) > 1 Then
            str = str.Substring(0, str.IndexOf("?"c))
        End If
        Dim strPath As String = Path.GetDirectoryName(str)
        ' GetShortPathName works only on paths that exist, so the folder is created before its
        ' short name is requested.
        If Not Directory.Exists(strPath) Then
            Directory.CreateDirectory(strPath)
        End If
        GetShortPathName(strPath, shortPath, shortPath.Capacity)
        Return shortPath.ToString
    End Function

    Private Function SaveAsMhtml(ByVal strUrl As String) As String
        Dim strResult As String
        Dim i As Integer
        ' Shrinks the array to the slots actually used; with a count of 0 it becomes empty and the
        ' wait loop does nothing.
        ReDim Preserve _workerThreads(_threadCount - 1)
        For i = 0 To _workerThreads.Length - 1
            If Not _workerThreads(i) Is Nothing Then
                If _workerThreads(i).ThreadState <> Threading.ThreadState.Stopped Then
                    StatusPanel.Text = "Waiting " & _workerThreads(i).Name
                    ' Each thread gets its own timeout, so three running threads with the default
                    ' "10" can delay the save by up to 30 seconds.
                    _workerThreads(i).Join(CInt(GetSetting(AppSettings.AppName, "Settings", "WebSaveTimeOut", "10")) * 1000)
                End If
            End If
        Next
        ReDim _workerThreads(100)
        _threadCount = 0
        ' The target is removed before packing; the stream save below also overwrites it.
        If File.Exists(_filePath) Then
            File.Delete(_filePath)
        End If
        Try
            Dim objEmail As CDO.Message
            objEmail = New CDO.MessageClass
            If Not _pendingItems Is Nothing Then
                For i = 0 To _pendingItems.Count - 1
                    If Not _pendingItems(i) Is Nothing Then
                        If File.Exists(_pendingItems(i).ToString) Then
                            Try
                                ' The local path serves as both the part's URL and its content
                                ' location, so the body's references to that path resolve to the
                                ' embedded copy.
                                objEmail.AddRelatedBodyPart(_pendingItems(i).ToString, _pendingItems(i).ToString, CDO.CdoReferenceType.cdoRefTypeLocation, "", "")
                            Catch ex As Exception ' 更新同一张图片时会出错，所以捕捉后不需处理。
                            End Try
                        End If
                    End If
                Next
            End If
            ' Images and style sheets are not fetched by CDO; the only images embedded are the
            ' related parts added above.
            objEmail.CreateMHTMLBody(strUrl, CDO.CdoMHTMLFlags.cdoSuppressImages Or CDO.CdoMHTMLFlags.cdoSuppressStyleSheets, "", "")
            ' A content-location header with the page address is written only for http/https
            ' addresses and only when the mode is not HTMLonly.
            If UrlTextBox.Text.StartsWith("http://") OrElse UrlTextBox.Text.StartsWith("https://") Then
                If SaveMode <> _WebSaveMode.HTMLonly Then
                    objEmail.BodyPart.Fields.Item("urn:schemas:mailheader:content-location").Value = UrlTextBox.Text
                    objEmail.BodyPart.Fields.Update()
                End If
            End If
            Dim objStrm As ADODB.Stream = CType(objEmail.GetStream, ADODB.Stream)
            objStrm.SaveToFile(_filePath, ADODB.SaveOptionsEnum.adSaveCreateOverWrite)
            objStrm.Close()
            objStrm = Nothing
            ' Returns the message's plain-text body, trimmed, for use as the record's text.
            strResult = objEmail.TextBody.Trim
            objEmail = Nothing
        Catch ex As Exception
            ' The caller reports the failure and stores nothing; the previous file may already
            ' be deleted.
            Throw
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' 数据库保存。
    ''' </summary>
    ''' <param name="strSql">数据库脚本语句。</param>
    ''' <param name="aFileName">带路径文件名。</param>
    ''' <param name="aData">数据库连接。</param>
    ''' <param name="strTextBody">要保存的文本内容。</param>
    ''' <returns>新记录的标识值，失败时为 -1。</returns>
    Public Function InsertPageRecord(ByVal strSql As String, ByVal aFileName As String, ByRef aData As OleDb.OleDbConnection, Optional ByVal strTextBody As String = "") As Integer
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ' The command lives in the shared AppSettings.DbCommand, so another caller using that
        ' member at the same time would replace it.
        AppSettings.DbCommand = New OleDb.OleDbCommand(strSql, aData)
        Dim objResult As Object
        Dim aFS As FileStream = Nothing
        Try
            aFS = New FileStream(aFileName, FileMode.Open, FileAccess.Read)
            ' A file longer than Integer.MaxValue bytes makes CInt throw, and the catch then
            ' closes the file and returns -1.
            Dim size As Integer = CInt(aFS.Length)
            Dim buffer(size - 1) As Byte
            aFS.Read(buffer, 0, buffer.Length)
            aFS.Close()
            ' OLE DB binds parameters by position, not name, so the placeholders in strSql must
            ' list the file first and then the optional text body. A zero-length file gives an
            ' empty byte array.
            AppSettings.DbCommand.Parameters.Add("@FILE", OleDb.OleDbType.LongVarBinary, buffer.Length).Value = buffer
            If strTextBody <> "" Then
                AppSettings.DbCommand.Parameters.Add("@TextBody", OleDb.OleDbType.VarWChar, strTextBody.Length).Value = strTextBody
            End If
            AppSettings.DbCommand.ExecuteNonQuery()
            AppSettings.DbCommand.Dispose()
            buffer = Nothing
            ' @@IDENTITY is read on the same connection right after the insert, so it reports the
            ' key that insert generated.
            AppSettings.DbCommand = New OleDb.OleDbCommand("SELECT @@IDENTITY", aData)
            objResult = AppSettings.DbCommand.ExecuteScalar
            ' A null or zero identity is treated as failure and reported as -1, the same value the
            ' catch uses.
            If objResult Is DBNull.Value OrElse CInt(objResult) = 0 Then
                objResult = -1
            End If
        Catch ex As Exception
            If Not aFS Is Nothing Then aFS.Close()
            objResult = -1
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Disposes whichever command is current: the identity query on success, or the insert
        ' command if the failure came earlier.
        If Not AppSettings.DbCommand Is Nothing Then AppSettings.DbCommand.Dispose()
        InsertPageRecord = CInt(objResult)
        MemoryManager.TrimWorkingSet()
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Function

    ''' <summary>
    ''' Returns the result of saving the page as HTML, or "" when there is no body or a selection
    ''' save fails.
    ''' </summary>
    Private Function BuildPageHtml() As String
        Dim strReturn As String
        Dim cssCode As StringBuilder
        Dim strStyle As String
        If Not Document.body Is Nothing Then
            If SaveMode = _WebSaveMode.Selected OrElse SaveMode = _WebSaveMode.SelImage Then
                Dim IE_Range As IHTMLTxtRange = Nothing
                Try
                    Dim textBody As StringBuilder = Nothing
                    ' A fresh list each time, so images from an earlier selection never reach the
                    ' next archive.
                    _pendingItems = New ArrayList
                    Dim IE_Selection As IHTMLSelectionObject = Document.selection
                    ' Only "text" or "none" selections are handled; any other selection type saves
                    ' nothing.
                    If EqualsIgnoreCase(IE_Selection.type, "text") Or EqualsIgnoreCase(IE_Selection.type, "none") Then
                        IE_Range = CType(IE_Selection.createRange(), IHTMLTxtRange)
                        If Not IE_Range.htmlText Is Nothing Then
                            textBody = New StringBuilder(IE_Range.htmlText.ToString)
                            Dim imgCols As New ArrayList
                            Dim imgMatches As MatchCollection = _imgRegex.Matches(textBody.ToString)
                            For Each m As Match In imgMatches
                                If m.Success Then
                                    Dim strImgUrl As String = m.Groups(1).ToString.Trim
                                    If strImgUrl <> "" Then
                                        ' Replace rewrites every occurrence at once, so a URL
                                        ' already seen is skipped; later matches still point into
                                        ' the original text.
                                        If imgCols.IndexOf(strImgUrl) = -1 Then
                                            imgCols.Add(strImgUrl)
                                            Dim strLocal As String = FormatUrl(strImgUrl, textBody, UrlTextBox.Text, "", False, "")
                                            If strLocal <> "" Then
                                                textBody.Replace(strImgUrl, strLocal)
                                                If _pendingItems.IndexOf(strLocal) = -1 Then
                                                    _pendingItems.Add(strLocal)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Else
                            textBody = New StringBuilder
                            ' With no selected HTML, the element under the recorded mouse position
                            ' is used; only an IMG there contributes a path.
                            Dim IE_Element As IHTMLElement = Document.elementFromPoint(CurrentEvent.clientX, CurrentEvent.clientY)
                            If IE_Element.tagName.Equals("IMG") Then
                                Dim strImgSrc As String = FormatUrl(CType(IE_Element, IHTMLImgElement).src, textBody, UrlTextBox.Text, "", False, "")
                                If strImgSrc <> "" Then
                                    _pendingItems.Add(strImgSrc)
                                End If
                            End If
                        End If
                        ' Builds a bare page with each collected image centred in its own
                        ' paragraph and saves that instead of the selected markup.
                        If SaveMode = _WebSaveMode.SelImage Then
                            textBody = New StringBuilder
                            textBody.Append("<html><head><title>" & Document.title & "</title></head><body>")
                            For Each imagePath As String In _pendingItems
                                textBody.Append("<p align='center'><img src='" & imagePath & "' border=0></p>")
                            Next
                            textBody.Append("</body></html>")
                            strReturn = SaveDocumentWithSuffix(textBody.ToString, Document, Path.GetFileNameWithoutExtension(_filePath) & ".htm", "")
                        Else
                            ' CSS is gathered from the whole page, not just the selection, so the
                            ' saved fragment keeps the page's styling.
                            GetOuterHtml(cssCode, Document.body.parentElement)
                            Dim cols As New ArrayList
                            StatusPanel.Text = "Parsing CSS..."
                            For Each sheet As IHTMLStyleSheet In Document.styleSheets
                                ProcessStyleSheet(sheet, cols, cssCode, UrlTextBox.Text)
                            Next
                            RewriteCssUrls(cols, cssCode, UrlTextBox.Text)
                            ' The class mixes \w and \W, so it matches any character, line breaks
                            ' included, and the lazy *? ends each match at its own closing tag.
                            ' "<style>a{}</style><p><style>b{}</style>" gives two matches.
                            Dim re As Regex = New Regex("<style[^>]*>([\w|\t|\r|\W]*?)<\/style>", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                            Dim mc As MatchCollection = re.Matches(cssCode.ToString)
                            For Each m As Match In mc
                                If m.Success Then
                                    strStyle += m.Value
                                End If
                            Next
                            re = _cssUrlRegex
                            mc = re.Matches(cssCode.ToString)
                            For Each m As Match In mc
                                If m.Success Then
                                    strStyle += m.Value
                                End If
                            Next
                            ' Matches of _objectRegex are removed from the selected markup, and
                            ' script blocks are then removed from it too, before the page CSS is
                            ' prepended.
                            mc = _objectRegex.Matches(textBody.ToString)
                            For Each m As Match In mc
                                If m.Success Then
                                    Dim strObject As String = m.Value.Trim
                                    If strObject <> "" Then
                                        textBody.Replace(strObject, "")
                                    End If
                                End If
                            Next
                            textBody = New StringBuilder(Regex.Replace(textBody.ToString, "<script[^>]*>([\w|\t|\r|\W]*?)<\/script>", "", RegexOptions.IgnoreCase Or RegexOptions.Multiline))
                            ' The range's plain text is passed along with the styled markup.
                            strReturn = SaveDocumentWithSuffix(strStyle & textBody.ToString, Document, Path.GetFileNameWithoutExtension(_filePath) & ".htm", IE_Range.text)
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure in selection handling, including a missing CurrentEvent or
                    ' regex, yields "" rather than an exception.
                    strReturn = ""
                End Try
                IE_Range = Nothing
            Else
                ' Whole-page mode saves the markup ProcessFrames produces for the document under
                ' the target's base name with ".htm".
                strReturn = SaveDocument(ProcessFrames(Document), Document, Path.GetFileNameWithoutExtension(_filePath) & ".htm")
            End If
        Else
            strReturn = ""
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Case-insensitive ordinal-culture comparison, so "TEXT" equals "text"; two Nothing values
    ''' also compare equal.
    ''' </summary>
    Private Function EqualsIgnoreCase(ByVal tagName As String, ByVal tagName2 As String) As Boolean
        Return String.Compare(tagName, tagName2, True) = 0
    End Function
#End Region

End Class
