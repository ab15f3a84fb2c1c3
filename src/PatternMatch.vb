''' <summary>
''' Decides whether a title string satisfies a search expression of space-separated words joined by
''' AND, OR and NOT, with parenthesised groups, returning 1 for a match, 0 for no match and a
''' negative code for a malformed expression. M_is_match normalises the expression, then uses
''' M_if_uchikakko to find the innermost group. It evaluates that group with M_is_match_and_or_not
''' and splices a marker token back in, repeating until no group is left. M_is_match_and_or_not
''' splits off the NOT part, and M_is_match_and_or does the plain substring tests.
''' </summary>
Friend Module パターンマッチ
    Public Function M_is_match(title As String, key_str As String) As Integer
        Dim i As Integer
        i = 0
        'マッチングの前処理
        key_str = key_str.Replace("　", " ")       '半角スペースに統一
        ' Padding with spaces lets the " not " style replacements below also catch operators at
        ' the very start or end.
        key_str = " " & key_str & " "              '前後半角スペース
        key_str = M_cut_double_space(key_str)         '二重半角スペース削除
        key_str = key_str.Replace(" not ", " NOT ") '演算子は大文字に統一
        key_str = key_str.Replace(" and ", " AND ") '演算子は大文字に統一
        key_str = key_str.Replace(" or ", " OR ")   '演算子は大文字に統一
        key_str = Trim(key_str)      '前後の半角スペース削除
        ' An empty expression or a lone "*" matches every title.
        If key_str.Length > 0 And key_str <> "*" Then '検索文字が入っていれば
            Dim iduc() As String
            iduc = M_if_uchikakko(key_str)
            Dim cnt As Integer = 0
            ' At most 10 groups are resolved; any parentheses left after that stay in the text and
            ' are searched for literally.
            Do While iduc(0).Length > 0 And cnt < 10  '()で囲われている部分がある時
                Dim pos As Integer = Val(iduc(2))    '()の開始位置
                'AND,OR,NOT
                i = M_is_match_and_or_not(title, iduc(0))
                If i = 1 Then
                    'マッチした()を" %$ "に置換
                    key_str = key_str.Substring(0, pos) & " %$ " & key_str.Substring(pos + iduc(0).Length + 2)
                ElseIf i = 0 Then
                    'マッチしなかった()を" %^ "に置換
                    key_str = key_str.Substring(0, pos) & " %^ " & key_str.Substring(pos + iduc(0).Length + 2)
                Else
                    ' Negative codes from a group abort the whole match unchanged.
                    Return i
                End If
                key_str = M_cut_double_space(key_str)         '二重半角スペース削除
                key_str = Trim(key_str)    '前後の半角スペース削除
                iduc = M_if_uchikakko(key_str)
                cnt += 1
            Loop
            i = M_is_match_and_or_not(title, key_str)
        Else    '検索文字列が空かスペースのみの時
            i = 1          '全てにマッチする
        End If
        Return i
    End Function

    ''' <summary>
    ''' Everything after the first NOT is treated as an exclusion list, and further NOTs become
    ''' plain separators. The exclusion applies only when the positive part matched.
    ''' </summary>
    Public Function M_is_match_and_or_not(title As String, key_str As String) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        i = 0
        j = 0
        k = 0
        key_str = " " & key_str & " "              '前後半角スペース
        key_str = M_cut_double_space(key_str)  '二重半角スペース削除
        Dim okotowari As String = ""
        Dim p As Integer = key_str.IndexOf(" NOT ")
        If p >= 0 Then
            ' p + 4 keeps the space that follows NOT. For " x NOT a b ", p is 2, the exclusion is
            ' " a b " and the positive part is " x ".
            okotowari = key_str.Substring(p + 4).Replace(" NOT ", " ")
            If p > 0 Then
                key_str = key_str.Substring(0, p + 1)
            Else
                key_str = ""
            End If
        End If
        If Trim(key_str.Length) > 0 Then
            i = M_is_match_and_or(title, Trim(key_str))  'ORかANDで連結された単語群の集合
        Else
            i = 1 '検索文字列が空なら全てにマッチする
        End If
        If i = 1 And okotowari.Length > 0 Then
            ' With OR, each excluded word must stand alone, otherwise the result is -4. The words
            ' are then re-joined with AND, so a title is rejected only if it contains all of them.
            If okotowari.IndexOf(" OR ") >= 0 Then
                Dim arr() As String = Trim(okotowari).Split(New String() {" OR "}, StringSplitOptions.None)
                Dim and_joined As Integer = 0
                For k = 0 To arr.Length - 1
                    If arr(k).IndexOf(" ") >= 0 Then 'ANDで連結されているならエラー
                        and_joined = 1
                        Exit For
                    End If
                Next
                If and_joined = 0 Then
                    okotowari = " " & Trim(okotowari.Replace(" OR ", " AND ")) & " "
                Else
                    i = -4
                End If
            Else
                okotowari = Trim(okotowari)
                ' Without OR, the excluded words are joined with OR, so a title containing any one
                ' of them is rejected.
                okotowari = okotowari.Replace(" AND ", " ")
                okotowari = okotowari.Replace(" ", " OR ")
            End If
            j = M_is_match_and_or(title, Trim(okotowari))
            ' A negative j leaves i as it was.
            If j = 1 Then
                i = 0
            ElseIf j = 0 Then
                i = 1
            End If
        End If

        Return i
    End Function

    ''' <summary>
    ''' Returns -2 for an empty string and -1 when OR and space-joined AND are mixed without
    ''' parentheses.
    ''' </summary>
    Public Function M_is_match_and_or(title As String, key_str As String) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim keywords() As String
        Dim OKF As Integer
        i = 0
        j = 0
        OKF = 0
        key_str = M_cut_double_space(key_str)
        If key_str.Length > 0 Then
            ' The leading space lets a leading OR or AND be found by the " OR " and " AND "
            ' searches.
            If key_str.IndexOf("or ") = 0 Or key_str.IndexOf("OR ") = 0 Then
                key_str = " " & key_str
            End If
            key_str = key_str.Replace(" or ", " OR ")
            If key_str.IndexOf(" OR ") >= 0 Then  'ORで連結された単語群の集合なら
                OKF = 1
                keywords = key_str.Split(New String() {" OR "}, StringSplitOptions.RemoveEmptyEntries)
                For j = 0 To keywords.Length - 1
                    If keywords(j).IndexOf(" ") >= 0 Then '間にスペースがある
                        i = -1
                        Return i
                    End If
                Next
            Else
                If key_str.IndexOf("and ") = 0 Or key_str.IndexOf("AND ") = 0 Then
                    key_str = " " & key_str
                End If
                key_str = key_str.Replace(" and ", " AND ")
                key_str = key_str.Replace(" AND ", " ")
                key_str = M_cut_double_space(key_str)
                keywords = key_str.Split(" ")
            End If
            Dim tallycnt As Integer = 0
            For j = 0 To keywords.Length - 1
                If keywords.Length > 0 Then
                    If keywords(j) = "*" Then
                        tallycnt += 1
                    ElseIf title.IndexOf(keywords(j)) >= 0 Or keywords(j) = "%$" Then
                        tallycnt += 1
                    End If
                Else
                    i = -3
                    Return i
                End If
            Next
            ' AND needs every keyword counted; OR needs at least one. For "a OR b" and the title
            ' "b c", the tally is 1, so the result is 1.
            If OKF = 0 Then
                If tallycnt = keywords.Length Then
                    i = 1
                End If
            ElseIf OKF = 1 Then
                ' if ORの時
                If tallycnt > 0 Then  'キーワードの中に該当するのが一つでもあればOK
                    i = 1
                End If
            End If
        Else
            i = -2       '空白か空文字
        End If
        Return i
    End Function

    Public Function M_cut_double_space(s As String) As String  'ダブルスペースをシングルスペースにカット
        ' Any whitespace run, not just double spaces, becomes a single space.
        s = System.Text.RegularExpressions.Regex.Replace(s, "\s+", " ")
        Return s
    End Function

    ''' <summary>
    ''' Returns the inner text, the text without the group, and the index of "(" as a string, which
    ''' is "-1" and empty inner text when no group is found.
    ''' </summary>
    Public Function M_if_uchikakko(txt As String) As String()
        Dim uchikakko(2) As String
        uchikakko(0) = ""
        uchikakko(1) = txt
        uchikakko(2) = "-1"
        Dim i As Integer = 0
        Dim m As Integer = 0
        Dim n As Integer = 0
        i = txt.IndexOf("(")
        Do Until i < 0
            m = txt.IndexOf(")", i + 1)
            n = txt.IndexOf("(", i + 1)
            ' A "(" is accepted only when its ")" comes before the next "(", which picks an
            ' innermost group. For "a (b (c) d)", the scan moves from index 2 to index 5 and
            ' returns "c".
            If (m > 0 And n > 0 And m < n) Or (n < 0 And m > 0) Then
                uchikakko(0) = txt.Substring(i + 1, m - i - 1)
                Try
                    uchikakko(1) = txt.Substring(0, i) & txt.Substring(m + 1)
                Catch ex As Exception
                    uchikakko(1) = txt.Substring(0, i)
                End Try
                Exit Do
            End If
            i = txt.IndexOf("(", i + 1)
        Loop
        uchikakko(2) = i.ToString
        Return uchikakko
    End Function
End Module
