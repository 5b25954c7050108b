' Date helpers covering calendar arithmetic (shifting by days, months and years with month-end
' clamping, month and week bounds, age), fixed-layout Western and Japanese-era text, period
' overlap tests, a year-month ComboBox filler and era lookups. The shared
' JapaneseCalendarCultureInfo and EnglishCultureInfo fields feed most of the formatting, and
' DateSerial's normalization of out-of-range days and months does most of the arithmetic. Many
' public variants funnel into a few cores: 翌月または前月 and 翌日または前日 for shifting, _和暦_日付変換 and
' __和暦YMD_MyDate内部用 for era text, and the YYYYMM integer conversions for month-based work. Several
' routines also call same-named members through d日付関係.
Imports System.Globalization
Imports System.Windows.Forms

''' <summary>
''' The methods work only from their arguments, the shared fields below and outside helpers such as
''' ToInt, isNullDate, ToDate and DateJp.
''' </summary>
Structure d日付関係_DATA
    ''' <summary>
    ''' Culture passed to the Japanese-era formatters; its calendar also supplies the era numbers
    ''' and names for Get元号, Get英略元号 and GetJapaneseEras.
    ''' </summary>
    Public Shared ReadOnly JapaneseCalendarCultureInfo As CultureInfo
    ''' <summary>
    ''' Culture passed to the fixed-pattern Western formatters (西暦YMD, 西暦YM_Int, 西暦Y_Int and the
    ''' like), so their text, and the integers converted from it, follow this culture rather than
    ''' the current thread culture.
    ''' </summary>
    Public Shared ReadOnly EnglishCultureInfo As CultureInfo


    Public Shared ReadOnly JapaneseEraGannenEnabled As Boolean
    ''' <summary>
    ''' 明治元年元日
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly JapaneseCalendar明治元日 As Date
    Private mToday As Date
    ''' <summary>
    ''' Shown in place of a date by the _無期限対応 variants when the value is MAX_DATE or the zero Date;
    ''' several of them centre it by byte length.
    ''' </summary>
    Public Const const無期限_Msg As String = "無期限"
    ''' <summary>
    ''' Assigns the VB DateString and TimeString properties, which set the system date and time; the
    ''' date text is yyyy-MM-dd from 西暦YMD and the time text comes from 時間HMS.
    ''' </summary>
    Public Sub システム時間設定(iDateTime As DateTime)
        DateString = 西暦YMD(iDateTime)
        TimeString = 時間HMS(iDateTime)
    End Sub
    ''' <summary>
    ''' Both ends are at midnight, so the span is one day short of the month length: a 30-day month
    ''' gives 29 days, plus one is 30.
    ''' </summary>
    Public Function 当月の日数(d As DateTime) As Integer
        Return ToInt(月末(d).Subtract(月初(d)).TotalDays, False) + 1
    End Function

    ''' <summary>
    ''' A value of 0 means the current month, because 月初(Integer) maps 0 to 当日().
    ''' </summary>
    Public Function 当月の日数(i年月_YYYYMM As Integer) As Integer
        Return 当月の日数(月初(i年月_YYYYMM))
    End Function
    ''' <summary>
    ''' The text goes through ToInt before taking the YYYYMM path, so it must hold the same
    ''' six-digit year-month number.
    ''' </summary>
    Public Function 当月の日数(i年月Str_YYYYMM As String) As Integer
        Return 当月の日数(月初(ToInt(i年月Str_YYYYMM, False)))
    End Function

    ''' <summary>
    ''' Steps back one day at a time until 曜日_String reports Sunday, at most six steps. An input
    ''' already on Sunday comes back untouched with its time; any other input comes back at midnight
    ''' because 翌日または前日 rebuilds the date with DateSerial.
    ''' </summary>
    Public Function 週初日(i基準日 As Date) As Date
        Dim wTgtDate As Date = i基準日
        Do
            ' The exit test depends on the exact text from 曜日_String; if that label changed, this
            ' loop would never end.
            If "日曜日" = d日付関係.曜日_String(wTgtDate) Then
                Exit Do

            End If
            wTgtDate = d日付関係.翌日または前日(wTgtDate, -1)
        Loop
        Return wTgtDate
    End Function
    ''' <summary>
    ''' Mirror of 週初日 that walks forward to Saturday; a Saturday input keeps its time, and any other
    ''' input ends at midnight.
    ''' </summary>
    Public Function 週末(i基準日 As Date) As Date
        Dim wTgtDate As Date = i基準日
        Do
            If "土曜日" = d日付関係.曜日_String(wTgtDate) Then
                Exit Do

            End If
            wTgtDate = d日付関係.翌日または前日(wTgtDate, 1)
        Loop
        Return wTgtDate
    End Function

    ''' <summary>
    ''' Returns the day before the same day-of-month i月数 months later, clamped to the month end.
    ''' Shifting from the first of the month keeps 翌月または前月 from clamping, and 月末 then gives the
    ''' target month's last day. With i月数=1: the 15th gives the 14th of the next month; the 31st
    ''' going into a 30-day month gives the 30th; the 30th going into a 30-day month gives the 29th;
    ''' the 1st asks for day 0, which becomes the last day of the starting month.
    ''' </summary>
    Public Function 数ヶ月後の前日(i年月日 As Date, i月数 As Integer) As Date
        ' A null date yields Nothing, the zero Date, rather than an exception.
        If isNullDate(i年月日) Then
            Return Nothing
        End If

        Dim i月初 As Date = 月初(i年月日)
        Dim i月末 As Date = 月末(翌月または前月(i月初, i月数))
        Dim wTargetDay As Integer = 日付D_Int(i年月日)
        ' The original day is past the target month's length, so the month end itself is the
        ' answer.
        If 日付D_Int(i月末) < wTargetDay Then
            Return i月末
        End If
        ' The date is rebuilt through the YYYYMM route, so a result year below 1900 comes back as
        ' Nothing.
        Return 西暦YMD_Date日指定(i月末, wTargetDay - 1)
    End Function

    Public Function 一ヶ月後の前日(i年月日 As Date) As Date
        Return 数ヶ月後の前日(i年月日, 1)
    End Function

    Public Function 三ヶ月後の前日(i年月日 As Date) As Date
        Return 数ヶ月後の前日(i年月日, 3)
    End Function

    Public Function 一ヶ月前の翌日(i年月日 As Date) As Date
        Return 数ヶ月前の翌日(i年月日, 1)
    End Function

    Public Function 三ヶ月前の翌日(i年月日 As Date) As Date
        Return 数ヶ月前の翌日(i年月日, 3)
    End Function
    ''' <summary>
    ''' i月数ヶ月前の翌日を求める
    ''' </summary>
    ''' <param name="i年月日"></param>
    ''' <param name="i月数"></param>
    ''' <returns></returns>
    Public Function 数ヶ月前の翌日(i年月日 As Date, i月数 As Integer) As Date
        ' Counterpart of 数ヶ月後の前日: the day after the same day-of-month i月数 months earlier, with
        ' null giving Nothing. With i月数=1: the 15th gives the 16th of the previous month; the
        ' 29th, when the previous month has 30 days, gives its 30th; the 30th or 31st in that case
        ' gives the first of the starting month.
        If isNullDate(i年月日) Then
            Return Nothing
        End If
        ' Only the month end of the shifted month is used, so any clamping 翌月または前月 applies to the
        ' day does not matter here.
        Dim その月の月末 As Date = d日付関係.月末(d日付関係.翌月または前月(i年月日, -1 * i月数))
        Dim wd As Integer = 日付D_Int(その月の月末)
        ' When the shifted month is no longer than the original day, day+1 cannot fit in it; the
        ' month end plus one day is the first of the following month.
        If wd <= 日付D_Int(i年月日) Then
            Return 翌日または前日(その月の月末, 1)
        End If
        Return d日付関係.西暦YMD_Date日指定(その月の月末, d日付関係.日付D_Int(i年月日) + 1)
    End Function


    ''' <summary>
    ''' 時間調整した後の日付を返す。未来の制度などの関係から、制度改正開始日を当日とする。
    ''' </summary>
    ''' <param name="is制度改正開始日以降の日付とする">未来取得ではなく、現実的日付を必要とする場合指定</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function 当日(Optional ByVal is制度改正開始日以降の日付とする As Boolean = False) As Date
        ' Adds the minute offset from PropIni.時間調整_分数() to Now, so every caller of 当日 sees the
        ' adjusted clock. With the flag set, a result earlier than Const制度改正_開始日 is raised to that
        ' date.
        Dim wRet As Date = DateAdd(DateInterval.Minute, PropIni.時間調整_分数(), Now)
        If is制度改正開始日以降の日付とする Then
            If Const制度改正_開始日 > wRet Then
                Return Const制度改正_開始日
            End If
        End If
        Return wRet
    End Function

    ''' <summary>
    ''' 指定した日付の日数分前後した日付を返す
    ''' </summary>
    ''' <param name="日数">省略時１</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function 翌日または前日(d As Date, Optional ByVal 日数 As Integer = 1) As Date
        ' DateSerial normalizes an out-of-range day, so day 31 plus 1 rolls into the next month
        ' and day 1 minus 1 becomes the previous month's last day. The time part of d is dropped
        ' and the result is at midnight.
        Return DateSerial(西暦Y_Int(d), d日付関係.西暦M_Int(d), d日付関係.西暦D_Int(d) + 日数)
    End Function
    ''' <summary>
    ''' 指定した月数分前後した日付を返す。該当する日が無い場合は月末とする
    ''' </summary>
    ''' <param name="d"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function 翌月または前月(d As Date, Optional ByVal 月数 As Integer = 1) As Date
        '初日を求める
        Dim tgt日付D As Integer = d日付関係.日付D_Int(d)
        ' DateSerial also normalizes the month, so month 12 plus 1 becomes January of the next
        ' year, and negative counts roll back across years.
        Dim wREt = DateSerial(西暦Y_Int(d), d日付関係.西暦M_Int(d) + 月数, 1)
        ' The original day is kept when it fits the target month; otherwise it is clamped to the
        ' month end, e.g. the 31st shifted into a 30-day month gives the 30th. The time part is
        ' dropped.
        If tgt日付D <= 日付D_Int(月末(wREt)) Then
            wREt = DateSerial(西暦Y_Int(wREt), 西暦M_Int(wREt), tgt日付D)
        Else
            wREt = 月末(wREt)
        End If
        Return wREt
    End Function
    Public Function 翌年または前年(d As Date, Optional ByVal 年数 As Integer = 1) As Date
        ' There is no clamp here: day 29 of February moved to a non-leap year is normalized by
        ' DateSerial to March 1.
        Return DateSerial(Year(d) + 年数, Month(d), Day(d))
    End Function
    Public Function 月初(d As Date) As Date
        Return DateSerial(Year(d), Month(d), 1)
    End Function
    Public Function 月初(i年月_YYYYMM As Integer) As Date
        ' 0 stands for the current month, taken from 当日() so that the minute offset applies.
        If i年月_YYYYMM = 0 Then
            Return 月初(当日())
        End If
        ' VB '/' divides as Double and DateSerial's Integer parameter rounds the result; months
        ' 1–12 add at most .12, so a valid year is not rounded up.
        Return DateSerial(i年月_YYYYMM / 100, (i年月_YYYYMM Mod 100), 1)
    End Function
    Public Function 月末(d As Date) As Date
        ' Day 0 of the following month is the last day of this one, e.g. 28 or 29 for February;
        ' the result is at midnight.
        Return DateSerial(Year(d), Month(d) + 1, 0)
    End Function
    Public Function 月末_最終時間(d As Date) As Date
        ' Concatenates the date's default text with a time and lets VB convert the string back to
        ' Date, so it relies on the current culture reading its own date text.
        Return 月末(d) & " 23:59:59"
    End Function
    Public Function 月末(i年月_YYYYMM As Integer) As Date
        If i年月_YYYYMM = 0 Then
            Return 月末(当日())
        End If
        ' Same day-0 trick as 月末(Date), applied to the year and month taken from the YYYYMM value.
        Return DateSerial(i年月_YYYYMM / 100, (i年月_YYYYMM Mod 100) + 1, 0)
    End Function
    Public Function 日付D(d As Date) As String
        Return Format(d, "dd")
    End Function
    ''' <summary>
    ''' Day of month as an Integer, converted back from the two-digit dd text.
    ''' </summary>
    Public Function 日付D_Int(d As Date) As Integer
        Return ToInt(日付D(d), False)
    End Function
    Public Function 日付S_Int(d As Date) As Integer
        ' Reads the seconds field (ss) of the date.
        Return ToInt(Format(d, "ss"), False)
    End Function
    ''' <summary>
    ''' 曜日を表す数値（index)
    ''' </summary>
    ''' <param name="d"></param>
    ''' <param name="is初日は日曜日">省略時True。初日の曜日が日曜なら１、そうでなければ月曜で１</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function 曜日_Index(d As Date, Optional is初日は日曜日 As Boolean = True) As Integer
        ' Sunday-first numbering gives Sunday=1 through Saturday=7; Monday-first numbering gives
        ' Monday=1 through Sunday=7.
        Dim i曜日 As Integer = 0
        If is初日は日曜日 Then
            i曜日 = DatePart(DateInterval.Weekday, d, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Else
            i曜日 = DatePart(DateInterval.Weekday, d, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1)
        End If
        Return i曜日
    End Function
    Public Function 曜日_String(d As Date) As String
        Dim i曜日 As Integer = 0
        i曜日 = DatePart(DateInterval.Weekday, d, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        ' The Sunday-first index 1–7 picks one character of the weekday list by Mid, so 1 yields
        ' 日曜日; 週初日 and 週末 compare against this exact output.
        Return Mid("日月火水木金土", i曜日, 1) & "曜日"
    End Function

    Public Function 曜日_カッコつき1文字(d As Date) As String
        Dim i曜日 As Integer = 0
        i曜日 = DatePart(DateInterval.Weekday, d, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        ' Same single weekday character, wrapped in parentheses; 和暦MM月DD日_曜日空白HH_colon_MM inserts
        ' it between the date and the time.
        Return "(" & Mid("日月火水木金土", i曜日, 1) & ")"
    End Function

    Public Function 日時DHM(d As Date) As String
        Return Format(d, "dd HH:mm")
    End Function
    Public Function 時間HMS(d As Date, Optional ByVal IsNull時空白 As Boolean = False) As String
        ' An empty format string makes DateTime.ToString use the current culture's general
        ' pattern, so the text carries both date and time.
        Return _時間変換(d, "", IsNull時空白)
    End Function
    Public Function 時間HM(d As Date, Optional ByVal IsNull時空白 As Boolean = False) As String

        Return _時間変換(d, "", IsNull時空白)
    End Function

    Public Function _時間変換(d As Date, format As String, IsNull時空白 As Boolean) As String

        ' Ticks 0 is the zero Date (the value of Nothing); only with IsNull時空白 does it become
        ' empty text, and otherwise it is formatted like any other date.
        If d.Ticks = 0 AndAlso IsNull時空白 Then
            Return ""
        End If
        Return d.ToString(format)
    End Function

    Public Function 西暦YMD_年月日のみ(d As Date) As Date
        ' Drops the time part by formatting to yyyy-MM-dd and handing that text to ToDate.
        Return ToDate(西暦YMD(d))
    End Function

    Public Function 西暦YMD_最終時間つき(d As Date) As Date
        ' Same round trip, with 23:59:59 appended to mark the last second of the day.
        Return ToDate(西暦YMD(d) & " 23:59:59")
    End Function

    Public Function 西暦YMDHM(d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm", EnglishCultureInfo)
    End Function

    Public Function 西暦YMDHMS(d As Date) As String

        Return d.ToString("yyyy-MM-dd HH:mm:ss", EnglishCultureInfo)
    End Function

    Public Function 西暦YMD(d As Date) As String
        Return d.ToString("yyyy-MM-dd", EnglishCultureInfo)
    End Function

    Public Function 西暦YMD_Date(d As Date) As Date
        Return ToDate(西暦YMD(d))
    End Function

    Public Function 西暦YMD_SQL形式111_Slash(d As Date) As String
        Return d.ToString("yyyy/MM/dd", EnglishCultureInfo)
    End Function

    Public Function 西暦YM_Int(d As Date) As Integer

        ' The yyyyMM text is converted implicitly to Integer, so a date in March yields the year
        ' times 100 plus 3.
        Return d.ToString("yyyyMM", EnglishCultureInfo)
    End Function

    Public Function 西暦YM_Int翌年または前年(yyyymm_int As Integer, i年数 As Integer) As Integer
        ' Works from the first of the month, so no day clamping or February rollover can change
        ' the resulting month.
        Dim d As Date = 西暦YM_Int2Date月初(yyyymm_int)
        Dim q As Date = 翌年または前年(d, i年数)
        Return 西暦YM_Int(q)

    End Function


    Public Function 西暦YM_Int翌月または前月(yyyymm_int As Integer, i月数 As Integer) As Integer
        Dim d As Date = 西暦YM_Int2Date月初(yyyymm_int)
        Dim q As Date = 翌月または前月(d, i月数)
        Return 西暦YM_Int(q)

    End Function

    Public Function 西暦YM_Int2Date月初(yyyymm As Integer) As Date
        Return 西暦YM_Int2Date日指定(yyyymm, 1)
    End Function
    Public Function 西暦YM_Int2Date月末(yyyymm As Integer) As Date

        Return 月末(西暦YM_Int2Date月初(yyyymm))
    End Function

    Public Function 西暦YM_Int2Date日指定(yyyymm As Integer, Optional ByVal i日 As Integer = 1) As Date
        ' Same Double division as 月初(Integer). Years below 1900 or months outside 1–12 give
        ' Nothing, the zero Date. i日 goes to DateSerial unchecked, so 0 or a day past the month
        ' end rolls into the neighbouring month.
        Dim y_Int As Integer = yyyymm / 100
        Dim m_Int = yyyymm Mod 100
        If y_Int < 1900 OrElse 1 > m_Int OrElse m_Int > 12 Then
            Return Nothing
        End If
        Return DateSerial(y_Int, m_Int, i日)
    End Function

    Public Function 西暦YMD_Date日指定(yyyymmdd As Date, i日 As Integer) As Date

        ' Keeps the year and month of the date and replaces its day through the YYYYMM route,
        ' which brings in the 1900 lower bound.
        Return 西暦YM_Int2Date日指定(西暦YM_Int(yyyymmdd), i日)
    End Function
    Public Function 西暦Y_Int(d As Date) As Integer

        ' Year, month and day are read as EnglishCultureInfo text and converted implicitly to
        ' Integer; 翌日または前日 and 翌月または前月 build their results from these.
        Return d.ToString("yyyy", EnglishCultureInfo)
    End Function
    Public Function 西暦M_Int(d As Date) As Integer
        Return d.ToString("MM", EnglishCultureInfo)
    End Function
    Public Function 西暦D_Int(d As Date) As Integer
        Return d.ToString("dd", EnglishCultureInfo)
    End Function
    Public Function 和暦Y(d As Date, Optional ByVal IsNull時空白 As Boolean = False) As String
        Return 和暦Y(d, IsNull時空白, False)
    End Function
    Public Function 和暦Y_YearAsNumber(d As Date, Optional ByVal IsNull時空白 As Boolean = False) As String
        Return 和暦Y(d, IsNull時空白, True)
    End Function

    ''' <summary>
    ''' All era text in this group comes from _和暦_日付変換 with an empty format, which is the general
    ''' date-time pattern of JapaneseCalendarCultureInfo.
    ''' </summary>
    Private Function 和暦Y(d As Date, IsNull時空白 As Boolean, yearAsNumber As Boolean) As String

        If (yearAsNumber) Then
            Return _和暦_日付変換(d, "", IsNull時空白) & "年"
        End If
        Return _和暦_日付変換(d, "", IsNull時空白)

    End Function

    Public Function 和暦YM(d As Date, Optional ByVal IsNull時空白 As Boolean = False) As String

        Return 和暦YM(d, IsNull時空白, False)
    End Function
    Public Function 和暦YM_YearAsNumber(d As Date, Optional ByVal IsNull時空白 As Boolean = False) As String
        Return 和暦YM(d, IsNull時空白, True)
    End Function

    Private Function 和暦YM(d As Date, IsNull時空白 As Boolean, yearAsNumber As Boolean) As String

        If (yearAsNumber) Then
            Return _和暦_日付変換(d, "", IsNull時空白) & _和暦_日付変換(d, "", IsNull時空白)
        End If
        Return _和暦_日付変換(d, "", IsNull時空白)

    End Function

    Public Function 和暦YMD(d As Date, Optional ByVal IsNull時空白 As Boolean = False) As String
        Return 和暦YMD(d, IsNull時空白, False)
    End Function

    Public Function 和暦YMD_YearAsNumber(d As Date, Optional ByVal IsNull時空白 As Boolean = False) As String
        Return 和暦YMD(d, IsNull時空白, True)
    End Function

    Private Function 和暦YMD(d As Date, IsNull時空白 As Boolean, yearAsNumber As Boolean) As String
        If (yearAsNumber) Then

            Return _和暦_日付変換(d, "", IsNull時空白) & _和暦_日付変換(d, "", IsNull時空白)
        End If
        Return _和暦_日付変換(d, "", IsNull時空白)

    End Function

    Public Function 和暦YMD_無期限対応(d As Date, Optional ByVal IsNull時空白 As Boolean = False) As String

        ' MAX_DATE and the zero Date both mean there is no end date and show the message, unless
        ' IsNull時空白 is set; in that case the value goes on to 和暦YMD with the same flag.
        If MAX_DATE = d OrElse Nothing = d Then
            If Not IsNull時空白 Then
                Return const無期限_Msg
            End If
        End If
        Return 和暦YMD(d, IsNull時空白)
    End Function

    Public Function 和暦MD(d As Date, Optional ByVal IsNull時空白 As Boolean = False) As String
        Return _和暦_日付変換(d, "", IsNull時空白)
    End Function
    Public Function _和暦_日付変換(d As Date, format As String, IsNull時空白 As Boolean) As String
        ' A null date either becomes empty text or, without IsNull時空白, is replaced by a fixed
        ' placeholder date and formatted like a real one.
        If isNullDate(d) Then
            If IsNull時空白 Then
                Return ""
            Else
                d = ToDate("2000/1/1")
            End If
        End If
        Return d.ToString(format, JapaneseCalendarCultureInfo)
    End Function

    Public Function __Is和暦日付_MyDate内部用(d As String) As Boolean
        ' The text counts as an era date only if it round-trips: formatting it through
        ' __和暦YMD_MyDate内部用 must reproduce it once both sides are trimmed and 元年 is rewritten to
        ' 01年, so any other spacing or digit width fails. Empty text is rejected at once.
        If d = "" Then
            Return False
        End If
        Dim ret = __和暦YMD_MyDate内部用(d)
        If Trim(元To01(ret)) <> Trim(元To01(d)) Then
            Return False
        End If


        Return True

    End Function
    Public Function __和暦YMD_MyDate内部用(d As String, Optional ByVal prefix As String = "") As String

        ' Unparseable or null input returns the prefix followed by a blank template with the same
        ' layout, which keeps printed columns aligned.
        If DateJp.IsDate(d) = False OrElse isNullDate(DateJp.CDate(d)) Then

            Return (prefix & " 　　   年  月  日")
        End If
        Dim dd As DateTime = DateJp.CDate(d)
        ' Era name, a space, the two-digit era year, then month and day; callers trim away the
        ' space that follows the prefix.
        Return (prefix & " " & dd.ToString("gg yy'年'MM'月'dd'日'", JapaneseCalendarCultureInfo))
    End Function

    Public Function __和暦YMD_MyDate内部用(d As Date, Optional ByVal prefix As String = "") As String
        ' Goes through the date's default text and DateJp parsing, so the string overload's rules
        ' apply to Date values too.
        Return __和暦YMD_MyDate内部用(d.ToString, prefix)
    End Function

    Public Function __和暦YMD_MyDate内部用_無期限対応(d As Date, Optional ByVal prefix As String = "") As String

        ' Centres the message within the byte width of the blank template with the same prefix,
        ' putting half the difference on each side: if the template measured 20 and the message 6,
        ' 7 spaces go on each side. The Double is converted to Integer for PadLeft, so an odd
        ' difference is rounded.
        If MAX_DATE = d OrElse Nothing = d Then
            Dim w As Integer = s文字関係.ByteLengthFromString(prefix & " 　　   年  月  日")
            Dim l As Double = (w - s文字関係.ByteLengthFromString(const無期限_Msg)) / 2
            Return "".PadLeft(l) & const無期限_Msg & "".PadLeft(l)
        End If

        Return __和暦YMD_MyDate内部用(d.ToString, prefix)


    End Function
    Public Function __和暦YMD_印刷用_年号の後に空白無し(d As Date, Optional ByVal prefix As String = "", Optional NullDate時のパターン As String = "　　  年  月  日") As String

        If isNullDate(d) Then

            Return (NullDate時のパターン)
        End If
        ' Trimming removes the leading space, so character 3 is the space after a two-character
        ' era name; cutting it joins the era to its year. Era names of any other length are left
        ' as they are.
        Dim 和暦 = Trim(__和暦YMD_MyDate内部用(d.ToString))
        If " " = Mid(和暦, 3, 1) Then
            和暦 = Mid(和暦, 1, 2) & Mid(和暦, 4)
        End If
        Return prefix & 和暦
    End Function


    Public Function __和暦YMD_印刷用_年号の後に空白無し_無期限対応(d As Date, Optional ByVal prefix As String = "", Optional NullDate時のパターン As String = "　　  年  月  日") As String
        ' Same centring as the MyDate variant, but measured against the caller's null pattern,
        ' which does not include the prefix.
        If MAX_DATE = d OrElse Nothing = d Then
            Dim w As Integer = s文字関係.ByteLengthFromString(NullDate時のパターン)
            Dim l As Double = (w - s文字関係.ByteLengthFromString(const無期限_Msg)) / 2
            Return "".PadLeft(l) & const無期限_Msg & "".PadLeft(l)
        End If
        Return __和暦YMD_印刷用_年号の後に空白無し(d, prefix, NullDate時のパターン)
    End Function

    Public Function __和暦YM_印刷用_年号の後に空白無し(d As Date, Optional ByVal prefix As String = "", Optional NullDate時のパターン As String = "　　  年  月  日") As String

        If isNullDate(d) Then

            Return (NullDate時のパターン)
        End If
        ' __和暦YM_MyDate内部用 adds no leading space, so the same third-character check applies
        ' directly.
        Dim 和暦 = Trim(__和暦YM_MyDate内部用(d))
        If " " = Mid(和暦, 3, 1) Then
            和暦 = Mid(和暦, 1, 2) & Mid(和暦, 4)
        End If
        Return prefix & 和暦
    End Function

    Public Function __和暦YMDHM_年号の後に空白無し(d As Date, Optional ByVal prefix As String = "") As String

        If isNullDate(d) Then

            ' A null date returns a fixed blank template, and prefix is not added to it.
            Return ("　　  年  月  日   :  ")
        End If
        Return (prefix & d.ToString("ggyy'年'MM'月'dd'日' HH:mm", JapaneseCalendarCultureInfo))
    End Function


    Public Function __和暦YM_MyDate内部用_無期限対応(d As Date) As String
        If MAX_DATE = d OrElse Nothing = d Then
            ' The centring width here comes from the year-month blank template that
            ' __和暦YM_MyDate内部用 returns for null dates.
            Dim w As Integer = s文字関係.ByteLengthFromString("　　   年  月")
            Dim l As Double = (w - s文字関係.ByteLengthFromString(const無期限_Msg)) / 2
            Return "".PadLeft(l) & const無期限_Msg & "".PadLeft(l)
        End If
        Return __和暦YM_MyDate内部用(d)

    End Function

    Public Function __和暦YM_MyDate内部用(d As Date) As String


        If isNullDate(d) Then

            Return ("　　   年  月")
        End If
        Dim dd As DateTime = DateJp.CDate(d)
        Return (dd.ToString("gg yy'年'MM'月'", JapaneseCalendarCultureInfo))

    End Function


    Public Function __和暦MD_MyDate内部用(d As Date, prefix As String, Optional ByVal isNullのとき年月なし As Boolean = False) As String

        ' A null date gives empty text when isNullのとき年月なし is set, otherwise the prefix with a
        ' blank month-day template.
        If isNullDate(d) Then
            If isNullのとき年月なし Then
                Return ""
            End If
            Return prefix & "  月  日"
        End If
        Dim dd As DateTime = DateJp.CDate(d)
        Return prefix & dd.ToString("MM'月'dd'日'", JapaneseCalendarCultureInfo)
    End Function

    Public Function __和暦YYMM_Int(d As Date) As Integer
        ' yyMM in the era calendar converted to Integer, e.g. era year 5 in month 3 gives 0503 and
        ' so 503.
        Return ToInt(DateJp.CDate(d).ToString("yyMM", JapaneseCalendarCultureInfo), False)
    End Function
    ''' <summary>
    ''' These internal formats pass no culture, so they follow the current thread culture; a null
    ''' date gives empty text.
    ''' </summary>
    Public Function __西暦YYYY_MM_DD_HH_MM_SS_内部用(d As Date) As String

        If isNullDate(d) Then

            Return ""
        End If
        Return (d.ToString("yyyy-MM-dd HH:mm:ss"))
    End Function

    Public Function __西暦YYYYMMDDHHMMSS_内部用(d As Date) As String

        If isNullDate(d) Then

            Return ""
        End If
        Return (d.ToString("yyyyMMddHHmmss"))
    End Function
    Public Function __西暦HH_MM_内部用(d As Date) As String

        If isNullDate(d) Then

            Return ""
        End If
        Return (d.ToString("HH:mm"))
    End Function

    Public Function __西暦YYYYMMDD_内部用(d As Date) As String

        If isNullDate(d) Then

            Return ""
        End If
        Return (d.ToString("yyyyMMdd"))
    End Function

    ''' <summary>
    ''' A null date gives a slash placeholder rather than empty text.
    ''' </summary>
    Public Function __西暦MMDD_内部用(d As Date) As String

        If isNullDate(d) Then

            Return "  /  "
        End If
        Return (d.ToString("MMdd"))
    End Function

    Public Function __西暦MMDD_内部用_スラッシュ付き(d As Date) As String

        If isNullDate(d) Then

            Return "  /  "
        End If
        ' In a custom format '/' is the current culture's date separator, not a literal slash.
        Return (d.ToString("MM/dd"))
    End Function


    Public Function __和暦HYYdotMMdotDD_内部用_無期限対応(d As Date) As String
        If MAX_DATE = d OrElse Nothing = d Then
            ' Centres the message within a fixed width of 9 instead of a measured template.
            Dim w As Integer = 9
            Dim l As Double = (w - s文字関係.ByteLengthFromString(const無期限_Msg)) / 2
            Return "".PadLeft(l) & const無期限_Msg & "".PadLeft(l)
        End If
        Return __和暦HYYdotMMdotDD_内部用(d)

    End Function

    Public Function __和暦HYYdotMMdotDD_内部用(d As Date) As String
        If isNullDate(d) Then

            Return ""
        End If
        ' The English era initial from Get英略元号 precedes the era date; '.' is copied literally by
        ' the custom format.
        Return Get英略元号(d) & d.ToString("yy.MM.dd", JapaneseCalendarCultureInfo)

    End Function

    Public Function __和暦HYY年MM月DD日_内部用(d As Date) As String
        If isNullDate(d) Then

            Return ""
        End If
        ' The era year and the 年-month-day part are formatted in separate calls, the same split
        ' the YearAsNumber variants use, after the English era initial.
        Return Get英略元号(d) & d.ToString("yy", JapaneseCalendarCultureInfo) & d.ToString("'年'MM'月'dd'日'", JapaneseCalendarCultureInfo)
    End Function

    Public Function __和暦YYYYMM_内部用(d As Date) As String
        If isNullDate(d) Then

            Return ""
        End If
        Return d.ToString("yyMM", JapaneseCalendarCultureInfo)


    End Function
    Public Function 和暦YMDHMS(d As Date) As String
        Return 和暦YMDHMS(d, False)
    End Function
    Public Function 和暦YMDHMS_YearAsNumber(d As Date) As String
        Return 和暦YMDHMS(d, True)
    End Function
    Private Function 和暦YMDHMS(d As Date, formatYearAsNumber As Boolean) As String

        ' Formatting era and year in a call of their own, apart from the 年 literal, is what
        ' distinguishes the YearAsNumber variants; both calls use JapaneseCalendarCultureInfo, so
        ' they agree on the era.
        If formatYearAsNumber Then
            Return d.ToString("ggyy", JapaneseCalendarCultureInfo) & d.ToString("'年'MM'月'dd'日' HH'時'mm'分'ss'秒'", JapaneseCalendarCultureInfo)
        End If
        Return d.ToString("ggyy'年'MM'月'dd'日' HH'時'mm'分'ss'秒'", JapaneseCalendarCultureInfo)
    End Function

    Public Function 和暦YMDHM(d As Date) As String
        Return 和暦YMDHM(d, False)
    End Function
    Public Function 和暦YMDHM_YearAsNumber(d As Date) As String
        Return 和暦YMDHM(d, True)
    End Function
    Private Function 和暦YMDHM(d As Date, yearAsNumber As Boolean) As String

        If yearAsNumber Then

            Return d.ToString("ggyy", JapaneseCalendarCultureInfo) & d.ToString("'年'MM'月'dd'日' HH'時'mm'分'", JapaneseCalendarCultureInfo)
        End If
        Return d.ToString("ggyy'年'MM'月'dd'日' HH'時'mm'分'", JapaneseCalendarCultureInfo)
    End Function


    Public Function 和暦YY年MM月DD日空白HH_colon_MM(d As Date) As String
        Return 和暦YY年MM月DD日空白HH_colon_MM(d, False)
    End Function

    Public Function 和暦YY年MM月DD日空白HH_colon_MM_YearAsNumber(d As Date) As String
        Return 和暦YY年MM月DD日空白HH_colon_MM(d, True)
    End Function
    Private Function 和暦YY年MM月DD日空白HH_colon_MM(d As Date, yearAsNumber As Boolean) As String

        If yearAsNumber Then

            Return d.ToString("ggyy", JapaneseCalendarCultureInfo) & d.ToString("'年'MM'月'dd'日' HH:mm", JapaneseCalendarCultureInfo)
        End If
        Return d.ToString("ggyy'年'MM'月'dd'日' HH:mm", JapaneseCalendarCultureInfo)
    End Function

    Public Function 和暦MM月DD日空白HH_colon_MM(d As Date) As String

        Return d.ToString("MM'月'dd'日' HH:mm", JapaneseCalendarCultureInfo)
    End Function

    Public Function 和暦MM月DD日_曜日空白HH_colon_MM(d As Date) As String

        ' Month-day, then the weekday character in parentheses from 曜日_カッコつき1文字, then the time.
        Return d.ToString("MM'月'dd'日'", JapaneseCalendarCultureInfo) & 曜日_カッコつき1文字(d) & d.ToString(" HH:mm", JapaneseCalendarCultureInfo)
    End Function
    Public Function H時M分S秒(d As Date) As String

        Return d.ToString("HH'時'mm'分'ss'秒'", JapaneseCalendarCultureInfo)
    End Function
    Public Function H時M分(d As Date, Optional ByVal IsNull時空白 As Boolean = False) As String
        If IsNull時空白 And isNullDate(d) Then
            Return ""
        End If
        ' The unquoted 時 and 分 are copied literally by the custom format.
        Return d.ToString("HH時mm分", JapaneseCalendarCultureInfo)
    End Function

    Public Function 和暦YMDHM_オプション専用(d As Date) As String

        Return d.ToString("MM'月'dd'日' HH:mm", JapaneseCalendarCultureInfo)
    End Function
    ''' <summary>
    ''' H20.11.20形式
    ''' </summary>
    ''' <param name="d"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function 和暦簡略Dot表示YMD(d As Date) As String

        If Nothing = d Then
            Return "   .  .  "
        End If
        ' The English era initial precedes yy.MM.dd; a zero Date instead returns a dotted blank
        ' template of the same shape.
        Dim pre As String = Get英略元号(d)
        Return pre & d.ToString("yy.MM.dd", JapaneseCalendarCultureInfo)
    End Function

    Public Function 和暦簡略Dot表示YMD_無期限対応(d As Date) As String
        If MAX_DATE = d OrElse Nothing = d Then
            Return const無期限_Msg
        End If
        Return 和暦簡略Dot表示YMD(d)

    End Function

    Public Function 和暦年号のみ簡略YMD(d As Date) As String

        ' A zero Date returns a fixed not-set message instead of a formatted date.
        If Nothing = d Then
            Return "年月日未設定"
        End If
        Dim pre As String = Get英略元号(d)
        Return pre & d.ToString("yy", JapaneseCalendarCultureInfo) & d.ToString("'年'MM'月'dd'日'", JapaneseCalendarCultureInfo)
    End Function

    Public Function 和暦年号のみ簡略YM(d As Date) As String

        If Nothing = d Then
            Return "年月未設定"
        End If
        Dim pre As String = Get英略元号(d)
        Return pre & d.ToString("yy", JapaneseCalendarCultureInfo) & d.ToString("'年'MM'月'", JapaneseCalendarCultureInfo)
    End Function

    ''' <summary>
    ''' 現在何歳かを求める。期日をうしろに代入することで、その日付までに何歳かも求められる。
    ''' </summary>
    ''' <param name="d">生年月日</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function 年齢(d As Date, Optional ByVal この日までに何歳か As Date = Nothing) As Integer
        ' Counts calendar-month boundaries between the two dates and truncates to whole years; an
        ' omitted reference date is replaced by Date.Today when isNullDate accepts it.
        If isNullDate(この日までに何歳か) Then
            この日までに何歳か = Date.Today
        End If

        Dim iret As Integer = DateDiff(DateInterval.Month, d, この日までに何歳か, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim iNenrei As Integer = Fix(iret / 12) ' 返された月数を年に変換

        ' Within the birth month the boundary count already includes the current year, so a
        ' birthday still ahead subtracts one: born on the 20th and checked on the 10th of the same
        ' month 30 years later gives 360 months, 30 years, then 29.
        If Month(d) = Month(この日までに何歳か) Then ' 誕生月と当月が一致した場合

            ' 日付を確認し、 Birthday が当日より大きければ、年から 1 を引く
            If Day(d) > Day(この日までに何歳か) Then iNenrei = iNenrei - 1
        End If
        Return iNenrei
    End Function
    ''' <summary>
    ''' o終了_年月日時間≒o開始_年月日時間の場合、１日と判定される.그러므로、○○時30分から12時間、とセットする。
    ''' j場合によっては、３０分の後に更に１日を足すことで回避する必要がある
    ''' </summary>
    ''' <param name="i開始時間"></param>
    ''' <param name="i終了時間"></param>
    ''' <param name="o開始_年月日時間"></param>
    ''' <param name="o終了_年月日時間"></param>
    ''' <remarks></remarks>
    Public Sub 開始終了時間を年月日つきで求める(i開始時間 As String, i終了時間 As String, ByRef o開始_年月日時間 As Date, ByRef o終了_年月日時間 As Date, Optional is最大は翌日の0時 As Boolean = False, Optional ByVal iベース_年月日 As Date = Nothing)

        ' Both outputs are cleared first, so invalid input leaves them as Nothing. The times are
        ' attached to iベース_年月日 or, when that is null, to a fixed far-future base date.
        o開始_年月日時間 = Nothing
        o終了_年月日時間 = Nothing
        Dim zRuleOverDate As String = "2099-01-01"
        If Not isNullDate(iベース_年月日) Then
            zRuleOverDate = 西暦YMD(iベース_年月日)
        End If
        If (IsDate(i開始時間) AndAlso IsDate(i終了時間)) = False Then

            Exit Sub
        End If

        ' The times are compared as text, so both need the same zero-padded HH:mm layout for the
        ' order to be chronological. Equal times take the overnight branch and give a 24-hour
        ' span.
        If i開始時間 < i終了時間 Then
            o開始_年月日時間 = CDate(zRuleOverDate & " " & i開始時間)
            o終了_年月日時間 = CDate(zRuleOverDate & " " & i終了時間)
        Else
            '翌朝まで勤務
            Dim z終了時間 = i終了時間
            ' With is最大は翌日の0時 the overnight end is set to midnight at the start of the next day,
            ' whatever end time was given.
            If is最大は翌日の0時 Then
                z終了時間 = "00:00"
            End If
            o開始_年月日時間 = CDate(zRuleOverDate & " " & i開始時間)
            ' The next base day comes from 翌日または前日 and is joined as text to the end time before
            ' CDate; e.g. start 22:00 and end 06:00 run from 22:00 on the base day to 06:00 on the
            ' next.
            o終了_年月日時間 = CDate(翌日または前日(CDate(zRuleOverDate)) & " " & z終了時間)
        End If

    End Sub


    ''' <summary>
    ''' 期間が重なっているとは、
    ''' 期間2の開始日が期間1の開始の範囲内、終了の範囲内　という条件、
    ''' もしくは、期間2が期間1を包括している、
    ''' </summary>
    ''' <param name="i年月日_開始1"></param>
    ''' <param name="i年月日_終了1"></param>
    ''' <param name="i年月日_開始2"></param>
    ''' <param name="i年月日_終了2"></param>
    ''' <param name="is終了と開始が同じなら重なりと判定する">省略時:True</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Isお互いの期間が重なっている(i年月日_開始1 As Date, ByVal i年月日_終了1 As Date, i年月日_開始2 As Date, ByVal i年月日_終了2 As Date, Optional ByVal is終了と開始が同じなら重なりと判定する As Boolean = True) As Boolean
        ' Each range is first put in start-before-end order. In inclusive mode the periods overlap
        ' when period 2's start or end lies within period 1, or period 1's start lies within
        ' period 2, which covers period 2 enclosing period 1; touching ends count.
        Dim ret As Boolean = False

        If i年月日_開始1 > i年月日_終了1 Then
            Dim w As Date = i年月日_開始1
            i年月日_開始1 = i年月日_終了1
            i年月日_終了1 = w
        End If
        If i年月日_開始2 > i年月日_終了2 Then
            Dim w As Date = i年月日_開始2
            i年月日_開始2 = i年月日_終了2
            i年月日_終了2 = w
        End If
        If is終了と開始が同じなら重なりと判定する Then

            If i年月日_開始1 <= i年月日_開始2 And i年月日_開始2 <= i年月日_終了1 Then
                ret = True
            ElseIf i年月日_開始1 <= i年月日_終了2 And i年月日_終了2 <= i年月日_終了1 Then
                ret = True
            ElseIf i年月日_開始2 <= i年月日_開始1 And i年月日_開始1 <= i年月日_終了2 Then
                ret = True
            End If
        Else
            ' In exclusive mode the ranges are reordered so that period 1 starts first, and the
            ' bounds on period 1's side become strict. Example: 9–12 and 12–15 overlap in
            ' inclusive mode but not here; identical starts still overlap.
            If i年月日_開始1 > i年月日_開始2 Then
                Dim Q As Date = i年月日_開始1
                i年月日_開始1 = i年月日_開始2
                i年月日_開始2 = Q
                Q = i年月日_終了1
                i年月日_終了1 = i年月日_終了2
                i年月日_終了2 = Q
            End If
            If i年月日_開始1 <= i年月日_開始2 And i年月日_開始2 < i年月日_終了1 Then
                ret = True
            ElseIf i年月日_開始1 < i年月日_終了2 And i年月日_終了2 <= i年月日_終了1 Then
                ret = True
            ElseIf i年月日_開始2 <= i年月日_開始1 And i年月日_開始1 <= i年月日_終了2 Then
                ret = True
            End If
        End If

        Return ret

    End Function

    ''' <summary>
    ''' チェックされる期間_開始、終了 のいずれかが期間開始、終了　に含まれているならTrue
    ''' </summary>
    ''' <param name="i期間_開始"></param>
    ''' <param name="i期間_終了"></param>
    ''' <param name="iチェックされる日時_開始"></param>
    ''' <param name="iチェックされる日時_終了"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Is期間の中に完全に含まれる(i期間_開始 As Date, ByVal i期間_終了 As Date, iチェックされる日時_開始 As Date, ByVal iチェックされる日時_終了 As Date) As Boolean

        ' Both ranges are ordered first. The result is True when either end of the checked range
        ' lies inside the period, bounds included: period 10–20 with checked 15–25 gives True, but
        ' checked 5–25, which encloses the period, gives False.
        If i期間_開始 > i期間_終了 Then
            Dim w As DateTime = i期間_開始
            i期間_開始 = i期間_終了
            i期間_終了 = w
        End If
        If iチェックされる日時_開始 > iチェックされる日時_終了 Then
            Dim w As DateTime = iチェックされる日時_開始
            iチェックされる日時_開始 = iチェックされる日時_終了
            iチェックされる日時_終了 = w
        End If
        If i期間_開始 <= iチェックされる日時_開始 And iチェックされる日時_開始 <= i期間_終了 Then
        ElseIf i期間_開始 <= iチェックされる日時_終了 And iチェックされる日時_終了 <= i期間_終了 Then
        Else
            GoTo J1
        End If

        Return True

J1:
        Return False
    End Function

    ''' <summary>
    ''' チェックされる期間_開始、終了 が期間開始、終了　に完全に含まれているならTrue
    ''' </summary>
    ''' <param name="i期間_開始"></param>
    ''' <param name="i期間_終了"></param>
    ''' <param name="iチェックされる日時_開始"></param>
    ''' <param name="iチェックされる日時_終了"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Is期間の中に完全に含まれる_本当に完全に含まれている(i期間_開始 As Date, ByVal i期間_終了 As Date, iチェックされる日時_開始 As Date, ByVal iチェックされる日時_終了 As Date) As Boolean
        If i期間_開始 > i期間_終了 Then
            Dim w As DateTime = i期間_開始
            i期間_開始 = i期間_終了
            i期間_終了 = w
        End If
        If iチェックされる日時_開始 > iチェックされる日時_終了 Then
            Dim w As DateTime = iチェックされる日時_開始
            iチェックされる日時_開始 = iチェックされる日時_終了
            iチェックされる日時_終了 = w
        End If

        ' Both ends must lie inside the period, bounds included, so 12–18 within 10–20 is True and
        ' 15–25 is False.
        If i期間_開始 <= iチェックされる日時_開始 And iチェックされる日時_開始 <= i期間_終了 AndAlso i期間_開始 <= iチェックされる日時_終了 And iチェックされる日時_終了 <= i期間_終了 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' 対象年月用コンボボックスに年月作成・セット
    ''' </summary>
    ''' <param name="combo"></param>
    ''' <param name="デフォルト日付">省略時当日</param>
    ''' <remarks></remarks>
    Public Sub MakeCmb対象年月(combo As ComboBox, Optional ByVal デフォルト日付 As Date = Nothing, Optional ByVal 最終日付 As Date = Nothing)

        ' The current selection is captured before Clear so the same year-month can be selected
        ' again after the list is rebuilt.
        Dim iniComboData As cComboData = Nothing
        If combo.SelectedItem IsNot Nothing Then
            iniComboData = combo.SelectedItem
        End If
        ' With no default given, today's yyyy-MM-dd text is assigned to the Date parameter by
        ' implicit conversion.
        If isNullDate(デフォルト日付) Then
            デフォルト日付 = d日付関係.西暦YMD(d日付関係.当日())
        End If
        Dim デフォルト As cComboData = Nothing
        ' An omitted last date becomes Const制度改正_最終期限日; the list always starts at the month of
        ' Const制度改正_開始日.
        If isNullDate(最終日付) Then
            最終日付 = Const制度改正_最終期限日
        End If
        Dim cd As cComboData
        With combo.Items
            .Clear()
            Dim iTgtDate As DateTime = Const制度改正_開始日
            ' The comparison uses YYYYMM integers, so the day part is irrelevant; each month from
            ' the start month up to the last date's month gets an item with 和暦YM as display text
            ' and 西暦YMD as key.
            Do Until 西暦YM_Int(iTgtDate) > 西暦YM_Int(最終日付) ' 最終月より比較する日付が後であればループから脱出
                cd = New cComboData(和暦YM(iTgtDate), 西暦YMD(iTgtDate))
                ' A previous selection takes priority and is matched by the year-month parsed from
                ' its key; デフォルト日付 is consulted only when nothing was selected, so a previous
                ' month outside the new range falls back to index 0.
                If iniComboData IsNot Nothing Then
                    If d日付関係.西暦YM_Int(iTgtDate) = 西暦YM_Int(ToDate(iniComboData.内部キー)) Then
                        デフォルト = cd
                    End If
                ElseIf 西暦YM_Int(iTgtDate) = 西暦YM_Int(デフォルト日付) Then

                    デフォルト = cd
                End If
                ' Inserting at the top puts the newest month first, so index 0 is the last month
                ' in range.
                .Insert(0, cd)
                iTgtDate = 翌月または前月(iTgtDate, 1)
            Loop
        End With

        If デフォルト IsNot Nothing Then

            combo.SelectedItem = デフォルト
        Else
            combo.SelectedIndex = 0
        End If
    End Sub

    Public Function Parse開始時刻(timeString As String) As System.TimeSpan
        Dim result As System.TimeSpan
        ' Unparseable start text becomes 00:00, the start of the day.
        If TimeSpan.TryParse(timeString, result) = False Then
            result = TimeSpan.Zero
        End If
        Return result

    End Function
    Public Function Parse終了時刻(timeString As String) As System.TimeSpan
        Dim result As System.TimeSpan
        If TimeSpan.TryParse(timeString, result) = False Then
            ' Unparseable end text becomes 23:59, one minute before the next day, so a missing end
            ' covers the rest of the day.
            result = TimeSpan.FromDays(1) - TimeSpan.FromMinutes(1)
        End If
        Return result

    End Function
    Public Function convertDateToString午前午後12時間表記(dt As Date) As String
        If isNullDate(dt) Then
            Return ""
        End If
        Dim wHour = dt.Hour
        ' Hours 12–23 lose 12, so 12:xx prints 00 and 15:05 prints 03時05分 after the current
        ' culture's tt designator.
        If 12 <= wHour Then
            wHour -= 12
        End If
        Return dt.ToString("tt") & wHour.ToString("00") & "時" & dt.ToString("mm分")

    End Function

    Public Function Get元号() As String
        Return Get元号(Date.Today)
    End Function

    Public Function Get元号(d As Date) As String
        If isNullDate(d) Then
            Return ""
        End If
        ' Era number from the calendar of JapaneseCalendarCultureInfo, then that era's name; null
        ' dates give empty text.
        Dim eraIndex As Integer = JapaneseCalendarCultureInfo.DateTimeFormat.Calendar.GetEra(d)
        Return JapaneseCalendarCultureInfo.DateTimeFormat.GetEraName(eraIndex)
    End Function
    Public Function Get略元号() As String
        Return Get略元号(Date.Today)
    End Function

    Public Function Get略元号(d As Date) As String
        If isNullDate(d) Then
            Return ""
        End If
        ' Returns the first character of the era name from Get元号.
        Return Get元号(d).Substring(0, 1)
    End Function
    Public Function Get英略元号() As String
        Return Get英略元号(Date.Today)
    End Function

    Public Function Get英略元号(d As Date) As String
        If isNullDate(d) Then
            Return ""
        End If
        ' Dates before 明治元日 are replaced by today before the era lookup, so they get the current
        ' era's letter.
        If d < JapaneseCalendar明治元日 Then
            d = Date.Today
        End If

        Dim eraIndex As Integer = JapaneseCalendarCultureInfo.DateTimeFormat.Calendar.GetEra(d)
        ' Tries each letter A–Z with DateTimeFormatInfo.GetEra, which maps an era name or
        ' abbreviation to its number and returns -1 when unknown; the first letter matching this
        ' date's era is returned, or Nothing if none does.
        For i As Integer = 65 To 90 'A-Z
            If JapaneseCalendarCultureInfo.DateTimeFormat.GetEra(CStr(Chr(i))) = eraIndex Then
                Return Chr(i).ToString()
            End If
        Next

        Return Nothing
    End Function

    Public Function GetJapaneseEras() As System.Collections.Generic.SortedDictionary(Of Date, String)

        Dim eramap As New SortedDictionary(Of Date, String)()
        ' Builds a map from each era's first day to its name, sorted by date. 明治 takes its start
        ' from the shared 明治元日 field; the other eras read their start ticks from the calendar's
        ' non-public helper object.
        For Each eraInt As Integer In JapaneseCalendarCultureInfo.DateTimeFormat.Calendar.Eras
            Dim eraName As String = JapaneseCalendarCultureInfo.DateTimeFormat.GetEraName(eraInt)
            If eraName = "明治" Then
                eramap.Add(JapaneseCalendar明治元日, eraName)
            Else

                Dim calendarType As Type = GetType(JapaneseCalendar)
                ' Uses reflection on non-public members named helper, m_EraInfo and ticks,
                ' repeated for each era.
                Dim helper As System.Reflection.FieldInfo = calendarType.GetField("helper", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Instance)
                Dim helperObject As Object = helper.GetValue(JapaneseCalendarCultureInfo.DateTimeFormat.Calendar)
                Dim helperType As Type = helper.FieldType
                Dim eraInfo As System.Reflection.FieldInfo = helperType.GetField("m_EraInfo", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.NonPublic)
                Dim eras As Array
                eras = DirectCast(eraInfo.[GetValue](helperObject), Array)
                Dim eraType As Type = eras.GetValue(0).[GetType]()
                Dim ticksField As System.Reflection.FieldInfo = eraType.GetField("ticks", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Instance)
                ' The era-info array is indexed from its end: era number eraInt reads the entry at
                ' position Length - eraInt, and its ticks become the era's start DateTime.
                Dim gengou As DateTime = New DateTime(CLng(ticksField.GetValue(eras.GetValue(eras.Length - eraInt))))
                eramap.Add(gengou, eraName)

            End If
        Next
        Return eramap
    End Function

    ''' <summary>
    ''' 元号の開始日をNullableで返す
    ''' </summary>
    ''' <param name="eraName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetJapaneseEraFirstDate(eraName As String) As System.Nullable(Of Date)

        Dim eras As System.Collections.Generic.SortedDictionary(Of Date, String) = GetJapaneseEras()
        If Not eras.ContainsValue(eraName) Then
            Return Nothing
        End If
        ' ContainsValue has already ruled out an absent name, so Single finds the one matching
        ' pair; an unknown name instead gives a Nullable with no value.
        Dim pair As KeyValuePair(Of Date, String) = eras.Single(Function(e) e.Value = eraName)
        Return pair.Key
    End Function

    ''' <summary>
    ''' 元号の最終日をNullableで返す
    ''' </summary>
    ''' <param name="eraName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetJapaneseEraLastDate(eraName As String) As System.Nullable(Of Date)

        Dim eras As System.Collections.Generic.SortedDictionary(Of Date, String) = GetJapaneseEras()

        ' Finds the era, steps to the next one in date order and returns the day before that era's
        ' start; the latest era and unknown names both give no value, because FirstOrDefault of an
        ' empty sequence of Date? is Nothing.
        Return eras.SkipWhile(Function(e) e.Value <> eraName).Skip(1).Select(Function(e) CType(e.Key.AddDays(-1), Date?)).FirstOrDefault()

    End Function

    Public Function GetJapaneseEraYearAs元Or00(d As Date) As String
        If isNullDate(d) Then
            Return ""
        End If
        ' The era year is formatted together with the 年 literal and then stripped of it, so
        ' whatever the culture writes for that pairing, a two-digit year or 元, is kept.
        Return d.ToString("yy'年'", JapaneseCalendarCultureInfo).TrimEnd("年"c)


    End Function

    Public Function GetJapaneseEraYearAsNumber(d As Date) As Integer
        If isNullDate(d) Then
            Return -1
        End If
        ' The two-digit era year is converted implicitly to Integer; null dates give -1.
        Return d.ToString("yy", JapaneseCalendarCultureInfo)
    End Function
    Friend Function 元To01(input As String) As String
        Dim output As String = Nothing
        If TryConvert元To01(input, output) Then
            Return output
        End If
        Return input
    End Function
    Friend Function TryConvert元To01(input As String, ByRef result As String) As Boolean
        ' Every 元年 becomes 01年; Nothing, or text without 元年, is passed through unchanged with
        ' False.
        If input IsNot Nothing AndAlso input.Contains("元年") Then
            result = input.Replace("元年", "01年")
            Return True
        End If
        result = input
        Return False
    End Function
End Structure 'd日付関係_DATA
