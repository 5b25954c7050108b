' A set of stateless string helpers for Shift-JIS fixed-width layout, numeric and check-digit
' tests, text escaping and small formatting jobs. Width is counted as one unit per half-width
' character and two per full-width character. ByteLengthFromString measures this with the
' Shift-JIS byte count, and Mid_半角文字数指定 cuts text by the same units. Padding and address line
' splitting both build on those two measures. 住所_2行分の編集 drives 住所_行編集sub up to three times,
' dropping address parts until the text fits. EncodeChar and DecodeChar are two directions of one
' state machine in EscapeChar.
Option Explicit On
Imports System.Text
Imports Microsoft.Win32
''' <summary>
''' 文字列操作関係
''' </summary>
''' <remarks></remarks>
Public Structure s文字関係_DATA
    Private mMoji As String

    ''' <summary>
    '''  数値ならTrue
    ''' </summary>
    ''' <param name="s">文字列</param>
    ''' <param name="is空白許可">空白が入っていたら外す</param>
    ''' <returns></returns>
    Public Function Is数値(ByVal s As String, Optional ByVal is空白許可 As Boolean = True, Optional ByVal isマイナス許可 As Boolean = True) As Boolean
        ' Trimming happens before the empty check, so with trimming on an all-blank string returns
        ' False. With trimming off, any space fails the digit test.
        If is空白許可 Then
            s = Trim(s)
        End If
        If "" = s Then
            Return False
        End If
        Dim i As Integer
        For i = 1 To Len(s)
            'マイナス符号は許可するが１番目に限る
            If 1 = i AndAlso isマイナス許可 Then
                If "-" = Mid(s, i, 1) Then
                    Continue For
                End If
            End If
            If "0" <= Mid(s, i, 1) AndAlso Mid(s, i, 1) <= "9" Then
            Else
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' StringをByte単位で表したときのByte数を返す
    ''' </summary>
    ''' <param name="value">変換することを試みる文字列</param>
    ''' <returns>文字列をbyte単位で表したときのbyte数。
    ''' 文字列がnullの場合は0を返す。</returns>
    Public Function ByteLengthFromString(ByVal value As String) As Integer
        ' Each half-width character, half-width kana included, counts 1 and each full-width
        ' character counts 2, so "ｱA漢" gives 4. Every width check in this structure relies on this
        ' count.
        If value Is Nothing Then
            Return 0
        Else
            'バイト数の取得
            Return System.Text.Encoding.GetEncoding("Shift-JIS").GetByteCount(value)

        End If
    End Function
    Public Function LenB(value As String) As Integer
        Return ByteLengthFromString(value)
    End Function

    Public Function RepeatString(ByVal leng As Integer, ByVal str As String) As String
        'メソッド「RepeatString」
        '
        '機能：文字列を繰り返し連結する
        '
        '引数：str:繰り返し連結する文字列
        '          leng:連結回数
        '戻り値：文字列
        Dim sValue As New StringBuilder()
        Dim i_count As Integer
        ' A count of zero or less never enters the loop, so the result is "".
        For i_count = 1 To leng
            sValue.Append(str)
        Next
        Return sValue.ToString()
    End Function
    ''' <summary>
    ''' Dim hairetu(3) as string を　Redimで拡張する　追加する要素は空白をセットする
    ''' </summary>
    ''' <param name="s">配列</param>
    ''' <param name="iDimCount">配列の個数　Dim xx(3) が望みならば、3を指定</param>
    Public Function RedimPreserve(ByVal s() As String, ByVal iDimCount As Integer) As String()
        ' A gets indexes 0 to iDimCount, so a smaller iDimCount truncates the copy instead of
        ' growing it.
        Dim A(iDimCount) As String

        For i = 0 To Math.Min(UBound(s), iDimCount)
            If s(i) Is Nothing Then A(i) = "" Else A(i) = s(i)
        Next
        ' When shrinking, UBound(s)+1 already exceeds iDimCount and this fill loop does not run.
        ' Example: UBound 1 and iDimCount 3 keep A(0) and A(1) and set A(2) and A(3) to "".
        For j = UBound(s) + 1 To iDimCount
            A(j) = ""
        Next
        Return A
    End Function
    ''' <summary>
    ''' 指定した半角文字数に満たないだけの半角空白で右を穴埋めする
    ''' </summary>
    ''' <param name="入力文字列"></param>
    ''' <param name="半角文字数">穴埋めされる半角空白を除く最大文字数</param>
    ''' <param name="is左寄せ">Falseの場合は右寄せにする</param>
    ''' <returns></returns>
    Public Function To文字列_半角文字数桁固定(ByVal 入力文字列 As String, ByVal 半角文字数 As Integer, Optional ByVal is左寄せ As Boolean = True) As String
        Dim iBytelng As Integer = ByteLengthFromString(入力文字列)
        ' Text already wider than the target is returned whole, not cut, so callers can get a
        ' result longer than 半角文字数.
        If iBytelng > 半角文字数 Then
            Return 入力文字列
        Else
            ' Example: "漢A" with width 6 measures 3 bytes, gets 3 spaces and becomes "漢A   ".
            ' Right alignment gives "   漢A".
            Dim o As String = 入力文字列 + RepeatString(半角文字数 - iBytelng, " ")
            If Not is左寄せ Then
                o = RepeatString(半角文字数 - iBytelng, " ") + 入力文字列
            End If
            Return o
        End If
    End Function
    ''' <summary>
    ''' Mid関数で、半角１文字を１Byte、全角１文字を２Byteとしてカウントし、指定の文字列数に従って文字数をMid関数で返す
    ''' </summary>
    ''' <param name="入力文字列">処理したい文字列</param>
    ''' <param name="半角文字数">全角文字数*２としてカウントすること</param>
    ''' <param name="is文字数オーバー時に三点リーダを付加">例：近　全　角　文　字　数　…</param>
    ''' <returns></returns>
    Public Function Mid_半角文字数指定(ByVal 入力文字列 As String, ByVal 半角文字数 As Integer, Optional ByVal is文字数オーバー時に三点リーダを付加 As Boolean = False) As String
        Dim 関数 As String

        Dim lBytCnt As Integer
        Dim i As Integer
        Dim iMoji As String

        関数 = ""
        lBytCnt = 0

        For i = 1 To Len(入力文字列)
            iMoji = Mid(入力文字列, i, 1)
            '全角なら+2 半角なら+1
            If Asc(iMoji) > 255 Or Asc(iMoji) < 0 Then
                lBytCnt = lBytCnt + 1
            End If
            lBytCnt = lBytCnt + 1

            ' The loop stops at the first character that would pass the limit. A full-width
            ' character at the edge is dropped whole, so the result can be one unit narrower than
            ' asked. Example: "漢字ABC" with 5 counts 2, 4, 5, then 6 and returns "漢字A".
            If 半角文字数 < lBytCnt Then
                If is文字数オーバー時に三点リーダを付加 Then
                    ' With the ellipsis option, the last kept character is replaced by "…" only
                    ' when more than two characters were kept. "漢字A" becomes "漢字…".
                    If 2 < Len(関数) Then
                        関数 = Mid(関数, 1, Len(関数) - 1) & "…"
                    End If
                End If
                Exit For
            Else
                関数 = 関数 & Mid(入力文字列, i, 1)
            End If
        Next
        Return 関数
    End Function
    ''' <summary>
    '''  指定文字直前まで
    ''' </summary>
    ''' <param name="i入力文字列">検索対象文字列</param>
    ''' <param name="i指定文字">例： ")"</param>
    ''' <returns></returns>
    Public Function Mid_指定文字直前まで(ByVal i入力文字列 As String, ByVal i指定文字 As String) As String
        ' If the marker is not found, the input comes back unchanged. "abc(d)" with "(" gives
        ' "abc".
        If InStr(i入力文字列, i指定文字) > 0 Then
            i入力文字列 = Mid(i入力文字列, 1, InStr(i入力文字列, i指定文字) - 1)
        End If
        Return i入力文字列
    End Function
    ''' <summary>
    '''  末尾から指定された数分の文字数を返す
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="i右側からの文字数"></param>
    ''' <returns></returns>
    Public Function MidRight(ByVal value As String, ByVal i右側からの文字数 As Integer) As String
        ' In Visual Basic a Nothing string equals "", so Nothing also returns "" here.
        If "" = value Then Return ""
        ' Strings no longer than the count are returned whole. "abcdef" with 2 gives "ef".
        If Len(value) > i右側からの文字数 Then
            value = Mid(value, Len(value) - i右側からの文字数 + 1)
        End If
        Return value
    End Function
    Public Function 住所_2行分の編集(ByVal i郵便番号 As String,
                              ByVal i都道府県 As String, ByVal i市区町村 As String, ByVal i住所1 As String, ByVal i住所2 As String,
                              ByVal i一行あたりの漢字文字数 As Integer, ByVal iIs一行のみ As Boolean) As String()
        Dim rc As Boolean
        'ローカル変数定義
        Dim io印刷_一行目, io印刷_二行目 As String
        'ローカル変数編集
        io印刷_一行目 = Trim(i郵便番号) & " " & Trim(i都道府県) & Trim(i市区町村) & Trim(i住所1)
        io印刷_二行目 = Trim(i住所2)
        If iIs一行のみ Then
            io印刷_一行目 = io印刷_一行目 & io印刷_二行目
            io印刷_二行目 = ""
        Else
            io印刷_二行目 = "" & io印刷_二行目
        End If

        rc = 住所_行編集sub(i一行あたりの漢字文字数, io印刷_一行目, io印刷_二行目)

        ' If the full layout fails, the second try leaves out the prefecture.
        If Not rc OrElse (iIs一行のみ AndAlso "" <> io印刷_二行目) Then
            '郵便番号　市区町村　番地
            '郵便番号　番地
            io印刷_一行目 = Trim(i郵便番号) & " " & Trim(i市区町村) & Trim(i住所1)
            io印刷_二行目 = Trim(i住所2)
            If iIs一行のみ Then
                io印刷_一行目 = io印刷_一行目 & io印刷_二行目
                io印刷_二行目 = ""
            Else
                io印刷_二行目 = "" & io印刷_二行目
            End If
            rc = 住所_行編集sub(i一行あたりの漢字文字数, io印刷_一行目, io印刷_二行目)
            ' If that also fails, the third try leaves out the city too. Its result is returned
            ' whether or not it fits.
            If Not rc OrElse (iIs一行のみ AndAlso "" <> io印刷_二行目) Then
                io印刷_一行目 = Trim(i郵便番号) & " " & Trim(i住所1)
                io印刷_二行目 = Trim(i住所2)
                If iIs一行のみ Then
                    io印刷_一行目 = io印刷_一行目 & io印刷_二行目
                    io印刷_二行目 = ""
                Else
                    io印刷_二行目 = "" & io印刷_二行目
                End If
                rc = 住所_行編集sub(i一行あたりの漢字文字数, io印刷_一行目, io印刷_二行目)
            End If
        End If

        住所_2行分の編集 = New String() {io印刷_一行目, io印刷_二行目}
    End Function

    Private Function 住所_行編集sub(ByVal i一行あたりの漢字文字数 As Integer, ByRef io印刷_一行目 As String, ByRef io印刷_二行目 As String) As Boolean

        Dim rc As Boolean
        Dim wk1 As String
        Dim wk1余り As String = ""
        Dim wk2 As String = ""

        住所_行編集sub = False

        wk1 = io印刷_一行目
        If ByteLengthFromString(io印刷_一行目) > i一行あたりの漢字文字数 * 2 Then
            io印刷_一行目 = Mid_半角文字数指定(wk1, i一行あたりの漢字文字数 * 2)
            wk1余り = Mid(wk1, Len(io印刷_一行目) + 1)
        End If
        If "" <> wk1余り Then
            wk2 = wk1余り & io印刷_二行目
            If ByteLengthFromString(wk2) <= i一行あたりの漢字文字数 * 2 Then
                io印刷_二行目 = wk2
                住所_行編集sub = True
            End If
        Else
            rc = ByteLengthFromString(io印刷_二行目) <= i一行あたりの漢字文字数 * 2
            If rc Then
                住所_行編集sub = True
            Else
                io印刷_二行目 = Mid_半角文字数指定(io印刷_二行目, i一行あたりの漢字文字数 * 2)
            End If
        End If
    End Function
    ''' <summary>
    ''' 最後の文字がそのadd文字ならば追加しない
    ''' </summary>
    ''' <param name="pInStr">対象文字列</param>
    ''' <param name="addStr">末尾に追加する文字列</param>
    ''' <returns></returns>
    Public Function AddTail(ByVal pInStr As String, Optional ByVal addStr As String = "\") As String
        ' pInStr must not be Nothing, because .Length is read before anything else. An empty
        ' string returns just addStr.
        If pInStr.Length = 0 Then
            Return addStr
        Else
            ' Mid with only a start position returns the last character. "C:\dir" becomes
            ' "C:\dir\", while "C:\dir\" is returned as is.
            If Mid(pInStr, Len(pInStr)) <> addStr Then
                Return pInStr + addStr
            Else
                Return pInStr
            End If
        End If
    End Function

    Public Function AppendYenChar(ByVal pInStr As String) As String
        Return AddTail(pInStr)
    End Function
    ''' <summary>
    '''  文字列を取捨選択しながらAppendしていく
    '''   区切り文字はvbcrlfで指定
    '''   区切り位置の微調整のための空白はこの書式
    '''      Append区切文字(iio本文, iI入力文字列, vbCrLf &amp; Space(6))
    ''' </summary>
    ''' <param name="io本文">結果を連結するオブジェクト</param>
    ''' <param name="i追加文字列">付け足す文字列</param>
    ''' <param name="i区切り文字">「vbcrlf」とか[ , ] [ : ]</param>
    ''' <param name="iNull置換">Nullを想定外として通過させる場合、ここに○を指定</param>
    Public Sub Append区切文字(ByRef io本文 As String, ByVal i追加文字列 As String, Optional ByVal i区切り文字 As String = vbCrLf, Optional ByVal iNull置換 As String = " ")
        ' A Nothing or empty body is replaced rather than joined, so no leading separator appears.
        If io本文 Is Nothing OrElse "" = io本文 Then
            io本文 = i追加文字列
        Else
            io本文 = io本文 & i区切り文字 & i追加文字列
        End If
        ' The replacement text is added after the join. Example: "A" with Nothing becomes "A" &
        ' vbCrLf & " ".
        If i追加文字列 Is Nothing Then
            io本文 = io本文 & iNull置換
        End If
    End Sub
    ''' <summary>
    ''' Gives a group number from 2 to 11, one for each kana row starting with ｱ, for the first
    ''' character of the reading. Example: "かき" narrows to "ｶｷ", whose first character is in a(3),
    ''' so 3 is returned.
    ''' </summary>
    Public Function よみIndex(ByVal かな文字列 As String) As Integer
        Dim a(11) As String, i As Integer
        a(0) = ""
        a(1) = ""
        a(2) = "ｱｲｳｴｵｧｨｩｪｫ"
        a(3) = "ｶｷｸｹｺ"
        a(4) = "ｻｼｽｾｿ"
        a(5) = "ﾀﾁﾂﾃﾄｯ"
        a(6) = "ﾅﾆﾇﾈﾉ"
        a(7) = "ﾊﾋﾌﾍﾎ"
        a(8) = "ﾏﾐﾑﾒﾓ"
        a(9) = "ﾔﾕﾖｬｭｮ"
        a(10) = "ﾗﾘﾙﾚﾛ"
        a(11) = "ﾜｦﾝ"
        ' Rows start at index 2, and a(0) and a(1) are never searched. 1 is returned when no row
        ' holds the first character after half-width conversion (a voiced kana narrows to its
        ' base character plus a mark, a small kana to its small form).
        For i = 2 To a.Length - 1
            If InStr(a(i), Mid(To半角カタカナ(かな文字列), 1, 1)) > 0 Then
                Return i
            End If
        Next
        Return 1
    End Function
    Public Function To半角カタカナ(ByVal 文字列 As String) As String
        ' Narrow plus Katakana turns full-width hiragana or katakana into half-width katakana.
        ' よみIndex depends on this, since its rows are half-width.
        Return StrConv(文字列, VbStrConv.Narrow Or VbStrConv.Katakana)
    End Function
    Public Function To全角ひらがな(ByVal 文字列 As String) As String
        Return StrConv(文字列, VbStrConv.Wide Or VbStrConv.Hiragana)
    End Function
    ''' <summary>
    ''' Null値を空白に置き換えた文字列を渡す
    ''' </summary>
    ''' <param name="value">変換前</param>
    ''' <returns></returns>
    Public Function Null2String(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value
    End Function
    Public Function Is全部数字(ByVal 文字列 As String) As Boolean
        Dim i As Integer
        ' An empty string never enters the loop and returns True. The check-digit method rejects
        ' short input before calling this. A Nothing argument fails on .Length.
        For i = 1 To 文字列.Length
            If Asc("0") <= Asc(Mid(文字列, i, 1)) And Asc(Mid(文字列, i, 1)) <= Asc("9") Then
            Else
                Return False
            End If
        Next


        Return True
    End Function
    ''' <summary>
    ''' vb環境でSQL文を直接入力されないガードとしてSQL文をファイルに保存する時等の郭を作る
    ''' </summary>
    ''' <param name="i入力文字列">改行が含まれる文字等</param>
    ''' <param name="is制御文字を通常の文字列に変換">エディタが逆変換する</param>
    ''' <returns></returns>
    Public Function EncodeChar(ByVal i入力文字列 As String, Optional ByVal is制御文字を通常の文字列に変換 As Boolean = True) As String
        ' Both EncodeChar and DecodeChar ignore their optional flag; only the fixed True or False
        ' passed to EscapeChar picks the direction.
        Return EscapeChar(i入力文字列, True)
    End Function
    ''' <summary>
    ''' vb環境でSQL文を直接入力されないガードとしてSQL文をファイルに保存する時等の郭を作る
    ''' </summary>
    ''' <param name="i入力文字列">改行が含まれる文字等</param>
    ''' <returns></returns>
    Public Function DecodeChar(ByVal i入力文字列 As String, Optional ByVal is通常の文字列から制御文字に変換 As Boolean = True) As String
        Return EscapeChar(i入力文字列, False)
    End Function
    ''' <summary>
    ''' データファイル処理関数
    ''' </summary>
    ''' <param name="i入力文字列">制御文字等をただの文字列にする文字列</param>
    ''' <param name="isData2DBorCsv">例：Data2DBでの取り扱いやCSV取扱関数でも
    '''  データベース登録できるようにする場合はTrue</param>
    ''' <returns></returns>
    Private Function EscapeChar(ByVal i入力文字列 As String,
                                Optional ByVal isData2DBorCsv As Boolean = False) As String
        Dim iio_buf As StringBuilder
        Dim iBkSlash As Boolean
        Dim iac_flg As Boolean
        iio_buf = New StringBuilder()
        iBkSlash = False
        Dim iac_chs As Boolean
        Dim by1 As Char
        Dim iac_acs As String
        iac_flg = False
        iac_chs = False
        iac_acs = ""
        If i入力文字列 Is Nothing Then
            Return ""
        End If

        For Each by1 In i入力文字列
            If isData2DBorCsv Then
                ' A CR is held back in iBkSlash until the next character shows whether it starts a
                ' CRLF pair. The pair becomes one vertical tab.
                If iBkSlash And by1 = vbLf Then
                    iio_buf.Append(vbVerticalTab)
                    iBkSlash = False
                Else

                    ' A held CR not followed by LF is written as "&r_" before the current
                    ' character is handled.
                    If iBkSlash Then
                        iio_buf.Append("&r_")
                        iBkSlash = False
                    End If

                    ' Encoding maps LF to "&l_", double quote to "&q_", comma to "&c_" and single
                    ' quote to "&Q_". Example: "a" CR LF "b,c" becomes "a" vbVerticalTab "b&c_c".
                    If by1 = vbCr Then
                        iBkSlash = True
                    ElseIf by1 = vbLf Then
                        iio_buf.Append("&l_")
                    ElseIf by1 = Chr(34) Then
                        iio_buf.Append("&q_")
                    ElseIf by1 = "," Then
                        iio_buf.Append("&c_")
                    ElseIf by1 = "'" Then
                        iio_buf.Append("&Q_")
                    Else
                        iio_buf.Append(by1)
                    End If
                End If
            Else
                ' Decoding turns each vertical tab back into CRLF.
                If by1 = vbVerticalTab Then
                    iio_buf.Append(vbCrLf)
                ElseIf by1 = "_" And iac_flg Then
                    If iac_acs = "r" Then
                        iio_buf.Append(vbCr)
                    ElseIf iac_acs = "l" Then
                        iio_buf.Append(vbLf)
                    ElseIf iac_acs = "q" Then
                        iio_buf.Append(Chr(34)) 'q
                    ElseIf iac_acs = "Q" Then
                        iio_buf.Append("'")
                    ElseIf iac_acs = "c" Then
                        iio_buf.Append(",")    'c 
                    Else
                        ' Unknown codes are written back literally, so "&ab_" stays "&ab_".
                        iio_buf.Append("&")
                        iio_buf.Append(iac_acs)
                        iio_buf.Append(by1)
                    End If
                    iac_flg = False
                ElseIf iac_flg Then
                    ' A second "&" inside a token writes out the pending "&" and its letters, and
                    ' the new "&" starts a fresh token.
                    If by1 = "&" Then
                        iio_buf.Append("&")
                        iio_buf.Append(iac_acs)
                        iac_acs = ""
                    Else
                        iac_acs = iac_acs & by1
                    End If
                ElseIf by1 = "&" Then
                    iac_flg = True
                    iac_acs = ""
                Else
                    iio_buf.Append(by1)
                End If
            End If
        Next

        ' After the loop, encoding flushes a trailing CR as "&r_", and decoding writes out an
        ' unclosed token as plain text.
        If isData2DBorCsv And iBkSlash Then
            iio_buf.Append("&r_")
        ElseIf Not isData2DBorCsv And iac_flg Then
            iio_buf.Append("&")
            iio_buf.Append(iac_acs)
        End If

        Return iio_buf.ToString() '戻り値を設定。
    End Function
    ''' <summary>
    ''' char単位で分割
    ''' </summary>
    ''' <param name="inSentence">分割対象</param>
    ''' <param name="mojiLen">１行の全角文字数。半角文字は１、全角文字は２としてカウント</param>
    ''' <returns></returns>
    Public Function MakeSentence(ByVal inSentence As String, ByVal mojiLen As Integer, Optional ByVal splitChar As String = vbCrLf,
                                 Optional ByVal isKaigyoChar As Boolean = False, _
                                 Optional ByVal is最終行の空行は無視する As Boolean = False) As String()
        Dim aryBuf As String()
        ' The fixed buffer holds indexes 0 to 1024, so the wrapped output can have at most 1024
        ' lines.
        Dim str As String() = New String(1024) {}
        Dim p As Integer = 0
        Dim midStartPos As Integer = 0
        Dim midStrLen As Integer = 0

        Dim idx As Integer = 0
        Dim lineVolume As Integer = 0
        Dim tangoLen As Integer = 0
        aryBuf = Split(inSentence, splitChar)

        For idx = 0 To UBound(aryBuf)

            lineVolume = 0
            midStartPos = 1
            midStrLen = Len(aryBuf(idx))

            For i As Integer = midStartPos To midStrLen

                ' A character counts 2 when widening leaves it unchanged, that is when it is
                ' already full-width, and 1 otherwise.
                If Mid(aryBuf(idx), i, 1) = StrConv(Mid(aryBuf(idx), i, 1), VbStrConv.Wide) Then
                    tangoLen = 2

                Else
                    tangoLen = 1
                End If
                lineVolume = lineVolume + tangoLen
                ' The limit is mojiLen * 2 units. Example: mojiLen 2 and "ABCDEF" reach 5 units at
                ' "E", so "ABCD" is emitted and counting restarts from "E" with 1, ending with
                ' "EF".
                If lineVolume > mojiLen * 2 Then
                    ' p is increased before each write, so index 0 is never filled and becomes ""
                    ' below. Output lines start at index 1.
                    p = p + 1
                    str(p) = Mid(aryBuf(idx), midStartPos, i - midStartPos)
                    midStartPos = i
                    lineVolume = tangoLen
                End If
            Next
            If lineVolume > 0 Then
                p = p + 1
                str(p) = Mid(aryBuf(idx), midStartPos)
            Else
                ' An empty segment still takes a line, written as "" or as vbCr when isKaigyoChar
                ' is set.
                p = p + 1
                If isKaigyoChar Then
                    str(p) = vbCr
                Else
                    str(p) = ""
                End If
            End If
        Next

        ReDim Preserve str(p)
        For idx = 0 To str.Length - 1
            If str(idx) Is Nothing Then
                str(idx) = ""
            End If
        Next
        ' The last empty line is dropped only when the array has more than two entries, that is at
        ' least two output lines after the unused index 0.
        If is最終行の空行は無視する AndAlso 2 < str.Length AndAlso "" = str(UBound(str)) Then
            ReDim Preserve str(UBound(str) - 1)
        End If
        Return str
    End Function
    ''' <summary>
    ''' i入力文字列と同形式の半角数字列を渡す
    ''' </summary>
    ''' <param name="i入力文字列">
    '''   検算したい半角数字列と同じ文字列をセットする 
    ''' </param>
    ''' <returns>１文字分の数値が返る
    ''' 特定条件下で返さない場合あり</returns>
    Public Function Checkチェックディジット計算_モジュラス10方式(ByVal i入力文字列 As String) As String
        Dim iオリジナルCheckDigit, iCalqCheck As String
        Dim i As Integer
        Dim iFactor As Integer '乗数
        Dim iCalcWk As String
        Dim iDaby As Integer

        ' Input of one character or less, or containing a non-digit, gives "". That is the same
        ' result as a correct check digit, so "" alone does not tell the two apart.
        If 1 >= Len(i入力文字列) OrElse Not Is全部数字(i入力文字列) Then
            Return ""
        End If

        '変動する変数の初期化
        iDaby = 0

        ' The last character is taken as the existing check digit, and the weighting runs over the
        ' remaining characters from right to left.
        iオリジナルCheckDigit = Mid(i入力文字列, Len(i入力文字列))
        iFactor = 2

        For i = Len(i入力文字列) - 1 To 1 Step -1
            'サンプルでは右側から左料首に向かって掛け合わせ
            iCalcWk = Format(fc.ToInt(Mid(i入力文字列, i, 1), False) * iFactor, "00")

            iDaby = iDaby + (fc.ToInt(Mid(iCalcWk, 1, 1), False) + fc.ToInt(Mid(iCalcWk, 2, 1), False))

            ' Weights alternate 2, 1, 2 and so on, starting with 2 on the digit just left of the
            ' check digit.
            If 2 = iFactor Then
                iFactor = 1
            Else
                iFactor = 2
            End If
        Next

        ''１の位を変数化し、１０とすることで、足し算をかける
        iCalqCheck = Format(iDaby, "00")
        ' The ones digit of the sum is subtracted from 10. A ones digit of 0 gives "10", whose
        ' second character "0" is the check digit.
        iCalqCheck = Format(10 - fc.ToInt(Mid(iCalqCheck, 2, 1), False), "00")

        ' オリジナルと今回計算したものが異なる場合　左１文字のみを返す
        If Mid(iCalqCheck, 2, 1) <> iオリジナルCheckDigit Then
            ' A non-empty result means the given last digit disagrees with the computed one, and
            ' the computed digit is returned.
            Return Mid(iCalqCheck, 2, 1)
        Else '同じなら
            Return ""
        End If


    End Function
    Public Function LongToバイト単位文字列(ByVal lbyte As Long) As String
        ' Math.Abs lets negative sizes pick a unit by magnitude while keeping their sign. Each
        ' unit step is 1024 times the last, so 1536 gives "1.50KB" and 512 gives "512.00Byte".
        If Math.Abs(lbyte) < 1024 Then
            Return lbyte.ToString("N2") + "Byte"
        ElseIf Math.Abs(lbyte) < 1048576 Then
            Return (CDec(lbyte) / 1024).ToString("N2") + "KB"
        ElseIf Math.Abs(lbyte) < 1073741824 Then
            Return (CDec(lbyte) / 1024 / 1024).ToString("N2") + "MB"
        ElseIf Math.Abs(lbyte) < 1099511627776 Then
            Return (CDec(lbyte) / 1024 / 1024 / 1024).ToString("N2") + "GB"
        Else
            Return (CDec(lbyte) / 1024 / 1024 / 1024 / 1024).ToString("N2") + "TB"
        End If
    End Function
    Public Function Replace_Like文_WildCard(ByVal str As String) As String
        'Like 文で「%」「_」をワイルドカードとして扱わないよう[]で囲む
        str = str.Replace("%", "[%]")
        str = str.Replace("_", "[_]")
        Return str
    End Function
    ''' <summary>
    '''  文字列の結合処理。間にコンマが入る。単項目の文字列を追加する時に使う
    ''' </summary>
    ''' <param name="i元の文字列">最初は　＝ ""</param>
    ''' <param name="i連結する文字列"></param>
    ''' <param name="i連結文字">デフォルトはコンマ</param>
    ''' <returns></returns>
    Public Function connect文字列(ByVal i元の文字列 As String, ByVal i連結する文字列 As String, Optional ByVal i連結文字 As String = ",") As String
        ' A Nothing start string also equals "" in Visual Basic, so the first call returns the
        ' added text with no leading separator. "A" plus "B" gives "A,B".
        If "" = i元の文字列 Then
            Return i連結する文字列
        Else
            Return i元の文字列 + i連結文字 + i連結する文字列
        End If
    End Function

End Structure
