Imports Fenvalix.AccessSupport
Imports Xunit

' The legacy date job as the data service joins it (GetStoredDate): ParseDate checks the text
' (-2), builds the stored code (1), and FormatDate turns the code into display text and sort key.
Public Class DateRoutinesTests
    Private Shared Function Store(text As String, ByRef code As String, ByRef sortKey As Long) As String
        modDateRoutines.InitPublics()
        modDateRoutines.EnglishDates_ = 0
        modParseDate.ParseDate(text, code, -2, 0)
        If modDateRoutines.BadDateFlag_ = 0 Then modParseDate.ParseDate(text, code, 1, 0)
        Dim display As String = Nothing
        modDateRoutines.FormatDate(code, display, sortKey)
        Return display
    End Function

    <Fact>
    Public Sub LegacyDateIsStoredShownAndSorted()
        Dim code As String = Nothing, sortKey As Long
        Assert.Equal("12 Mar 1850", Store("12 Mar 1850", code, sortKey))
        Assert.Equal("001203185000000000", code)
        Assert.Equal(18500312L, sortKey)
        Assert.Equal("12 Mar 1850", modDateRoutines.DisplayDate(code))
    End Sub

    <Fact>
    Public Sub QualifiedPartialAndBCDatesSortWhereTheyBelong()
        Dim code As String = Nothing, sortKey As Long
        Assert.Equal("Bef 12 Mar 1850", Store("bef 12 Mar 1850", code, sortKey))
        Assert.Equal(18500311L, sortKey)
        Store("Mar 1850", code, sortKey)
        Assert.Equal(18500315L, sortKey)
        Assert.Equal("Abt 1850", Store("abt 1850", code, sortKey))
        Assert.Equal(18500701L, sortKey)
        Assert.Equal("1 Jan 100 B.C.", Store("1 Jan 100 BC", code, sortKey))
        Assert.True(sortKey < 0)
    End Sub

    <Fact>
    Public Sub UnreadableDateIsFlaggedKeptAsTextAndSortsFirst()
        modDateRoutines.InitPublics()
        Dim code As String = Nothing, display As String = Nothing, sortKey As Long
        modParseDate.ParseDate("31 Feb 1850", code, -2, 0)
        Assert.Equal(-1, modDateRoutines.BadDateFlag_)
        modParseDate.ParseDate("31 Feb 1850", code, 1, 0)
        modDateRoutines.FormatDate(code, display, sortKey)
        Assert.Equal("31 Feb 1850", display)
        Assert.Equal(-99999999L, sortKey)
    End Sub

    <Fact>
    Public Sub CalendarEscapesRangesAndImpossibleYearsParse()
        Dim code As String = Nothing, sortKey As Long
        ' A GEDCOM calendar escape is cut whole, so the date after it is read.
        Store("@#DJULIAN@ 1 JAN 1700", code, sortKey)
        Assert.Equal(0, modDateRoutines.BadDateFlag_)
        Assert.Equal("000101170100000000", code)
        ' A slash in one date does not turn the next date's dash into double dating.
        Store("10/02/1700", code, sortKey)
        Store("5 Feb 1699-1700", code, sortKey)
        Assert.Equal("000502169900001700", code)
        ' Day, month name and year, then month and year, make a range.
        Store("5 Feb 1998 - 3 2000", code, sortKey)
        Assert.Equal("000502199800032000", code)
        ' A year over 6000 is rejected, not stored as a year 5000 earlier.
        Store("1 Jan 9999", code, sortKey)
        Assert.Equal(-1, modDateRoutines.BadDateFlag_)
        Store("1 Jan 7000", code, sortKey)
        Assert.Equal(-1, modDateRoutines.BadDateFlag_)
    End Sub

    <Fact>
    Public Sub MonthNamesModifiersAndTrailingTextParse()
        Dim code As String = Nothing, sortKey As Long
        Store("12 lokakuu 1850", code, sortKey)
        Assert.Equal(18501012L, sortKey)
        Store("12 augusti 1850", code, sortKey)
        Assert.Equal(18500812L, sortKey)
        ' Run-together text is split on a month name of the later international sets.
        Store("5maj1850", code, sortKey)
        Assert.Equal("000505185000000000", code)
        Assert.Equal("To 1850", Store("till 1850", code, sortKey))
        ' Stray letters after the date are stripped, and the date itself is kept.
        Store("12 Mar 1850 xyz", code, sortKey)
        Assert.Equal(18500312L, sortKey)
    End Sub

    <Fact>
    Public Sub RangeWithItsYearWrittenOnlyAtTheEndSortsInThatYear()
        Dim code As String = Nothing, sortKey As Long
        Assert.Equal("5-7 Mar 1850", Store("5-7 Mar 1850", code, sortKey))
        Assert.Equal("000500000007031850", code)
        Assert.Equal(18500305L, sortKey)
        Assert.Equal("5 Mar-Apr 1850", Store("5 Mar - Apr 1850", code, sortKey))
        Assert.Equal(18500305L, sortKey)
    End Sub
End Class
