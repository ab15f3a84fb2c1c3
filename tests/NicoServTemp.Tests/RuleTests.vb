''' <summary>
''' Checks the title-matching rules, the ini reader and the official channel list, none of which
''' need Form1. In M_is_match, space-separated terms must all be present and "or" gives
''' alternatives. "not" negates only the next term or parenthesized group, so "BS1 not スポーツ 映画"
''' rejects "BS1 スポーツ" while "not (スポーツ 映画)" accepts it. A blank condition matches anything.
''' M_is_match is strict about full-width characters and letter case, but is_match_title_keyword
''' given 1 matches the same pair. read_ini drops trailing ";" or "#" comments and surrounding
''' quotes, and gives absent keys their defaults. When the file is missing, read_ini writes a
''' default file. official_ch_load adds the community-ID column and the newer BS1 condition to an
''' older file. It also appends the missing channels after the existing ones and builds 19 entries
''' when there is no file.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub MatchConditionsCombineAndOrNotAndParentheses()
        Assert.Equal(1, M_is_match("ニコニコ実況 NHK BS1", "NHK BS1"))
        Assert.Equal(0, M_is_match("ニコニコ実況 NHK総合", "NHK BS1"))
        Assert.Equal(1, M_is_match("BSTBS 実況", "BS-TBS or BSTBS"))
        Assert.Equal(0, M_is_match("BSフジ 実況", "BS-TBS or BSTBS"))
        Assert.Equal(0, M_is_match("WORLD 実況", "BS-TBS or BSTBS"))
        Assert.Equal(0, M_is_match("BSフジ 実況", "or BSTBS"))
        Assert.Equal(1, M_is_match("NHK BS1 実況", "BS1 not (BS11 or BS12)"))
        Assert.Equal(0, M_is_match("BS11 実況", "BS1 not (BS11 or BS12)"))
        Assert.Equal(0, M_is_match("BS12 実況", "BS1 not (BS11 or BS12)"))
        Assert.Equal(0, M_is_match("BS1 スポーツ", "BS1 not スポーツ 映画"))
        Assert.Equal(1, M_is_match("BS1 スポーツ", "BS1 not (スポーツ 映画)"))
        Assert.Equal(1, M_is_match("なんでも", "　"))
        Assert.Equal(0, M_is_match("ＮＨＫ ＢＳ１ 実況", "nhk BS1 not (BS11 or BS12)"))
        Assert.Equal(1, is_match_title_keyword("ＮＨＫ ＢＳ１ 実況", "nhk BS1 not (BS11 or BS12)", 1))
    End Sub

    <Fact>
    Public Sub ReadIniTakesItsKeysAndCopiesTheDefaultWhenAbsent()
        F_set_ppath4program()
        File.WriteAllText("NicoServTemp.ini", "debug_mode = 1 ; full layout" & vbCrLf & "getchannels_URL=""http://x.example/getchannels""" & vbCrLf & "close2min=0 # closes" & vbCrLf & "other=5" & vbCrLf, Encoding.GetEncoding("shift_jis"))
        S_wwwroot = ""
        S_wwwport = 0
        read_ini()
        Assert.Equal(1, debug_mode)
        Assert.Equal("http://x.example/getchannels", getchannels_URL)
        Assert.Equal(0, close2min)
        Assert.Equal(40025, S_wwwport)
        Assert.Equal(Path.Combine(Directory.GetCurrentDirectory(), "html"), S_wwwroot)

        File.Delete("NicoServTemp.ini")
        read_ini()
        Assert.True(File.Exists("NicoServTemp.ini"))
        Assert.Equal(0, debug_mode)
        Assert.Equal("https://jikkyo.tsukumijima.net/namami/api/v2_app/getchannels", getchannels_URL)
        Assert.Equal(1, close2min)
    End Sub

    <Fact>
    Public Sub OfficialChLoadBringsAnOlderFileUpToDate()
        F_set_ppath4program()
        Dim old As String = ";jk番号   検索キーワード   マッチ条件   公式=1" & vbCrLf
        For Each n As String In {"1", "2", "4", "5", "6", "7", "8", "211"}
            old &= n & vbTab & "局" & n & vbTab & "局" & n & vbTab & "1" & vbCrLf
        Next
        old &= "101" & vbTab & "NHK BS1" & vbTab & "BS1 not BS11" & vbTab & "1" & vbCrLf
        File.WriteAllText("official_jk.txt", old, Encoding.UTF8)
        official_ch_load()
        Dim s As String = File.ReadAllText("official_jk.txt", Encoding.UTF8)
        Assert.Contains(";jk番号   検索キーワード   マッチ条件   公式=1   コミュニティID", s)
        Assert.Contains("1" & vbTab & "局1" & vbTab & "局1" & vbTab & "1" & vbTab & "ch2646436" & vbCrLf, s)
        Assert.Contains("101" & vbTab & "NHK BS1" & vbTab & "BS1 not (BS11 or BS12)" & vbTab & "1" & vbTab & "co5214081" & vbCrLf, s)
        Assert.Equal({1, 2, 4, 5, 6, 7, 8, 211, 101, 9, 10, 11, 333}, officialCH.Select(Function(c) c.jknum).ToArray())
        Assert.Equal("co5245469", officialCH(12).CommunityID)
        File.Delete("official_jk.txt")
        official_ch_load()
        Assert.Equal(19, officialCH.Length)
    End Sub
End Class
