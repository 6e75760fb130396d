' Reads document rows through the shared OLE DB connection and turns each one into a dictionary
' that maps column names to string values, for migration. GetDocuments picks a detail query and a
' matching count query by document kind, and the count sizes the progress reporting. It walks the
' reader's schema once to tag each column with a DATATYPES value, then converts every row field by
' field, choosing a branch by type and column name. Empty, zero and false values are left out, so
' a key appears only when it has content. The reader, the progress task and both commands are
' released in a Finally block.
Imports System.Data.OleDb
Imports Fenvalix.DataAccess
Imports Fenvalix.Domain
Imports Fenvalix.Domain.Buildings

Partial Public Class V3Migration

#Region "Methods"

    ''' <summary>
    ''' Get Documents to Migrate
    ''' </summary>
    ''' <returns>A list of data key value paris for each of the documents</returns>
    Public Function GetDocuments(Optional MigrationDocType As enmDocTypes = enmDocTypes.Normal) As List(Of Dictionary(Of String, String))
        ' A Dictionary<string, string> instance is a fully populated record for a document
        Dim Cmd As OleDbCommand = gclsDAFenvalix.Connection.CreateCommand()
        Dim RecCount As Integer = 0
        Dim CountCmd As OleDbCommand = gclsDAFenvalix.Connection.CreateCommand()

        ' Building takes type 1, Research takes types 4, 5 and 135–137, and Case Else (Normal
        ' among others) takes positive types outside 1, 4, 5 and 127–137. Each count query repeats
        ' its detail query's WHERE clause so the progress total matches the rows read.
        Select Case MigrationDocType
            Case enmDocTypes.Building
                ' The LEFT JOINs swap lookup IDs for their text and alias that text back to the ID
                ' column names. A row whose lookup is missing is still returned, with null text in
                ' that column.
                Cmd.CommandText = "SELECT DocumentID, PersonalFileID, Year, tblStreet.Street as StreetID, tblStreet.FormerStreetName as FormerStID, tblCities.City as CityID, tblCountry.Country as CountryID, tblCounty.County as CountyID, tblType.Type as TypeID, TitleID, DocumentTypeID, tblState.State as StateID, tblTownship.Township as TownshipID, Extra1, Description, File, FileType, [Historic Name], [Other Name], [Historic Function], [Current Function], Ownership, Foundation, Walls, tblET.EventType as EventID, Roof, Other, [Other Buildings/Features], History, Maps, [Title Search], [Original Owner], [Historical Significance], [Significance Statement] FROM (((((((tblDocuments tdoc LEFT JOIN tblCountry ON tdoc.CountryID = tblCountry.CountryID) LEFT JOIN tblState ON tdoc.StateID = tblState.StateID) LEFT JOIN tblCounty ON tdoc.CountyID = tblCounty.CountyID) LEFT JOIN tblTownship ON tdoc.TownshipID = tblTownship.TownshipID) LEFT JOIN tblCities ON tdoc.CityID = tblCities.CityID) LEFT JOIN tblStreet ON tdoc.StreetID = tblStreet.StreetID) LEFT JOIN tblType ON tdoc.TypeID = tblType.TypeID) LEFT JOIN tblET ON tdoc.EventID = tblET.IDET WHERE (DocumentTypeID = 1) ORDER BY DocumentTypeID"
                CountCmd.CommandText = "SELECT COUNT(*) FROM tblDocuments WHERE DocumentTypeID = 1"
            Case enmDocTypes.Research
                Cmd.CommandText = "SELECT DocumentID, TitleID, DocumentTypeID, RepositoryID, [Roll#], ED, SD, [Description], [Search Objective], UpdateDate, UpdatedBy FROM tblDocuments WHERE DocumentTypeID IN (4, 5, 135, 136, 137)"
                CountCmd.CommandText = "SELECT COUNT(*) FROM tblDocuments WHERE DocumentTypeID IN (4, 5, 135, 136, 137)"
            Case enmDocTypes.PhotoMaps
            Case Else
                ' tblDistrict is joined six times under aliases because several place columns
                ' point at it. tDistNorway resolves TownshipID against districts and comes back as
                ' NorTownshipID, which the row loop uses in place of TownshipID for some types.
                Cmd.CommandText = "SELECT DocumentID, DocumentTypeID, PersonalFileID, Year, Month, Day, tblStreet.Street as StreetID, tblStreet.FormerStreetName as FormerStID, tblCities.City as CityID, tblCountry.Country as CountryID, tblCounty.County as CountyID, tblET.EventType as EventID, tblState.State as StateID, tblTownship.Township as TownshipID, tblParish.Parish as ParishID, tParish2.Parish as ParishSubID, tblFarm.Farm as FarmID, tblDistrict.District as DistrictID, tblVillage.Village as VillageID, tDist2.District as Place1ID, tDist3.District as Place2ID, Head, [All], TitleID, [Call#], ED, SD, OS, Extra1, Extra2, Extra7, Description, File, FileType, tDistNorway.District as NorTownshipID, Thumbnail, ShipName, DepPort, ArPort, UpdateDate, UpdatedBy, tDist4.District as RegDID, tDist5.District as SubRDID, RegDNo, SubRDNo FROM (((((((((((((((((tblDocuments tdoc LEFT JOIN tblCountry ON tdoc.CountryID = tblCountry.CountryID) LEFT JOIN tblState ON tdoc.StateID = tblState.StateID) LEFT JOIN tblCounty ON tdoc.CountyID = tblCounty.CountyID) LEFT JOIN tblTownship ON tdoc.TownshipID = tblTownship.TownshipID) LEFT JOIN tblCities ON tdoc.CityID = tblCities.CityID) LEFT JOIN tblVillage ON tdoc.VillageID = tblVillage.VillageID) LEFT JOIN tblFarm ON tdoc.FarmID = tblFarm.FarmID) LEFT JOIN tblParish ON tdoc.ParishID = tblParish.ParishID) LEFT JOIN tblParish tParish2 ON tdoc.ParishSubID = tParish2.ParishID) LEFT JOIN tblDistrict ON tdoc.DistrictID = tblDistrict.DistrictID) LEFT JOIN tblDistrict tDist2 ON tdoc.Place1ID = tDist2.DistrictID) LEFT JOIN tblDistrict tDist3 ON tdoc.Place2ID = tDist3.DistrictID) LEFT JOIN tblDistrict tDist4 ON tdoc.RegDID = tDist4.DistrictID) LEFT JOIN tblDistrict tDist5 ON tdoc.SubRDID = tDist5.DistrictID) LEFT JOIN tblDistrict tDistNorway ON tdoc.TownshipID = tDistNorway.DistrictID) LEFT JOIN tblStreet ON tdoc.StreetID = tblStreet.StreetID) LEFT JOIN tblType ON tdoc.TypeID = tblType.TypeID) LEFT JOIN tblET ON tdoc.EventID = tblET.IDET WHERE ((tdoc.DocumentTypeID > 0) AND (tdoc.DocumentTypeID NOT IN (1,4,5)) AND (tdoc.DocumentTypeID NOT BETWEEN 127 AND 137)) ORDER BY tdoc.DocumentTypeID, tdoc.DocumentID"
                CountCmd.CommandText = "SELECT COUNT(*) FROM tblDocuments WHERE ((DocumentTypeID > 0) AND (DocumentTypeID NOT IN (1,4,5)) AND (DocumentTypeID NOT BETWEEN 127 AND 137))"
        End Select

        Dim DocCount As Integer = CInt(CountCmd.ExecuteScalar())
        If IsDBNull(DocCount) Then
            DocCount = 0
        End If

        ' Progress is reported about every tenth of the total. CInt rounds half to even, so 25
        ' documents give 2 and 35 give 4. Below 5 documents this is 0, and progress is then
        ' reported after every row.
        Dim SplashCount As Integer = CInt(DocCount / 10)
        Dim ModCounter As Integer = SplashCount

        ' The total count is passed so later EndRowConversion calls can be measured against it.
        BeginConversionTask("Preparing to process documents...", DocCount)

        Dim rdr As OleDbDataReader = Cmd.ExecuteReader()
        Try
        Dim tblRecords As New List(Of Dictionary(Of String, String))
        Dim Record As Dictionary(Of String, String)

        ' Month lookup
        Dim lstMonths As New List(Of String)({"", "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"})

        ' Schema rows come in select-list order, so position i in FieldNames and FieldTypes
        ' matches rdr.Item(i).
        Dim tSchema As DataTable = rdr.GetSchemaTable()

        ' Create the schema

        Dim FieldNames As New List(Of String)
        Dim FieldTypes As New List(Of DATATYPES)
        ' This stays 0 when the query has no NorTownshipID column. That is the case for the
        ' Building and Research queries, whose type IDs never reach the 47–50 substitution.
        Dim NorwayIdx As Integer = 0
        For Each row As DataRow In tSchema.Rows
            FieldNames.Add(row.Item("ColumnName").ToString())

            If FieldNames(FieldNames.Count - 1) = "NorTownshipID" Then NorwayIdx = FieldNames.Count - 1

            ' Any CLR type outside these seven, for example Decimal, aborts the migration before a
            ' single row is converted.
            Select Case row.Item("DataType").ToString()
                Case "System.Int16"
                    FieldTypes.Add(DATATYPES.dtInt16)
                Case "System.Int32"
                    FieldTypes.Add(DATATYPES.dtInt32)
                Case "System.Boolean"
                    FieldTypes.Add(DATATYPES.dtBool)
                Case "System.String"
                    FieldTypes.Add(DATATYPES.dtStr)
                Case "System.DateTime"
                    FieldTypes.Add(DATATYPES.dtDateTime)
                Case "System.Double"
                    FieldTypes.Add(DATATYPES.dtDouble)
                Case "System.Byte[]"
                    FieldTypes.Add(DATATYPES.dtBinary)
                Case Else
                    Throw New Exception($"Unexpected Data Type in document processing: {row.Item("DataType").ToString()}")
            End Select
        Next

        Dim FieldCount As Integer = FieldNames.Count

        ' DocTypeID keeps its value from one row to the next and changes only when the
        ' DocumentTypeID column is read. The TownshipID substitution below therefore depends on
        ' DocumentTypeID coming earlier in the select list, as it does in every query here.
        Dim DocTypeID As Integer = 0

        While rdr.Read()
            Record = New Dictionary(Of String, String)
            For fieldId As Integer = 0 To FieldCount - 1

                Select Case FieldTypes(fieldId)
                    Case DATATYPES.dtStr
                        Select Case FieldNames(fieldId)
                            ' RepositoryID is kept only in Research mode, and only when it is
                            ' non-empty.
                            Case "RepositoryID"
                                If MigrationDocType = enmDocTypes.Research Then
                                    Dim RepositoryID As String = SetToString(rdr.Item(fieldId))
                                    If Not String.IsNullOrEmpty(RepositoryID) Then
                                        Record.Add(FieldNames(fieldId), RepositoryID)
                                    End If
                                End If
                                Exit Select

                            ' The stored month number indexes lstMonths. For example "3" gives
                            ' "March", while an empty value gives index 0, whose blank entry
                            ' leaves the key out.
                            Case "Month"
                                Dim MonthID As Integer = 0
                                Dim SFixMO As String = SetToString(rdr.Item(fieldId))
                                If Not String.IsNullOrEmpty(SFixMO) Then MonthID = Integer.Parse(SFixMO)
                                Dim SMonth As String = lstMonths(MonthID)
                                If Not String.IsNullOrEmpty(SMonth) Then Record.Add(FieldNames(fieldId), SMonth)

                            Case Else
                                ' For document types 47 to 50, TownshipID takes the NorTownshipID
                                ' text read at NorwayIdx, not its own column.
                                Dim RecStr As String
                                ' Always retrieve location data from NorTownShipID
                                If DocTypeID >= 47 And DocTypeID <= 50 And FieldNames(fieldId) = "TownshipID" Then
                                    RecStr = SetToString(rdr.Item(NorwayIdx))
                                Else
                                    RecStr = SetToString(rdr.Item(fieldId))
                                End If

                                If Not String.IsNullOrEmpty(RecStr) Then
                                    Record.Add(FieldNames(fieldId), RecStr)
                                End If

                                Exit Select
                        End Select

                    ' Int16 columns are not expected in any query, so one appearing stops the
                    ' whole migration.
                    Case DATATYPES.dtInt16
                        Throw New Exception($"Unhandled field: {FieldNames(fieldId)}")
                    Case DATATYPES.dtInt32

                        Dim RecStr As String = ""
                        Dim RecInt As Integer
                        Select Case FieldNames(fieldId)
                            ' A null or non-positive type leaves the key out of the record but
                            ' still sets DocTypeID, to 0 for null, for the rest of the row.
                            Case "DocumentTypeID"
                                RecInt = If(IsDBNull(rdr.Item(fieldId)), 0, rdr.GetInt32(fieldId))
                                If RecInt > 0 Then
                                    RecStr = RecInt.ToString()
                                Else
                                    RecStr = ""
                                End If

                                DocTypeID = RecInt

                            ' A null or zero DocumentID or TitleID is left out of the record.
                            Case "DocumentID"
                                RecInt = If(IsDBNull(rdr.Item(fieldId)), 0, rdr.GetInt32(fieldId))
                                If RecInt > 0 Then
                                    RecStr = RecInt.ToString()
                                End If

                            Case "TitleID"
                                RecInt = If(IsDBNull(rdr.Item(fieldId)), 0, rdr.GetInt32(fieldId))
                                If RecInt > 0 Then
                                    RecStr = RecInt.ToString()
                                End If

                            ' Only DocumentTypeID, DocumentID and TitleID are handled as Int32.
                            ' Any other Int32 column aborts the run.
                            Case Else
                                Throw New Exception($"Unhandled field: {FieldNames(fieldId)}")
                        End Select

                        If Not String.IsNullOrEmpty(RecStr) Then Record.Add(FieldNames(fieldId), RecStr)

                    ' No Double column is handled, so any Double in the result aborts the run.
                    Case DATATYPES.dtDouble
                        Select Case FieldNames(fieldId)
                            Case Else
                                Throw New Exception($"Unhandled field: {FieldNames(fieldId)}")
                        End Select

                    Case DATATYPES.dtBool
                        ' Null counts as false. Only true values are stored, as "1", so a missing
                        ' key means false.
                        Dim RecStr As String = If(CBool(If(IsDBNull(rdr.Item(fieldId)), 0, rdr.Item(fieldId))) = True, "1", "0")
                        If RecStr = "1" Then Record.Add(FieldNames(fieldId), RecStr)

                    Case DATATYPES.dtDateTime
                        Dim RecDate As DateTime
                        Dim RecStr As String
                        Select Case FieldNames(fieldId)

                            Case "UpdateDate"
                                ' A null UpdateDate falls back to GetDefDate(). The "o" round-trip
                                ' format never yields an empty string, so UpdateDate is always
                                ' present in the record.
                                RecDate = If(IsDBNull(rdr.Item(fieldId)), GetDefDate(), rdr.GetDateTime(fieldId))
                                RecStr = RecDate.ToString("o")

                            Case Else
                                Throw New Exception($"Unhandled field: {FieldNames(fieldId)}")
                        End Select

                        If Not String.IsNullOrEmpty(RecStr) Then Record.Add(FieldNames(fieldId), RecStr)

                    Case DATATYPES.dtBinary
                        Select Case FieldNames(fieldId)
                            ' Thumbnail image bytes are read but never stored. Any other binary
                            ' column aborts the run.
                            Case "Thumbnail"
                            ' Skip 
                            Case Else
                                Throw New Exception($"Unhandled field: {FieldNames(fieldId)}")
                        End Select

                    Case Else
                        Throw New Exception("Unexpected Data Type in document processing.")
                End Select
            Next
            ' Each record is added even when it holds no keys, so the list has one entry per row
            ' read.
            tblRecords.Add(Record)
            RecCount += 1
            ModCounter -= 1
            ' Once the countdown reaches zero, the running total is reported and the countdown
            ' restarts at SplashCount.
            If ModCounter <= 0 Then
                EndRowConversion(RecCount)
                ModCounter = SplashCount
            End If

        End While

        ' The Finally block runs before the list reaches the caller, and it also runs when any of
        ' the exceptions above is thrown.
        Return tblRecords
        Finally
            ' The reader is closed before its command is disposed, and the progress task is ended
            ' whether conversion succeeded or failed.
            rdr.Close()
            EndConversionTask()
            Cmd.Dispose()
            CountCmd.Dispose()
        End Try
    End Function

#End Region

End Class
