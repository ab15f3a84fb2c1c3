Imports System.Text.RegularExpressions

''' <summary>TvtComment's comment path through the running Form1 and the nicovideo stand-in.</summary>
<Collection("Form1")>
Public Class CommentPathTests
    ''' <summary>
    ''' The last field of temp names the break put between chat lines, crlf here.
    ''' </summary>
    Private Const Ask As String = "http://127.0.0.1:40025/WI_TVT_GET_NICO_COMMENTS.html?temp=jk1,0,1,crlf"

    ''' <summary>
    ''' The fixture is taken only so xUnit starts the shared Form1 for this collection; nothing
    ''' keeps it.
    ''' </summary>
    Public Sub New(fx As FormFixture)
    End Sub

    Private Shared Sub PostToLive(text As String)
        Using wc As New WebClient()
            wc.Encoding = Encoding.UTF8
            wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            wc.UploadString("https://live.nicovideo.jp/watch/lv1001", "comment=" & Uri.EscapeDataString(text))
        End Using
    End Sub

    ''' <summary>Asks as TvtComment does, every second, until the replies so far hold every text.</summary>
    Private Shared Function AskUntil(ParamArray texts As String()) As String
        Dim replies As String = ""
        ' Replies are joined because each ask returns only comments not yet sent, so the texts may
        ' arrive over several asks.
        FormFixture.WaitFor(Function()
                                replies &= FormFixture.GetText(Ask)
                                Thread.Sleep(1000)
                                Return texts.All(Function(t) replies.Contains(">" & t & "</chat>"))
                            End Function, "the comments")
        Return replies
    End Function

    <Fact>
    Public Sub CommentsPostedToTheLiveComeBackOnceAsChatLines()
        Dim tag As String = Guid.NewGuid().ToString("N").Substring(0, 6)
        ' With no texts the wait ends after one ask, which takes up comments already waiting.
        AskUntil()
        PostToLive("一つ目" & tag)
        PostToLive("二つ目" & tag)
        Dim replies As String = AskUntil("一つ目" & tag, "二つ目" & tag)
        Dim m As Match = Regex.Match(replies, "<chat thread=""N_jk1_\d{6}"" no=""(\d+)"" vpos=""\d+"" date=""\d+"" mail=""184"" user_id=""N\d+"" anonymity=""1"">一つ目" & tag & "</chat>[\r\n]+<chat [^>]*no=""(\d+)""[^>]*>二つ目" & tag & "</chat>")
        Assert.True(m.Success, replies)
        ' The two posts must come back numbered one after the other.
        Assert.Equal(CInt(m.Groups(1).Value) + 1, CInt(m.Groups(2).Value))

        PostToLive("三つ目" & tag)
        ' One more ask is added so a second delivery of the third comment would be counted.
        replies = AskUntil("三つ目" & tag) & FormFixture.GetText(Ask)
        Assert.DoesNotContain("一つ目" & tag, replies)
        Assert.Equal(1, Regex.Matches(replies, "三つ目" & tag).Count)
    End Sub
End Class
