Imports System.Web

''' <summary>Needs the nicovideo stand-in started logged in, as stubs/setup.sh does.</summary>
<Collection("Form1")>
Public Class PostChatTests
    Public Sub New(fx As FormFixture)
    End Sub

    <Fact>
    Public Sub PostChatFillsTheCommentBoxAndClicksSubmit()
        ' The comments request is sent again on every poll. The wait ends once the WebView's HTML
        ' holds jk1's live lv1001 and a submit button whose class begins with ___submit-button___.
        FormFixture.WaitFor(Function()
                                FormFixture.GetText("http://127.0.0.1:40025/WI_TVT_GET_NICO_COMMENTS.html?temp=jk1,0,1,crlf")
                                Return WebView21_html.Contains("lv1001") AndAlso WebView21_html.Contains("___submit-button___")
                            End Function, "jk1's live")
        ' The single and double quotes check that the text is escaped for JavaScript. The random
        ' suffix means that only this run's post can match in the captured output.
        Dim text As String = "投稿'テスト""" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim printed As New StringWriter()
        Dim out As TextWriter = Console.Out
        ' The posting script is printed to the console, so the console is captured. It is
        ' synchronized because the program's own threads write to it.
        Console.SetOut(TextWriter.Synchronized(printed))
        Try
            Dim reply As String = FormFixture.GetText("http://127.0.0.1:40025/WI_TVT_POST_CHAT.html?temp=" & Uri.EscapeDataString(text))
            ' The POST_CHAT reply should be empty apart from whitespace and a leading byte-order
            ' mark.
            Assert.Equal("", reply.Trim().TrimStart(ChrW(&HFEFF)))
            FormFixture.WaitFor(Function() printed.ToString().Contains(HttpUtility.JavaScriptStringEncode(text)), "the posting script")
        Finally
            Console.SetOut(out)
        End Try
        ' The printed script sets the comment box's value and clicks the element whose class was
        ' read from the page.
        Assert.Contains("var cs1 = document.getElementsByName('comment');cs1[0].value = '" & HttpUtility.JavaScriptStringEncode(text) & "';var cs2 = document.getElementsByClassName('___submit-button___cg2b2');cs2[0].click();", printed.ToString())
        Assert.Contains("form_class=___submit-button___cg2b2", log1)
    End Sub
End Class
