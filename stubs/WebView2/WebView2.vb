' Stand-in for the WebView2 control (Edge's renderer, which runs only on Windows). It loads a
' page over HTTP(S) and hands its HTML back the way the control serializes it, but it runs no
' JavaScript: any other script is printed on standard output and answered with "null".
Imports System.ComponentModel
Imports System.Drawing
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms

Namespace Microsoft.Web.WebView2.Core
    Public Enum CoreWebView2WebErrorStatus
        Unknown = 0
        ConnectionAborted = 9
        CannotConnect = 12
    End Enum

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean
        Public ReadOnly Property WebErrorStatus As CoreWebView2WebErrorStatus
        Public Sub New(isSuccess As Boolean, status As CoreWebView2WebErrorStatus)
            Me.IsSuccess = isSuccess
            WebErrorStatus = status
        End Sub
    End Class

    Public Class CoreWebView2
        Private ReadOnly _owner As WinForms.WebView2
        Private _url As String = Nothing
        Private _html As String = ""
        Private _reading As Task(Of String)
        Private _readingUrl As String

        Friend Sub New(owner As WinForms.WebView2)
            _owner = owner
        End Sub

        ''' <summary>The page's &lt;title&gt;, "" without one.</summary>
        Public ReadOnly Property DocumentTitle As String
            Get
                Return WebUtility.HtmlDecode(Regex.Match(_html, "<title>(.*?)</title>", RegexOptions.Singleline Or RegexOptions.IgnoreCase).Groups(1).Value)
            End Get
        End Property

        Public Sub Navigate(uri As String)
            _url = uri
            Dim ctx As SynchronizationContext = SynchronizationContext.Current
            Document().ContinueWith(Sub(t)
                                        Dim status As CoreWebView2WebErrorStatus = CoreWebView2WebErrorStatus.Unknown
                                        Dim ex As WebException = TryCast(t.Exception?.InnerException, WebException)
                                        If ex IsNot Nothing AndAlso ex.Response Is Nothing Then status = CoreWebView2WebErrorStatus.CannotConnect
                                        _owner.RaiseCompleted(ctx, New CoreWebView2NavigationCompletedEventArgs(Not t.IsFaulted, status))
                                    End Sub)
        End Sub

        Friend Sub LoadString(html As String, ctx As SynchronizationContext)
            _url = Nothing
            _html = html
            _owner.RaiseCompleted(ctx, New CoreWebView2NavigationCompletedEventArgs(True, CoreWebView2WebErrorStatus.Unknown))
        End Sub

        ''' <summary>
        ''' The current document: a page loaded from a URL is read again from its server, as the
        ''' page's own scripts keep it current. The read holds no thread while it waits, and calls
        ''' that come while one is under way share it.
        ''' </summary>
        Friend Function Document() As Task(Of String)
            Dim url As String = _url
            If url Is Nothing Then Return Task.FromResult(_html)
            SyncLock Me
                If _reading Is Nothing OrElse _reading.IsCompleted OrElse _readingUrl IsNot url Then
                    _readingUrl = url
                    _reading = Read(url)
                End If
                Return _reading
            End SyncLock
        End Function

        Private Async Function Read(url As String) As Task(Of String)
            Using wc As New WebClient()
                wc.Encoding = Encoding.UTF8
                Dim html As String = Await wc.DownloadStringTaskAsync(url).ConfigureAwait(False)
                If url Is _url Then _html = html
                Return html
            End Using
        End Function
    End Class
End Namespace

Namespace Microsoft.Web.WebView2.WinForms
    Public Class WebView2
        Inherits Control
        Implements ISupportInitialize

        Public Property AllowExternalDrop As Boolean
        Public Property CreationProperties As Object
        Public Property DefaultBackgroundColor As Color
        Public Property ZoomFactor As Double = 1
        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2

        Public Event NavigationCompleted As EventHandler(Of Core.CoreWebView2NavigationCompletedEventArgs)

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Function EnsureCoreWebView2Async(environment As Object) As Task
            If _CoreWebView2 Is Nothing Then _CoreWebView2 = New Core.CoreWebView2(Me)
            Return Task.FromResult(0)
        End Function

        Public Sub NavigateToString(htmlContent As String)
            If CoreWebView2 Is Nothing Then Throw New InvalidOperationException("CoreWebView2 is not initialized.")
            CoreWebView2.LoadString(htmlContent, SynchronizationContext.Current)
        End Sub

        ''' <summary>
        ''' "document.documentElement.outerHTML;" gives the document as a JSON string literal, the
        ''' way WebView2 returns a script's string result; any other script gives "null".
        ''' </summary>
        Public Function ExecuteScriptAsync(script As String) As Task(Of String)
            If CoreWebView2 Is Nothing Then Throw New InvalidOperationException("CoreWebView2 is not initialized.")
            If script.Trim() = "document.documentElement.outerHTML;" Then
                Return CoreWebView2.Document().ContinueWith(Function(t) ToJsonString(t.Result))
            End If
            Console.WriteLine(script)
            Return Task.FromResult("null")
        End Function

        ''' <summary>Raises NavigationCompleted on the thread that started the navigation, after it returned.</summary>
        Friend Sub RaiseCompleted(ctx As SynchronizationContext, e As Core.CoreWebView2NavigationCompletedEventArgs)
            If ctx Is Nothing Then
                Task.Run(Sub() RaiseEvent NavigationCompleted(Me, e))
            Else
                ctx.Post(Sub(state) RaiseEvent NavigationCompleted(Me, e), Nothing)
            End If
        End Sub

        Private Shared Function ToJsonString(s As String) As String
            Dim sb As New StringBuilder("""")
            For Each c As Char In s
                Select Case c
                    Case """"c : sb.Append("\""")
                    Case "\"c : sb.Append("\\")
                    Case ControlChars.Lf : sb.Append("\n")
                    Case ControlChars.Cr : sb.Append("\r")
                    Case ControlChars.Tab : sb.Append("\t")
                    Case Else
                        If c = "<"c OrElse AscW(c) < 32 Then
                            sb.Append("\u").Append(AscW(c).ToString("X4"))
                        Else
                            sb.Append(c)
                        End If
                End Select
            Next
            Return sb.Append(""""c).ToString()
        End Function
    End Class
End Namespace
