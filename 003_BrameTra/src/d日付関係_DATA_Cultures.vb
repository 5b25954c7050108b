Imports System.Globalization

''' <summary>
''' Public part of d日付関係_DATA (fc exposes it) that sets its shared cultures.
''' </summary>
Partial Public Structure d日付関係_DATA
    Shared Sub New()
        JapaneseCalendarCultureInfo = New CultureInfo("ja-JP", False)
        JapaneseCalendarCultureInfo.DateTimeFormat.Calendar = New JapaneseCalendar()
        EnglishCultureInfo = New CultureInfo("en-US", False)
        JapaneseCalendar明治元日 = JapaneseCalendarCultureInfo.DateTimeFormat.Calendar.MinSupportedDateTime
        ' True where the runtime writes the first year of an era as 元年 itself.
        JapaneseEraGannenEnabled = New Date(2019, 5, 1).ToString("ggy'年'", JapaneseCalendarCultureInfo).Contains("元")
    End Sub
End Structure
