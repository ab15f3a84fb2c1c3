' Stand-in for the niconico sites (live, live2, ch and com.nicovideo.jp), useragent.example,
' ch-sid.example and the getchannels service, which are other people's servers. It answers over
' plain HTTP (socat puts TLS in front of it) from data.txt beside it and the comments posted
' to it while it runs. With --logged-in the live pages hold the comment form.
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Main loads the tab-separated rows of data.txt into data, skipping blank and # lines, and also
''' turns each "live" row into a Live object inserted at the front, so later lines come first in
''' lives. It registers the code-pages provider first so that the Shift_JIS reply for ch_sid.txt can
''' be encoded. Each request is answered on a pool thread by Answer, which picks a reply by host and
''' path. A request that matches no route, or whose handler throws before it sets a body, gets 404
''' "not found". Comments posted to a watch page are kept only in memory, per live and under a lock,
''' and WatchPage shows them.
''' </summary>
Module Program
    Private Class Live
        Public Id As String
        Public Provider As String
        Public Status As String
        Public Title As String
        Public ReadOnly Comments As New List(Of String)
    End Class

    Private ReadOnly data As New List(Of String())
    Private ReadOnly lives As New List(Of Live)
    Private ReadOnly openTime As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
    Private loggedIn As Boolean

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        loggedIn = args.Contains("--logged-in")
        Dim port As String = If(args.Contains("--port"), args(Array.IndexOf(args, "--port") + 1), "80")
        For Each line As String In File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "data.txt"))
            If line.Length = 0 OrElse line.StartsWith("#") Then Continue For
            Dim cols As String() = line.Split(ControlChars.Tab)
            data.Add(cols)
            If cols(0) = "live" Then lives.Insert(0, New Live With {.Id = cols(1), .Provider = cols(2), .Status = cols(3), .Title = cols(4)})
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://+:" & port & "/")
        listener.Start()
        Console.WriteLine("nicovideo stand-in on port " & port & If(loggedIn, ", logged in", ""))
        While True
            Dim ctx As HttpListenerContext = listener.GetContext()
            Task.Run(Sub() Answer(ctx))
        End While
    End Sub

    Private Function Rows(kind As String) As IEnumerable(Of String())
        Return data.Where(Function(r) r(0) = kind)
    End Function

    Private Sub Answer(ctx As HttpListenerContext)
        Dim req As HttpListenerRequest = ctx.Request
        Dim host As String = req.Url.Host
        Dim p As String = req.Url.AbsolutePath
        Dim body As String = Nothing
        Dim enc As Encoding = Encoding.UTF8
        Try
            If host = "useragent.example" AndAlso p = "/useragent_firefox.txt" Then
                body = Rows("useragent").First()(1)
            ElseIf host = "ch-sid.example" AndAlso p = "/tools/ch_sid.txt" Then
                body = String.Concat(Rows("chsid").Select(Function(r) String.Join(ControlChars.Tab, r.Skip(1)) & vbCrLf))
                enc = Encoding.GetEncoding("shift_jis")
            ElseIf host = "jikkyo.tsukumijima.net" AndAlso p = "/namami/api/v2_app/getchannels" Then
                body = "{""channels"":[" & String.Join(",", Rows("channel").Concat(Rows("community")).Select(Function(r) "{""id"":""" & r(2) & """,""name"":""" & Json(r(3)) & """,""provider"":""" & r(1) & """}")) & "]}"
            ElseIf host = "live.nicovideo.jp" AndAlso p = "/search" Then
                body = Search(If(req.QueryString("keyword"), ""))
            ElseIf (host = "live.nicovideo.jp" OrElse host = "live2.nicovideo.jp") AndAlso p.StartsWith("/watch/") Then
                Dim live As Live = lives.FirstOrDefault(Function(l) l.Id = p.Substring(7))
                If live IsNot Nothing Then
                    If req.HttpMethod = "POST" Then
                        Dim form As String = New StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd()
                        Dim text As String = form.Split("&"c).Where(Function(f) f.StartsWith("comment=")).Select(Function(f) WebUtility.UrlDecode(f.Substring(8))).FirstOrDefault()
                        If Not String.IsNullOrEmpty(text) Then SyncLock live.Comments : live.Comments.Add(text) : End SyncLock
                    End If
                    body = WatchPage(live)
                End If
            ElseIf host = "ch.nicovideo.jp" Then
                Dim ch As String() = Rows("channel").FirstOrDefault(Function(r) "/" & r(1) = p)
                If ch IsNot Nothing Then body = "<html><head><title>" & ch(3) & "</title></head><body><a href=""https://ch.nicovideo.jp/" & ch(2) & """>ニコニコ実況 " & ch(3) & "</a></body></html>"
                ch = Rows("channel").FirstOrDefault(Function(r) "/" & r(2) = p)
                If ch IsNot Nothing Then body = JkPage(ch)
            ElseIf host = "com.nicovideo.jp" AndAlso p.StartsWith("/api/v1/communities/") AndAlso p.EndsWith("/lives.json") Then
                Dim co As String = "co" & p.Split("/"c)(4)
                Dim items As IEnumerable(Of Live) = lives.Where(Function(l) l.Provider = co).Skip(Val(req.QueryString("offset"))).Take(Val(If(req.QueryString("limit"), "30")))
                body = "{""meta"":{""status"":200},""data"":{""lives"":[" & String.Join(",", items.Select(Function(l) "{""id"":""" & l.Id & """,""title"":""" & Json(l.Title) & """,""status"":""" & If(l.Status = "onair", "ON_AIR", "ENDED") & """,""watch_url"":""" & Json("https://live.nicovideo.jp/watch/" & l.Id) & """}")) & "]}}"
            End If
        Catch ex As Exception
            Console.WriteLine(ex)
        End Try
        If body Is Nothing Then
            ctx.Response.StatusCode = 404
            body = "not found"
        End If
        Dim bytes As Byte() = enc.GetBytes(body)
        ctx.Response.ContentType = If(p.EndsWith(".json") OrElse p.EndsWith("getchannels"), "application/json", "text/html") & "; charset=" & enc.WebName
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    Private Function Json(s As String) As String
        Return s.Replace("\", "\\").Replace("""", "\""").Replace("/", "\/")
    End Function

    Private Function HtmlEncode(s As String) As String
        Return WebUtility.HtmlEncode(s)
    End Function

    ''' <summary>A program card for each on-air live whose title holds every word of the keyword, newest first.</summary>
    Private Function Search(keyword As String) As String
        Dim words As String() = keyword.Replace("　", " ").Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        Dim sb As New StringBuilder("<!DOCTYPE html><html><head><title>" & HtmlEncode(keyword) & "の検索結果 - ニコニコ生放送</title></head><body><main class=""___search-page___s1""><h1>検索結果</h1><ul class=""___program-card-list___s2"">")
        For Each l As Live In lives.Where(Function(x) x.Status = "onair" AndAlso words.All(Function(w) x.Title.Contains(w)))
            Dim link As String = If(l.Provider.StartsWith("ch"), "https://ch.nicovideo.jp/" & l.Provider, "https://com.nicovideo.jp/community/" & l.Provider)
            Dim name As String = If(Rows("channel").Concat(Rows("community")).FirstOrDefault(Function(r) r(1) = l.Provider)?(3), l.Provider)
            sb.Append("<li class=""___program-card___c1""><a href=""https://live.nicovideo.jp/watch/" & l.Id & """ title=""" & HtmlEncode(l.Title) & """>" & HtmlEncode(l.Title) & "</a>")
            sb.Append("<span class=""___status-label-live___c2"">LIVE</span>")
            sb.Append("<a class=""___program-card-provider-name-link___c3"" href=""" & link & """><span class=""___program-card-provider-name-link___c3"">" & HtmlEncode(name) & "</span></a></li>")
        Next
        Return sb.Append("</ul></main></body></html>").ToString()
    End Function

    ''' <summary>A channel's jk page: its lives, each a live-title block.</summary>
    Private Function JkPage(ch As String()) As String
        Dim sb As New StringBuilder("<html><head><title>ニコニコ実況 " & HtmlEncode(ch(3)) & "</title></head><body>")
        For Each l As Live In lives.Where(Function(x) x.Provider = ch(1))
            sb.Append("<h2 class=""live-title""><span class=""" & l.Status & """>" & If(l.Status = "onair", "放送中", "終了") & "</span> ")
            sb.Append("<a href=""https://live.nicovideo.jp/watch/" & l.Id & """>" & HtmlEncode(l.Title) & "</a></h2><p class=""description"">" & HtmlEncode(l.Title) & "</p>")
        Next
        Return sb.Append("</body></html>").ToString()
    End Function

    ''' <summary>The live's page: its title with today's date (Japan time), as each day's thread has, its open time, its newest 20 comments and, when logged in, the comment form.</summary>
    Private Function WatchPage(l As Live) As String
        Dim day As String = DateTimeOffset.UtcNow.ToOffset(TimeSpan.FromHours(9)).ToString("yyyy年M月d日")
        Dim sb As New StringBuilder("<!DOCTYPE html><html><head><title>" & HtmlEncode(l.Title) & " " & day & " - ニコニコ生放送</title></head><body>")
        sb.Append("<script id=""embedded-data"" data-props=""" & HtmlEncode("{""program"":{""nicoliveProgramId"":""" & l.Id & """,""openTime"":" & openTime & ",""status"":""" & l.Status & """}}") & """></script>")
        sb.Append("<div class=""___comment-data-grid___g1"">")
        SyncLock l.Comments
            For n As Integer = Math.Max(1, l.Comments.Count - 19) To l.Comments.Count
                sb.Append("<div class=""___table-row___g2""><span class=""___table-cell___g3 comment-number"">" & n & "</span><span class=""___table-cell___g3 comment-text"">" & HtmlEncode(l.Comments(n - 1)) & "</span></div>")
            Next
        End SyncLock
        sb.Append("</div>")
        If loggedIn Then sb.Append("<form method=""post""><textarea name=""comment"" class=""___comment-text-box___f1""></textarea><button type=""submit"" class=""___submit-button___cg2b2"">コメント</button></form>")
        Return sb.Append("</body></html>").ToString()
    End Function
End Module
