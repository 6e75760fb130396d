' Month-name and date-text helpers for report dates: they turn month numbers into short or full
' names in English, eight other languages or the report's translated words, turn typed month text
' back into a number, pad day and year digits, and build sort dates moved by one day. Module-level
' Integer flags such as EnglishDates_, TranslatedReport_, TwoDigitDate_ and USDatesFirst_ choose
' which names and padding are used, so they must be set before these functions are called.
' NumOfMMM leaves the length of the text it matched in MonthLen_ for the caller to read
' afterwards. ConvertToToCaret and ConvertCaretToTo swap the range word between two dates for a
' "^^^" marker and back again.
Option Strict Off
Option Explicit On

Partial Public Module modDateRoutines


    ''' <summary>
    ''' These Integer settings are tested with a bare If, so any nonzero value counts as switched on
    ''' and zero as off.
    ''' </summary>
    Public DateFormat_ As Integer
    Public TwoDigitDate_ As Integer
    Public FourDigitYear_ As Integer
    Public TranslatedReport_ As Integer
    Public EnglishDates_ As Integer
    Public USDatesFirst_ As Integer

    ''' <summary>
    ''' All three are Long; inside MakeSortDate, its parameters of the same names hide these fields.
    ''' </summary>
    Dim dday, dmonth, dyear As Long
    Public DayPeriod_ As Integer
    ''' <summary>
    ''' Written by NumOfMMM with the length of the month text it recognised; it is left unchanged
    ''' when nothing matches or the text is "q".
    ''' </summary>
    Public MonthLen_ As Integer

    ''' <summary>
    ''' Replaces the first range word found with "^^^", so later steps can treat the separator as
    ''' one marker; ConvertCaretToTo reverses this. Example: "1 jan to 5 jan" has " to " at position
    ''' 6, giving "1 jan" &amp; "^^^" &amp; "5 jan".
    ''' </summary>
    Private Function ConvertToToCaret(ByVal InDate As String) As String
        Dim WorkingDate As String
        Dim i As Integer

        WorkingDate = InDate

        If TranslatedReport_ Then
            ' The translated word at rptWord_(283) is lowercased but the input is not, so it only
            ' matches a lowercase occurrence; the skip length is the word plus its two surrounding
            ' spaces.
            i = InStr(WorkingDate, " " & LCase(rptWord_(283)) & " ")
            If i Then
                If i > 1 Then
                    WorkingDate = Left(WorkingDate, i - 1) & "^^^" & Mid(WorkingDate, (i + Len(rptWord_(283)) + 2))
                Else
                    WorkingDate = "^^^" & Mid(WorkingDate, (i + Len(rptWord_(283)) + 2))
                End If
            End If
        ElseIf EnglishDates_ Then
            ' The English and non-translated paths both search for the literal " to " and skip its
            ' 4 characters.
            i = InStr(WorkingDate, " to ")
            If i Then
                If i > 1 Then
                    WorkingDate = Left(WorkingDate, i - 1) & "^^^" & Mid(WorkingDate, (i + 4))
                Else
                    WorkingDate = "^^^" & Mid(WorkingDate, (i + 4))
                End If
            End If
        Else
            i = InStr(WorkingDate, " to ")
            If i Then
                If i > 1 Then
                    WorkingDate = Left(WorkingDate, i - 1) & "^^^" & Mid(WorkingDate, (i + 4))
                Else
                    WorkingDate = "^^^" & Mid(WorkingDate, (i + 4))
                End If
            End If
        End If

        ConvertToToCaret = WorkingDate
    End Function

    ''' <summary>
    ''' Puts the range word back in place of the first "^^^", using the translated word when
    ''' TranslatedReport_ is set. Example: "1 jan^^^5 jan" finds the marker at 6 and becomes "1 jan
    ''' to 5 jan"; a marker at position 1 gives text starting with the word and no leading space.
    ''' </summary>
    Private Function ConvertCaretToTo(ByVal InDate As String) As String
        Dim WorkingDate As String
        Dim i As Integer

        WorkingDate = InDate
        i = InStr(WorkingDate, "^^^")
        If i Then
            If TranslatedReport_ Then
                If (i > 1) Then
                    WorkingDate = Left(WorkingDate, i - 1) & " " & LCase(rptWord_(283)) & " " & Mid(WorkingDate, (i + 3))
                Else
                    WorkingDate = LCase(rptWord_(283)) & " " & Mid(WorkingDate, (i + 3))
                End If
            Else
                If (i > 1) Then
                    WorkingDate = Left(WorkingDate, i - 1) & " to " & Mid(WorkingDate, (i + 3))
                Else
                    WorkingDate = "to " & Mid(WorkingDate, (i + 3))
                End If
            End If
        End If
        ConvertCaretToTo = WorkingDate
    End Function

    ''' <summary>
    ''' Modifier 3 gives the day before the given date, modifier 4 the day after, and any other
    ''' value the date itself, with year, month and day parts joined in that order. Example:
    ''' modifier 3 on 2024-03-01 has dday = 1 and dmonth &gt; 1, so it uses month 2 with
    ''' LastDayOfMonth(2024, 2) as the day.
    ''' </summary>
    Public Function MakeSortDate(ByVal Modifier As Integer, ByVal dyear As Long, ByVal dmonth As Long, ByVal dday As Long) As String

        If Modifier = 3 Then
            If dday > 1 Then
                MakeSortDate = d4(1, dyear) & d2(dmonth) & d2(dday - 1)
            ElseIf dmonth > 1 Then
                MakeSortDate = d4(1, dyear) & d2(dmonth - 1) & LastDayOfMonth(dyear, (dmonth - 1))
            Else
                ' On 1 January the previous day is 31 December of the year before, written with
                ' the literal "1231".
                MakeSortDate = d4(1, dyear - 1) & "1231"
            End If
        ElseIf Modifier = 4 Then
            If dday < LastDayOfMonth(dyear, dmonth) Then
                MakeSortDate = d4(1, dyear) & d2(dmonth) & d2(dday + 1)
            ElseIf dmonth < 12 Then
                MakeSortDate = d4(1, dyear) & d2(dmonth + 1) & "01"
            Else
                ' After the last day of December the result moves to the next year with the
                ' literal "0101".
                MakeSortDate = d4(1, dyear + 1) & "0101"
            End If
        Else
            MakeSortDate = d4(1, dyear) & d2(dmonth) & d2(dday)
        End If

    End Function

    ''' <summary>
    ''' Returns "." only when DateFormat_ equals FORMAT_DDMMMYYYY and DayPeriod_ is 1; every other
    ''' combination gives an empty string.
    ''' </summary>
    Public Function DayPeriod() As String

        DayPeriod = ""
        If (DateFormat_ = FORMAT_DDMMMYYYY) And (DayPeriod_ = 1) Then
            DayPeriod = "."
        End If

    End Function

    Public Function OneOrTwoDigit(s As String) As String

        If (TwoDigitDate_) Then
            ' Example: "7" becomes "07" and "12" stays "12"; a value longer than two characters
            ' keeps only its last two, so "123" becomes "23".
            OneOrTwoDigit = Right("0" & Trim(s), 2)
        Else
            OneOrTwoDigit = Trim(s)
        End If

    End Function

    Public Function FourDigitYear(s As String) As String

        If (FourDigitYear_) Then
            ' Example: "95" becomes "0095"; longer text keeps only its last four characters.
            FourDigitYear = Right("000" & Trim(s), 4)
        Else
            FourDigitYear = Trim(s)
        End If

    End Function

    Public Function MonthNameUS(ByVal m As Long, ByVal n As Integer) As String
        ' return the English name of the month
        If (m < 1) Or (m > 12) Then
            MonthNameUS = ""
        Else
            If n = 0 Then
                ' Each short name takes 3 characters, so month m starts at (m - 1) * 3 + 1; for
                ' April, m = 4 starts at 10 and gives "apr".
                MonthNameUS = Mid("janfebmaraprmayjunjulaugsepoctnovdec", CInt((m - 1) * 3 + 1), 3)
            Else
                ' Each full name fills a 9-character slot padded with spaces, and RTrim removes
                ' the padding; "september" fills its slot exactly, so editing any name must keep
                ' the slot width or every later month shifts.
                MonthNameUS = RTrim(Mid("january  february march    april    may      june     july     august   september" &
                      "october  november december ", CInt((m - 1) * 9 + 1), 9))
            End If
        End If
    End Function

    ''' <summary>
    ''' Compares mth exactly against the name for month m in each of eight languages and stops at
    ''' the first match. The result is an Integer, so True comes back as -1 and False as 0. mth must
    ''' be lowercase because every language function lowercases its names. An m outside 1 to 12
    ''' makes every name empty, so an empty mth would then match.
    ''' </summary>
    Public Function IsThisAMonthName(ByVal m As Long, ByVal n As Integer, mth As String) As Integer
        ' return true if this is the name of the month
        If MonthNameNorwegian(m, n) = mth Then
            Return True
        End If
        If MonthNameFrench(m, n) = mth Then
            Return True
        End If
        If MonthNameDutch(m, n) = mth Then
            Return True
        End If
        If MonthNameSpanish(m, n) = mth Then
            Return True
        End If
        If MonthNameGerman(m, n) = mth Then
            Return True
        End If
        If MonthNameDanish(m, n) = mth Then
            Return True
        End If
        If MonthNameFinnish(m, n) = mth Then
            Return True
        End If
        If MonthNameSwedish(m, n) = mth Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Language codes 1 to 8 select one language function; any other code leaves ret as Nothing.
    ''' </summary>
    Public Function MonthNameInternational(ByVal m As Long, ByVal n As Integer, ByVal Language As Integer) As String
        ' return the name of the month in the given language
        Dim ret As String = Nothing
        If Language = 1 Then ret = MonthNameNorwegian(m, n)
        If Language = 2 Then ret = MonthNameFrench(m, n)
        If Language = 3 Then ret = MonthNameDutch(m, n)
        If Language = 4 Then ret = MonthNameSpanish(m, n)
        If Language = 5 Then ret = MonthNameGerman(m, n)
        If Language = 6 Then ret = MonthNameDanish(m, n)
        If Language = 7 Then ret = MonthNameFinnish(m, n)
        If Language = 8 Then ret = MonthNameSwedish(m, n)
        Return ret
    End Function

    Public Function MonthNameNorwegian(ByVal m As Long, ByVal n As Integer) As String
        ' return the name of the month in Norwegian
        If (m < 1) Or (m > 12) Then
            MonthNameNorwegian = ""
        Else
            If n = 0 Then
                ' Short names sit in 6-character slots and full names in 12-character slots, both
                ' space-padded; the Mid start is (m - 1) times the slot width plus 1, and RTrim
                ' then LCase give the lowercase name. This layout holds for each of the language
                ' functions below.
                MonthNameNorwegian = LCase(RTrim(Mid("jan   feb   mar   apr   mai   jun   jul   aug   sep   okt" &
                    "   nov   des   ", CInt((m - 1) * 6 + 1), 6)))
            Else
                MonthNameNorwegian = LCase(RTrim(Mid("januar      februar     mars        april       mai         juni" &
                    "        juli        august      september   oktober     november    desember    ",
                       CInt((m - 1) * 12 + 1), 12)))
            End If
        End If
    End Function

    Public Function MonthNameFrench(ByVal m As Long, ByVal n As Integer) As String
        ' return the name of the month in French
        If (m < 1) Or (m > 12) Then
            MonthNameFrench = ""
        Else
            If n = 0 Then
                MonthNameFrench = LCase(RTrim(Mid("Janv  Fév   Mars  Avr   Mai   Juin  Juil  Août  Sept  Oct   Nov  " &
                 " Déc   ", CInt((m - 1) * 6 + 1), 6)))
            Else
                MonthNameFrench = LCase(RTrim(Mid("Janvier     Février     Mars        Avril       Mai         Juin " &
                      "       Juillet     Août        Septembre   Octobre     Novembre    Décembre    ",
                       CInt((m - 1) * 12 + 1), 12)))
            End If
        End If
    End Function

    Public Function MonthNameDutch(ByVal m As Long, ByVal n As Integer) As String
        ' return the name of the month in Dutch
        If (m < 1) Or (m > 12) Then
            MonthNameDutch = ""
        Else
            If n = 0 Then
                MonthNameDutch = LCase(RTrim(Mid("Jan   Feb   Mrt   Apr   Mei   Jun   Jul   Aug   Sep   Okt   Nov " &
                     "  Dec   ", CInt((m - 1) * 6 + 1), 6)))
            Else
                MonthNameDutch = LCase(RTrim(Mid("Januari     Februari    Maart       April       Mei         Juni  " &
                          "      Juli        Augustus    September   Oktober     November    December    ",
                       CInt((m - 1) * 12 + 1), 12)))
            End If
        End If
    End Function


    Public Function MonthNameSpanish(ByVal m As Long, ByVal n As Integer) As String
        ' return the name of the month in Spanish
        If (m < 1) Or (m > 12) Then
            MonthNameSpanish = ""
        Else
            If n = 0 Then
                MonthNameSpanish = LCase(RTrim(Mid("Ene   Feb   Mar   Abr   May   Jun   Jul   Ago   Sep   Oct   Nov " &
                  "  Dic   ", CInt((m - 1) * 6 + 1), 6)))
            Else
                MonthNameSpanish = LCase(RTrim(Mid("Enero       Febrero     Marzo       Abril       Mayo        J" &
                        "unio       Julio       Agosto      Septiembre  Octubre     Noviembre   Diciembre   ",
                         CInt((m - 1) * 12 + 1), 12)))
            End If
        End If
    End Function

    Public Function MonthNameGerman(ByVal m As Long, ByVal n As Integer) As String
        ' return the name of the month in German
        If (m < 1) Or (m > 12) Then
            MonthNameGerman = ""
        Else
            If n = 0 Then
                MonthNameGerman = LCase(RTrim(Mid("Jan   Feb   Mär   Apr   Mai   Jun   Jul   Aug   Sep   Okt   Nov " &
                  "  Dez   ", CInt((m - 1) * 6 + 1), 6)))
            Else
                MonthNameGerman = LCase(RTrim(Mid("Januar      Februar     März        April       Mai         Jun" &
                     "i        Juli        August      September   Oktober     November    Dezember    ",
                       CInt((m - 1) * 12 + 1), 12)))
            End If
        End If
    End Function

    Public Function MonthNameDanish(ByVal m As Long, ByVal n As Integer) As String
        ' return the name of the month  DANISH
        If (m < 1) Or (m > 12) Then
            MonthNameDanish = ""
        Else
            If n = 0 Then
                MonthNameDanish = LCase(RTrim(Mid("jan   feb   mar   apr   maj   jun   jul   aug   sep   okt   nov " &
                     "  dec   ", CInt((m - 1) * 6 + 1), 6)))
            Else
                MonthNameDanish = LCase(RTrim(Mid("Januar      Februar     Marts       April       Maj         Juni " &
                           "       Juli        August      September   Oktober     November    December    ",
                       CInt((m - 1) * 12 + 1), 12)))
            End If
        End If
    End Function

    Public Function MonthNameFinnish(ByVal m As Long, ByVal n As Integer) As String
        ' return the name of the month  FINNISH
        If (m < 1) Or (m > 12) Then
            MonthNameFinnish = ""
        Else
            If n = 0 Then
                MonthNameFinnish = LCase(RTrim(Mid("Tam   Hel   Maa   Huh   Tou   Kes   Hei   Elo   Syy   Lok   M" &
                     "ar   Jou   ", CInt((m - 1) * 6 + 1), 6)))
            Else
                MonthNameFinnish = LCase(RTrim(Mid("Tammikuu    Helmikuu    Maaliskuu   Huhtikuu    Toukokuu    Kes" &
                              "äkuu     Heinäkuu    Elokuu      Syyskuu     Lokakuu     Marraskuu   Joulukuu    ",
                       CInt((m - 1) * 12 + 1), 12)))
            End If
        End If
    End Function

    Public Function MonthNameSwedish(ByVal m As Long, ByVal n As Integer) As String
        ' return the name of the month  SWEDISH
        If (m < 1) Or (m > 12) Then
            MonthNameSwedish = ""
        Else
            If n = 0 Then
                MonthNameSwedish = LCase(RTrim(Mid("jan   feb   mar   apr   maj   jun   jul   aug   sep   okt   nov " &
                        "  dec   ", CInt((m - 1) * 6 + 1), 6)))
            Else
                MonthNameSwedish = LCase(RTrim(Mid("Januari     Februari    Mars        April       Maj         Jun" &
                            "i        Juli        Augusti     September   Oktober     November    December    ",
                       CInt((m - 1) * 12 + 1), 12)))
            End If
        End If
    End Function

    ''' <summary>
    ''' With EnglishDates_ set, English names are returned for any m. Otherwise, short names come
    ''' from the translated words when TranslatedReport_ is set, or from a fixed English
    ''' abbreviation list, and full names come from GetMonthName.
    ''' </summary>
    Public Function MonthName(ByVal m As Long, ByVal n As Integer) As String
        If EnglishDates_ Then
            MonthName = MonthNameUS(m, n)
            Exit Function
        End If

        If (m < 1) Or (m > 12) Then
            MonthName = ""
            Exit Function
        End If

        If n = 0 Then
            If TranslatedReport_ Then
                ' The translated short names are read from rptWord_ at m + 353, so January uses
                ' index 354 and December 365.
                MonthName = LCase(rptWord_(CInt(m + 353)))
            Else
                MonthName = RTrim(Mid(LCase("Jan   Feb   Mar   Apr   May   Jun   Jul   Aug   Sep   Oct   Nov   Dec   "), CInt((m - 1) * 6 + 1), 6))
            End If
        Else
            MonthName = LCase(GetMonthName(m))
        End If


    End Function

    ''' <summary>
    ''' Returns English names in lowercase regardless of any setting; the strings are already
    ''' lowercase, so no LCase is needed.
    ''' </summary>
    Public Function MonthName2(ByVal m As Long, ByVal n As Integer) As String
        If (m < 1) Or (m > 12) Then
            MonthName2 = ""
        Else
            If n = 0 Then
                MonthName2 = RTrim(Mid("jan   feb   mar   apr   may   jun   jul   aug   sep   oct   nov   dec   ", CInt((m - 1) * 6 + 1), 6))
            Else
                MonthName2 = RTrim(Mid("january     february    march       april       may         june        jul" &
                          "y        august      september   october     november    december    ",
                       CInt((m - 1) * 12 + 1), 12))
            End If
        End If
    End Function

    ''' <summary>
    ''' Turns month text into a month number 1 to 12, or 13 for "q", trying several name lists in a
    ''' fixed order and returning the first hit. A hit also stores the text length in MonthLen_.
    ''' Every path, including no match (result 0), ends at CheckPart, which can force the result to
    ''' 0.
    ''' </summary>
    Public Function NumOfMMM(m As String) As Integer
        ' Note in this function we have to return MonthLen_

        Dim lm As String, i As Long

        lm = LCase(m)
        ' "q" returns 13 straight away and does not update MonthLen_.
        If lm = "q" Then
            NumOfMMM = 13
            GoTo SkipCheck
        End If

        ' in case you want to look for default month first
        If (USDatesFirst_) Then
            ' Runs only with USDatesFirst_ set, so English abbreviations win before the configured
            ' names are tried.
            For i = 1 To 12
                If lm = LCase(Left(MonthNameUS(i, 0), 3)) Then Exit For
            Next i
            ' A For loop that finishes without Exit For leaves i at 13, so i < 13 means a month
            ' was found.
            If i < 13 Then
                NumOfMMM = CInt(i)
                MonthLen_ = Len(lm)
                GoTo SkipCheck
            End If
        End If

        ' Look at the short month name first, then the full month name

        For i = 1 To 12
            ' MonthName follows the current EnglishDates_ and TranslatedReport_ settings, so the
            ' report's own names are tried before any other list.
            If lm = LCase(MonthName(i, 0)) Then Exit For
        Next i
        If i < 13 Then
            NumOfMMM = CInt(i)
            MonthLen_ = Len(lm)
            GoTo SkipCheck
        End If

        For i = 1 To 12
            If lm = LCase(MonthName(i, 1)) Then Exit For
        Next i
        If i < 13 Then
            NumOfMMM = CInt(i)
            MonthLen_ = Len(lm)
            GoTo SkipCheck
        End If

        ' Then the short English names and those of the other languages

        For i = 1 To 12
            ' English abbreviations come before the other languages, and those languages are
            ' checked month by month, so the lowest month number wins. Example: "mar" gives 3
            ' here, although the Finnish short list also holds "mar" for month 11.
            If lm = LCase(Left(MonthNameUS(i, 0), 3)) Then Exit For
        Next i
        If i < 13 Then
            NumOfMMM = CInt(i)
            MonthLen_ = Len(lm)
            GoTo SkipCheck
        End If

        For i = 1 To 12
            ' Example: "Sept" is lowercased to "sept", matches no English name, and matches the
            ' French short name for month 9, so the result is 9 and MonthLen_ is 4 unless
            ' CheckPart then rejects it.
            If IsThisAMonthName(i, 0, lm) Then Exit For
        Next i
        If i < 13 Then
            NumOfMMM = CInt(i)
            MonthLen_ = Len(lm)
            GoTo SkipCheck
        End If


        ' Finally the full English names and those of the other languages

        For i = 1 To 12
            If lm = LCase(MonthNameUS(i, 1)) Then Exit For
        Next i
        If i < 13 Then
            NumOfMMM = CInt(i)
            MonthLen_ = Len(lm)
            GoTo SkipCheck
        End If
        For i = 1 To 12
            If IsThisAMonthName(i, 1, lm) Then Exit For
        Next i
        If i < 13 Then
            NumOfMMM = CInt(i)
            MonthLen_ = Len(lm)
            GoTo SkipCheck
        End If

SkipCheck:
        ' A failed CheckPart turns even a matched month into 0, while MonthLen_ keeps the value
        ' set by that match.
        If CheckPart(m) = False Then
            NumOfMMM = 0
            Exit Function
        End If

    End Function

End Module
