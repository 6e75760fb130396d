' Reads every row of one document from a named table and turns each row into a string-keyed
' dictionary of detail values. Each dictionary is appended to _Details, or merged into the entry
' already last in _Details. The method first walks the reader's schema to record each column's
' name and .NET type, and to locate the PersonID and business-ID columns. Each row is then classed
' as a People or Business subject and skipped unless that class matches subjType. Column values
' are converted by type and name: kept as digits, turned into month names, or looked up through
' _Dictionaries.GetDictString in a mode chosen by column name, template code, table name or
' document type. Empty, zero and false values are left out, an unknown column name or type throws,
' and Finally releases the reader and command.
Imports System.Data.OleDb
Imports System.Windows
Imports Fenvalix.Common

Partial Public Class V3Migration

    ''' <summary>
    ''' docID filters the rows. tablename is used in the query and in two special cases.
    ''' templateCode changes how a few columns are looked up. asLastSubjLink chooses between merging
    ''' into the last _Details entry and adding new entries. subjType must equal exactly "People",
    ''' "Business" or "" for a row to be kept.
    ''' </summary>
    Private Sub AddDetailsFromTable(ByVal docID As Long, ByVal tablename As String, ByVal templateCode As Long, ByVal asLastSubjLink As Boolean, ByVal subjType As String)
        Dim cmd As OleDbCommand
        Dim reader As OleDbDataReader
        Dim sql As String
        Dim newItem As Dictionary(Of String, String)
        Dim months As List(Of String)

        ' The command uses the shared gclsDAFenvalix.Connection, and ExecuteReader runs straight
        ' away, so that connection must already be open when this method is called.
        cmd = gclsDAFenvalix.Connection.CreateCommand
        ' SELECT * makes the table's own columns drive everything below. For example, docID 42 and
        ' table tblX give "SELECT * FROM tblX WHERE DocumentID = 42".
        sql = String.Format("SELECT * FROM {0} WHERE DocumentID = {1}", tablename, docID.ToString)
        cmd.CommandText = sql
        ' From here on, the Finally block closes the reader and disposes the command, both on
        ' normal exit and when any exception is thrown while processing rows.
        reader = cmd.ExecuteReader()
        Try
        ' Index 0 holds an empty string, so a month number maps straight to its name. For example,
        ' 3 gives "March", and 0 gives "", which the callers below never store. Any number above
        ' 12 throws ArgumentOutOfRangeException.
        months = New List(Of String)(New String() {"", "January", "February", "March", "April", "May", "June", "July", "August",
            "September", "October", "November", "December"})


        ' The schema table has one row per result column, in ordinal order, with the ColumnName,
        ' ColumnOrdinal and DataType values read below.
        Dim schemaTable As DataTable = reader.GetSchemaTable
        ' fieldNames and fieldDatatypes are filled together in schema order, so position indx in
        ' both lists is column ordinal indx of the reader.
        Dim fieldNames As New List(Of String)
        Dim fieldDatatypes As New List(Of DATATYPES)
        Dim fldCount As Integer
        ' The type codes are 1 = Int16, 2 = Int32, 3 = Int64 and 4 = Double. Code 0 means the
        ' column is absent or has some other type, and then the matching ID stays -1 for every
        ' row.
        Dim personIDDataType As Byte = 0
        Dim businessIDDataType As Byte = 0
        ' -1 marks a column that was not found. That index is used only when the matching type
        ' code is nonzero.
        Dim personFldIdx As Integer = -1
        Dim businessFldIdx As Integer = -1
        Dim strType As String


        For Each row As DataRow In schemaTable.Rows
            fieldNames.Add(row("ColumnName").ToString)
            ' Names and type strings are compared exactly and case-sensitively, so a column named
            ' "personid" is not treated as the person column.
            If fieldNames.Last = "PersonID" Then
                personFldIdx = CInt(row("ColumnOrdinal"))
                strType = row("DataType").ToString
                If String.Compare(strType, "System.Int16") = 0 Then
                    personIDDataType = 1
                ElseIf String.Compare(strType, "System.Int32") = 0 Then
                    personIDDataType = 2
                ElseIf String.Compare(strType, "System.Int64") = 0 Then
                    personIDDataType = 3
                ElseIf String.Compare(strType, "System.Double") = 0 Then
                    personIDDataType = 4
                End If

            End If
            ' Both BusinessLinkedID and BusinessID write businessFldIdx, so when a table has both,
            ' the one later in schema order wins. For example, BusinessID at ordinal 3 and
            ' BusinessLinkedID at ordinal 7 leave the index at 7.
            If fieldNames.Last = "BusinessLinkedID" Then
                businessFldIdx = CInt(row("ColumnOrdinal"))
                strType = row("DataType").ToString
                If String.Compare(strType, "System.Int16") = 0 Then
                    businessIDDataType = 1
                ElseIf String.Compare(strType, "System.Int32") = 0 Then
                    businessIDDataType = 2
                ElseIf String.Compare(strType, "System.Int64") = 0 Then
                    businessIDDataType = 3
                ElseIf String.Compare(strType, "System.Double") = 0 Then
                    businessIDDataType = 4
                End If

            Else
                If fieldNames.Last = "BusinessID" Then
                    businessFldIdx = CInt(row("ColumnOrdinal"))
                    strType = row("DataType").ToString
                    If String.Compare(strType, "System.Int16") = 0 Then
                        businessIDDataType = 1
                    ElseIf String.Compare(strType, "System.Int32") = 0 Then
                        businessIDDataType = 2
                    ElseIf String.Compare(strType, "System.Int64") = 0 Then
                        businessIDDataType = 3
                    ElseIf String.Compare(strType, "System.Double") = 0 Then
                        businessIDDataType = 4
                    End If

                End If

            End If
            ' Every column must map to one of these seven types. Any other .NET type, such as
            ' System.Decimal, throws before a single row is read.
            Select Case row("DataType").ToString
                Case "System.Int16"
                    fieldDatatypes.Add(DATATYPES.dtInt16)
                Case "System.Int32"
                    fieldDatatypes.Add(DATATYPES.dtInt32)
                Case "System.Boolean"
                    fieldDatatypes.Add(DATATYPES.dtBool)
                Case "System.String"
                    fieldDatatypes.Add(DATATYPES.dtStr)
                Case "System.DateTime"
                    fieldDatatypes.Add(DATATYPES.dtDateTime)
                Case "System.Double"
                    fieldDatatypes.Add(DATATYPES.dtDouble)
                Case "System.Byte[]"
                    fieldDatatypes.Add(DATATYPES.dtBinary)
                Case Else
                    Throw New Exception(String.Format("Unexpected Data Type in document processing: {0}", row("DataType").ToString))

            End Select

        Next

        ' fldCount bounds the per-row loop and equals the number of schema rows.
        fldCount = fieldNames.Count
        Dim dt As DATATYPES
        ' month is only scratch space for the string Month column. Its value carries over between
        ' rows but is reassigned before each use.
        Dim month As Integer = 0
        Dim theString As String


        ' DocumentTypeID is declared outside the While loop, so it keeps the last value read, even
        ' across rows. ParishID lookups depend on it.
        Dim DocumentTypeID As Integer = 0

        ' Each Read moves to the next row of this document, and each row is checked and converted
        ' separately.
        While reader.Read
            Dim subjectType As String = ""
            Dim peopleID As Integer = -1
            Dim businessID As Integer = -1

            ' Following is code necessary to set the Subject Link correctly
            Select Case personIDDataType
                ' When personIDDataType is 0, no Case matches and peopleID stays -1. For Double,
                ' CInt rounds to nearest with halves to even: 7.5 gives 8 and 6.5 gives 6. CInt of
                ' a value outside the Int32 range throws OverflowException.
                Case 1
                    peopleID = reader.GetInt16(personFldIdx)
                Case 2
                    peopleID = reader.GetInt32(personFldIdx)
                Case 3
                    peopleID = CInt(reader.GetInt64(personFldIdx))
                Case 4
                    peopleID = CInt(reader.GetDouble(personFldIdx))


            End Select

            ' A null business ID leaves businessID at -1, so that row cannot be classed as
            ' Business.
            Select Case businessIDDataType
                Case 1
                    If Not reader.IsDBNull(businessFldIdx) Then
                        businessID = reader.GetInt16(businessFldIdx)
                    End If
                Case 2
                    If Not reader.IsDBNull(businessFldIdx) Then

                        businessID = reader.GetInt32(businessFldIdx)
                    End If
                Case 3
                    If Not reader.IsDBNull(businessFldIdx) Then
                        businessID = CInt(reader.GetInt64(businessFldIdx))
                    End If

                Case 4
                    If Not reader.IsDBNull(businessFldIdx) Then

                        businessID = CInt(reader.GetDouble(businessFldIdx))
                    End If
            End Select


            ' The person test comes first, so a row with both IDs counts as People. PersonID 0
            ' also counts, because the test is > -1. For example, PersonID 12 with BusinessID 5
            ' gives "People", and PersonID -1 with BusinessID 5 gives "Business".
            If peopleID > -1 Then
                subjectType = "People"
            ElseIf businessID > -1 Then
                subjectType = "Business"
            End If

            ' The comparison is case-sensitive. A row with neither ID keeps subjectType "" and
            ' passes only when subjType is also "". Continue skips the row before any column is
            ' read.
            If String.Compare(subjectType, subjType) <> 0 Then
                Continue While
            End If


            ' In merge mode every matching row writes into the dictionary already at the end of
            ' _Details. _Details must hold at least one entry before this call, or Last throws
            ' InvalidOperationException. When several rows match, they all merge into that one
            ' entry. Every branch checks ContainsKey before Add, so a second value for the same key
            ' keeps the first value. Some branches also log the rest.
            If asLastSubjLink Then
                ' Use last link to populate the Document Detail
                newItem = _Details.Last
            Else
                ' Outside merge mode, each row that passes gets its own dictionary, which is
                ' appended to _Details after the column loop.
                newItem = New Dictionary(Of String, String)
            End If

            ' indx is both the list position and the reader ordinal, so reader(indx) and
            ' fieldNames(indx) refer to the same column.
            For indx As Integer = 0 To fldCount - 1
                dt = fieldDatatypes(indx)
                Select Case dt
                    Case DATATYPES.dtStr
                        Select Case fieldNames(indx)
                            ' RepositoryID is matched only so that the Case Else below does not
                            ' store it. The column is read nowhere.
                            Case "RepositoryID"
                            ' A string Month column can hold a month name or a month number.
                            Case "Month"
                                Dim temp As Object
                                Dim strValue As String
                                temp = reader(indx)
                                strValue = SetToString(temp)
                                ' Text longer than two characters is stored as it is; for example,
                                ' "March" stays "March". Shorter non-empty text must be a number.
                                ' "3" becomes "March", "0" maps to "" and is dropped, "13" throws
                                ' ArgumentOutOfRangeException, and "ab" throws FormatException
                                ' from Integer.Parse.
                                If Not String.IsNullOrEmpty(strValue) And strValue.Length > 2 Then
                                    If Not newItem.ContainsKey(fieldNames(indx)) Then newItem.Add(fieldNames(indx), strValue)
                                Else
                                    If Not String.IsNullOrEmpty(strValue) Then
                                        month = Integer.Parse(strValue)
                                        theString = months.Item(month)
                                        If Not String.IsNullOrEmpty(theString) AndAlso Not newItem.ContainsKey(fieldNames(indx)) Then
                                            newItem.Add(fieldNames(indx), theString)
                                        End If
                                    End If
                                End If

                            ' Unlike the other string columns, Year is added even when its value
                            ' is empty, unless the key is already present.
                            Case "Year"
                                Dim temp As Object
                                Dim yrValue As String
                                temp = reader(indx)
                                yrValue = SetToString(temp)
                                ' Only for this one templateCode is an empty year replaced with a
                                ' fixed default. Every other template stores whatever SetToString
                                ' returned.
                                If templateCode = 50922030589355216L Then
                                    If String.IsNullOrEmpty(yrValue) Then
                                        yrValue = "1860"
                                    End If
                                End If
                                If Not newItem.ContainsKey(fieldNames(indx)) Then newItem.Add(fieldNames(indx), yrValue)
                            ' TonsCoal is stored only when it is non-empty.
                            Case "TonsCoal"
                                Dim temp As Object
                                Dim strValue As String
                                temp = reader(indx)
                                strValue = SetToString(temp)
                                If Not String.IsNullOrEmpty(strValue) Then
                                    ' EndsWith is case-sensitive here. A table name such as
                                    ' "tblCensus_F" files the value under "TonsCoalF", and every
                                    ' other table uses the column name "TonsCoal".
                                    Dim key As String = If(tablename.EndsWith("Census_F"), "TonsCoalF", fieldNames(indx))
                                    If Not newItem.ContainsKey(key) Then newItem.Add(key, strValue)
                                End If
                            ' All other string columns are stored as text under their own column
                            ' name, but only when non-empty.
                            Case Else
                                Dim temp As Object
                                Dim strValue As String
                                temp = reader(indx)
                                strValue = SetToString(temp)
                                If Not String.IsNullOrEmpty(strValue) Then
                                    If Not newItem.ContainsKey(fieldNames(indx)) Then
                                        newItem.Add(fieldNames(indx), strValue)
                                    Else
                                        LogUtil.Log("Duplicate key while building Document Details: {0}", fieldNames(indx), ELogPriority.Information, Nothing)
                                    End If
                                End If
                        End Select
                    ' Only the Int16 column CountryType is accepted, and it is silently dropped.
                    ' Any other Int16 column throws and ends the whole import for this call.
                    Case DATATYPES.dtInt16
                        ' All int16 fields connected to dictionaries modes we no longer support.
                        Select Case fieldNames(indx)
                            Case "CountryType"
                            Case Else
                                Throw New Exception(String.Format("Unhandled field: {0}", fieldNames(indx)))

                        End Select
                    ' Each Case below leaves val as "" when the column is null, zero or negative,
                    ' because null is read as 0 and every branch tests iVal > 0. An empty val is
                    ' never stored. GetInt32 is used directly because the schema has already
                    ' reported this column as Int32.
                    Case DATATYPES.dtInt32
                        Dim iVal As Integer
                        Dim val As String = ""

                        Select Case fieldNames(indx)
                            ' ID is matched only to keep it out of the details. No value is read
                            ' for it.
                            Case "ID"
                            ' Besides storing the number, this records the document type for later
                            ' ParishID columns in the same row, and for later rows as well.
                            Case "DocumentTypeID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = iVal.ToString
                                End If
                                DocumentTypeID = iVal
                            ' These columns keep their numeric value as digits. For example,
                            ' LineNo 4 is stored as "4", and LineNo 0 is not stored.
                            Case "DocumentID", "LineNo"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = iVal.ToString
                                End If
                            ' CountryType stored as Int32 is kept as digits, unlike the Int16
                            ' CountryType above, which is dropped.
                            Case "PersonID", "CountryType"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = iVal.ToString
                                End If
                            Case "BusinessLinkedID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = iVal.ToString
                                End If
                            Case "BusinessID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                ' For these two template codes a positive BusinessID is replaced
                                ' by its establishment dictionary text. For other templates it is
                                ' stored as digits.
                                If ((templateCode = 50922030588007640L) Or (templateCode = 50922030588237734L)) And (iVal > 0) Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmEstablishment)
                                Else
                                    If iVal > 0 Then
                                        val = iVal.ToString
                                    End If
                                End If
                            Case "InstitutionID", "CompanyID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = iVal.ToString
                                End If
                            ' The month columns in this and the next three cases map 1 to 12 onto
                            ' names. For example, 4 gives "April", 0 or null stores nothing, and
                            ' 13 throws ArgumentOutOfRangeException.
                            Case "MonthID", "Month_DiedID", "Month", "MonthBirthID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = months.Item(iVal)
                                End If
                            Case "BirthMonth", "MonthBornID", "MonthMarriedID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = months.Item(iVal)
                                End If
                            Case "DeathMonth", "MonthOfDeath", "MonthOfBirth", "MonthDeathID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = months.Item(iVal)
                                End If
                            Case "Married12MonthID", "PubSchoolMonthID", "DeathMonthID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = months.Item(iVal)
                                End If
                            ' From here on, most columns turn a positive key into text through
                            ' _Dictionaries.GetDictString, using the mode named in each Case. The
                            ' text is stored only when the lookup returns a non-empty string.
                            Case "SurnameID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmSurname)
                                End If
                            Case "GivenID", "MaidenNameID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmGiven)
                                End If
                            Case "RelationID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmRelationship)
                                End If
                            Case "OccupationID", "UsualOccID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmOccupation)
                                End If
                            Case "Occupation1935ID", "Occupation_MotherID", "Occupation_FatherID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmOccupation)
                                End If
                            Case "KindEstab", "EstablishmentID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmEstablishment)
                                End If
                            Case "ReligionID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    ' These two template codes resolve ReligionID in the place
                                    ' dictionary instead of the religion dictionary.
                                    If (templateCode = 50922030587499193L) Or
                                        (templateCode = 50922030587952125L) Then
                                        val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmPlace)
                                    Else
                                        val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmReligion)
                                    End If
                                End If
                            Case "ChurchReligionID", "SunSchoolReligionID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmReligion)
                                End If
                            Case "TownlandID", "TownShipID", "TownShip_MatherID", "TownShip_FatherID", "TwspID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmTownship)
                                End If
                            Case "ImmedLessorsID", "SpouseID", "Parents_MotherID", "PhysicianID", "InformantID", "UndertakerID", "KinID", "BillPayerID", "ParentsID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmName)
                                End If
                            Case "PlaceNameID", "PlaceID", "BurialID", "CourtID", "LocationID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmPlace)
                                End If
                            Case "RoleID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmRole)
                                End If
                            Case "BirthID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmNationality)
                                End If
                            Case "OriginID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    ' The table name must match exactly. Only that table resolves
                                    ' OriginID as a place, and all others resolve it as a
                                    ' nationality.
                                    If tablename = "tblPeopleFileLinkCANCensus" Then
                                        val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmPlace)
                                    Else
                                        val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmNationality)
                                    End If
                                End If
                            Case "NationalityID", "Nationality"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmNationality)
                                End If
                            Case "CountryID", "Country_MatherID", "Country_FatherID", "Country_2ID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmCountry)
                                End If
                            Case "StateID", "State_MatherID", "State_FatherID", "State1ID", "State2ID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmState)
                                End If
                            Case "CountyID", "County_MatherID", "County_FatherID", "County1ID", "County2ID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmCounty)
                                End If
                            Case "TownshipID", "Township_MatherID", "Township_FatherID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmTownship)
                                End If
                            Case "CityID", "City_MatherID", "City_FatherID", "City_3ID", "City_2ID", "Town1ID", "Town2ID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmCities)
                                End If
                            Case "StreetID", "Street_MatherID", "Street_FatherID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmStreet)
                                End If
                            ' TypeID is accepted but never read or stored.
                            Case "TypeID"
                            ' TitleID stays numeric and is stored as digits, with no dictionary
                            ' lookup.
                            Case "TitleID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = iVal.ToString
                                End If
                            Case "EventID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmEvent)
                                End If
                            Case "Place1ID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmDistrict)
                                End If
                            Case "Place2ID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmDistrict)
                                End If
                            ' These columns are allowed only while empty. A null or 0 value
                            ' passes, but any positive value throws.
                            Case "Place3ID", "Place4ID", "Place5ID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    Throw New Exception(String.Format("Unhandled field: {0}", fieldNames(indx)))
                                End If
                            ' The mode depends on the DocumentTypeID seen earlier. If the
                            ' DocumentTypeID column comes after ParishID in column order, the
                            ' value used is the previous row's, or 0 on the first row. For
                            ' example, DocumentTypeID 7 selects the village dictionary, and 0 or 3
                            ' selects the parish dictionary.
                            Case "ParishID", "Parish_MatherID", "Parish_FatherID"
                                If DocumentTypeID = 7 Or DocumentTypeID = 9 Then
                                    iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                    If iVal > 0 Then
                                        val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmVillage)
                                    End If
                                Else
                                    iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                    If iVal > 0 Then
                                        val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmParish)
                                    End If
                                End If
                            Case "ParishSubID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmParish)
                                End If
                            Case "FarmID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmFarm)
                                End If
                            Case "DistrictID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmDistrict)
                                End If
                            Case "VillageID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmVillage)
                                End If
                            Case "RegDID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmDistrict)
                                End If
                            Case "SubRDID"
                                iVal = If(IsDBNull(reader(indx)), 0, reader.GetInt32(indx))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmDistrict)
                                End If
                            Case Else
                                Throw New Exception(String.Format("Unhandled field: {0}", fieldNames(indx)))
                        End Select
                        ' The key is the column name itself, so all entries share one naming
                        ' scheme regardless of which lookup produced the text.
                        If Not String.IsNullOrEmpty(val) Then
                            If Not newItem.ContainsKey(fieldNames(indx)) Then
                                newItem.Add(fieldNames(indx), val)
                            Else
                                LogUtil.Log("Duplicate key while building Document Details: {0}", fieldNames(indx), ELogPriority.Information, Nothing)
                            End If
                        End If

                    ' Double columns cover a smaller set of names than the Int32 branch. A name
                    ' not listed here throws, even when the Int32 branch handles it.
                    Case DATATYPES.dtDouble
                        Dim iVal As Integer
                        Dim val As String = ""
                        Select Case fieldNames(indx)
                            Case "ID"
                            Case "RegDID"
                                ' CInt rounds the stored double to nearest with halves to even, so
                                ' 12.0 gives 12 and 12.5 also gives 12. Rounding happens before
                                ' the > 0 test, so 0.4 becomes 0 and is not stored.
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmDistrict)
                                End If
                            Case "SubRDID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmDistrict)
                                End If
                            Case "ImmedLessorsID", "SpouseID", "Parents_MotherID", "PhysicianID", "InformantID", "UndertakerID", "KinID", "BillPayerID", "ParentsID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmName)
                                End If
                            Case "OccupationID", "UsualOccID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmOccupation)
                                End If
                            Case "CountryID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmCountry)
                                End If
                            Case "StateID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmState)
                                End If
                            Case "CountyID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmCounty)
                                End If
                            Case "TownshipID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmTownship)
                                End If
                            Case "CityID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmCities)
                                End If
                            Case "StreetID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmStreet)
                                End If
                            Case "GivenID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmGiven)
                                End If
                            Case "SurnameID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = _Dictionaries.GetDictString(iVal, CBLDictionary.DictionaryModesEnum.dmSurname)
                                End If
                            Case "DocumentTypeID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = iVal.ToString
                                End If
                                ' A Double DocumentTypeID feeds the same variable as the Int32
                                ' case, although ParishID is resolved only in the Int32 branch.
                                DocumentTypeID = iVal
                            ' Only MonthID is mapped to a month name for Double columns. As above,
                            ' a value over 12 throws ArgumentOutOfRangeException.
                            Case "MonthID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = months.Item(iVal)
                                End If
                            Case "DocumentID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))  ' Share Doc Detail and Person Detail saving logic When we clean up the Migration logic we can take this out.
                                If iVal > 0 Then
                                    val = iVal.ToString
                                End If
                            Case "PersonID"
                                iVal = If(IsDBNull(reader(indx)), 0, CInt(reader.GetDouble(indx)))
                                If iVal > 0 Then
                                    val = iVal.ToString
                                End If
                            Case Else
                                Throw New Exception(String.Format("Unhandled field: {0}", fieldNames(indx)))
                        End Select
                        ' As in the Int32 branch, a key already on the entry keeps its first
                        ' value in merge mode.
                        If Not String.IsNullOrEmpty(val) AndAlso Not newItem.ContainsKey(fieldNames(indx)) Then
                            newItem.Add(fieldNames(indx), val)
                        End If

                    ' Boolean columns are stored as "1" only when true. A false or null value adds
                    ' no key at all, so code reading the details has to treat a missing key as
                    ' false.
                    Case DATATYPES.dtBool
                        Dim val As String
                        ' A null value is replaced with 0, which CBool turns into False.
                        val = If(CBool(If(IsDBNull(reader(indx)), 0, reader(indx))), "1", "0")
                        Select Case fieldNames(indx)
                            Case Else
                                ' The single Case Else applies the same rule to every Boolean
                                ' column name.
                                If String.Compare(val, "1") = 0 AndAlso Not newItem.ContainsKey(fieldNames(indx)) Then
                                    newItem.Add(fieldNames(indx), val)
                                End If
                        End Select


                    ' UpdateDate is the only DateTime column accepted. Any other DateTime column
                    ' throws.
                    Case DATATYPES.dtDateTime
                        Dim val As DateTime
                        Dim strVal As String
                        Select Case fieldNames(indx)
                            Case "UpdateDate"
                                ' A null UpdateDate falls back to GetDefDate(), so this key is
                                ' always present unless an earlier merged row already set it.
                                val = If(IsDBNull(reader(indx)), GetDefDate(), reader.GetDateTime(indx))
                                ' The "o" format writes the date in the ISO 8601 round-trip
                                ' pattern with seven fractional-second digits, so the text parses
                                ' back to the same DateTime value.
                                strVal = val.ToString("o")
                            Case Else
                                Throw New Exception(String.Format("Unhandled field: {0}", fieldNames(indx)))
                        End Select
                        ' After the "o" format, strVal is never empty, so this check always passes
                        ' for UpdateDate.
                        If Not String.IsNullOrEmpty(strVal) Then
                            If Not newItem.ContainsKey(fieldNames(indx)) Then
                                newItem.Add(fieldNames(indx), strVal)
                            Else
                                LogUtil.Log("Duplicate key while building Document Details: {0}", fieldNames(indx), ELogPriority.Information, Nothing)
                            End If
                        End If

                    Case DATATYPES.dtBinary
                        ' Do nothing, just skip this column.
                        Select Case fieldNames(indx)
                            ' Thumbnail is accepted and its bytes are never read. Any other binary
                            ' column throws.
                            Case "Thumbnail"
                            Case Else
                                Throw New Exception(String.Format("Unhandled field: {0}", fieldNames(indx)))
                        End Select

                    Case Else
                        Throw New Exception("Unexpected Data Type in document processing.")
                End Select
            Next
            ' In merge mode nothing is appended, because the dictionary filled above is already
            ' the last element of _Details. Otherwise each kept row adds exactly one entry.
            If Not asLastSubjLink Then _Details.Add(newItem)
        End While
        Finally
            ' Runs on success and on any exception. Entries already added to _Details before a
            ' throw stay in the list.
            reader.Close()
            cmd.Dispose()
        End Try

    End Sub


End Class
