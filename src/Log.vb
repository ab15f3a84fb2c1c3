''' <summary>
''' Keeps two in-memory text logs. log1write stamps each message with the current time. When the
''' same text repeats, it rewrites the latest entry with a repeat count in parentheses instead of
''' adding a line, and log1 is not trimmed here. log2write appends raw lines and keeps only the last
''' log2_size characters when that size is above 1.
''' </summary>
Module ログ
    Public log1 As String = ""
    Public log1_shown As String = log1
    Public log1_size As Integer = 100000
    Dim log1_delm As String = ""
    Dim word_old As String = ""
    Dim word_cnt As Integer = 0
    Sub log1write(s As String)
        Dim now1 As Date = Now
        If s = word_old Then
            'テキストが前回のものと一致した場合は新たに１レコード書き込まず() 内の数字を更新するのみ
            word_cnt = word_cnt + 1
            Dim pos As Integer = log1.LastIndexOf(s)
            If pos > 0 Then
                Try
                    log1 = log1.Substring(0, pos) & s & " (" & (word_cnt + 1).ToString & ")"
                Catch ex As Exception
                    log1write("【エラー】同一イベントのログ書き込みに失敗しました（一時的）")
                End Try
            Else
                log1 = log1 & log1_delm & now1 & "  LOG ERROR"
            End If
        Else
            'テキストが前回のものと一致しない場合は新規書き込み
            word_cnt = 0
            log1 = log1 & log1_delm & now1 & "  " & s
            log1_delm = vbCrLf
        End If
        word_old = s
    End Sub


    Public log2 As String = ""
    Public log2_shown As String = log2
    Public log2_size As Integer = 10000 '状況に関係なくサイズ固定
    Dim log2_delm As String = ""
    Sub log2write(s As String)
        log2 = log2 & log2_delm & s
        log2_delm = vbCrLf
        If log2.Length > log2_size And log2_size > 1 Then
            log2 = log2.Substring(log2.Length - log2_size, log2_size)
        End If
    End Sub
End Module
