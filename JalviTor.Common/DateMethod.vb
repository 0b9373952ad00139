Option Strict Off

Imports System.Text.RegularExpressions

Namespace JalviTor.Common.DateMethod
    ''' <summary>
    ''' 日付と和暦の変換。元号番号は 1 明治, 2 大正, 3 昭和, 4 平成, 5 令和。
    ''' </summary>
    Public Class DateMethod
        ' Short・六桁全角無し元号数値月日 は "GYYMM"、それ以外は "GYYMMDD"
        Public Enum WarekiNumberStringType
            [Short]
            [Long]
            LongStyle
            Typegge_mm_dd
            六桁全角無し元号数値月日
        End Enum

        ' Type3 は "令和05年04月01日"、それ以外は "令和05年04月"
        Public Enum WarekiKanjiType
            七桁
            GyNenTsuki
            ggyyMM
            Nengetsu
            Type2
            Type3
        End Enum

        ' Type1 は "R05/04"、Type2 は "R05/04/01"
        Public Enum WarekiAlphabetType
            Type1
            Type2
        End Enum

        ' Normal は年月日を2桁ゼロ埋め
        Public Enum WarekiAlphabetFillType
            Normal
        End Enum

        ''' <summary>
        ''' 元号名, 元号英字 and 元号初日 are all indexed by era number minus one, so the three must keep the
        ''' same order and length.
        ''' </summary>
        Private Shared ReadOnly 元号名 As String() = {"明治", "大正", "昭和", "平成", "令和"}
        Private Const 元号英字 As String = "MTSHR"
        ' 明治の初日は 1868-01-25 とする
        Private Shared ReadOnly 元号初日 As Date() = {#1/25/1868#, #7/30/1912#, #12/25/1926#, #1/8/1989#, #5/1/2019#}
        ''' <summary>
        ''' The whole string must match: an era name, then a year, month and day of one or two
        ''' digits each, so surrounding spaces or other characters make the match fail.
        ''' </summary>
        Private Shared ReadOnly 漢字形式 As New Regex("^(" & String.Join("|", 元号名) & ")([0-9]{1,2})年([0-9]{1,2})月([0-9]{1,2})日$")

        ' 日付の元号番号を返し、和暦年を wkYear に入れる
        Private Shared Function 元号番号(wkDate As Date, ByRef wkYear As Integer) As Integer
            ' Starts at 令和 and steps down while the date is before the era's first day; a date
            ' before 明治 still ends at era 1. For example, 2019-04-30 is before 2019-05-01, so g
            ' becomes 4.
            Dim g As Integer = 5
            Do While g > 1 AndAlso wkDate < 元号初日(g - 1)
                g -= 1
            Loop
            ' Counts calendar years only, so the era's starting year is year 1 even when the era
            ' began mid-year: 2019-04-30 gives 2019 - 1989 + 1 = 31.
            wkYear = wkDate.Year - 元号初日(g - 1).Year + 1
            Return g
        End Function

        ' 元号の期間内にある実在の日付だけを返す
        Private Shared Function 和暦日付(g As Integer, y As Integer, m As Integer, d As Integer) As Date?
            If g < 1 OrElse g > 5 OrElse m < 1 OrElse m > 12 OrElse d < 1 Then Return Nothing
            Dim wkYear As Integer = 元号初日(g - 1).Year + y - 1
            If d > Date.DaysInMonth(wkYear, m) Then Return Nothing
            Dim wkDate As New Date(wkYear, m, d)
            ' 令和 has no upper bound. For example, 平成31年5月1日 becomes 2019-05-01, which is on 令和's
            ' first day, so it returns Nothing.
            If wkDate < 元号初日(g - 1) OrElse (g < 5 AndAlso wkDate >= 元号初日(g)) Then Return Nothing
            Return wkDate
        End Function

        Public Shared Function DateTimeToWarekiNumberString(wkDate As Date, wkType As WarekiNumberStringType) As String
            Dim y As Integer
            Dim g As Integer = 元号番号(wkDate, y)
            ' The era number is a single digit, followed by a two-digit year and month. For
            ' example, 2023-04-01 gives "50504", and the day form gives "5050401".
            Dim s As String = g & y.ToString("00") & wkDate.Month.ToString("00")
            If wkType = WarekiNumberStringType.Short OrElse wkType = WarekiNumberStringType.六桁全角無し元号数値月日 Then Return s
            Return s & wkDate.Day.ToString("00")
        End Function

        ' "GYYMM" は月の1日、"GYYMMDD" はその日。不正なら値なし
        Public Shared Function WarekiNumberStringToDateTimeNullable(s As String) As Date?
            ' Each # matches exactly one digit, so only five or seven digits pass and the CInt
            ' calls below cannot fail. "50504" becomes 2023-04-01. An era digit of 0 or 6 to 9 is
            ' rejected by 和暦日付.
            If Not (s Like "#####" OrElse s Like "#######") Then Return Nothing
            Return 和暦日付(CInt(s.Substring(0, 1)), CInt(s.Substring(1, 2)), CInt(s.Substring(3, 2)), If(s.Length = 7, CInt(s.Substring(5, 2)), 1))
        End Function

        ' 不正なら DateTime.MinValue
        Public Shared Function WarekiNumberStringToDateTime(s As String) As Date
            Return WarekiNumberStringToDateTimeNullable(s).GetValueOrDefault()
        End Function

        Public Shared Function DateTimeToWarekiKanji(wkDate As Date, wkType As WarekiKanjiType) As String
            Dim y As Integer
            Dim g As Integer = 元号番号(wkDate, y)
            ' For 2023-04-01 this builds "令和05年04月". Type3 appends "01日".
            Dim s As String = 元号名(g - 1) & y.ToString("00") & "年" & wkDate.Month.ToString("00") & "月"
            If wkType = WarekiKanjiType.Type3 Then Return s & wkDate.Day.ToString("00") & "日"
            Return s
        End Function

        ' "令和05年04月01日"（各1～2桁）を日付に。不正なら DateTime.MinValue
        Public Shared Function WarekiKanjiggyyMMddToDateTime(s As String) As Date
            Dim m As Match = 漢字形式.Match(s)
            If Not m.Success Then Return Date.MinValue
            ' The regex only matches listed era names, so IndexOf + 1 is always between 1 and 5.
            ' Zero padding is optional, so "令和5年4月1日" parses too.
            Return 和暦日付(Array.IndexOf(元号名, m.Groups(1).Value) + 1, CInt(m.Groups(2).Value), CInt(m.Groups(3).Value), CInt(m.Groups(4).Value)).GetValueOrDefault()
        End Function

        Public Shared Function DateTimeToWarekiAlphabet(wkDate As Date, wkType As WarekiAlphabetType, wkFill As WarekiAlphabetFillType) As String
            Dim y As Integer
            Dim g As Integer = 元号番号(wkDate, y)
            ' Indexing the string gives a single letter: 2023-04-01 becomes "R05/04".
            Dim s As String = 元号英字(g - 1) & y.ToString("00") & "/" & wkDate.Month.ToString("00")
            If wkType = WarekiAlphabetType.Type2 Then Return s & "/" & wkDate.Day.ToString("00")
            Return s
        End Function

        ' 20070301 のような yyyymmdd の数値を日付に
        Public Shared Function DateNumberToDateTime(wkNumber As Integer) As Date
            ' Integer division splits the number: 20070301 \ 10000 = 2007, (20070301 \ 100) Mod
            ' 100 = 3, and 20070301 Mod 100 = 1. A month or day out of range makes the Date
            ' constructor throw.
            Return New Date(wkNumber \ 10000, wkNumber \ 100 Mod 100, wkNumber Mod 100)
        End Function
    End Class
End Namespace
