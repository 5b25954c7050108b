''' <summary>
''' Wraps date conversion and checks so that strings go through 元To01 or TryConvert元To01 from d日付関係
''' first, while values of other types go straight to the Visual Basic conversions. Parse and
''' TryParse use the Japanese-calendar culture from d日付関係_DATA when the text converts, and the
''' current culture when it does not. The class has only shared members and a private constructor,
''' so it is never instantiated.
''' </summary>
Public Class DateJp
    Private Sub New()

    End Sub

    ''' <summary>
    ''' DateTimeに変換します。
    ''' </summary>
    ''' <param name="expression"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function [CDate](ByVal expression As Object) As DateTime
        If TypeOf expression Is String Then
            ' The unbracketed CDate is the language conversion keyword, not this method, so there
            ' is no recursion; only the text returned by 元To01 is converted.
            Return CDate(元To01(CStr(expression)))
        End If
        Return CDate(expression)
    End Function

    ''' <summary>
    ''' 型を判断します。
    ''' </summary>
    ''' <param name="expression"></param>
    ''' <returns></returns>
    ''' <remarks>年月日の形式が日付として認識できる形式ならTrueを返します。</remarks>
    Public Shared Function IsDate(ByVal expression As Object) As Boolean
        If TypeOf expression Is String Then
            ' This is fully qualified so the call reaches the Visual Basic IsDate rather than this
            ' method.
            Return Global.Microsoft.VisualBasic.IsDate(元To01(CStr(expression)))
        End If
        Return Global.Microsoft.VisualBasic.IsDate(expression)
    End Function

    ''' <summary>
    ''' 年月日を示す文字を含む文字列をDateTimeに変換します。
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks>「㍻ 平成」「令和 令」は「2019」にすることによって「0001年1月1日」になってしまうことを避けるため特別な処理を行います。</remarks>
    Public Shared Function Parse(ByVal s As String) As DateTime
        Dim convert As String = Nothing
        If TryConvert元To01(s, convert) Then
            ' When the flag is set, the original text is parsed with the Japanese-calendar
            ' culture; otherwise the converted text is parsed.
            If d日付関係_DATA.JapaneseEraGannenEnabled Then
                Return DateTime.Parse(s, d日付関係_DATA.JapaneseCalendarCultureInfo)
            Else
                Return DateTime.Parse(convert, d日付関係_DATA.JapaneseCalendarCultureInfo)
            End If
        Else
            ' Text that TryConvert元To01 rejects is parsed with the current culture, and this
            ' throws FormatException if the text is not a date.
            Return DateTime.Parse(s)
        End If
    End Function

    ''' <summary>
    ''' 年月日を示す文字を含む文字列をDateTimeに変換します。
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks>「㍻ 平成」「令和 令」は「2019」にすることによって「0001年1月1日」になってしまうことを避けるため特別な処理を行います。</remarks>
    Public Shared Function TryParse(ByVal s As String, ByRef result As DateTime) As Boolean
        Dim convert As String = Nothing
        If TryConvert元To01(s, convert) Then
            If d日付関係_DATA.JapaneseEraGannenEnabled Then
                Return DateTime.TryParse(s, d日付関係_DATA.JapaneseCalendarCultureInfo, Globalization.DateTimeStyles.None, result)
            Else
                Return DateTime.TryParse(convert, d日付関係_DATA.JapaneseCalendarCultureInfo, Globalization.DateTimeStyles.None, result)
            End If
        Else
            ' A Nothing provider means current-culture parsing; on failure this returns False and
            ' sets result to DateTime.MinValue.
            Return DateTime.TryParse(s, Nothing, Globalization.DateTimeStyles.None, result)
        End If
    End Function


    ''' <summary>
    ''' 年月日を示す文字を置き換えます。
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' アメリカ式の日付形式８／１／１９９９を１月８日と解釈しない
    ''' </remarks>
    Public Shared Function 元To01(ByVal input As String) As String
        Return d日付関係.元To01(input)
    End Function

    ''' <summary>
    ''' 年月日を示す文字を置き換えます。
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' アメリカ式の日付形式８／１／１９９９を１月８日と解釈しない
    ''' </remarks>
    Public Shared Function TryConvert元To01(ByVal input As String, ByRef result As String) As Boolean
        Return d日付関係.TryConvert元To01(input, result)
    End Function


End Class
