''' <summary>
''' Shows hand-made pages in the shared Form1's WebView2 and captures the script the program prints
''' to the console. A page whose HTML still ends in a script element counts as not yet loaded, so it
''' must get no restyle within three seconds. The same page without the script must soon get a
''' script that fixes the comment textarea to the top left, 32 px high, above everything else.
''' </summary>
<Collection("Form1")>
Public Class RestyleTests
    Private ReadOnly fx As FormFixture

    Public Sub New(fx As FormFixture)
        Me.fx = fx
    End Sub

    Private Sub Show(html As String)
        fx.Form.Invoke(Sub() fx.Form.WebView21.NavigateToString(html))
    End Sub

    <Fact>
    Public Sub ATitleChangePinsTheCommentBoxOnceThePageHasLoaded()
        Dim printed As New StringWriter()
        Dim out As TextWriter = Console.Out
        Console.SetOut(TextWriter.Synchronized(printed))
        Try
            ' A page still ending in its scripts is not loaded yet: no restyle.
            Show("<html><head><title>読み込み中</title></head><body><textarea name=""comment""></textarea><script></script></body></html>")
            Thread.Sleep(3000)
            Assert.DoesNotContain("setAttribute", printed.ToString())
            Show("<html><head><title>読み込み済み</title></head><body><textarea name=""comment""></textarea></body></html>")
            FormFixture.WaitFor(Function() printed.ToString().Contains("var cs1 = document.getElementsByName('comment');cs1[0].setAttribute('style', 'position: fixed; left: 0; top: 0; z-index: 2147483647; height: 32px;');"), "the restyle")
        Finally
            Console.SetOut(out)
            ' Timer1 opens the requested live again for the other tests.
            fx.Form.Invoke(Sub() WebView21_URL_last = "")
        End Try
    End Sub
End Class
