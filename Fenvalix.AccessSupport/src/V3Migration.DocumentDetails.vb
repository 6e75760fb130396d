' Reads the detail records of one document from a table picked by its document type and subject
' type, and returns each record as a dictionary from column name to text value. Both methods
' replace the shared _Details list with a new one and return it, so a list handed back by an
' earlier call is left as it was. GetDetailsForDoc leaves the reading to AddDetailsFromTable and
' calls it a second time for two census document types. GetDetailsForMediaDoc reads the table
' itself: it sorts each column by its .NET type from the schema, then converts values column by
' column and turns dictionary IDs into text. Non-string columns whose type or name is not handled
' raise an exception instead of being dropped.
Partial Public Class V3Migration

#Region " Doc with Details "

    ''' <summary>
    ''' Returns an empty list when no table name is found for the type and subject. Otherwise the
    ''' result is whatever the AddDetailsFromTable calls below leave in _Details.
    ''' </summary>
    Public Function GetDetailsForDoc(
        docID As Long, docType As Long, subjType As String, templateCode As Long
        ) As List(Of Dictionary(Of String, String))

        ' The returned list is this field, so resetting it first keeps rows from an earlier
        ' document out of the result.
        _Details = New List(Of Dictionary(Of String, String))

        ' A Long that matches no enum member still converts, and is passed on as a bare number.
        Dim dt As CBLDoc.v3DocTypeEnum = CType(docType, CBLDoc.v3DocTypeEnum)

        Dim lnk As String = GetTableNameForDocType(dt, subjType)
        If String.IsNullOrEmpty(lnk) Then Return _Details
        AddDetailsFromTable(docID, lnk, templateCode, False, subjType)

        ' The two census types get a second pass over a further table with the flag set to True,
        ' after the first table's details are already in the list.
        If dt = CBLDoc.v3DocTypeEnum.dtUS1880ManCensus1 _
            Or dt = CBLDoc.v3DocTypeEnum.dtUS1885ManCensus1 Then

            ' People and Business both select the same table. Any other subject type leaves lnk as
            ' the first table, so that table is read again with the flag True.
            If subjType = "People" Then
                lnk = "tblPeopleFileLinkUSCensus_F"
            ElseIf subjType = "Business" Then
                lnk = "tblPeopleFileLinkUSCensus_F"
            End If

            AddDetailsFromTable(docID, lnk, templateCode, True, subjType)
        End If

        Return _Details

    End Function

    ''' <summary>
    ''' Reads every row of the linked table whose PhotoFileID equals docID. Each row becomes a
    ''' dictionary that holds only the columns with a non-empty value after conversion. Returns an
    ''' empty list when no table name is found.
    ''' </summary>
    Public Function GetDetailsForMediaDoc(
        docID As Long, docType As Long, subjType As String
        ) As List(Of Dictionary(Of String, String))

        _Details = New List(Of Dictionary(Of String, String))

        Dim dt As CBLDoc.v3DocTypeEnum = CType(docType, CBLDoc.v3DocTypeEnum)
        Dim lnk As String = GetTableNameForDocType(dt, subjType)
        If String.IsNullOrEmpty(lnk) Then Return _Details
        ' These two lists run in parallel: index i in both describes column i of the reader, and
        ' the row loop relies on that when it reads rdr(i).
        Dim fldList As New List(Of String)
        Dim typeList As New List(Of DATATYPES)

        Dim cmd = MCommon.gclsDAFenvalix.Connection.CreateCommand()
        cmd.CommandText = String.Format(
            "SELECT * FROM {0} WHERE PhotoFileID = {1}",
            lnk, docID.ToString)

        Dim rdr = cmd.ExecuteReader
        ' The reader is opened before the Try, so the Finally closes it and disposes the command
        ' even when the schema check or a conversion below throws.
        Try
        ' Index 0 is an empty placeholder, so a month number indexes its name directly: 1 gives
        ' "January" and 12 gives "December". A 0 yields the empty text, which the code below
        ' treats as nothing to add.
        Dim months As New List(Of String) From {
            "", "January", "February", "March", "April", "May", "June",
            "July", "August", "September", "October", "November", "December"
        }

        ' The schema table has one row per result column, in column order. This fixes the type
        ' handling for every row before any row is read, and a type outside these seven stops the
        ' whole call.
        Dim dt1 = rdr.GetSchemaTable
        For Each c As DataRow In dt1.Rows
            fldList.Add(c("ColumnName").ToString)
            Select Case c("DataType").ToString
                Case "System.Int16"
                    typeList.Add(DATATYPES.dtInt16)
                Case "System.Int32"
                    typeList.Add(DATATYPES.dtInt32)
                Case "System.Boolean"
                    typeList.Add(DATATYPES.dtBool)
                Case "System.String"
                    typeList.Add(DATATYPES.dtStr)
                Case "System.DateTime"
                    typeList.Add(DATATYPES.dtDateTime)
                Case "System.Double"
                    typeList.Add(DATATYPES.dtDouble)
                Case "System.Byte[]"
                    typeList.Add(DATATYPES.dtBinary)
                Case Else
                    Throw New Exception(
                        String.Format("Unexpected Data Type in document processing: {0}",
                            c("DataType").ToString))
            End Select
        Next

        Dim fldCount As Integer = fldList.Count
        ' Each row read becomes one dictionary appended to _Details, in reader order.
        Do While rdr.Read
            Dim docDet As New Dictionary(Of String, String)
            For i As Integer = 0 To fldCount - 1

                Select Case typeList(i)
                    Case DATATYPES.dtStr

                        Select Case fldList(i)
                            Case "RepositoryID" ' Ignore
                            Case "Month"
                                Dim value = MCommon.SetToString(rdr(i))
                                ' A Month text longer than two characters is kept as it stands.
                                ' A shorter non-empty text is read as a month number, so "07" gives
                                ' "July".
                                If Not String.IsNullOrEmpty(value) AndAlso
                                        value.Length > 2 Then
                                    docDet.Add(fldList(i), value)
                                ElseIf Not String.IsNullOrEmpty(value) Then
                                    ' The text is parsed again from the reader. A short
                                    ' non-numeric value such as "Ju" throws, and a number above 12
                                    ' falls outside months and throws too, while "0" or "00" maps
                                    ' to the empty entry and adds nothing.
                                    Dim m As Integer = Integer.Parse(rdr.GetString(i))
                                    Dim mm As String = months(m)
                                    If Not String.IsNullOrEmpty(mm) Then _
                                    docDet.Add(fldList(i), mm)
                                End If
                            Case Else
                                Dim value = MCommon.SetToString(rdr(i))
                                If Not String.IsNullOrEmpty(value) Then _
                               docDet.Add(fldList(i), value)
                        End Select

                    ' Every Int16 and Int32 column is rejected, so such a column makes the call
                    ' fail on the first row read; with no rows nothing is thrown.
                    Case DATATYPES.dtInt16
                        Throw New Exception(
                               String.Format("Unhandled field: {0}", fldList(i)))
                    Case DATATYPES.dtInt32
                        Select Case fldList(i)
                            Case Else
                                Throw New Exception(
                                       String.Format("Unhandled field: {0}", fldList(i)))
                        End Select
                    Case DATATYPES.dtDouble

                        Dim value As String = ""
                        Select Case fldList(i)
                            Case "PersonID", "PhotoFileID", "DocumentTypeID"
                                ' Each ID is read as a Double and narrowed to Integer, with NULL
                                ' read as 0. Only positive values produce text, so 0 and negative
                                ' IDs leave the column out. For example, 17.0 becomes 17 and is
                                ' stored as "17".
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then value = num.ToString

                            Case "BusinessID", "InstitutionID", "CompanyID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then value = num.ToString

                            Case "MonthID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                ' MonthID 3 gives "March"; a MonthID above 12 is outside months
                                ' and throws.
                                If num > 0 Then value = months(num)

                            Case "SurnameID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                ' Dictionary IDs are replaced by the text GetDictString returns
                                ' for the matching dictionary mode. If that text is empty, the
                                ' check below leaves the column out.
                                If num > 0 Then _
                                      value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmSurname)

                            Case "GivenID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then _
                                      value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmGiven)

                            Case "PlaceNameID", "PlaceID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then _
                                     value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmPlace)
                            Case "RoleID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then _
                                      value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmRole)
                            Case "CountryID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then _
                                      value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmCountry)
                            Case "StateID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then _
                                      value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmState)

                            Case "CountyID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then _
                                      value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmCounty)

                            Case "TownshipID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then _
                                      value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmTownship)
                            Case "CityID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then _
                                      value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmCities)

                            Case "StreetID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then _
                                      value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmStreet)

                            Case "ParishID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then _
                                      value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmParish)

                            Case "EventID"
                                Dim num As Integer =
                                     If(IsDBNull(rdr(i)), 0, rdr.GetDouble(i))
                                If num > 0 Then _
                                      value = _Dictionaries _
                                      .GetDictString(num, CBLDictionary.DictionaryModesEnum.dmEvent)

                            Case "SourceID", "ID"
                                ' Ignore

                            Case Else
                                Throw New Exception(
                           String.Format("Unhandled field: {0}", fldList(i)))
                        End Select

                        ' This check is shared by all the Double branches: ignored columns and
                        ' non-positive IDs keep value empty and add nothing.
                        If Not String.IsNullOrEmpty(value) Then
                            docDet.Add(fldList(i), value)
                        End If

                    Case DATATYPES.dtBool
                        ' NULL counts as False, and only True is stored, as "1". A missing key
                        ' therefore means False or NULL.
                        Dim value = If(IsDBNull(rdr(i)), CBool(0), CBool(rdr(i)))
                        Dim vstr = If(value, "1", "0")
                        If vstr = "1" Then docDet.Add(fldList(i), vstr)

                    Case DATATYPES.dtDateTime

                        Dim value As DateTime
                        Dim vstr As String
                        Select Case fldList(i)
                            Case "UpdateDate"
                                ' NULL is replaced by GetDefDate, so UpdateDate is present for
                                ' every row that has this column. "o" writes the round-trip ISO
                                ' 8601 form.
                                value = If(IsDBNull(rdr(i)), GetDefDate, rdr.GetDateTime(i))
                                vstr = value.ToString("o")
                            Case Else
                                Throw New Exception(
                          String.Format("Unhandled field: {0}", fldList(i)))
                        End Select
                        If Not String.IsNullOrEmpty(vstr) Then docDet.Add(fldList(i), vstr)

                    Case DATATYPES.dtBinary
                        ' v3 only, ignore
                        Select Case fldList(i)
                            Case "Thumbnail"
                                ' Continue For moves on to the next column, so the thumbnail bytes
                                ' are never copied.
                                Continue For
                            Case Else
                                Throw New Exception(
                           String.Format("Unhandled field: {0}", fldList(i)))
                        End Select
                    Case Else
                        Throw New Exception("Unexpected Data Type in document processing.")
                End Select
            Next

            ' The dictionary is added even when no column produced a value, so the list keeps one
            ' entry per row.
            _Details.Add(docDet)

        Loop

        Finally
            rdr.Close()
            cmd.Dispose()
        End Try

        ' This is _Details itself, with one dictionary per matching row, or an empty list when no
        ' row matched.
        Return _Details

    End Function

#End Region

End Class
