' Shared date settings, display constants and number-padding helpers used when turning stored
' dates into text. InitPublics loads the default language, abbreviation lists, ordinal suffixes
' and date-format choices into the module-wide fields, and later calls read those fields. d2 and
' d4 pad numbers to fixed widths. D4d builds the year text from d4 and can rewrite early-year
' dates in double-dated form. DisplayDate passes a value to FormatDate and returns the trimmed
' text it gets back.
Partial Public Module modDateRoutines

    Public Const YES As Integer = 1,
                   NO As Integer = 0,
                   sNULL As String = "",
                   Blank As String = " ",
                   sError As String = "Error",
                   sWarning As String = "Warning",
                   sMessage As String = "Message",
                   vbMemoLen As Integer = 990000,
                   vbSpace As String = " "

    Public Const LIVING As Integer = 0, Dead As Integer = 1
    Public Const MALE As Integer = 0, FEMALE As Integer = 1, UNKNOWN As Integer = 2
    ''' <summary>
    ''' Output layout codes, 0 through 5; InitPublics selects FORMAT_DDMMMYYYY as the default
    ''' DateFormat_.
    ''' </summary>
    Public Const FORMAT_MMMDDYYYY As Integer = 0 '0
    Public Const FORMAT_DDMMMYYYY As Integer = 1 '1
    Public Const FORMAT_MDY As Integer = 2       '2
    Public Const FORMAT_DMY As Integer = 3       '3
    Public Const FORMAT_YYYYMMMDD As Integer = 4 '4
    Public Const FORMAT_YYYYMD As Integer = 5    '5
    Public Const INPUT_MDY As Integer = 0
    Public Const INPUT_DMY As Integer = 1
    Public Const INPUT_YMD As Integer = 2
    Public Const MAXLENDates As Integer = 100
    ''' <summary>
    ''' Upper bound of MiscAbrv_, so that array has six slots, indexes 0 to 5, all filled by
    ''' InitPublics.
    ''' </summary>
    Public Const MAXMISCABRV As Integer = 5

    Public UseSubmitted_ As Integer
    Public MonthName_ As Integer
    Public MonthCaps_ As Integer
    Public DateSep_ As Integer
    ''' <summary>
    ''' Highest year that D4d will write in double-dated form; InitPublics sets it to 1752.
    ''' </summary>
    Public DblDateCutoff_ As Integer
    ''' <summary>
    ''' D4d produces double-dated years only when this equals 1.
    ''' </summary>
    Public UseDblDates_ As Integer
    Public ForceGED_ As Boolean

    Public rptWord_(400) As String
    Public mdfr(215) As String
    ''' <summary>
    ''' Ordinal suffixes for indexes 0 to 20, so 1 gives "st" and 11 gives "th".
    ''' </summary>
    Public NumOrd_(21) As String

    Private Const TIME_ZONE_ID_INVALID As Long = -1
    Private Const TIME_ZONE_ID_STANDARD As Long = 1
    Private Const TIME_ZONE_ID_UNKNOWN As Long = 0
    Private Const TIME_ZONE_ID_DAYLIGHT As Long = 2

    Public StateAbrv_ As String, ForceInit_ As Integer
    Public MiscAbrv_(MAXMISCABRV) As String

    Public tAbout_ As String, tCirca_ As String, tBefore_ As String, tAfter_ As String, tBetween_ As String, tBC_ As String, tAD_ As String, tCal_ As String
    Public tCheckDateFormat_ As Integer, CheckDateLevel_ As Integer
    Public DateInitDone_ As Integer
    Private i As Integer, j As Integer, Z As Integer
    Private dt As String, s8 As String, a As String
    Private X1 As Single, x2 As Single, X3 As Single, X4 As Single, X5 As Single, X6 As Single, xt As Single
    Private dday2 As Long
    Private dmonth2 As Long
    Private dyear2 As Long
    Private part(10) As String

    Public ForeignLanguage_ As String, LanguageListCnt_ As Integer
    Public LanguageListAry_(19) As String, LanguageNameAry_(19) As String, LanguageFirstLetter_(19) As String
    Public LanguageUseLongestMsg_ As Integer, LanguageUseFirstLetter_ As Integer

    Public CurrentLanguage_ As String
    Public ReportLanguage_ As String
    Public UseUnderlines_ As Integer
    Public EnglishDateGEDCOM_ As Integer
    Public DateInput_ As Integer
    Public BadDateFlag_ As Integer
    Public BadDateActive_ As Integer
    Public BadDateStr_ As String
    Public BadDateButDontComplain_ As Integer
    Public BCFlag_ As Integer, BCBefore_ As Integer
    Public CheckDateFormat_ As Integer
    Public FromDateFlag_ As Integer, FromDate_ As String, ToDate_ As String
    Public UseDatePrep_ As Integer
    Public Gender_ As Integer
    Public Dave_ As Boolean
    Public Welvavel_ As Integer
    Public QUOTE As String
    Public mc As Integer,
        dt15 As Integer, dt16 As Integer, dt17 As Integer, dTmp_ As Integer

    Public IDM_ As Integer

    Public LDSDateNum_ As Integer

    Public BadDateToNoteStr_ As String

    Private Declare Function GetTimeZoneInformation Lib "kernel32" (lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Long

    Private Declare Function InternetTimeToSystemTime Lib "wininet.dll" (ByVal lpszTime As String, ByRef pst As SYSTEMTIME, ByVal dwReserved As Long) As Long

    Public Sub InitPublics()
        ForeignLanguage_ = "Native"
        QUOTE = ChrW(34)
        CurrentLanguage_ = "English"
        ReportLanguage_ = CurrentLanguage_
        ' These and the other underscore fields assigned without a declaration here are
        ' module-level globals that the formatting code reads.
        TranslatedReport_ = 0   ' Just in Case this is a Report
        DayPeriod_ = 0
        NumOrd_(0) = "th"
        NumOrd_(1) = "st"
        NumOrd_(2) = "nd"
        NumOrd_(3) = "rd"
        NumOrd_(4) = "th"
        NumOrd_(5) = "th"
        NumOrd_(6) = "th"
        NumOrd_(7) = "th"
        NumOrd_(8) = "th"
        NumOrd_(9) = "th"
        NumOrd_(10) = "th"
        NumOrd_(11) = "th"
        NumOrd_(12) = "th"
        NumOrd_(13) = "th"
        NumOrd_(14) = "th"
        NumOrd_(15) = "th"
        NumOrd_(16) = "th"
        NumOrd_(17) = "th"
        NumOrd_(18) = "th"
        NumOrd_(19) = "th"
        NumOrd_(20) = "th"
        StateAbrv_ = "AL,AK,AZ,AR,CA,CO,CT,DE,DC,FL,GA,HI,ID,IL,IN,IA,KS,KY,LA,ME,MD,MA,MI,MN,MS,MO,MT,NE,NV,NH,NJ,NM,NY,NC,ND,OH,OK,OR,PA,PR,RI,SC,SD,TN,TX,UT,VT,VA,WA,WV,WI,WY,AB,NS,SK,BC,NB,ON,PQ,YK,UK"
        MiscAbrv_(0) = "USA"
        MiscAbrv_(1) = "USSR"
        MiscAbrv_(2) = "MAN"
        MiscAbrv_(3) = "NFLD"
        MiscAbrv_(4) = "PEI"
        MiscAbrv_(5) = "NWT"

        UseSubmitted_ = -1
        MonthName_ = 0
        MonthCaps_ = 0
        DateFormat_ = FORMAT_DDMMMYYYY
        DateSep_ = 1
        TwoDigitDate_ = 0
        ' Together with UseDblDates_ = 0, this leaves double dating off until a caller sets
        ' UseDblDates_ to 1.
        DblDateCutoff_ = 1752
        UseDblDates_ = 0

        tAbout_ = "Abt"
        tAfter_ = "After"
        tBefore_ = "Bef"
        tBetween_ = "Between"
        tCal_ = "Cal"
        tCirca_ = "Cir"
        tBC_ = "B.C."
        tAD_ = ""
        CheckDateFormat_ = 0

        FourDigitYear_ = 0
        BCBefore_ = 0
        ' Clears the done flag so any later initialisation check treats date setup as still
        ' pending.
        DateInitDone_ = 0
    End Sub

    ''' <summary>
    ''' Pads to two digits and caps at "99": 5 gives "05", 42 gives "42", 150 gives "99".
    ''' </summary>
    Public Function d2(dd As Long) As String
        If dd > 99 Then
            d2 = "99"
        ElseIf dd > 9 Then
            d2 = CStr(dd)
        Else
            d2 = "0" + CStr(dd)
        End If
    End Function

    ''' <summary>
    ''' Flg = 0 pads only values under 100, so 7 gives "0007" and 2024 stays "2024". Any other Flg
    ''' always yields four characters.
    ''' </summary>
    Public Function d4(Flg As Integer, dd As Long) As String
        If Flg = 0 Then
            d4 = CStr(dd)
            If dd < 100 Then d4 = Microsoft.VisualBasic.Right("000" + d4, 4)
        Else
            ' Values above 9999 are clamped to "9999", 0 to 9999 get zero-padded, for example 45
            ' gives "0045", and negatives give "0000".
            If dd > 9999 Then d4 = "9999" Else If dd > 999 Then d4 = CStr(dd) Else If dd > 99 Then d4 = "0" + CStr(dd) Else If dd > 9 Then d4 = "00" + CStr(dd) Else If dd >= 0 Then d4 = "000" + CStr(dd) Else d4 = "0000"
        End If
    End Function

    ''' <summary>
    ''' Builds the year text for a day, month and year.
    ''' </summary>
    Private Function D4d(Flg As Integer, dy As Long, dm As Long, dd As Long) As String
        Dim ddt As String
        ddt = d4(Flg, dy)
        If dm <> 0 Then
            ' Fix double dated dates up to 1752 using UseDblDates_ = 1
            If dy <= DblDateCutoff_ And UseDblDates_ = 1 And dy > 1582 And BCFlag_ = 0 Then
                If (dm = 3 And dd < 25) Or dm < 3 Then
                    ddt = d4(1, dy)
                    ddt = d4(1, (dy - 1)) & "/" & Right(ddt, 2)
                End If
            End If
        End If
        ' Strips leading zeros while four-digit years are off and the year exceeds 99, so 150
        ' becomes "150" rather than "0150". Years 0 to 99 keep their padding, and an empty result
        ' becomes "0".
        While True
            If Len(ddt) = 0 Then
                ddt = "0"
                Exit While
            End If
            If Not (Left(ddt, 1) = "0" And FourDigitYear_ = 0 And dy > 99) Then Exit While
            ddt = Mid(ddt, 2)
        End While
        Return ddt
    End Function

    Public Function DisplayDate(ByVal fldDate) As String
        ' Appending sNULL turns the incoming value, including Nothing, into a string before it is
        ' formatted.
        Dim fldCDate As String = fldDate & sNULL, dSort As Long, dDate As String
        Call FormatDate(fldCDate, dDate, dSort)
        ' Only the text is returned; the sort number filled beside it is dropped.
        DisplayDate = Trim(dDate)
    End Function

End Module
