Option Explicit On

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Fenvalix.Common
Imports DevExpress.Mvvm.Native

Partial Public Class clsConversion

#Region "tblPeopleFileLinkUSCensus_B"

    ''' <summary>
    ''' Returns the number of rows written to tblPeopleFileLinkUSCensus_B. The Int32 count becomes
    ''' the String result, both at the end and on cancellation. Only links whose Document row
    ''' resolves to country "US" are offered to AddNewRowTo_tblPeopleFileLinkUSCensus_B.
    ''' </summary>
    Private Function tblPeopleFileLinkUSCensus_B(st As stTablesArray, ByVal oOldFenvalixConnect As OleDbConnection, ByVal oNewFenvalixConnect As OleDbConnection) As String
        Dim oDataAdapter As New OleDbDataAdapter
        Dim oAccessCommand As New OleDbCommand
        Dim i As Int32
        Dim sSQLString As String
        Dim oDaughterRow As DataRow
        Dim oDataSet As New DataSet()

        sSQLString = "select * from Document"
        oDataAdapter.SelectCommand = New OleDbCommand(sSQLString, oOldFenvalixConnect)
        oDataAdapter.Fill(oDataSet, "Document")

        sSQLString = "select * from PeopleFileLink"
        oDataAdapter.SelectCommand = New OleDbCommand(sSQLString, oOldFenvalixConnect)
        oDataAdapter.Fill(oDataSet, "PeopleFileLink")

        ' The loop walks parent rows, so a PeopleFileLink row whose PersonalFileID has no Document
        ' row is never visited. A PersonalFileID that appears in two Document rows makes its links
        ' visit twice, once under each document.
        Dim oRelation As DataRelation = New DataRelation("rlDocument", oDataSet.Tables("Document").Columns("PersonalFileID"), oDataSet.Tables("PeopleFileLink").Columns("PersonalFileID"), False)
        oDataSet.Relations.Add(oRelation)

        Call FillCountriesList()

        ' Emptying the target first keeps a rerun from duplicating rows. After a cancel, only the
        ' rows inserted so far remain.
        ClearNewFenvalixTable(oNewFenvalixConnect, "tblPeopleFileLinkUSCensus_B")

        For Each oDataRow As DataRow In oRelation.ParentTable.Rows
            For Each oDaughterRow In oDataRow.GetChildRows("rlDocument")
                ' The country is read from the parent Document row. Every link under one document
                ' therefore takes the same branch.
                Dim strCountry As String = GetCountryByExtra1(oDataRow("Extra1"))
                If strCountry = "US" Then
                    ' BeginRowConversion receives the count before this row, and EndRowConversion
                    ' receives it after. For example, with 4 rows added the progress shows 4, then
                    ' 5 if the insert succeeds.
                    Call BeginRowConversion(oDataRow, i)
                    ' i + 1 becomes the new row's ID. i only advances on True, so after a rejected
                    ' row such as a non-1870 year, the next row reuses that ID. An insert failure
                    ' throws instead, leaving this method for Start's per-table catch, which logs
                    ' it and moves to the next table.
                    If AddNewRowTo_tblPeopleFileLinkUSCensus_B(oDataRow, oDaughterRow, oNewFenvalixConnect, i + 1) = True Then
                        i = i + 1
                    End If
                    Call EndRowConversion(i)
                End If

                ' This runs for every link, US or not, so a cancel click is seen during long runs
                ' of non-US rows.
                DoEvents()
                ' Start logs this partial count and then sees the same flag and stops the whole
                ' run.
                If gCancelDBUpgrade = True Then
                    Return i
                End If
            Next
        Next

        Return i
    End Function

    ''' <summary>
    ''' Builds and executes one INSERT into tblPeopleFileLinkUSCensus_B from a Document row and one
    ''' of its PeopleFileLink rows. It returns False without writing when the document's year is
    ''' empty or anything other than "1870". The i parameter is used as the new row's ID.
    ''' </summary>
    Private Function AddNewRowTo_tblPeopleFileLinkUSCensus_B(OldRowD As DataRow, OldRowPFL As DataRow, oNewFenvalixConnect As OleDbConnection, ByVal i As Int32) As Boolean

        Dim oNewAccessCommand As New OleDbCommand

        oNewAccessCommand.Connection = oNewFenvalixConnect

        '***Important Note***
        'When adding a column of a data type of int to a table that will not accept a NULL value,
        'the value 0 is used as a default value by the system

        Dim ID, PersonID, BusinessLinkedID, SurnameID, DocumentID, GivenID, Page, [Day], [Month], [Year], Remarks, DW, Fam, Color, Sex, Age, MonthBornID, MonthMarriedID, BirthPlace, FatherBorn, MotherBorn, School, [Read], [Write], Status, RealEstate, PersonalEstate, OccupationID, Males21, MalesNoVote, Line, UpdatedBy As Object
        Dim [Entered] As Date
        ' An empty year rejects the row before any field is read.
        If Not GetYearByExtra1(OldRowD("Extra1")) = "" Then
            Select Case GetYearByExtra1(OldRowD("Extra1"))
                ' Only the 1870 layout is mapped. For example, a document whose year resolves to
                ' "1880" falls to Case Else and returns False.
                Case "1870"
                    ID = i
                    ' The ID is looked up through the new connection, so it depends on rows
                    ' already written there. In TablesArray the Document entry comes before every
                    ' PeopleFileLink entry.
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")
                    [Day] = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus_B")
                    Month = OldRowPFL("Month")
                    ' The year is written as the fixed text "1870", not taken from the link row.
                    [Year] = "1870"
                    DW = OldRowPFL("Dwelling#")
                    Fam = OldRowPFL("Family#")
                    ' When mblnPFLColor is False, the Color column is not read at all and DBNull
                    ' is written.
                    Color = If(mblnPFLColor, OldRowPFL("Color"), DBNull.Value)
                    Sex = OldRowPFL("Sex")
                    Age = OldRowPFL("Age")
                    MonthBornID = OldRowPFL("Bmonth")
                    MonthMarriedID = OldRowPFL("Mmonth")
                    BirthPlace = OldRowPFL("BirthPlace")
                    FatherBorn = OldRowPFL("Father")
                    MotherBorn = OldRowPFL("Mother")
                    School = OldRowPFL("School?")
                    [Read] = OldRowPFL("Read")
                    [Write] = OldRowPFL("Write")
                    Status = OldRowPFL("Health")
                    RealEstate = OldRowPFL("Real")
                    PersonalEstate = OldRowPFL("Pers")
                    OccupationID = OldRowPFL("OccupationID")
                    Males21 = OldRowPFL("20-30")
                    MalesNoVote = OldRowPFL("21NoVote")
                    Line = OldRowPFL("Line#")
                    Remarks = OldRowPFL("Remarks")
                    ' A row gets today's date and the current user only when mblnPFLEntered is set
                    ' and the old Entered flag is True. Every other case writes GetDefDate() and
                    ' an empty UpdatedBy.
                    If mblnPFLEntered Then
                        If OldRowPFL("Entered") = True Then
                            [Entered] = Now.Date
                            UpdatedBy = gstrUserName
                        Else
                            [Entered] = GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        [Entered] = GetDefDate()
                        UpdatedBy = ""
                    End If
                Case Else
                    Return False
            End Select

        Else
            Return False
        End If

        Dim oDocumentTypeID As Object = GetDocumentTypeID(GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)

        ' The column list and the VALUES are matched by position, and each has 33 entries. A
        ' column added to one must be added to the other at the same place. BusinessLinkedID is
        ' always written as the literal 0. For the three month columns, a value that PR renders as
        ' "Null" stays Null, and any other value goes through GetMonthNumberByName. IIf evaluates
        ' both branches, so that function is also called with the "Null" text, but only the chosen
        ' result is used.
        Dim sSQLString As String = "INSERT INTO tblPeopleFileLinkUSCensus_B" &
            "(ID, PersonID, BusinessLinkedID,SurnameID, DocumentID, GivenID, Page,[Day]," &
            " [Month], [Year], Remarks, DW, Fam, Color, Sex, Age, MonthBornID, MonthMarriedID," &
            " BirthPlace, FatherBorn, MotherBorn, School, [Read], [Write], Status, RealEstate," &
            " PersonalEstate, OccupationID, Males21, MalesNoVote, Line, UpdateDate, UpdatedBy)" &
            " VALUES (" _
            & PR(ID) & ", " _
            & PR(PersonID) & ", " _
            & "0, " _
            & PR(SurnameID) & ", " _
            & PR(DocumentID) & ", " _
            & PR(GivenID) & ", " _
            & PR(Page) & ", " _
            & PR([Day]) & ", " _
            & IIf(PR(Month, eEnumTypeData.IsOriginal) = "Null", "Null", GetMonthNumberByName(PR(Month, eEnumTypeData.IsOriginal))) & ", " _
            & PR([Year]) & ", " _
            & PR(Remarks) & ", " _
            & PR(DW) & ", " _
            & PR(Fam, eEnumTypeData.IsOriginal) & ", " _
            & PR(Color) & ", " _
            & PR(Sex) & ", " _
            & PR(Age) & ", " _
            & IIf(PR(MonthBornID, eEnumTypeData.IsOriginal) = "Null", "Null", GetMonthNumberByName(PR(MonthBornID, eEnumTypeData.IsOriginal))) & ", " _
            & IIf(PR(MonthMarriedID, eEnumTypeData.IsOriginal) = "Null", "Null", GetMonthNumberByName(PR(MonthMarriedID, eEnumTypeData.IsOriginal))) & ", " _
            & PR(BirthPlace) & ", " _
            & PR(FatherBorn) & ", " _
            & PR(MotherBorn) & ", " _
            & PR(School) & ", " _
            & PR([Read]) & ", " _
            & PR([Write]) & ", " _
            & PR(Status) & ", " _
            & PR(RealEstate) & ", " _
            & PR(PersonalEstate) & ", " _
            & PR(OccupationID) & ", " _
            & PR(Males21) & ", " _
            & PR(MalesNoVote) & ", " _
            & PR(Line, eEnumTypeData.IsOriginal) & ", " _
            & PR([Entered]) & ", " _
            & PR(UpdatedBy) & ")"

        oNewAccessCommand.CommandText = sSQLString
        Try
            oNewAccessCommand.ExecuteNonQuery()
        Catch ex As Exception
            ' The rethrown exception carries the PersonalFileID in its message, but not the
            ' original exception type. The remaining links of this table are not converted.
            Throw New Exception("  " & "[PFL:  PersonalFileID=" & OldRowPFL("PersonalFileID") & "]  " & ex.Message & "")
        Finally
            ' The command is disposed whether the insert succeeds or fails.
            oNewAccessCommand.Dispose()
        End Try

        ' True is reached only after the insert executed without an exception.
        Return True

    End Function

#End Region

#Region "tblPeopleFileLinkUSCensus_C"

    ''' <summary>
    ''' Follows the same load, relate, clear and per-link flow as tblPeopleFileLinkUSCensus_B, but
    ''' writes tblPeopleFileLinkUSCensus_C through AddNewRowTo_tblPeopleFileLinkUSCensus_C. The
    ''' count it returns as a String counts only successful inserts.
    ''' </summary>
    Private Function tblPeopleFileLinkUSCensus_C(st As stTablesArray, ByVal oOldFenvalixConnect As OleDbConnection, ByVal oNewFenvalixConnect As OleDbConnection) As String
        Dim oDataAdapter As New OleDbDataAdapter
        Dim oAccessCommand As New OleDbCommand
        Dim i As Int32
        Dim sSQLString As String
        Dim oDaughterRow As DataRow

        Dim oDataSet As New DataSet()

        sSQLString = "select * from Document"
        oDataAdapter.SelectCommand = New OleDbCommand(sSQLString, oOldFenvalixConnect)
        oDataAdapter.Fill(oDataSet, "Document")

        sSQLString = "select * from PeopleFileLink"
        oDataAdapter.SelectCommand = New OleDbCommand(sSQLString, oOldFenvalixConnect)
        oDataAdapter.Fill(oDataSet, "PeopleFileLink")

        Dim oRelation As DataRelation = New DataRelation("rlDocument", oDataSet.Tables("Document").Columns("PersonalFileID"), oDataSet.Tables("PeopleFileLink").Columns("PersonalFileID"), False)
        oDataSet.Relations.Add(oRelation)

        Call FillCountriesList()

        ClearNewFenvalixTable(oNewFenvalixConnect, "tblPeopleFileLinkUSCensus_C")

        For Each oDataRow As DataRow In oRelation.ParentTable.Rows
            For Each oDaughterRow In oDataRow.GetChildRows("rlDocument")
                Dim strCountry As String = GetCountryByExtra1(oDataRow("Extra1"))
                If strCountry = "US" Then
                    Call BeginRowConversion(oDataRow, i)
                    ' The ID handed over is one more than the rows added so far. A False result
                    ' leaves i unchanged, so that number is offered again to the next US link.
                    If AddNewRowTo_tblPeopleFileLinkUSCensus_C(oDataRow, oDaughterRow, oNewFenvalixConnect, i + 1) = True Then
                        i = i + 1
                    End If
                    Call EndRowConversion(i)
                End If

                DoEvents()
                ' The cancel check follows every link, so the partial count returned here matches
                ' the rows already inserted into tblPeopleFileLinkUSCensus_C.
                If gCancelDBUpgrade = True Then
                    Return i
                End If
            Next
        Next

        Return i
    End Function

#End Region

End Class
