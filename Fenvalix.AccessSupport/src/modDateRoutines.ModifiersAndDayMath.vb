Partial Public Module modDateRoutines
    ''' <summary>
    ''' InitDateModifiers sets dt1 to dt14 to the index of the last mdfr entry in each qualifier
    ''' group. The groups come in this order: approximately, circa, before, after, between, BC, AD,
    ''' estimated, calculated, banns, license, from, to, int. Group N runs from dt(N-1) + 1 to dtN,
    ''' and the first group starts at 0.
    ''' </summary>
    Public dt1 As Integer
    Public dt2 As Integer
    Public dt3 As Integer
    Public dt4 As Integer
    Public dt5 As Integer
    Public dt6 As Integer
    Public dt7 As Integer
    Public dt8 As Integer
    Public dt9 As Integer
    Public dt10 As Integer
    Public dt11 As Integer
    Public dt12 As Integer
    Public dt13 As Integer
    Public dt14 As Integer
    'This is a huge, difficult sub, but it takes the babel out of putting data into a data file.
    Public Sub InitDateModifiers()
        Dim iCounter As Integer
        ' The done flag (-1 is True) is set before any entry is written, so it reads as done even
        ' if the fill stops part way.
        DateInitDone_ = -1
        ' From here on iCounter points at the next free slot, so each group boundary is iCounter -
        ' 1. Inserting or removing an entry therefore moves every later boundary without any hand
        ' edits.
        iCounter = 0
        ' NoPunc lowercases only while it strips trailing punctuation, so a bare word like "abt"
        ' comes back unchanged.
        mdfr(iCounter) = NoPunc("abt")
        iCounter = iCounter + 1
        mdfr(iCounter) = NoPunc("about")
        iCounter = iCounter + 1
        mdfr(iCounter) = "a" 'GV : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "a." 'GV : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "ab" 'GV : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "ab." 'GV : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "abt" 'GV : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "abt." 'GV : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "about" 'GV : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "around" 'GV : approximately
        iCounter = iCounter + 1
        ' This stays uppercase "A": there is no trailing punctuation for NoPunc to strip, so no
        ' lowercasing happens.
        mdfr(iCounter) = NoPunc("A") 'DU : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "o" 'DU : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "omkr" 'DU : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "omstr" 'DU : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "env" 'FR : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "n" 'FR : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "hca" 'HU : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "ung" 'HU : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" 'IT : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "omstreeks" 'NL : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "omkring" 'NL-BE : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "omstreeks" 'NL-FR : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" 'NL-ID : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "environ en" 'NL-ZA : approximately
        iCounter = iCounter + 1
        ' The same word can appear in several groups: "noin" and "ung" here and under estimated,
        ' "a" here and under to. The word alone does not tell which group matched; only the index
        ' range it was found in does.
        mdfr(iCounter) = "noin" '(somewhere in between) 'SE : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "um" 'SE : approximately; TR : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "circa" 'SE : approximately; IT : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "omkring" ' : approximately; SE : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "omkring" ' : approximately; SE : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" 'ID : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "hacia" 'ES : approximately
        iCounter = iCounter + 1
        mdfr(iCounter) = "ungefär" 'SE : approximately
        iCounter = iCounter + 1
        dt1 = iCounter - 1

        mdfr(iCounter) = NoPunc("cir")
        iCounter = iCounter + 1
        mdfr(iCounter) = NoPunc("circa")
        mdfr(iCounter) = "c" '--< Latin for (approx)
        iCounter = iCounter + 1
        mdfr(iCounter) = "c." '--< Latin for (approx)
        iCounter = iCounter + 1
        mdfr(iCounter) = "ca" '--< Latin for (approx)
        iCounter = iCounter + 1
        mdfr(iCounter) = "ca." '--< Latin for (approx)
        iCounter = iCounter + 1
        mdfr(iCounter) = "cir" '--< Latin for (approx)
        iCounter = iCounter + 1
        mdfr(iCounter) = "cir." '--< Latin for (approx)
        iCounter = iCounter + 1
        mdfr(iCounter) = "circa" '--< Latin for (approx)
        iCounter = iCounter + 1
        mdfr(iCounter) = NoPunc("c") '--< Latin for (approx)
        iCounter = iCounter + 1
        dt2 = iCounter - 1

        mdfr(iCounter) = NoPunc("bef")
        iCounter = iCounter + 1
        mdfr(iCounter) = NoPunc("before")
        iCounter = iCounter + 1
        mdfr(iCounter) = "b" '< Before
        iCounter = iCounter + 1
        mdfr(iCounter) = "b." '< Before
        iCounter = iCounter + 1
        mdfr(iCounter) = "be" '< Before
        iCounter = iCounter + 1
        mdfr(iCounter) = "be." '< Before
        iCounter = iCounter + 1
        mdfr(iCounter) = "bf" '< before
        iCounter = iCounter + 1
        mdfr(iCounter) = "bf." '< before
        iCounter = iCounter + 1
        mdfr(iCounter) = "bef" '< before
        iCounter = iCounter + 1
        mdfr(iCounter) = "bef." '< before
        iCounter = iCounter + 1
        mdfr(iCounter) = "before" '< before
        iCounter = iCounter + 1
        mdfr(iCounter) = NoPunc("b") '< Before
        iCounter = iCounter + 1
        mdfr(iCounter) = "f" ' French: before. : < before
        iCounter = iCounter + 1

        mdfr(iCounter) = "voor" ' NL: before
        iCounter = iCounter + 1
        mdfr(iCounter) = "av" ' FR: DE: before without comma 10/18/2005
        iCounter = iCounter + 1
        mdfr(iCounter) = "e" ' EN: before (before 1700 begins, e.1,276 ...)
        iCounter = iCounter + 1
        mdfr(iCounter) = "ant" ' VC: Before
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' HU: ?
        iCounter = iCounter + 1
        mdfr(iCounter) = "<" ' NO: DA: mathematical form
        iCounter = iCounter + 1
        mdfr(iCounter) = "før" ' NO: before
        iCounter = iCounter + 1
        mdfr(iCounter) = "vóór" ' NL-BE: before
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' IT: dal mattina presto
        iCounter = iCounter + 1
        mdfr(iCounter) = "avant" ' FR: before
        iCounter = iCounter + 1
        mdfr(iCounter) = "ennen" ' FI: before
        iCounter = iCounter + 1
        mdfr(iCounter) = "vor" ' DE: before; CH: before
        iCounter = iCounter + 1
        mdfr(iCounter) = "prima" ' IT: two weeks before...; CH: before...;
        iCounter = iCounter + 1
        mdfr(iCounter) = "før" '(bef. kl. 12) ' DK: before; NO: before
        iCounter = iCounter + 1
        mdfr(iCounter) = "før" ' DA: before (Could also be written "f.")
        iCounter = iCounter + 1
        mdfr(iCounter) = "antes" ' ES: before
        iCounter = iCounter + 1
        mdfr(iCounter) = "antes" ' PT: before
        iCounter = iCounter + 1
        mdfr(iCounter) = "före" ' SE: before
        iCounter = iCounter + 1
        dt3 = iCounter - 1


        mdfr(iCounter) = NoPunc("aft")
        iCounter = iCounter + 1
        mdfr(iCounter) = NoPunc("after")
        iCounter = iCounter + 1
        mdfr(iCounter) = "af" '< After (12/21/2005)
        iCounter = iCounter + 1
        mdfr(iCounter) = "af." '< After (12/21/2005)
        iCounter = iCounter + 1
        mdfr(iCounter) = "aft" '< After
        iCounter = iCounter + 1
        mdfr(iCounter) = "aft." '< After
        iCounter = iCounter + 1
        mdfr(iCounter) = "after" '< After
        iCounter = iCounter + 1
        mdfr(iCounter) = "eft" ' after
        iCounter = iCounter + 1

        mdfr(iCounter) = "na" 'NL: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "jälk" ' FI: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "nach" 'DE: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "ett" 'IT: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "etr" 'IT: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "eft" ' after
        iCounter = iCounter + 1
        mdfr(iCounter) = ">" ' NO: DA: mathematical form
        iCounter = iCounter + 1
        mdfr(iCounter) = "efter" ' after
        iCounter = iCounter + 1
        mdfr(iCounter) = "na" '?
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' after (ar 1945 e po hvfden)
        iCounter = iCounter + 1
        mdfr(iCounter) = "après" ' FR: after (en 1875)
        iCounter = iCounter + 1
        mdfr(iCounter) = "jälkeen" ' FI: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "nach" 'DE: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "dopo" 'IT: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "etter" ' NO: DK: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "etter" ' NO: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "depois" ' PT: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "después" ' ES: after
        iCounter = iCounter + 1
        mdfr(iCounter) = "efter" ' SE: after
        iCounter = iCounter + 1
        dt4 = iCounter - 1


        mdfr(iCounter) = NoPunc("bet")
        iCounter = iCounter + 1
        mdfr(iCounter) = NoPunc("between")
        iCounter = iCounter + 1
        mdfr(iCounter) = "bet" '< between
        iCounter = iCounter + 1
        mdfr(iCounter) = "bet." '< between
        iCounter = iCounter + 1
        mdfr(iCounter) = "between" '< between
        iCounter = iCounter + 1
        mdfr(iCounter) = "mel" 'NL: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "tussen" 'NL: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "ent" ' FR: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "zwi" ' HU: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "väl" ' FI: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "tussen" ' DK: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "mellem" ' DA: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "tussen" ' NO: DK: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' IT: volta
        iCounter = iCounter + 1
        mdfr(iCounter) = "entre" ' ES: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' PT: between (enfre 1982 e 1990)
        iCounter = iCounter + 1
        mdfr(iCounter) = "zwischen" ' DE: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "tra" ' IT: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "mellom" ' NO: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "mellom" ' NO: between word readings
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' IT: volta
        iCounter = iCounter + 1
        mdfr(iCounter) = "entre" ' ES: between
        iCounter = iCounter + 1
        mdfr(iCounter) = "mellan" ' SE: between
        iCounter = iCounter + 1
        dt5 = iCounter - 1

        'BC stuff
        mdfr(iCounter) = "bc" 'before Christ
        iCounter = iCounter + 1
        mdfr(iCounter) = "bc." 'before Christ
        iCounter = iCounter + 1
        ' Entries in this group are stored exactly as written, with capitals, inner periods and
        ' spaces, and do not pass through NoPunc.
        mdfr(iCounter) = "VC"  'Before the Common Era (1-9-24)
        iCounter = iCounter + 1
        mdfr(iCounter) = "Av JC" '(avant Jésus-Christ) (1-9-24)
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx"
        iCounter = iCounter + 1
        mdfr(iCounter) = "v.Chr" 'Before the Common Era (3-7-25)
        iCounter = iCounter + 1
        mdfr(iCounter) = "FK" 'Før Kristus (before christ)
        iCounter = iCounter + 1
        mdfr(iCounter) = "f.Kr." 'Før Kristus (before christ) (with periods)
        iCounter = iCounter + 1
        mdfr(iCounter) = "A.de C" 'Antes de Cristo (12-2-25)
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" 'not translated yet: BCE (1-9-24) BCZ (1-9-24) BCE vor der gewöhnlichen Zeitrechnung (x-x-25) z.Z.v.chr, z.v.Chr (3-7-25) EKT (x-x-25) EKT (x-x-25)
        iCounter = iCounter + 1
        dt6 = iCounter - 1
        mdfr(iCounter) = "ad"
        iCounter = iCounter + 1
        mdfr(iCounter) = "ad."
        iCounter = iCounter + 1
        dt7 = iCounter - 1


        'BE CAREFUL! be very careful when translating ESTIMATED AND CALCULATED!!!
        mdfr(iCounter) = NoPunc("est") 'EN : ESTIMATED !!!!
        iCounter = iCounter + 1
        mdfr(iCounter) = NoPunc("estimated") 'EN : ESTIMATED !!
        iCounter = iCounter + 1
        mdfr(iCounter) = "est" 'EN : ESTIMATED !!!!
        iCounter = iCounter + 1
        mdfr(iCounter) = "est." 'EN : ESTIMATED !!!!
        iCounter = iCounter + 1
        mdfr(iCounter) = "estimated" 'EN : ESTIMATED !!!!
        iCounter = iCounter + 1
        mdfr(iCounter) = "say" ' : estimated (10-18-2005)? 4/9/2016
        iCounter = iCounter + 1
        mdfr(iCounter) = "gesk" 'DU : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "ansl" 'DU : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "gesch" 'HU : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' IT : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "noin" '(somewhere in between) ' SE : est.
        iCounter = iCounter + 1
        mdfr(iCounter) = "noin" ' SE : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "ung" ' SE : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "st" ' SV : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "ansl" ' FR : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "oversl" ' FI : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "est" ' SE : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "est" ' SE : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "uppsk" ' SE : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "beraamde" ' NL-BE : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "anslået" ' DA : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "geschat" ' NL : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' NL-ID : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "estimé" ' FR : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' ES : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "geschätzt" 'DE : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "stimata" 'IT : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "anslått" 'DA : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "overslag" ' NL : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "estimado" ' ES : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "estimada" ' ES : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "estimado" ' PT : estimated
        iCounter = iCounter + 1
        mdfr(iCounter) = "uppskattat" ' PT : estimated
        iCounter = iCounter + 1
        dt8 = iCounter - 1

        mdfr(iCounter) = NoPunc("cal")
        iCounter = iCounter + 1
        mdfr(iCounter) = NoPunc("calculated")
        iCounter = iCounter + 1
        mdfr(iCounter) = "cal"
        iCounter = iCounter + 1
        mdfr(iCounter) = "cal."
        iCounter = iCounter + 1
        mdfr(iCounter) = "calculated"
        iCounter = iCounter + 1
        dt9 = iCounter - 1

        'This Marriage stuff is so difficult because I don't know what the
        'customs are in many of these countries (I'm not even sure of those
        'that I do know). For example I assume that in Italy, France, and
        'the Iberian peninsula, there are published banns. But in Scandinavia,
        'Holland, and Germany, I'm sure there are lists in the parish posted
        'for a certain amount of time, and no legal steps are taken until the
        'marriage is going to take place. But I don't know for sure, so I'll
        'translate the banns/bans word with a more accurate, all-purpose term
        'which might or might not be completely true, but it's better than
        'leaving it in the original language as is. The translator will just have
        'to do the best he feels is possible. 12/18/2005
        mdfr(iCounter) = "ban" ' Common Western Germanic
        iCounter = iCounter + 1
        mdfr(iCounter) = "bann" ' DE ; DK ; DA ; NO
        iCounter = iCounter + 1
        mdfr(iCounter) = "banns" ' EN
        iCounter = iCounter + 1
        mdfr(iCounter) = "gebooie" ' NL-BE ; DU ; ZA
        iCounter = iCounter + 1
        mdfr(iCounter) = "lyst i kirken" ' NO
        iCounter = iCounter + 1
        mdfr(iCounter) = "ondertrouw" ' NL
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' FR
        iCounter = iCounter + 1
        mdfr(iCounter) = "bans" ' ES
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' PT
        iCounter = iCounter + 1
        mdfr(iCounter) = "Aufgebot" ' CH ; DE
        iCounter = iCounter + 1
        mdfr(iCounter) = "pubblicazioni" ' IT
        iCounter = iCounter + 1
        mdfr(iCounter) = "lysning" ' DU
        iCounter = iCounter + 1
        mdfr(iCounter) = "lysing" ' DU
        iCounter = iCounter + 1
        mdfr(iCounter) = "proclamas de casamento" ' PT
        iCounter = iCounter + 1
        mdfr(iCounter) = "amonestaciones" ' ES
        iCounter = iCounter + 1
        mdfr(iCounter) = "lysingar" ' DE
        iCounter = iCounter + 1
        dt10 = iCounter - 1

        mdfr(iCounter) = "lic"
        iCounter = iCounter + 1
        mdfr(iCounter) = "lic."
        iCounter = iCounter + 1
        mdfr(iCounter) = "license"
        iCounter = iCounter + 1
        dt11 = iCounter - 1
        ' LowercaseDate recognises "from" only when a space follows it, and "to" only with spaces
        ' on both sides, so every entry in this group and the next must be a single word.
        mdfr(iCounter) = NoPunc("from") 'one word, not two (before punctuation removal)
        iCounter = iCounter + 1
        mdfr(iCounter) = "from" '< from
        iCounter = iCounter + 1
        mdfr(iCounter) = "fra" '? nl, da, no : from
        iCounter = iCounter + 1
        mdfr(iCounter) = "vanaf" '? nl : from
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' ES [from in the 16th century] 
        iCounter = iCounter + 1
        mdfr(iCounter) = "de" ' FR : from
        iCounter = iCounter + 1
        mdfr(iCounter) = "lähde" ' FI : from
        iCounter = iCounter + 1
        mdfr(iCounter) = "von" ' CH : from
        iCounter = iCounter + 1
        mdfr(iCounter) = "dal" ' IT : from
        iCounter = iCounter + 1
        mdfr(iCounter) = "frå" ' NO : from
        iCounter = iCounter + 1
        mdfr(iCounter) = "desde" ' PT : from ; ES : from
        iCounter = iCounter + 1
        mdfr(iCounter) = "från" ' SE : from (20th century)
        iCounter = iCounter + 1
        dt12 = iCounter - 1

        mdfr(iCounter) = NoPunc("to") 'one word, not two (before punctuation removal)
        iCounter = iCounter + 1
        mdfr(iCounter) = "to" 'En to (2-27-2012)
        iCounter = iCounter + 1
        mdfr(iCounter) = "til" ' DK ; NO ; SE ; DA : to
        iCounter = iCounter + 1
        mdfr(iCounter) = "tot" ' NL : to
        iCounter = iCounter + 1
        mdfr(iCounter) = "jusqu'à" ' FR : to
        iCounter = iCounter + 1 '3/6/2016
        mdfr(iCounter) = "asti" ' IT : to
        iCounter = iCounter + 1
        mdfr(iCounter) = "bis" ' DU : to
        iCounter = iCounter + 1
        mdfr(iCounter) = "a" ' ES : to
        iCounter = iCounter + 1
        mdfr(iCounter) = "till" ' NO : to
        iCounter = iCounter + 1
        mdfr(iCounter) = "xxx" ' PT : to
        iCounter = iCounter + 1
        ' Unlike the other boundaries, dt13 is taken before subtracting one, and iCounter is then
        ' advanced again. So the slot at index dt13 gets no entry here, and the int group starts
        ' at dt13 + 1.
        dt13 = iCounter '3/6/2016
        iCounter = iCounter + 1

        mdfr(iCounter) = NoPunc("int")
        iCounter = iCounter + 1
        mdfr(iCounter) = "int"
        ' dt14 is the index of the last written entry, "int", so the table fills indices 0 to
        ' dt14.
        dt14 = iCounter    '3/6/2016
    End Sub
    Public Function ParseDateWeird(ByVal idt As String, ByVal stdt As String) As Integer
        Dim j As Integer
        Dim dummy(10) As String 'MM/YY/DD --or-- DD/YY/MM --or-- VD/MM/YY(YY) --or-- MM/YY --or-- YY/DD --or-- ?/MM --or- D/? 'Gets interpreted by Load_Gedcom_Database.sub
        j = 0
NotValid_______:
        ParseDateWeird = j
        Exit Function
    End Function
    'This sub removes all non-numeric characters
    Public Sub StripNonNumbers(ByRef s As String)
        Dim c As Integer
        Dim ii As Integer
        If Len(s) Then
            ii = 1
            Do While ii <= Len(s)
                c = Asc(Mid(s, ii, 1))
                If c < 48 Or c > 57 Then
                    s = Left(s, ii - 1) & Mid(s, ii + 1)
                Else
                    ii = ii + 1
                End If
            Loop
        End If
    End Sub
    Public Function DayOfYear(ByVal iYYYY As Integer, ByVal iMM As Integer, ByVal iDD As Integer) As Integer
        Dim MyNumber As Integer
        'Returns the Day Of The Year (2.29 is 60, 4.1 is 92)
        'Pass Me the integers Year, Month, Day
        DayOfYear = iDD
        ' This adds the lengths of the months before iMM using LastDayOfMonth's leap rule, so
        ' 1900-03-01 gives 60 and 2000-03-01 gives 61. With iMM of 1 or less the loop does not run
        ' and the result is iDD.
        For MyNumber = 1 To iMM - 1
            DayOfYear = DayOfYear + LastDayOfMonth(iYYYY, MyNumber)
        Next MyNumber
    End Function
    Public Function LastDayOfMonth(ByVal yr As Long, ByVal mth As Long) As Integer
        ' Any mth outside 1 to 12, including 0, falls through to 31.
        If mth = 4 Or mth = 6 Or mth = 9 Or mth = 11 Then 'Thirty days hath September,
            LastDayOfMonth = 30 ' April, June and November
        ElseIf mth = 2 Then 'All the rest have thirty-one Excepting February alone
            ' Leap years are the years divisible by 4 except exactly 1700, 1800 and 1900, so 1600
            ' and 2000 count as leap.
            If yr Mod 4 = 0 Then ' Which hath but 28 days clear, And 29 in each leap year 
                If yr = 1700 Or yr = 1800 Or yr = 1900 Then
                    LastDayOfMonth = 28 'Calendar 1700, 1800, 1900 exception
                Else
                    LastDayOfMonth = 29
                End If
            Else
                LastDayOfMonth = 28
            End If
        Else
            LastDayOfMonth = 31
        End If
    End Function
    Public Function GetMonthName(ByVal mth As Long) As String
        ' Month 0 stands for an unknown month and gives an empty name.
        If mth = 0 Then
            GetMonthName = ""
        ElseIf TranslatedReport_ Then
            GetMonthName = rptWord_(mth + 232)
        Else
            GetMonthName = MonthName2(mth, 1)
        End If
    End Function

    Public Function OhToZero(ByVal s As String) As String
        Dim s2 As String
        Dim i As Integer
        s2 = s
        ' Only a capital O is replaced, so "19O5" gives "1905" while "19o5" is unchanged.
        For i = 1 To Len(s2)
            'Replaces an O with a 0
            If Mid(s2, i, 1) = "O" Then Mid$(s2, i, 1) = "0"
        Next
        OhToZero = s2
    End Function
    '-------------------- TRIMNUMBER FUNCTION --------------------------------------------------------------
    'PURPOSE: Removes trailing and leading zeroes --called by getDate in LoadGEDCOMdatabase module
    '  INPUT: Any string representing a number (must be done before SortDate assigned or buggy)
    ' OUTPUT: The string without trailing and leading zeroes (called ss$ when returned to LoadGEDCOMdatabase)
    '---------------------------------------------------------------------------------------------------------
    Public Function TrimNumber(ByVal ss As String) As String
        If Len(ss) = 0 Then Return ""
        Dim s As String
        s = ss
        'Remove zeroes at beginning of string
        While Left(s, 1) = "0"
            s = Mid(s, 2)
        End While
        If InStr(s, ".") Then
            'Remove zeroes at end of string
            While Right(s, 1) = "0"
                s = Left(s, Len(s) - 1)
            End While
        End If
        ' This drops a point left bare by the trailing-zero loop, as in "2." from "2.00".
        If Right(s, 1) = "." Then s = Left(s, Len(s) - 1)
        TrimNumber = s
    End Function
    '--------------------------------- LOWERCASEDATE FUNCTION ------------------------------------------------
    'PURPOSE: Turns the many case variations of date descriptors and keywords into one standard one.
    '         Called by GetDate in LoadGedcomDatabase module
    '  INPUT: A date with a prefix of all the variations on abt, cir, bef, etc.
    ' OUTPUT: A standardized date
    '---------------------------------------------------------------------------------------------------------
    Public Function LowercaseDate(ByVal TheDate As String) As String
        'This Public Function takes any form of suffix to a date such as "cir", "Cir.", "about", "APPROX.", and converts
        'the suffix to a global string. For now, it converts any suffix found to
        '"abt", "cir", "aft", or "bef", just like GEDCOM standards.
        Dim s As String
        ' Each check compares the first three letters regardless of case and overwrites only those
        ' letters with the Mid statement, leaving the rest as is, so "ABT. 1850" becomes "abt.
        ' 1850". No word boundary is required after the prefix.
        s = TheDate
        ' This relies on NoPunc returning "abt", "cir" and the others unchanged, so each prefix is
        ' three characters long.
        If UCase(Left(s, Len(NoPunc("abt")))) = UCase(NoPunc("abt")) Then Mid(s, 1, Len(NoPunc("abt"))) = NoPunc("abt")
        If UCase(Left(s, Len(NoPunc("cir")))) = UCase(NoPunc("cir")) Then Mid(s, 1, Len(NoPunc("cir"))) = NoPunc("cir")
        If UCase(Left(s, Len(NoPunc("bef")))) = UCase(NoPunc("bef")) Then Mid(s, 1, Len(NoPunc("bef"))) = NoPunc("bef")
        If UCase(Left(s, Len(NoPunc("aft")))) = UCase(NoPunc("aft")) Then Mid(s, 1, Len(NoPunc("aft"))) = NoPunc("aft")
        If UCase(Left(s, Len(NoPunc("bet")))) = UCase(NoPunc("bet")) Then Mid(s, 1, Len(NoPunc("bet"))) = NoPunc("bet")

        'This next part will change any case variation of FROM and TO into "from" "to"
        'So very important that the InitDateModifiers sub has only one word (no spaces) for
        'each of these words.
        If UCase(Left(s, Len("from") + 1)) = UCase("from") & " " Then Mid(s, 1, Len("from")) = "from"
        ' Only the first " to " found is rewritten, and all four of its characters, both spaces
        ' included, are replaced.
        If InStr(UCase(s), " " & UCase("to") & " ") Then Mid(s, InStr(UCase(s), " " & UCase("to") & " "), Len("to") + 2) = " to "
        LowercaseDate = s
    End Function
    '--------------------------------------------------------------------------------------------------
    'This Public Function takes a SortDate and returns a later date given the number of days late.
    'Months are counted as 30 days and years as 365 days.
    'Any SortDate more than 8 characters is an error
    Public Function SortDatePlusSpecifiedDays(ByVal lSD As Long, ByVal lNumDays As Long) As Long
        Dim iSDyr As Long 'Year
        Dim iSDmth As Integer 'Month
        Dim iSDday As Integer ' Day
        Dim iRemDays As Integer
        Dim iMyNumMonths As Integer
        Dim iMyNumYears As Integer
        Dim iNumDays As Long
        Dim iSign As Integer ' -1 or 0
        iNumDays = Math.Abs(lNumDays)
        ' For a Long, Nothing is 0, so a zero sort date comes back as 0.
        If lSD = Nothing Then Return Nothing
        If iNumDays = 0 Then Return lSD

        ' iSign is 0 for a forward shift and -1 for a backward one, and VB reads -1 as True in the
        ' If tests below.
        iSign = If(lNumDays < 0, -1, 0)
        ' The sort date is YYYYMMDD. Padding to eight digits lets a year under 1000 split
        ' correctly: 5010203 becomes "05010203", year 501. A negative sort date carries its sign
        ' on the whole number and marks a negative year.
        Dim sSD As String : sSD = Right$("00000000" & Math.Abs(lSD), 8)
        iSDyr = iVal(Left(sSD, 4))
        iSDmth = iVal(Mid(sSD, 5, 2))
        iSDday = iVal(Mid(sSD, 7, 2))
        If lSD < 0 Then iSDyr = -iSDyr
        ' The shift is split into 365-day years, then 30-day months, then days. Example: 18500115
        ' plus 400 days is 1 year, 1 month and 5 days, giving 18510220. Exactly 365 days is not
        ' above 365, so it becomes 12 months and 5 days, and the month carry below turns that into
        ' a year: 18500115 gives 18510120.
        If iNumDays > 365 Then 'More than one year?
            'Get the number of years with the remainder
            If iSign Then iMyNumYears = -iNumDays \ 365 Else iMyNumYears = iNumDays \ 365
            'Change iImDays to whatever is left over
            If iMyNumYears Then iNumDays = iNumDays - Math.Abs(iMyNumYears) * 365
        End If
        If iNumDays > 30 Then 'If not, is it more than one month?
            'Get the number of months with the remainder
            If iSign Then iMyNumMonths = -iNumDays \ 30 Else iMyNumMonths = iNumDays \ 30
            'Change iImDays to whatever is left over
            If iMyNumMonths Then iNumDays = iNumDays - Math.Abs(iMyNumMonths) * 30
        End If
        'Now tally the months and days
        If iSign Then
            iRemDays = -iNumDays
        Else
            iRemDays = iNumDays
        End If
        iSDday = iSDday + iRemDays 'Is 0 if the number of days does not overlap a month
        iSDmth = iSDmth + iMyNumMonths 'Is 0 if the number of days does not overlap a year
        iSDyr = iSDyr + iMyNumYears 'Is 0 if the number of days does not overlap a century
        ' Days are normalised against 30-day months and only move while the day is below 0 or
        ' above 30, so day 0 and day 30 can remain in the result.
        Do
            If iSDday < 0 Then
                iSDmth = iSDmth - 1 : iSDday = iSDday + 30
            ElseIf iSDday > 30 Then
                iSDmth = iSDmth + 1 : iSDday = iSDday - 30
            Else
                Exit Do
            End If
        Loop
        'Make sure that the long variable is valid if negative
        If iSDmth < 1 Then
            iSDyr = iSDyr - 1 : iSDmth = iSDmth + 12
        ElseIf iSDmth > 12 Then
            iSDyr = iSDyr + 1 : iSDmth = iSDmth - 12
        End If
        ' Each part is written as its absolute value and the sign goes back in front of the whole
        ' string, matching the input form.
        sSD = Right$("0000" & Math.Abs(iSDyr), 4) & Right$("00" & Math.Abs(iSDmth), 2) & Right$("00" & Math.Abs(iSDday), 2)

        If iSDyr < 0 Then sSD = "-" & sSD
        Return lVal(sSD)
    End Function
    'Similar to public function sInst
    Public Function NoPunc(ByVal s As String) As String
        Dim s2 As String
        ' Only trailing spaces and trailing . , : ; - are removed; leading and inner punctuation
        ' stays, so "f.Kr." becomes "f.kr". Empty input comes back empty.
        s2 = RTrim(s)
' The label loop repeats until the last character is none of the five marks, so "abt.-," loses all
' three.
dowhile_______:
        If Right(s2, 1) = "." Or _
            Right(s2, 1) = "," Or _
            Right(s2, 1) = ":" Or _
            Right(s2, 1) = ";" Or _
            Right(s2, 1) = "-" Then
            s2 = LCase(Left(s2, Len(s2) - 1))
            GoTo dowhile_______
        Else
            NoPunc = s2
            Exit Function
        End If
    End Function
    'Determines, with settings and 2 of 3 values filled in, the Day, Month, or Year
    'Returns 1 upon success, -1 when a month name cannot be recognised.
    Public Function SetDMY(ByRef TheDay As Long, ByRef TheMonth As Long, ByRef TheYear As Long, ByVal Part1 As String, ByVal Part2 As String, ByVal Part3 As String) As Integer
        'Assumption 1. When part 2 is all letters, it's a month
        'Assumption 2. When the year is greater than 31, it's the year
        'Assumption 3. 3rd number greater than second is always the year, taking laziness into account!
        Dim Num1 As Single 'We have to accommodate all numbers here, including
        Dim Num2 As Single 'Fractions of a day (2 1/2 days, 3.5 days, etc.)
        Dim Num3 As Single
        Dim iNumOfMMM As Integer
        ' A part whose value reads as 0 is taken to be a month name and handed to NumOfMMM. The
        ' tests below are ordered so that forms with a year above 31 or a month name are tried
        ' before the plain numeric ones.
        Num1 = sVal(Part1)
        Num2 = sVal(Part2)
        ' The Num values are Single, and storing them in the Long outputs rounds to nearest with
        ' halves to even, so 3.5 gives 4 and 2.5 gives 2.
        Num3 = sVal(Part3)
        'Assumption: number greater than 31 is a year
        If Num1 > 31 And Num2 = 0 And Num3 < 32 Then
            'Format is YYYY-(M)M-DD because YYYY still > 31 even val()
            TheYear = Num1
            iNumOfMMM = NumOfMMM(Part2)
            If iNumOfMMM Then TheMonth = iNumOfMMM Else GoTo ExitFailure_____
            TheDay = Num3
        ElseIf Num1 > 31 And Num2 > 0 And Num3 > 0 And Num3 < 32 Then
            'Format is YYYY-MM-DD (12/16/2023)
            TheYear = Num1
            TheMonth = Num2
            TheDay = Num3

        ElseIf Num1 = 0 And Num2 > 0 And Num3 > 31 Then
            'Format is DD-MMM-YYYY
            iNumOfMMM = NumOfMMM(Part1)
            If iNumOfMMM Then TheMonth = iNumOfMMM Else GoTo ExitFailure_____
            TheDay = Num2
            TheYear = Num3
        ElseIf Num1 >= 32 And Num2 > 0 And Num2 < 32 And Num3 = 0 Then
            'Format is YYYY-DD-MM
            iNumOfMMM = NumOfMMM(Part3)
            If iNumOfMMM Then TheMonth = iNumOfMMM Else GoTo ExitFailure_____
            TheDay = Num2
            TheYear = Num1
        ElseIf Num1 > 0 And Num2 = 0 And Num3 > 0 Then
            'Format is DD-MMM-YY
            iNumOfMMM = NumOfMMM(Part2)
            If iNumOfMMM Then TheMonth = iNumOfMMM Else GoTo ExitFailure_____
            TheDay = Num1
            TheYear = Num3
        ElseIf DateInput_ = INPUT_MDY Then 'Input the American Way: MMDDYY (12/21/2023)
            'American format is MM/DD/YYYY
            If Num1 > 0 And Num1 < 13 And Num2 > 0 And Num2 < 32 And Num3 > 0 Then
                TheDay = Num2
                TheMonth = Num1
                TheYear = Num3
            ElseIf Num1 > 0 And Num1 < 32 And Num2 > 0 And Num2 < 13 And Num3 > 0 Then
                'European format is DD/MM/YYYY?
                TheDay = Num1
                TheMonth = Num2
                TheYear = Num3
            End If
        Else
            If Num1 > 0 And Num1 < 32 And Num2 > 0 And Num2 < 13 And Num3 > 0 Then
                'European format is DD/MM/YYYY
                TheDay = Num1
                TheMonth = Num2
                TheYear = Num3
            ElseIf Num1 > 0 And Num1 < 13 And Num2 > 0 And Num2 < 32 And Num3 > 0 Then
                'American format is MM/DD/YYYY
                TheDay = Num2
                TheMonth = Num1
                TheYear = Num3
            End If
        End If
        SetDMY = 1
        Exit Function
ExitFailure_____:
        SetDMY = -1
    End Function
    ' Purpose: to figure the difference of days of two months --> True/Biological month
    ' Input: a true date, a bio date, a bio year if leap year
    ' Output months and days difference
    Public Sub FigureDays(ByRef dday As Long, ByRef dmonth As Long, ByVal dyear As Long, ByVal dday2 As Long, ByVal dmonth2 As Long, ByVal dyear2 As Long, ByVal byear As Long)
        Dim iPrevMonth As Integer
        ' When the later day is not smaller, months and days subtract directly. Otherwise a month
        ' is borrowed and the days are counted through the end of the month before dmonth2.
        ' Example: day 20 of month 3 to day 5 of month 5 gives 1 month and 30 - 20 + 5 = 15 days.
        If dday2 >= dday Then
            dmonth = dmonth2 - dmonth
            dday = dday2 - dday
        Else
            dmonth = dmonth2 - dmonth - 1
            iPrevMonth = dmonth2 - 1
            ' For a dmonth2 of 1 the borrowed month is December. No year is carried, so a dmonth2
            ' earlier than dmonth gives a negative month count.
            If iPrevMonth = 0 Then iPrevMonth = 12 'December of the previous year
            Select Case iPrevMonth
                Case 1, 3, 5, 7, 8, 10, 12
                    dday = 31 - dday + dday2
                    Exit Sub
                Case 2
                    ' February here follows the full Gregorian rule on byear: divisible by 400, or
                    ' by 4 and not by 100. This is separate from LastDayOfMonth's fixed list of
                    ' exceptions.
                    If (byear Mod 100 = 0 And byear Mod 400 = 0) Or (byear Mod 100 <> 0 And byear Mod 4 = 0) Then 'leap years
                        dday = 29 - dday + dday2
                        Exit Sub
                    Else
                        dday = 28 - dday + dday2
                        Exit Sub
                    End If
                Case Else
                    dday = 30 - dday + dday2
                    Exit Sub
            End Select
        End If
    End Sub
    'Converts system date to mm-dd-yyyy and string as return value
    Public Function SystemDate() As String
        ' This is always month first, then day, with hyphens, regardless of DateInput_.
        Return Format(Now, "MM-dd-yyyy")
    End Function
    'Source: http://www.vbforums.com/showthread.php?637952-Get-GMT-time-from-local-computer-time
    Public Function GetGmtTime(Optional ByVal StartingDate As Object = Nothing) As DateTime
        Dim gmtDiff As Long
        ' This is the offset in force now, and it is applied to StartingDate too, whatever time of
        ' year that date falls in.
        gmtDiff = GetGMTTimeDifference()
        If StartingDate Is Nothing Then
            GetGmtTime = DateAdd("s", -gmtDiff, Now)
        Else
            GetGmtTime = DateAdd("s", -gmtDiff, StartingDate)
        End If
    End Function
    'Returns pacific time, i.e. substracts 7 hours
    Public Function GetWebServerTime() As DateTime
        ' The round trip through text drops fractions of a second and relies on CDate reading back
        ' the current culture's general date format.
        Dim dt As DateTime = CDate(FormatDateTime(GetGmtTime(), vbGeneralDate))
        ' The offset is a fixed 7 hours, with no daylight adjustment.
        GetWebServerTime = DateAdd("h", -7, dt)
    End Function

    Public Function GetLocalTimeHere(ByVal gmtTime As DateTime) As DateTime
        Dim myDiff As Long
        myDiff = GetGMTTimeDifference()
        ' This uses the same current offset as GetGmtTime, so it undoes that function for times
        ' taken now.
        GetLocalTimeHere = DateAdd("s", myDiff, gmtTime)
    End Function
    Private Function GetGMTTimeDifference() As Long
        Dim myTZinfo As TIME_ZONE_INFORMATION
        Dim retVal As Long

        'in win98, the call returns always 0
        retVal = GetTimeZoneInformation(myTZinfo)
        ' Bias is in minutes, with UTC = local time + Bias, so the offset in seconds is -Bias *
        ' 60. A zone one hour east of Greenwich has Bias -60 and gives 3600.
        GetGMTTimeDifference = (-myTZinfo.Bias) * 60
        ' A return of 2 means daylight time is in effect. DaylightBias, usually -60, is then
        ' subtracted, turning 3600 into 7200.
        If retVal = TIME_ZONE_ID_DAYLIGHT Then 'daylight saving time in effect
            ' A wMonth of 0 means the zone defines no daylight changeover, so no daylight bias is
            ' applied.
            If myTZinfo.DaylightDate.wMonth <> 0 Then

                'This function is still not secured to get it right
                'Expect errors for changes like this year, when
                'DST in Europe is to be changed to be synchronous
                'with the US, to be active from begin of Oct. to
                'end of Mar.

                'If win98, do something better here, as the function
                'will have returned 0, even though it is the
                'hour time zone -> DST in effect.

                GetGMTTimeDifference = GetGMTTimeDifference - (myTZinfo.DaylightBias * 60)
            End If
        End If
    End Function
End Module
