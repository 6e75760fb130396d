''' <summary>
''' Turns free-form date text into a compact coded string, or into a one-character code for status
''' words. ParseDate cleans the text, reads a leading qualifier word and splits the rest into at
''' most eleven dot-separated parts. It then picks day, month and year for one date or a two-date
''' range by comparing each part's value with 12, 31 and 32. Recognized shapes end at the grlv
''' label, where CheckForValidDay runs and the code is assembled; rejected ones go through
''' ErrorExit, which tries ParseDateWeird and then ErrorExitFinal. All working state is held in
''' module fields shared by ParseDate and its helpers: CollapseParts reads i, CheckPart reads s8,
''' and InflateDate rewrites idt before ParseDate restarts at L0. ParseDate calls InitDateModifiers
''' while DateInitDone_ is 0, before the mdfr slices bounded by dt1 to dt14 are searched.
''' </summary>
Public Module modParseDate

    ''' <summary>
    ''' ToWordIsDash is -1 when a single dash marks the range split. ToPos is the index of the first
    ''' part after a range marker, with 100 meaning there is none. FLD holds the conjunction being
    ''' removed in the AND loop.
    ''' </summary>
    Dim ToWordIsDash, ToPos As Integer, FLD As String
    ''' <summary>
    ''' DoneSomething is cleared once per call, before L0, and InflateDate sets it. SquishDate tells
    ''' ParseDate that InflateDate rewrote idt and that parsing must restart.
    ''' </summary>
    Dim QuestionMarkFlag, xi As Integer, s1, s2, s3 As String, SquishDate As Integer, c As String, datelen, DoneSomething, FoundSomething As Integer
    ''' <summary>
    ''' Each first-word qualifier flag is set to 1, and each check jumps to skcir, so at most one of
    ''' abt, cir, bef, aft, bet, ad, wft, est, cal, banns, license, from_word, to_word and int_word
    ''' is set per pass. or_word is set only when none of them matched. to_midword can accompany any
    ''' of them.
    ''' </summary>
    Dim ADFlag As Integer, ansr As Object, bef, aft, abt, cir, bet, wft, banns, license, bc, ad, est, cal, from_word, to_word, to_midword, or_word, int_word As Integer
    ''' <summary>
    ''' partcount is the number of filled entries in part. s is the position of the first space in
    ''' dt, used at skcir to cut a matched qualifier word off the front.
    ''' </summary>
    Dim s, xx, xxx, i, j, Z, pp, partcount, DDMsg As Integer
    ''' <summary>
    ''' part(0) to part(10) hold the tokens. Entries at or beyond partcount keep whatever earlier
    ''' passes or calls put there, because nothing clears the array.
    ''' </summary>
    Dim part(10) As String
    Dim dt, s8, a As String
    ''' <summary>
    ''' X1 to X6 are the numeric readings of parts 0 to 5. A value of 0 means the part is not a
    ''' number, which usually means a month name for NumOfMMM. XMax clamps values over 6000 to 9999.
    ''' The limits 12, 31 and 32 decide whether a value can be a month or a day, or must be a year.
    ''' </summary>
    Dim X1, x2, X3, X4, X5, X6, xt As Single
    ''' <summary>
    ''' These hold the first and second dates of a range. A value of 0 means the field was not
    ''' found; the -1 years set at L0 are replaced by 0 before any matching.
    ''' </summary>
    Dim dday, dday2, dmonth, dmonth2, dyear, dyear2 As Long
    ''' <summary>
    ''' posdash becomes 1 when the text contains a '/'. Only then does grlv apply the double-year
    ''' adjustment.
    ''' </summary>
    Dim done, posdash As Integer
    Dim d, m, sx, SavesTmp, SavesTmp3 As String
    Dim SaveiTmp, SkipCheck As Integer
    Dim Originalidt As String
    Dim msg As String
    ''' <summary>
    ''' These flags record text wrapped in &lt;...&gt;, question marks around the date and [[...]].
    ''' Their only effect is to replace the first character of the finished code.
    ''' </summary>
    Dim AngleBrackets, QuestionDate, PrivateDate As Integer
    Dim ss As String
    ''' <summary>
    ''' Set to -1 when a part had to be repaired or dropped. The result is then kept, but it is
    ''' prefixed with ':' and followed by the original text.
    ''' </summary>
    Dim UnrecognizedDate As Integer
    Dim lng As Long
    ''' <summary>
    ''' idt is the working copy of the input. InflateDate may replace it with a spaced-out version,
    ''' and the error paths and the ':' result report it.
    ''' </summary>
    Dim SaveIt, idt As String
    ''' <summary>
    ''' What selects the error behaviour in ErrorExitFinal, where -1 and -2 are special cases. A
    ''' What of -2 also raises BadDateFlag_ for a repaired date. DateKind is stored from the
    ''' caller's argument.
    ''' </summary>
    Dim What, DateKind As Integer
    ''' <summary>
    ''' Writes the result to stdt, which is also read on entry. Unless the text is empty or a status
    ''' word, a caller value of 'error' skips matching and goes straight to ErrorExit. A parsed date
    ''' gives a qualifier character, an era character, then day, month and year for the first date
    ''' and again for the second, so the years start at characters 7 and 15.
    ''' </summary>
    Sub ParseDate(ByVal xIdt As String, ByRef stdt As String, ByVal What2 As Integer, ByVal DateKind2 As Integer)

        ' Any runtime error jumps to L191. With IDM_ set, the error is shown and the failing
        ' statement is run again with Resume. Otherwise the sub ends, and stdt keeps whatever it
        ' held at that moment.
        On Error GoTo L191

        ' Cleared only here, before L0, so after InflateDate succeeds the restart keeps it at -1
        ' and inflation runs at most once per call.
        DoneSomething = 0
        What = What2
        DateKind = DateKind2

        idt = xIdt
' Restart point after InflateDate or an ErrorExit result of 100. Every per-pass flag below is
' reset and dt is rebuilt from idt, which may have changed.
L0:
        AngleBrackets = 0
        QuestionDate = 0
        PrivateDate = 0
        SkipCheck = 0
        posdash = 0
        to_midword = 0
        wft = 0
        abt = 0
        cir = 0
        bef = 0
        aft = 0
        bet = 0
        ad = 0
        est = 0
        cal = 0
        banns = 0
        license = 0
        from_word = 0
        to_word = 0
        int_word = 0
        or_word = 0

        ADFlag = 0

        UnrecognizedDate = 0

        ' These shared flags are reset for each pass. BadDateFlag_ is raised by CheckForValidDay
        ' and ErrorExitFinal; dTmp_ is set to 1 when a repaired date should be checked.
        dTmp_ = 0
        BadDateFlag_ = 0

        dt = idt

        ' Marks both years as unset. Both are reset to 0 before the shape tests start.
        dyear = -1 : dyear2 = -1

        BCFlag_ = 0
        ADFlag = 0
        ' Leading zeros are dropped before anything else, so text such as '01 JAN 1900' starts
        ' with the 1. A zero-led year in a later part is handled separately by the 5000 offset.
        Do While Left(dt, 1) = "0"
            dt = Mid(dt, 2)
        Loop
        dt = LTrim(dt)

        ' The brackets must enclose the whole text. Once removed, they survive only as a flag, so
        ' '<12 JAN 1900>' parses like '12 JAN 1900' but its code starts with '<'.
        If Left(dt, 1) = "<" And Right(dt, 1) = ">" Then
            AngleBrackets = -1
            dt = Trim(Mid(dt, 2, Len(dt) - 2))
        End If

        If Left(dt, 2) = "[[" And Right(dt, 2) = "]]" Then
            PrivateDate = -1
            dt = Mid(dt, 3, Len(dt) - 4)
        End If

        ' Calendar escapes are matched without regard to case and then removed. The Gregorian one
        ' leaves no trace; the Julian, Hebrew and French ones append a bracketed word, which then
        ' goes through the part split with the rest of the text.
        If Left(UCase(dt), 13) = "@#DGREGORIAN@" Then
            dt = LTrim(Mid(dt, 14))
        End If
        If Left(UCase(dt), 10) = "@#DJULIAN@" Then
            dt = LTrim(Mid(dt, 11)) + " (Julian)"
        End If
        If Left(UCase(dt), 10) = "@#DHEBREW@" Then
            dt = LTrim(Mid(dt, 11)) + " (Hebrew)"
        End If
        If Left(UCase(dt), 12) = "@#DFRENCH R@" Then
            dt = LTrim(Mid(dt, 13)) + " (French)"
        End If

        ' Text that is empty once its wrappers are removed ends at NoDateSpecified, which sets
        ' stdt to an empty string.
        If Len(Trim(dt)) = 0 Then
            GoTo NoDateSpecified
        End If

        ' The whole lowercased text must equal one of the listed words, in any of several
        ' languages, to get a one-character code. The sub then returns at once, skipping qualifier
        ' flags, bracket flags and day validation.
        Select Case LCase(dt)

            Case "dead", "died", "overleden", "décédé", "xxx", "tot", "død", "difunto", "difunta", "död"

                stdt = "a"
                Exit Sub

            Case "deceased", "afdød", "verstorben", "avdød", "avliden"

                stdt = "b"
                Exit Sub

            Case "chi", "child", "enfant", "kind", "hijo", "hija", "barn"

                stdt = "c"
                Exit Sub

            Case "inf", "infant", "spædbarn", "kleuter", "säugling", "spedbarn", "infante", "spädbarn"

                stdt = "d"
                Exit Sub

            Case "sti", "stil", "stillborn", "dødfødt", "doodgeboren", "mort-né(e)", "totgeburt", "dødfødd", "mortinato", "dödfödd"

                stdt = "e"
                Exit Sub

            Case "young", "jong", "jeune", "jung", "joven", "ung"

                stdt = "f"
                Exit Sub

            Case "sub", "sub.", "subm", "subm.", "submitted", "indsendt", "ingediend", "soumis", "eingereicht", "innsendt", "enviado", "insända"

                stdt = "g"
                Exit Sub

            Case "cle", "clear", "clr", "clr.", "cle.", "cleared", "klargjort", "vrijgegeven", "effacé", "freigegeben", "klarert", "aprobado", "tömd"

                stdt = "h"
                Exit Sub

            Case "unc", "unclear", "unc.", "uncle", "uncleared", "ikke klargjort", "niet vrijgegeven", "non-effacé", "nicht freigegeben", "uklarert", "ikkje klargjort", "no aprobado", "inte tömd"

                stdt = "i"
                Exit Sub

            Case "com", "com.", "comp", "comp.", "completed", "udført", "uitgevoerd", "complété.", "abgeschlossen", "fullført", "terminado", "fullfört"

                stdt = "j"
                Exit Sub

            Case "cancelled", "canceled", "can", "can.", "annulleret", "geannuleerd", "annulé", "abgebrochen", "avbrutt", "avbroten", "cancelado", "avbruten"

                stdt = "k"
                Exit Sub

            Case "bic", "ivg", "ibg", "nec", "fip"

                stdt = "l"
                Exit Sub

            Case "dns", "ikke bsgl", "dch", "ksieg", "ns", "inte bsgl"

                stdt = "m"
                Exit Sub

            Case "dns/can", "ikke bsgl/ann", "dch/ann", "ksieg/annul", "ns/can", "inte bsgl/ann"

                stdt = "n"
                Exit Sub

            Case "see notes", "se notater", "zie notities", "voir notes", "siehe notizen", "sjå notat", "vea las notas", "se noter"

                stdt = "o"
                Exit Sub

            Case "pre-1970", "av-1970", "vor 1970", "før 1970", "innan 1970"

                stdt = "p"
                Exit Sub

            Case "done", "færdig", "gereed", "fait", "erledigt", "ferdig", "hecho", "färdig"

                stdt = "q"
                Exit Sub

            Case "private" ' no verbal equivalent in EU languages

                stdt = "r"
                Exit Sub

            Case "not married"

                stdt = "u"
                Exit Sub

            Case "never married"
                stdt = "v"
                Exit Sub

            ' Text made only of question marks gives '?'. Question marks around a real date are
            ' stripped below instead, and only mark the result.
            Case "?", "??", "???", "????", "unknown", "unk"

                stdt = "?"
                Exit Sub

        End Select

        ' stdt is passed ByRef, so a caller can pass 'error' to force the error path.
        ' BadDateButDontComplain_ is then -1, which suppresses the What = -1 message box, and
        ' nothing in this module sets it back.
        If stdt = "error" Then
            BadDateButDontComplain_ = -1
            If ErrorExit(stdt) = 100 Then GoTo L0
            Exit Sub
        End If

        ' a date like "22 AD 1931" should be "22 1931"
        i = InStr(UCase(dt), "AD") : If i Then dt = Trim(Left(dt, i - 1) + Mid(dt, i + 2)) : ADFlag = -1
        ' Each form is removed only at its first occurrence, and any hit sets ADFlag. grlv turns
        ' ADFlag into the era character '2' unless BCFlag_ is also set.
        i = InStr(UCase(dt), "A.D.") : If i Then dt = Trim(Left(dt, i - 1) + Mid(dt, i + 4)) : ADFlag = -1
        i = InStr(UCase(dt), "A. D.") : If i Then dt = Trim(Left(dt, i - 1) + Mid(dt, i + 5)) : ADFlag = -1

        ' a date like "22 BC 1931" should be "22 1931"
        i = InStr(UCase(dt), "BC") : If i Then dt = Trim(Left(dt, i - 1) + Mid(dt, i + 2)) : BCFlag_ = -1
        ' Each BC spelling is searched twice, so up to two occurrences of it are removed. Any hit
        ' sets BCFlag_, which makes the era character '1'.
        i = InStr(UCase(dt), "BC") : If i Then dt = Trim(Left(dt, i - 1) + Mid(dt, i + 2)) : BCFlag_ = -1
        i = InStr(UCase(dt), "B.C.") : If i Then dt = Trim(Left(dt, i - 1) + Mid(dt, i + 4)) : BCFlag_ = -1
        i = InStr(UCase(dt), "B.C.") : If i Then dt = Trim(Left(dt, i - 1) + Mid(dt, i + 4)) : BCFlag_ = -1
        i = InStr(UCase(dt), "B. C.") : If i Then dt = Trim(Left(dt, i - 1) + Mid(dt, i + 5)) : BCFlag_ = -1

        ' The checks for four, three, two and one marks run in turn, so a leading run of up to ten
        ' marks is removed. For example, '??1900' is caught by the two-mark test and becomes
        ' '1900'.
        If Left(dt, 1) = "?" Then
            If Left(dt, 4) = "????" Then
                QuestionDate = -1
                dt = Mid(dt, 5)
            End If
            If Left(dt, 3) = "???" Then
                QuestionDate = -1
                dt = Mid(dt, 4)
            End If
            If Left(dt, 2) = "??" Then
                QuestionDate = -1
                dt = Mid(dt, 3)
            End If
            If Left(dt, 1) = "?" Then
                QuestionDate = -1
                dt = Mid(dt, 2)
            End If
        End If

        ' The same cascade strips trailing marks, so '1900?' and '?1900?' both parse as 1900 with
        ' QuestionDate set.
        If Right(dt, 1) = "?" Then
            If Right(dt, 4) = "????" Then
                QuestionDate = -1
                dt = Left(dt, Len(dt) - 4)
            End If
            If Right(dt, 3) = "???" Then
                QuestionDate = -1
                dt = Left(dt, Len(dt) - 3)
            End If
            If Right(dt, 2) = "??" Then
                QuestionDate = -1
                dt = Left(dt, Len(dt) - 2)
            End If
            If Right(dt, 1) = "?" Then
                QuestionDate = -1
                dt = Left(dt, Len(dt) - 1)
            End If
        End If

        ' The trailing space makes sure InStr(dt, " ") below finds a position, so part(0) is the
        ' first word even when the text is a single word.
        dt = dt & " "

        ' Must run before the first mdfr lookup below. It is called only while DateInitDone_ is 0.
        If DateInitDone_ = 0 Then Call InitDateModifiers()

        ' 'wft est' sets s = 8 and any other text starting with 'wft' sets s = 4. Both set wft and
        ' skip the modifier search, and skcir uses s to cut the prefix off.
        If LCase(Left(dt, 7)) = "wft est" Then
            wft = 1
            part(0) = "wft est"
            s = 8
            GoTo skcir
        End If

        If LCase(Left(dt, 3)) = "wft" Then
            wft = 1
            part(0) = "wft est"
            s = 4
            GoTo skcir
        End If

        ' Change " & " to " and "
        i = InStr(dt, " & ")
        ' Only the first ' & ' is rewritten; the AND loop later removes the word. So '12 & 14 JAN'
        ' ends as the parts 12, 14 and JAN.
        If i Then dt = Left(dt, i - 1) + " and " + Mid(dt, i + 3)

        ' part(0) is the first word, lowercased and passed through NoPunc. All the qualifier tests
        ' below compare against this form.
        s = InStr(dt, " ")
        part(0) = NoPunc(LCase(Left(dt, s - 1)))

        ' Qualifier groups are tested in a fixed order and the first match wins. The order is
        ' circa, about, before, after, between, the BC words, estimated, calculated, then the
        ' groups that exist only in mdfr. Each group pairs a few English spellings with a slice of
        ' mdfr between two consecutive dt limits. For example, entries dt1+1 to dt2 count as circa
        ' and entries 0 to dt1 as about.
        If part(0) = "circa" Or part(0) = "cir" Or part(0) = "c" Then '* cir
            cir = 1
            GoTo skcir
        End If

        For xx = dt1 + 1 To dt2
            If part(0) = mdfr(xx) Then
                cir = 1
                GoTo skcir
            End If
        Next

        If part(0) = "about" Or part(0) = "abt" Or part(0) = "a" Then '** abt
            abt = 1
            GoTo skcir
        End If


        For xx = 0 To dt1
            If part(0) = mdfr(xx) Then
                abt = 1
                GoTo skcir
            End If
        Next

        ' A bare 'b' as the first word means before, so 'b 1900' gets qualifier character '3'.
        ' Likewise 'a' means about and 'c' means circa.
        If part(0) = "before" Or part(0) = "bef" Or part(0) = "b" Then
            bef = 1
            GoTo skcir
        End If

        For xx = dt2 + 1 To dt3
            If part(0) = mdfr(xx) Then
                bef = 1
                GoTo skcir
            End If
        Next

        If part(0) = "after" Or part(0) = "aft" Then
            aft = 1
            GoTo skcir
        End If

        For xx = dt3 + 1 To dt4
            If part(0) = mdfr(xx) Then
                aft = 1
                GoTo skcir
            End If
        Next

        If part(0) = "between" Or part(0) = "bet" Then
            bet = 1
            GoTo skcir
        End If

        For xx = dt4 + 1 To dt5
            If part(0) = mdfr(xx) Then
                bet = 1
                GoTo skcir
            End If
        Next

        ' BC/AD/before Christ/after Christ

        For xx = dt6 + 1 To dt7
            If part(0) = mdfr(xx) Then
                ad = 1
                BCFlag_ = 1
                Exit For
            End If
        Next
        ' Unlike the other groups, this one leaves the loop with Exit For. After a full pass xx is
        ' dt7 + 1, and after a match it is at most dt7, so this test shows whether a BC word was
        ' found.
        If xx <= dt7 Then GoTo skcir


        If part(0) = "estimated" Or part(0) = "est" Then
            est = 1
            GoTo skcir
        End If

        For xx = dt7 + 1 To dt8
            If part(0) = mdfr(xx) Then
                est = 1
                GoTo skcir
            End If
        Next


        If part(0) = "calculated" Or part(0) = "cal" Then
            cal = 1
            GoTo skcir
        End If

        For xx = dt8 + 1 To dt9
            If part(0) = mdfr(xx) Then
                cal = 1
                GoTo skcir
            End If
        Next

        ' The banns, license, from, to and int groups have no English spellings in the code. They
        ' are recognized only through the mdfr slices from dt9+1 to dt14.
        For xx = dt9 + 1 To dt10
            If part(0) = mdfr(xx) Then
                banns = 1
                GoTo skcir
            End If
        Next

        For xx = dt10 + 1 To dt11
            If part(0) = mdfr(xx) Then
                license = 1
                GoTo skcir
            End If
        Next

        For xx = dt11 + 1 To dt12
            If part(0) = mdfr(xx) Then
                from_word = 1
                GoTo skcir
            End If
        Next

        For xx = dt12 + 1 To dt13
            If part(0) = mdfr(xx) Then
                to_word = 1
                GoTo skcir
            End If
        Next

        For xx = dt13 + 1 To dt14
            If part(0) = mdfr(xx) Then
                int_word = 1
                GoTo skcir
            End If
        Next

        ' Reached only when no qualifier matched. The first ' OR ' becomes '.', so '1900 or 1901'
        ' splits into years 1900 and 1901 and gets qualifier character '|'.
        i = InStr(UCase(dt), " OR ")
        If i Then
            or_word = 1
            dt = Left(dt, i - 1) + "." + Mid(dt, i + 4)
        End If


skcir:

        ' When a qualifier matched, its leading word is cut off at s. or_word is left out of this
        ' sum because its word was already replaced inside the text.
        If abt + cir + bef + aft + bet + ad + wft + est + cal + banns + license + from_word + to_word + int_word Then
            dt = Mid$(dt, s + 1)
        End If
        dt = Trim$(dt)
        ' Text that was only a qualifier word, such as 'abt', gives an empty result.
        If Len(dt) = 0 Then
            GoTo NoDateSpecified
        End If

        ' A single dash marks a range: it becomes '^.', so the part before it ends in '^'. With
        ' two or more dashes, as in 12-01-1900, every dash is treated as a plain separator by the
        ' loop below.
        ToWordIsDash = 0
        xx = InStr(dt, "-")
        If xx <> 0 Then
            xxx = InStr(xx + 1, dt, "-")
            If xxx = 0 Then
                ToWordIsDash = -1
                dt = Left$(dt, xx - 1) & "^." & Mid$(dt, xx + 1)
            End If
        End If

        ' Underscores count as spaces. The next loop then shrinks each run of spaces to one, so no
        ' empty parts appear.
        Do
            xx = InStr(dt, "_")
            If xx <> 0 Then
                Mid$(dt, xx, 1) = " "
            Else
                Exit Do
            End If
        Loop

        Do
            xx = InStr(dt, "  ")
            If Not xx = 0 Then
                dt = Left$(dt, xx - 1) & Mid$(dt, xx + 1)
            Else
                Exit Do
            End If
        Loop

        ' Spaces, commas, slashes, dashes and backslashes all become dots, the only separator the
        ' split understands. posdash records a slash for the double-year rule in grlv.
        For xx = 1 To Len(dt) ' Replace " ", "-", "/", etc. with "."
            a = Mid$(dt, xx, 1)
            If a = "/" Then posdash = 1
            If InStr(" ,/-\", a) Then
                Mid$(dt, xx, 1) = "."
            End If
        Next

        ' A spaced dash leaves '.^' once spaces are turned into dots. Folding it keeps the marker
        ' on the part before it: '1900 - 1905' becomes '1900 ^. 1905', then '1900.^..1905', then
        ' '1900^..1905', and '1900^.1905' after the double dots collapse.
        xx = InStr(dt, ".^")
        If xx Then dt = Left(dt, xx - 1) + "^" + Mid(dt, xx + 2)

        ' A 'to' between words becomes the same '^.' marker as a dash. ToWordIsDash stays 0 in
        ' that case, so the marker scan sets to_midword, which gives 'M' when no other qualifier
        ' is present.
        Do
            xx = InStr(UCase(dt), ".TO.")
            If xx Then
                dt = Left(dt, xx - 1) + "^." + Mid(dt, xx + 4)
            Else
                If xx = 0 Then xx = InStr(UCase(dt), ".TO.")
                If xx Then
                    dt = Left(dt, xx - 1) + "^." + Mid(dt, xx + 4)
                Else
                    Exit Do
                End If
            End If
        Loop

        ' An 'or' between words is removed here without setting or_word. This only catches cases
        ' the earlier ' OR ' test did not reach, such as text that began with a qualifier.
        Do
            xx = InStr(UCase(dt), ".OR.")
            If xx Then
                dt = Left(dt, xx - 1) + "." + Mid(dt, xx + 4)
            Else
                If xx = 0 Then xx = InStr(UCase(dt), ".OR.")
                If xx Then
                    dt = Left(dt, xx - 1) + "." + Mid(dt, xx + 4)
                Else
                    Exit Do
                End If
            End If
        Loop

        ' Each listed conjunction is matched between dots, regardless of case, and one occurrence
        ' is removed per pass. A hit jumps to NotThisOne to loop again, and the loop ends only
        ' when none remain.
        Do
            xx = InStr(UCase(dt), ".AND.")
            If xx Then
                dt = Left(dt, xx - 1) + "." + Mid(dt, xx + 5)
            Else
                FLD = "AND" : xx = InStr(UCase(dt), "." & FLD & ".") : If xx Then dt = Left(dt, xx - 1) + "." + Mid(dt, xx + 2 + Len(FLD)) : GoTo NotThisOne
                FLD = "OG" : xx = InStr(UCase(dt), "." & FLD & ".") : If xx Then dt = Left(dt, xx - 1) + "." + Mid(dt, xx + 2 + Len(FLD)) : GoTo NotThisOne
                FLD = "EN" : xx = InStr(UCase(dt), "." & FLD & ".") : If xx Then dt = Left(dt, xx - 1) + "." + Mid(dt, xx + 2 + Len(FLD)) : GoTo NotThisOne
                FLD = "ET" : xx = InStr(UCase(dt), "." & FLD & ".") : If xx Then dt = Left(dt, xx - 1) + "." + Mid(dt, xx + 2 + Len(FLD)) : GoTo NotThisOne
                FLD = "JA" : xx = InStr(UCase(dt), "." & FLD & ".") : If xx Then dt = Left(dt, xx - 1) + "." + Mid(dt, xx + 2 + Len(FLD)) : GoTo NotThisOne
                FLD = "UND" : xx = InStr(UCase(dt), "." & FLD & ".") : If xx Then dt = Left(dt, xx - 1) + "." + Mid(dt, xx + 2 + Len(FLD)) : GoTo NotThisOne
                FLD = "Y" : xx = InStr(UCase(dt), "." & FLD & ".") : If xx Then dt = Left(dt, xx - 1) + "." + Mid(dt, xx + 2 + Len(FLD)) : GoTo NotThisOne
                FLD = "OCH" : xx = InStr(UCase(dt), "." & FLD & ".") : If xx Then dt = Left(dt, xx - 1) + "." + Mid(dt, xx + 2 + Len(FLD)) : GoTo NotThisOne

                Exit Do

NotThisOne:

            End If
        Loop

        ' Collapsing repeated dots keeps every part non-empty, so the split below stops only at
        ' the dots appended next.
        Do
            xx = InStr(dt, "..")
            If xx = 0 Then
                Exit Do
            Else
                dt = Left(dt, xx) + Mid(dt, xx + 2)
            End If
        Loop

        ' The two trailing dots close the last part and then leave a dot at the front of dt, which
        ' stops the split loop.
        dt = dt & ".."

        ' A leading dot, such as one left by a leading comma, would make pp = 1 on the first pass
        ' and end the parse with no parts.
        If Left(dt, 1) = "." Then
            dt = Mid(dt, 2)
        End If

        ' At most eleven parts are taken, and partcount is the index at which a leading dot
        ' stopped the loop. For example, '12.JAN.1900..' gives parts 12, JAN and 1900 with
        ' partcount 3. With more than eleven parts the loop ends at 11 and the rest of dt is
        ' ignored.
        ToPos = 100
        For xx = 0 To 10
            pp = InStr(dt, ".")
            If pp = 1 Then
                Exit For
            ElseIf pp Then
                part(xx) = Left$(dt, pp - 1)
                dt = Mid$(dt, pp + 1)
            End If
        Next
        partcount = xx

        ' Only the first part ending in '^' counts, and the '^' is removed from it. ToPos becomes
        ' the index of the next part, so '1900^.1905' gives ToPos 1. The last part is not scanned
        ' for a marker.
        For xx = 0 To partcount - 2
            If Right(part(xx), 1) = "^" Then
                ToPos = xx + 1

                If ToWordIsDash = 0 Then to_midword = 1
                part(xx) = Left$(part(xx), Len(part(xx)) - 1)
                Exit For
            End If
        Next

        ' When a year from 1582 up to DblDateCutoff_ is followed by a fourth word that iVal reads
        ' as 0, the year goes up by one and the word is dropped. For example, 15, APR, 1700, GREG
        ' becomes 15, APR, 1701 when DblDateCutoff_ is above 1700.
        If partcount = 4 And iVal(part(3)) = 0 And iVal(part(2)) >= 1582 And iVal(part(2)) <= DblDateCutoff_ Then
            ' example: 15 APR 1700 Greg.
            part(2) = Val(part(2)) + 1
            part(3) = ""
            partcount = 3
        End If


        ' No parts left after the separators were removed means no date at all.
        If partcount = 0 Then
            GoTo NoDateSpecified
        End If

        ' remove zero parts

        For xx = partcount To 1 Step -1
            ' Walking from the last part down, each part written as one to four zeros is removed
            ' and the later parts move left. So '12 00 1900' becomes 12 and 1900 with partcount 2.
            ' Working backwards means no part still to be checked is moved.
            If part(xx - 1) = "0" Or part(xx - 1) = "00" Or part(xx - 1) = "000" Or part(xx - 1) = "0000" Then
                ' remove empty part
                part(xx - 1) = ""
                For xxx = xx - 1 To partcount - 2
                    part(xxx) = part(xxx + 1)
                Next
                partcount = partcount - 1
            End If
        Next

        ' The parts are checked from the sixth down to the first, so the left shift done by
        ' CollapseParts never moves a part that is still to be checked. A number with extra
        ' characters, where iVal is non-zero but differs from TrimNumber's form, is replaced by
        ' the bare number. A part that is neither a number nor a month name for NumOfMMM is cut
        ' down to its digits and dropped if none remain. Either repair sets UnrecognizedDate.
        If partcount >= 6 Then
            X6 = iVal(part(5))
            If X6 <> 0 And Not CStr(X6) = TrimNumber(part(5)) Then
                UnrecognizedDate = -1
                part(5) = CStr(X6)
            End If
            If X6 = 0 Then
                ' handle missing stuff in the string
                If NumOfMMM(part(5)) = 0 Then
                    UnrecognizedDate = -1
                    StripNonNumbers(part(5))
                    If Len(part(5)) = 0 Then
                        ' CollapseParts reads the module field i as the index to delete, so i has
                        ' to be set just before each call.
                        i = 5
                        CollapseParts()
                    End If
                End If
            End If
        End If
        If partcount >= 5 Then
            X5 = iVal(part(4))
            If X5 <> 0 And Not CStr(X5) = TrimNumber(part(4)) Then
                UnrecognizedDate = -1
                part(4) = CStr(X5)
            End If
            If X5 = 0 Then
                If NumOfMMM(part(4)) = 0 Then
                    UnrecognizedDate = -1
                    StripNonNumbers(part(4))
                    If Len(part(4)) = 0 Then
                        i = 4
                        CollapseParts()
                    End If
                End If
            End If
        End If
        If partcount >= 4 Then
            X4 = iVal(part(3))
            If X4 <> 0 And Not CStr(X4) = TrimNumber(part(3)) Then
                UnrecognizedDate = -1
                part(3) = CStr(X4)
            End If
            If X4 = 0 Then
                If NumOfMMM(part(3)) = 0 Then
                    UnrecognizedDate = -1
                    StripNonNumbers(part(3))
                    If Len(part(3)) = 0 Then
                        i = 3
                        CollapseParts()
                    End If
                End If
            End If
        End If
        If partcount >= 3 Then
            X3 = iVal(part(2))
            If X3 <> 0 And Not CStr(X3) = TrimNumber(part(2)) Then
                UnrecognizedDate = -1
                part(2) = CStr(X3)
            End If
            If X3 = 0 Then
                If NumOfMMM(part(2)) = 0 Then
                    UnrecognizedDate = -1
                    StripNonNumbers(part(2))
                    If Len(part(2)) = 0 Then
                        i = 2
                        CollapseParts()
                    End If
                End If
            End If
        End If
        If partcount >= 2 Then
            x2 = iVal(part(1))
            If x2 <> 0 And Not CStr(x2) = TrimNumber(part(1)) Then
                UnrecognizedDate = -1
                part(1) = CStr(x2)
            End If
            If x2 = 0 Then
                If NumOfMMM(part(1)) = 0 Then
                    UnrecognizedDate = -1
                    StripNonNumbers(part(1))
                    If Len(part(1)) = 0 Then
                        i = 1
                        CollapseParts()
                    End If
                End If
            End If
        End If
        If partcount >= 1 Then
            X1 = iVal(part(0))
            If X1 <> 0 And Not CStr(X1) = TrimNumber(part(0)) Then
                UnrecognizedDate = -1
                part(0) = CStr(X1)
            End If
            If X1 = 0 Then
                If NumOfMMM(part(0)) = 0 Then
                    UnrecognizedDate = -1
                    StripNonNumbers(part(0))
                    If Len(part(0)) = 0 Then
                        i = 0
                        CollapseParts()
                    End If
                End If
            End If
        End If
        ' If every part was thrown away, the text counts as an error rather than as an empty date.
        If partcount = 0 Then
            If ErrorExit(stdt) = 100 Then GoTo L0
            Exit Sub
        End If

        ' A four-character part starting with 0 gets 5 as its first digit, so '0850' becomes
        ' '5850' and passes the over-31 year tests. grlv takes the offset off again.
        For xx = 0 To partcount
            If Len(part(xx)) = 4 And Left(part(xx), 1) = "0" Then
                Mid(part(xx), 1, 1) = "5"
            End If
        Next

        ' Each matching branch starts from all-zero fields and fills only what it recognizes. A
        ' field still at 0 reaches the code as not given.
        dday = 0 : dmonth = 0 : dyear = 0 : dday2 = 0 : dmonth2 = 0 : dyear2 = 0

        ' A single part can be a year, a month name, or text written without spaces. Text longer
        ' than three characters gets one InflateDate attempt; if that inserts spaces, parsing
        ' restarts from L0 with the new idt.
        If partcount = 1 Then '* Just a year

            If Len(idt) > 3 And DoneSomething = 0 Then
                Call InflateDate()
                If SquishDate Then GoTo L0
            End If

            ' When iVal sees a number, the part is read again through OhToZero and Val. XMax runs
            ' after each reading, so anything over 6000 becomes 9999 and is rejected when the code
            ' is built.
            X1 = iVal(part(0))
            Call XMax()
            If X1 > 0 Then X1 = Val(OhToZero(part(0)))
            Call XMax()
            ' A month name on its own gives only dmonth. Any other non-numeric single part is an
            ' error.
            If X1 = 0 Then
                X1 = NumOfMMM(part(0))
                If X1 = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth = X1
                GoTo grlv
            End If

            If X1 < 0 Or X1 > 9999 Then GoTo NoDateSpecified

            ' Every numeric path here stores X1 as the year, however small, so '5' on its own
            ' gives year 5 with or without an era word.
            If X1 <= 12 Then
                If BCFlag_ Then
                    dyear = X1
                ElseIf ADFlag Then
                    dyear = X1
                    GoTo grlv
                End If
            End If

            dyear = X1
            GoTo grlv

        End If

        If partcount = 2 Then   '* Could be a MONTH YEAR or YEAR 1-YEAR 2 or MONTH-MONTH YEAR

            ' Inflation is tried only when the text is longer than eight characters, and
            ' InflateDate changes nothing when the trimmed input contains a space.
            If Len(idt) > 8 And DoneSomething = 0 Then
                Call InflateDate()
                If SquishDate Then GoTo L0
            End If

            X1 = sVal(part(0))
            x2 = sVal(part(1))
            Call XMax()
            If X1 > 0 Then X1 = Val(OhToZero(part(0)))
            If x2 > 0 Then x2 = Val(OhToZero(part(1)))
            Call XMax()

            ' With a marker after the first part, a first value over 31 makes both parts years, so
            ' '1900-1905' gives years 1900 and 1905. With BC text and a first value of 31 or less,
            ' a falling pair such as '30-20' is still read as years. Two month names give a month
            ' range.
            If ToPos = 1 Then

                If X1 > 31 Then
                    dyear = X1 : dyear2 = x2
                    GoTo grlv
                End If

                If BCFlag_ Then
                    ' Check for date range with 3 digit years.
                    If X1 > x2 Then
                        dyear = X1 : dyear2 = x2
                        GoTo grlv
                    End If
                End If

                ' Here both parts must be month names. A numeric first part of 31 or less that is
                ' not a BC year pair falls through to the general rules below.
                If X1 = 0 Then
                    xt = NumOfMMM(part(0))
                    If xt = 0 Then
                        If ErrorExit(stdt) = 100 Then GoTo L0
                        Exit Sub
                    End If
                    dmonth = xt

                    xt = NumOfMMM(part(1))
                    If xt = 0 Then
                        If ErrorExit(stdt) = 100 Then GoTo L0
                        Exit Sub
                    End If
                    dmonth2 = xt
                    GoTo grlv
                End If

            End If

            'If there was no month given or entered goto the "next range" search to avoid 
            'error aborting for missing dates
            If X1 = 0 And x2 = 0 Then
                xt = NumOfMMM(part(0))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth = xt

                xt = NumOfMMM(part(1))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth2 = xt
                GoTo grlv
            End If

            ' When the first part is a month name, the second value decides its role. 'JAN 1900'
            ' gives year 1900 because 1900 is over 31. 'JAN 23' gives day 23, because a value up
            ' to 31 written with one or two digits is read as the day.
            If X1 = 0 Then
                xt = NumOfMMM(part(0))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth = xt
                x2 = sVal(part(1))

                If x2 = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If

                ' the date could be "JAN 1900" or "JAN 23" - assume 4-digit year if x2 > 31
                If x2 > 31 Then
                    dyear = x2
                    GoTo grlv
                End If

                If Len(part(1)) <= 2 Then
                    dday = x2
                    GoTo grlv
                End If

                dyear = x2
                GoTo grlv
            End If

            ' A first value over 31 starts a year range or a year with a month. A month name or a
            ' value of 12 or less in the second part is the month, so '1900 5' gives year 1900 and
            ' month 5.
            If X1 > 31 Then 'Range of years
                dyear = X1
                If x2 = 0 Then
                    xt = NumOfMMM(part(1))
                    If xt = 0 Then
                        If ErrorExit(stdt) = 100 Then GoTo L0
                        Exit Sub
                    End If
                    dmonth = xt
                    GoTo grlv
                End If
                If x2 <= 12 Then
                    dmonth = x2
                    GoTo grlv
                End If
                If X1 > 99 And x2 < 10 Then
                    If Val(Right(X1, 2)) > 90 Then
                        If x2 < Val(Right(X1, 1)) Then
                            '1874-7
                            dyear2 = (Val(Left(X1, Len(CStr(X1)) - 2)) + 1) * 100 + x2
                            GoTo grlv
                        End If
                    End If
                End If
                ' A short end year borrows the leading digits of the first year. For '1874 76',
                ' Left('1874', 2) & '76' gives 1876, so the range is 1874 to 1876.
                If x2 < 100 And x2 > 9 Then
                    x2 = Val(Left(X1, Len(CStr(X1)) - 2) & Right("0" & x2, 2))
                ElseIf x2 < 10 Then
                    x2 = Val(Left(X1, Len(CStr(X1)) - 1) & x2)
                End If
                dyear2 = x2
                GoTo grlv
            End If

            ' A first value over 12, or a number followed by a month name, is a day. '23 JAN'
            ' gives day 23 and the month from NumOfMMM, '13 5' gives day 13 and month 5, and '13
            ' 14' has no valid month and is an error.
            If (X1 > 0 And x2 = 0) Or X1 > 12 Then ' it's a day and a year
                dday = X1
                If x2 = 0 Then
                    xt = NumOfMMM(part(1))
                    If xt = 0 Then
                        If ErrorExit(stdt) = 100 Then GoTo L0
                        Exit Sub
                    End If
                    dmonth = xt
                    GoTo grlv
                End If
                If x2 > 12 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth = x2
                GoTo grlv
            End If

            ' This test comes before the MDY and DMY choice, so a second value over 31 always
            ' makes the pair a month and a year. For example, '3 1968' gives month 3 and year
            ' 1968.
            If X1 <= 12 And x2 > 31 Then
                'Possible way of handling 8/1995 or 4/1968 incomplete dates
                dmonth = X1
                dyear = x2
                GoTo grlv

            ElseIf DateInput_ = INPUT_MDY Then

                ' Under INPUT_MDY the first value is the month and the second is the day, unless
                ' the second is over 31, in which case it is the year.
                dmonth = X1

                If x2 > 31 Then
                    dyear = x2
                    GoTo grlv
                End If
                dday = x2
                GoTo grlv
            End If

            ' The default order is day then month, so '3 7' is day 3, month 7 here, and month 3,
            ' day 7 under INPUT_MDY. A second value over 12 makes it an error.
            dday = X1
            If x2 > 12 Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If
            dmonth = x2
            GoTo grlv

        End If

        ' The loop exists for the LookAtPart01 rewrite, which turns four parts into three and runs
        ' the three-part rules again. Every other path leaves it with GoTo or Exit Do.
        Do

            If partcount = 3 Then   '* Could be any of these:
                '* MONTH YEAR1-YEAR 2
                '* YEAR MONTH-MONTH
                '* DAY MONTH YEAR
                '* MONTH DAY YEAR
                '* MONTH YEAR YEAR2

                X1 = sVal(part(0))
                x2 = sVal(part(1))
                X3 = sVal(part(2))
                Call XMax()
                If X1 > 0 Then X1 = Val(OhToZero(part(0)))
                If x2 > 0 Then x2 = Val(OhToZero(part(1)))
                If X3 > 0 Then X3 = Val(OhToZero(part(2)))
                Call XMax()

                ' A marker after part 0 makes part 0 the start and parts 1 and 2 the end. 'JAN-MAR
                ' 1900' gives start month JAN, then end month MAR with end year 1900 through the
                ' x2 = 0 and X3 > 31 test.
                If ToPos < 100 Then

                    If ToPos = 1 Then

                        If X1 > 31 Then
                            dyear = X1
                        ElseIf X1 > 0 And X1 < 13 Then
                            dmonth = X1
                        ElseIf X1 = 0 Then
                            xt = NumOfMMM(part(0))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth = xt
                        End If

                        ' '1900-1905 JAN' lands here: start year 1900, end year 1905 and end month
                        ' JAN. A third value of 13 to 31 is an error.
                        If x2 > 31 Then
                            dyear2 = x2
                            If X3 = 0 Then
                                xt = NumOfMMM(part(2))
                                If xt = 0 Then
                                    If ErrorExit(stdt) = 100 Then GoTo L0
                                    Exit Sub
                                End If
                                dmonth2 = xt
                                GoTo grlv
                            End If
                            If X3 < 13 Then
                                dmonth2 = X3
                                GoTo grlv
                            End If
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If

                        ' 'JAN-5 1900' gives start month JAN, end month 5 and end year 1900.
                        If x2 > 0 And x2 < 13 And X3 > 31 Then
                            dmonth2 = x2
                            dyear2 = X3
                            GoTo grlv
                        End If

                        If x2 = 0 And X3 > 31 Then
                            xt = NumOfMMM(part(1))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth2 = xt
                            dyear2 = X3
                            GoTo grlv
                        End If

                        If x2 = 0 And X3 < 32 Then
                            xt = NumOfMMM(part(1))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth2 = xt
                            dday2 = X3
                            GoTo grlv
                        End If

                        ' 'JAN-15 FEB' gives start month JAN, end day 15 and end month FEB. A
                        ' shape that fits none of these tests ends at NoDateMatched.
                        If x2 < 32 And X3 = 0 Then
                            xt = NumOfMMM(part(2))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth2 = xt
                            dday2 = x2
                            GoTo grlv
                        Else
                            GoTo NoDateMatched
                        End If

                    Else

                        ' Here the marker sits after part 1 or later, so parts 0 and 1 belong to
                        ' the first date. Shapes that fit none of the tests below end at
                        ' NoDateMatched.
                        If X1 > 31 And x2 > 0 And x2 < 13 And X3 > 31 Then 'Year1-Year2
                            dyear = X1
                            If x2 < 32 And x2 > 0 Then
                                dmonth = x2
                            ElseIf x2 = 0 Then
                                xt = NumOfMMM(part(1))
                                If xt = 0 Then
                                    If ErrorExit(stdt) = 100 Then GoTo L0
                                    Exit Sub
                                End If
                                dmonth = xt
                            End If
                            If X3 > 32 Then
                                dyear2 = X3
                                GoTo grlv
                            End If
                            If X3 < 32 And X3 > 0 Then
                                dmonth2 = x2
                                GoTo grlv
                            End If
                            xt = NumOfMMM(part(2))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If

                            dmonth2 = xt
                            GoTo grlv
                        End If

                        ' '5 1900-1905' gives month 5 with years 1900 to 1905.
                        If X1 < 32 And X1 > 0 And x2 > 31 And X3 > 31 Then
                            dmonth = X1
                            If x2 > 31 Then dyear = x2 : dyear2 = X3
                            GoTo grlv
                        End If

                        ' '12 JAN-FEB' gives day 12, month JAN and end month FEB.
                        If X1 > 0 And X1 < 32 And x2 = 0 And X3 = 0 Then
                            dday = X1
                            xt = NumOfMMM(part(1))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth = xt
                            xt = NumOfMMM(part(2))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth2 = xt
                            GoTo grlv
                        End If

                        If X1 = 0 And x2 > 31 And X3 > 31 Then
                            '* Check for "JAN 1904-1905", but "TO"
                            xt = NumOfMMM(part(0))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth = xt
                            dyear = x2
                            dyear2 = X3
                            GoTo grlv
                        End If

                        ' dd/mm/yyyy, dd.mm.yyyy, dd-mm-yyyy
                        If DateInput_ = INPUT_DMY Then
                            ' Three plain numbers reach these tests only when a marker follows
                            ' part 1, as in '4 12-1834', which gives day 4, month 12, year 1834
                            ' under INPUT_DMY. Fully numeric dates without a marker are handed to
                            ' SetDMY further down.
                            If X1 > 0 And X1 < 32 And x2 > 0 And x2 < 13 And X3 > 32 Then
                                dday = X1
                                dmonth = x2
                                dyear = X3
                                GoTo grlv
                            End If
                        End If

                        ' mm/dd/yyyy, mm.dd.yyyy, mm-dd-yyyy
                        If DateInput_ = INPUT_MDY Then
                            If X1 > 0 And X1 < 13 And x2 > 0 And x2 < 32 And X3 > 32 Then
                                dday = x2
                                dmonth = X1
                                dyear = X3
                                GoTo grlv
                            End If
                            If X1 > 0 And X1 < 32 And x2 > 0 And x2 < 13 And X3 > 32 Then
                                dday = X1
                                dmonth = x2
                                dyear = X3
                                GoTo grlv
                            End If
                        End If

' Reached straight from the ToPos = 1 branch, and when every test of the later-marker branch
' fails.
NoDateMatched:

                        If ErrorExit(stdt) = 100 Then GoTo L0
                        Exit Sub

                    End If

                Else

                    ' With no range marker, the shapes are tried in a fixed order and the first
                    ' fit wins. SetDMY gets the three parts whenever they may form one full date,
                    ' and a -1 from it ends at AnotherError. '12 JAN 1900', read as 12, 0, 1900,
                    ' fails every test before the X1 < 32, x2 = 0 case further down.
                    If X1 > 31 And x2 > 0 And x2 < 13 And X3 > 0 And X3 < 32 Then ' dd mm
                        If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
                        GoTo grlv
                    End If

                    ' '1900 1905 JAN' gives years 1900 to 1905, and the month name is stored with
                    ' the end year.
                    If X1 > 31 And x2 > 31 And X3 = 0 Then
                        dyear = X1
                        dyear2 = x2
                        xt = NumOfMMM(part(2))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth2 = xt
                        GoTo grlv
                    End If

                    ' '1900 JAN 1905' also ties the month name to the end year.
                    If X1 > 31 And x2 = 0 And X3 > 31 Then
                        dyear = X1
                        dyear2 = X3
                        xt = NumOfMMM(part(1))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth2 = xt
                        GoTo grlv
                    End If

                    ' '1900 1905 6' gives years 1900 to 1905 with end month 6.
                    If X1 > 31 And x2 > 31 And X3 <= 12 Then
                        dyear = X1
                        dyear2 = x2
                        dmonth2 = X3
                        GoTo grlv
                    End If


                    '4-5-September or 3-7-2003)
                    If X1 > 31 And x2 = 0 And X3 > 0 And X3 < 32 Then
                        If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
                        GoTo grlv
                    End If

                    If X1 > 31 And x2 > 0 And x2 < 32 And X3 = 0 Then
                        If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
                        GoTo grlv
                    End If

                    If X1 > 31 And x2 = 0 And X3 > 31 Then
                        dyear = X1
                        xt = NumOfMMM(part(1))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth = xt
                        dyear2 = X3
                        GoTo grlv
                    End If

                    If X1 > 31 And x2 > 0 And x2 < 13 And X3 > 31 Then
                        dyear = X1
                        dmonth = x2
                        dyear2 = X3
                        GoTo grlv
                    End If

                    ' 'JAN FEB 1900' gives two months, and the year is stored only with the second
                    ' one.
                    If X1 = 0 And x2 = 0 And X3 > 31 Then
                        xt = NumOfMMM(part(0))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth = xt
                        xt = NumOfMMM(part(1))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth2 = xt
                        dyear2 = X3
                        GoTo grlv
                    End If

                    ' Matches a month name, a year, and that year's last two digits plus one, as
                    ' in 'FEB 1694 95'. A month up to 3 moves the year to 1695. A later month
                    ' falls through to the next test, which keeps 1694 to 95.
                    If X1 = 0 And x2 > 31 And X3 = iVal(Right(x2, 2)) + 1 Then
                        xt = NumOfMMM(part(0))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth = xt
                        If dmonth <= 3 Then dyear = x2 + 1 : GoTo grlv

                    End If

                    If X1 = 0 And x2 > 31 And X3 > 31 Then
                        xt = NumOfMMM(part(0))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth = xt
                        dyear = x2
                        dyear2 = X3
                        GoTo grlv
                    End If


                    ' JAN 1904-1905
                    If X1 > 0 And X1 <= 12 And x2 > 32 And X3 > 32 Then
                        ' With a month number first, a short end year is widened from the start
                        ' year. '5 1874 76' gives month 5 and years 1874 to 1876.
                        dmonth = X1
                        dyear = x2
                        If x2 > 99 And X3 < 10 Then
                            If Val(Right(x2, 2)) > 90 Then
                                '1874-7
                                If X3 < Val(Right(x2, 1)) Then
                                    dyear2 = (Val(Left(x2, Len(CStr(x2)) - 2)) + 1) * 100 + X3
                                    GoTo grlv
                                End If
                            End If
                        End If
                        If X3 < 100 And X3 > 9 Then
                            X3 = Val(Left(x2, Len(CStr(x2)) - 2) & Right("0" & X3, 2))
                        ElseIf X3 < 10 Then
                            X3 = Val(Left(x2, Len(CStr(x2)) - 1) & X3)
                        End If
                        dyear2 = X3
                        GoTo grlv
                    End If

                    If X1 = 0 And x2 > 0 And x2 < 32 And X3 > 31 Then
                        If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
                        GoTo grlv
                    End If

                    If X1 > 0 And X1 < 32 And x2 = 0 And X3 > 0 Then
                        If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
                        GoTo grlv
                    End If

                    ' '12 1900 JAN' gives day 12, year 1900 and month JAN.
                    If X1 > 0 And X1 < 32 And x2 > 31 And X3 = 0 Then
                        dday = X1
                        dyear = x2
                        xt = NumOfMMM(part(2))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth = xt
                        GoTo grlv
                    End If

                    ' Three numbers with the year last, such as '3 7 2003', are passed to SetDMY
                    ' in the order written, in this test and the next.
                    If X1 > 0 And X1 < 13 And x2 > 0 And x2 < 32 And X3 > 31 Then
                        If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
                        GoTo grlv
                    End If

                    If X1 > 0 And X1 < 32 And x2 > 0 And x2 < 13 And X3 > 31 Then
                        If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
                        GoTo grlv
                    End If

                    ' '12 JAN FEB' gives day 12, month JAN and end month FEB, with no year.
                    If X1 > 0 And X1 < 32 And x2 = 0 And X3 = 0 Then
                        dday = X1
                        xt = NumOfMMM(part(1))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth = xt
                        xt = NumOfMMM(part(2))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth2 = xt
                        GoTo grlv
                    End If

                End If

            End If

            If partcount = 4 Then '* Could be any of these:
                '* DAY MONTH DAY MONTH
                '* DAY MONTH YEAR-YEAR
                '* MONTH DAY MONTH DAY
                '* MONTH DAY YEAR
                '* JAN 1976-8
                '* 1976-8 JAN
                '* DD-MM - 19640531

                X1 = sVal(part(0))
                x2 = sVal(part(1))
                X3 = sVal(part(2))
                X4 = sVal(part(3))
                Call XMax()
                If X1 > 0 Then X1 = Val(OhToZero(part(0)))
                If x2 > 0 Then x2 = Val(OhToZero(part(1)))
                If X3 > 0 Then X3 = Val(OhToZero(part(2)))
                If X4 > 0 Then X4 = Val(OhToZero(part(3)))
                Call XMax()

                ' With a marker after part 0, part 0 alone is the start and SetDMY reads parts 1
                ' to 3 as the end date. '12-15 SEP 1940' gives start day 12 and end date 15 SEP
                ' 1940.
                If ToPos < 100 Then

                    If ToPos = 1 Then

                        If X1 > 0 And X1 <= 31 And x2 > 0 And x2 < 32 And X3 = 0 And X4 > 31 Then
                            dday = X1

                            If SetDMY(dday2, dmonth2, dyear2, part(1), part(2), part(3)) = -1 Then GoTo AnotherError
                            GoTo grlv

                        ElseIf X1 = 0 And x2 > 0 And x2 < 32 And X3 = 0 And X4 > 31 Then

                            xt = NumOfMMM(part(0))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth = xt

                            If SetDMY(dday2, dmonth2, dyear2, part(1), part(2), part(3)) = -1 Then GoTo AnotherError
                            GoTo grlv

                        ElseIf X1 > 31 And x2 > 0 And x2 < 32 And X3 = 0 And X4 > 31 Then
                            dyear = X1
                            If SetDMY(dday2, dmonth2, dyear2, part(1), part(2), part(3)) = -1 Then GoTo AnotherError
                            GoTo grlv

                            ' dd/mm/yyyy, dd.mm.yyyy, dd-mm-yyyy
                        ElseIf DateInput_ = INPUT_DMY Then

                            ' Under INPUT_DMY, a start year followed by day, month and year is the
                            ' only shape accepted here; anything else goes to LookAtPart01.
                            If X1 > 31 And x2 > 0 And x2 < 32 And X3 > 0 And X3 < 13 And X4 > 31 Then
                                dyear = X1

                                If SetDMY(dday2, dmonth2, dyear2, part(1), part(2), part(3)) = -1 Then GoTo AnotherError
                                GoTo grlv
                            Else
                                GoTo LookAtPart01
                            End If

                            ' mm/dd/yyyy, mm.dd.yyyy, mm-dd-yyyy
                        ElseIf X1 > 31 And x2 > 0 And x2 < 13 And X3 > 0 And X3 < 32 And X4 > 31 Then
                            dyear = X1
                            If SetDMY(dday2, dmonth2, dyear2, part(1), part(2), part(3)) = -1 Then GoTo AnotherError
                            GoTo grlv
                        Else
                            GoTo LookAtPart01
                        End If
                    End If

                    ' With the marker after part 1, parts 0 and 1 form the start. '28 AUG-5 SEP'
                    ' gives day 28 of AUG, then day 5 of SEP.
                    If ToPos = 2 Then

                        If X1 > 0 And X1 < 32 And x2 = 0 And X3 > 0 And X3 < 32 And X4 = 0 Then
                            '* Check for "4-6 JAN"
                            dday = X1
                            xt = NumOfMMM(part(1))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth = xt
                            dday2 = X3
                            xt = NumOfMMM(part(3))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth2 = xt
                            GoTo grlv

                        ElseIf X1 > 0 And X1 < 32 And x2 = 0 And X3 = 0 And X4 > 31 Then

                            '* Need to check for: 28 August 1990-1992 (28-AUG-90-AUG 92)
                            dday = X1
                            xt = NumOfMMM(part(1))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth = xt
                            '* This can also be: 1976-8 JAN.
                            xt = NumOfMMM(part(2))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth2 = xt
                            dyear2 = X4
                            GoTo grlv

                        ElseIf X1 = 0 And x2 > 31 And X3 = 0 And X4 > 31 Then '*1976-8 JAN

                            '* Need to check for: 90-92 AUG
                            xt = NumOfMMM(part(0))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth = xt
                            dyear = x2
                            xt = NumOfMMM(part(2))
                            If xt = 0 Then
                                If ErrorExit(stdt) = 100 Then GoTo L0
                                Exit Sub
                            End If
                            dmonth2 = xt
                            dyear2 = X4
                            GoTo grlv

                        Else
                            GoTo LookAtPart01

                        End If


                    End If

                    ' Markers after part 2: parts 0 to 2 form the first date and the last part is
                    ' only the end year. '12 JAN 1900 to 1905' gives 12 JAN 1900 with end year
                    ' 1905 and, through to_midword, qualifier character 'M'.
                    If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
                    dyear2 = X4 ' Set 2nd Year
                    GoTo grlv

                End If

            Else

                GoTo not4

            End If

' For 'SEP 13 1694/95' the parts are SEP, 13, 1694 and 95, and 95 equals 94 + 1. So part(2)
' becomes 1695, partcount drops to 3 and the loop runs the three-part rules again, which read 13
' SEP 1695. part(3) keeps its text but now lies beyond partcount.
LookAtPart01:

            If X1 = 0 And x2 > 0 And X3 > 0 And X4 = iVal(Right(X3, 2)) + 1 Then

                'SEP 13-14
                part(2) = Val(part(2)) + 1
                partcount = 3

            Else

                Exit Do

            End If

        Loop

        ' Four parts with no usable marker are matched from here on. The first test takes a month
        ' name, a day, a start year and an end year, as in 'SEP 12 1940 1941'.
        If X1 = 0 And x2 > 0 And x2 < 32 And X3 > 0 And X4 > 31 Then ' End of range, year only
            dyear2 = X4
            If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
            GoTo grlv
        End If

        ' '10 FEB 1694/5' lands here with day 10, month FEB, year 1694 and end year 5. The
        ' double-year rule in grlv then turns this into 1695 when 1694 is below DblDateCutoff_.
        If X1 > 0 And X1 < 32 And x2 = 0 And X3 > 31 And X4 > 0 Then 'day year-day month
            If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
            dyear2 = X4
            GoTo grlv
        End If

        If X1 > 0 And X1 < 32 And x2 > 0 And x2 < 13 And X3 > 31 And X4 > 0 Then
            If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
            dyear2 = X4
            GoTo grlv
        End If

        ' '12 JAN FEB 1900' gives day 12, month JAN, end month FEB and end year 1900.
        If X1 > 0 And X1 < 32 And x2 = 0 And X3 = 0 And X4 > 31 Then
            dday = X1
            xt = NumOfMMM(part(1))
            If xt = 0 Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If
            dmonth = xt
            xt = NumOfMMM(part(2))
            If xt = 0 Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If
            dmonth2 = xt
            dyear2 = X4
            GoTo grlv
        End If

        If X1 > 0 And X1 < 32 And x2 = 0 And X3 > 0 And X3 < 32 And X4 = 0 Then
            dday = X1
            '* This can also be: 15 DEC 4 JAN - and we need to check either
            '* the month, or X2 to rule it out, probably X2 since it's a "three part number".
            xt = NumOfMMM(part(1))
            If xt = 0 Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If
            dmonth = xt
            dday2 = X3
            xt = NumOfMMM(part(3))
            If xt = 0 Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If
            dmonth2 = xt
            GoTo grlv

        End If

        ' 'JAN 1900 FEB 1901' gives month JAN of 1900, then month FEB of 1901.
        If X1 = 0 And x2 > 0 And X3 = 0 And X4 > 31 Then
            xt = NumOfMMM(part(0))
            If xt = 0 Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If
            dmonth = xt
            dyear = x2
            xt = NumOfMMM(part(2))
            If xt = 0 Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If
            dmonth2 = xt
            dyear2 = X4
            GoTo grlv
        End If

        If X1 <= 31 And x2 <= 31 And X3 = 0 And X4 > 31 Then 'September 12-15-1940
            dday2 = x2
            If SetDMY(dday, dmonth, dyear, part(0), part(2), part(3)) = -1 Then GoTo AnotherError
            GoTo grlv
        End If

        ' '1989 DEC-1990 MAR' arrives with ToPos 2. It fails the ToPos = 2 shapes and the
        ' LookAtPart01 test, and is matched here.
        If X1 > 31 And x2 = 0 And X3 > 31 And X4 = 0 Then 'Date range beginning and ending changes, e.g. DEC 1989-MAR 1990
            dyear = X1
            xt = NumOfMMM(part(1))
            If xt = 0 Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If
            dmonth = xt
            dyear2 = X3
            xt = NumOfMMM(part(3))
            If xt = 0 Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If
            dmonth2 = xt
            GoTo grlv
        End If

        ' Four numbers read as year, month, year, month, as in '1900 5 1901 6'.
        If X1 > 31 And x2 <= 12 And X3 > 31 And X4 <= 12 Then
            dyear = X1
            dmonth = x2
            dyear2 = X3
            dmonth2 = X4
            GoTo grlv
        End If


        If X1 > 31 And x2 > 31 And X3 = 0 And X4 <= 31 Then 'JUN 1956-2 NOV
            dyear = X1
            If SetDMY(dday2, dmonth2, dyear2, part(1), part(2), part(3)) = -1 Then GoTo AnotherError
            GoTo grlv
        End If

        If X1 > 31 And x2 > 0 And x2 < 32 And X3 = 0 And X4 > 31 Then
            dyear = X1
            If SetDMY(dday2, dmonth2, dyear2, part(1), part(2), part(3)) = -1 Then GoTo AnotherError
            GoTo grlv
        End If

        ' '1900 1905 6 15' gives years 1900 and 1905 with month 6 and day 15 on the first date.
        If X1 > 31 And x2 > 31 And X3 <= 12 And X4 <= 31 Then
            dyear = X1
            dyear2 = x2
            dmonth = X3
            dday = X4
            GoTo grlv
        End If

        If X1 > 0 And X1 < 13 And x2 > 0 And x2 < 32 And X3 > 31 And X4 > 0 Then
            '* If we get 2-19-1970-20 or (3-2-1943-12) last day read should be year 1
            dyear2 = X4
            If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then GoTo AnotherError
            GoTo grlv

        End If

        ' '5 1900 6 1901' gives month 5 of 1900, then month 6 of 1901.
        If X1 <= 12 And x2 > 31 And X3 <= 12 And X4 > 31 Then
            dmonth = X1
            dyear = x2
            dmonth2 = X3
            dyear2 = X4
            GoTo grlv
        End If

        ' Under INPUT_DMY only the day-before-month end date is tried, and a failure skips the
        ' month-before-day variant below.
        If DateInput_ = INPUT_DMY Then
            If X1 > 31 And x2 > 0 And x2 < 32 And X3 > 0 And X3 < 13 And X4 > 31 Then
                '17.07.1999-2002
                dyear = X1
                If SetDMY(dday2, dmonth2, dyear2, part(1), part(2), part(3)) = -1 Then GoTo AnotherError
                GoTo grlv
            Else
                GoTo LookAtPart02
            End If
        End If

        If X1 > 31 And x2 > 0 And x2 < 13 And X3 > 0 And X3 < 32 And X4 > 31 Then
            dyear = X1
            If SetDMY(dday2, dmonth2, dyear2, part(1), part(2), part(3)) = -1 Then GoTo AnotherError
            GoTo grlv
        End If

LookAtPart02:

        If X1 > 31 And x2 = 0 And X3 = 0 And X4 > 0 And X4 < 32 Then
            ' 1992-AUG-03
            dyear2 = X1
            xt = NumOfMMM(part(1))
            If xt = 0 Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If
            dmonth = xt
            xt = NumOfMMM(part(2))
            If xt = 0 Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If
            dmonth2 = xt
            dday2 = X4
            GoTo grlv
        End If

        ' Four parts that fit no shape are an error.
        If ErrorExit(stdt) = 100 Then GoTo L0
        Exit Sub

not4:

        If partcount = 5 Then '* Could be any of these:
            '* DAY MONTH YEAR-MONTH YEAR
            '* DAY MONTH YEAR-DAY MONTH
            '* MONTH DAY YEAR-MONTH YEAR
            '* MONTH DAY YEAR-DAY MONTH
            '* DAY MONTH YEAR-MONTH DAY

            X1 = sVal(part(0))
            x2 = sVal(part(1))
            X3 = sVal(part(2))
            X4 = sVal(part(3))
            X5 = sVal(part(4))
            Call XMax()
            If X1 > 0 Then X1 = Val(OhToZero(part(0)))
            If x2 > 0 Then x2 = Val(OhToZero(part(1)))
            If X3 > 0 Then X3 = Val(OhToZero(part(2)))
            If X4 > 0 Then X4 = Val(OhToZero(part(3)))
            If X5 > 0 Then X5 = Val(OhToZero(part(4)))
            Call XMax()

            ' With a marker after part 1, parts 0 and 1 are the start and SetDMY reads parts 2 to
            ' 4 as the end. '28 AUG-5 SEP 1900' splits into 28, AUG, 5, SEP, 1900 and matches the
            ' first test. A SetDMY failure goes through ErrorExit here instead of AnotherError.
            If ToPos < 100 Then

                If ToPos = 2 Then
                    If X1 > 0 And X1 < 32 And x2 = 0 And X3 > 0 And X3 < 32 And X4 = 0 And X5 > 31 Then
                        dday = X1
                        xt = NumOfMMM(part(1))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth = xt
                        If SetDMY(dday2, dmonth2, dyear2, part(2), part(3), part(4)) = -1 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        GoTo grlv

                    ElseIf X1 = 0 And x2 > 31 And X3 > 0 And X3 < 32 And X4 = 0 And X5 > 31 Then
                        xt = NumOfMMM(part(0))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth = xt
                        dyear = x2
                        If SetDMY(dday2, dmonth2, dyear2, part(2), part(3), part(4)) = -1 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        GoTo grlv

                    ElseIf X1 > 0 And X1 < 13 And x2 > 31 And X3 > 0 And X3 < 32 And X4 > 0 And X4 < 13 And X5 > 31 Then
                        dmonth = X1
                        dyear = x2
                        If SetDMY(dday2, dmonth2, dyear2, part(2), part(3), part(4)) = -1 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        GoTo grlv

                    ElseIf X1 = 0 And x2 > 0 And x2 < 32 And X3 > 0 And X3 < 32 And X4 > 0 And X4 < 13 And X5 > 31 Then
                        xt = NumOfMMM(part(0))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth = xt
                        dday = x2
                        If SetDMY(dday2, dmonth2, dyear2, part(2), part(3), part(4)) = -1 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        GoTo grlv

                    ElseIf X1 = 0 And x2 > 0 And x2 < 32 And X3 > 0 And X3 < 32 And X4 = 0 And X5 > 31 Then
                        '* 10 MARCH- 10 NOVEMBER 1766
                        xt = NumOfMMM(part(0))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth = xt
                        dday = x2
                        If SetDMY(dday2, dmonth2, dyear2, part(2), part(3), part(4)) = -1 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        GoTo grlv

                    ElseIf x2 = 0 And X1 > 0 And X1 < 32 And X4 > 0 And X4 < 32 And X3 = 0 And X5 > 31 Then
                        dday = X1
                        xt = NumOfMMM(part(1))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth = xt
                        If SetDMY(dday2, dmonth2, dyear2, part(2), part(3), part(4)) = -1 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        GoTo grlv

                    End If

                Else

                    If X1 > 0 And X1 < 32 And x2 = 0 And X3 > 31 And X4 = 0 And X5 > 31 Then
                        '* Check for 3TO5 FEB 1998-2000
                        If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        xt = NumOfMMM(part(3))
                        If xt = 0 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth2 = xt
                        dyear2 = X5
                        GoTo grlv
                    End If

                    If X1 > 0 And X1 < 32 And x2 = 0 And X3 > 31 And X4 > 0 And X4 < 13 And X5 > 31 Then
                        If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                            If ErrorExit(stdt) = 100 Then GoTo L0
                            Exit Sub
                        End If
                        dmonth2 = X4
                        dyear2 = X5
                        GoTo grlv
                    End If

                End If

            End If

            ' Without a marker, or when the marker shapes fail, five parts are tried as a full
            ' date plus an end year and month, or as a year-led start followed by a full end date.
            If X1 > 0 And X1 < 32 And x2 > 0 And x2 < 32 And X3 = 0 And X4 > 31 And X5 > 0 Then ' day-day year month year
                dday = X1
                If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dyear2 = X4
                xt = NumOfMMM(part(4))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth2 = xt
                GoTo grlv
            End If

            If X1 > 31 And x2 = 0 And X3 <= 31 And X4 > 31 And X5 = 0 Then
                If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dyear2 = X4
                xt = NumOfMMM(part(4))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth2 = xt
                GoTo grlv
            End If

            If X1 > 31 And x2 = 0 And X3 > 31 And X4 = 0 And X5 <= 31 Then ' year-month year-day
                dyear = X1
                xt = NumOfMMM(part(1))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth = xt
                If SetDMY(dday2, dmonth2, dyear2, part(2), part(3), part(4)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                GoTo grlv
            End If

            ' '1900 6 15 1901 7' gives 15 June 1900 as the start, then month 7 of 1901.
            If X1 > 31 And x2 <= 12 And X3 <= 31 And X4 > 31 And X5 <= 12 Then
                dyear = X1
                dmonth = x2
                dday = X3
                dyear2 = X4
                dmonth2 = X5
                GoTo grlv
            End If

            ' '1900 6 1901 7 15' gives month 6 of 1900, then 15 July 1901.
            If X1 > 31 And x2 <= 12 And X3 > 31 And X4 <= 12 And X5 <= 31 Then
                dyear = X1
                dmonth = x2
                dyear2 = X3
                dmonth2 = X4
                dday2 = X5
                GoTo grlv
            End If

            If X1 > 31 And x2 = 0 And X3 > 0 And X3 < 32 And X4 > 31 And X5 = 0 Then
                If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dyear2 = X4
                xt = NumOfMMM(part(4))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth2 = xt
            End If

            If X1 = 0 And x2 > 0 And x2 < 32 And X3 > 31 And X4 = 0 And X5 > 31 Then
                If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                xt = NumOfMMM(part(3))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth2 = xt
                dyear2 = X5
                GoTo grlv
            End If

            If X1 > 31 And x2 = 0 And X3 > 0 And X3 < 32 And X4 = 0 And X5 > 31 Then
                If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                xt = NumOfMMM(part(3))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth2 = xt
                dyear2 = X5
                GoTo grlv
            End If


            If X1 > 0 And X1 < 32 And x2 = 0 And X3 > 31 And X4 = 0 And X5 > 31 Then
                If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                xt = NumOfMMM(part(3))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth2 = xt
                dyear2 = X5
                GoTo grlv
            End If


            If X1 > 0 And X1 < 32 And x2 = 0 And X3 > 0 And X3 < 32 And X4 = 0 And X5 > 31 Then
                '* 10 and 12 JUNE 1820-1
                dday = X1
                xt = NumOfMMM(part(1))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth = xt
                dday2 = X3
                xt = NumOfMMM(part(3))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth2 = xt
                dyear2 = X5
                GoTo grlv
            End If

            If x2 = 0 Or X1 = 0 Or X3 = 0 Or X5 = 0 Or X4 = 0 Then
                ' a date with a zero part, such as "04-12-1834-1-12-1835", is handled below
            Else

                ' Every one of the five values is a number here. Under INPUT_DMY the day-first
                ' reading is tried before the month-first one, and a failure skips the general
                ' tests. '4 12 1834 1 1835' gives day 4, month 12, year 1834, then month 1 of
                ' 1835.
                If DateInput_ = INPUT_DMY Then
                    ' d - m - 1 - y - m - 1 - y
                    If X1 > 0 And X1 < 32 And x2 > 0 And x2 < 13 And X3 > 31 And X4 > 0 And X4 < 13 And X5 > 31 Then
                        dday = X1
                        dmonth = x2
                        dyear = X3
                        dmonth2 = X4
                        dyear2 = X5
                        GoTo grlv
                    End If

                    ' m - 1 - y - m - 1 - y
                    If X1 > 0 And X1 < 13 And x2 > 0 And x2 < 32 And X3 > 31 And X4 > 0 And X4 < 13 And X5 > 31 Then
                        dmonth = X1
                        dday = x2
                        dyear = X3
                        dmonth2 = X4
                        dyear2 = X5
                        GoTo grlv
                    Else
                        GoTo skk
                    End If
                End If

                If X1 > 0 And X1 < 13 And x2 > 0 And x2 < 32 And X3 > 31 And X4 > 0 And X4 < 13 And X5 > 31 Then
                    dmonth = X1
                    dday = x2
                    dyear = X3
                    dmonth2 = X4
                    dyear2 = X5
                    GoTo grlv
                End If

                If X1 > 0 And X1 < 32 And x2 > 0 And x2 < 13 And X3 > 31 And X4 > 0 And X4 < 13 And X5 > 31 Then
                    dday = X1
                    dmonth = x2
                    dyear = X3
                    dmonth2 = X4
                    dyear2 = X5
                    GoTo grlv
                End If

            End If
skk:

            ' A month name with its year, then an end date for SetDMY, as in 'JAN 1900 FEB 5
            ' 1901'.
            If X1 = 0 And x2 <> 0 And X3 = 0 And X4 <> 0 And X5 <> 0 Then

                xt = NumOfMMM(part(0))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth = xt
                dyear = x2

                If SetDMY(dday2, dmonth2, dyear2, part(2), part(3), part(4)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                Else
                    GoTo grlv
                End If

            End If

            ' The same shape with the end day before its month name, as in 'JAN 1900 5 FEB 1901'.
            If X1 = 0 And x2 <> 0 And X3 <> 0 And X4 = 0 And X5 <> 0 Then

                xt = NumOfMMM(part(0))
                If xt = 0 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                dmonth = xt
                dyear = x2

                If SetDMY(dday2, dmonth2, dyear2, part(2), part(3), part(4)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                Else
                    GoTo grlv
                End If

            End If

            ' Five parts that still contain a non-numeric part go to the six-part check. That
            ' check does not apply to five parts, so they end in the error path.
            If x2 = 0 Or X1 = 0 Or X3 = 0 Or X5 = 0 Or X4 = 0 Then GoTo IAmHere

            If DateInput_ = INPUT_DMY Then

                ' d - m - 1 - y - m - 1 - y
                If X1 > 0 And X1 < 13 And x2 > 31 And X3 > 0 And X3 < 32 And X4 > 0 And X4 < 13 And X5 > 31 Then
                    ' 1-23-1955 or 12 July 1955
                    dday2 = X3
                    dmonth = X1
                    dyear = x2
                    dmonth2 = X4
                    dyear2 = X5
                    GoTo grlv
                End If

                ' d - m - 1 - y - m - d - y
                If X1 > 0 And X1 < 13 And x2 > 31 And X3 > 0 And X3 < 13 And X4 > 0 And X4 < 32 And X5 > 31 Then
                    ' 1-23-1955 or 23 July 1955' or 23-1-1955
                    dmonth = X1
                    dday2 = X4
                    dyear = x2
                    dmonth2 = X3
                    dyear2 = X5
                    GoTo grlv
                Else
                    GoTo IAmHere
                End If
            End If

            ' m - 1 - y - m - 1 - y
            If X1 > 0 And X1 < 13 And x2 > 31 And X3 > 0 And X3 < 13 And X4 > 0 And X4 < 32 And X5 > 31 Then
                ' 1-23-1955 or 23 July 1955' or 23-1-1955
                dmonth = X1
                dday2 = X4
                dyear = x2
                dmonth2 = X3
                dyear2 = X5
                GoTo grlv
            End If

            ' m - d - 1 - y - m - 1 - y
            If X1 > 0 And X1 < 13 And x2 > 31 And X3 > 0 And X3 < 32 And X4 > 0 And X4 < 13 And X5 > 31 Then
                '1-23-1955 or 12 July 1955 23-1-1955
                dday2 = X3
                dmonth = X1
                dyear = x2
                dmonth2 = X4
                dyear2 = X5
                GoTo grlv
            End If

        End If

IAmHere:

        ' Six parts hold two full dates. Mixed shapes of numbers and month names go to SetDMY one
        ' half at a time. Six numbers follow the input-order setting, and impossible day or month
        ' positions end at skipit.
        If partcount = 6 Then

            X1 = sVal(part(0))
            x2 = sVal(part(1))
            X3 = sVal(part(2))
            X4 = sVal(part(3))
            X5 = sVal(part(4))
            X6 = sVal(part(5))

            Call XMax()

            If X1 > 0 Then X1 = Val(OhToZero(part(0)))
            If x2 > 0 Then x2 = Val(OhToZero(part(1)))
            If X3 > 0 Then X3 = Val(OhToZero(part(2)))
            If X4 > 0 Then X4 = Val(OhToZero(part(3)))
            If X5 > 0 Then X5 = Val(OhToZero(part(4)))
            If X6 > 0 Then X6 = Val(OhToZero(part(5)))

            Call XMax()

            ' '1900 JAN 12 1901 FEB 5' matches here, and each half is read by SetDMY.
            If X1 > 31 And x2 = 0 And X3 > 0 And X3 < 32 And X4 > 31 And X5 = 0 And X6 > 0 And X6 < 32 Then 'return d-m-y-d-m-y
                If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                If SetDMY(dday2, dmonth2, dyear2, part(3), part(4), part(5)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                Else
                    GoTo grlv
                End If
            End If

            ' Two-part year range
            If X1 > 31 And x2 > 0 And X3 > 0 And X3 < 32 And X4 > 31 And X5 > 0 And X6 > 0 And X6 < 32 Then 'return y-d-y-d-y
                ' '1900 6 12 1901 7 5' is read as year, month, day twice.
                dyear = X1
                dyear2 = X4
                dmonth = x2
                dmonth2 = X5
                dday = X3
                dday2 = X6
                GoTo grlv
            End If

            If X1 = 0 And x2 > 0 And x2 < 32 And X3 > 31 And X4 = 0 And X5 > 0 And X5 < 32 And X6 > 32 Then '2-19-1970-20
                If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                If SetDMY(dday2, dmonth2, dyear2, part(3), part(4), part(5)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                Else
                    GoTo grlv
                End If
            End If

            If X1 > 0 And X1 < 32 And x2 = 0 And X3 > 31 And X4 > 0 And X4 < 32 And X5 = 0 And X6 > 32 Then
                '** this checks for date range 4 - 7 DEC 1991 - 1992
                'or 4-7 JUNE 1989-FEB 12 1800
                If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                If SetDMY(dday2, dmonth2, dyear2, part(3), part(4), part(5)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                Else
                    GoTo grlv
                End If

            End If

            If X1 > 0 And X1 < 32 And x2 = 0 And X3 > 31 And X4 > 0 And X4 < 32 And X5 > 0 And X5 < 13 And X6 > 32 Then
                'Check for date range, e.g. 9-SEPT 2012-3

                If SetDMY(dday, dmonth, dyear, part(0), part(1), part(2)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                End If
                If SetDMY(dday2, dmonth2, dyear2, part(3), part(4), part(5)) = -1 Then
                    If ErrorExit(stdt) = 100 Then GoTo L0
                    Exit Sub
                Else
                    GoTo grlv
                End If
            End If

            ' '4 12 1834 5 1 1835' is read as day, month, year twice under INPUT_DMY. Otherwise it
            ' is read as month, day, year twice.
            If x2 = 0 Or X1 = 0 Or X3 = 0 Or X5 = 0 Or X4 = 0 Or X6 = 0 Then
                GoTo skipit
            Else
                If DateInput_ = INPUT_DMY Then

                    If X1 > 31 Or x2 > 12 Or X4 > 31 Or X5 > 12 Then
                        GoTo skipit
                    Else
                        dday = X1
                        dmonth = x2
                        dyear = X3
                        dday2 = X4
                        dmonth2 = X5
                        dyear2 = X6
                        GoTo grlv

                    End If
                Else
                    If x2 > 31 Or X1 > 12 Or X5 > 31 Or X4 > 12 Then 'dd-mm d-m-y
                        GoTo skipit
                    Else
                        dmonth = X1
                        dday = x2
                        dyear = X3
                        dmonth2 = X4
                        dday2 = X5
                        dyear2 = X6
                        GoTo grlv
                    End If
                End If
            End If

        End If
' Every shape that no branch accepted ends here, and so does all text that still has seven or more
' parts after the part checks.
skipit:

        If ErrorExit(stdt) = 100 Then GoTo L0
        Exit Sub

' Shared end for recognized shapes. If CheckForValidDay raises BadDateFlag_, ErrorExit decides the
' result and the code below is not built.
grlv:

        CheckForValidDay()

        If BadDateFlag_ Then
            If ErrorExit(stdt) = 100 Then GoTo L0
            Exit Sub
        Else

            ' Only one qualifier character is written, and this order settles conflicts. 'abt 1900
            ' to 1905' gives '1' even though to_midword is also set.
            If abt Then
                stdt = "1"
            ElseIf cir Then
                stdt = "2"
            ElseIf bef Then
                stdt = "3"
            ElseIf aft Then
                stdt = "4"
            ElseIf bet Then
                stdt = "5"
            ElseIf ad Then
                stdt = "7"
            ElseIf wft Then
                stdt = "8"
            ElseIf est Then
                stdt = "g"
            ElseIf cal Then
                stdt = "h"
            ElseIf banns Then
                stdt = "s"
            ElseIf license Then
                stdt = "t"
            ElseIf from_word Then
                stdt = "F"
            ElseIf to_word Then
                stdt = "T"
            ElseIf to_midword Then
                stdt = "M"
            ElseIf int_word Then
                stdt = "I"
            ElseIf or_word Then
                stdt = "|"
            Else
                stdt = "0"
            End If

            ' BC wins when both era flags are set; '0' means no era word was seen.
            If BCFlag_ Then
                stdt = stdt & "1"
            ElseIf ADFlag Then
                stdt = stdt & "2"
            Else
                stdt = stdt & "0"
            End If

            ' Feb dd, 1694-5 and Feb dd, 1694-6 should show as "1695"
            ' and "1695"

            If posdash = 1 And bet = 0 Then

                ' Applies only to a slash-written year from 1582 up to DblDateCutoff_, with a
                ' month of 1 to 3, excluding 25 to 31 March. For 10 FEB 1694 with end year 5: 5 is
                ' less than 10 and lVal('4') + 1 = 5, so the year becomes 1695 and the end year 0.
                ' The first test also accepts '94' followed by 95, and a full 1695 when no end day
                ' or month was given.
                If dyear >= 1582 And dyear < DblDateCutoff_ Then
                    If dmonth >= 1 And dmonth <= 3 Then
                        If dmonth = 3 And dday >= 25 Then
                            GoTo grv
                        Else
                            DDMsg = 0
                            If (dyear2 < 100 And dyear2 = lVal(Right(dyear, 2)) + 1) Or (dyear2 = dyear + 1 And dday2 = 0 And dmonth2 = 0) Or (dyear2 < 10 And dyear2 = lVal(Right(dyear, 1)) + 1) Then

                                dyear = dyear + 1 : dyear2 = 0 : DDMsg = -1

                            ElseIf dyear2 < 10 And dyear2 = lVal(Right(dyear, 1)) + 1 Then
                                dyear = dyear + 1 : dyear2 = 0 : DDMsg = -1
                            ElseIf dyear2 = 0 Then
                                dyear = dyear : dyear2 = 0
                            End If
grv:

                        End If
                    End If
                End If
            End If

            ' Later assignments win, so [[...]] overrides question marks, which override angle
            ' brackets.
            If AngleBrackets Then Mid(stdt, 1, 1) = "<"
            If QuestionDate Then Mid(stdt, 1, 1) = "?"
            If PrivateDate Then Mid(stdt, 1, 1) = "["

            ' Undoes the offset given to zero-led four-digit years: 5850 becomes 850. A typed year
            ' from 5001 to 6000 is reduced the same way. A year over 6000 (9999 from XMax, or a
            ' typed year read another way) becomes 9999 and is rejected below.
            If dyear > 6000 Then dyear = 9999 Else If dyear > 5000 Then dyear = dyear - 5000
            If dyear2 > 6000 Then dyear2 = 9999 Else If dyear2 > 5000 Then dyear2 = dyear2 - 5000

            ' Each field is padded by d2 or d4. The test below reads the years at characters 7 and
            ' 15, so this layout depends on two-character days and months and four-character
            ' years.
            stdt = stdt & d2(dday) & d2(dmonth) & d4(1, dyear) & d2(dday2) & d2(dmonth2) & d4(1, dyear2)

            ' A year that reached 9999, through XMax or the step above, is rejected here instead
            ' of being stored.
            If Mid(stdt, 7, 4) = "9999" Or Mid(stdt, 15, 4) = "9999" Then
                If ErrorExit(stdt) = 100 Then GoTo L0
                Exit Sub
            End If

            ' A repaired parse keeps its code, but ':' replaces the first character and a '\' plus
            ' the original text are appended. The whole string is cut to 100 characters.
            If UnrecognizedDate Then
                Mid(stdt, 1, 1) = ":"
                stdt = Left(stdt & "\" & idt, 100)

                ' With What = -2 the caller also sees BadDateFlag_ raised for a repaired date.
                If What = -2 Then BadDateFlag_ = -1

                ' a "1" in dTmp_ causes the program to run a check of the date given
                ' rather than just taking the date as-is
                If CheckDateLevel_ = 0 Then
                    dTmp_ = 1
                    ' ErrorExit receives the code already built. Unless ParseDateWeird accepts
                    ' idt, ErrorExitFinal raises BadDateFlag_. For What values other than -1 and
                    ' -2 it keeps this code, because the code already starts with ':'.
                    If ErrorExit(stdt) = 100 Then GoTo L0
                End If

                Exit Sub
            End If

            Exit Sub

        End If

' Reached for empty text, for a qualifier with no date, and for a single value outside 0 to 9999.
NoDateSpecified:

        stdt = "" ' well, if for some reason it  s left, it'll be fixed later
        Exit Sub

' Reached when SetDMY returned -1 in the branches that do not call ErrorExit themselves.
AnotherError:

        If ErrorExit(stdt) = 100 Then GoTo L0
        Exit Sub

' Resume runs the failing statement again once the message has been closed. Resume L193 clears the
' error and leaves the sub.
L191:

        If IDM_ Then
            MsgBox("Error " & Err.Number & ":" & Err.Description)
            Resume
        End If
        Resume L193
L193:

    End Sub

    ''' <summary>
    ''' ParseDateWeird gets the first chance at idt; when it returns True, nothing more is done here
    ''' and no flag is raised. Otherwise ErrorExitFinal decides. ParseDate restarts at L0 only when
    ''' this returns 100.
    ''' </summary>
    Private Function ErrorExit(ByRef stdt As String) As Integer
        If ParseDateWeird(idt, stdt) = True Then
            ErrorExit = 0
            Exit Function
        End If
        If ErrorExitFinal(stdt) = 100 Then
            ErrorExit = 100
        Else
            ErrorExit = 0
        End If
    End Function

    ''' <summary>
    ''' Marks the date as bad and then decides what stdt holds. 'Submitted' and 'cleared' prefixes,
    ''' when LDSDateNum_ is 0 to 3, and 'present' are kept as typed after ':'. What = -1 empties
    ''' stdt, What = -2 leaves it as it is, and any other What keeps the input after ':' unless stdt
    ''' already starts with ':'.
    ''' </summary>
    Private Function ErrorExitFinal(ByRef stdt As String) As Integer
        BadDateFlag_ = -1

        ErrorExitFinal = 0

        ' The prefix tests ignore case, and 'SUB' and 'CLE' also match any longer word that starts
        ' with them. The kept text is at most 99 characters plus the ':'.
        If (UCase(Left(idt, Len("SUBMITTED"))) = "SUBMITTED" Or UCase(Left(idt, Len("SUB"))) = "SUB" Or UCase(Left(idt, Len("CLEARED"))) = "CLEARED" Or UCase(Left(idt, Len("CLE"))) = UCase("CLE")) And LDSDateNum_ >= 0 And LDSDateNum_ <= 3 Then
            stdt = ":" + Left(idt, 99) ' makes sure these dates are kept as entered
            Exit Function

        ElseIf UCase(idt) = "PRESENT" Or UCase(idt) = ":PRESENT" Or UCase(idt) = "PRESENT" Or UCase(idt) = ":PRESENT" Then
            stdt = ":" + Left(idt, 99) ' makes sure these dates are kept as entered
            Exit Function
        End If

        ' What -1 gives an empty result and a warning unless BadDateButDontComplain_ is set. Stop
        ' breaks into the debugger when Welvavel_ is set.
        If What = -1 Then
            stdt = ""
            If BadDateButDontComplain_ = 0 Then
                MsgBox("Unrecognized Date: " & idt, 48, "Error")
                If Welvavel_ Then Stop
                Exit Function
            End If

        ElseIf What = -2 Then

            ' What = -2 leaves stdt as it is whether or not the date was repaired.
            If UnrecognizedDate Then
                BadDateFlag_ = -1
                Exit Function
            End If

        Else
            ' You can't remove this line without re-assessing the whole program!

            If Left(stdt, 1) <> ":" Then stdt = ":" & Left(idt, 99) ' keeps the date as entered
            ' BadDateStr_ records the raw input when complaints are suppressed, when
            ' CheckDateFormat_ equals the module field c (set only by InflateDate), or when
            ' SkipCheck is -1.
            If BadDateButDontComplain_ = -1 Or CheckDateFormat_ = c Or SkipCheck = -1 Then
                BadDateStr_ = idt
            End If
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Returns 1 when every character of the module field s8, after UCase, has a code from 65 to 90
    ''' or from 192 to 223. It returns 0 as soon as any other character is found, and an empty s8
    ''' gives 1. The loop uses the shared fields i and j.
    ''' </summary>
    Private Function CheckPart(ThePart As String) As Integer
        '* Check for illegal characters
        j = 0
        For i = 1 To Len(s8)
            j = Asc(UCase(Mid$(s8, i, 1)))
            If j < 65 Or (j > 90 And j < 192) Or j > 223 Then
                j = 1000
                Exit For
            End If
        Next

        If j <> 1000 Then
            CheckPart = 1
        Else
            CheckPart = 0
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Raises BadDateFlag_ for impossible days in either date: over 31, 31 in a 30-day month or
    ''' February, or 30 in February. For 29 February the first year must divide by 4, and 1800 and
    ''' 1900 are refused. When the end year is the next year with no end day or month, that end year
    ''' is tested instead. So 29 FEB 1771 with end year 1772 passes, because 1772 Mod 4 = 0.
    ''' </summary>
    Private Sub CheckForValidDay()

        If dday > 31 Then BadDateFlag_ = -1

        If dday > 30 And (dmonth = 2 Or dmonth = 4 Or dmonth = 6 Or dmonth = 9 Or dmonth = 11) Then BadDateFlag_ = -1

        If dday > 29 And dmonth = 2 Then BadDateFlag_ = -1

        If dyear > 0 Then

            If dyear2 = dyear + 1 And dday2 = 0 And dmonth2 = 0 Then

                'This validates dates like 10 Feb 1771-1772, but not "BEF 1800-1802"
                If dday = 29 And dmonth = 2 Then
                    If dyear2 Mod 4 <> 0 Then
                        BadDateFlag_ = -1
                    Else
                        ' Make sure years ending in 00 are not leap years
                        If dyear2 = 1800 Then BadDateFlag_ = -1
                        If dyear2 = 1900 Then BadDateFlag_ = -1
                    End If
                End If
            Else
                If dday = 29 And dmonth = 2 And dyear Mod 4 <> 0 Then
                    BadDateFlag_ = -1  ' End of range, year not leap year
                End If
            End If

            If dday = 29 And dmonth = 2 And dyear = 1900 Then BadDateFlag_ = -1 ' years ending in 00 are not leap years

            If dday = 29 And dmonth = 2 And dyear = 1800 Then BadDateFlag_ = -1

        End If

        If dday2 > 31 Then BadDateFlag_ = -1

        If dday2 > 30 And (dmonth2 = 2 Or dmonth2 = 4 Or dmonth2 = 6 Or dmonth2 = 9 Or dmonth2 = 11) Then BadDateFlag_ = -1

        If dday2 > 29 And dmonth2 = 2 Then BadDateFlag_ = -1

    End Sub


    ''' <summary>
    ''' Deletes part(i) by moving the later parts left. The old last entry stays in the array beyond
    ''' the new partcount.
    ''' </summary>
    Private Sub CollapseParts()
        For j = i To partcount - 2
            part(j) = part(j + 1)
        Next
        partcount = partcount - 1
    End Sub

    ''' <summary>
    ''' Puts spaces into input that has none so the parse can split it. It looks for a month name
    ''' from modDateRoutines.MonthName, then MonthNameUS, then the eight MonthNameInternational
    ''' columns, and failing those a qualifier word from mdfr. The word found is surrounded by
    ''' spaces, idt is replaced, and SquishDate makes ParseDate restart at L0.
    ''' </summary>
    Private Sub InflateDate()

        FoundSomething = 0

        SquishDate = 0

        ss = Trim(idt)

        If Left(ss, 1) = "<" And Right(ss, 1) = ">" Then
            AngleBrackets = -1
            ss = Mid(ss, 2, Len(ss) - 2)
        End If


        ' Only input with no space at all is treated as run together; anything containing a space
        ' is left as it is.
        j = InStr(ss, " ")

        If j = 0 Then

            'Now that we know we have a "stuck together" date, look for the
            'month name. It may be anywhere in the string
            ss = LCase(idt)
            ' Months are tried from 1 to 12, and the first name found anywhere in the lowercased
            ' input wins. If none is found, lng ends at 13, which sends control to the US names.
            For lng = 1 To 12
                j = InStr(ss, modDateRoutines.MonthName(lng, 0))
                If j Then
                    datelen = Len(modDateRoutines.MonthName(lng, 0))
                    Exit For
                End If
            Next

            If lng > 12 Then GoTo usmonth

jumpbacknow:

            'Just because a month is found doesn't mean that it IS a month - it
            'may be part of a word. For example, in French, deux AVRIL 1764 has
            'a "vr" in "deux".
            If j + datelen - 1 <> Len(ss) Then
                ' A month name counts only if it ends the text or is followed by a digit. For
                ' '12jan1900' with a table entry 'jan' found at position 3, the next character '1'
                ' is a digit, so the text becomes '12 jan 1900'. A failed check ends InflateDate
                ' without trying the other tables.
                c = Mid(ss, j + datelen, 1)
                If Asc(c) < Asc("0") Or Asc(c) > Asc("9") Then 'Not a digit, then quit
                    GoTo InflateDateDone
                End If
            End If

            ss = Trim(Left(ss, j - 1) & " " & Mid(ss, j, datelen) & " " & Mid(ss, j + datelen))
            FoundSomething = -1
            GoTo Do_The_Squish

usmonth:

            For lng = 1 To 12
                j = InStr(ss, MonthNameUS(lng, 0))
                If j Then
                    datelen = Len(MonthNameUS(lng, 0))
                    Exit For
                End If
            Next

            If lng <= 12 Then GoTo jumpbacknow

            ' The international table is scanned month by month across its eight columns. xi stays
            ' at or below 8 only when Exit For left the inner loop.
            For lng = 1 To 12
                For xi = 1 To 8
                    j = InStr(ss, MonthNameInternational(lng, 0, xi))
                    If j Then datelen = Len(MonthNameInternational(lng, 0, xi)) : Exit For
                Next
                If xi <= 8 Then Exit For
            Next

            If lng <= 12 Then GoTo jumpbacknow

            ' Qualifier slices are searched from their last entry down, one group at a time:
            ' about, circa, before, after, between, the dt5+1 to dt6 slice, estimated, then
            ' calculated. Unlike a month name, a qualifier found here needs no digit after it.
            For lng = dt1 To 0 Step -1
                j = InStr(ss, mdfr(lng))
                If j Then Exit For
            Next lng

            ' After a downward loop, lng is below the slice's first index only when nothing
            ' matched, and each lng >= test relies on this.
            If lng >= 0 Then
                ss = Trim(Left(ss, j - 1) + " " + Mid(ss, j, Len(mdfr(lng))) + " " + Mid(ss, j + Len(mdfr(lng))))
                FoundSomething = -1
            Else
                For lng = dt2 To dt1 + 1 Step -1
                    j = InStr(ss, mdfr(lng))
                    If j Then Exit For
                Next lng

                If lng >= dt1 + 1 Then
                    ss = Trim(Left(ss, j - 1) + " " + Mid(ss, j, Len(mdfr(lng))) + " " + Mid(ss, j + Len(mdfr(lng))))
                    FoundSomething = -1
                Else

                    For lng = dt3 To dt2 + 1 Step -1
                        j = InStr(ss, mdfr(lng))
                        If j Then Exit For
                    Next lng

                    If lng >= dt2 + 1 Then
                        ss = Trim(Left(ss, j - 1) + " " + Mid(ss, j, Len(mdfr(lng))) + " " + Mid(ss, j + Len(mdfr(lng))))
                        FoundSomething = -1
                    Else

                        For lng = dt4 To dt3 + 1 Step -1
                            j = InStr(ss, mdfr(lng))
                            If j Then Exit For
                        Next lng

                        If lng >= dt3 + 1 Then
                            ss = Trim(Left(ss, j - 1) + " " + Mid(ss, j, Len(mdfr(lng))) + " " + Mid(ss, j + Len(mdfr(lng))))
                            FoundSomething = -1
                        Else

                            For lng = dt5 To dt4 + 1 Step -1
                                j = InStr(ss, mdfr(lng))
                                If j Then Exit For
                            Next lng

                            If lng >= dt4 + 1 Then
                                ss = Trim(Left(ss, j - 1) + " " + Mid(ss, j, Len(mdfr(lng))) + " " + Mid(ss, j + Len(mdfr(lng))))
                                FoundSomething = -1
                            Else

                                For lng = dt6 To dt5 + 1 Step -1
                                    j = InStr(ss, mdfr(lng))
                                    If j Then Exit For
                                Next lng

                                If lng >= dt5 + 1 Then
                                    ss = Trim(Left(ss, j - 1) + " " + Mid(ss, j, Len(mdfr(lng))) + " " + Mid(ss, j + Len(mdfr(lng))))
                                    FoundSomething = -1
                                Else

                                    For lng = dt8 To dt7 + 1 Step -1
                                        j = InStr(ss, mdfr(lng))
                                        If j Then Exit For
                                    Next lng

                                    If lng >= dt7 + 1 Then
                                        ss = Trim(Left(ss, j - 1) + " " + Mid(ss, j, Len(mdfr(lng))) + " " + Mid(ss, j + Len(mdfr(lng))))
                                        FoundSomething = -1
                                    Else

                                        For lng = dt9 To dt8 + 1 Step -1
                                            j = InStr(ss, mdfr(lng))
                                            If j Then Exit For
                                        Next lng

                                        If lng >= dt8 + 1 Then
                                            ss = Trim(Left(ss, j - 1) + " " + Mid(ss, j, Len(mdfr(lng))) + " " + Mid(ss, j + Len(mdfr(lng))))
                                            FoundSomething = -1
                                        End If

                                    End If
                                End If

                            End If
                        End If
                    End If

                End If
            End If

        End If

' idt is replaced and DoneSomething set, so the restart at L0 parses the spaced text and cannot
' inflate it a second time.
Do_The_Squish:
        If FoundSomething <> 0 Then
            idt = ss
            DoneSomething = -1
            SquishDate = -1
        End If

InflateDateDone:

    End Sub

    ''' <summary>
    ''' Clamps all six readings, including values left from earlier parts, so every value over 6000
    ''' becomes 9999, which grlv rejects.
    ''' </summary>
    Private Sub XMax()
        If X1 > 6000 Then X1 = 9999
        If x2 > 6000 Then x2 = 9999
        If X3 > 6000 Then X3 = 9999
        If X4 > 6000 Then X4 = 9999
        If X5 > 6000 Then X5 = 9999
        If X6 > 6000 Then X6 = 9999
    End Sub
    ''' <summary>
    ''' Val with any runtime error turned into 0. Resume L1 clears the error state before the 0 is
    ''' assigned.
    ''' </summary>
    Private Function dVal(ByVal s As String) As Double
        On Error GoTo L0
        dVal = Val(s)
        Exit Function
L0:
        Resume L1
L1:
        dVal = 0
    End Function
    ''' <summary>
    ''' Used by the double-year rule in ParseDate. A Val result that does not fit in a Long raises
    ''' an error, which this turns into 0.
    ''' </summary>
    Public Function lVal(ByVal s As String) As Long
        On Error GoTo L0
        lVal = Val(s)
        Exit Function
L0:
        Resume L1
L1:
        lVal = 0
    End Function
    ''' <summary>
    ''' Reads Now from the local clock. SysMonth and SysYear read the clock again on their own, so
    ''' calls made around midnight can disagree.
    ''' </summary>
    Public Function SysDay() As Integer
        SysDay = Now.Day
    End Function
    Public Function SysMonth() As Integer
        SysMonth = Now.Month
    End Function
    Public Function SysYear() As Integer
        SysYear = Now.Year
    End Function


End Module
