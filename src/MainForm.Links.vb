' Rewrites the links in saved HTML and CSS so they point at local copies. Each reference is found
' with a regex, mapped through FormatUrl, replaced everywhere in a StringBuilder, and queued once
' in _pendingItems. ProcessFile and ProcessStyleSheet read a file, pass its text through the
' rewrite steps, and write it back. ProcessCss recurses into imported sheets, using _pendingItems
' as a visited set. ProcessDocument sets _baseFolder first, and RewriteHref later uses it.
Imports CodeLib
Imports CodeLib.Html
Imports System.Web
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices.Marshal

Partial Public Class MainForm
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' The regexes are read by capture group: image and href sources from group 1, background
	''' images from group 2, alpha-filter sources from group 1, and imports from groups 1 to 3.
	''' </summary>
	Private _alphaImageRegex As Regex
	Private _backgroundImageRegex As Regex
	Private _importPattern As Regex
	Private _imgRegex As Regex
	Private _cssUrlRegex As Regex
	Private _hrefPattern As Regex

	Private Sub ProcessFile(ByVal strFile As String, ByRef hs As ArrayList, ByVal strWebPath As String)
		' Missing files and GIF images are left alone, since only text documents are rewritten.
		If Not System.IO.File.Exists(strFile) Then
			Return
		End If
		Dim lowerFile As String = strFile.ToLower()
		If lowerFile.EndsWith(".gif") Then
			Return
		End If

		' The file is read and written back with Encoding.Default, so its byte encoding is kept.
		Dim sr As IO.StreamReader = New IO.StreamReader(strFile, System.Text.Encoding.Default)
		Dim html As String = sr.ReadToEnd()
		sr.Close()
		Dim sb As System.Text.StringBuilder = New StringBuilder(html)
		RewriteReferences(sb, strWebPath)
		RewriteScripts(hs, sb, strWebPath)

		Dim sw As IO.StreamWriter = New IO.StreamWriter(strFile, False, System.Text.Encoding.Default)
		sw.Write(sb.ToString())
		sw.Flush()
		sw.Close()
	End Sub


	Private Sub RewriteReferences(ByRef sb As System.Text.StringBuilder, ByVal strWebPath As String)
		' The matches come from a snapshot of the text. Because sb.Replace changes every
		' occurrence, a later duplicate match replaces nothing more.
		Dim mc As System.Text.RegularExpressions.MatchCollection = _imgRegex.Matches(sb.ToString())
		Dim matchimg As System.Text.RegularExpressions.Match
		Dim strImg, strNewImg As String
		Dim strExtra As String
		For Each matchimg In mc
			If matchimg.Success Then
				strImg = matchimg.Groups(1).ToString().Trim()
				If strImg <> "" Then
					strExtra = ""
					strNewImg = FormatUrl(strImg, sb, strWebPath, strExtra, True, "")
					If strNewImg <> "" Then
						' The replace is plain text over the whole builder, so every copy of the
						' same source changes in one call.
						sb.Replace(strImg, strNewImg)
						' _pendingItems is the queue of local files to fetch, and each entry is
						' added only once.
						If _pendingItems.IndexOf(strNewImg) = -1 Then
							_pendingItems.Add(strNewImg)
						End If
					End If
				End If
			End If
		Next

		' The href pass matches against the text after the image paths were rewritten.
		mc = _hrefPattern.Matches(sb.ToString())
		Dim match As System.Text.RegularExpressions.Match
		Dim strHref, strFileName As String
		For Each match In mc
			If match.Success Then
				strFileName = match.Groups(1).ToString().Trim()
				If strFileName <> "" Then
					strExtra = ""
					strHref = FormatUrl(strFileName, sb, strWebPath, strExtra, True, "")
					If strHref <> "" Then
						sb.Replace(strFileName, strHref)
						If _pendingItems.IndexOf(strHref) = -1 Then
							_pendingItems.Add(strHref)
						End If
					End If
				End If
			End If
		Next
	End Sub

	Private Sub RewriteScripts(ByRef hs As ArrayList, ByRef sb As StringBuilder, ByVal strWebPath As String)
		Dim mc As MatchCollection = _cssUrlRegex.Matches(sb.ToString())
		For Each match As Match In mc
			If match.Success Then
				Dim strFileName As String = match.Groups(1).ToString().Trim()
				If strFileName <> "" Then
					Dim strExtra As String = ""
					' The fifth argument is False here, while the image and href passes pass True.
					Dim strHref As String = FormatUrl(strFileName, sb, strWebPath, strExtra, False, "")
					If strHref <> "" Then
						sb.Replace(strFileName, strHref)
						If _pendingItems.IndexOf(strHref) = -1 Then
							_pendingItems.Add(strHref)
						End If
					End If
				End If
			End If
		Next
	End Sub

	Private Sub ProcessStyleSheet(ByVal st As IHTMLStyleSheet, ByRef hs As ArrayList, ByRef sb As StringBuilder, ByVal strRelativeWebPath As String)
		Dim sr As StreamReader
		Dim strCssText As String
		Dim strHref As String
		Dim strPath As String
		Dim sbCss As StringBuilder
		If Not st.href Is Nothing Then
			strHref = st.href
			' hs holds the stylesheet URLs already handled, so each sheet is processed only once
			' even when several pages link it.
			If strHref = "" OrElse hs.IndexOf(strHref) <> -1 Then
				Return
			End If
			hs.Add(strHref)

			Dim strExtra As String = ""
			strPath = FormatUrl(strHref, sb, strRelativeWebPath, strExtra, False, "")
			If strPath = "" Then
				Return
			End If
			' The attribute as written still has its leading space, so the quoted form is replaced
			' before trimming.
			If strHref.StartsWith(" ") Then
				sb.Replace("""" & strHref & """", """" & strPath & """")
				strHref = strHref.Trim()
			End If
			_pendingItems.Add(strPath)

			' A protocol-relative href takes its scheme from the page path, for example "http:"
			' followed by "//host/a.css".
			If strHref.StartsWith("//") Then
				strHref = strRelativeWebPath.Substring(0, strRelativeWebPath.IndexOf(":") + 1) & strHref
			ElseIf Not strHref.StartsWith("http://") Then
				ResolveUrl(strHref, strRelativeWebPath)
			End If

			strCssText = ""
			' When there is no local copy on disk, the sheet text comes from the browser instead.
			' If reading it throws, the sheet is skipped.
			If System.IO.File.Exists(strPath) Then
				sr = New StreamReader(strPath, System.Text.Encoding.Default)
				strCssText = sr.ReadToEnd()
				sr.Close()
			Else
				Try
					strCssText = st.cssText.ToString()
				Catch ex As Exception
					Return
				End Try
			End If
			If strCssText.Trim() = "" Then
				Return
			End If

			sbCss = New StringBuilder(strCssText.Trim())
			ProcessCss(hs, sbCss, strHref)

			RewriteCssUrls(hs, sbCss, strHref)
			' The rewritten CSS is always written to strPath, even when its text came from
			' cssText.
			Dim sw As StreamWriter = New StreamWriter(strPath, False, System.Text.Encoding.Default)
			sw.Write(sbCss.ToString())
			sw.Flush()
			sw.Close()
		Else
			' A sheet with no href is inline, so its imports are resolved against the page and
			' rewritten inside the document's own builder. Errors are ignored.
			Try
				If Not st.cssText Is Nothing Then
					ProcessCss(hs, sb, strRelativeWebPath)
				End If
			Catch ex As Exception

			End Try
		End If

	End Sub

	Private Sub ProcessCss(ByRef hs As ArrayList, ByRef sb As StringBuilder, ByVal strRelativeWebPath As String)
		Dim mc As MatchCollection = _importPattern.Matches(sb.ToString())
		For Each match As Match In mc
			Dim strImportPath As String
			Dim strLocalPath As String
			Dim strSubPath As String
			If match.Success Then
				strImportPath = match.Groups(3).ToString().Trim()
				If strImportPath <> "" Then
					Try
						' An import that already names an existing local file was rewritten before
						' and is skipped. File.Exists errors caused by URL characters are ignored.
						If System.IO.File.Exists(strImportPath) Then
							Continue For
						End If
					Catch ex As Exception
					End Try

					strSubPath = ""
					' The fourth argument goes in empty and is then used as the base path for the
					' imported sheet's own nested imports and urls.
					strLocalPath = FormatUrl(strImportPath, sb, strRelativeWebPath, strSubPath, False, "")
					' Checking _pendingItems before recursing stops sheets that import each other
					' from looping forever.
					If _pendingItems.IndexOf(strLocalPath) = -1 AndAlso System.IO.File.Exists(strLocalPath) Then
						_pendingItems.Add(strLocalPath)
						Dim sr As StreamReader = New StreamReader(strLocalPath, System.Text.Encoding.Default)
						Dim strCssText As String = sr.ReadToEnd()
						sr.Close()
						Dim sbCss As StringBuilder = New StringBuilder(strCssText)
						ProcessCss(hs, sbCss, strSubPath)
						RewriteCssUrls(hs, sbCss, strSubPath)
						Dim sw As StreamWriter = New StreamWriter(strLocalPath, False, System.Text.Encoding.Default)
						sw.Write(sbCss.ToString())
						sw.Flush()
						sw.Close()
					End If
					' An import FormatUrl can't give a copy for (such as a data: one) stays as written.
					If strLocalPath <> "" Then
						sb.Replace(strImportPath, strLocalPath)
					End If
				End If
			End If
		Next

		' The matches are taken again because the first pass changed sb. Imports with an empty
		' group 1 get their target wrapped in url(); the whole import is replaced, so a repeated
		' import is wrapped once.
		mc = _importPattern.Matches(sb.ToString())
		For Each match As Match In mc
			If match.Success Then
				Dim strUrl As String = match.Groups(2).ToString().Trim()
				If strUrl <> "" Then
					If match.Groups(1).ToString().Trim() = "" Then
						sb.Replace(match.Value, match.Value.Replace(strUrl, "url(" & strUrl & ")"))
					End If
				End If
			End If
		Next
	End Sub

	Private Sub RewriteCssUrls(ByRef hs As ArrayList, ByRef sb As StringBuilder, ByVal strRelativeWebPath As String)
		Dim mc As MatchCollection = _backgroundImageRegex.Matches(sb.ToString())
		For Each match As Match In mc
			If match.Success Then
				Dim strImgPath As String = match.Groups(2).ToString().Trim()
				If strImgPath <> "" Then
					Dim strExtra As String = ""
					Dim strLocalPath As String = FormatUrl(strImgPath, sb, strRelativeWebPath, strExtra, True, "")
					If strLocalPath <> "" Then
						' The untrimmed capture inside parentheses is replaced, so only the exact
						' url(...) text changes.
						sb.Replace("(" & match.Groups(2).ToString() & ")", "(" & strLocalPath & ")")
						If _pendingItems.IndexOf(strLocalPath) = -1 Then
							_pendingItems.Add(strLocalPath)
						End If
					End If
				End If
			End If
		Next

		mc = _alphaImageRegex.Matches(sb.ToString())
		For Each match As Match In mc
			If match.Success Then
				Dim strImgPath As String = match.Groups(1).ToString().Trim()
				If strImgPath <> "" Then
					' hs makes sure each alpha-filter source is prefixed once. A second pass over
					' the same path would otherwise prefix it again.
					If hs.IndexOf(strImgPath) = -1 Then
						hs.Add(strImgPath)
						If Not strImgPath.StartsWith("http://") Then
							sb.Replace(strImgPath, UrlTextBox.Text & strImgPath)
						End If
					End If
				End If
			End If
		Next
	End Sub

	Private Sub RewriteHref(ByRef sb As StringBuilder, ByVal strFolder As String, ByVal strFileName As String, ByVal strHash As String, ByVal strNewPath As String, ByVal strTag As String)
		Dim strNewHref As String = Nothing
		Dim strAnchor As String = Nothing
		Dim strUrl As String
		Dim strOldHref As String
		Dim intStart, intEnd As Integer

		' If strHash is Nothing, strAnchor stays Nothing, and concatenating it adds nothing. Only
		' text after a '#' at index 1 or later becomes the anchor.
		If strHash Is Nothing Then
			strHash = ""
		ElseIf strHash.IndexOf("#"c) > 0 Then
			strAnchor = "#" & strHash.Split("#"c)(1)
		Else
			strAnchor = ""
		End If

		' A tag with "../" beyond index 8 takes its URL from the tag's own href value. The +6
		' skips the text href=" to reach it.
		If strTag <> "" AndAlso strTag.IndexOf("../") > 8 Then
			intStart = strTag.IndexOf("href=")
			If intStart < 3 Then
				strUrl = strFolder & strFileName & strAnchor
			Else
				intStart = intStart + 6
				intEnd = strTag.IndexOf(""""c, intStart)
				strUrl = strTag.Substring(intStart, intEnd - intStart)
			End If
		Else
			strUrl = strFolder & strFileName & strAnchor
		End If
		If strUrl = "" Then
			strUrl = "/"
		End If

		' A trailing slash is dropped from the new path. If strNewPath is Nothing, strNewHref
		' stays Nothing.
		If strNewPath Is Nothing Then
			strNewPath = ""
		ElseIf strNewPath.EndsWith("/") Then
			strNewHref = " href=""" & HttpUtility.HtmlEncode(strNewPath.Substring(0, strNewPath.Length - 1)) & """"
		Else
			strNewHref = " href=""" & HttpUtility.HtmlEncode(strNewPath) & """"
		End If

		' Example: with base folder "dir/sub/", the URL "dir/sub/a.htm" becomes "a.htm", and both
		' ./a.htm and /dir/sub/a.htm are rewritten. Replace removes every copy of the folder text,
		' not only the prefix.
		If _baseFolder <> "" AndAlso strUrl.StartsWith(_baseFolder) Then
			strUrl = strUrl.Replace(_baseFolder, "")
			strOldHref = " href=""./" & HttpUtility.HtmlEncode(strUrl) & """"
			' Index 7 is the first character of the URL after the text href=". A '?' past it cuts
			' both strings, so the query and the closing quote that follow in the document are
			' kept.
			If strOldHref.IndexOf("?"c) > 7 Then
				strOldHref = strOldHref.Split("?"c)(0)
				strNewHref = strNewHref.Split("?"c)(0)
			End If
			sb.Replace(strOldHref, strNewHref)
			strOldHref = " href=""/" & _baseFolder & HttpUtility.HtmlEncode(strUrl) & """"
			If strOldHref.IndexOf("?"c) > 7 Then
				strOldHref = strOldHref.Split("?"c)(0)
				strNewHref = strNewHref.Split("?"c)(0)
			End If
			sb.Replace(strOldHref, strNewHref)
		End If

		' Several spellings of the same link are tried, each as an exact text replacement:
		' root-relative, then as written.
		If Not strUrl.StartsWith("/") Then
			strOldHref = " href=""/" & HttpUtility.HtmlEncode(strUrl) & """"
			If strOldHref.IndexOf("?"c) > 7 Then
				strOldHref = strOldHref.Split("?"c)(0)
				strNewHref = strNewHref.Split("?"c)(0)
			End If
			sb.Replace(strOldHref, strNewHref)
		End If

		strOldHref = " href=""" & HttpUtility.HtmlEncode(strUrl) & """"
		If strOldHref.IndexOf("?"c) > 7 Then
			strOldHref = strOldHref.Split("?"c)(0)
			strNewHref = strNewHref.Split("?"c)(0)
		End If
		sb.Replace(strOldHref, strNewHref)
	End Sub

	Private Function ProcessDocument(ByVal htmlDoc As IHTMLDocument2) As String
		Dim sb As StringBuilder = Nothing
		Dim intStart As Integer = UrlTextBox.Text.IndexOf("/"c, 8) + 1
		Dim intEnd As Integer = UrlTextBox.Text.LastIndexOf("/"c) + 1
		_baseFolder = UrlTextBox.Text.Substring(intStart, intEnd - intStart)

		GetOuterHtml(sb, htmlDoc.body.parentElement)
		Dim frames As IHTMLElementCollection = htmlDoc.all.tags("FRAME")
		For Each frame As HTMLIFrame In frames
			Dim strSrc As String = frame.src
			If strSrc = "" Then
				Continue For
			End If
			Dim frameDoc As IHTMLDocument2 = frame.contentWindow.document
			If frameDoc.body Is Nothing Then
				Continue For
			End If
			' Frame sources appear HTML-encoded in the outer HTML, so the encoded src is replaced
			' with the result of saving the frame's own inlined document.
			sb.Replace(HttpUtility.HtmlEncode(strSrc), SaveDocument(InlineFrames(frameDoc), frameDoc, CStr(_frameCounter) & ".htm"))
			' Each saved frame takes the next counter value, so frame file names do not collide.
			_frameCounter += 1
		Next
		Return BuildDocument(htmlDoc, sb)
	End Function

End Class
