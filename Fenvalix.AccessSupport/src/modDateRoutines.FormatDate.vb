' Turns one encoded date string into report text and a numeric sort key, writing the text to rdt
' and the key to ldt. The first character picks the kind of entry: a qualifier digit such as about
' or before, a letter prefix, a colon text field, or, when it stands alone, a status word. The
' second character marks BC or AD, and characters 3 to 18 hold a from part and a to part, each
' laid out as a two-digit day, a two-digit month and a four-digit year. Which of those fields are
' filled picks the layout, while module-level settings such as DateFormat_, DateSep_, MonthCaps_,
' TranslatedReport_ and ForceGED_ decide the wording, order, separators and case. The sort key is
' an eight-digit YYYYMMDD string with zeros for missing parts, nudged for before and after
' qualifiers. Every normal exit resets UseUnderlines_ to 0, so a caller that wants underline
' placeholders must set it right before each call.
Partial Public Module modDateRoutines
    ''' <summary>
    ''' stdt is only read, and rdt and ldt are the outputs. The routine also changes module-level
    ''' state: it sets BCFlag_ and leaves it for later readers, reassigns the qualifier words
    ''' tAbout_ through tCirca_ on every call, overwrites MonthName_ and MonthCaps_ when ForceGED_
    ''' is on, and clears UseUnderlines_ on exit.
    ''' </summary>
    Sub FormatDate(stdt As String, ByRef rdt As String, ByRef ldt As Long)
        On Error GoTo ERR_FormatDate

        Dim sTemp As String
        Dim Temp As String
        Dim Temp2 As String
        Dim AnySlash As Integer
        Dim sPrefix As String
        Dim stSuffix As String
        Dim ldDateFrom As Long
        Dim ldDateTo As Long
        Dim lMonthFromL As Long
        Dim lMonthToL As Long
        Dim lDayFromL As Long
        Dim lDayToL As Long
        Dim lYearFromL As Long
        Dim lYearToL As Long
        Dim lType As Integer
        Dim sDummy As String
        Dim sSort As String
        Dim ADFlag As Integer
        Dim lTemp1 As Long
        Dim lTemp2 As Long
        Dim lTemp3 As Long
        Dim lTemp4 As Long
        Dim lTemp5 As Long
        Dim lTemp6 As Long
        Dim sDateSep As String
        Dim sRange As String
        Dim sSpanTo As String
        Dim sNeg As String
        Dim i As Integer
        Dim j As Integer
        Dim sTemp3 As String
        Dim iCent As Integer
        Dim bNewBrk As Integer
        ' bNewBrk marks a colon text field that also carries a date for sorting. It is tested only
        ' after the sort key is computed, so the full date parse runs before the text replaces the
        ' display.
        bNewBrk = 0

        ' Empty input gives empty text, or the underline placeholder when UseUnderlines_ is
        ' nonzero. It also gives the same -99999999 key that every non-date result in this routine
        ' receives.
        If stdt = vbNullString Then
            rdt = ""
            ldt = -99999999
            If UseUnderlines_ <> 0 Then
                rdt = "_____/_____/_____"
            End If
            GoTo L46EXIT
        End If

        ' ForceGED_ sets MonthName_ to 0 and MonthCaps_ to 1 in the shared state, so later calls
        ' keep these values even after ForceGED_ is cleared. With MonthCaps_ at 1, the final case
        ' step uppercases named-month text. Both branches reassign the qualifier words on every
        ' call, so values stored in tAbout_ and its siblings from outside never reach the
        ' formatting.
        If ForceGED_ Then
            MonthName_ = 0
            MonthCaps_ = 1
            tBetween_ = "BET"
            tAfter_ = "AFT"
            tAbout_ = "ABT"
            tBefore_ = "BEF"
            tCirca_ = "EST"
            tCal_ = "CAL"
        Else
            tAbout_ = "Abt"
            tAfter_ = "After"
            tBefore_ = "Bef"
            tBetween_ = "Between"
            tCal_ = "Cal"
            tCirca_ = "Cir"
        End If

        ' A lone question mark becomes the word Unknown, cased by MonthCaps_: 0 gives InitCaps, 2
        ' gives lower case, and any other value, 1 included, gives upper case. A longer string
        ' that starts with ? is treated as a date and only gets a trailing ? near the end.
        If stdt = "?" Then
            rdt = "Unknown"
            If MonthCaps_ = 0 Then
                rdt = InitCaps(rdt, 0, 0)
            ElseIf MonthCaps_ = 2 Then
                rdt = LCase$(rdt)
            Else
                rdt = UCase$(rdt)
            End If
            ldt = -99999999
            GoTo L46EXIT
        End If

        ' A leading colon marks a text field. Unless character 19 is a backslash, everything after
        ' the colon is returned unchanged with the non-date key, so ':at sea' gives 'at sea'.
        If Left$(stdt, 1) = ":" Then
            'text data field, parse out first
            'see if text data field needs to move when resorted
            If Mid$(stdt, 19, 1) = "\" Then
                ' With the backslash present, characters 2 to 18 are parsed as an ordinary coded
                ' date to get a sort key. The text from character 20 onward replaces the display
                ' just before exit.
                bNewBrk = True
            Else
                rdt = Mid$(stdt, 2)
                ldt = -99999999
                GoTo L46EXIT
            End If
        End If

        ' Strings of two or more characters skip the status words. So g, h, s and t standing alone
        ' become words, while the same letters leading a longer string become the Est, Cal, Banns
        ' and Lic prefixes further down.
        If Len(stdt) > 1 Then GoTo L1

        ' Each single letter from a to v maps to a fixed status word. The word comes from rptWord_
        ' when TranslatedReport_ is set and from the English literal otherwise.
        Select Case stdt
            Case "a"
                If TranslatedReport_ Then
                    rdt = rptWord_(262)
                Else
                    rdt = "dead"
                End If
            Case "b"
                If TranslatedReport_ Then
                    rdt = rptWord_(263)
                Else
                    rdt = "deceased"
                End If
            Case "c"
                If TranslatedReport_ Then
                    rdt = rptWord_(258)
                Else
                    rdt = "child"
                End If
            Case "d"
                If TranslatedReport_ Then
                    rdt = rptWord_(257)
                Else
                    rdt = "infant"
                End If
            Case "e"
                If TranslatedReport_ Then
                    rdt = rptWord_(260)
                Else
                    rdt = "stillborn"
                End If
            Case "f"
                If TranslatedReport_ Then
                    rdt = rptWord_(259)
                Else
                    rdt = "young"
                End If
            Case "g"
                ' For g to j, a set UseSubmitted_ picks the long word and a cleared one picks the
                ' short form. Each form has its own rptWord_ entry for translated reports.
                If UseSubmitted_ Then
                    If TranslatedReport_ Then
                        rdt = rptWord_(250)
                    Else
                        rdt = "submitted"
                    End If
                Else
                    If TranslatedReport_ Then
                        rdt = rptWord_(251)
                    Else
                        rdt = "sub"
                    End If
                End If
            Case "h"
                If UseSubmitted_ Then
                    If TranslatedReport_ Then
                        rdt = rptWord_(252)
                    Else
                        rdt = "cleared"
                    End If
                Else
                    If TranslatedReport_ Then
                        rdt = rptWord_(253)
                    Else
                        rdt = "cle"
                    End If
                End If
            Case "i"
                If UseSubmitted_ Then
                    If TranslatedReport_ Then
                        rdt = rptWord_(254)
                    Else
                        rdt = "uncleared"
                    End If
                Else
                    If TranslatedReport_ Then
                        rdt = rptWord_(255)
                    Else
                        rdt = "uncle"
                    End If
                End If
            Case "j"
                If UseSubmitted_ Then
                    If TranslatedReport_ Then
                        rdt = rptWord_(264)
                    Else
                        rdt = "completed"
                    End If
                Else
                    If TranslatedReport_ Then
                        rdt = rptWord_(265)
                    Else
                        rdt = "comp"
                    End If
                End If
            Case "k"
                If TranslatedReport_ Then
                    rdt = rptWord_(266)
                Else
                    rdt = "cancelled"
                End If
            Case "l"
                If TranslatedReport_ Then
                    rdt = rptWord_(261)
                Else
                    rdt = "bic"
                End If
            Case "m"
                If TranslatedReport_ Then
                    rdt = rptWord_(267)
                Else
                    rdt = "dns"
                End If
            Case "n"
                If TranslatedReport_ Then
                    rdt = rptWord_(268)
                Else
                    rdt = "dns/can"
                End If
            Case "o"
                If TranslatedReport_ Then
                    rdt = rptWord_(269)
                Else
                    rdt = "see notes"
                End If
            Case "p"
                If TranslatedReport_ Then
                    rdt = rptWord_(270)
                Else
                    rdt = "pre-1970"
                End If
            Case "q"
                If TranslatedReport_ Then
                    rdt = rptWord_(256)
                Else
                    rdt = "done"
                End If
            Case "r"
          If TranslatedReport_ Then
            rdt = rptWord_(37)
          Else
            rdt = "private"
          End If
            Case "s"
          If TranslatedReport_ Then
            rdt = rptWord_(271)
          Else
            rdt = "banns"
          End If
            Case "t"
          If TranslatedReport_ Then
            rdt = rptWord_(272)
          Else
            rdt = "lic"
          End If
            Case "u"
          If TranslatedReport_ Then
            rdt = rptWord_(273)
          Else
            rdt = "not married"
          End If
            Case "v"
          If TranslatedReport_ Then
            rdt = rptWord_(274)
          Else
            rdt = "never married"
          End If

        End Select
        ' Asc codes 97 to 118 are the lower-case letters a to v, exactly the letters the Select
        ' covers. Any other single character, such as '5', falls through to L1 with rdt not set by
        ' the Select, and its date groups are read from past the end of the string.
        If Len(stdt) = 1 Then
            If Asc(stdt) >= 97 And Asc(stdt) <= 118 Then
                If MonthCaps_ = 0 Then
                    rdt = InitCaps(rdt, 0, 0)
                    ' InitCaps turns uncle into Uncle, and this one word is then given the form
                    ' UnCle.
                    If rdt = "Uncle" Then
                        rdt = "UnCle"
                    End If
                ElseIf MonthCaps_ = 2 Then
                    rdt = LCase$(rdt)
                Else
                    rdt = UCase$(rdt)
                End If
                ' After the general case change, bic is restored to a fixed form whatever
                ' MonthCaps_ says. A translated report gets the rptWord_ entry's own casing and an
                ' English one gets BIC.
                If TranslatedReport_ Then
                    If UCase$(rdt) = UCase$(rptWord_(261)) Then
                        rdt = rptWord_(261)
                    End If
                Else
                    If UCase$(rdt) = "BIC" Then
                        rdt = "BIC"
                    End If
                End If
                ' Status words carry the shared non-date key and leave before any date parsing.
                ldt = -99999999
                GoTo L46EXIT
            End If
        End If
L1:
        ' From here every string of two or more characters is treated as a coded date. BCFlag_ is
        ' shared state, so it is cleared on each pass to keep a BC result from an earlier call
        ' from carrying over.
        ADFlag = 0
        BCFlag_ = 0

        lType = iVal(Left$(stdt, 1))

        ' Determine separator that will be used
        sDateSep = "-"
        ' sDateSep is used only between two bare years with no F, M, 5 or | code, and only the
        ' named-month formats get the DateSep_ choice here. The numeric formats instead swap their
        ' dots near the end.
        If DateFormat_ = FORMAT_MMMDDYYYY Or DateFormat_ = FORMAT_DDMMMYYYY Or DateFormat_ = FORMAT_YYYYMMMDD Then
            If DateSep_ = 0 Then
                sDateSep = "/"
            ElseIf DateSep_ = 2 Then
                sDateSep = "."
            ElseIf DateSep_ = 3 Then
                sDateSep = " "
            Else
                sDateSep = "-"
            End If
        End If

        ' sRange joins parts that share one month or year, and sSpanTo joins fuller from and to
        ' parts. The F and | markers ' @@ ' and ' ^^ ' are placeholders that the F and | steps
        ' near the end replace with a word.
        If lType = 5 Then
            ' Switch the separator based on the language
            If EnglishDates_ Then
                sRange = " and "
            Else
                sRange = " and "
            End If
        ElseIf Left$(stdt, 1) = "F" Then
            sRange = " @@ "
        ElseIf Left$(stdt, 1) = "|" Then
            sRange = " ^^ "
        Else
            sRange = "-"
        End If
        ' M and F join with ' to ', or with rptWord_(283) in lower case when translating. Code 5
        ' joins with ' and ', | keeps its marker, and everything else uses a plain hyphen.
        If Left$(stdt, 1) = "M" Or Left$(stdt, 1) = "F" Then
            If TranslatedReport_ Then
                sSpanTo = " " & LCase$(rptWord_(283)) & " "
            Else
                If EnglishDates_ Then
                    sSpanTo = " to "
                Else
                    sSpanTo = " to "
                End If
            End If
        ElseIf lType = 5 Then
            ' Switch the separator based on the language
            If EnglishDates_ Then
                sSpanTo = " and "
            Else
                sSpanTo = " and "
            End If
        ElseIf Left$(stdt, 1) = "|" Then
            sSpanTo = " ^^ "
        Else
            sSpanTo = "-"
        End If
        ' Character 2 flags the era: '1' sets BCFlag_ and '2' sets the local ADFlag. Any other
        ' character adds no era word.
        If Mid$(stdt, 2, 1) = "1" Then
            BCFlag_ = -1
        End If
        If Mid$(stdt, 2, 1) = "2" Then
            ADFlag = -1
        End If
        ' The fields sit at fixed positions: from day 3-4, month 5-6 and year 7-10, then to day
        ' 11-12, month 13-14 and year 15-18. For example, '000307185000000000' holds day 3, month
        ' 7, year 1850 and an empty to part.
        lDayFromL = lVal(Mid$(stdt, 3, 2))
        lMonthFromL = lVal(Mid$(stdt, 5, 2))
        lYearFromL = lVal(Mid$(stdt, 7, 4))
        lDayToL = lVal(Mid$(stdt, 11, 2))
        lMonthToL = lVal(Mid$(stdt, 13, 2))
        lYearToL = lVal(Mid$(stdt, 15, 4))

        ' A to year of 2000 paired with a from year of 1599 or 1699 collapses the range. The from
        ' year moves up to 1600 or 1700 and the to year is cleared, leaving a single year.
        If lYearToL = 2000 Then
            If lYearFromL = 1599 Then
                lYearFromL = 1600
                lYearToL = 0
            End If
            If lYearFromL = 1699 Then
                lYearFromL = 1700
                lYearToL = 0
            End If
        End If

        ' With no from day, month or year the text is empty. The jump skips the final lVal(sSort),
        ' so ldt keeps whatever value the caller passed in.
        If lDayFromL + lMonthFromL + lYearFromL = 0 Then
            rdt = ""
            sSort = "00000000"
            GoTo L46EXIT
        End If

        If lYearFromL > 99 Then
            ' No format conversion necessary
            lYearFromL = lYearFromL
        ElseIf lYearFromL > 0 And lMonthFromL = 0 And lDayFromL = 0 And lMonthToL = 0 And lDayToL = 0 Then
            ' Latter for decades such as "180"
        ElseIf lYearFromL > 0 And BCFlag_ = 0 And ADFlag = 0 Then
        End If

        ' Century of the from year
        If lYearFromL > 999 Then
            ' iCent is the from year's century, built as text: 1850 gives '18' & '00', which is
            ' 1800. From years of three digits or fewer leave iCent at 0.
            iCent = iVal(Left$(CStr(lYearFromL), 2) & "00")
        Else
            iCent = 0
        End If

        ' Unless BC is set, a to year of 1 to 99 is read as a year in the from year's century, so
        ' from 1850 with a to year of 55 becomes 1855. When the from year is under 1000, iCent is
        ' 0 and the short year stays as typed.
        If lYearToL > 99 Then
            ' No format conversion necessary
            lYearToL = lYearToL
        ElseIf lYearToL > 0 And BCFlag_ = 0 Then
            If iCent <> 0 Then
                lYearToL = iCent + lYearToL
            End If
        End If
        ' An empty to part means a single date. The nested branches pick a layout by which of day,
        ' month and year are filled.
        If lDayToL = 0 And lMonthToL = 0 And lYearToL = 0 Then
            ' With no year, only day and month, month alone, or day alone can be shown, and every
            ' sort key in this branch starts with 0000.
            If lYearFromL = 0 Then
                If lDayFromL > 0 And lMonthFromL > 0 Then
                    ' The named-month formats give text such as the month name plus 3. The
                    ' underline variants fill the missing parts with _____ blanks in
                    ' slash-separated slots.
                    If DateFormat_ = FORMAT_MMMDDYYYY Or DateFormat_ = FORMAT_YYYYMMMDD Then
                        rdt = MonthName(lMonthFromL, MonthName_) & " " & lDayFromL
                        If UseUnderlines_ Then
                            If DateFormat_ = FORMAT_MMMDDYYYY Then
                                rdt = MonthName(lMonthFromL, MonthName_) & " " & lDayFromL & "/_____/"
                            Else
                                rdt = "_____/" & rdt
                            End If
                        End If
                    End If
                    If DateFormat_ = FORMAT_DDMMMYYYY Then
                        ' DayPeriod is appended right after the day number in the day-first
                        ' named-month layout, here and in every later branch that uses that
                        ' layout.
                        rdt = OneOrTwoDigit(lDayFromL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_)
                        If UseUnderlines_ Then
                            rdt = lDayFromL & " " & MonthName(lMonthFromL, MonthName_) & "/_____/"
                        End If
                    End If
                    If DateFormat_ = FORMAT_MDY Then
                        rdt = lMonthFromL & "." & lDayFromL
                        If UseUnderlines_ Then
                            rdt = lMonthFromL & "." & lDayFromL & "/_____/"
                        End If
                    End If
                    If DateFormat_ = FORMAT_DMY Then
                        rdt = lDayFromL & " " & lMonthFromL
                        If UseUnderlines_ Then
                            rdt = lDayFromL & " " & lMonthFromL & "/_____/"
                        End If
                    End If
                    ' Keys here are 0000MMDD, and before and after move one day. Before 5 Mar
                    ' gives 00000304 and after 5 Mar gives 00000306. Before 1 Jan wraps to
                    ' 00001231, and after the last day of December, as LastDayOfMonth reports it,
                    ' wraps to 00000101.
                    If lType = 3 Then
                        ' before
                        If lDayFromL > 1 Then
                            sSort = "0000" & d2(lMonthFromL) & d2(lDayFromL - 1)
                        ElseIf lMonthFromL > 1 Then
                            sSort = "0000" & d2(lMonthFromL - 1) & LastDayOfMonth(lYearFromL, lMonthFromL - 1)
                        Else
                            sSort = "00001231"
                        End If
                    ElseIf lType = 4 Then
                        If lDayFromL < LastDayOfMonth(lYearFromL, lMonthFromL) Then
                            sSort = "0000" & d2(lMonthFromL) & d2(lDayFromL + 1)
                        ElseIf lMonthFromL < 12 Then
                            sSort = "0000" & d2(lMonthFromL + 1) & "01"
                        Else
                            sSort = "00000101"
                        End If
                    Else
                        sSort = "0000" & d2(lMonthFromL) & d2(lDayFromL)
                    End If
                ElseIf lDayFromL = 0 And lMonthFromL > 0 Then
                    If DateFormat_ <= 1 Then
                        rdt = MonthName(lMonthFromL, MonthName_)
                        If UseUnderlines_ Then
                            If DateFormat_ = FORMAT_MMMDDYYYY Then
                                rdt = MonthName(lMonthFromL, MonthName_) & "/_____/_____"
                            Else
                                rdt = "_____/" & rdt & "/_____"
                            End If
                        End If
                    End If
                    If DateFormat_ = FORMAT_MDY Then
                        ' These dotted placeholders are built with dots on purpose, because the
                        ' final separator step rewrites every dot with the DateSep_ character.
                        rdt = d2(lMonthFromL) & ".??.????"
                        If UseUnderlines_ Then
                            rdt = d2(lMonthFromL) & "/_____/_____"
                        End If
                    End If
                    If DateFormat_ = FORMAT_DMY Then
                        rdt = "??." & d2(lMonthFromL) & ".????"
                        If UseUnderlines_ Then
                            rdt = "_____/" & d2(lMonthFromL) & "/_____"
                        End If
                    End If
                    If DateFormat_ = FORMAT_YYYYMMMDD Then
                        rdt = "???? " & MonthName(lMonthFromL, MonthName_) & " ??"
                        If UseUnderlines_ Then
                            rdt = "_____/" & MonthName(lMonthFromL, MonthName_) & "/_____"
                        End If
                    End If
                    If DateFormat_ = FORMAT_YYYYMD Then
                        rdt = "????." & d2(lMonthFromL) & ".??"
                        If UseUnderlines_ Then
                            rdt = "_____/" & d2(lMonthFromL) & "/_____"
                        End If
                    End If
                    sSort = "0000" & d2(lMonthFromL) & "00"
                ElseIf lMonthFromL = 0 And lDayFromL > 0 Then
                    ' A lone day is shown as the number plus NumberSuffix in the non-numeric
                    ' layouts, such as 12 with its suffix. Its key is 000000DD.
                    If DateFormat_ <= 1 Or DateFormat_ >= 4 Then
                        '1005 - Jan 12 2005 Don't put 'th' 'nd' on Dutch suffixes in favor of 'e'
                        sDummy = NumberSuffix(CInt(lDayFromL))
                        rdt = lDayFromL & sDummy
                    End If
                    If DateFormat_ = FORMAT_MDY Then
                        rdt = "??." & d2(lDayFromL) & ".????"
                        If UseUnderlines_ Then
                            rdt = "_____/" & d2(lDayFromL) & "/_____"
                        End If
                    End If
                    If DateFormat_ = FORMAT_DMY Then
                        rdt = d2(lDayFromL) & ".??.????"
                        If UseUnderlines_ Then
                            rdt = d2(lDayFromL) & "/_____/_____"
                        End If
                    End If
                    sSort = "000000" & d2(lDayFromL)
                End If
            ElseIf lMonthFromL > 0 And lDayFromL > 0 Then
                If DateFormat_ = FORMAT_MMMDDYYYY Then
                    ' Single dates use D4d, while the ranges below use d4 with the year only. Sort
                    ' keys always call d4 with 1 instead of FourDigitYear_, so the year form in
                    ' the key does not depend on that display setting.
                    rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & ", " & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                End If
                If DateFormat_ = FORMAT_DDMMMYYYY Then
                    rdt = OneOrTwoDigit(lDayFromL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & " " & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                End If
                If DateFormat_ = FORMAT_MDY Then
                    rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & "." & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                End If
                If DateFormat_ = FORMAT_DMY Then
                    rdt = OneOrTwoDigit(lDayFromL) & "." & OneOrTwoDigit(lMonthFromL) & "." & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                End If
                If DateFormat_ = FORMAT_YYYYMMMDD Then
                    rdt = D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL) & " " & MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL)
                End If
                If DateFormat_ = FORMAT_YYYYMD Then
                    rdt = D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL) & "." & OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL)
                End If
                sSort = MakeSortDate(lType, lYearFromL, lMonthFromL, lDayFromL)
            ElseIf lDayFromL = 0 And lMonthFromL > 0 Then
                If Left$(stdt, 1) = "b" Then
                    rdt = MonthName(lMonthFromL, MonthName_) & " q " & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                Else
                    If DateFormat_ = FORMAT_YYYYMMMDD Then
                        rdt = D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL) & " " & MonthName(lMonthFromL, MonthName_)
                        If UseUnderlines_ Then
                            rdt = rdt & "/_____"
                        End If
                    ElseIf DateFormat_ = FORMAT_YYYYMD Then
                        rdt = D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL) & "." & OneOrTwoDigit(lMonthFromL)
                        If UseUnderlines_ Then
                            rdt = rdt & "/_____"
                        End If
                    ElseIf DateFormat_ <= 1 Then
                        rdt = MonthName(lMonthFromL, MonthName_) & " " & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                        If UseUnderlines_ Then
                            If DateFormat_ = FORMAT_MMMDDYYYY Then
                                rdt = MonthName(lMonthFromL, MonthName_) & "/_____/" & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                            Else
                                rdt = "_____/" & rdt
                            End If
                        End If
                    ElseIf DateFormat_ >= 2 Then
                        rdt = lMonthFromL & "." & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                        If UseUnderlines_ Then
                            If DateFormat_ = FORMAT_MDY Then
                                rdt = lMonthFromL & "./_____/" & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                            Else
                                rdt = "_____/" & rdt
                            End If
                        End If
                    End If
                    ' Month and year keys: before takes the last day of the previous month, after
                    ' takes the 1st of the next month, and plain entries take day 15. So July 1850
                    ' gives 18500715, and after December 1850 rolls into 18510101.
                    If lType = 3 Then
                        ' Takes previous year - doesn't know when it starts.
                        If lMonthFromL > 1 Then
                            sSort = d4(1, lYearFromL) & d2(lMonthFromL - 1) & LastDayOfMonth(lYearFromL, lMonthFromL - 1)
                        Else
                            sSort = d4(1, lYearFromL - 1) & d2(12) & LastDayOfMonth(lYearFromL, lMonthFromL - 1)
                        End If
                    ElseIf lType = 4 Then
                        If lMonthFromL < 12 Then
                            sSort = d4(1, lYearFromL) & d2(lMonthFromL + 1) & "01"
                        Else
                            sSort = d4(1, lYearFromL + 1) & d2(1) & "01"
                        End If
                    Else
                        sSort = d4(1, lYearFromL) & d2(lMonthFromL) & "15"
                    End If
                End If
            ElseIf lDayFromL = 0 And lMonthFromL = 0 Then
                rdt = D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                If lType = 3 Then
                    ' Takes previous year - doesn't know when it starts.
                    sSort = d4(1, lYearFromL - 1) & "1231"
                ElseIf lType = 4 Then
                    sSort = d4(1, lYearFromL + 1) & "0101"
                Else
                    sSort = d4(1, lYearFromL) & "0701"
                End If
                If UseUnderlines_ Then
                    ' For year-only underlines, DateFormat_ below 4 puts the blanks before the
                    ' year and higher values put them after it.
                    If DateFormat_ < 4 Then
                        rdt = "_____/_____/" & rdt
                    Else
                        rdt = rdt & "_____/_____/"
                    End If
                End If
            End If
        ElseIf lDayFromL >= 0 And lMonthFromL = 0 And lYearFromL = 0 And lDayToL > 0 And lMonthToL > 0 And lYearToL = 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL)
            End If
            If DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_)
            End If
            If DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL)
            End If
            If DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthFromL)
            End If
            If DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL)
            End If
            If DateFormat_ = FORMAT_YYYYMD Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL)
            End If
            sSort = "0000" & d2(lMonthFromL) & d2(lDayFromL)
        ElseIf lDayFromL > 0 And lMonthFromL = 0 And lYearFromL = 0 And lDayToL > 0 And lMonthToL > 0 And lYearToL > 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL) & ", " & D4d(FourDigitYear_, lYearToL, lMonthToL, lDayToL)
            End If
            If DateFormat_ = FORMAT_DDMMMYYYY Then
                If sSpanTo = "-" Then
                    rdt = OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthToL, MonthName_) & " " & D4d(FourDigitYear_, lYearToL, lMonthToL, lDayToL)
                Else
                    rdt = OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthToL, MonthName_) & " " & D4d(FourDigitYear_, lYearToL, lMonthToL, lDayToL)
                End If
            End If
            If DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL) & "." & D4d(FourDigitYear_, lYearToL, lMonthToL, lDayToL)
            End If
            If DateFormat_ = FORMAT_DMY Then
                If sSpanTo = "-" Then
                    rdt = OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthToL) & "." & D4d(FourDigitYear_, lYearToL, lMonthToL, lDayToL)
                Else
                    rdt = OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthToL) & "." & D4d(FourDigitYear_, lYearToL, lMonthToL, lDayToL)
                End If
            End If
            If DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = D4d(FourDigitYear_, lYearToL, lMonthToL, lDayToL) & " " & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL)
            End If
            If DateFormat_ = FORMAT_YYYYMD Then
                rdt = D4d(FourDigitYear_, lYearToL, lMonthToL, lDayToL) & "." & OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL)
            End If
            ' The key combines the to year and month with the from day.
            sSort = MakeSortDate(lType, lYearToL, lMonthToL, lDayFromL)
        ElseIf lDayFromL > 0 And lMonthFromL > 0 And lYearFromL > 0 And lDayToL > 0 And lMonthToL = 0 And lYearToL = 0 Then
            ' dates within one month
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL) & ", " & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
            End If
            If DateFormat_ = FORMAT_DDMMMYYYY Then
                If sSpanTo = "-" Then
                    rdt = OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & " " & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                Else
                    rdt = OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & " " & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                End If
            End If
            If DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL) & "." & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
            End If
            If DateFormat_ = FORMAT_DMY Then
                If sSpanTo = "-" Then
                    rdt = OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthFromL) & "." & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                Else
                    rdt = OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthFromL) & "." & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                End If
            End If
            If DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL) & " " & MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL)
            End If
            If DateFormat_ = FORMAT_YYYYMD Then
                rdt = D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL) & "." & OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sRange & OneOrTwoDigit(lDayToL)
            End If
            sSort = MakeSortDate(lType, lYearFromL, lMonthFromL, lDayFromL)
        ElseIf lDayFromL > 0 And lMonthFromL > 0 And lYearFromL > 0 And lDayToL > 0 And lMonthToL = 0 And lYearToL = 0 Then
            ' dates within one month
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL) & ", " & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
            End If
            If DateFormat_ = FORMAT_DDMMMYYYY Then
                If sSpanTo = "-" Then
                    rdt = OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & " " & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                Else
                    rdt = OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & " " & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                End If
            End If
            If DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL) & "." & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
            End If
            If DateFormat_ = FORMAT_DMY Then
                If sSpanTo = "-" Then
                    rdt = OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthFromL) & "." & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                Else
                    rdt = OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthFromL) & "." & D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL)
                End If
            End If
            If DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL) & " " & MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL)
            End If
            If DateFormat_ = FORMAT_YYYYMD Then
                rdt = D4d(FourDigitYear_, lYearFromL, lMonthFromL, lDayFromL) & "." & OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & "/" & OneOrTwoDigit(lDayToL)
            End If
            sSort = MakeSortDate(lType, lYearToL, lMonthToL, lDayFromL)
        ElseIf lDayFromL = 0 And lMonthFromL > 0 And lYearFromL = 0 And lDayToL = 0 And lMonthToL > 0 And lYearToL = 0 Then
            ' months
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & MonthName(lMonthToL, MonthName_)
            End If
            If DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & MonthName(lMonthToL, MonthName_)
            End If
            If DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lMonthToL)
            End If
            If DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lMonthToL)
            End If
            If DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & MonthName(lMonthToL, MonthName_)
            End If
            If DateFormat_ = FORMAT_YYYYMD Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lMonthToL)
            End If
            If lType = 3 Then
                ' Takes previous year - doesn't know when it starts.
                If lMonthFromL > 1 Then
                    sSort = "0000" & d2(lMonthFromL - 1) & "30"
                Else
                    sSort = "00000030"
                End If
            ElseIf lType = 4 Then
                If lMonthFromL < 12 Then
                    sSort = "0000" & d2(lMonthFromL + 1) & "01"
                Else
                    sSort = "00000101"
                End If
            Else
                sSort = "0000" & d2(lMonthFromL) & "15"
            End If
        ElseIf lDayFromL = 0 And lMonthFromL > 0 And lYearFromL = 0 And lDayToL > 0 And lMonthToL > 0 And lYearToL = 0 Then
            ' months
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL)
            End If
            If DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthToL, MonthName_)
            End If
            If DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayToL)
            End If
            If DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthToL)
            End If
            If DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL)
            End If
            If DateFormat_ = FORMAT_YYYYMD Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & " " & OneOrTwoDigit(lDayToL)
            End If
            If lType = 3 Then
                ' Takes previous year - doesn't know when it starts.
                If lMonthFromL > 1 Then
                    sSort = "0000" & d2(lMonthFromL - 1) & "30"
                Else
                    sSort = "00000030"
                End If
            ElseIf lType = 4 Then
                If lDayToL < 31 Then
                    sSort = "0000" & d2(lMonthToL) & d2(lDayToL + 1)
                Else
                    sSort = "0000" & d2(lMonthToL + 1) & "01"
                End If
            Else
                sSort = "0000" & d2(lMonthFromL) & "15"
            End If
        ElseIf lDayFromL = 0 And lMonthFromL > 0 And lYearFromL = 0 And lDayToL > 0 And lMonthToL > 0 And lYearToL > 0 Then
            ' year given.
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL) & " " & d4(FourDigitYear_, lYearToL)
            End If
            If DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            End If
            If DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayToL) & "." & d4(FourDigitYear_, lYearToL)
            End If
            If DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            End If
            If DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & d4(FourDigitYear_, lYearToL) & " " & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL)
            End If
            If DateFormat_ = FORMAT_YYYYMD Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & "." & OneOrTwoDigit(lMonthToL) & " " & OneOrTwoDigit(lDayToL)
            End If
            If lType = 3 Then
                sSort = d4(1, lYearToL) & d2(lMonthFromL) & "14"
            ElseIf lType = 4 Then
                sSort = MakeSortDate(lType, lYearToL, lMonthToL, lDayToL)
            Else
                sSort = d4(1, lYearToL) & d2(lMonthFromL) & "15"
            End If
        ElseIf lDayFromL = 0 And lMonthFromL > 0 And lYearFromL = 0 And lDayToL = 0 And lMonthToL > 0 And lYearToL > 0 Then
            ' year given.
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            End If
            If DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            End If
            If DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            End If
            If DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            End If
            If DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = MonthName(lMonthFromL, MonthName_) & sSpanTo & d4(FourDigitYear_, lYearToL) & " " & MonthName(lMonthToL, MonthName_)
            End If
            If DateFormat_ = FORMAT_YYYYMD Then
                rdt = OneOrTwoDigit(lMonthFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & "." & OneOrTwoDigit(lMonthToL)
            End If
            If lType = 3 Then
                sSort = d4(1, lYearToL) & d2(lMonthFromL) & "14"
            ElseIf lType = 4 Then
                sSort = MakeSortDate(lType, lYearToL, lMonthToL, 31)
            Else
                sSort = d4(1, lYearToL) & d2(lMonthFromL) & "15"
            End If
        ElseIf lDayFromL = 0 And lMonthFromL > 0 And lYearFromL > 0 And lMonthToL > 0 And lDayToL > 0 And lYearToL > 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & ", " & d4(FourDigitYear_, lYearFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = d4(FourDigitYear_, lYearFromL) & " " & MonthName(lMonthFromL, MonthName_) & sSpanTo & d4(FourDigitYear_, lYearToL) & " " & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = d4(FourDigitYear_, lYearFromL) & "." & OneOrTwoDigit(lMonthFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & "." & OneOrTwoDigit(lMonthToL) & " " & OneOrTwoDigit(lDayToL)
            End If
            If lType = 3 Then
                sSort = d4(1, lYearFromL) & d2(lMonthFromL) & "14"
            ElseIf lType = 4 Then
                sSort = MakeSortDate(lType, lYearToL, lMonthToL, lDayToL)
            Else
                sSort = d4(1, lYearFromL) & d2(lMonthFromL) & "15"
            End If
        ElseIf lDayFromL = 0 And lMonthFromL > 0 And lYearFromL > 0 And lDayToL = 0 And lMonthToL = 0 And lYearToL > 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = lMonthFromL & "." & d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = lMonthFromL & "." & d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & " " & MonthName(lMonthFromL, MonthName_)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & "." & OneOrTwoDigit(lMonthFromL)
            End If
            If lType = 3 Then
                sSort = d4(1, lYearFromL) & d2(lMonthFromL) & "14"
            ElseIf lType = 4 Then
                sSort = d4(1, lYearToL) & d2(lMonthFromL) & "16"
            Else
                sSort = d4(1, lYearFromL) & d2(lMonthFromL) & "15"
            End If
        ElseIf lDayFromL = 0 And lMonthFromL > 0 And lYearFromL > 0 And lDayToL = 0 And lMonthToL > 0 And lYearToL > 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & d4(FourDigitYear_, lYearFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & d4(FourDigitYear_, lYearFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = lMonthFromL & "." & d4(FourDigitYear_, lYearFromL) & sSpanTo & lMonthToL & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = lMonthFromL & "." & d4(FourDigitYear_, lYearFromL) & sSpanTo & lMonthToL & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = d4(FourDigitYear_, lYearFromL) & " " & MonthName(lMonthFromL, MonthName_) & sRange & d4(FourDigitYear_, lYearToL) & " " & MonthName(lMonthToL, MonthName_)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = d4(FourDigitYear_, lYearFromL) & "." & OneOrTwoDigit(lMonthFromL) & sRange & d4(FourDigitYear_, lYearToL) & "." & OneOrTwoDigit(lMonthToL)
            End If
            If lType = 3 Then
                sSort = MakeSortDate(lType, lYearFromL, lMonthFromL, 1)
            ElseIf lType = 4 Then
                sSort = MakeSortDate(lType, lYearToL, lMonthToL, 31)
            Else
                sSort = MakeSortDate(lType, lYearFromL, lMonthFromL, 15)
            End If
        ElseIf lDayFromL > 0 And lMonthFromL > 0 And lYearFromL = 0 And lDayToL > 0 And lMonthToL > 0 And lYearToL = 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = OneOrTwoDigit(lDayFromL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & sSpanTo & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthToL, MonthName_)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lDayFromL) & "." & OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayToL)
            End If
            If lType = 3 Then
                If lDayFromL > 1 Then
                    sSort = "0000" & d2(lMonthFromL) & d2(lDayFromL)
                ElseIf lMonthFromL > 1 Then
                    sSort = "0000" & d2(lMonthFromL - 1) & "30"
                Else
                    sSort = "00000030"
                End If
            ElseIf lType = 4 Then
                If lDayToL < 31 Then
                    sSort = "0000" & d2(lMonthToL) & d2(lDayToL + 1)
                Else
                    sSort = "0000" & d2(lMonthToL + 1) & "01"
                End If
            Else
                sSort = "0000" & d2(lMonthToL) & d2(lDayToL)
            End If
        ElseIf lDayFromL > 0 And lMonthFromL > 0 And lYearFromL = 0 And lDayToL > 0 And lMonthToL > 0 And lYearToL > 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL) & ", " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = OneOrTwoDigit(lDayFromL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & sSpanTo & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lDayFromL) & "." & OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & " " & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & "." & OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayToL)
            End If
            If lType = 3 Then
                sSort = MakeSortDate(lType, lYearToL, lMonthFromL, lDayFromL)
            ElseIf lType = 4 Then
                sSort = MakeSortDate(lType, lYearToL, lMonthToL, lDayToL)
            Else
                sSort = MakeSortDate(lType, lYearToL, lMonthFromL, lDayFromL)
            End If
        ElseIf lDayFromL > 0 And lMonthFromL > 0 And lYearFromL = 0 And lDayToL = 0 And lMonthToL > 0 And lYearToL = 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sSpanTo & MonthName(lMonthToL, MonthName_)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = OneOrTwoDigit(lDayFromL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & sSpanTo & MonthName(lMonthToL, MonthName_)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lMonthToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lDayFromL) & "." & OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lMonthToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sSpanTo & MonthName(lMonthToL, MonthName_)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lMonthToL)
            End If
            If lType = 3 Then
                sSort = MakeSortDate(lType, lYearToL, lMonthFromL, lDayFromL)
            ElseIf lType = 4 Then
                sSort = MakeSortDate(lType, lYearToL, lMonthToL, lDayToL)
            Else
                sSort = MakeSortDate(lType, lYearToL, lMonthFromL, lDayFromL)
            End If
        ElseIf lDayFromL > 0 And lMonthFromL > 0 And lYearFromL > 0 And lDayToL = 0 And lMonthToL > 0 And lYearToL > 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & ", " & d4(FourDigitYear_, lYearFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = OneOrTwoDigit(lDayFromL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & " " & d4(FourDigitYear_, lYearFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & "." & d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lDayFromL) & "." & OneOrTwoDigit(lMonthFromL) & "." & d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = d4(FourDigitYear_, lYearFromL) & " " & MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & " " & MonthName(lMonthToL, MonthName_)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = d4(FourDigitYear_, lYearFromL) & "." & OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & "." & OneOrTwoDigit(lMonthToL)
            End If
            If lType = 4 Then
                If lMonthToL < 12 Then
                    sSort = d4(1, lYearToL) & d2(lMonthToL + 1) & "01"
                Else
                    sSort = d4(1, lYearToL + 1) & "0101"
                End If
            Else
                sSort = MakeSortDate(lType, lYearFromL, lMonthFromL, lDayFromL)
            End If
        ElseIf lDayFromL > 0 And lMonthFromL > 0 And lYearFromL = 0 And lDayToL = 0 And lMonthToL > 0 And lYearToL > 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = OneOrTwoDigit(lDayFromL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lDayFromL) & "." & OneOrTwoDigit(lMonthFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & " " & MonthName(lMonthToL, MonthName_)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & "." & OneOrTwoDigit(lMonthToL)
            End If
            If lType = 4 Then
                If lMonthToL < 12 Then
                    sSort = d4(1, lYearToL) & d2(lMonthToL + 1) & "01"
                Else
                    sSort = d4(1, lYearToL + 1) & "0101"
                End If
            Else
                sSort = MakeSortDate(lType, lYearToL, lMonthFromL, lDayFromL)
            End If
        ElseIf lDayFromL > 0 And lMonthFromL > 0 And lYearFromL > 0 And lDayToL = 0 And lMonthToL = 0 And lYearToL > 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & ", " & d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = OneOrTwoDigit(lDayFromL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & " " & d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & "." & d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lDayFromL) & "." & OneOrTwoDigit(lMonthFromL) & ", " & d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = d4(FourDigitYear_, lYearFromL) & " " & MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sSpanTo & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = d4(FourDigitYear_, lYearFromL) & "." & OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sSpanTo & d4(FourDigitYear_, lYearToL)
            End If
            If lType = 4 Then
                sSort = d4(1, lYearToL) & "0101"
            Else
                sSort = MakeSortDate(lType, lYearFromL, lMonthFromL, lDayFromL)
            End If
        ElseIf lMonthFromL > 0 And lDayFromL > 0 And lYearFromL > 0 And lMonthToL > 0 And lDayToL > 0 And lYearToL > 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & ", " & d4(FourDigitYear_, lYearFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL) & ", " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = OneOrTwoDigit(lDayFromL) & DayPeriod() & " " & MonthName(lMonthFromL, MonthName_) & " " & d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & "." & d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = OneOrTwoDigit(lDayFromL) & "." & OneOrTwoDigit(lMonthFromL) & "." & d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = d4(FourDigitYear_, lYearFromL) & " " & MonthName(lMonthFromL, MonthName_) & " " & OneOrTwoDigit(lDayFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & " " & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = d4(FourDigitYear_, lYearFromL) & "." & OneOrTwoDigit(lMonthFromL) & "." & OneOrTwoDigit(lDayFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & "." & OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayToL)
            End If
            If lType = 4 Then
                sSort = MakeSortDate(lType, lYearToL, lMonthToL, lDayToL)
            Else
                sSort = MakeSortDate(lType, lYearFromL, lMonthFromL, lDayFromL)
            End If
        ElseIf lDayFromL = 0 And lMonthFromL = 0 And lYearFromL > 0 And lDayToL > 0 And lMonthToL > 0 And lYearToL > 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & DayPeriod() & " " & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & OneOrTwoDigit(lDayToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lDayToL) & "." & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & " " & MonthName(lMonthToL, MonthName_) & " " & OneOrTwoDigit(lDayToL)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & "." & OneOrTwoDigit(lMonthToL) & " " & OneOrTwoDigit(lDayToL)
            End If
            If lType = 3 Then
                sSort = d4(1, lYearFromL - 1) & "1231"
            ElseIf lType = 4 Then
                sSort = MakeSortDate(lType, lYearToL, lMonthToL, lDayToL)
            Else
                sSort = d4(1, lYearFromL) & "0000"
            End If
        ElseIf lDayFromL = 0 And lMonthFromL = 0 And lYearFromL > 0 And lDayToL = 0 And lMonthToL > 0 And lYearToL > 0 Then
            If DateFormat_ = FORMAT_MMMDDYYYY Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DDMMMYYYY Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & MonthName(lMonthToL, MonthName_) & " " & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_MDY Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_DMY Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & OneOrTwoDigit(lMonthToL) & "." & d4(FourDigitYear_, lYearToL)
            ElseIf DateFormat_ = FORMAT_YYYYMMMDD Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & " " & MonthName(lMonthToL, MonthName_)
            ElseIf DateFormat_ = FORMAT_YYYYMD Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL) & "." & OneOrTwoDigit(lMonthToL)
            End If
            If lType = 3 Then
                sSort = d4(1, lYearFromL - 1) & "1231"
            ElseIf lType = 4 Then
                If lMonthToL < 12 Then
                    sSort = d4(1, lYearToL) & d2(lMonthToL + 1) & "01"
                Else
                    sSort = d4(1, lYearToL + 1) & "0101"
                End If
            Else
                sSort = d4(1, lYearFromL) & "0000"
            End If
        ElseIf lDayFromL = 0 And lMonthFromL = 0 And lYearFromL > 0 And lDayToL = 0 And lMonthToL = 0 And lYearToL > 0 Then
            If Left$(stdt, 1) = "F" Or Left$(stdt, 1) = "5" Or Left$(stdt, 1) = "|" Then
                rdt = d4(FourDigitYear_, lYearFromL) & sRange & d4(FourDigitYear_, lYearToL)
            ElseIf Left$(stdt, 1) = "M" Then
                rdt = d4(FourDigitYear_, lYearFromL) & sSpanTo & d4(FourDigitYear_, lYearToL)
            Else
                rdt = d4(FourDigitYear_, lYearFromL) & sDateSep & d4(FourDigitYear_, lYearToL)
            End If
            If lType = 3 Then
                sSort = d4(1, lYearFromL - 1) & "1231"
            ElseIf lType = 4 Then
                sSort = d4(1, lYearToL + 1) & "0101"
            Else
                sSort = d4(1, lYearFromL) & "0000"
            End If
        End If
        ' Named-month layouts are cased by MonthCaps_: 0 gives InitCaps, 1 upper case and any
        ' other value lower case. The case change sits between ConvertToToCaret and
        ' ConvertCaretToTo, so keep it inside that pair.
        If DateFormat_ <= 1 Or DateFormat_ = FORMAT_YYYYMMMDD Then
            rdt = ConvertToToCaret(rdt)
            If MonthCaps_ = 0 Then
                rdt = InitCaps(rdt, 0, 0)
            ElseIf MonthCaps_ = 1 Then
                rdt = UCase$(rdt)
            Else
                rdt = LCase$(rdt)
            End If
            rdt = ConvertCaretToTo(rdt)
        End If
        ' Only the first ' and ' found, in any case, is rewritten in upper case. The Mid$
        ' statement replaces it in place with the same length, so nothing else shifts.
        i = InStr(UCase$(rdt), " AND ")
        If i Then
            Mid$(rdt, i, 5) = " AND "
        End If
        ' Numeric layouts are built with dots, and every dot is swapped for the DateSep_ character
        ' from '/-. ': 0 slash, 1 hyphen, 2 dot, 3 space. '7.3.1850' with DateSep_ 0 becomes
        ' '7/3/1850', and the swap also reaches placeholders such as '??.07.????'.
        If DateFormat_ >= 2 Then
            For j = 1 To Len(rdt)
                If Mid$(rdt, j, 1) = "." Then
                    Mid$(rdt, j, 1) = Mid$("/-. ", DateSep_ + 1, 1)
                End If
            Next j
        End If

        If ADFlag = -1 Then
            ' LTrim$ removes the leading space that would remain if tAD_ were empty.
            rdt = LTrim$(tAD_ & " " & rdt)
        End If

        ' BC puts tBC_ before or after the text as BCBefore_ says, and prefixes the sort key with
        ' a minus sign, so '18500703' becomes '-18500703' before it is parsed.
        If BCFlag_ = -1 Then
            If BCBefore_ Then
                rdt = tBC_ & " " & rdt
            Else
                rdt = rdt & " " & tBC_
            End If
            sSort = "-" & sSort
        End If
        ' Codes 1 to 5 prefix the about, circa, before, after and between words. When translating
        ' into the current language the words set at the top are used, and for a different report
        ' language rptWord_ entries are used instead.
        If lType = 1 Then
            If TranslatedReport_ Then
                If ReportLanguage_ = CurrentLanguage_ Then
                    rdt = tAbout_ & " " & rdt
                Else
                    rdt = rptWord_(277) & " " & rdt
                End If
            Else
                rdt = tAbout_ & " " & rdt
            End If
        End If
        If lType = 2 Then
            If TranslatedReport_ Then
                If ReportLanguage_ = CurrentLanguage_ Then
                    rdt = tCirca_ & " " & rdt
                Else
                    rdt = rptWord_(278) & " " & rdt
                End If
            Else
                rdt = tCirca_ & " " & rdt
            End If
        End If
        If lType = 3 Then
            If TranslatedReport_ Then
                If ReportLanguage_ = CurrentLanguage_ Then
                    rdt = tBefore_ & " " & rdt
                Else
                    rdt = rptWord_(279) & " " & rdt
                End If
            Else
                rdt = tBefore_ & " " & rdt
            End If
        End If
        If lType = 4 Then
            If TranslatedReport_ Then
                If ReportLanguage_ = CurrentLanguage_ Then
                    rdt = tAfter_ & " " & rdt
                Else
                    rdt = rptWord_(280) & " " & rdt
                End If
            Else
                rdt = tAfter_ & " " & rdt
            End If
        End If
        If lType = 5 Then
            If TranslatedReport_ Then
                If ReportLanguage_ = CurrentLanguage_ Then
                    rdt = tBetween_ & " " & rdt
                Else
                    rdt = rptWord_(281) & " " & rdt
                End If
            Else
                rdt = tBetween_ & " " & rdt
            End If
        End If
        ' Code 8 always gets the fixed upper-case EST, whatever ForceGED_ or the translation
        ' settings say.
        If lType = 8 Then
            rdt = "EST " & rdt
        End If

        ' Letter-code prefixes are added after the qualifier words, so they sit outermost. g, h, s
        ' and t reach here only as the leading character of a longer string, and g becomes EST
        ' under ForceGED_.
        If Left$(stdt, 1) = "g" Then
            If TranslatedReport_ Then
                rdt = rptWord_(275) & " " & rdt
            Else
                If ForceGED_ Then
                    rdt = "EST " & rdt
                Else
                    rdt = "Est " & rdt
                End If
            End If
        End If
        If Left$(stdt, 1) = "h" Then
            If TranslatedReport_ Then
                rdt = rptWord_(276) & " " & rdt
            Else
                rdt = tCal_ & " " & rdt
            End If
        End If
        If Left$(stdt, 1) = "s" Then
            If TranslatedReport_ Then
                rdt = rptWord_(271) & " " & rdt
            Else
                rdt = "Banns " & rdt
            End If
        End If
        If Left$(stdt, 1) = "t" Then
            If TranslatedReport_ Then
                rdt = rptWord_(272) & " " & rdt
            Else
                rdt = "Lic " & rdt
            End If
        End If
        ' F gets its From word, then the first ' @@ ' marker is replaced by the trimmed sSpanTo.
        ' Left$ keeps the space before the marker and Mid$ from i + 3 starts at the space after
        ' it, so 'From 1850 @@ 1860' becomes 'From 1850 to 1860'.
        If Left$(stdt, 1) = "F" Then
            If TranslatedReport_ Then
                rdt = rptWord_(282) & " " & rdt
            Else
                If ForceGED_ Then
                    rdt = "FROM " & rdt
                Else
                    rdt = "From " & rdt
                End If
            End If
            i = InStr(rdt, " @@ ")
            If i Then
                rdt = Left$(rdt, i) & Trim$(sSpanTo) & Mid$(rdt, i + 3)
            End If
        End If
        ' The | code uses the same splice with or, or its rptWord_ entry, so '1850 ^^ 1860'
        ' becomes '1850 or 1860'.
        If Left$(stdt, 1) = "|" Then
            If TranslatedReport_ Then
                sDummy = rptWord_(315)
            Else
                sDummy = "or"
            End If
            i = InStr(rdt, " ^^ ")
            If i Then
                rdt = Left$(rdt, i) & sDummy & Mid$(rdt, i + 3)
            End If
        End If
        ' T adds a To word in front, written in upper case under ForceGED_.
        If Left$(stdt, 1) = "T" Then
            If TranslatedReport_ Then
                rdt = rptWord_(283) & " " & rdt
            Else
                If ForceGED_ Then
                    rdt = "TO " & rdt
                Else
                    rdt = "To " & rdt
                End If
            End If
        End If
        '10 Jan 2017 GED INT year
        If Left$(stdt, 1) = "I" Then
            If TranslatedReport_ Then
                rdt = rptWord_(325) & " " & rdt
            Else
                If EnglishDates_ Then
                    rdt = "Int " & rdt
                Else
                    rdt = "Int " & rdt
                End If
            End If
        End If

        '30 Nov 2023 Bug 2399 INEXACT_ALTERNATE
        If Left$(stdt, 1) = "<" Then
            ' The < and [ codes wrap the finished text, so every prefix added above ends up inside
            ' the brackets.
            rdt = "<" & rdt & ">"
        End If

        If Left$(stdt, 1) = "[" Then
            rdt = "[[" & rdt & "]]"
        End If
        ' A ? code on a dated string appends ' ?', since the lone ? was already handled at the
        ' start.
        If Left$(stdt, 1) = "?" And Len(stdt) > 1 Then
            rdt = rdt & " ?"
        End If
        ' The key is parsed only here, after BC has added its sign, so '18500715' gives 18500715
        ' and a BC key becomes negative.
        ldt = lVal(sSort)
        ' For a colon text field with a backslash at character 19, the display becomes the text
        ' from character 20 onward, while ldt keeps the date key just computed.
        If bNewBrk Then
            rdt = Mid$(stdt, 20)
        End If

' Every non-error path, including the early exits above, passes here and resets UseUnderlines_, so
' underline mode lasts for exactly one call.
L46EXIT:
        UseUnderlines_ = 0
L47EXIT:
        Exit Sub

ERR_FormatDate:
        ' When Welvavel_ is set, the error is shown, Stop breaks into the debugger, and Resume
        ' runs the failing statement again. Otherwise the call returns with rdt and ldt as they
        ' stood at the error, and UseUnderlines_ is not cleared.
        If Welvavel_ Then
            MsgBox(Err.Description)
            Stop
            Resume
        End If
        Resume L47EXIT
    End Sub

End Module
