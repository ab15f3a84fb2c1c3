Imports System.IO
Imports System.Net
Imports System.Text

Module GetHttp
    ''' <summary>
    ''' A GET with the given user agent, the body decoded in the given encoding; "" when it fails.
    ''' </summary>
    Function get_html_by_HttpWebRequest(url As String, enc As String, UserAgent As String) As String
        Dim r As String = ""
        Try
            Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            req.UserAgent = UserAgent
            Using res As WebResponse = req.GetResponse()
                Using sr As New StreamReader(res.GetResponseStream(), Encoding.GetEncoding(enc))
                    r = sr.ReadToEnd()
                End Using
            End Using
        Catch ex As Exception
            log1write("【エラー】" & url & " の取得に失敗しました。" & ex.Message)
        End Try
        Return r
    End Function
End Module
