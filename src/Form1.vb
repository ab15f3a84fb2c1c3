' Runs a small window that hosts a WebView2 page, reads numbered comments out of it, posts queued
' comments into it, and is steered through shared module-level state. Timer1_Tick runs on the UI
' thread and does most of the work. It navigates when WebView21_URL changes, shows the waiting
' page after 60 idle seconds, reads the page's outerHTML into WebView21_html, submits any queued
' NicoPostComment and logs fresh comments. A thread started in Form1_Shown parses WebView21_html
' into NicoComments under NicoComments_lock, skipping comment numbers it has already merged. The
' window hides to the tray while no tvtcomment process runs, and its bounds and firstTime flag are
' saved to window_status.txt on exit and restored on load.
Imports System.ComponentModel
Imports System.Net
Imports System.Threading
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Web
Imports System.Text.RegularExpressions
Public Class Form1
    ''' <summary>
    ''' NavigationCompleted releases this and Get_HTML_by_WebView2 waits on it. Starting at count 1
    ''' makes Wait block until one Signal drops the count to 0; the handler's Reset then restores 1
    ''' for the next navigation.
    ''' </summary>
    Private ReadOnly condition As New CountdownEvent(1)

    ''' <summary>
    ''' Holds the Unix second of the previous tick, so the tvtcomment check runs at most once per
    ''' second even when several ticks fall within one second.
    ''' </summary>
    Private timer1_last_utime As Long = 0
    ''' <summary>
    ''' Comma-delimited list of comment numbers already merged, such as ",12,13,"; a number counts
    ''' as known when ",13," occurs in it. It starts as a single comma so the first number also has
    ''' a leading delimiter.
    ''' </summary>
    Private numstrs As String = ","
    Private check_WebView21_status_err As Integer = 0
    ''' <summary>
    ''' Ticks left before check_WebView21_status inspects the page, where -1 means idle;
    ''' check_WebView21_status_err counts consecutive checks that found the page unfinished.
    ''' </summary>
    Private check_WebView21_status_count As Integer = -1
    ''' <summary>
    ''' Client height and page title seen on the previous tick; a change in either restarts the
    ''' status countdown.
    ''' </summary>
    Private WebView21_height_last As Integer = 0
    Private WebView21_title_last As String = ""
    Private _webThread As Thread = Nothing

    ''' <summary>
    ''' StartHttpServer sets this and _webThread, and Form1_FormClosing stops them.
    ''' </summary>
    Private _worker As WebRemocon = Nothing
    ''' <summary>
    ''' Forgets what was gathered from the previous page. The indices, comment array and numstrs are
    ''' reset inside NicoComments_lock, which the collector thread also takes, so numbers from the
    ''' new page are not mistaken for duplicates. Only TextBox2 is emptied; log2 keeps its text.
    ''' </summary>
    Private Sub WebView21_clear()
        SyncLock NicoComments_lock
            NicoLastIndex = -1
            NicoLastIndex_Log = -1
            NicoComments = Nothing
            numstrs = ","
        End SyncLock
        TextBox2.Text = ""

        NicoChannel = 0
        NicoComments_JK = 0
    End Sub
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim t As DateTime = Now
        Dim unixtime As Integer = time2unix(t)
        ' On the first run (firstTime read as 1) the window shrinks one pixel at a time from 76
        ' until the client area is at most 32 high, below the 40 at which check_WebView21_status
        ' pins the comment box. It waits for a non-minimized window and then never runs again,
        ' since firstTime is cleared and saved.
        If firstTime = 1 Then
            If WindowState <> FormWindowState.Minimized Then
                firstTime = 0
                Me.Height = 76
                While ClientSize.Height > 32
                    Me.Height = Me.Height - 1
                End While
            End If
        End If
        check_WebView21_status()

        ' A new WebView21_URL, for example from the test button, is acted on once: the old page's
        ' comments are cleared before navigating so none of them are merged into the new channel.
        If WebView21_URL <> WebView21_URL_last Then
            WebView21_URL_last = WebView21_URL
            WebView21_clear()
            Me.WebView21.CoreWebView2.Navigate(WebView21_URL)
        End If

        ' A WebView21_last_access of 0 means no access is pending, so this fires once per idle
        ' period. For example, last access 1000 and now 1061 gives 61 > 60, so the waiting page is
        ' shown and the stamp returns to 0.
        If ((unixtime - WebView21_last_access) > 60) And WebView21_last_access > 0 Then
            WebView21_last_access = 0
            ' Forgets the live page too, so the next request for the same channel opens it again.
            WebView21_URL = ""
            WebView21_URL_last = ""
            WebView21_clear()
            Me.WebView21.NavigateToString("<html><body>待機中</body><html")
        End If
        ' Starts an asynchronous read; WebView21_html is updated when the script completes,
        ' typically after this tick returns, so the code below uses HTML from an earlier read.
        WebView21_Get_html()
        ' The queue is emptied before posting, so a later tick never posts the same text again,
        ' even when Post_comments finds no comment box.
        If NicoPostComment.Length > 0 Then
            Dim post As String = NicoPostComment
            NicoPostComment = ""
            Post_comments(post)
        End If
        ' Only comments stamped within the last 10 seconds are logged, and NicoLastIndex_Log
        ' advances only past logged ones. With stamps 95 and 100 and checktime 98, the first is
        ' skipped, the index ends on the second, and the skipped one is never revisited.
        Dim checktime As Integer = time2unix(Now) - 10
        If NicoComments IsNot Nothing Then
            ' -1 means nothing logged yet.
            Dim idx As Integer = NicoLastIndex_Log + 1
            If NicoComments.Length > idx Then
                For i As Integer = idx To NicoComments.Length - 1
                    If NicoComments(i).utime >= checktime Then
                        log2write(NicoComments(i).Num & " " + unix2time(NicoComments(i).utime).ToString("H:mm:ss") & " " & NicoComments(i).comment)
                        NicoLastIndex_Log = i
                    End If
                Next
            Else
            End If
        End If
        '2秒ごとにTvtCommentProcess監視
        If unixtime <> timer1_last_utime Then
            ' Runs on even seconds only, so processes are checked about every 2 seconds. A
            ' tvtcomment process counts only when its main window title lacks the error word.
            If Now.Second Mod 2 = 0 Then
                Dim find_flag As Integer = 0
                For Each p As Process In System.Diagnostics.Process.GetProcessesByName("tvtcomment")
                    If ((p.ProcessName.ToLower.IndexOf("tvtcomment") >= 0) And (p.MainWindowTitle.ToLower.IndexOf("エラー") < 0)) Then
                        find_flag = 1
                    End If
                Next
                If find_flag = 1 Then
                    TvtCommentProcess_missing_count = 0
                    If Me.WindowState = FormWindowState.Minimized Then
                        Me.Visible = True
                        Me.WindowState = FormWindowState.Normal
                    End If
                Else
                    TvtCommentProcess_missing_count += 1
                    ' Four consecutive misses, about 8 seconds, hide the window to the tray.
                    ' Normal-state bounds are stored first so F_window_location_write can save
                    ' them, and finding the process again restores the window.
                    If TvtCommentProcess_missing_count >= 4 Then
                        If Me.WindowState = FormWindowState.Normal Then
                            me_top = Me.Top
                            me_left = Me.Left
                            me_width = Me.Width
                            me_height = Me.Height
                        End If
                        Me.Visible = False
                        Me.WindowState = FormWindowState.Minimized
                    End If
                End If
            End If

        End If
        ' Logs reach the text boxes only while the window is open and wider than 1000, as in the
        ' debug layout. log1_shown stays unchanged otherwise, so a pending change appears once the
        ' window is widened.
        If log1 <> log1_shown Then
            If Me.WindowState <> FormWindowState.Minimized And Me.Width > 1000 Then
                log1_shown = log1
                TextBox1.SuspendLayout()
                TextBox1.Text = ""
                TextBox1.AppendText(log1)
                TextBox1.ResumeLayout()
            End If
        End If
        If log2 <> log2_shown Then
            If Me.WindowState <> FormWindowState.Minimized And Me.Width > 1000 Then
                log2_shown = log2
                TextBox2.SuspendLayout()
                TextBox2.Text = ""
                TextBox2.AppendText(log2)
                TextBox2.ResumeLayout()
            End If
        End If
        timer1_last_utime = unixtime
    End Sub
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ORs TLS 1.2 into the protocols already enabled instead of replacing them; this applies
        ' to HttpWebRequest calls such as the one in refresh_UserAgent_auto.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12
        ' Starts WebView2 initialization without waiting for it, so loading continues while
        ' CoreWebView2 is still being created.
        InitializeAsync()
        System.Net.ServicePointManager.Expect100Continue = False
        log1write(AppName + " " + version)

        ' A second process with this program's name makes this instance quit. close2min is cleared
        ' so Form1_FormClosing takes the shutdown path, and start_ok is still 0 there, so
        ' window_status.txt is not rewritten.
        If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length > 1 Then
            'すでに起動していると判断する
            MsgBox(" 二重起動なので終了しました。")
            close2min = 0
            Me.Close()
            Exit Sub
        End If

        ' Settings and channel tables are read only after the single-instance check passes.
        F_set_ppath4program()
        read_ini()
        F_window_location_set()
        ch_sid_load()
        official_ch_load()
        NotifyIcon1.Text = AppName
    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Mono raises Shown even after Form1_Load has closed the form (a second start).
        If IsDisposed Then Return
        ' The HTTP server and collector start only here, after the form exists; start_ok=1 then
        ' enables saving in Form1_FormClosing.
        StartHttpServer()
        log1write("HTTPサーバーを起動しました。port:" & S_wwwport.ToString())
        refresh_UserAgent_auto()

        Try
            Me.WebView21.NavigateToString("<html><body>待機中</body><html")
        Catch ex As Exception
        End Try

        start_ok = 1
        Timer1.Enabled = True
        ' A foreground thread that loops until Form1_FormClosing sets NicoComments_stop, so the
        ' process can outlive the form by up to one NicoComments_interval_msec sleep.
        Dim thread As New Thread(New ThreadStart(AddressOf Me.collect_Nico_comments))
        thread.Start()
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' With close2min set, a user closing an open window only minimizes it, and Form1_Resize
        ' then hides it to the tray. Closing an already minimized window, quitting from the tray
        ' menu or a second start runs the real shutdown below.
        If close2min = 1 And e.CloseReason = CloseReason.UserClosing And Me.WindowState <> FormWindowState.Minimized Then
            '閉じるチェック
            e.Cancel = True
            Me.WindowState = FormWindowState.Minimized
        Else
            ' Ends the collector loop after its current sleep.
            NicoComments_stop = 1
            Try
                NotifyIcon1.Visible = False
                NotifyIcon1.Dispose()
            Catch ex As Exception
            End Try
            If _worker IsNot Nothing Then
                Try
                    _worker.requestStop()
                    _webThread.Abort()
                Catch ex As Exception
                End Try

            End If
            F_set_ppath4program()
            ' Like window_status.txt, the log is written only by an instance that started.
            If start_ok = 1 Then str2file(AppName + ".log", log1, "shift_jis")
            F_window_location_write()
        End If
    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

    End Sub


    ''' <summary>
    ''' Resetting the missing count keeps the next process check from hiding the window at once.
    ''' Switching TopMost on and off raises the window without leaving it always on top.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        TvtCommentProcess_missing_count = 0
        'フォームを表示する
        Me.Visible = True
        '通常の大きさに戻す
        Me.WindowState = FormWindowState.Normal
        'フォームを最前面にする
        Me.TopMost = True
        Me.TopMost = False
    End Sub

    ''' <summary>
    ''' Bounds are stored only in the Normal state, so a minimized or maximized size is never saved;
    ''' minimizing hides the form, leaving only the tray icon.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If Me.WindowState = FormWindowState.Normal Then
            me_top = Me.Top
            me_left = Me.Left
            me_width = Me.Width
            me_height = Me.Height
        End If
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' When me_width or me_height is still 0, the location line from the existing file is carried
    ''' forward so the saved position survives; firstTime is written in every case.
    ''' </summary>
    Private Sub F_window_location_write()
        If start_ok = 1 Then
            Dim st As String = ""
            If me_width > 0 And me_height > 0 Then
                ' Example: left 100, top 50, size 480x70 writes "window_location = 100,50,480,70".
                st = "window_location = " & me_left & "," & me_top & "," & me_width & "," & me_height & vbNewLine
            End If
            If st.Length = 0 Then
                Dim loca As String = file2str("window_status.txt", "shift_jis")
                Dim line As String
                Dim instr As String = loca & vbNewLine
                ' The appended newline gives a location line at the very end of the file its
                ' closing delimiter.
                line = Instr_pickup(instr, "window_location = ", vbNewLine, 0, Int32.MaxValue).Trim()
                If line.Length > 0 Then
                    st = st & "window_location = " & line & vbNewLine
                End If
            End If
            st += "firstTime=" + firstTime.ToString() + vbNewLine
            str2file("window_status.txt", st, "shift_jis")
        End If
    End Sub
    ''' <summary>
    ''' Reads window_status.txt as key=value lines, rejoining values that contain "=": "k=a=b"
    ''' splits into k, a and b, and the value becomes "a=b".
    ''' </summary>
    Private Sub F_window_location_set()
        Dim window_location_ok As Integer = 0
        Dim ptr As IntPtr
        Dim listall As String() = file2line("window_status.txt", "shift_jis")
        If listall IsNot Nothing Then
            For line As Integer = 0 To listall.Length - 1
                Dim line_p As String() = listall(line).Split("=")
                If line_p.Length > 2 Then
                    Dim k As Integer = line_p.Length - 1
                    For i As Integer = 2 To k
                        line_p(1) += "=" + line_p(i)
                    Next
                End If
                If line_p.Length >= 2 Then
                    Select Case trim8(line_p(0))
                        Case "window_location"
                            ' Outside debug mode, the left,top,width,height values are applied to
                            ' the window found by the form's title, and exactly four parts are
                            ' required. A left or top of -10000 or below is ignored, yet the
                            ' location still counts as found, so the 480x70 default is not
                            ' applied.
                            If debug_mode = 0 Then
                                Dim p As String() = trim8(line_p(1)).Split(",")
                                If p.Length = 4 Then
                                    window_location_ok = 1
                                    Try
                                        ptr = FindWindow(Nothing, Me.Text)
                                        If ptr <> 0 Then
                                            If Val(trim8(p(1))) > -10000 And Val(trim8(p(0))) > -10000 Then
                                                MoveWindow(ptr, Val(trim8(p(0))), Val(trim8(p(1))), Val(trim8(p(2))), Val(trim8(p(3))), 1)
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            Else
                                ' This debug size is wider than 1000, which makes Timer1_Tick show
                                ' the log boxes.
                                Me.Width = 1900
                                Me.Height = 786
                            End If
                        Case "firstTime"
                            firstTime = Val(line_p(1))
                    End Select
                End If
            Next
        End If
        ' Compact default size used when no four-part location line was read.
        If debug_mode = 0 And window_location_ok = 0 Then
            Me.Width = 480
            Me.Height = 70
        End If
    End Sub
    Private Sub ContextMenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ContextMenuStrip1.ItemClicked
        'どのメニューをクリックしたか、名前で判断する
        Select Case e.ClickedItem.Name
            ' Clearing close2min keeps Form1_FormClosing from turning this exit into a minimize.
            Case "quit"
                close2min = 0
                Application.Exit()
            Case Else

        End Select
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Try
            Clipboard.SetText(log1)
            log1write("ログをクリップボードへコピーしました。")
        Catch ex As Exception
            log1write("ログのクリップボードへのコピーに失敗しました。" + ex.Message)
        End Try
    End Sub
    Private Sub WebView21_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles WebView21.NavigationCompleted
        If e.IsSuccess Then
        Else
            ' Aborted connections end without a log entry, but every navigation end, failed or
            ' not, signals below.
            If e.WebErrorStatus <> CoreWebView2WebErrorStatus.ConnectionAborted Then
                log1write("【エラー】WEBページ読み込みに失敗しました。ErrorStatus=" & CInt(e.WebErrorStatus))
            End If
        End If
        condition.Signal() '終端なのでシグナル送信
        ' The 1 ms pause between Signal and Reset gives a thread blocked in Wait time to wake
        ' before the event is unset again.
        Thread.Sleep(1)
        condition.Reset()
    End Sub
    Private Sub ButtonTest_Click(sender As Object, e As EventArgs) Handles ButtonTest.Click
        ' Only the URL is stored here; Timer1_Tick notices the change and navigates.
        NicoComments_JK = 1
        Dim url As String = get_jk_url(NicoComments_JK, 0)
        log1write("【テスト】 url=" & url)
        WebView21_URL = url

    End Sub

    Private Sub collect_Nico_comments()
        While NicoComments_stop = 0
            Dim s As String = WebView21_html
            Dim NicoCommentsBuffer As NicoCommentsStructure() = Nothing
            Dim commentsBufferCount As Integer = 0
            Dim m1 As Integer = s.IndexOf("\u003Cdiv class=\""___table-row___")
            Dim t As DateTime = Now
            Dim unixtime As Integer = time2unix(t)
            While m1 > 0
                Dim m2 As Integer = s.IndexOf("\u003Cdiv class=\""___table-row___", m1 + 1)
                ' A row spans from its marker to the next one, or to the end of the HTML for the
                ' last row, and both fields are looked up only within that span.
                If m2 < 0 Then m2 = s.Length - 1

                Dim ss As String = Instr_pickup(s, " comment-number\"">", "\u003C/span>", m1, m2)
                Dim c As String = Instr_pickup(s, " comment-text\"">", "\u003C/span>", m1, m2)
                ' Rows whose number isn't numeric or whose text is empty are skipped.
                If IsNumeric(ss) And c.Length > 0 Then
                    ReDim Preserve NicoCommentsBuffer(commentsBufferCount)
                    NicoCommentsBuffer(commentsBufferCount).Num = Val(ss)
                    NicoCommentsBuffer(commentsBufferCount).comment = c
                    Try
                        ' First tries milliseconds minus NicoComments_TimeLag. Current Unix times
                        ' times 1000 exceed Integer's range, so CInt throws and the fallback
                        ' stores whole seconds less the lag rounded up: a lag of 2500 gives
                        ' unixtime - 3.
                        NicoCommentsBuffer(commentsBufferCount).utime = CInt(CLng(unixtime) * 1000 + t.Millisecond - NicoComments_TimeLag)
                    Catch ex As Exception
                        NicoCommentsBuffer(commentsBufferCount).utime = unixtime - Math.Ceiling(NicoComments_TimeLag / 1000)
                    End Try
                    commentsBufferCount += 1
                End If
                If NicoCommentsBuffer IsNot Nothing Then
                    ' Sorts with NicoCommentsStructure's own comparison, and the merge runs after
                    ' every row, so entries already merged earlier in the pass are found in
                    ' numstrs and not added twice.
                    Array.Sort(NicoCommentsBuffer)
                    SyncLock NicoComments_lock
                    Dim NicoCommentsCount As Integer = 0
                    If NicoComments IsNot Nothing Then NicoCommentsCount = NicoComments.Length
                    For Each c2 As NicoCommentsStructure In NicoCommentsBuffer
                        If numstrs.IndexOf("," + c2.Num.ToString() + ",") < 0 Then
                            ReDim Preserve NicoComments(NicoCommentsCount)
                            NicoComments(NicoCommentsCount).utime = c2.utime
                            NicoComments(NicoCommentsCount).Num = c2.Num
                            NicoComments(NicoCommentsCount).comment = c2.comment
                            NicoCommentsCount += 1
                            numstrs += c2.Num.ToString() + ","
                            ' Past 200 characters only the last 150 are kept, so long-ago numbers
                            ' are forgotten and would be added again if their row reappeared. A
                            ' number cut at the front lacks its leading comma and can't match.
                            If numstrs.Length > 200 Then numstrs = numstrs.Substring(numstrs.Length - 150)
                        End If
                    Next
                    End SyncLock
                End If
                m1 = s.IndexOf("\u003Cdiv class=\""___table-row___", m1 + 1)
            End While
            Thread.Sleep(NicoComments_interval_msec)
        End While
    End Sub

    Private Sub refresh_UserAgent_auto()
        ' The text is accepted only when it contains "gecko" in any case, so an empty or unrelated
        ' response leaves UserAgent_auto as it was; the current agent is passed to the request.
        Dim tmp As String = get_html_by_HttpWebRequest("http://useragent.example/useragent_firefox.txt", "UTF-8", UserAgent_auto)
        tmp = tmp.Trim()
        If tmp.ToLower().IndexOf("gecko") >= 0 Then
            If tmp <> UserAgent_auto Then
                UserAgent_auto = tmp
                log1write("UserAgentを更新しました。" & UserAgent_auto)
            Else
                log1write("UserAgentは最新のようです。" & UserAgent_auto)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called on every tick. A title change copies the page title to the form, using AppName when
    ''' the title is empty or contains "blank", and schedules a check 5 ticks later; a height change
    ''' schedules it for the next tick.
    ''' </summary>
    Private Sub check_WebView21_status()
        Dim script As String = ""
        Dim size As System.Drawing.Size = Me.ClientSize
        If WebView21.CoreWebView2.DocumentTitle <> WebView21_title_last Then
            Dim t As String = WebView21.CoreWebView2.DocumentTitle.Trim
            If t.Length = 0 Or t.IndexOf("blank") >= 0 Then t = AppName
            Me.Text = t
            check_WebView21_status_count = 5
            check_WebView21_status_err = 0
        ElseIf size.Height <> WebView21_height_last Then
            check_WebView21_status_count = 1
            check_WebView21_status_err = 0
        End If
        WebView21_height_last = size.Height
        WebView21_title_last = WebView21.CoreWebView2.DocumentTitle
        If check_WebView21_status_count > 0 Then
            check_WebView21_status_count -= 1
            If check_WebView21_status_count = 0 Then
                ' While the page still ends in "</script></body>" (each "<" serialized as \u003C), it
                ' counts as not loaded. The check repeats every 5 ticks and gives up after 20 tries,
                ' about 20 seconds, setting the count to -1 (idle).
                If WebView21_html.IndexOf("\u003C/script>\u003C/body>") > 0 Then
                    'ページがロードされるまで
                    check_WebView21_status_count = 5
                    check_WebView21_status_err += 1
                    If check_WebView21_status_err >= 20 Then
                        check_WebView21_status_err = 0
                        check_WebView21_status_count = -1
                    End If
                Else
                    script += "var cs1 = document.getElementsByName('comment');"
                    ' Example: a 32-pixel client area fixes the comment box at the top, 32 px high
                    ' and above all else, so the shrunken window shows only that box; taller
                    ' windows get the page's own layout back.
                    If size.Height <= 40 Then
                        script += "cs1[0].setAttribute('style', 'position: fixed; left: 0; top: 0; z-index: 2147483647; height: 32px;');"
                    Else
                        script += "cs1[0].setAttribute('style', 'position: initial; left: initial; top: initial; z-index: initial; height: initial;');"
                    End If
                    WebView21.ExecuteScriptAsync(script)
                    check_WebView21_status_err = 0
                End If
            End If

        End If
    End Sub

    Private Sub StartHttpServer()
        _worker = New WebRemocon(S_wwwroot, S_wwwport)
        ' Web_Start runs on its own thread so it doesn't block the UI thread.
        _webThread = New Thread(New ThreadStart(AddressOf _worker.Web_Start))
        _webThread.Start()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim script As String = TextBoxScript.Text.Trim
        If script.Length > 0 Then
            ' The script's result is neither awaited nor shown.
            WebView21.ExecuteScriptAsync(script)
            log1write("■実行")
        End If

    End Sub

    ''' <summary>
    ''' An Async Sub, so callers cannot wait for initialization to finish.
    ''' </summary>
    Private Async Sub InitializeAsync()
        Await WebView21.EnsureCoreWebView2Async(Nothing)
    End Sub

    Public Async Function Get_HTML_by_WebView2(url As String) As Task(Of String)
        Dim html As String = ""
        Try
            WebView21.CoreWebView2.Navigate(url)
            Await Task.Run(Sub()
                               condition.Wait(30000)
                           End Sub)
            Dim retry_count As Integer = 150
            While retry_count > 0 And html.ToLower().IndexOf("</html") < 0
                Try
                    html = Await WebView21.ExecuteScriptAsync("document.documentElement.outerHTML;")
                    html = Regex.Unescape(html.Trim(""""c))
                Catch ex As Exception
                End Try
                ' Keeps the UI thread processing messages during the 100 ms sleeps.
                Application.DoEvents()
                Thread.Sleep(100)
                retry_count -= 1
            End While
            If retry_count <= 0 Then
                log1write("【エラー】Get_HTML_by_WebView2でのHTML取得に失敗しました。URL=" & url)
            End If
        Catch ex2 As Exception
            log1write("【エラー】Get_HTML_by_WebView2内でエラーが発生しました。" & ex2.Message)
        End Try
        Return html
    End Function

    ''' <summary>
    ''' Stores the raw JSON-encoded result without unescaping, which is why the collector,
    ''' Post_comments and check_WebView21_status search for escaped markers. openTime is read where
    ''' quotes appear as &amp;quot;, up to the next comma, and any error leaves the previous values.
    ''' </summary>
    Private Async Sub WebView21_Get_html()
        Try
            WebView21_html = Await WebView21.ExecuteScriptAsync("document.documentElement.outerHTML;")
            NicoOpenTime = CInt(Val(Instr_pickup(WebView21_html, "openTime&quot;:", ",", 0, Int32.MaxValue)))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds the comment text box, then the first submit-button after it, and takes that element's
    ''' whole class attribute; getElementsByClassName matches elements having all of those classes.
    ''' JavaScriptStringEncode keeps quotes and newlines inside the single-quoted literal. With no
    ''' submit button, only "form_class=" is logged and nothing is posted.
    ''' </summary>
    Private Async Sub Post_comments(s As String)
        Dim html As String = WebView21_html
        Dim script As String = ""
        Dim textbox_idx As Integer = html.IndexOf("class=\""___comment-text-box___")
        If textbox_idx > 0 Then
            Dim submit_class As String = ""
            Dim submit_idx As Integer = html.IndexOf("class=\""___submit-button___", textbox_idx)
            If submit_idx > 0 Then submit_class = Instr_pickup(html, "class=\""", "\""", submit_idx, Int32.MaxValue)
            log1write("form_class=" & submit_class)
            If submit_class.Length > 0 Then
                script += "var cs1 = document.getElementsByName('comment');"
                script = script & "cs1[0].value = '" & HttpUtility.JavaScriptStringEncode(s) & "';"
                script = script & "var cs2 = document.getElementsByClassName('" & submit_class & "');"
                script += "cs2[0].click();"
                Await WebView21.ExecuteScriptAsync(script)
            End If
        Else
            log1write("【エラー】コメント投稿失敗。ログインしていないようです")
        End If
    End Sub
End Class
