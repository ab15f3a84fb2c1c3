' Loads the settings at startup. read_ini first makes the executable's folder the working
' directory so that the relative ini names resolve there. It then reads the Shift_JIS ini, copying
' the _default ini into place when the ini is absent, and calls Application.Exit when neither can
' be used. Each line is trimmed, cut at ';' or '#', split on '=' and matched by key, and unknown
' keys are ignored. Afterwards the HTTP port and web root get defaults if they are still unset.
Imports System.IO

Module 初期設定
    ''' <summary>
    ''' co is never assigned after its declaration, so the result is 0 on every path.
    ''' </summary>
    Function read_ini() As Integer '１を返せば既定の処理終了
        Dim co As Integer = 0
        Dim x() As String = Nothing

        F_set_ppath4program()

        If file_exist(AppName & ".ini") = 1 Then
            x = file2line(AppName & ".ini", "shift_jis")
            log1write("設定ファイルとして " & AppName & ".ini を読み込みました")
        Else
            If file_exist(AppName & "_default.ini") = 1 Then
                Try
                    System.IO.File.Copy(AppName & "_default.ini", AppName & ".ini", True)
                    x = file2line(AppName & ".ini", "shift_jis")
                    log1write("設定ファイルとして " & AppName & ".ini を読み込みました")
                Catch ex As Exception
                    MsgBox("【エラー】" & AppName & ".ini作成に失敗しました" & vbCrLf & ex.Message)
                    Application.Exit()
                End Try
            Else
                MsgBox("【エラー】" & AppName & ".iniが見つかりません")
                Application.Exit()
            End If
        End If

        If x Is Nothing Then
        ElseIf x.Length > 0 Then
            For i As Integer = 0 To x.Length - 1
                x(i) = Trim(x(i))
                ' A ';' or '#' anywhere starts a comment, so values cannot contain either
                ' character; for example "close2min = 0 ; note" is reduced to "close2min = 0 ".
                If x(i).IndexOf(";") >= 0 Then
                    x(i) = x(i).Substring(0, x(i).IndexOf(";"))
                End If
                If x(i).IndexOf("#") >= 0 Then
                    x(i) = x(i).Substring(0, x(i).IndexOf("#"))
                End If
                ' Only the first two pieces are read, so a value that contains '=' is cut there:
                ' "a=b=c" gives key "a" and value "b".
                Dim y() As String = x(i).Split("=")
                If y Is Nothing Then
                Else
                    If y.Length > 1 Then
                        For j As Integer = 0 To y.Length - 1
                            ' trim8 also removes tabs and double quotes, so a quoted value such as
                            ' "1" is read as 1.
                            y(j) = trim8(y(j))
                        Next
                        Select Case y(0)
                            '単一値変数(数値、文字列)
                            Case "debug_mode"
                                ' Val reads only a leading number, so text that does not start
                                ' with a digit becomes 0.
                                debug_mode = Val(y(1))
                            Case "getchannels_URL"
                                ' An empty value keeps the built-in URL instead of clearing it.
                                If y(1).Length > 0 Then
                                    getchannels_URL = y(1)
                                End If
                            Case "close2min"
                                close2min = Val(y(1))
                            Case Else
                                'その他　今は何もしない
                        End Select
                    End If
                End If
            Next
        End If

        If S_wwwport = 0 Then
            S_wwwport = 40025
            log1write("HTTPサーバーの待ち受けポート=" & S_wwwport)
        End If
        If S_wwwroot.Length = 0 Then
            Dim ppath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
            If ppath.Length > 0 Then
                ' The path is cut after its last separator, so C:\app\prog.exe gives C:\app\html.
                Dim i As Integer = ppath.LastIndexOf(Path.DirectorySeparatorChar)
                If i >= 0 Then
                    S_wwwroot = ppath.Substring(0, i + 1) & "html"
                Else
                    S_wwwroot = "\html"
                End If
            End If
        End If
        Return co
    End Function

    ''' <summary>
    ''' Makes the program's folder the current directory, which the relative file names resolve against.
    ''' </summary>
    Sub F_set_ppath4program()
        Directory.SetCurrentDirectory(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location))
    End Sub
End Module
