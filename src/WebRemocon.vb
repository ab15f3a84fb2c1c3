Imports System.Net
Imports System.Threading
Imports System.IO
Imports System.Text
Imports System.Web

''' <summary>
''' Serves files under a web root through HttpListener and answers a few "WI_" endpoint names, most
''' of them only for local or private addresses. Web_Start posts the first asynchronous accept,
''' OnRequested re-posts itself on each request, and requestStop aborts the listener to end that
''' chain.
''' </summary>
Public Class WebRemocon
    ''' <summary>
    ''' Set true by Web_Start and false by requestStop. OnRequested does not read it and relies on
    ''' the listener's IsListening instead.
    ''' </summary>
    Public _isWebStart As Boolean = False
    Private _listener As HttpListener = Nothing
    Private _wwwroot As String = ""
    Private _wwwport As Integer = 0
    ''' <summary>
    ''' Used as the Content-Type whenever get_mimetype finds no match. When non-empty, it also keeps
    ''' the built-in extension list in OnRequested from ever being consulted.
    ''' </summary>
    Public _MIME_TYPE_DEFAULT As String = ""
    ''' <summary>
    ''' Each entry is "extension:type", with the extension written without its dot, for example
    ''' "m3u8:application/x-mpegURL". Entries that do not split into exactly two parts on ':' are
    ''' ignored, and the first matching entry wins.
    ''' </summary>
    Public _MIME_TYPE() As String
    ''' <summary>
    ''' A value of 1 sends text pages through a StreamWriter with WriteLine, which adds a trailing
    ''' line break. Any other value writes the UTF-8 bytes directly and retries once on failure.
    ''' </summary>
    Public html_publish_method As Integer = 1
    ''' <summary>
    ''' Together with Accessed_last_ut, this is a count for the current Unix second. OnRequested
    ''' resets it to 0 whenever a request arrives in a new second.
    ''' </summary>
    Private Accessed_thisSec As Integer = 0
    Private Accessed_last_ut As Integer = 0
    Private volume_reset_last As Integer = 0
    'web server用
    'カレントディレクトリの指定しがいあり
    Public Sub New(wwwroot As String, wwwport As Integer)
        MyBase.New()
        _wwwroot = wwwroot '"./www"
        _wwwport = wwwport 'port番号

    End Sub
    ''' <summary>
    ''' Returns the configured type for the text after the last '.', or "" when there is no dot,
    ''' nothing follows it, the table is Nothing or no entry matches. Example: "/js/app.js" gives
    ''' ext "js", which matches an entry "js:text/javascript". The comparison is case-sensitive, so
    ''' "/A.JS" does not match a "js" entry.
    ''' </summary>
    Private Function get_mimetype(url As String) As String
        Dim r As String = ""
        Dim wk As Integer
        Dim wk1 As Integer
        wk = url.LastIndexOf(".")
        If wk >= 0 Then
            Dim ext As String
            ext = url.Substring(wk)
            ' Substring(wk) runs to the end of the string, so the length test holds and the real
            ' requirement is at least one character after the dot.
            If (url.Length - wk) = ext.Length And ext.Length > 1 Then
                ext = ext.Substring(1) '.は不要なので除去
                If Not _MIME_TYPE Is Nothing Then
                    For wk1 = 0 To _MIME_TYPE.Length - 1
                        Dim a() As String = _MIME_TYPE(wk1).Split(":")
                        If Not a Is Nothing Then
                            If a.Length = 2 Then
                                If ext = a(0) Then
                                    r = a(1)
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return r
    End Function

    ''' <summary>
    ''' Resolves both the web root and the requested path to absolute form and accepts the path only
    ''' if it lies under the root. The separator appended to the root stops "C:\www2\x" from
    ''' matching a root of "C:\www". Example: root "C:\www" and request "/../a.txt" map to
    ''' "C:\www\..\a.txt", which resolves to "C:\a.txt" and is rejected. An empty root falls back to
    ''' "\", the root of the current drive. Any resolution error returns False, so the request is
    ''' answered as not found.
    ''' </summary>
    Private Function IsUnderWwwroot(filePath As String) As Boolean
        Try
            Dim baseDir As String = Path.GetFullPath(If(_wwwroot.Length > 0, _wwwroot, "\")).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullPath As String = Path.GetFullPath(filePath)
            Return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' If ERROR.html exists in the web root, it is used as a template with its title and message
    ''' placeholders filled and the reload slot emptied. Otherwise a minimal UTF-8 page is built.
    ''' title and body are inserted as given, so callers pass ready HTML. The caller sends the
    ''' result without changing the status code.
    ''' </summary>
    Public Function ERROR_PAGE(title As String, body As String, Optional a As Integer = 0) As String
        'エラー用
        Dim s As String = ""
        If file_exist(_wwwroot & "\" & "ERROR.html") = 1 Then
            s = ReadAllTexts(_wwwroot & "\" & "ERROR.html", "UTF-8")
            s = s.Replace("%ERRORTITLE%", title)
            s = s.Replace("%ERRORMESSAGE%", body)
            s = s.Replace("%ERRORRELOAD%", "")
        Else
            s = s & "<!doctype html>" & vbCrLf
            s = s & "<html>" & vbCrLf
            s = s & "<head>" & vbCrLf
            s = s & "<title>" & title & "</title>" & vbCrLf
            s = s & "<meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"" />" & vbCrLf
            s = s & "</head>" & vbCrLf
            s = s & "<body>" & vbCrLf
            s = s & body & vbCrLf
            s = s & "<br><br>" & vbCrLf
            s = s & "</body>" & vbCrLf
            s = s & "</html>" & vbCrLf
        End If

        Return s
    End Function

    ''' <summary>
    ''' Aborting the listener makes the pending BeginGetContext callback fire. OnRequested then
    ''' finds IsListening False or fails in EndGetContext, which ends the accept chain. If Web_Start
    ''' never created the listener, the failure is only logged.
    ''' </summary>
    Public Sub requestStop()
        _isWebStart = False
        Try
            _listener.Abort()
        Catch ex As Exception
            log1write(ex.Message)
        End Try
    End Sub
    Public Sub Web_Start()
        If _wwwport = 0 Then
            log1write("【エラー】HTTPサーバーの起動に失敗しました。" & vbCrLf & "httpポートを指定してこのアプリを再起動してください")
            MsgBox("【エラー】HTTPサーバーの起動に失敗しました。" & vbCrLf & "httpポートを指定してこのアプリを再起動してください")
            Return
        End If
        Try
            _isWebStart = True
            Dim link As String = "http://+:" & _wwwport & "/"
            _listener = New HttpListener()
            _listener.Prefixes.Add(link)

            ' Only one accept is posted here. Each OnRequested call posts the next one, so the
            ' server keeps accepting only while that chain is unbroken.
            _listener.Start()

            ' 最初のリクエストは先に始めるよう非同期で受信
            _listener.BeginGetContext(AddressOf OnRequested, _listener)
        Catch ex As Exception
            log1write("【エラー】HTTPサーバの開始に失敗しました。web.batを管理者権限で実行してから再起動してください" & vbCrLf & ex.Message)
            MsgBox("【エラー】HTTPサーバの開始に失敗しました。" & vbCrLf & "web.batを管理者権限で実行してから再起動してください" & vbCrLf & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Handles one request on a thread-pool thread. It first re-posts BeginGetContext so the next
    ''' request can be accepted while this one is processed. It then ends this accept, picks a
    ''' Content-Type and maps the URL to a file under the web root. Finally it answers a WI_
    ''' endpoint, sends htm/html/json as UTF-8 text, or sends any other file as raw bytes; missing
    ''' files get ERROR_PAGE. wk0 collects step markers so the outermost catch can log how far
    ''' processing got.
    ''' </summary>
    Public Sub OnRequested(result As IAsyncResult)
        Dim wk0 As String = "Start:"
        Try
            '  リッスンを開始した際に渡されたリスナーを取得
            Dim requestListener As HttpListener = result.AsyncState

            '  別のスレッドで新しいリクエストを処理するため、非同期で次のリクエストをリッスン
            '  非同期で動作させないとコンテキストがとれる状態になるまで停止
            '  リスナーをスレッドに持っていくと次の入力を非同期で受付
            '  処理を行っている間に接続は切れない模様
            requestListener.BeginGetContext(AddressOf OnRequested, requestListener)
            wk0 &= "A:"
            ' After requestStop the listener is no longer listening, and returning here skips
            ' EndGetContext for the aborted accept.
            If requestListener.IsListening = False Then
                log1write("listening finished.")
                Return
            End If
            Dim encoding As String = ""

            '  リクエストを処理
            Dim listenerContext As HttpListenerContext = requestListener.EndGetContext(result)

            wk0 &= "B:"
            Dim url As String = listenerContext.Request.RawUrl
            Dim ext As String = Path.GetExtension(url)
            Dim request As HttpListenerRequest = Nothing
            Dim response As HttpListenerResponse = Nothing

            Dim readFile As StreamReader = Nothing
            Dim writeStream As StreamWriter = Nothing
            Dim now_ut As Integer = time2unix(Now) '現在の秒数

            ' The first request of a new second records that second and resets the count.
            If Accessed_last_ut <> now_ut Then
                Accessed_last_ut = now_ut
                Accessed_thisSec = 0
            End If

            wk0 &= "C:"
            Try
                request = listenerContext.Request
                response = listenerContext.Response

                ' Lets pages served from any origin read these responses from script.
                response.AppendHeader("Access-Control-Allow-Origin", "*")
                Dim contentType As String = get_mimetype(request.Url.LocalPath)

                Dim file_ext As String = Path.GetExtension(request.Url.LocalPath).ToLower

                ' Priority runs from the configured table, to the configured default, to the
                ' built-in list below keyed on the lowercased extension. An empty extension, as
                ' for "/" or "/dir/", is treated as HTML.
                If contentType.Length > 0 Then
                ElseIf _MIME_TYPE_DEFAULT.Length > 0 Then
                    contentType = _MIME_TYPE_DEFAULT
                End If

                If contentType.Length = 0 Then
                    Select Case file_ext
                        Case "", ".html", ".htm"
                            contentType = "text/html"
                        Case ".js"
                            contentType = "text/javascript"
                        Case ".css"
                            contentType = "text/css"
                        Case ".m3u8", ".m3u"
                            contentType = "application/x-mpegURL" 'HLS
                        Case ".json"
                            contentType = "application/json"
                        Case ".png"
                            contentType = "image/png"
                        Case ".jpg"
                            contentType = "image/jpg"
                        Case ".gif"
                            contentType = "image/gif"
                        Case ".ico"
                            contentType = "image/x-icon"
                        Case ".vtt"
                            contentType = "text/vtt"
                        Case Else
                            contentType = "text/plain"
                    End Select
                End If

                If contentType.Length > 0 Then
                    response.ContentType = contentType
                End If

                ' LocalPath is already URL-decoded. Its slashes become backslashes, and it is
                ' appended to the web root. A path ending in a backslash gets index.html, so "/"
                ' maps to root & "\index.html". Containment is checked later by IsUnderWwwroot,
                ' not here.
                Dim accessed_file_path As String = _wwwroot & request.Url.LocalPath.Replace("/", "\")
                Dim acirc As Integer = accessed_file_path.LastIndexOf("\")
                If acirc >= 0 And acirc + 1 = accessed_file_path.Length Then
                    accessed_file_path = accessed_file_path & "index.html"
                End If
                Dim ContentType_str As String = ""
                If Not response.ContentType Is Nothing Then
                    If response.ContentType.Length > 0 Then
                        ContentType_str = "(" & response.ContentType & ")"
                    End If
                End If
                Dim AcceptedURL As String = request.Url.LocalPath
                Dim RemoteIP As String = If(request.RemoteEndPoint.Address.ToString(), "")
                log1write(AcceptedURL & request.Url.Query & "へのリクエストがありました。" & ContentType_str & "[" & RemoteIP & "]")
                ' Taken from the mapped path, so a directory request resolved to index.html goes
                ' through the text branch.
                Dim AcceptedExt As String = System.IO.Path.GetExtension(accessed_file_path).ToLower()

                ' IndexOf matches both ".htm" and ".html". Every other extension goes to the byte
                ' branch in the Else.
                If AcceptedExt.IndexOf(".htm") >= 0 Or AcceptedExt = ".json" Then
                    ' ParseQueryString decodes the value and stops at the next '&'.
                    Dim temp As String = HttpUtility.ParseQueryString(request.Url.Query)("temp")
                    If temp Is Nothing Then temp = ""
                    If AcceptedURL.IndexOf("WI_GET_HTML") >= 0 And request.Url.Query.IndexOf("temp=") >= 0 Then
                        'requst.Url.Query の場合へんな文字があるとSubtring(n)でエラーになりurlの取得に失敗する
                        temp = (request.Url.Query & " ").Substring(request.Url.Query.IndexOf("temp=") + 5).Trim
                    End If
                    Dim whatAreYou_temp As String = ""
                    Dim WI_temp As String = ""
                    Dim WI_NOT_DISPOSE As Integer = 0
                    '最初に[WI_]判定
                    If AcceptedURL.IndexOf("/WI_") >= 0 Then
                        whatAreYou_temp = "WI_" & instr_pickup_para(AcceptedURL, "/WI_", ".", 0)

                        Select Case whatAreYou_temp '関数の名前
                            Case "WI_SHOW_LOG"
                                If IsLocalIP(RemoteIP) = 1 Then WI_temp = WI_SHOW_LOG() Else WI_temp = "failed"
                                ' Setting the flag sends WI_temp as the body even when it is
                                ' empty, so no file lookup or error page follows.
                                WI_NOT_DISPOSE = 1
                            Case "WI_TVT_GET_NICO_COMMENTS"
                                If IsLocalIP(RemoteIP) = 1 Then WI_temp = WI_TVT_GET_NICO_COMMENTS(temp) Else WI_temp = "failed"
                                WI_NOT_DISPOSE = 1
                                ' Recorded whether or not the address check passed.
                                WebView21_last_access = now_ut
                            Case "WI_TVT_POST_CHAT"
                                If IsLocalIP(RemoteIP) = 1 Then WI_temp = WI_TVT_POST_CHAT(temp) Else WI_temp = "failed"
                                WI_NOT_DISPOSE = 1
                                WebView21_last_access = now_ut
                            Case "WI_GET_HTML"
                                If IsLocalIP(RemoteIP) = 1 Then
                                    ' The URL fetched is the configured getchannels_URL, not temp;
                                    ' temp only has to contain "/getchannels" after its first
                                    ' character. Otherwise a local caller gets an empty body.
                                    If temp.IndexOf("/getchannels") > 0 And getchannels_URL.Length > 0 Then
                                        WI_temp = get_html_by_HttpWebRequest(getchannels_URL, "UTF-8", UserAgent_auto)
                                    End If
                                Else
                                    WI_temp = "failed"
                                End If
                                WI_NOT_DISPOSE = 1
                            Case Else
                        End Select
                    End If

                    Dim allpagedata2 As String = ""
                    If WI_temp.Length > 0 Or WI_NOT_DISPOSE = 1 Then
                        allpagedata2 = WI_temp
                    Else
                        Dim allpagedata As String
                        allpagedata = ""
                        ' An existing but empty file is treated like a missing one and gets the
                        ' error page.
                        If IsUnderWwwroot(accessed_file_path) AndAlso IO.File.Exists(accessed_file_path) Then
                            allpagedata = ReadAllTexts(accessed_file_path, "UTF-8")
                            If allpagedata Is Nothing Then allpagedata = ""
                        End If
                        If allpagedata.Length > 0 Then
                            allpagedata2 = allpagedata
                        Else
                            allpagedata2 = ERROR_PAGE("bad request", "ページが見つかりません")
                            log1write("【エラー】OnRequested: " & accessed_file_path & "が見つかりませんでした")
                        End If
                    End If

                    If html_publish_method = 1 Then
                        Try
                            ' Closing the writer also closes the response output stream; the
                            ' response itself is closed further down.
                            Dim writeStream1 As StreamWriter = New StreamWriter(response.OutputStream, System.Text.Encoding.GetEncoding("UTF-8"))
                            writeStream1.WriteLine(allpagedata2)
                            writeStream1.Flush()
                            writeStream1.Close()
                        Catch ex As Exception
                            log1write("OnRequested:HTML出力に失敗しました(StreamWriter)" & AcceptedURL & " data.Length=" & allpagedata2.Length & " " & ex.Message)
                        End Try

                    Else
                        Dim body As Byte() = Nothing
                        'getをpostにして文字コードshift-JISの場合
                        Select Case encoding.ToLower
                            Case "shift_jis", "sjis" 'translate(ものによっては文字コード変更）
                                allpagedata2 = allpagedata2.Replace("charset=Shift_JIS", "charset=UTF-8")
                            Case Else
                        End Select

                        ' The bytes carry no byte-order mark. On a failed write, the same buffer
                        ' is written once more after a 50 ms pause.
                        body = System.Text.Encoding.UTF8.GetBytes(allpagedata2)
                        Try
                            response.OutputStream.Write(body, 0, body.Length)
                        Catch ex As Exception
                            log1write("OnRequested:HTML出力に失敗しました。" & AcceptedURL & " " & ex.Message)
                            Thread.Sleep(50)
                            Try
                                response.OutputStream.Write(body, 0, body.Length)
                                log1write("【リトライ】HTML再出力に成功しました")
                            Catch ex2 As Exception
                                log1write("【エラー】OnRequested:HTML再出力に失敗しました。" & ex2.Message)
                            End Try
                        End Try
                    End If

                Else
                    ' The whole file is read into memory and written in one call. The same
                    ' containment check as the text branch applies, and a failed write is retried
                    ' once after 50 ms.
                    If IsUnderWwwroot(accessed_file_path) AndAlso IO.File.Exists(accessed_file_path) Then
                        Dim bin As Byte() = ReadAllBytes(accessed_file_path)
                        Try
                            response.OutputStream.Write(bin, 0, bin.Length)
                        Catch ex As Exception
                            log1write("OnRequested:" & accessed_file_path & "のバイトデータ送信に失敗しました。" & ex.Message)
                            Thread.Sleep(50)
                            Try
                                response.OutputStream.Write(bin, 0, bin.Length)
                                log1write("【リトライ】" & accessed_file_path & "のバイトデータ再送信に成功しました")
                            Catch ex2 As Exception
                                log1write("【エラー】OnRequested:" & accessed_file_path & "のバイトデータ再送信に失敗しました。" & ex2.Message)
                            End Try
                        End Try
                    Else
                        'なければエラーをbodyにセット
                        Dim body As Byte() = System.Text.Encoding.UTF8.GetBytes(ERROR_PAGE("bad request", "ページが見つかりません"))
                        Try
                            response.OutputStream.Write(body, 0, body.Length)
                        Catch ex As Exception
                            log1write("OnRequested:HTML出力に失敗しました[2]。" & ex.Message)
                        End Try
                        log1write(accessed_file_path & "が見つかりませんでした")
                    End If


                End If

                '  開いたレスポンスを閉じる
                Try
                    ' Close is called here and again in Finally, on the same response reached two
                    ' ways. Each call is wrapped, so a repeated failure is only logged.
                    response.Close()
                Catch ex As Exception
                    log1write("OnRequested: HttpListenerResponse.Closeエラー。" & ex.Message)
                End Try
                Try
                    listenerContext.Response.Close()
                Catch ex As Exception
                    log1write("OnRequested: HttpListenerContext.Response.Closeエラー。" & ex.Message)
                End Try
            Catch httpEx As HttpListenerException
                log1write("OnRequest: httpExエラー：" & httpEx.Message)
                log1write("OnRequest: httpExエラー：" & httpEx.StackTrace)
                '  HttpListenerが閉じられた時などに発生する

            Finally
                '  レスポンスを適切に閉じる
                Try
                    If Not writeStream Is Nothing Then writeStream.Close()
                Catch ex As Exception
                    log1write("OnRequest: StreamWriter.Closeエラー[B]：" & ex.Message)
                End Try
                Try
                    If Not readFile Is Nothing Then readFile.Close()
                Catch ex As Exception
                    log1write("OnRequest: StreamReader.Closeエラー[C]：" & ex.Message)
                End Try
                If Not response Is Nothing Then
                    Try
                        response.Close()
                    Catch ex As Exception
                        log1write("OnRequest: HttpListenerResponse.Closeエラー[D]：" & ex.Message)
                    End Try
                End If
                If Not listenerContext Is Nothing Then
                    Try
                        listenerContext.Response.Close()
                    Catch ex As Exception
                        log1write("OnRequest: HttpListenerContext.Closeエラー[E]：" & ex.Message)
                    End Try
                End If
            End Try
        Catch ex As Exception
            ' wk0 shows the markers reached before the failure. For example, "Start:A:" means it
            ' failed at EndGetContext or before marker B.
            log1write("OnRequest: エラー[A]：[" & wk0 & "] " & ex.Message)
        End Try

    End Sub

    Public Function IsLocalIP(ByVal domainstr As String) As Integer
        'localであれば1をかえす
        Dim Flag As Integer = 0 'エラーフラグ
        Dim RetValue As Integer = 0
        Dim wk As Integer = 0
        If domainstr.Length > 0 Then
            'IPv6のループバックとIPv4射影アドレスはIPv4として判定
            Dim ip As IPAddress = Nothing
            If IPAddress.TryParse(domainstr, ip) AndAlso ip.AddressFamily = Sockets.AddressFamily.InterNetworkV6 Then
                If ip.IsIPv4MappedToIPv6 Then domainstr = ip.MapToIPv4().ToString()
                If ip.Equals(IPAddress.IPv6Loopback) Then domainstr = "127.0.0.1"
            End If
            '20220114 ポート番号に対応
            Dim a() As String = domainstr.Split(":")
            domainstr = a(0)
            Dim b() As String = domainstr.Split(".")
            If b.Length = 4 Then
                For wk = 0 To 3
                    ' IsNumeric only requires each part to be a number; ranges are checked only
                    ' for the first two parts below.
                    If IsNumeric(b(wk)) = False Then
                        Flag = 1
                        Exit For
                    End If
                Next
                If Flag = 0 Then
                    Select Case b(0)
                        Case "10"
                            'IPv4プライベートアドレス 10.0.0.0～10.255.255.255 (10.0.0.0/8)
                        Case "127"
                            'ローカルループバック 127.0.0.0～127.255.255.255 (127.0.0.0/8)
                            If b(1) <> "0" Or b(2) <> "0" Or b(3) <> "1" Then Flag = 1 '127.0.0.1 でなければエラー
                        Case "172"
                            'IPv4プライベートアドレス 172.16.0.0～172.31.255.255 (172.16.0.0/12)
                            If Val(b(1)) < 16 Or Val(b(1)) > 31 Then Flag = 1
                        Case "192"
                            'IPv4プライベートアドレス 192.168.0.0～192.168.255.255 (192.168.0.0/16)
                            If b(1) <> "168" Then Flag = 1
                        Case Else
                            Flag = 1 'IPv4 ローカルIPでない
                    End Select
                End If
            Else
                ' Appending "/" anchors the match to the end of the name, and IndexOf > 0 requires
                ' at least one character before the suffix.
                If ((domainstr & "/").IndexOf(".2ch.net/") > 0 Or (domainstr & "/").IndexOf(".5ch.net/") > 0) Then
                Else
                    Flag = 1
                End If
            End If
        Else
            Flag = 1
        End If
        If Flag = 0 Then RetValue = 1
        Return RetValue
    End Function
    ''' <summary>
    ''' Returns the whole current log text unchanged; OnRequested calls it only for local addresses.
    ''' </summary>
    Public Function WI_SHOW_LOG() As String
        Return log1
    End Function

    ''' <summary>
    ''' temp has the form "channel[,resid[,sno[,eol]]]". The channel is a number, "jk" plus a
    ''' number, "sid" plus a service id, or "fsid" plus a value decoded by fsid2jknum; anything
    ''' yielding less than 1 returns "". resid defaults to 0 and sno to 1. The result is returned
    ''' only if it contains a &lt;chat element. An eol of "cr", "lf" or "crlf" adds that break after
    ''' each &lt;/chat&gt;, and the final Trim removes the one after the last element. Example:
    ''' "jk1,0,1,lf".
    ''' </summary>
    Public Function WI_TVT_GET_NICO_COMMENTS(temp As String) As String
        Dim r As String = ""
        Dim chnum As Integer = 0
        Dim wk() As String = temp.Split(",")
        Dim resid As Integer = 0
        Dim sno As Integer = 0
        Dim wk1 As String

        wk(0) = wk(0).Trim
        If wk(0).IndexOf("jk") = 0 Then
            wk(0) = wk(0).Replace("jk", "").Trim
            chnum = Val(wk(0))
        ElseIf wk(0).IndexOf("sid") = 0 Then
            Dim sidwk As Integer = Val(wk(0).Replace("sid", ""))
            chnum = Val(SidToJk(sidwk, 0).Replace("jk", ""))
        ElseIf wk(0).IndexOf("fsid") = 0 Then
            chnum = fsid2jknum(wk(0).Replace("fsid", ""))
        Else
            chnum = Val(wk(0))
        End If
        If wk.Length >= 2 Then
            resid = Val(wk(1).Trim)
        End If
        If wk.Length >= 3 Then
            sno = Val(wk(2).Trim)
        Else
            sno = 1
        End If
        If chnum >= 1 Then
            Dim str As String = websocket_comments_get(chnum, resid, sno)
            If str.IndexOf("<chat") >= 0 Then
                If wk.Length >= 4 Then
                    wk1 = wk(3).Trim.ToLower
                    Select Case wk1
                        Case "cr"
                            str = str.Replace("</chat>", "</chat>" & vbCr)
                        Case "lf"
                            str = str.Replace("</chat>", "</chat>" & vbLf)
                        Case "crlf"
                            str = str.Replace("</chat>", "</chat>" & vbCrLf)
                        Case Else
                    End Select
                End If
                r = str.Trim
            End If
        End If
        Return r
    End Function

    ''' <summary>
    ''' Stores the text in the shared NicoPostComment and returns "", which OnRequested sends as an
    ''' empty body. A second call before the value is consumed overwrites the first.
    ''' </summary>
    Public Function WI_TVT_POST_CHAT(temp As String) As String
        ' Timer1_Tick posts it through the open page.
        NicoPostComment = temp
        Return ""

    End Function
    ''' <summary>
    ''' Parses the whole value as Long and keeps its low 16 bits as the service id, then strips "jk"
    ''' from SidToJk's result. For example, 327891 = 5 × 65536 + 211 gives sid 211. A parse failure
    ''' is logged and returns 0, which makes the caller return "".
    ''' </summary>
    Private Function fsid2jknum(fsid_str As String) As Integer
        Dim r As Integer = 0
        Try
            Dim wk As Long = Long.Parse(fsid_str)
            Dim wk1 As String = SidToJk(CInt(wk Mod 65536), 0)
            r = Val(wk1.Replace("jk", ""))
        Catch ex As Exception
            log1write("【エラー】fsid" & fsid_str & "のlongへの変換に失敗しました")

        End Try
        Return r
    End Function
    ''' <summary>
    ''' A call with a channel other than NicoChannel only switches channel (shared channel numbers
    ''' and the live URL) and returns "". Later calls for the same channel return new comments as
    ''' &lt;chat&gt; elements. Under NicoComments_lock it scans from NicoLastIndex + 1, takes only
    ''' entries whose utime is at most 10 seconds old, and moves NicoLastIndex to the last one
    ''' taken, so each taken comment is sent once.
    ''' </summary>
    Public Function websocket_comments_get(jknum As Integer, resID As Integer, NotReturnSameComment As Integer) As String
        Dim ret As String = ""
        Dim Now_cstr As Date = Now
        If jknum <> NicoChannel Then
            'チャンネル変更時
            NicoChannel = jknum
            log1write("■接続 jk" & NicoChannel.ToString & " に接続します")
            NicoComments_JK = jknum
            'ライブのURL代入
            WebView21_URL = get_jk_url(jknum, 0)
        Else
            'チャンネル変更でない時
            Dim old_jk_sub As String = "N_jk" & NicoChannel.ToString & "_" & Now_cstr.ToString("yyMMdd")
            Dim Copy_Start_time As Integer = (time2unix(Now) - 10)
            SyncLock NicoComments_lock
            If NicoComments Is Nothing = False Then
                Dim mwk1 As Integer = NicoLastIndex + 1
                If NicoComments.Length > mwk1 Then
                    Try
                        For mwk As Integer = mwk1 To NicoComments.Length - 1
                            ' Older entries are skipped without moving NicoLastIndex past them.
                            If NicoComments(mwk).utime >= Copy_Start_time Then

                                Dim vpos As String = "0"
                                If NicoOpenTime > 0 Then
                                    ' vpos is the comment's whole seconds since NicoOpenTime minus
                                    ' 1, followed by two centisecond digits from the current
                                    ' clock, not from the comment. Example: utime 1000,
                                    ' NicoOpenTime 900 and Millisecond 456 give 45, so vpos is
                                    ' "9945". Millisecond 5 gives "0", padded to "00", so vpos is
                                    ' "9900".
                                    Dim centiseconds As String = Int(Now_cstr.Millisecond / 10).ToString
                                    If centiseconds.Length >= 3 Then
                                        centiseconds = centiseconds.Substring(0, 2)
                                    ElseIf centiseconds.Length = 1 Then
                                        centiseconds = "0" & centiseconds
                                    End If
                                    vpos = (NicoComments(mwk).utime - NicoOpenTime - 1).ToString & centiseconds
                                Else
                                    log1write("【エラー】【ニコ生】動画の開始日時が不明です")
                                End If
                                'anonymity=1 匿名(基本)
                                'anonymity=0 名前付き(主に大百科などで使われている)
                                ret &= "<chat thread=""" & old_jk_sub & """ no=""" & NicoComments(mwk).Num.ToString & """ vpos=""" & vpos & """ date=""" & NicoComments(mwk).utime.ToString & """ mail=""184"" user_id=""N" & NicoComments(mwk).Num.ToString & """ anonymity=""1"">" & NicoComments(mwk).comment & "</chat>"
                                NicoLastIndex = mwk
                            End If
                        Next
                    Catch ex As Exception
                        log1write("【エラー】ログ収集中にエラーが発生しました。" & ex.Message)
                        ' On an error the collected text is dropped, but NicoLastIndex keeps any
                        ' advance already made.
                        ret = ""
                    End Try

                End If

            End If
            End SyncLock

        End If

        Return ret
    End Function


End Class
