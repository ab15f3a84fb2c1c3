' Maps broadcast service IDs to Niconico Jikkyo channel numbers (jk numbers) and finds the live
' watch URL for a given jk number. ch_sid_load fills jk_list from ch_sid.txt and merges in a
' downloaded copy. official_ch_load creates or migrates official_jk.txt and then fills officialCH
' from it. Both loaders must run before SidToJk, jknum2jigyousha or get_jk_url can return
' anything. get_jk_url is the entry point for URLs: it tries the jk_urls cache, then the channel
' page or the community API, then the live search page, and during the 4 o'clock hour it drops any
' candidate page that lacks today's date.
Imports System.Web

Module モジュール_ニコニコ実況
    ''' <summary>
    ''' One row of ch_sid.txt. Rows are found by service ID through the Equals override below, not
    ''' by field-by-field comparison.
    ''' </summary>
    Structure sidstructure
        ''' <summary>
        ''' A jk number. SidToJk only produces a result when this is above zero, and ch_sid_load
        ''' treats a negative value as "not yet registered", which the downloaded copy may fill in.
        ''' </summary>
        Dim jkid As Integer
        Dim NicoId As Integer
        Dim ServiceId As Integer
        Dim Region As String
        Dim jigyousha As String
        ''' <summary>
        ''' Array.IndexOf(jk_list, value) goes through this override. The searched value arrives as
        ''' obj, is turned into a string, then into a Double, and is compared with ServiceId. An
        ''' empty string never matches, and a non-numeric one throws; SidToJk and ch_sid_load wrap
        ''' their lookups in Try for that reason.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' 実際に文字列の等価判定を行なう。
            Dim s As String = CType(obj, String)
            If s = "" Then
                Return False
            Else
                If ServiceId = CType(s, Double) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function 'Equals
    End Structure

    ''' <summary>
    ''' Filled by ch_sid_load, with entries indexed by line number in ch_sid.txt. Lines skipped as
    ''' comments or short rows leave default entries: jkid 0, ServiceId 0 and no strings. Rows from
    ''' the downloaded copy are appended after these.
    ''' </summary>
    Public jk_list() As sidstructure
    ''' <summary>
    ''' Ensures official_jk.txt exists and is up to date, then parses it into officialCH. Each entry
    ''' has a jk number, a station name, a match expression, an official flag and a community or
    ''' channel ID. Fewer than nine parsed rows, or a file of ten characters or less, is reported to
    ''' the user with a message box.
    ''' </summary>
    Public Sub official_ch_load()
        Dim ch_fname As String = "official_jk.txt"
        Dim s As String = ""
        ' When the file is missing, a default tab-separated table is written. Lines beginning with
        ' ";" are comments: the parser below cuts everything from ";" onward. The match column
        ' accepts or, not and parentheses, and a space means and.
        If file_exist(ch_fname) <= 0 Then
            s &= ";■放送局サーチ条件一覧" & vbCrLf
            s &= ";" & vbCrLf
            s &= ";　　タブ区切り" & vbCrLf
            s &= ";　　マッチ条件には or not ()が使用可能です。半角スペースはandになります" & vbCrLf
            s &= ";" & vbCrLf
            s &= ";　　記載されていない場合はch_sid.txtの放送局名が使用されます" & vbCrLf
            s &= ";" & vbCrLf
            s &= ";jk番号   検索キーワード   マッチ条件   公式=1   コミュニティID" & vbCrLf
            s &= ";==================================================================" & vbCrLf
            s &= "1" & vbTab & "NHK総合" & vbTab & "NHK総合" & vbTab & "1" & vbTab & "ch2646436" & vbCrLf
            s &= "2" & vbTab & "NHK Eテレ" & vbTab & "Eテレ" & vbTab & "1" & vbTab & "ch2646437" & vbCrLf
            s &= "4" & vbTab & "日本テレビ" & vbTab & "日本テレビ" & vbTab & "1" & vbTab & "ch2646438" & vbCrLf
            s &= "5" & vbTab & "テレビ朝日" & vbTab & "テレビ朝日" & vbTab & "1" & vbTab & "ch2646439" & vbCrLf
            s &= "6" & vbTab & "TBSテレビ" & vbTab & "TBSテレビ" & vbTab & "1" & vbTab & "ch2646440" & vbCrLf
            s &= "7" & vbTab & "テレビ東京" & vbTab & "テレビ東京" & vbTab & "1" & vbTab & "ch2646441" & vbCrLf
            s &= "8" & vbTab & "フジテレビ" & vbTab & "フジテレビ" & vbTab & "1" & vbTab & "ch2646442" & vbCrLf
            s &= "9" & vbTab & "TOKYO MX" & vbTab & "MX" & vbTab & "1" & vbTab & "ch2646485" & vbCrLf
            s &= "211" & vbTab & "BS11" & vbTab & "BS11" & vbTab & "1" & vbTab & "ch2646846" & vbCrLf
            s &= "101" & vbTab & "NHK BS1" & vbTab & "BS1 not (BS11 or BS12)" & vbTab & "1" & vbTab & "ch2647992" & vbCrLf
            s &= "141" & vbTab & "BS日テレ" & vbTab & "BS日テレ" & vbTab & "0" & vbTab & "co5175341" & vbCrLf
            s &= "151" & vbTab & "BS朝日" & vbTab & "BS朝日" & vbTab & "0" & vbTab & "co5175345" & vbCrLf
            s &= "161" & vbTab & "BS-TBS" & vbTab & "BS-TBS or BSTBS" & vbTab & "0" & vbTab & "co5176119" & vbCrLf
            s &= "171" & vbTab & "BSテレ東" & vbTab & "BSテレ東" & vbTab & "0" & vbTab & "co5176122" & vbCrLf
            s &= "181" & vbTab & "BSフジ" & vbTab & "BSフジ" & vbTab & "0" & vbTab & "co5176125" & vbCrLf
            s &= "222" & vbTab & "BS12" & vbTab & "BS12" & vbTab & "0" & vbTab & "co5193029" & vbCrLf
            s &= "333" & vbTab & "AT-X" & vbTab & "AT-X" & vbTab & "0" & vbTab & "co5245469" & vbCrLf
            s &= "10" & vbTab & "テレ玉" & vbTab & "テレ玉" & vbTab & "0" & vbTab & "co5253063" & vbCrLf
            s &= "11" & vbTab & "tvk" & vbTab & "tvk" & vbTab & "0" & vbTab & "co5215296" & vbCrLf

            str2file(ch_fname, s, "UTF-8")
            log1write(ch_fname & "を作成しました")
            ' Short pause after writing, before the same file is read straight back below.
            System.Threading.Thread.Sleep(100)
        End If
        s = file2str(ch_fname, "UTF-8")
        ' The blocks below migrate older copies of the file in place. Each one rewrites the file
        ' as soon as it changes s, so later checks see the updated text.
        If s.Length > 10 Then
            ' An older BS1 expression is widened so that it also excludes BS12. The tabs on both
            ' sides limit the replacement to the match column.
            If s.IndexOf(vbTab & "BS1 not BS11" & vbTab) > 0 Then
                s = s.Replace(vbTab & "BS1 not BS11" & vbTab, vbTab & "BS1 not (BS11 or BS12)" & vbTab)
                str2file(ch_fname, s, "UTF-8")
            End If
            ' Missing rows are appended only when no spelling of the station, either half-width or
            ' full-width, appears anywhere in the file. For AT-X, the presence of the text 333
            ' anywhere is enough to skip the append.
            If s.IndexOf("MX") < 0 And s.IndexOf("ＭＸ") < 0 Then
                s &= "9" & vbTab & "TOKYO MX" & vbTab & "MX" & vbTab & "1" & vbTab & "ch2646485" & vbCrLf
                str2file(ch_fname, s, "UTF-8")
            End If
            If s.IndexOf("テレ玉") < 0 And s.IndexOf("テレビ埼玉") < 0 Then
                s &= "10" & vbTab & "テレ玉" & vbTab & "テレ玉" & vbTab & "0" & vbTab & "co5253063" & vbCrLf
                str2file(ch_fname, s, "UTF-8")
            End If
            If s.IndexOf("tvk") < 0 And s.IndexOf("ｔｖｋ") < 0 And s.IndexOf("TVK") < 0 And s.IndexOf("ＴＶＫ") < 0 Then
                s &= "11" & vbTab & "tvk" & vbTab & "tvk" & vbTab & "0" & vbTab & "co5215296" & vbCrLf
                str2file(ch_fname, s, "UTF-8")
            End If
            If s.IndexOf("AT-X") < 0 And s.IndexOf("333") < 0 Then
                s &= "333" & vbTab & "AT-X" & vbTab & "AT-X" & vbTab & "0" & vbTab & "co5245469" & vbCrLf
                str2file(ch_fname, s, "UTF-8")
            End If
            ' An old header line without the community ID column gets that column name added.
            If s.IndexOf(";jk番号   検索キーワード   マッチ条件   公式=1") >= 0 And s.IndexOf("コミュニティID") < 0 Then
                s = s.Replace(";jk番号   検索キーワード   マッチ条件   公式=1", ";jk番号   検索キーワード   マッチ条件   公式=1   コミュニティID")
                str2file(ch_fname, s, "UTF-8")
            End If

            Dim ci As Integer = 0
            Dim lines() As String = Split(s, vbCrLf)
            Dim need_write As Integer = 0
            Dim i As Integer
            'コミュニティidのない行に追加する
            For i = 0 To lines.Length - 1
                Dim cols() As String = Split(lines(i), vbTab)
                If cols.Length = 4 Then
                    need_write = 1
                    Select Case Val(cols(0))
                        Case 1
                            lines(i) &= vbTab & "ch2646436"
                        Case 2
                            lines(i) &= vbTab & "ch2646437"
                        Case 4
                            lines(i) &= vbTab & "ch2646438"
                        Case 5
                            lines(i) &= vbTab & "ch2646439"
                        Case 6
                            lines(i) &= vbTab & "ch2646440"
                        Case 7
                            lines(i) &= vbTab & "ch2646441"
                        Case 8
                            lines(i) &= vbTab & "ch2646442"
                        Case 9
                            lines(i) &= vbTab & "ch2646485"
                        Case 211
                            lines(i) &= vbTab & "ch2646846"
                        Case 101
                            lines(i) &= vbTab & "co5214081"
                        Case 103
                            lines(i) &= vbTab & "co5175227"
                        Case 141
                            lines(i) &= vbTab & "co5175341"
                        Case 151
                            lines(i) &= vbTab & "co5175345"
                        Case 161
                            lines(i) &= vbTab & "co5176119"
                        Case 171
                            lines(i) &= vbTab & "co5176122"
                        Case 181
                            lines(i) &= vbTab & "co5176125"
                        Case 222
                            lines(i) &= vbTab & "co5193029"
                        Case 333
                            lines(i) &= vbTab & "co5245469"
                        Case 10
                            lines(i) &= vbTab & "co5253063"
                        Case 11
                            lines(i) &= vbTab & "co5215296"
                    End Select
                End If
            Next
            If need_write = 1 Then
                ' Trim drops blank lines at both ends, and exactly one CRLF is added back, so
                ' repeated loads do not pile up trailing blank lines.
                s = String.Join(vbCrLf, lines).Trim() & vbCrLf
                str2file(ch_fname, s, "UTF-8")
            End If

            Dim msg As String = vbCrLf
            msg &= "　　　　jk番号    検索キーワード    マッチ条件    公式=1    コミュニティID" & vbCrLf
            msg &= "-----------------------------------------------------------------" & vbCrLf
            ' lines is modified in place here, with comments cut off after the write above, so the
            ' saved file keeps its comments. A row needs at least four tab-separated columns and a
            ' jk number above zero; comment and header lines give Val 0 and are skipped.
            For i = 0 To lines.Length - 1
                Dim ii2 As Integer = lines(i).IndexOf(";")
                If ii2 >= 0 Then
                    lines(i) = lines(i).Substring(0, ii2).Trim
                End If
                Dim cols() As String = Split(lines(i), vbTab)
                If cols.Length >= 4 And Val(cols(0)) > 0 Then
                    ReDim Preserve officialCH(ci)
                    officialCH(ci).jknum = Val(cols(0).Trim)
                    officialCH(ci).station_name = cols(1).Trim
                    officialCH(ci).match_keyword = cols(2).Trim
                    officialCH(ci).isOfficial = Val(cols(3).Trim)
                    If cols.Length >= 5 Then
                        officialCH(ci).CommunityID = cols(4).Trim
                    Else
                        officialCH(ci).CommunityID = ""
                    End If
                    ' A row that has a fifth column but left it empty also falls back to this
                    ' table. jk numbers not listed here keep an empty ID, and
                    ' get_niconicoLive_URL_official and get_niconicoLive_URL_unofficial then skip
                    ' that route.
                    If officialCH(ci).CommunityID.Length = 0 Then
                        Select Case officialCH(ci).jknum
                            Case 1
                                officialCH(ci).CommunityID = "ch2646436"
                            Case 2
                                officialCH(ci).CommunityID = "ch2646437"
                            Case 4
                                officialCH(ci).CommunityID = "ch2646438"
                            Case 5
                                officialCH(ci).CommunityID = "ch2646439"
                            Case 6
                                officialCH(ci).CommunityID = "ch2646440"
                            Case 7
                                officialCH(ci).CommunityID = "ch2646441"
                            Case 8
                                officialCH(ci).CommunityID = "ch2646442"
                            Case 9
                                officialCH(ci).CommunityID = "ch2646485"
                            Case 211
                                officialCH(ci).CommunityID = "ch2646846"
                            Case 101
                                officialCH(ci).CommunityID = "co5214081"
                            Case 103
                                officialCH(ci).CommunityID = "co5175227"
                            Case 141
                                officialCH(ci).CommunityID = "co5175341"
                            Case 151
                                officialCH(ci).CommunityID = "co5175345"
                            Case 161
                                officialCH(ci).CommunityID = "co5176119"
                            Case 171
                                officialCH(ci).CommunityID = "co5176122"
                            Case 181
                                officialCH(ci).CommunityID = "co5176125"
                            Case 222
                                officialCH(ci).CommunityID = "co5193029"
                            Case 333
                                officialCH(ci).CommunityID = "co5245469"
                            Case 10
                                officialCH(ci).CommunityID = "co5253063"
                            Case 11
                                officialCH(ci).CommunityID = "co5215296"
                        End Select
                    End If

                    ' Builds the table written to the log, one tab-separated line per parsed row.
                    msg &= officialCH(ci).jknum & vbTab
                    msg &= officialCH(ci).station_name & vbTab
                    msg &= officialCH(ci).match_keyword & vbTab
                    msg &= officialCH(ci).isOfficial & vbTab
                    msg &= officialCH(ci).CommunityID & vbCrLf
                    ci += 1
                End If
            Next
            log1write(msg.TrimEnd)
            If ci < 9 Then
                MsgBox("【エラー】" & ch_fname & "の内容が不正です")
            End If
        Else
            MsgBox("【エラー】" & ch_fname & "が見つかりませんでした")
        End If
    End Sub

    ''' <summary>
    ''' Returns "jk" plus the jk number for the jk_list row whose ServiceId equals sid. For example,
    ''' a row with ServiceId 211 and jkid 211 gives "jk211". It returns "" when no row matches, when
    ''' the row's jkid is 0 or negative, or when the lookup throws. Service ID 161 always yields
    ''' "jk161" if nothing else was found.
    ''' </summary>
    Function SidToJk(ByVal sid As Integer, ByVal chspace As Integer) As String
        Dim jknum As String = ""
        Try
            ' Boxes sid and compares it to each row through sidstructure.Equals. If jk_list is
            ' Nothing, the exception is swallowed by the Catch and the 161 fallback still applies.
            Dim ii As Integer = Array.IndexOf(jk_list, sid)
            If ii >= 0 Then
                Dim jk_id As Integer = jk_list(ii).jkid
                If jk_id > 0 Then
                    jknum = "jk" & jk_id.ToString
                End If
            End If
        Catch ex As Exception

        End Try
        If jknum.Length = 0 And sid = 161 Then
            jknum = "jk161"
        End If
        Return jknum
    End Function

    ''' <summary>
    ''' Loads ch_sid.txt, read as Shift_JIS, into jk_list, then merges a downloaded copy of the same
    ''' table. Rows from the download are appended when their service ID is unknown locally, and a
    ''' locally negative jkid is replaced by a positive one from the download. Any exception stops
    ''' the load with a warning; rows already stored stay in jk_list.
    ''' </summary>
    Sub ch_sid_load()
        Dim i As Integer = 0
        Const ch_fname As String = "ch_sid.txt"
        If file_exist(ch_fname) = 0 Then
            log1write("【警告】" & ch_fname & "が見つかりません。")
        Else
            Try
                Dim lines() As String
                lines = file2line(ch_fname, "shift_jis")
                If lines IsNot Nothing Then
                    For i = 0 To lines.Length - 1
                        ' Both ";" and "#" start a comment, and everything after the first one
                        ' found is dropped before the columns are split.
                        Dim ii As Integer = lines(i).IndexOf(";") 'コメント部分削除
                        If ii >= 0 Then
                            lines(i) = lines(i).Substring(0, ii)
                        End If
                        ii = lines(i).IndexOf("#") 'コメント部分削除
                        If ii >= 0 Then
                            lines(i) = lines(i).Substring(0, ii)
                        End If

                        Dim cols() As String = lines(i).Split(vbTab)
                        If cols Is Nothing Then Continue For
                        If cols.Length >= 5 Then
                            ' ReDim uses the line index, not a row counter, so the array keeps the
                            ' file's line positions and leaves gaps for non-data lines.
                            ReDim Preserve jk_list(i)
                            jk_list(i).jkid = Val(trim8(cols(0)))
                            jk_list(i).NicoId = Val(trim8(cols(1)))
                            ' Only the local file may give the service ID in hex with a 0x prefix.
                            ' The downloaded rows below are read with Val, so they must be
                            ' decimal.
                            jk_list(i).ServiceId = ParseHexOrDecimal(trim8(cols(2)))
                            jk_list(i).Region = trim8(cols(3))
                            jk_list(i).jigyousha = StrConv(trim8(cols(4)), VbStrConv.Wide)
                        End If
                    Next
                    log1write(ch_fname & "からニコニコ実況変換用データを読み込みました")
                End If
                ' The download is attempted only when jk_list exists. With no file, or with no
                ' usable rows in it, the merge step is skipped entirely.
                If Not jk_list Is Nothing Then
                    '最新のch_sid.txtをネットから取得する
                    Dim ch_sid As String = get_html_by_HttpWebRequest("http://ch-sid.example/tools/ch_sid.txt", "shift_jis", UserAgent_auto)
                    If ch_sid.Length > 0 Then
                        Dim net_lines() As String = Split(ch_sid, vbCrLf)
                        Dim msg As String = ""
                        For i2 As Integer = 0 To net_lines.Length - 1
                            Dim cols() As String = Split(net_lines(i2), vbTab)
                            If cols.Length >= 5 Then
                                ' Rows whose second column is exactly "15" are ignored.
                                If cols(1) <> "15" Then '実験局以外
                                    ' Val returns a Double. It is matched through
                                    ' sidstructure.Equals, which converts it to a string and back,
                                    ' so 1024 in the download finds a local row with ServiceId
                                    ' 1024.
                                    Dim ii2 As Integer = Array.IndexOf(jk_list, Val(cols(2)))
                                    If ii2 < 0 Then
                                        ' ファイル内実況未登録局(BS/CS)
                                        Dim ci As Integer = jk_list.Length
                                        ReDim Preserve jk_list(ci)
                                        jk_list(ci).jkid = Val(trim8(cols(0)))
                                        jk_list(ci).NicoId = Val(trim8(cols(1)))
                                        jk_list(ci).ServiceId = Val(trim8(cols(2)))
                                        jk_list(ci).Region = trim8(cols(3))
                                        jk_list(ci).jigyousha = StrConv(trim8(cols(4)), VbStrConv.Wide)
                                        msg &= "　　　　" & net_lines(i2) & vbCrLf
                                    Else
                                        ' Only a negative local jkid is overwritten. A local 0
                                        ' stays 0, and so does any local positive value, even if
                                        ' the download disagrees.
                                        If jk_list(ii2).jkid < 0 And Val(trim8(cols(0))) > 0 Then
                                            jk_list(ii2).jkid = Val(trim8(cols(0)))
                                            log1write("ch_sid.txt内実況未登録局(BS/CS)を追加しました。" & "jk" & jk_list(ii2).jkid & " " & jk_list(ii2).ServiceId & " " & jk_list(ii2).jigyousha)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        If msg.Length > 0 Then
                            log1write("ch_sid.txt未記載の放送局(BS/CS)を追加しました" & vbCrLf & msg.TrimEnd)
                        End If
                    Else
                        log1write("【エラー】ネット上のch_sid.txtの読み込みに失敗しました")
                    End If
                End If
            Catch ex As Exception
                log1write("【警告】" & ch_fname & "の読み込みに失敗しました。")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Turns a service ID column into an Integer. Text starting with 0x is parsed as hexadecimal,
    ''' so "0x400" gives 1024, and a parse failure gives -1. Anything else goes through Val, so
    ''' "1024" gives 1024 and non-numeric text gives 0.
    ''' </summary>
    Function ParseHexOrDecimal(ByVal s As String) As Integer
        Dim i As Integer = 0
        s = trim8(s)
        ' Only a lowercase 0x at the very start selects hex. "0X400" falls to Val and gives 0.
        If s.IndexOf("0x") = 0 Then
            Try
                If s.Length > 0 Then
                    ' Convert.ToInt32 with base 16 accepts the leading 0x itself, so the prefix
                    ' does not need stripping first.
                    i = Convert.ToInt32(s, 16)
                Else
                    i = -1
                End If
            Catch ex As Exception
                i = -1
            End Try
        Else
            i = Val(trim8(s))
        End If
        Return i
    End Function

    ''' <summary>
    ''' Returns a live watch URL for jknum, or "" if none is found. With test = 0 and jknum above
    ''' zero it follows the normal lookup chain. Any other combination, including jknum 0 or below
    ''' with test 0, takes the test branch and returns the newest watch link found on the live top
    ''' page.
    ''' </summary>
    Function get_jk_url(ByVal jknum As Integer, ByVal test As Integer) As String
        Dim jk_url As String = ""
        If test = 0 And jknum > 0 Then
            Dim isOfficial As Integer = 0
            Dim station_name As String = ""
            Dim keyword As String = ""
            ' Station name, keyword and official flag come from officialCH when it has the jk
            ' number. Otherwise the name comes from jk_list through jknum2jigyousha, converted to
            ' half-width, and serves as its own keyword with the flag set to 0. If officialCH is
            ' Nothing, all three stay empty and no URL is looked up.
            If officialCH IsNot Nothing Then
                Dim ii As Integer = Array.IndexOf(officialCH, jknum)
                If ii >= 0 Then
                    station_name = officialCH(ii).station_name
                    keyword = officialCH(ii).match_keyword.Trim
                    isOfficial = officialCH(ii).isOfficial
                Else
                    station_name = jknum2jigyousha(jknum)
                    station_name = abc123ToHankaku(station_name, 0)
                    keyword = station_name.Trim
                    isOfficial = 0
                End If
            End If

            log1write("放送局名=" & station_name)
            If station_name.Length > 0 Then
                Dim NowTime As DateTime = Now
                Dim utime As Integer = time2unix(NowTime)
                'キャッシュにURLがあれば過去データからURLを返す（ニコニコサーバーへの負荷軽減処理）
                'セッションの切り替わる時刻(4時00分)から20分以内に取得したキャッシュは使用しない
                If jk_urls IsNot Nothing Then
                    ' The cache boundary is the most recent 4:00. Before 4:00 it is yesterday's
                    ' 4:00, and from 4:00 onward it is today's. An entry counts only if it was
                    ' stored more than 20 minutes after that boundary. At 03:30, an entry from
                    ' 04:10 on the previous day is rejected, while one from 12:00 on the previous
                    ' day is used.
                    Dim ii As Integer = Array.IndexOf(jk_urls, jknum)
                    If ii >= 0 Then
                        Dim dt_4hour As DateTime = NowTime.ToString("yyyy/MM/dd 4:00")
                        Dim utime4hour As Integer = time2unix(dt_4hour)
                        If utime4hour > utime Then
                            dt_4hour = DateAdd(DateInterval.Day, -1, dt_4hour)
                            utime4hour = time2unix(dt_4hour)
                        End If
                        If jk_urls(ii).utime > utime4hour + 20 * 60 Then
                            jk_url = jk_urls(ii).url
                        End If
                    End If
                End If


                ' キャッシュがない場合
                If jk_url.Length = 0 Then
                    '次にいくつかのURL候補を取る
                    If isOfficial = 1 Then
                        ' The official flag picks the source: the channel page for 1, and the
                        ' community live list for anything else. Both depend on the ID column of
                        ' officialCH.
                        jk_url = get_niconicoLive_URL_official(jknum)
                    Else
                        jk_url = get_niconicoLive_URL_unofficial(jknum)
                    End If

                    'セッションの切り替わる4時台に本日のスレッドでなければパスする
                    If jk_url.Length > 0 And Hour(NowTime) = 4 Then
                        Dim sTitle As String = get_html_by_HttpWebRequest(jk_url, "UTF-8", UserAgent_auto)
                        Dim tmp As String = Year(NowTime).ToString & "年" & Month(NowTime).ToString & "月" & DateAndTime.Day(NowTime).ToString & "日"
                        If sTitle.IndexOf(tmp) < 0 Then
                            log1write("【エラー】本日のスレッドではありません。" & jk_url)
                            jk_url = ""
                        End If
                    End If

                    If jk_url.Length = 0 Then
                        ' The search page is the fallback for both kinds of station. It searches
                        ' for the station name with the fixed prefix and filters titles with the
                        ' keyword.
                        jk_url = get_niconicoLive_URL("ニコニコ実況 " & station_name, keyword, isOfficial)
                    End If

                    'セッションの切り替わる4時台に本日のスレッドでなければパスする
                    If jk_url.Length > 0 And Hour(NowTime) = 4 Then
                        Dim sTitle As String = get_html_by_HttpWebRequest(jk_url, "UTF-8", UserAgent_auto)
                        Dim tmp As String = Year(NowTime).ToString & "年" & Month(NowTime).ToString & "月" & DateAndTime.Day(NowTime).ToString & "日"
                        If sTitle.IndexOf(tmp) < 0 Then
                            log1write("【エラー】本日のスレッドではありません。" & jk_url)
                            jk_url = ""
                        End If
                    End If

                    '新しい実況番組のURLをキャッシュに追加
                    If use_LiveURL_cache = 1 And isOfficial = 1 And jk_url.Length > 0 Then
                        Dim ci As Integer = -1
                        If jk_urls IsNot Nothing Then
                            ci = Array.IndexOf(jk_urls, jknum)
                        End If
                        If ci < 0 Then
                            If jk_urls IsNot Nothing Then
                                ci = jk_urls.Length
                            Else
                                ci = 0
                            End If
                            ReDim Preserve jk_urls(ci)
                        End If
                        jk_urls(ci).jknum = jknum
                        jk_urls(ci).station_name = station_name
                        jk_urls(ci).url = jk_url
                        jk_urls(ci).utime = utime
                    End If

                End If
            End If
        Else
            'テストサーバー用
            Dim stemp As String = get_html_by_HttpWebRequest("https://live.nicovideo.jp/", "UTF-8", UserAgent_auto)
            ' The last watch link on the top page is taken. Its ID ends at an HTML-escaped quote
            ' or, failing that, at a plain quote. A query string and any trailing backslash are
            ' removed.
            Dim ii As Integer = stemp.LastIndexOf("live2.nicovideo.jp/watch/")
            Dim video_id As String = Instr_pickup(stemp, "/watch/", "&quot;", ii + 1, Integer.MaxValue)
            If video_id.Length = 0 Then
                video_id = Instr_pickup(stemp, "/watch/", Chr(34), ii + 1, Integer.MaxValue)
            End If
            If video_id.IndexOf("?") > 0 Then
                video_id = video_id.Substring(0, video_id.IndexOf("?"))
            End If
            video_id = video_id.TrimEnd("\"c)
            ' IDs that are empty or longer than 50 characters are rejected, so a bad extraction
            ' cannot return a huge or empty URL.
            If video_id.Length > 0 And video_id.Length <= 50 Then
                log1write("video_id=" & video_id)
                log1write("https://live2.nicovideo.jp/watch/" & video_id)
                jk_url = "https://live2.nicovideo.jp/watch/" & video_id
                log1write("ニコニコ生放送　テストページ　" & jk_url)
            Else
                log1write("【エラー】video_idが見つかりませんでした")
            End If
        End If
        Return jk_url
    End Function

    ''' <summary>
    ''' Searches current live programmes for station_name and returns the watch URL of the first
    ''' card that is on air and whose title matches match_keyword. A match from a free official
    ''' channel wins immediately. A match from any other card is returned only when isOfficial is 0
    ''' and no official card matched. Returns "" on failure.
    ''' </summary>
    Function get_niconicoLive_URL(station_name As String, match_keyword As String, isOfficial As Integer) As String
        Dim rtn As String = ""
        Dim NowTime As DateTime = Now
        Dim utime As Integer = time2unix(NowTime)
        'ページタイトルに局名を含むもの
        Dim sStationURL As String = ""
        ' utztm carries the current Unix time, so each request URL differs from the last one.
        Dim sStation As String = "https://live.nicovideo.jp/search?keyword=" & HttpUtility.UrlEncode(station_name) & "&status=onair&sortOrder=recentDesc&utztm=" & utime.ToString
        Dim S As String = ""
        Dim matchType As Integer

        ' With no keyword, the last space-separated word of the name is used. For example, "ニコニコ実況
        ' テレ玉" gives "テレ玉". Full-width spaces are turned into half-width spaces first so they also
        ' split.
        If match_keyword.Length = 0 Then
            Dim a() As String = station_name.Replace("　", " ").Trim.Split(" "c)
            match_keyword = a(a.Length - 1)
        End If

        S = get_html_by_HttpWebRequest(sStation, "UTF-8", UserAgent_auto)
        matchType = 1
        If S.Length > 0 Then
            ' The page carries escaped text, and Regex.Unescape turns it back into plain
            ' characters before the markers below are searched for.
            S = System.Text.RegularExpressions.Regex.Unescape(S)
        Else
            log1write("【エラー】ニコニコ生放送番組情報データ取得に失敗しました")
        End If


        ' Responses shorter than 300 characters are treated as invalid and logged.
        If S.Length >= 300 Then
            Dim i As Integer = -1, ii As Integer = -1
            i = S.IndexOf("class=""___program-card___", i + 1)
            If i >= 0 Then
                log1write("■探索キーワード1=" & match_keyword)

                Dim sPublicDomain As String = ""
                ' Each card is the slice from one card marker to the next, or to the end of the
                ' page for the last card. A failure inside one card is logged and the loop moves
                ' on to the next card.
                While i > 0
                    Try
                        ii = S.IndexOf("class=""___program-card___", i + 1)
                        If ii < 0 Then ii = S.Length
                        Dim sSUBS As String = S.Substring(i, ii - i)

                        Dim sVC As String = Instr_pickup(sSUBS, "watch/", Chr(34), 0, Integer.MaxValue)
                        ' The title attribute has any tags removed before matching.
                        Dim sTitle As String = System.Text.RegularExpressions.Regex.Replace(Instr_pickup(sSUBS, "title=""", Chr(34), 0, Integer.MaxValue), "<.*?>", String.Empty).Trim

                        Dim ii3 As Integer = sSUBS.IndexOf("___status-label-live___")
                        Dim sOnAir As String = ""
                        If ii3 > 0 Then sOnAir = Instr_pickup(sSUBS, ">", "<", ii3, Integer.MaxValue)

                        Dim sCh As String = ""
                        ii3 = sSUBS.LastIndexOf("___program-card-provider-name-link___")
                        If ii3 > 0 Then
                            sCh = Instr_pickup(sSUBS, ">", "<", ii3, Integer.MaxValue).Trim
                            sCh = System.Text.RegularExpressions.Regex.Replace(sCh, "<.*?>", "").Trim
                        End If
                        Dim t As String = Instr_pickup(sSUBS, "___program-card-provider-name-link___", "___program-card-provider-name-link___", 0, Integer.MaxValue)
                        ' A card is treated as official when its slice links to a channel whose ID
                        ' starts with ch2646 or ch2647. A card is live only when its status label
                        ' reads exactly LIVE.
                        If t.IndexOf("/ch2646") > 0 Or t.IndexOf("/ch2647") > 0 Then  '無料放送局

                            sCh = "公式"
                        End If
                        If sCh.Length = 0 Then
                            sCh = "不明"
                        End If
                        Dim is_official = 0
                        If sSUBS.IndexOf("/ch2646") > 0 Or sSUBS.IndexOf("/ch2647") > 0 Then
                            '無料放送局
                            is_official = 1
                        End If

                        If sOnAir = "LIVE" And sVC.Length > 0 Then
                            ' matchType stays 1 for every card. is_match_title_keyword receives it
                            ' ByVal, so the second keyword form is logged once per card.
                            Dim is_match_title_result As Integer = is_match_title_keyword(sTitle, match_keyword, matchType)
                            If is_match_title_result = 1 Then
                                If is_official = 1 Then
                                    sStationURL = "https://live2.nicovideo.jp/watch/" & sVC
                                    Exit While
                                Else
                                    If sPublicDomain.Length = 0 Then
                                        sPublicDomain = "https://live2.nicovideo.jp/watch/" & sVC
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        log1write("■【エラー】ニコニコ生放送番組表取得に失敗しました。" & ex.Message)
                    End Try
                    i = S.IndexOf("class=""___program-card___", i + 1)
                End While
                If isOfficial = 0 And sStationURL.Length = 0 And sPublicDomain.Length > 0 Then
                    '非公式チャンネル
                    '無料番組を返す
                    sStationURL = sPublicDomain
                End If
            Else
                If isOfficial = 1 Then
                    log1write("■【エラー】ニコニコ生放送のページ仕様が変更された可能性があります。実況ページ情報が取得出来ませんでした")
                End If
            End If
        Else
            log1write("■【エラー】取得したニコニコ生放送番組表が不正です。")
        End If

        If sStationURL.Length > 0 Then
            log1write("■検索ページから実況URLを取得しました。" & sStationURL)
            rtn = sStationURL
        End If
        Return rtn
    End Function


    ''' <summary>
    ''' Returns 1 when title satisfies the keyword expression according to M_is_match. Otherwise it
    ''' retries after normalising both strings: lower case, full-width characters, half-width
    ''' spaces, half-width parentheses, and the words or, and and not in ASCII so the expression
    ''' syntax survives. For example, keyword "tvk" and title "TVK ..." both become "ｔｖｋ", so they
    ''' match on the retry.
    ''' </summary>
    Function is_match_title_keyword(title As String, match_keyword As String, match_first As Integer) As Integer
        log1write("ページタイトル " & title)

        Dim rtn = M_is_match(title, match_keyword)
        If rtn = 1 Then
            log1write("マッチ結果 ○ " & title)
        End If
        If rtn <= 0 Then
            Dim title2 As String = StrConv(title.ToLower, VbStrConv.Wide).Replace("　", " ")
            Dim match_keyword2 As String = StrConv(match_keyword.ToLower, VbStrConv.Wide).Replace("　", " ")
            match_keyword2 = match_keyword2.Replace("（", "(").Replace("）", ")")
            match_keyword2 = match_keyword2.Replace(" ｏｒ ", " or ").Replace(" ａｎｄ ", " and ").Replace(" ｎｏｔ ", " not ").Replace(" ｎｏｔ(", " not(")
            ' The retry runs only when normalisation changed the keyword or the title. Otherwise
            ' the first result, 0 or below, is returned as it is.
            If match_keyword2 <> match_keyword Or title2 <> title Then
                If match_first = 1 Then
                    log1write("探索キーワード2=" & match_keyword2)
                    ' match_first is ByVal, so clearing it affects only this call and not the
                    ' caller's variable.
                    match_first = 0
                End If
                rtn = M_is_match(title2, match_keyword2)
                Dim sutext As String = "×"
                If rtn = 1 Then
                    sutext = "○"
                End If
                log1write("探索結果 " & sutext & " " & title2)
            End If
        End If
        Return rtn
    End Function


    ''' <summary>
    ''' Finds a live URL for a jk number whose officialCH ID starts with "co", using the community
    ''' live list API. It fetches 30 entries per request, up to 10 requests, with offsets 0 to 270.
    ''' It returns "" when the ID is missing or of another kind, or when no ON_AIR entry with a
    ''' single watch link is found.
    ''' </summary>
    Function get_niconicoLive_URL_unofficial(ByVal jknum As Integer) As String
        Dim jk_url As String = ""
        If jknum > 0 Then
            If officialCH IsNot Nothing Then
                Dim ii As Integer = Array.IndexOf(officialCH, jknum)
                If ii >= 0 Then
                    Dim com_id As String = officialCH(ii).CommunityID
                    If com_id Is Nothing Then com_id = ""
                    If com_id.IndexOf("co") = 0 Then
                        Dim jk_url2 As String = ""
                        Dim getOffset As Integer = 0
                        Dim continue_flag As Integer = 0
                        Dim loop_count As Integer = 10
                        While continue_flag = 0 And loop_count > 0
                            ' The numeric part of the ID is inserted into the API path, and utsdf
                            ' carries the current Unix time so each request URL differs.
                            Dim cURL As String = "https://com.nicovideo.jp/api/v1/communities/" & com_id.Replace("co", "") & "/lives.json?limit=30&offset=" & getOffset.ToString & "&utsdf=" & time2unix(Now).ToString
                            Dim S As String = get_html_by_HttpWebRequest(cURL, "UTF-8", UserAgent_auto)
                            Dim ii2 As Integer = S.IndexOf("""lives"":")
                            If ii2 > 0 Then
                                ii2 = S.IndexOf("""id"":", ii2)
                                ' Each entry spans from one "id": key to the next, or to the end
                                ' of the response. The first entry with status ON_AIR supplies the
                                ' URL, and the first with ENDED stops the whole search. Entries
                                ' with any other status are skipped.
                                While ii2 > 0
                                    Dim ii3 As Integer = S.IndexOf("""id"":", ii2 + 1)
                                    If ii3 < 0 Then
                                        ii3 = S.Length - 1
                                    End If
                                    Dim status As String = Instr_pickup(S, """status"":""", """", ii2, ii3)
                                    If status = "ON_AIR" Then
                                        jk_url2 = Instr_pickup(S, """watch_url"":""", """", ii2, ii3)
                                        ' The JSON escapes slashes as \/, so they are turned back
                                        ' into plain slashes.
                                        jk_url2 = jk_url2.Replace("\/", "/")
                                        continue_flag = 1
                                        Exit While
                                    ElseIf status = "ENDED" Then
                                        continue_flag = -1
                                        Exit While
                                    End If
                                    ii2 = S.IndexOf("""id"":", ii2 + 1)
                                End While
                            Else
                                'lives情報がないとき 終了
                                continue_flag = -2
                                Exit While
                            End If
                            ' A response with no lives key, or any decision above, ends the
                            ' paging. Only a page containing neither ON_AIR nor ENDED leads to the
                            ' next offset.
                            If continue_flag <> 0 Then
                                Exit While
                            End If
                            getOffset += 30
                            loop_count -= 1
                        End While
                        ' The URL is accepted only if "/watch/" occurs exactly once in it.
                        If count_str(jk_url2, "/watch/") = 1 Then
                            jk_url = jk_url2
                            log1write("jk" & jknum.ToString & " コミュニティAPIから視聴URLを取得しました")
                        End If
                        If loop_count <= 0 Then
                            log1write("【エラー】おかしなコミュニティAPI動作です")
                        End If
                    End If
                End If
            End If
        End If
        Return jk_url
    End Function

    ''' <summary>
    ''' Finds a live URL for an official station from its channel page. The channel number comes
    ''' from an officialCH ID starting with "ch", or from the fallback table. The channel page links
    ''' to a jk page, and that page is scanned for the first programme marked on air. Returns ""
    ''' when any step finds nothing.
    ''' </summary>
    Function get_niconicoLive_URL_official(ByVal jknum As Integer) As String
        Dim jk_url As String = ""
        Dim ch_num As Integer = 0
        If officialCH IsNot Nothing Then
            Dim ii As Integer = Array.IndexOf(officialCH, jknum)
            If ii >= 0 Then
                If officialCH(ii).CommunityID.IndexOf("ch") = 0 Then
                    ch_num = Val(officialCH(ii).CommunityID.Replace("ch", ""))
                End If
            End If
        End If
        If ch_num = 0 Then
            ' The fallback covers only the jk numbers listed. Any other number, including 3,
            ' leaves ch_num at 0, and that case is logged as an error below.
            Select Case jknum '実況チャンネル id
                Case 1
                    ch_num = 2646436
                Case 2
                    ch_num = 2646437
                Case 4
                    ch_num = 2646438
                Case 5
                    ch_num = 2646439
                Case 6
                    ch_num = 2646440
                Case 7
                    ch_num = 2646441
                Case 8
                    ch_num = 2646442
                Case 9
                    ch_num = 2646485
                Case 101
                    ch_num = 2647992
                Case 211
                    ch_num = 2646846
                Case 3
            End Select
        End If
        If ch_num > 0 Then
            Dim s As String = get_html_by_HttpWebRequest("https://ch.nicovideo.jp/ch" & ch_num.ToString, "UTF-8", UserAgent_auto)
            ' Takes the text between the jk page link prefix and the next quote. It must be
            ' numeric before the jk page is requested.
            Dim st As String = Instr_pickup(s, "https://ch.nicovideo.jp/jk", """", 0, Integer.MaxValue)
            If IsNumeric(st) Then
                s = get_html_by_HttpWebRequest("https://ch.nicovideo.jp/jk" & st & "?utsdf=" & time2unix(Now).ToString, "UTF-8", UserAgent_auto)
                Dim ii As Integer = s.IndexOf("live-title")
                Dim ii2 As Integer
                ' Each programme block runs from one live-title marker to the next, cut short at
                ' an earlier description marker. The first block that contains onair" decides the
                ' result, and the loop exits even if its URL is rejected.
                While ii > 0
                    ii2 = s.IndexOf("live-title", ii + 1)
                    Dim ii3 As Integer = s.IndexOf("description", ii + 1)
                    If ii2 < 0 Then
                        ii2 = s.Length - 1
                    End If
                    If ii3 < ii2 And ii3 > 0 Then ii2 = ii3
                    Dim ii4 As Integer = s.IndexOf("onair""", ii)
                    If ii4 > ii And ii4 < ii2 Then
                        jk_url = Instr_pickup(s, "https://", """", ii, ii2)
                        If count_str(jk_url, "/watch/") = 1 And jk_url.IndexOf("/watch/ch") < 0 Then
                            jk_url = "https://" & jk_url
                        Else
                            jk_url = ""
                        End If
                        Exit While
                    End If
                    ii = s.IndexOf("live-title", ii + 1)
                End While
            End If
        Else
            log1write("【エラー】jk" & jknum.ToString & "に対するチャンネルIDが見つかりませんでした")
        End If
        If jk_url.Length > 0 Then
            log1write("jk" & jknum.ToString & " チャンネルページから実況URLを取得しました")
        Else
            log1write("jk" & jknum.ToString & " チャンネルページに実況URLが見つかりませんでした")
        End If
        Return jk_url
    End Function

    ''' <summary>
    ''' Returns the operator name stored in jk_list, already full-width, for the first row whose
    ''' jkid equals jknum. Only numbers above 8 are searched, so 1 to 8 return "" unless the rule
    ''' below applies. get_jk_url uses this name to search when officialCH lacks the number.
    ''' </summary>
    Public Function jknum2jigyousha(ByVal jknum As Integer) As String
        Dim rtn As String = ""
        If jknum > 8 Then
            Dim i As Integer = 0
            If jk_list IsNot Nothing Then
                For i = 0 To jk_list.Length - 1
                    If jknum = jk_list(i).jkid Then
                        rtn = jk_list(i).jigyousha
                        Exit For
                    End If
                Next
            End If
        End If

        ' For jk 161, one particular stored operator name, in either full-width or half-width, is
        ' replaced with the name that the default official_jk.txt table uses for that number.
        If jknum = 161 And (rtn = "ＱＶＣ" Or rtn = "QVC") Then
            rtn = "BS-TBS"
        End If
        Return rtn
    End Function

End Module
