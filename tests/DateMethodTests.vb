Imports JalviTor.Common.DateMethod.DateMethod
Imports Xunit

''' <summary>The era rules every screen's dates rest on.</summary>
Public Class DateMethodTests

    <Fact>
    Public Sub EraChangesOnItsFirstDay()
        ' The last day of one era and the first day of the next give different era names, and the
        ' year restarts at 01. Type3 pads year, month and day to two digits.
        Assert.Equal("昭和64年01月07日", DateTimeToWarekiKanji(#1/7/1989#, WarekiKanjiType.Type3))
        Assert.Equal("平成01年01月08日", DateTimeToWarekiKanji(#1/8/1989#, WarekiKanjiType.Type3))
        Assert.Equal("H31/04/30", DateTimeToWarekiAlphabet(#4/30/2019#, WarekiAlphabetType.Type2, WarekiAlphabetFillType.Normal))
        Assert.Equal("R01/05", DateTimeToWarekiAlphabet(#5/1/2019#, WarekiAlphabetType.Type1, WarekiAlphabetFillType.Normal))
        ' Long gives seven digits: the era digit, then a two-digit year, month and day.
        Assert.Equal("2071231", DateTimeToWarekiNumberString(#12/31/1918#, WarekiNumberStringType.Long))
    End Sub

    <Fact>
    Public Sub EachFormReadsBackAsTheSameDate()
        For Each d In {#3/10/1993#, #5/1/2019#, #2/29/2024#}
            ' Long and Type3 keep the day, so they read back unchanged. Short and ggyyMM keep only
            ' the year and month, so they read back as the first of the month, and "01日" is
            ' appended for the kanji reader.
            Assert.Equal(d, WarekiNumberStringToDateTime(DateTimeToWarekiNumberString(d, WarekiNumberStringType.Long)))
            Assert.Equal(d, WarekiKanjiggyyMMddToDateTime(DateTimeToWarekiKanji(d, WarekiKanjiType.Type3)))
            Dim first = New Date(d.Year, d.Month, 1)
            Assert.Equal(first, WarekiNumberStringToDateTimeNullable(DateTimeToWarekiNumberString(d, WarekiNumberStringType.Short)).Value)
            Assert.Equal(first, WarekiKanjiggyyMMddToDateTime(DateTimeToWarekiKanji(d, WarekiKanjiType.ggyyMM) & "01日"))
        Next
        ' A five-digit string is read without a day. For example, 4, 19, 03 gives era 4 (平成) year
        ' 19, month 3, which is the first of March 2007. The kanji reader also accepts an unpadded
        ' year and month.
        Assert.Equal(#3/1/2007#, WarekiNumberStringToDateTime("41903"))
        Assert.Equal(#7/1/2024#, DateNumberToDateTime(20240701))
        Assert.Equal(#3/10/1993#, WarekiKanjiggyyMMddToDateTime("平成5年3月10日"))
    End Sub

    <Fact>
    Public Sub InvalidWarekiHasNoDate()
        ' The bad inputs are month 13, month 00, 29 February in 令和5, a 平成 date past that era's
        ' end, era 6, four digits and letters. Both readers reject them: the nullable one returns
        ' no value and the other returns Date.MinValue.
        For Each s In {"51313", "50500", "5050229", "4310501", "60504", "5050", "abcde"}
            Assert.False(WarekiNumberStringToDateTimeNullable(s).HasValue, s)
            Assert.Equal(Date.MinValue, WarekiNumberStringToDateTime(s))
        Next
        ' The bad kanji inputs are month 13, a 平成 date past that era's end, a missing day and an
        ' empty string. Each one gives Date.MinValue.
        For Each s In {"令和5年13月01日", "平成31年5月1日", "令和05年04月", ""}
            Assert.Equal(Date.MinValue, WarekiKanjiggyyMMddToDateTime(s))
        Next
    End Sub
End Class
