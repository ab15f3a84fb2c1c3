''' <summary>
''' Holds the program's settings and shared state as public module fields that the other modules
''' read and write directly. Some startup values here are only defaults, which read_ini replaces
''' from the ini file or fills in when still unset. NicoComments and the last-written indexes are
''' shared between threads and are guarded by NicoComments_lock. Three structures describe a stored
''' comment, a station entry and a live-data URL entry, and each overrides Equals so that a number
''' written as text can match its numeric key.
''' </summary>
Module 共通変数
    Public AppName As String = "NicoServTemp"
    Public version As String = "0.01"
    Public start_ok As Integer = 0

    'テスト時の切替スイッチ
    Public debug_mode As Integer = 0
    '1なら×ボタンで閉じずにタスクトレイへ最小化する
    Public close2min As Integer = 1
    'TvtCommentのプロセスが続けて見つからなかった回数（2秒ごとに数える）
    Public TvtCommentProcess_missing_count As Integer = 0

    'サーバーurl
    Public getchannels_URL As String = "https://jikkyo.tsukumijima.net/namami/api/v2_app/getchannels"
    'インターネットサーバー接続用の自動アクセス情報
    Public UserAgent_auto As String = "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:109.0) Gecko/20100101 Firefox/118.0"
    'WebView2用の情報
    Public WebView21_URL As String = ""
    Public WebView21_URL_last As String = ""
    Public WebView21_html As String = ""
    Public WebView21_last_access As Integer = 0
    'WI_TVT_POST_CHATで受け取り、投稿を待つコメント
    Public NicoPostComment As String = ""

    'ニコニコ実況関連
    Public NicoComments_JK As Integer = 0
    Public NicoComments_interval_msec As Integer = 100
    Public NicoComments_stop As Integer = 0
    Public NicoComments_TimeLag As Long = 1000
    Public me_top As Integer = 0
    Public me_left As Integer = 0
    Public me_width As Integer = 0
    Public me_height As Integer = 0
    Public firstTime As Integer = 1
    'HTTPサーバー関連
    Public S_wwwroot As String = ""
    Public S_wwwport As Integer = 0

    'NicoComments
    Public NicoChannel As Integer = 0

    Public NicoComments() As NicoCommentsStructure = Nothing
    '収集スレッド、HTTPスレッドとWebView21_clearがNicoComments、NicoLastIndex、既読番号を同時に書き換えないためのロック
    Public ReadOnly NicoComments_lock As New Object()
    Structure NicoCommentsStructure
        Implements IComparable
        Public Num As Integer
        Public comment As String
        Public utime As Integer

        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            Dim s As String = obj
            If s = "" Then
                Return False
            Else
                If Num = CDbl(s) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Return Num.CompareTo(DirectCast(obj, NicoCommentsStructure).Num)
        End Function
    End Structure
    Public officialCH() As officialCHstructure

    Public jk_urls() As jkurlsstructure
    Public NicoLastIndex As Integer = -1 '一度書き込んだIndex(Num)以降で書き込む Index(Num)はjkから入手したドキュメント内部のkn属性などの値を使う
    Public NicoLastIndex_Log As Integer = -1 '一度書き込んだIndex(Num)以降で書き込む Index(Num)はjkから入手したドキュメント内部のkn属性などの値を使う
    Public NicoOpenTime As Integer = 0

    '公式放送の情報
    Structure officialCHstructure
        Public jknum As Integer
        Public station_name As String
        Public match_keyword As String
        Public isOfficial As Integer
        Public CommunityID As String

        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            Dim s As String = obj
            If s = "" Then
                Return False
            Else
                If jknum = CDbl(s) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function
    End Structure
    'ライブデータを取得する公式放送のURLを入れる構造体
    Structure jkurlsstructure
        Public jknum As Integer
        Public station_name As String
        Public url As String
        Public utime As Integer

        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            Dim s As String = obj
            If s = "" Then
                Return False
            Else
                If jknum = CDbl(s) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function
    End Structure

    Public use_LiveURL_cache As Integer = 0

End Module
