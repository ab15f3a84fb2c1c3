Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts Form1 on its own UI thread, as the program does, from a first start's files, and
''' closes it at the end as the tray menu's 閉じる does.
''' </summary>
Public Class FormFixture
    Implements IDisposable

    Public Form As NicoServTemp.Form1
    Public IdlePageShown As Boolean

    Public Sub New()
        F_set_ppath4program()
        For Each f As String In {"NicoServTemp.ini", "official_jk.txt", "window_status.txt", "NicoServTemp.log"}
            File.Delete(f)
        Next
        NicoChannel = 0 ' as at the program's start; other tests set it
        Dim shown As New ManualResetEventSlim()
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     Form = New NicoServTemp.Form1()
                                     AddHandler Form.Shown, Sub() shown.Set()
                                     Application.Run(Form)
                                 Catch ex As Exception
                                     failure = ex
                                     shown.Set()
                                 End Try
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(shown.Wait(60000) AndAlso failure Is Nothing, "Form1 did not show: " & failure?.ToString() & log1.Substring(Math.Max(0, log1.Length - 600)))
        WaitFor(Function() WebView21_html.Contains("待機中"), "the idle page")
        IdlePageShown = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Invoke(Sub()
                        close2min = 0
                        Form.Close()
                    End Sub)
    End Sub

    ''' <summary>A GET to the program's HTTP server, as TvtComment sends it.</summary>
    Public Shared Function GetText(url As String) As String
        Using wc As New WebClient()
            wc.Encoding = Encoding.UTF8
            Return wc.DownloadString(url)
        End Using
    End Function

    ''' <summary>Waits up to 30 s for a condition that the program's threads bring about.</summary>
    Public Shared Sub WaitFor(cond As Func(Of Boolean), what As String)
        Dim limit As Date = Now.AddSeconds(30)
        While Not cond()
            Assert.True(Now < limit, "timed out waiting for " & what)
            Thread.Sleep(200)
        End While
    End Sub
End Class

<CollectionDefinition("Form1")>
Public Class FormCollection
    Implements ICollectionFixture(Of FormFixture)
End Class
