' Turns a database version string into a member of eFenvalixVersion, whose implicit numbering
' follows release order so that versions can be compared as numbers. ClzVersionParser matches the
' whole string in a Select Case, folds three 2.0.x strings into v200, and returns v99 for any
' string it does not know. The two constants at the end hold the current version in both forms,
' and the parser reads the string form. The pair and the parser's v348 case must therefore change
' together.
Option Explicit On

Public Module modVersionInfo
    ''' <summary>
    ''' Members without an explicit value count up from 0: v200 is 0, v210 is 1, v301 is 2, and so
    ''' on up to v348 at 49 and v349 at 50. A new version must go after v349 and before v99, because
    ''' inserting one earlier shifts every later value.
    ''' </summary>
    Public Enum eFenvalixVersion   'sequential definition of Fenvalix versions
        v200        'version 2.0.0
        v210        's/b "2.1.0"
        v301        'version 3.0.1 for beta
        v302
        v303
        v304
        v305
        v306        'version 3.0.6 release  2014.07.17
        v307        'version 3.0.7
        v308        'version 3.0.8
        v309        'version 3.0.9
        v310        'version 3.0.10
        v311        'version 3.0.11
        v312        'version 3.0.12
        v313        'version 3.0.13
        v314        'version 3.0.14
        v315        'version 3.0.15
        v316        'version 3.0.16
        v317        'version 3.0.17
        v318        'version 3.0.18
        v319        'version 3.0.19
        v320        'version 3.0.20
        v321        'version 3.0.21
        v322        'version 3.0.22
        v323        'version 3.0.23
        v324        'version 3.0.24
        v325        'version 3.0.25
        v326        ' versio    3.0.26
        v327        '3.27
        v328        '3.28
        v329        '3.29
        v330        '3.30
        v331        '3.31
        v332        '3.32
        v333        '3.33
        v334        '3.34
        v335        '3.35
        v336        '3.36
        v337        '3.37
        v338        '3.38
        v339        '3.39
        v340        '3.40
        v341        '3.41  started 2020, and updated version number to align with DB copy number
        v342        '3.42
        v343        '3.43
        v344        '3.44
        v345        '3.45
        v346        '3.46
        v347        '3.47
        v348        '3.48

        v349        '3.49

        ''' <summary>
        ''' At 99 this member is well above the last counted member at 50, so an unrecognised
        ''' version compares as newer than every listed one.
        ''' </summary>
        v99 = 99   'no conversion - for development purposes
    End Enum

    ''' <summary>
    ''' The string must match a case exactly, so padding or another form such as "3.48.0" falls to
    ''' Case Else. A Nothing argument compares equal to an empty string, which matches no case, so
    ''' it also returns v99.
    ''' </summary>
    Public Function ClzVersionParser(ByVal sver As String) As eFenvalixVersion
        Select Case sver
            Case "2.0.0"
                ClzVersionParser = eFenvalixVersion.v200
            ' With this case and the next, three different strings map to v200, so the result
            ' cannot be turned back into the exact string it came from.
            Case "2.0.7"        'subsequent releases were still numbered "2.0.7"
                ClzVersionParser = eFenvalixVersion.v200
            Case "2.0.14"        'subsequent releases were still numbered "2.0.14"
                ClzVersionParser = eFenvalixVersion.v200
            Case "2.1.0"
                ClzVersionParser = eFenvalixVersion.v210
            Case "3.0.1"
                ClzVersionParser = eFenvalixVersion.v301
            Case "3.0.2"
                ClzVersionParser = eFenvalixVersion.v302
            Case "3.0.3"
                ClzVersionParser = eFenvalixVersion.v303
            Case "3.0.4"
                ClzVersionParser = eFenvalixVersion.v304
            Case "3.0.5"
                ClzVersionParser = eFenvalixVersion.v305
            Case "3.0.6"
                ClzVersionParser = eFenvalixVersion.v306
            Case "3.0.7"
                ClzVersionParser = eFenvalixVersion.v307
            Case "3.0.8"
                ClzVersionParser = eFenvalixVersion.v308
            Case "3.0.9"
                ClzVersionParser = eFenvalixVersion.v309
            Case "3.0.10"
                ClzVersionParser = eFenvalixVersion.v310
            Case "3.0.11"
                ClzVersionParser = eFenvalixVersion.v311
            Case "3.0.12"
                ClzVersionParser = eFenvalixVersion.v312
            Case "3.0.13"
                ClzVersionParser = eFenvalixVersion.v313
            Case "3.0.14"
                ClzVersionParser = eFenvalixVersion.v314
            Case "3.0.15"
                ClzVersionParser = eFenvalixVersion.v315
            Case "3.0.16"
                ClzVersionParser = eFenvalixVersion.v316
            Case "3.0.17"
                ClzVersionParser = eFenvalixVersion.v317
            Case "3.0.18"
                ClzVersionParser = eFenvalixVersion.v318
            Case "3.0.19"
                ClzVersionParser = eFenvalixVersion.v319
            Case "3.0.20"
                ClzVersionParser = eFenvalixVersion.v320
            Case "3.0.21"
                ClzVersionParser = eFenvalixVersion.v321
            Case "3.0.22"
                ClzVersionParser = eFenvalixVersion.v322
            Case "3.0.23"
                ClzVersionParser = eFenvalixVersion.v323
            Case "3.0.24"
                ClzVersionParser = eFenvalixVersion.v324
            Case "3.0.25"
                ClzVersionParser = eFenvalixVersion.v325
            Case "3.0.26"
                ClzVersionParser = eFenvalixVersion.v326
            ' From 3.27 on, version strings have two parts instead of three, so a string such as
            ' "3.0.27" is not recognised and returns v99.
            Case "3.27"
                ClzVersionParser = eFenvalixVersion.v327
            Case "3.28"
                ClzVersionParser = eFenvalixVersion.v328
            Case "3.29"
                ClzVersionParser = eFenvalixVersion.v329
            Case "3.30"
                ClzVersionParser = eFenvalixVersion.v330
            Case "3.31"
                ClzVersionParser = eFenvalixVersion.v331
            Case "3.32"
                ClzVersionParser = eFenvalixVersion.v332
            Case "3.33"
                ClzVersionParser = eFenvalixVersion.v333
            Case "3.34"
                ClzVersionParser = eFenvalixVersion.v334
            Case "3.35"
                ClzVersionParser = eFenvalixVersion.v335
            Case "3.36"
                ClzVersionParser = eFenvalixVersion.v336
            Case "3.37"
                ClzVersionParser = eFenvalixVersion.v337
            Case "3.38"
                ClzVersionParser = eFenvalixVersion.v338
            Case "3.39"
                ClzVersionParser = eFenvalixVersion.v339
            Case "3.40"
                ClzVersionParser = eFenvalixVersion.v340
            Case "3.41"
                ClzVersionParser = eFenvalixVersion.v341
            Case "3.42"
                ClzVersionParser = eFenvalixVersion.v342
            Case "3.43"
                ClzVersionParser = eFenvalixVersion.v343
            Case "3.44"
                ClzVersionParser = eFenvalixVersion.v344
            Case "3.45"
                ClzVersionParser = eFenvalixVersion.v345
            Case "3.46"
                ClzVersionParser = eFenvalixVersion.v346
            Case "3.47"
                ClzVersionParser = eFenvalixVersion.v347
            ' This case follows the string constant, not a literal. Select Case takes the first
            ' match, so raising CurrentFenvalixDBVersion to "3.49" would send "3.49" here as v348 and
            ' send "3.48" to v99, unless this line changes with it.
            Case modVersionInfo.CurrentFenvalixDBVersion
                ClzVersionParser = eFenvalixVersion.v348
            ' "3.49" parses to v349 even though the current-version constants still name v348.
            Case "3.49"
                ClzVersionParser = eFenvalixVersion.v349
            ' Any other string, for example "3.50", becomes v99, which has the value 99.
            Case Else
                ClzVersionParser = eFenvalixVersion.v99
        End Select
    End Function

    ''' <summary>
    ''' As a check, ClzVersionParser(CurrentFenvalixDBVersion) takes the "3.48" case and returns
    ''' v348, the same value as this constant. Changing only one constant of the pair breaks that
    ''' match.
    ''' </summary>
    Public Const eCurrentFenvalixDBVersion As eFenvalixVersion = eFenvalixVersion.v348
    Public Const CurrentFenvalixDBVersion As String = "3.48"        'string version of eFenvalixVersion enumeration

End Module
