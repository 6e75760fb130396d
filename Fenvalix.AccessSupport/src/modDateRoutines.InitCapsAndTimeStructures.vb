' Reformats names and place text into initial capitals and builds ordinal number strings. InitCaps
' lowercases letters, capitalizes the first letter after each separator, applies a Mc prefix rule
' and restores Roman numeral suffixes. When the caller flags a location, it then hands the result
' to InitCapLocation. InitCapLocation writes abbreviation spellings from the module tables
' StateAbrv_ and MiscAbrv_ over characters in place, so the string length never changes. All
' letter tests go through UpperCaseLetter and LowerCaseLetter, which work on single-byte character
' codes.
Partial Public Module modDateRoutines

#Region "Declarations"
#End Region

#Region "Win32 decs"
	Private Structure TIME_ZONE_INFORMATION
		Public Bias As Long
		Public StandardName() As Integer
		Public StandardDate As SYSTEMTIME
		Public StandardBias As Long
		Public DaylightName() As Integer
		Public DaylightDate As SYSTEMTIME
		Public DaylightBias As Long
	End Structure

	Private Structure SYSTEMTIME
		Public wYear As Integer
		Public wMonth As Integer
		Public wDayOfWeek As Integer
		Public wDay As Integer
		Public wHour As Integer
		Public wMinute As Integer
		Public wSecond As Integer
		Public wMilliseconds As Integer
	End Structure

#End Region
	
	'Convert strings to init caps format.
	Function InitCaps(ByVal ss As String, DoingLocation As Integer, FromApply As Integer) As String
		Dim name As String, I As Integer, wasSpace As Integer
		Dim lastChar As String, nameLen As Integer
		Dim lastAsc As Integer, testString As String
		Dim lastInit As String, firstPos As Integer, total As Integer
		Dim usc As String
		
		nameLen = Len(ss)
		If nameLen = 0 Then
			InitCaps = ""
			Exit Function
		End If
		
		name = ss
		
		' Characters after which the next letter is capitalized; if the text starts with one of
		' these, its first character is not forced to upper case.
		lastInit = " .,()[]<>{}!@#$%^&*:;/\-=+*" & QUOTE
		
		If ForceInit_ Then name = LCase(name)
		
		' With FromApply 0, text containing any upper-case letter, or more than one lower-case
		' letter, is returned untouched as ss; with ForceInit_ set the scan sees the lowered copy,
		' so two lower-case letters are enough to return the original.
		If FromApply = 0 Then
			wasSpace = 0
			For I = 1 To nameLen
				lastChar = Mid(name, I, 1)
				lastAsc = Asc(lastChar)
				If UpperCaseLetter(lastAsc) Then
					InitCaps = ss
					Exit Function
				ElseIf LowerCaseLetter(lastAsc) Then 
					If wasSpace > 0 Then
						InitCaps = ss
						Exit Function
					Else
						wasSpace = CInt(True)
					End If
				End If
			Next 
		End If
		
		' Text made only of I, V and X in any case is taken as a Roman numeral and returned in
		' capitals, e.g. "iv" gives "IV".
		total = CInt(True)
		testString = UCase(name)
		For I = 1 To nameLen
			usc = Mid(testString, I, 1)
			
			If usc <> "I" And usc <> "X" And usc <> "V" Then
				total = 0
				Exit For 
			End If
		Next 
		
		If total Then
			InitCaps = testString
			Exit Function
		End If
		
		lastChar = Left(name, 1)
		If InStr(lastInit, lastChar) Then
			firstPos = 1
		Else
			firstPos = 2
			Mid(name, 1, 1) = UCase(lastChar)
		End If
		
		For I = firstPos To nameLen
			lastChar = Mid(name, I, 1)
			'If it is an init character, skip it.
			If InStr(lastInit, lastChar) Then
				I = I + 1
				For wasSpace = I To Len(name)
					usc = Mid(name, wasSpace, 1)
					lastAsc = Asc(usc)
					If UpperCaseLetter(lastAsc) Then
						wasSpace = wasSpace + 1
						Exit For 
					ElseIf LowerCaseLetter(lastAsc) Then 
						testString = UCase(Chr(lastAsc))
						Mid(name, wasSpace, 1) = testString
						wasSpace = wasSpace + 1
						Exit For 
					End If
				Next 
				I = wasSpace - 1
			Else
				lastAsc = Asc(lastChar)
				If UpperCaseLetter(lastAsc) Then
					testString = LCase(Chr(lastAsc))
					Mid(name, I, 1) = testString
				End If
			End If
		Next 
		'McFoobar logic.
		If Left(name, 2) = "Mc" And Len(name) > 2 Then
			Mid(name, 3, 1) = UCase(Mid(name, 3, 1))
			If InStr(name, " ") = 0 Then name = Left(name, 3) & LCase(Mid(name, 4))
		End If
		
		' Restores Roman suffixes that the capitalizing pass turned into "Ii", "Iv" and similar,
		' at the end or between spaces, e.g. "John Smith Iv" becomes "John Smith IV".
		I = InStr(name, "I")
		If I Then
			If Right(name, 2) = "Ii" Then name = Left(name, Len(name) - 1) & "I"
			If Right(name, 3) = "Iii" Then name = Left(name, Len(name) - 2) & "II"
			If Right(name, 2) = "Iv" Then name = Left(name, Len(name) - 1) & "V"
			If Right(name, 2) = "Ix" Then name = Left(name, Len(name) - 1) & "X"
			
			I = InStr(name, " Ii ")
			If I Then Mid(name, I + 2, 1) = "I"
			I = InStr(name, " Iii ")
			If I Then Mid(name, I + 2, 2) = "II"
			I = InStr(name, " Iv ")
			If I Then Mid(name, I + 2, 1) = "V"
			I = InStr(name, " Ix ")
			If I Then Mid(name, I + 2, 1) = "X"
		End If
		
		I = InStr(name, "V")
		If I Then
			If Right(name, 2) = "Vi" Then name = Left(name, Len(name) - 1) & "I"
			If Right(name, 3) = "Vii" Then name = Left(name, Len(name) - 2) & "II"
			If Right(name, 4) = "Viii" Then name = Left(name, Len(name) - 3) & "III"
			
			I = InStr(name, " Vi ")
			If I Then Mid(name, I + 2, 1) = "I"
			I = InStr(name, " Vii ")
			If I Then Mid(name, I + 2, 2) = "II"
			I = InStr(name, " Viii ")
			If I Then Mid(name, I + 2, 3) = "III"
		End If
		
		I = InStr(name, "X")
		If I Then
			If Right(name, 2) = "Xi" Then name = Left(name, Len(name) - 1) & "I"
			If Right(name, 3) = "Xii" Then name = Left(name, Len(name) - 2) & "II"
			If Right(name, 4) = "Xiii" Then name = Left(name, Len(name) - 3) & "III"
			
			I = InStr(name, " Xi ")
			If I Then Mid(name, I + 2, 1) = "I"
			I = InStr(name, " Xii ")
			If I Then Mid(name, I + 2, 2) = "II"
			I = InStr(name, " Xiii ")
			If I Then Mid(name, I + 2, 3) = "III"
		End If
		
		' Only -1 (True) runs the location pass, which edits name through its ByRef parameter.
		If DoingLocation = -1 Then InitCapLocation(name)
		
		InitCaps = name
		
	End Function

	''' <summary>
	''' Tests run on the upper-case copy ss, but changes are written into s at the same positions.
	''' </summary>
	Public Sub InitCapLocation(ByRef s As String)
		Dim Found, Pos, I, L, wasOK, AbrvPos, NextPos As Long, nameLen As Long
		Dim Checks, Temp, ss As String

		nameLen = Len(s)
		If Len(s) = 0 Then Exit Sub

		ss = UCase(s)

		' Looks for the first letter pair not followed by a third letter, skipping past longer
		' runs. Finding one jumps to NoMcDonald, and the sub ends after that pair, so the
		' misc-abbreviation pass runs only when no such pair is found.
		For I = 1 To nameLen - 1
			If UpperCaseLetter(Asc(Mid(ss, I, 1))) Then
				If UpperCaseLetter(Asc(Mid(ss, I + 1, 1))) Then
					If I + 2 > nameLen OrElse Not UpperCaseLetter(Asc(Mid(ss, I + 2, 1))) Then
						GoTo NoMcDonald
					End If
					For Found = I + 3 To nameLen - 2
						If Not UpperCaseLetter(Asc(Mid(ss, Found, 1))) Then Exit For
					Next 
					If Found > nameLen - 2 Then Exit For
					I = Found
				Else
					I = I + 1
				End If
			End If
		Next

		'Look for misc abbreviations.
		For I = 0 To 5
			L = Len(MiscAbrv_(I))
			Found = 1
			Do
				Pos = InStr(Mid(ss, Found), MiscAbrv_(I))
				If Pos <= 0 Then Exit Do
				wasOK = -1
				AbrvPos = Found + Pos - 1
				If Pos > 1 Then
					If UpperCaseLetter(Asc(Mid(ss, AbrvPos - 1, 1))) Then wasOK = CInt(False)
				End If
				If wasOK = CInt(True) Then
					NextPos = AbrvPos + L
					If NextPos <= nameLen Then
						If UpperCaseLetter(Asc(Mid(ss, NextPos, 1))) Then wasOK = CInt(False)
					End If
					If wasOK = CInt(True) Then
						Mid(s, AbrvPos, L) = MiscAbrv_(I)
					End If
				End If
				NextPos = AbrvPos + L
				If NextPos > nameLen - 2 Then Exit Do
				Found = NextPos
			Loop
		Next 

		Exit Sub

NoMcDonald:
		Checks = Mid(ss, I, 2)
		' MT followed by a period is left unchanged.
		If Checks = "MT" AndAlso I + 2 <= Len(ss) AndAlso Mid(ss, I + 2, 1) = "." Then
			GoTo NoAbrv
		End If

		'Ambiguous state abbreviations must stand alone between commas.
		If Checks = "CO" Or Checks = "IN" Or Checks = "OR" Or Checks = "ON" Or
			Checks = "LA" Then
			' E.g. in "Portland, or" the pair OR has a comma before it and only the end after it,
			' so it passes; in "Portland or" the D before the space sends it to NoAbrv.
			If I > 1 Then
				For Found = I - 1 To 1 Step -1
					Temp = Mid(ss, Found, 1)
					If Temp = " " Then Continue For
					If Temp = "," Then Exit For
					GoTo NoAbrv
				Next 
			End If
			For Found = I + 2 To nameLen
				Temp = Mid(ss, Found, 1)
				If Temp = " " Then Continue For
				If Temp = "," Then Exit For
				GoTo NoAbrv
			Next
		End If

		' The pair is overwritten with the two characters at its first match in StateAbrv_; pairs
		' not found there are left unchanged.
		Pos = InStr(StateAbrv_, Checks)
		If Pos > 0 Then Mid(s, I, 2) = Mid(StateAbrv_, Pos, 2)
NoAbrv:
	End Sub

	''' <summary>
	''' Returns -1 (True) or 0, so results work directly in If tests; the codes above 127 extend the
	''' test beyond A–Z.
	''' </summary>
	Public Function UpperCaseLetter(k As Integer) As Integer
		If (k >= 65 And k <= 90) Or k = 138 Or k = 159 Or (k >= 192 And k <= 214) Or (k >= 216 And k <= 222) Then UpperCaseLetter = -1 Else UpperCaseLetter = 0
	End Function

	''' <summary>
	''' Same -1/0 convention as UpperCaseLetter.
	''' </summary>
	Public Function LowerCaseLetter(k As Integer) As Integer
		If (k >= 97 And k <= 122) Or k = 154 Or (k >= 224 And k <= 246) Or (k >= 248 And k <= 255) Then LowerCaseLetter = -1 Else LowerCaseLetter = 0
	End Function


	''' <summary>
	''' Indexes NumOrd_ by the last two digits when they are 20 or less, else by the last digit: 112
	''' uses NumOrd_(12), 23 uses NumOrd_(3).
	''' </summary>
	Public Function NumberSuffix(num As Integer) As String
		'Returns the number with its ordinal suffix.

		Dim StrNum(21) As String
		Dim lDays As String
		Dim lDay As String
		lDay = CStr(num)
		lDays = Right(lDay, 2)

		If CInt(Val(lDays)) > 20 Then
			NumberSuffix = lDay & NumOrd_(CInt(Val(Right(lDays, 1))))
		Else
			NumberSuffix = lDay & NumOrd_(CInt(Val(lDays)))
		End If
	End Function

End Module
