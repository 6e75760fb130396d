Imports Fenvalix.AccessSupport
Imports Xunit

' The version 1 conversion writes its rows as SQL text built by PR.
Public Class ConversionTests
    <Fact>
    Public Sub ValuesBecomeSqlLiterals()
        Dim conv As New clsConversion("old.mdb", "new.cdbt")
        ' PR doubles the embedded quote and wraps the text in single quotes, which makes it a SQL
        ' string literal.
        Assert.Equal("'O''Brien'", conv.PR("O'Brien"))
        Assert.Equal("Null", conv.PR(DBNull.Value))
        Assert.Equal("5", conv.PR(5))
        ' With the string hint, DBNull becomes an empty literal instead of the Null keyword.
        Assert.Equal("''", conv.PR(DBNull.Value, clsConversion.eEnumTypeData.IsString))
        ' Under the boolean hint, Nothing gives False, -1 gives True, and the text x gives Null.
        Assert.Equal("False", conv.PR(Nothing, clsConversion.eEnumTypeData.IsBoolen))
        Assert.Equal("True", conv.PR(-1, clsConversion.eEnumTypeData.IsBoolen))
        Assert.Equal("Null", conv.PR("x", clsConversion.eEnumTypeData.IsBoolen))
    End Sub

    <Fact>
    Public Sub DatesAndNumbersBecomeLiteralsJetReadsOnAnyCulture()
        Dim conv As New clsConversion("old.mdb", "new.cdbt")
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' de-DE writes the day first and uses a decimal comma, so the expected output shows
            ' that PR ignores the thread culture.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            ' Dates come out month first, between # signs, with a 24-hour time.
            Assert.Equal("#03/05/2024 14:07:09#", conv.PR(New DateTime(2024, 3, 5, 14, 7, 9)))
            Assert.Equal("1.5", conv.PR(1.5R))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub
End Class
