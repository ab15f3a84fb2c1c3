''' <summary>Needs the nicovideo stand-in that stubs/setup.sh starts.</summary>
Public Class LiveUrlTests
    ''' <summary>
    ''' get_jk_url is expected to reach each live by a different route, told apart by the log line
    ''' it writes: the channel page for jk1, the community API for jk141 and the search for jk101.
    ''' </summary>
    <Fact>
    Public Sub GetJkUrlFindsTheLiveByChannelPagesLivesJsonAndTheSearch()
        F_set_ppath4program()
        official_ch_load()
        ch_sid_load()
        jk_urls = Nothing
        Assert.Equal("https://live.nicovideo.jp/watch/lv1001", get_jk_url(1, 0))
        Assert.Contains("jk1 チャンネルページから実況URLを取得しました", log1)
        Assert.Equal("https://live.nicovideo.jp/watch/lv2001", get_jk_url(141, 0))
        Assert.Contains("jk141 コミュニティAPIから視聴URLを取得しました", log1)
        Assert.Equal("https://live2.nicovideo.jp/watch/lv3001", get_jk_url(101, 0))
        Assert.Contains("探索結果 × ", log1)
        ' When no route finds a live, the result is an empty string.
        Assert.Equal("", get_jk_url(2, 0))
    End Sub
End Class
