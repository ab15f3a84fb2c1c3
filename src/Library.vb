' General helpers for dates, text cleanup, substring extraction, title normalisation and file I/O.
' The time helpers convert between Date and Unix seconds with a fixed nine-hour offset, so every
' Date is treated as Japan time. escape_program_str turns HTML entities and delimiters into
' full-width or plain characters. bangumi_zenkakudake_max uses Instr_pickup and cut_zm to strip
' bracketed parts and then picks the longest run of double-byte characters from a title. The file
' functions take relative names, which resolve against the working directory that read_ini sets.
Imports System.Text
Imports System.Text.RegularExpressions

Module ライブラリ
    Function check_date_same(d As Date, t As Date) As Integer
        check_date_same = 0
        ' Compares only year, month and day, returning 1 for the same calendar day and 0
        ' otherwise.
        If Year(d) = Year(t) And Month(d) = Month(t) And DateAndTime.Day(d) = DateAndTime.Day(t) Then check_date_same = 1
    End Function
    ''' <summary>
    ''' m chooses how line breaks are handled: 0 joins lines with spaces, 1 writes them as a literal
    ''' \n, and any other value keeps them. Nothing becomes an empty string.
    ''' </summary>
    Function escape_program_str(s As String, ByVal m As Integer) As String
        'プログラムで使用するテキストの前処理（始末）
        If s IsNot Nothing Then
            'HTMLエスケープ
            s = s.Replace("&#34;", Chr(&H22)).Replace("&#39;", Chr(&H27)).Replace("　", " ").Replace("&lt;", "＜").Replace("&gt;", "＞").Replace("&amp;", "＆")
            s = s.Replace(",", "，") 'CSVや構造体のデリミタである , を全角にする
            s = s.Replace("<", "＜").Replace(">", "＞").Replace("&", "＆")
            If m = 0 Then
                '単一行にする
                s = s.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ").Replace("\n", " ")
            ElseIf m = 1 Then
                'CR LF をCSV用にエスケープ
                s = s.Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n")
            End If
            s = Trim(s)
        Else
            s = ""
        End If
        Return s
    End Function
    Function time2unix(t As Date) As Integer
        Dim u As Integer = 0
        Try
            ' Example: 1970-01-02 09:00 gives 118800 seconds, and removing the nine-hour offset
            ' leaves 86400.
            u = DateDiff("s", #1/1/1970#, t)
            '↑の計算にプログラムでタイムゾーン差を考慮されている。日本はtimezone+9なので9時間引く
            u = u - 9 * 3600
        Catch ex As Exception
            log1write("【エラー】" & t & "のunixtimeへの変換に失敗しました。2時間後にセットしました。" & ex.Message)
            u = time2unix(Now) + 2 * 60 * 60
        End Try
        Return u
    End Function
    ''' <summary>
    ''' This is the inverse of time2unix because the nine hours are added back first, so 0 gives
    ''' 1970-01-01 09:00.
    ''' </summary>
    Function unix2time(unixTimeStamp As Integer) As Date
        unixTimeStamp = unixTimeStamp + 9 * 3600
        'JSTにした入力値(秒)を基準日付に足し込む
        unix2time = New Date(1970, 1, 1, 0, 0, 0, 0).AddSeconds(unixTimeStamp)
    End Function
    Function countstr(ByVal html As String, s As String) As Integer
        '文字列の数を返す
        countstr = 0
        Dim pos As Integer = html.IndexOf(s)
        ' Each search restarts after the previous match, so matches never overlap: "aa" in "aaaa"
        ' counts 2. An empty s gives 0.
        Do While pos >= 0 And s.Length > 0
            countstr = countstr + 1
            pos = html.IndexOf(s, pos + s.Length)
        Loop
    End Function
    Function trim8(s As String) As String
        '８ビット文字のスペースに対応したTrim
        s = Trim(s)
        ' Tabs, CRLF pairs and double quotes are removed anywhere in the string, not only at the
        ' ends; a lone CR or LF is kept.
        s = s.Replace("" & Chr(&H9), "").Replace("" & Chr(&HD) & Chr(&HA), "").Replace("" & Chr(&H22), "")
        s = Trim(s)
        Return s

    End Function
    Function h16_10(s As String) As Integer
        '文字列を１０進数としてか16進数（頭に0x）として認識して、数値を返す
        Dim n As Integer = 0

        s = trim8(s)
        ' Only a lowercase "0x" at the very start selects hex, which Convert.ToInt32 with base 16
        ' accepts, so "0x1F" gives 31 and invalid hex gives -1. Other text goes through Val, so
        ' "12abc" gives 12.
        If s.IndexOf("0x") = 0 Then
            Try
                If s.Length > 0 Then
                    n = Convert.ToInt32(s, 16)
                Else
                    n = -1
                End If
            Catch ex As Exception
                n = -1
            End Try
        Else
            n = Val(trim8(s))
        End If
        Return n
    End Function
    ''' <summary>
    ''' Returns the text between the first findstr at or after startpos and the next endstr. It
    ''' returns "" when either marker is missing, when the end marker begins past endpos, or when an
    ''' index is out of range; for example "a[b]c" with "[" and "]" gives "b".
    ''' </summary>
    Function Instr_pickup(ByRef strdat As String, findstr As String, endstr As String, startpos As Integer, Optional endpos As Integer = Integer.MaxValue) As String
        '２つの文字列の間を抽出して返す
        Dim s As String = ""
        Try
            Dim p1 As Integer = strdat.IndexOf(findstr, startpos)
            Dim p2 As Integer = strdat.IndexOf(endstr, p1 + findstr.Length)
            '前後の区切り文字があれば抽出
            If p1 >= 0 And p2 > p1 And p2 <= endpos Then
                s = strdat.Substring(p1 + findstr.Length, p2 - p1 - findstr.Length)
            End If

        Catch ex As Exception
        End Try
        Return s
    End Function
    ''' <summary>
    ''' Like Instr_pickup but with no endpos, and when s2 is missing it returns everything after s1;
    ''' for example "key=val" with "key=" and ";" gives "val".
    ''' </summary>
    Function instr_pickup_para(s As String, s1 As String, s2 As String, ByVal sp As Integer) As String
        Dim s3 As String = ""
        If s.Length > 0 Then
            Try
                Dim p1 As Integer = s.IndexOf(s1, sp)
                Dim p2 As Integer = -1
                Try
                    p2 = s.IndexOf(s2, p1 + s1.Length)
                Catch ex As Exception
                    p2 = -1
                End Try
                If p1 >= 0 And p2 > p1 Then
                    s3 = s.Substring(p1 + s1.Length, p2 - p1 - s1.Length)
                ElseIf p1 >= 0 And p2 < 0 Then
                    s3 = s.Substring(p1 + s1.Length)
                End If
            Catch ex As Exception
            End Try
        End If
        Return s3
    End Function
    Function cut_zm(ByVal html As String, s As String) As String
        '文字列以降を削除する
        Dim pos As Integer
        pos = html.IndexOf(s)
        ' A marker at index 0 or 1 leaves the text unchanged, so "a#b" stays whole while "abc#d"
        ' becomes "abc".
        If pos > 1 Then
            html = html.Substring(0, pos)
        End If
        Return html
    End Function
    ''' <summary>
    ''' a chooses the result: 0 returns the longest run, 1 returns the runner-up when it differs,
    ''' and 2 joins both with " or " when the runner-up has at least three characters.
    ''' </summary>
    Function bangumi_zenkakudake_max(s As String, Optional a As Integer = 0) As String
        'タイトルを標準化して返す(便宜的な名前。　番組名に使うのはおかしい）。
        Dim z As String = ""
        Try

            'タイトル文字列を標準化する
            s = Trim(s)
            ' Punctuation and symbols become the single-byte '.', which later splits runs of
            ' double-byte characters. Every bracket style becomes [ ] so that one loop can strip
            ' them all.
            s = s.Replace("！", ".").Replace("？", ".").Replace("～", ".")
            s = s.Replace("◆", ".").Replace("◇", ".").Replace("■", ".").Replace("□", ".").Replace("▼", ".").Replace("▽", ".").Replace("★", ".").Replace("☆", ".")
            s = s.Replace("。", ".").Replace("、", ".").Replace("：", ".").Replace("×", ".")
            s = s.Replace("「", "[").Replace("」", "]")
            s = s.Replace("『", "[").Replace("』", "]")
            s = s.Replace("【", "[").Replace("】", "]")
            s = s.Replace("（", "[").Replace("）", "]")
            s = s.Replace("(", "[").Replace(")", "]")
            s = s.Replace("　", " ").Replace("＃", "#")
            ' Genre and broadcast words are blanked the same way so that they cannot join the
            ' title run.
            s = s.Replace("ノーカット", ".").Replace("字幕", ".").Replace("生放送", ".").Replace("生中継", ".").Replace("時代劇", ".").Replace("ドラマ", ".").Replace("劇場版", ".")

            '角を[]にしてまず鍵括弧内を除去する
            Dim do_it_limit As Integer = 20
            ' Each pass removes one bracketed span, up to 20 passes. When a pass removes nothing,
            ' for example with a ']' before the first '[', the loop runs out the limit, and that
            ' is logged.
            Do While s.IndexOf("[") >= 0 And s.IndexOf("]") > 0 And do_it_limit > 0
                Dim h As String = "[" & Instr_pickup(s, "[", "]", 0) & "]"
                s = s.Replace(h, ".")
                do_it_limit = do_it_limit - 1
            Loop
            If do_it_limit <= 0 Then
                log1write("【エラー】番組名抜き出し中にエラーが発生しました。" & s)
            End If
            '小見出し以降は除去する(#を正規化すること）
            s = cut_zm(s, "#")
            ' Text from the first 第 onward is dropped too, subject to cut_zm's position rule.
            s = cut_zm(s, "第")

            '全角文字の連なりを1つずつ抜き出していく
            Dim reachword() As String = Nothing
            Dim i As Integer = -1
            Dim memo_hinsyu As Integer = 0 '前の文字種別
            Dim sonoji As String = ""
            If s.Length > 0 Then
                For f As Integer = 0 To s.Length - 1
                    sonoji = s.Substring(f, 1)
                    ' Code page 932 byte counts separate double-byte characters (2) from
                    ' single-byte ones (1). Consecutive double-byte characters are joined into one
                    ' run, and any single-byte character ends that run.
                    Dim bt As Integer = Encoding.GetEncoding(932).GetByteCount(sonoji)
                    If bt = 2 Then
                        '全角文字は連結する
                        If memo_hinsyu = 2 Then
                            reachword(i) = reachword(i) & sonoji
                        Else
                            i = i + 1
                            ReDim Preserve reachword(i)
                            reachword(i) = sonoji
                            memo_hinsyu = 2
                        End If
                    ElseIf bt = 1 Then
                        'すべて半角文字は連結しない
                        memo_hinsyu = 1
                    End If
                Next
            End If
            Dim z2 As String = ""
            If reachword Is Nothing Then
            ElseIf reachword.Length > 0 Then
                z = reachword(0)
                '一番長いものを返す
                If reachword.Length > 1 Then
                    ' Tracks the longest run in z and a runner-up in z2, with ties keeping the
                    ' earlier run. A new longest run pushes the old z into z2, so runs A(3), B(3),
                    ' C(4) give z=C and z2=A.
                    For ii As Integer = 1 To reachword.Length - 1
                        If reachword(ii).Length > z.Length Then
                            '現在の記録値より長かったら今のものに差し替え
                            z2 = z
                            z = reachword(ii)
                        ElseIf reachword(ii).Length > z2.Length Then
                            z2 = reachword(ii)
                        End If
                    Next
                End If
            End If
            ' With a single run z2 stays empty, so a=1 then returns an empty string.
            If a = 1 And Not (z2 = z) Then
                'タイトルと小タイトルを含ませない場合にタイトルを返す
                z = z2
            ElseIf a = 2 And Not (z2 = z) And z2.Length >= 3 Then
                'タイトルと小タイトルを区切っている場合に連結する
                z = z & " or " & z2
            Else
                'そのほかの場合はタイトルを優先して返す(zは変えない)
            End If
        Catch ex As Exception
            log1write("【エラー】番組名抽出中にエラーが発生しました。" & ex.Message)
        End Try
        Return z
    End Function
    ''' <summary>
    ''' Narrows full-width digits, Latin letters and the listed symbols to half-width; ！ and ？ are
    ''' included unless ByKakikomi is 1.
    ''' </summary>
    Function abc123ToHankaku(s As String, Optional ByKakikomi As Integer = 0) As String
        Dim byk_mor As String = "！？"
        If ByKakikomi = 1 Then
            byk_mor = ""
        End If
        Dim rep As New Regex("[０-９Ａ-Ｚａ-ｚ－　＄％＃＠＋＝＆＊￥" & byk_mor & "]+")             '全角の文字列に一致
        '全角を半角に置換
        Dim s2 As String = rep.Replace(s, AddressOf myReplacer)
        Return s2
    End Function
    Function myReplacer(m As Match) As String
        Return StrConv(m.Value, VbStrConv.Narrow)
    End Function
    Function count_str(html As String, s As String) As Integer
        'sの数を数える
        count_str = 0
        If s.Length > 0 Then
            ' Counts matches from the length lost when every s is removed: "aa" in "aaaa" loses 4
            ' characters, which gives 2.
            count_str = Int(((html.Length - html.Replace(s, "").Length) / s.Length))
        End If
    End Function
    ''' <summary>
    ''' 1 when the file exists, else 0.
    ''' </summary>
    Function file_exist(filename As String) As Integer
        If System.IO.File.Exists(filename) Then Return 1
        Return 0
    End Function
    Function file2str(filename As String, enc As String) As String
        ' A missing file gives an empty string rather than an exception.
        If file_exist(filename) = 0 Then Return ""
        Return ReadAllTexts(filename, enc)
    End Function
    ''' <summary>
    ''' The file's lines, or Nothing when the file is missing.
    ''' </summary>
    Function file2line(filename As String, enc As String) As String()
        If file_exist(filename) = 0 Then Return Nothing
        ' enc is a name passed to Encoding.GetEncoding, such as "shift_jis".
        Return System.IO.File.ReadAllLines(filename, Encoding.GetEncoding(enc))
    End Function
    Sub str2file(filename As String, s As String, enc As String)
        System.IO.File.WriteAllText(filename, s, Encoding.GetEncoding(enc))
    End Sub
    Function ReadAllTexts(filename As String, enc As String) As String
        Return System.IO.File.ReadAllText(filename, Encoding.GetEncoding(enc))
    End Function
    Function ReadAllBytes(filename As String) As Byte()
        Return System.IO.File.ReadAllBytes(filename)
    End Function
End Module
