' Stand-in for CDO.Message of Windows' CDO for Windows 2000 COM library: only what EternalWeb calls.
' CreateMHTMLBody fetches a page and what it embeds; GetStream hands out the whole MIME message (.mht).
Namespace CDO

    Public Class Message
        Public From As String
        Public Subject As String

        ' バイトをそのまま文字に写す
        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
        Private mstrBoundary As String
        Private mstrBody As String

        ''' <summary>
        ''' Only the URL is taken here; the real CreateMHTMLBody also accepts optional flags and a
        ''' user name and password.
        ''' </summary>
        Public Sub CreateMHTMLBody(ByVal URL As String)
            Dim uriPage As New Uri(URL)
            Dim wc As New WebClient
            Dim strPage As String = Latin1.GetString(wc.DownloadData(uriPage))
            Dim sbBody As New StringBuilder
            Dim colDone As New HashSet(Of String)

            mstrBoundary = "----=_NextPart_" & Guid.NewGuid().ToString("N")
            AppendPart(sbBody, wc, uriPage, "8bit", strPage)
            For Each m As Match In Regex.Matches(strPage, "<(?:img|script)\b[^>]*?\bsrc\s*=\s*[""']?([^""'\s>]+)|<link\b(?=[^>]*\bstylesheet\b)[^>]*?\bhref\s*=\s*[""']?([^""'\s>]+)", RegexOptions.IgnoreCase)
                Try
                    Dim uriRes As New Uri(uriPage, WebUtility.HtmlDecode(m.Groups(1).Value & m.Groups(2).Value))
                    If colDone.Add(uriRes.AbsoluteUri) Then
                        AppendPart(sbBody, wc, uriRes, "base64", Convert.ToBase64String(wc.DownloadData(uriRes), Base64FormattingOptions.InsertLineBreaks))
                    End If
                Catch ex As Exception
                    ' 取得できない素材は入れない
                End Try
            Next
            mstrBody = sbBody.ToString()
        End Sub

        Private Sub AppendPart(ByVal sbBody As StringBuilder, ByVal wc As WebClient, ByVal uriPart As Uri, ByVal strEncoding As String, ByVal strData As String)
            Dim strType As String = wc.ResponseHeaders("Content-Type")
            If uriPart.IsFile OrElse strType = "" Then
                strType = System.Web.MimeMapping.GetMimeMapping(uriPart.LocalPath)
            End If
            sbBody.Append("--" & mstrBoundary & vbCrLf & "Content-Type: " & strType & vbCrLf & "Content-Transfer-Encoding: " & strEncoding & vbCrLf & "Content-Location: " & uriPart.AbsoluteUri & vbCrLf & vbCrLf & strData & vbCrLf & vbCrLf)
        End Sub

        Public Function GetStream() As ADODB.Stream
            Dim strSubject As String = Subject
            If Regex.IsMatch(Subject & "", "[^\x00-\x7F]") Then
                strSubject = "=?utf-8?B?" & Convert.ToBase64String(Encoding.UTF8.GetBytes(Subject)) & "?="
            End If
            Return New ADODB.Stream(Latin1.GetBytes("From: " & From & vbCrLf & "Subject: " & strSubject & vbCrLf & "Date: " & DateTime.UtcNow.ToString("r") & vbCrLf & "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/related; type=""text/html""; boundary=""" & mstrBoundary & """" & vbCrLf & vbCrLf & mstrBody & "--" & mstrBoundary & "--" & vbCrLf))
        End Function
    End Class

End Namespace
