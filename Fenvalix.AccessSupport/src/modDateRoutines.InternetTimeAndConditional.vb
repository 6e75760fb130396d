' Converts internet date strings, either ISO 8601 with a "T" at position 11 or RFC 822 style, into
' DateTime values and expands bracketed conditional text markers in a string. Both date parsers
' read fixed character positions and build a DateTime from the parts. They then subtract a
' positive UTC offset or add a negative one, in minutes, and hand the UTC result to
' GetLocalTimeHere. Conditional rewrites its string one marker per pass until no marker remains.
' Small helpers turn strings into numbers, returning 0 when the conversion raises an error, check
' a word for letters only, and capitalise a first letter.
Option Compare Binary
Option Explicit On
Imports System

Imports Microsoft.VisualBasic

Partial Public Module modDateRoutines

    ''' <summary>
    ''' Chooses the parser by shape: an ISO string such as "2009-02-04T18:45:09Z" has "T" as its
    ''' 11th character, and anything else is treated as RFC 822.
    ''' </summary>
    Public Function InternetTimeToVbLocalTime(ByVal DateString As String) As DateTime
        ' Trimming comes first so that leading spaces do not shift the fixed position tested next.
        DateString = Trim(DateString)
        If Mid(DateString, 11, 1) = "T" Then
            Return Iso8601TimeToLocalVbTime(DateString)
        Else
            Return Rfc822TimeToLocalVbTime(DateString)
        End If
    End Function

    ''' <summary>
    ''' Every field is read at a fixed column, so the input must be zero-padded exactly as
    ''' "YYYY-MM-DDTHH:MM:SS" followed by an optional zone.
    ''' </summary>
    Private Function Iso8601TimeToLocalVbTime(ByVal sIso8601 As String) As DateTime
        Dim sYear As String = Left$(sIso8601, 4)
        Dim sMonth As String = Mid$(sIso8601, 6, 2)
        Dim sDay As String = Mid$(sIso8601, 9, 2)
        Dim sHour As String = Mid$(sIso8601, 12, 2)
        Dim sMinute As String = Mid$(sIso8601, 15, 2)
        Dim sSecond As String = Mid$(sIso8601, 18, 2)
        ' Everything from column 20 onward is the zone, for example "+01:00", "Z", or empty.
        Dim sUtcOffset As String = Mid$(sIso8601, 20)

        Dim dt As DateTime = CDate(DateSerial(CInt(sYear), CInt(sMonth), CInt(sDay)) & " " & TimeSerial(CInt(sHour), CInt(sMinute), CInt(sSecond)))
        ' make sure to accept dates with or without time zone, like 2009-02-04T18:45:09Z,  2009-02-04T18:45:09+01:00, or 2009-02-04T18:45:09
        sUtcOffset = Replace(sUtcOffset, "Z", "+00:00", 1, -1, CompareMethod.Text)
        If Len(sUtcOffset) = 0 Then sUtcOffset = "+00:00"
        Dim IsPositiveFromUtc As Boolean = IIf(Left(sUtcOffset, 1) = "+", True, False)
        ' The hours are the two characters five from the end. For "+01:00", Len is 6, so Mid
        ' starts at column 2 and reads "01".
        Dim HoursOffsetFromUtc As Long = CLng(Val(Mid(sUtcOffset, Len(sUtcOffset) - 4, 2)))
        ' For "+01:00", this gives 1 * 60 + 0 = 60 minutes. For "-05:30", it gives 5 * 60 + 30 =
        ' 330.
        Dim MinutesOffsetFromUtc As Long = HoursOffsetFromUtc * 60 + CInt(Right(sUtcOffset, 2))

        ' A time ahead of UTC is moved back to reach UTC. For example, 18:45:09 at +01:00 becomes
        ' 17:45:09, and 18:45:09 at -05:30 becomes 00:15:09 on the next day.
        If IsPositiveFromUtc = True Then
            dt = DateAdd("n", -MinutesOffsetFromUtc, dt)
        Else
            dt = DateAdd("n", MinutesOffsetFromUtc, dt)
        End If

        Return GetLocalTimeHere(dt)
    End Function


    ''' <summary>
    ''' The offset is read from the last five characters as a sign followed by hhmm, so the string
    ''' is first normalised to end that way.
    ''' </summary>
    Private Function Rfc822TimeToLocalVbTime(ByVal sRfc822 As String) As DateTime
        ' GMT is not proper. Must be GMT+00:00
        Dim sFixupRfc822 As String = sRfc822
        ' The search ignores case, but the Replace call that follows uses its default binary
        ' compare.
        If InStr(1, sFixupRfc822, "GMT", vbTextCompare) > 0 Then
            sFixupRfc822 = Replace(sFixupRfc822, "GMT", "+0000")
        End If
        ' 25 characters is a date with a day name but no zone, such as "Thu, 04 Feb 2009
        ' 18:45:09", and 20 characters with no comma is the same without the day name. The zero
        ' offset is appended so the sign and digit positions read below exist.
        If Len(Trim(sFixupRfc822)) = 25 Or (InStr(1, sFixupRfc822, ",") = 0 And Len(Trim(sFixupRfc822)) = 20) Then
            sFixupRfc822 = sFixupRfc822 & " +0000"
        End If
        If InStr(1, sFixupRfc822, ",") = 0 Then
            ' Gives the string the comma-separated day-name form, like the 25-character case
            ' above.
            sFixupRfc822 = "Thu, " & sFixupRfc822 ' put a dummy day in
        End If

        Dim st As SYSTEMTIME
        ' The date and time fields of st are read right after this call to build the DateTime.
        InternetTimeToSystemTime(sFixupRfc822, st, 0)

        Dim dt As DateTime = CDate(DateSerial(st.wYear, st.wMonth, st.wDay) & " " & TimeSerial(st.wHour, st.wMinute, st.wSecond))
        ' The sign is the fifth character from the end. Any character other than "-" counts as
        ' positive.
        Dim IsPositiveFromUtc As Boolean = IIf(Mid(sFixupRfc822, Len(sFixupRfc822) - 4, 1) = "-", False, True)
        ' For "Wed, 04 Feb 2009 18:45:09 -0500", the hours read are "05" and the minutes are "00".
        ' That gives 300 minutes, which are added, so the result is 23:45:09.
        Dim HoursOffsetFromUtc As Long = CLng(Val(Mid(sFixupRfc822, Len(sFixupRfc822) - 3, 2)))
        Dim MinutesOffsetFromUtc As Long = HoursOffsetFromUtc * 60 + CInt(Right(sFixupRfc822, 2))

        If IsPositiveFromUtc = True Then
            dt = DateAdd("n", -MinutesOffsetFromUtc, dt)
        Else
            dt = DateAdd("n", MinutesOffsetFromUtc, dt)
        End If

        Return GetLocalTimeHere(dt)
    End Function


    ''' <summary>
    ''' Expands markers of the forms [::::a], [:::a], [::a::b], [:a::b] and [;;a::b]. The
    ''' five-colon-or-more forms are searched first, because a shorter pattern would also match a
    ''' longer one. When a chosen branch is empty, the marker is removed and the text before it is
    ''' right-trimmed, which avoids leaving a dangling space.
    ''' </summary>
    Function Conditional(ss As String, Alive As Integer, Gender As Integer, WasCremated As Integer) As String
        Dim ii, Z, iii As Integer
        Dim sActual, sAlt As String
        Dim s As String = ss

        Do
            sActual = ""
            sAlt = ""
            ' The [::::text] marker shows its text only when Alive is nonzero. When Alive is 0,
            ' sActual stays empty, so the marker disappears.
            ii = InStr(UCase(s), "[::::")
            If ii Then
                sActual = ""
                iii = InStr(ii + 5, s, "]")
                If iii = 0 Then iii = Len(s)
                ' A marker with no content, or a lone opening bracket at the end of the string,
                ' stops expansion and returns the string as it is.
                If (iii - ii - 5) <= 0 Then Return s
                sAlt = Trim(Mid(s, ii + 5, iii - ii - 5))
                If Alive = 0 Then
                    If Len(sActual) Then
                        s = Left(s, ii - 1) & sActual & Mid(s, iii + 1)
                    Else
                        s = RTrim(Left(s, ii - 1)) & sActual & Mid(s, iii + 1)
                    End If
                Else
                    If Len(sAlt) Then
                        s = Left(s, ii - 1) & sAlt & Mid(s, iii + 1)
                    Else
                        s = RTrim(Left(s, ii - 1)) & sAlt & Mid(s, iii + 1)
                    End If
                End If
            Else
                ' The [:::text] marker is dropped when Gender equals MALE. For any other gender,
                ' its text is shown.
                ii = InStr(UCase(s), "[:::")
                If ii Then
                    sActual = ""
                    iii = InStr(ii + 4, s, "]")
                    If iii = 0 Then iii = Len(s)
                    If (iii - ii - 3) <= 0 Then Return s
                    sAlt = Trim(Mid(s, ii + 4, iii - ii - 4))
                    If Gender = MALE Then
                        If Len(sActual) Then
                            s = Left(s, ii - 1) & sActual & Mid(s, iii + 1)
                        Else
                            s = RTrim(Left(s, ii - 1)) & sActual & Mid(s, iii + 1)
                        End If
                    Else
                        If Len(sAlt) Then
                            s = Left(s, ii - 1) & sAlt & Mid(s, iii + 1)
                        Else
                            s = RTrim(Left(s, ii - 1)) & sAlt & Mid(s, iii + 1)
                        End If
                    End If
                Else
                    ' For [::a::b], a is chosen when Alive is 0 and b otherwise. For example, in
                    ' "X [::a::b] Y", ii is 3, iii is 10, and the inner "::" at 7 splits the
                    ' content into "a" and "b".
                    ii = InStr(UCase(s), "[::")
L1:
                    If ii Then
                        iii = InStr(ii + 1, s, "]")
                        If iii = 0 Then iii = Len(s)
                        If (iii - ii - 3) <= 0 Then Return s
                        sActual = Mid(s, ii + 3, iii - ii - 3)
                        ' A "[" inside the content means a nested marker. The inner marker's start
                        ' is ii + 3 + Z - 1, which is why ii advances by Z + 2. Control then jumps
                        ' to the matching handler so that the inner marker is expanded first.
                        Z = InStr(sActual, "[")
                        If Z Then
                            ii += Z + 2
                            If ((Mid(s, ii, 2) = "[:") And (Mid(s, ii + 2, 1) <> ":")) Then GoTo L2
                            If ((Mid(s, ii, 3) = "[::") And (Mid(s, ii + 3, 1) <> ":")) Then GoTo L1
                            Return s
                        End If

                        Z = InStr(ii + 3, s, "::")
                        If Z > 0 And Z < iii Then
                            If Z > ii + 2 Then sActual = Trim(Mid(s, ii + 3, Z - ii - 3))
                            If iii > Z + 1 Then sAlt = Trim(Mid(s, Z + 2, iii - Z - 2))
                        Else
                            ' Without a "::", the whole untrimmed content is the first choice and
                            ' the second choice is empty. So "Born 1900[:: and died 1980]."
                            ' becomes "Born 1900 and died 1980." when Alive is 0 and "Born 1900."
                            ' otherwise.
                            sActual = Mid(s, ii + 3, iii - ii - 3)
                            sAlt = ""
                        End If
                        If Alive = 0 Then
                            If Len(sActual) Then
                                s = Left(s, ii - 1) & sActual & Mid(s, iii + 1)
                            Else
                                s = RTrim(Left(s, ii - 1)) & sActual & Mid(s, iii + 1)
                            End If
                        Else
                            If Len(sAlt) Then
                                s = Left(s, ii - 1) & sAlt & Mid(s, iii + 1)
                            Else
                                s = RTrim(Left(s, ii - 1)) & sAlt & Mid(s, iii + 1)
                            End If
                        End If
                        Continue Do
                    End If

                    ' For [:a::b], FEMALE selects b, and MALE or UNKNOWN selects a. Any other
                    ' value keeps both, joined as "a//b".
                    ii = InStr(UCase(s), "[:")
L2:
                    If ii Then
                        iii = InStr(ii + 1, s, "]")
                        If iii = 0 Then iii = Len(s)
                        If (iii - ii - 2) <= 0 Then Return s
                        sActual = Mid(s, ii + 2, iii - ii - 2)
                        Z = InStr(sActual, "[")
                        If Z Then
                            ' Here the content starts at ii + 2, so the inner "[" is at ii + Z +
                            ' 1.
                            ii += Z + 1
                            If ((Mid(s, ii, 3) = "[::") And (Mid(s, ii + 3, 1) <> ":")) Then GoTo L1
                            If ((Mid(s, ii, 2) = "[:") And (Mid(s, ii + 2, 1) <> ":")) Then GoTo L2
                            Return s
                        End If

                        Z = InStr(ii + 2, s, "::")
                        If Z > 0 And Z < iii Then
                            If Z > ii + 1 Then sActual = Trim(Mid(s, ii + 2, Z - ii - 2))
                            If iii > Z + 1 Then sAlt = Trim(Mid(s, Z + 2, iii - Z - 2))
                        Else
                            sActual = Mid(s, ii + 2, iii - ii - 2)
                            sAlt = ""
                        End If

                        If Gender = FEMALE Then
                            If Len(sAlt) Then
                                s = Left(s, ii - 1) & sAlt & Mid(s, iii + 1)
                            Else
                                s = RTrim(Left(s, ii - 1)) & sAlt & Mid(s, iii + 1)
                            End If
                        Else
                            If Gender = MALE Or Gender = UNKNOWN Then
                                If Len(sActual) Then
                                    s = Left(s, ii - 1) & sActual & Mid(s, iii + 1)
                                Else
                                    s = RTrim(Left(s, ii - 1)) & sActual & Mid(s, iii + 1)
                                End If
                            Else
                                s = Left(s, ii - 1) & sActual & "//" & sAlt & Mid(s, iii + 1)
                            End If
                        End If

                    Else
                        ' For [;;a::b], a is kept when WasCremated is 0 and b otherwise. Because
                        ' there is no content-length check, an empty marker still gets removed.
                        ii = InStr(UCase(s), "[;;")
                        If ii Then
                            iii = InStr(ii + 1, s, "]")
                            If iii = 0 Then iii = Len(s)
                            Z = InStr(ii + 3, s, "::")
                            If Z > 0 And Z < iii Then
                                If Z > ii + 2 Then sActual = Trim(Mid(s, ii + 3, Z - ii - 3))
                                If iii > Z + 1 Then sAlt = Trim(Mid(s, Z + 2, iii - Z - 2))
                            Else
                                sActual = Mid(s, ii + 3, iii - ii - 3)
                                sAlt = ""
                            End If

                            If WasCremated = 0 Then
                                If Len(sActual) Then
                                    s = Left(s, ii - 1) & sActual & Mid(s, iii + 1)
                                Else
                                    s = RTrim(Left(s, ii - 1)) & sActual & Mid(s, iii + 1)
                                End If
                            Else
                                If Len(sAlt) Then
                                    s = Left(s, ii - 1) & sAlt & Mid(s, iii + 1)
                                Else
                                    s = RTrim(Left(s, ii - 1)) & sAlt & Mid(s, iii + 1)
                                End If
                            End If

                        End If


                    End If

                End If

            End If
        Loop While Not (ii = 0)

        Return s

    End Function

    ''' <summary>
    ''' Returns the integer value of s. If CInt raises an error, for example on overflow, the
    ''' handler sends control to the line returning 0.
    ''' </summary>
    Public Function iVal(ByVal s As String) As Integer
        On Error GoTo L0

        Return CInt(Val(s))
L0:
        Resume L1
L1:
        Return 0

    End Function

    ''' <summary>
    ''' The test evaluates as j &lt; "A" Or (j &gt; "Z" And j &lt; "À") Or j &gt; "ß", because And
    ''' binds more tightly than Or. This excludes the gap between Z and À from the accepted range.
    ''' </summary>
    Public Function CheckPart(ByVal ThePart As String) As Integer

        Dim i, j As Integer
        j = 0
        ' Returns 1 when every character of ThePart, upper-cased, is A to Z or lies between À and ß. An
        ' empty ThePart also returns 1. The value 1000 is only a marker for a failed character.
        For i = 1 To Len(ThePart)
            j = Asc(UCase(Mid(ThePart, i, 1)))
            If j < Asc("A") Or j > Asc("Z") And j < AscW("À") Or j > AscW("ß") Then
                j = 1000
                Exit For
            End If
        Next i

        If j <> 1000 Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns s as a Single, or 0 when the conversion raises an error.
    ''' </summary>
    Public Function sVal(ByVal s As String) As Single

        On Error GoTo L0

        Return CSng(Val(s))

L0:
        Resume L1
L1:
        Return 0.0

    End Function

    ''' <summary>
    ''' Only the first character is upper-cased. The rest of the string is kept exactly as given.
    ''' </summary>
    Public Function Proper(ByVal s As String) As String
        If Len(s) Then
            Return UCase(Left(s, 1)) & Mid(s, 2)
        Else
            Return ""
        End If
    End Function
End Module
