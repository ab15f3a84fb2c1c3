Public Class CommentReplyTests
    Private Shared Function Comment(num As Integer, utime As Integer, text As String) As NicoCommentsStructure
        Dim c As New NicoCommentsStructure()
        c.Num = num
        c.utime = utime
        c.comment = text
        Return c
    End Function

    <Fact>
    Public Sub RepliesWithTheLastTenSecondsNewOnesOnlyAndResolvesSidAndFsid()
        F_set_ppath4program()
        ch_sid_load()
        Dim w As New WebRemocon("", 0)
        Dim now As Integer = time2unix(DateTime.Now)
        NicoChannel = 1
        NicoOpenTime = now - 100
        NicoLastIndex = -1
        NicoComments = {Comment(6, now - 2, "一つ目")}

        Assert.Matches("^<chat thread=""N_jk1_\d{6}"" no=""6"" vpos=""\d+"" date=""" & (now - 2) & """ mail=""184"" user_id=""N6"" anonymity=""1"">一つ目</chat>$", w.WI_TVT_GET_NICO_COMMENTS("jk1,0,1,crlf"))
        ' Comment 6 went out on the first call, so nothing is left to send.
        Assert.Equal("", w.WI_TVT_GET_NICO_COMMENTS("jk1,0,1,crlf"))

        ' Comment 7 is new but 30 seconds old, so only 8 and 9 come back.
        NicoComments = NicoComments.Concat({Comment(7, now - 30, "古い"), Comment(8, now - 1, "二つ目"), Comment(9, now, "三つ目")}).ToArray()
        Assert.Matches("^<chat [^>]* no=""8"" [^>]*>二つ目</chat>\r\n<chat [^>]* no=""9"" [^>]*>三つ目</chat>$", w.WI_TVT_GET_NICO_COMMENTS("jk1,0,1,crlf"))
        NicoComments = NicoComments.Concat({Comment(10, now, "四つ目")}).ToArray()
        Assert.Matches("^<chat [^>]* no=""10"" [^>]*>四つ目</chat>$", w.WI_TVT_GET_NICO_COMMENTS("sid1024,0,1,lf"))
        NicoComments = NicoComments.Concat({Comment(11, now, "五つ目"), Comment(12, now, "六つ目")}).ToArray()
        ' cr joins the two lines with a bare CR.
        Assert.Matches("^<chat [^>]* no=""11"" [^>]*>五つ目</chat>\r<chat [^>]* no=""12"" [^>]*>六つ目</chat>$", w.WI_TVT_GET_NICO_COMMENTS("fsid" & (32736L * 65536 + 1024) & ",0,1,cr"))
    End Sub
End Class
