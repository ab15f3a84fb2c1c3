''' <summary>
''' Tests WebRemocon on its own, without Form1, on ports apart from the program's 40025, reading
''' replies through WebClient or a raw socket. One test builds a throwaway html root and checks each
''' file's body and Content-Type by extension, as well as the page for missing files. Another checks
''' that WI_SHOW_LOG.html gives the log only to local clients. IsLocalIP is called directly on an
''' instance that is never started. requestStop runs in Finally, so the port is released even when
''' an assertion fails.
''' </summary>
Public Class WebRemoconTests
    Private Shared Function Fetch(url As String, ByRef contentType As String) As String
        Using wc As New WebClient()
            wc.Encoding = Encoding.UTF8
            Dim body As String = wc.DownloadString(url)
            contentType = wc.ResponseHeaders("Content-Type")
            Return body
        End Using
    End Function

    <Fact>
    Public Sub ServesFilesUnderHtmlWithTheirTypesAndTheErrorPageForMissingOnes()
        Dim root As String = Path.Combine(Path.GetTempPath(), "nst_html_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        File.WriteAllText(Path.Combine(root, "index.html"), "<p>トップ</p>")
        File.WriteAllText(Path.Combine(root, "a.css"), "body{}")
        File.WriteAllBytes(Path.Combine(root, "b.png"), {137, 80, 78, 71})
        Dim w As New WebRemocon(root, 40031)
        w.Web_Start()
        Try
            Dim ct As String = ""
            Assert.Contains("<p>トップ</p>", Fetch("http://127.0.0.1:40031/", ct))
            Assert.Equal("text/html", ct)
            Assert.Contains("body{}", Fetch("http://127.0.0.1:40031/a.css", ct))
            Assert.Equal("text/css", ct)
            Using wc As New WebClient()
                Assert.Equal(New Byte() {137, 80, 78, 71}, wc.DownloadData("http://127.0.0.1:40031/b.png"))
                Assert.Equal("image/png", wc.ResponseHeaders("Content-Type"))
            End Using
            Dim missing As String = Fetch("http://127.0.0.1:40031/none.html", ct)
            Assert.Contains("<title>bad request</title>", missing)
            Assert.Contains("ページが見つかりません", missing)
            ' Once the root holds an ERROR.html, it serves as the template for missing files of
            ' any extension, with %ERRORTITLE% and %ERRORMESSAGE% filled in.
            File.WriteAllText(Path.Combine(root, "ERROR.html"), "E:%ERRORTITLE%/%ERRORMESSAGE%")
            Assert.Contains("E:bad request/ページが見つかりません", Fetch("http://127.0.0.1:40031/none.js", ct))
            Assert.Contains("E:bad request/ページが見つかりません", Fetch("http://127.0.0.1:40031/none.png", ct))
        Finally
            w.requestStop()
        End Try
    End Sub

    <Fact>
    Public Sub ShowLogReturnsTheLogToLocalClientsOnly()
        Dim w As New WebRemocon("", 40032)
        w.Web_Start()
        Try
            log1write("ログ確認用の行")
            Assert.Contains("ログ確認用の行", Fetch("http://127.0.0.1:40032/WI_SHOW_LOG.html", ""))
            ' 127.0.0.2 is not a local address to IsLocalIP.
            Using c As New Sockets.TcpClient(New IPEndPoint(IPAddress.Parse("127.0.0.2"), 0))
                ' A raw HTTP/1.0 request is used because the client had to be bound to a chosen
                ' source address. ReadToEnd relies on the server closing the connection.
                c.Connect("127.0.0.1", 40032)
                Dim ask As Byte() = Encoding.ASCII.GetBytes("GET /WI_SHOW_LOG.html HTTP/1.0" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & vbCrLf)
                c.GetStream().Write(ask, 0, ask.Length)
                Dim reply As String = New StreamReader(c.GetStream(), Encoding.UTF8).ReadToEnd()
                Assert.Contains("failed", reply)
                Assert.DoesNotContain("ログ確認用の行", reply)
            End Using
        Finally
            w.requestStop()
        End Try
    End Sub

    <Fact>
    Public Sub IsLocalIPAcceptsOnlyLoopbackAndPrivateV4()
        Dim w As New WebRemocon("", 0)
        ' A port suffix is ignored, and an IPv4-mapped IPv6 address is judged by its IPv4 part.
        For Each ip As String In {"127.0.0.1", "127.0.0.1:8080", "10.1.2.3", "172.16.0.1", "172.31.255.1", "192.168.0.9", "::1", "::ffff:192.168.0.9"}
            Assert.Equal(1, w.IsLocalIP(ip))
        Next
        For Each ip As String In {"", "127.0.0.2", "172.15.0.1", "172.32.0.1", "192.169.0.1", "8.8.8.8", "::ffff:8.8.8.8", "::2", "a.b.c.d", "localhost"}
            Assert.Equal(0, w.IsLocalIP(ip))
        Next
    End Sub
End Class
