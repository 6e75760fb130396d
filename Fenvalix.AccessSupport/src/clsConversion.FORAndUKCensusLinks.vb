' Copies person-to-document links from the old database into two census link tables in the new
' one: one for documents whose country is "Ireland" and one for "UK". Each table routine loads the
' old Document and PeopleFileLink tables into a DataSet and relates them by PersonalFileID. It
' then walks each document's links, keeps those whose document country (read from Extra1) matches,
' and passes each to its AddNewRow function, which maps columns by census year and runs one
' INSERT. A running count supplies the new row IDs and is returned. The shared flags
' mblnPFLEntered and gCancelDBUpgrade control update stamps and early exit.
Imports System.Windows.Forms
Imports Fenvalix.Common.BaseUtilities
Imports System.Data.SqlClient
Imports Fenvalix.Common.FileAndPathUtilities
Imports DevExpress.Mvvm
Imports Fenvalix.Common.StringUtilities

Partial Public Class clsConversion

#Region "PeopleFileLinkFORCensus"

    ''' <summary>
    ''' Builds tblPeopleFileLinkFORCensus from old links whose parent document's country is
    ''' "Ireland" and returns how many rows were inserted, as a string.
    ''' </summary>
    Private Function tblPeopleFileLinkFORCensus(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String

        Dim cmdd As New OleDb.OleDbCommand
        Dim odbDataAdapter As New OleDb.OleDbDataAdapter
        ' Counts inserted rows; it starts at 0 and also supplies the next ID, so the first insert
        ' gets ID 1.
        Dim i As Integer

        Dim relDocument As DataRelation
        Dim dsDocument As New DataSet
        Dim strOldTableName As String = "Document"
        Dim strOldTableName1 As String = "PeopleFileLink"
        Dim strOldTableSQL As String = "select * from " & strOldTableName
        Dim strOldTableSQL1 As String = "select * from " & strOldTableName1
        odbDataAdapter.SelectCommand = New OleDb.OleDbCommand(strOldTableSQL, oOldFenvalixConnect)
        odbDataAdapter.Fill(dsDocument, strOldTableName)
        odbDataAdapter.SelectCommand = New OleDb.OleDbCommand(strOldTableSQL1, oOldFenvalixConnect)
        odbDataAdapter.Fill(dsDocument, strOldTableName1)

        ' The relation is added without constraints, so a duplicate PersonalFileID in Document or a
        ' link without a matching document does not stop the table's conversion.
        ' Links are only reached through their parent document.
        relDocument = New DataRelation("rlDocument", dsDocument.Tables(strOldTableName).Columns("PersonalFileID"), dsDocument.Tables(strOldTableName1).Columns("PersonalFileID"), False)
        dsDocument.Relations.Add(relDocument)
        ' Called once before the loop, so the lookups by Extra1 below run against a list filled
        ' for this pass.
        FillCountriesList()
        ' Runs once before any insert; IDs restart at 1 on every run of this routine.
        ClearNewFenvalixTable(oNewFenvalixConnect, "tblPeopleFileLinkFORCensus")

        For Each drDocument As DataRow In relDocument.ParentTable.Rows 'tblDocument

            For Each drPFL As DataRow In drDocument.GetChildRows("rlDocument") 'tblPeopleFileLink
                ' The country comes from the parent document, so every link of one document takes
                ' the same branch.
                Dim strCountry As String = GetCountryByExtra1(drDocument.Item("Extra1"))
                If strCountry = "Ireland" Then 'Process rows depending on the country
                    BeginRowConversion(drDocument, i)
                    ' The ID passed is count + 1, and the count only advances on success, so a
                    ' skipped year leaves no gap in IDs. Example: two inserts, then a rejected
                    ' row, then an insert gives IDs 1, 2, 3.
                    If AddNewRowTo_tblPeopleFileLinkFORCensus(drDocument, drPFL, oNewFenvalixConnect, i + 1) Then
                        i = i + 1
                    End If
                    EndRowConversion(i)
                End If

                ' Runs for every link, including those of other countries, so the UI stays
                ' responsive and a cancel is seen within one row; the partial count is returned.
                DoEvents()
                If gCancelDBUpgrade Then
                    Return i
                End If
            Next
        Next drDocument

        Return i
    End Function

    ''' <summary>
    ''' Maps one old link row to a tblPeopleFileLinkFORCensus row with ID i and inserts it. Returns
    ''' False without inserting when the document's year is empty or not 1901 or 1911; it returns
    ''' True after a successful insert.
    ''' </summary>
    Private Function AddNewRowTo_tblPeopleFileLinkFORCensus(ByVal OldRowD As DataRow, ByVal OldRowPFL As DataRow, ByVal oNewFenvalixConnect As OleDb.OleDbConnection, ByVal i As Integer) As Boolean

        Dim cmAddNew As New OleDb.OleDbCommand
        cmAddNew.Connection = oNewFenvalixConnect


        Dim NewID As Object
        Dim NewDocumentID As Object

        Dim NewMaritalStat As Object = Nothing
        Dim NewBirthPlace As Object
        Dim NewIrishLanguagee As Object
        Dim NewRead As Object
        Dim NewWrite As Object
        Dim NewChildrenBorn As Object
        Dim NewChildrenLiving As Object
        Dim NewComments As Object
        Dim NewInfirmities As Object
        Dim NewOccupation As Object
        Dim NewReligion As Object
        Dim NewUpdateDate As System.DateTime
        Dim NewUpdatedBy As Object


        Dim NewPersonID As Object

        Dim newSurnameID As Object
        Dim newGivenID As Object
        Dim newRelationship As Object
        Dim newGender As Object
        Dim newAge As Object
        Dim newDocumentTypeID As Object
        Dim newNoMarriage As Object
        Dim newNoChildrenBorn As Object
        Dim newNoChildrenLiving As Object
        Dim newLineNo As Object
        Dim newMarriage As Object
        Dim newRelation As Object

        ' The census year is derived from the document's Extra1 value. An empty year rejects the
        ' row before any lookup or insert.
        If Not GetYearByExtra1(OldRowD.Item("Extra1")) = "" Then
            Select Case GetYearByExtra1(OldRowD.Item("Extra1"))

                Case "1901", "1911"

                    ' i is the caller's count + 1, so it becomes the new primary key.
                    NewID = i
                    ' Translates the old PersonalFileID into the document ID already written to
                    ' the new database.
                    NewDocumentID = GetDocumentID(OldRowPFL.Item("PersonalFileID"), oNewFenvalixConnect)
                    NewPersonID = OldRowPFL.Item("PersonID")
                    newSurnameID = OldRowPFL.Item("SurnameID")
                    newRelationship = OldRowPFL.Item("Relationship")
                    newGender = OldRowPFL.Item("Sex")
                    newAge = OldRowPFL.Item("age")
                    ' Mmonth becomes YearsMarried, and M/S/Wd becomes Marriage. MartialStatus gets
                    ' NewMaritalStat, which is never assigned here and stays Nothing.
                    newNoMarriage = OldRowPFL.Item("Mmonth")
                    newMarriage = OldRowPFL.Item("M/S/Wd")
                    NewBirthPlace = OldRowPFL.Item("BirthPlace")
                    NewIrishLanguagee = OldRowPFL.Item("Tongue")
                    NewRead = OldRowPFL.Item("Read")
                    NewWrite = OldRowPFL.Item("Write")
                    newGivenID = OldRowPFL.Item("givenid")
                    ' Relationship feeds both the Relationship and the Relation columns.
                    newRelation = OldRowPFL.Item("Relationship")
                    ' The #B and #L counts pass through IsValidSizeValue along with the source id,
                    ' source and target column names and the two table names; its return value is
                    ' inserted.
                    NewChildrenBorn = IsValidSizeValue(OldRowPFL.Item("#B"), OldRowPFL.Item("id"), "#B", OldRowPFL.Table.TableName, "ChildrenBorn", "tblPeopleFileLinkFORCensus")
                    NewChildrenLiving = IsValidSizeValue(OldRowPFL.Item("#L"), OldRowPFL.Item("id"), "#L", OldRowPFL.Table.TableName, "ChildrenLiving", "tblPeopleFileLinkFORCensus")
                    NewComments = OldRowPFL.Item("Remarks")
                    NewInfirmities = OldRowPFL.Item("Health")
                    NewOccupation = OldRowPFL.Item("OccupationID")
                    NewReligion = OldRowPFL.Item("ReligionID")
                    newLineNo = OldRowPFL.Item("Line#")

                    ' A row gets today's date and the current user only when mblnPFLEntered is set
                    ' and the old row's Entered flag is True. Every other row gets GetDefDate()
                    ' and an empty user.
                    If mblnPFLEntered Then
                        If OldRowPFL.Item("Entered") = True Then
                            NewUpdateDate = Now.Date
                            NewUpdatedBy = MCommon.gstrUserName
                        Else
                            NewUpdateDate = GetDefDate()
                            NewUpdatedBy = ""
                        End If
                    Else
                        NewUpdateDate = GetDefDate()
                        NewUpdatedBy = ""
                    End If

                    ' The document type is looked up from the year and country, both derived again
                    ' from Extra1.
                    newDocumentTypeID = GetDocumentTypeID(GetYearByExtra1(OldRowD.Item("Extra1")), GetCountryByExtra1(OldRowD.Item("Extra1")), oNewFenvalixConnect)

                ' Any year other than 1901 or 1911 returns False, so the caller does not consume
                ' an ID.
                Case Else

                    Return False

            End Select
        Else
            Return False
        End If

        ' The SQL is built from PR-formatted literals in column order. The Line value is the only
        ' one given an explicit type flag; the others use PR's default.
        cmAddNew.CommandText = "INSERT INTO tblPeopleFileLinkFORCensus  (ID, DocumentID,PersonID, SurnameID, Relationship, Sex, Age, YearsMarried," & _
            "MartialStatus, BirthPlace, IrishLanguage, [Read], [Write], ChildrenBorn, ChildrenLiving, Remarks, Infirmities, OccupationID, ReligionID, Line, DocumentTypeID, UpdateDate, UpdatedBy, " & _
            "GivenID, Marriage, Relation) VALUES (" & PR(NewID) & ", " & PR(NewDocumentID) & ", " & PR(NewPersonID) & ", " & PR(newSurnameID) & ", " & PR(newRelationship) & "," & PR(newGender) & "," & PR(newAge) & "," & PR(newNoMarriage) & ", " & PR(NewMaritalStat) & ", " & PR(NewBirthPlace) & ", " & PR(NewIrishLanguagee) & ", " & PR(NewRead) & ", " & PR(NewWrite) & ", " & PR(NewChildrenBorn) & "," & PR(NewChildrenLiving) & ", " & PR(NewComments) & ", " & PR(NewInfirmities) & ", " & PR(NewOccupation) & ", " & PR(NewReligion) & ", " & PR(newLineNo, CType(-1, eEnumTypeData)) & ", " & PR(newDocumentTypeID) & ", " & PR(NewUpdateDate) & ", " & PR(NewUpdatedBy) & "," & PR(newGivenID) & "," & PR(newMarriage) & "," & PR(newRelation) & ")"

        ' A failed insert is rethrown with the link's PersonalFileID prefixed to the message, so
        ' the failing source row can be found. The command is disposed whether or not the insert
        ' succeeds.
        Try
            cmAddNew.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception("  [PFL:  PersonalFileID=" & OldRowPFL.Item("PersonalFileID") & "]  " & ex.Message & "")
        Finally
            cmAddNew.Dispose()
        End Try

        Return True

    End Function

#End Region
#Region "PeopleFileLinkUKCensus"

    ''' <summary>
    ''' Builds tblPeopleFileLinkUKCensus from old links whose document country is "UK". It follows
    ''' the same load, relate, filter and count flow as the Irish routine and returns the inserted
    ''' count as a string.
    ''' </summary>
    Private Function tblPeopleFileLinkUKCensus(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String

        Dim cmdd As New OleDb.OleDbCommand
        Dim odbDataAdapter As New OleDb.OleDbDataAdapter
        Dim i As Integer

        Dim relDocument As DataRelation
        Dim dsDocument As New DataSet
        Dim strOldTableName As String = "Document"
        Dim strOldTableName1 As String = "PeopleFileLink"
        Dim strOldTableSQL As String = "select * from " & strOldTableName
        Dim strOldTableSQL1 As String = "select * from " & strOldTableName1
        odbDataAdapter.SelectCommand = New OleDb.OleDbCommand(strOldTableSQL, oOldFenvalixConnect)
        odbDataAdapter.Fill(dsDocument, strOldTableName)
        odbDataAdapter.SelectCommand = New OleDb.OleDbCommand(strOldTableSQL1, oOldFenvalixConnect)
        odbDataAdapter.Fill(dsDocument, strOldTableName1)

        relDocument = New DataRelation("rlDocument", dsDocument.Tables(strOldTableName).Columns("PersonalFileID"), dsDocument.Tables(strOldTableName1).Columns("PersonalFileID"), False)
        dsDocument.Relations.Add(relDocument)
        FillCountriesList()
        ' Runs once before any insert, so IDs again start at 1.
        ClearNewFenvalixTable(oNewFenvalixConnect, "tblPeopleFileLinkUKCensus")

        For Each drDocument As DataRow In relDocument.ParentTable.Rows 'tblDocument

            For Each drPFL As DataRow In drDocument.GetChildRows("rlDocument") 'tblPeopleFileLink
                Dim strCountry As String = GetCountryByExtra1(drDocument.Item("Extra1"))
                ' Only the country test differs from the Irish loop. Links of other countries
                ' still reach DoEvents and the cancel check.
                If strCountry = "UK" Then 'Process rows depending on the country
                    BeginRowConversion(drDocument, i)
                    If AddNewRowTo_tblPeopleFileLinkUKCensus(drDocument, drPFL, oNewFenvalixConnect, i + 1) Then
                        i = i + 1
                    End If
                    EndRowConversion(i)
                End If

                DoEvents()
                If gCancelDBUpgrade Then
                    Return i
                End If
            Next
        Next drDocument

        Return i
    End Function

    ''' <summary>
    ''' Maps one old link row to tblPeopleFileLinkUKCensus with ID i. Source columns are spread
    ''' differently for each census year. Any non-empty year inserts a row: years without a case of
    ''' their own, for example 1911, keep only the common fields. Only an empty year returns False.
    ''' </summary>
    Private Function AddNewRowTo_tblPeopleFileLinkUKCensus(ByVal OldRowD As DataRow, ByVal OldRowPFL As DataRow, ByVal oNewFenvalixConnect As OleDb.OleDbConnection, ByVal i As Integer) As Boolean

        Dim cmAddNew As New OleDb.OleDbCommand
        cmAddNew.Connection = oNewFenvalixConnect

        Dim NewID As Object
        Dim NewDocumentID As Object
        Dim NewDocumentTypeID As Object
        Dim newSurnameID As Object
        Dim newGivenID As Object
        Dim newPage As Object
        Dim newOrder As Object
        Dim newLocationID As Object
        Dim newFamily As Object = Nothing
        Dim newDwelling As Object = Nothing
        Dim newSheduleNo As Object = Nothing
        Dim newRelation As Object
        Dim newSex As Object
        Dim newAge As Object
        Dim newBeingBuilt As Object = Nothing
        Dim newBornInSameCountry As Object = Nothing
        Dim newBornPlace As Object = Nothing
        Dim NewUpdateDate As System.DateTime
        Dim newUpdatedBy As Object
        Dim newlineNo As Object
        Dim newRemarks As Object
        Dim newStatus As Object = Nothing
        Dim newInfirmities As Object
        Dim newOccupationID As Object
        Dim NewBuildingID As Object = Nothing
        Dim NewPersonID As Object
        Dim newAtHome As Object = Nothing
        Dim newEmployee As Object = Nothing
        Dim newEmployer As Object = Nothing
        Dim newCondition As Object

        If Not GetYearByExtra1(OldRowD.Item("Extra1")) = "" Then
            ' This compares the raw Extra1 value, not the derived year. For the 1841 case the
            ' Select below reassigns BornPlace from Father anyway, so that year's result does not
            ' depend on this test.
            If OldRowD.Item("Extra1") <> "1841" Then
                newBornPlace = OldRowPFL.Item("BirthPlace")
            End If

            Select Case GetYearByExtra1(OldRowD.Item("Extra1"))

                ' For 1841, BirthPlace fills BornInSameCountry (inserted as a boolean), and Father
                ' fills BornPlace.
                Case "1841"
                    newDwelling = OldRowPFL.Item("Dwelling#")
                    newFamily = OldRowPFL.Item("Family#")
                    newBornInSameCountry = OldRowPFL.Item("BirthPlace")
                    newBornPlace = OldRowPFL.Item("Father")

                Case "1851"
                    newSheduleNo = OldRowPFL.Item("Dwelling#")
                    newStatus = OldRowPFL.Item("M/S/Wd")

                Case "1861"
                    newSheduleNo = OldRowPFL.Item("Dwelling#")
                    newStatus = OldRowPFL.Item("M/S/Wd")

                ' For 1871 to 1891, Ward# goes to newFamily, Dwelling# goes to SheduleNo, and
                ' Family# goes to newDwelling. The 1851 and 1861 cases carry only SheduleNo and
                ' Status.
                Case "1871"
                    newFamily = OldRowPFL.Item("Ward#")
                    newSheduleNo = OldRowPFL.Item("Dwelling#")
                    newDwelling = OldRowPFL.Item("Family#")
                    newStatus = OldRowPFL.Item("M/S/Wd")

                Case "1881"
                    newFamily = OldRowPFL.Item("Ward#")
                    newSheduleNo = OldRowPFL.Item("Dwelling#")
                    newDwelling = OldRowPFL.Item("Family#")
                    newStatus = OldRowPFL.Item("M/S/Wd")

                Case "1891"
                    newFamily = OldRowPFL.Item("Ward#")
                    newSheduleNo = OldRowPFL.Item("Dwelling#")
                    newDwelling = OldRowPFL.Item("Family#")
                    ' Outofwork fills Employee, and Idiotic fills Employer; both are inserted as
                    ' booleans. Only the 1891 case sets them.
                    newEmployee = OldRowPFL.Item("Outofwork")
                    newEmployer = OldRowPFL.Item("Idiotic")
                    newStatus = OldRowPFL.Item("M/S/Wd")

                ' For 1901, Ward# and Family# become text flags. Zero or null gives "", and any
                ' other value gives "1". For example, Ward# = 3 gives "1", and Family# = 0 gives
                ' "".
                Case "1901"
                    If Not IsDBNull(OldRowPFL.Item("Ward#")) Then
                        If OldRowPFL.Item("Ward#") = 0 Then
                            newFamily = ""
                        Else
                            newFamily = "1"
                        End If
                    Else
                        newFamily = ""
                    End If

                    If Not IsDBNull(OldRowPFL.Item("Family#")) Then
                        If OldRowPFL.Item("Family#") = 0 Then
                            newBeingBuilt = ""
                        Else
                            newBeingBuilt = "1"
                        End If
                    Else
                        newBeingBuilt = ""
                    End If

                    newSheduleNo = OldRowPFL.Item("Dwelling#")
                    newStatus = OldRowPFL.Item("M/S/Wd")

            End Select

            NewID = i
            ' Fields from here to the stamps are common to every year and run after the
            ' year-specific Select.
            NewDocumentID = GetDocumentID(OldRowPFL.Item("PersonalFileID"), oNewFenvalixConnect)
            NewPersonID = OldRowPFL.Item("PersonID")
            newSurnameID = OldRowPFL.Item("SurnameID")
            newGivenID = OldRowPFL.Item("GivenID")
            newPage = OldRowPFL.Item("Page")
            newlineNo = OldRowPFL.Item("Line#")
            ' A null or 0 StreetID gives LocationID 0 without a query. Otherwise the street text
            ' is read from tblStreet in the old database.
            If Not IsDBNull(OldRowPFL.Item("StreetID")) AndAlso OldRowPFL.Item("StreetID") <> 0 Then
                Dim cmdStreet As New OleDb.OleDbCommand("Select Street from tblStreet Where StreetID=?", oOldFenvalixConnect)
                cmdStreet.Parameters.AddWithValue("@StreetID", OldRowPFL.Item("StreetID"))
                Dim str As Object = cmdStreet.ExecuteScalar
                Dim strStreet As String

                ' A missing street row gives Nothing rather than DBNull. VB compares Nothing as
                ' equal to "", so it also falls into the 0 case below.
                If IsDBNull(str) Then
                    strStreet = ""
                Else
                    strStreet = str
                End If
                Select Case strStreet
                    Case Is = ""
                        newLocationID = 0
                    Case Else
                        ' Non-empty street text is turned into a place dictionary ID through
                        ' GetDictID.
                        newLocationID = GetDictID(CBLDictionary.DictionaryModesEnum.dmPlace, strStreet)
                End Select
            Else
                newLocationID = 0
            End If

            newRelation = OldRowPFL.Item("Relationship")
            ' Sex passes through IsValidSizeValue with the source id, column names and target
            ' table, and its return value is inserted.
            newSex = IsValidSizeValue(OldRowPFL.Item("Sex"), OldRowPFL.Item("id"), "Sex", OldRowPFL.Table.TableName, "Sex", "tblPeopleFileLinkUKCensus")
            newAge = OldRowPFL.Item("age")
            newRemarks = OldRowPFL.Item("Remarks")
            newInfirmities = OldRowPFL.Item("Health")
            newOccupationID = OldRowPFL.Item("OccupationID")
            ' The old Blind column is held in newCondition. It ends up in the Blind column, not
            ' Condition.
            newCondition = OldRowPFL.Item("Blind")

            ' Update stamps follow the same rule as the Irish rows: today's date and the current
            ' user only when mblnPFLEntered is set and Entered is True.
            If mblnPFLEntered Then
                If OldRowPFL.Item("Entered") = True Then
                    NewUpdateDate = Now.Date
                    newUpdatedBy = MCommon.gstrUserName
                Else
                    NewUpdateDate = GetDefDate()
                    newUpdatedBy = ""
                End If
            Else
                NewUpdateDate = GetDefDate()
                newUpdatedBy = ""
            End If
        Else
            Return False
        End If


        ' Reached only for a non-empty year. The document type is resolved from the year and
        ' country derived from Extra1.
        NewDocumentTypeID = GetDocumentTypeID(GetYearByExtra1(OldRowD.Item("Extra1")), GetCountryByExtra1(OldRowD.Item("Extra1")), oNewFenvalixConnect)

        ' Values bind by position, not by variable name, so the 29 PR calls must stay in column
        ' order. Names do not always match their column: newlineNo fills [Order]. [Order] is
        ' bracketed because ORDER is an SQL keyword.
        cmAddNew.CommandText = "INSERT INTO tblPeopleFileLinkUKCensus(ID, PersonID,DocumentTypeID, SurnameID, DocumentID, GivenID, Page, [Order], LocationID, HouseInh, " & _
            "HouseUnInh, SheduleNo, Relation, Sex, Age, BeingBuilt, BornInSameCountry, BornPlace, Remarks, Status, OccupationID, LineNo, UpdateDate, UpdatedBy, AtHome, Employee, Employer, Condition, Blind) VALUES (" & PR(NewID) & ", " & _
            PR(NewPersonID) & ", " & PR(NewDocumentTypeID) & "," & PR(newSurnameID) & "," & PR(NewDocumentID) & ", " & PR(newGivenID) & ", " & PR(newPage) & ", " & _
            PR(newlineNo, eEnumTypeData.IsString) & ", " & PR(newLocationID) & ", " & PR(newFamily, eEnumTypeData.IsString) & ", " & PR(newDwelling, eEnumTypeData.IsString) & "," & PR(newSheduleNo) & ", " & PR(newRelation) & "," & _
            PR(newSex) & "," & PR(newAge) & "," & PR(newBeingBuilt, eEnumTypeData.IsString) & "," & PR(newBornInSameCountry, eEnumTypeData.IsBoolen) & "," & PR(newBornPlace) & "," & PR(newRemarks) & ", " & PR(newInfirmities) & ", " & _
            PR(newOccupationID) & ", " & PR(NewBuildingID) & ", " & PR(NewUpdateDate) & "," & PR(newUpdatedBy) & ", " & PR(newAtHome, eEnumTypeData.IsBoolen) & ", " & PR(newEmployee, eEnumTypeData.IsBoolen) & ", " & PR(newEmployer, eEnumTypeData.IsBoolen) & "," & PR(newStatus) & "," & PR(newCondition, eEnumTypeData.IsBoolen) & ")"

        ' As in the Irish insert, a failure is rethrown tagged with the PersonalFileID, and the
        ' command is disposed on both paths.
        Try
            cmAddNew.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception("  [PFL:  PersonalFileID=" & OldRowPFL.Item("PersonalFileID") & "]  " & ex.Message & "")
        Finally
            cmAddNew.Dispose()
        End Try

        ' Reaching here means one row was inserted, so the caller advances its count and next ID.
        Return True

    End Function


#End Region

End Class
