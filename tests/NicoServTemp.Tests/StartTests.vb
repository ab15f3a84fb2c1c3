Imports System.Windows.Forms

''' <summary>
''' Shares the fixture's one Form1, so these checks see a first start with no ini, official_jk.txt,
''' window state or log file beforehand.
''' </summary>
<Collection("Form1")>
Public Class StartTests
    Private ReadOnly fx As FormFixture

    Public Sub New(fx As FormFixture)
        Me.fx = fx
    End Sub

    <Fact>
    Public Sub FirstStartReadsItsFilesServesHttpAndOpensCompact()
        Assert.True(File.Exists("NicoServTemp.ini"))
        Assert.Contains("設定ファイルとして NicoServTemp.ini を読み込みました", log1)
        Assert.Contains("ch_sid.txtからニコニコ実況変換用データを読み込みました", log1)
        Assert.Contains("official_jk.txtを作成しました", log1)
        Assert.Contains("HTTPサーバーを起動しました。port:40025", log1)
        Assert.Equal(19, officialCH.Length)
        ' The window shrinks to its compact 32-pixel client height after being shown, not at once,
        ' so the height is polled.
        FormFixture.WaitFor(Function() fx.Form.ClientSize.Height <= 32, "the compact window")
        Assert.Equal(480, fx.Form.Width)
        Assert.True(fx.IdlePageShown)
        Assert.Contains("HTTPサーバーを起動しました", FormFixture.GetText("http://127.0.0.1:40025/WI_SHOW_LOG.html"))
    End Sub
End Class
