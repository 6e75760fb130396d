' Upgrades an Access database schema one version step at a time, with one public Sub per step.
' Each step works through the shared clsDBUpgrade helper to run Jet SQL, drop and re-add columns,
' indexes, tables and stored queries. Most steps drop an object before recreating it, so they
' still work when the object already exists. Each step reports its result through
' ConversionLogMessage and SetStatusFlag. On a failure it logs the exception message, sets the
' Error flag and returns, so later blocks of that step never run; on success it logs an
' Information message and sets the Information flag. Upgrade316 and Upgrade319 act only when
' mUserFenvalixDbVersion passes their test.
Imports Fenvalix.Common
Imports Fenvalix.UDT
Imports DevExpress.Mvvm.Native

Public Partial Class cDB3Upgrade

    ''' <summary>
    ''' Shared query-body fields, each passed to clsDBUpgrade.AddQuery as the definition of the
    ''' stored query with the same name; being Shared, one copy serves every cDB3Upgrade instance.
    ''' </summary>
    Private Shared qryPeopleInsert As String
    Private Shared qryPeopleUpdate As String
    Private Shared qryPeopleFileLinkDocumentGetByDocID As Object
    Private Shared qryRelationInsert As Object
    Private Shared qryRelationDeleteByID As Object
    Private Shared qryRelationGetAll As Object
    Private Shared qryRelationUpdate As Object
    Private Shared qryPeopleFileLinkFORCensusUpdate As Object
    Private Shared qryPeopleFileLinkUSCensusUpdate_D As Object
    Private Shared qryPeopleFileLinkCANCensusUpdate_1 As Object
    Private Shared qryPeopleFileLinkCANCensusUpdate_A1 As Object
    Private Shared qryPeopleFileLinkUSCensusUpdate_E2 As Object
    Private Shared qryPeopleFileLinkUSCensusUpdate_B As Object
    Private Shared qryBaseBusinessDocumentTab As Object
    Private Shared qryBaseBusinessCensusSubstTab As Object
    Private Shared qryBasePersonResearchTab As Object
    Private Shared qryEventDeleteByID As Object
    Private Shared qryVillageDeleteByID As Object
    Private Shared qrySurnameDeleteByID As Object
    Private Shared qrySubjectDeleteByID As Object
    Private Shared qryLRDeleteByID As Object
    Private Shared qryDistrictDeleteByID As Object

#Region "DB Upgrade"

#Region "Step 3.0.15"
    ''' <summary>
    ''' Right-aligns page, line, order and reference numbers stored as text so that text sorting
    ''' follows numeric order. It then rebuilds the relationship schema: the RelationID columns,
    ''' tblRelation, its queries and the census update queries. The blocks run in sequence and any
    ''' fatal error returns at once.
    ''' </summary>
    Public Sub Upgrade315()
        Try
            Dim sSQL As String = ""
            Dim sTable As String

            'Fix the Page Field formatting errors
            For Each sTable In {"tblPeopleFileLink", "tblBusinessFileLink"} 'First, change the format
                ' Prefixes the trimmed value with five spaces and keeps the rightmost n
                ' characters, where n is 5 unless the stored value is longer than 5. Page "12"
                ' gives "     12" and keeps 5, so the result is "   12". A null Page gives five
                ' spaces. A 7-character Page such as "1234567" keeps all 7 characters. Because a
                ' space sorts before any digit, "   12" now sorts ahead of "  100".
                sSQL = String.Format("UPDATE {0} SET [{0}].[Page] = Right$(Space$(5)+IIF([Page] IS NULL,'',Trim$([Page])), IIf([Page] IS NULL, 5,IIf(Len([Page])>5,Len([Page]),5)))", sTable)
                clsDBUpgrade.SQLExecute(sSQL)
            Next
            ' The UK census table also pads its Order and SheduleNo columns, using the same rule
            ' in a single UPDATE.
            sSQL = String.Format("UPDATE {0} SET [{0}].[Page] = Right$(Space$(5)+IIF([Page] IS NULL, '', Trim$([Page])), IIf([Page] IS NULL, 5 , IIf(Len([Page])>5,Len([Page]),5))), [{0}].[Order] = Right$(Space$(5)+IIF([Order] IS NULL, '', Trim$([Order])),IIf([Order] IS NULL, 5, IIf(Len([Order])>5,Len([Order]),5))), [{0}].[SheduleNo] = Right$(Space$(5)+IIF([SheduleNo] IS NULL, '',Trim$([SheduleNo])), IIF([SheduleNo] IS NULL, 5, IIf(Len([SheduleNo])>5,Len([SheduleNo]),5)))", "tblPeopleFileLinkUKCensus")
            clsDBUpgrade.SQLExecute(sSQL)
            ' The CAN census A table pads RefPage and RefLineNo as well as Page and LineNo.
            sSQL = String.Format("UPDATE {0} SET [{0}].[Page] = Right$(Space$(5)+IIF([Page] IS NULL, '', Trim$([Page])), IIf([Page] IS NULL, 5 , IIf(Len([Page])>5,Len([Page]),5))), [{0}].[LineNo] = Right$(Space$(5)+IIF([LineNo] IS NULL, '', Trim$([LineNo])),IIf([LineNo] IS NULL, 5, IIf(Len([LineNo])>5,Len([LineNo]),5))), [{0}].[RefPage] = Right$(Space$(5)+IIF([RefPage] IS NULL, '', Trim$([RefPage])),IIf([RefPage] IS NULL, 5, IIf(Len([RefPage])>5,Len([RefPage]),5))), [{0}].[RefLineNo] = Right$(Space$(5)+IIF([RefLineNo] IS NULL, '',Trim$([RefLineNo])), IIF([RefLineNo] IS NULL, 5, IIf(Len([RefLineNo])>5,Len([RefLineNo]),5)))", "tblPeopleFileLinkCANCensus_A")
            clsDBUpgrade.SQLExecute(sSQL)

            ' These three tables hold their line number in a column named LineNo.
            For Each sTable In {"tblPeopleFileLinkCANCensus", "tblPeopleFileLinkCensusSubst", "tblPeopleFileLinkUSCensus_E"}
                sSQL = String.Format("UPDATE {0} SET [{0}].[Page] = Right$(Space$(5)+IIF([Page] IS NULL, '', Trim$([Page])), IIf([Page] IS NULL, 5 , IIf(Len([Page])>5,Len([Page]),5))), [{0}].[LineNo] = Right$(Space$(5)+IIF([LineNo] IS NULL, '',Trim$([LineNo])), IIF([LineNo] IS NULL, 5, IIf(Len([LineNo])>5,Len([LineNo]),5)))", sTable)
                clsDBUpgrade.SQLExecute(sSQL)
            Next
            ' These tables name their line column Line rather than LineNo, so they need a separate
            ' statement shape.
            For Each sTable In {"tblPeopleFileLinkAllCensus", "tblPeopleFileLinkDocument", "tblPeopleFileLinkFORCensus", "tblPeopleFileLinkFRCensus", "tblPeopleFileLinkUSCensus", "tblPeopleFileLinkUSCensus_A", "tblPeopleFileLinkUSCensus_B", "tblPeopleFileLinkUSCensus_C", "tblPeopleFileLinkUSCensus_D"}
                sSQL = String.Format("UPDATE {0} SET [{0}].[Page] = Right$(Space$(5)+IIF([Page] IS NULL, '', Trim$([Page])), IIf([Page] IS NULL, 5 , IIf(Len([Page])>5,Len([Page]),5))), [{0}].[Line] = Right$(Space$(5)+IIF([Line] IS NULL, '',Trim$([Line])), IIF([Line] IS NULL, 5, IIf(Len([Line])>5,Len([Line]),5)))", sTable)
                clsDBUpgrade.SQLExecute(sSQL)
            Next
        Catch ex As Exception
            ' A formatting failure stops the step before any relationship changes are made, so the
            ' schema is left as it was.
            ConversionLogMessage("Error while formatting page/line values, step 3.0.15.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' Errors in this block are swallowed, so a column, query or table that does not exist yet
        ' does not stop the step. Dropping RelationID discards any relation links already stored
        ' in these tables.
        Try
            'Delete relationship columns and tables
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkCANCensus", "RelationID")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "RelationID")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkFORCensus", "RelationID")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkFRCensus", "RelationID")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "RelationID")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_D", "RelationID")
            'Delete tblRelation and queries
            clsDBUpgrade.DeleteQuery("qryRelationInsert")
            clsDBUpgrade.DeleteQuery("qryRelationDeleteByID")
            clsDBUpgrade.DeleteQuery("qryRelationGetAll")
            clsDBUpgrade.DeleteQuery("qryRelationUpdate")
            clsDBUpgrade.DeleteTable("tblRelation")
        Catch ex As Exception
        End Try


        ' Re-adding after the drop leaves each listed table with exactly one new, empty RelationID
        ' column, whatever state it was in before.
        Try
            'add relationship columns
            clsDBUpgrade.AddColumn("tblPeopleFileLinkCANCensus", "RelationID", cDBUpgrade.ColumnType.INT, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "RelationID", cDBUpgrade.ColumnType.INT, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkFORCensus", "RelationID", cDBUpgrade.ColumnType.INT, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkFRCensus", "RelationID", cDBUpgrade.ColumnType.INT, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "RelationID", cDBUpgrade.ColumnType.INT, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_D", "RelationID", cDBUpgrade.ColumnType.INT, -1, True)
        Catch ex As Exception
            ConversionLogMessage("Error while adding relationship columns, step 3.0.15.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' RelationID is an AUTOINCREMENT primary key and Relation holds up to 100 characters.
        ' CREATE TABLE fails if tblRelation still exists, which happens when the silent delete
        ' above did not succeed; the step then ends with an error.
        Try
            'Add tblRelation
            Dim sSQL As String = "CREATE TABLE [tblRelation]([RelationID] AUTOINCREMENT CONSTRAINT PrimaryKey PRIMARY KEY, [Relation] TEXT (100));"
            clsDBUpgrade.SQLExecute(sSQL)
            clsDBUpgrade.AddIndex("tblRelation", "RelationID", "RelationID", False, False)
            clsDBUpgrade.AddIndex("tblRelation", "Relation", "Relation", False, False)
        Catch ex As Exception
            ConversionLogMessage("Error while creating tblRelation, step 3.0.15", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' The census update queries are dropped here and recreated below with their new bodies.
        ' The relation queries were already dropped in the earlier block, so they are only added
        ' here.
        Try
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkCANCensusUpdate_2")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkCANCensusUpdate_1")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusUpdate_C")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusUpdate_D")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkFRCensusUpdate")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkFORCensusUpdate")
            'Add new queries
            clsDBUpgrade.AddQuery("qryRelationInsert", "[@Relation] TEXT", qryRelationInsert)
            clsDBUpgrade.AddQuery("qryRelationDeleteByID", "[@RelationID] INT", qryRelationDeleteByID)
            clsDBUpgrade.AddQuery("qryRelationGetAll", "", qryRelationGetAll)
            clsDBUpgrade.AddQuery("qryRelationUpdate", "[@RelationID] INT", qryRelationUpdate)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkCANCensusUpdate_1", "", qryPeopleFileLinkCANCensusUpdate_1)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkCANCensusUpdate_2", "", qryPeopleFileLinkCANCensusUpdate_2)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusUpdate_C", "", qryPeopleFileLinkUSCensusUpdate_C)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusUpdate_D", "", qryPeopleFileLinkUSCensusUpdate_D)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkFRCensusUpdate", "", qryPeopleFileLinkFRCensusUpdate)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkFORCensusUpdate", "", qryPeopleFileLinkFORCensusUpdate)
        Catch ex As Exception
            ConversionLogMessage("Error while updating queries, step 3.0.15.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' Must run after tblRelation and its queries exist. If it fails, the table and queries
        ' stay in place but the step is flagged as an error.
        Try
            'Add a one-time-only relationship list setup (Available relationships set here)
            clsDBUpgrade.SetupRelationshipList()
        Catch ex As Exception
            ConversionLogMessage("Error while initializing the relationship list, step 3.0.15.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' Reached only when every fatal block above completed without an exception.
        ConversionLogMessage("Database upgrade step 3.0.15 (Page/Line field modification) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub
#End Region

#Region "Step 3.0.16"
    ''' <summary>
    ''' Replaces qryPeopleFileLinkDocumentGetByDocID only for databases whose recorded version is
    ''' exactly v315. Every other version logs that the patch is not required, and the Information
    ''' flag is still set.
    ''' </summary>
    Public Sub Upgrade316()

        Try
            'This query is a critical patch that should have been included in 3.0.14 upgrade
            If mUserFenvalixDbVersion = eFenvalixVersion.v315 Then
                clsDBUpgrade.DeleteQuery("qryPeopleFileLinkDocumentGetByDocID")
                clsDBUpgrade.AddQuery("qryPeopleFileLinkDocumentGetByDocID", "[@DocumentID] INT", qryPeopleFileLinkDocumentGetByDocID)
                ConversionLogMessage("Database upgrade step 3.0.16 (Query Patch) completed successfully.", "", ELogPriority.Information, False)
            Else
                ConversionLogMessage("Database upgrade step 3.0.16 (Query Patch) not required.", "", ELogPriority.Information, False)
            End If
        Catch ex As Exception
            ConversionLogMessage("Error while updating queries, step 3.0.16.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try
        ' Set on both branches of the version test, but skipped when the catch returns early.
        SetStatusFlag(ELogPriority.Information)

    End Sub
#End Region

#Region "Step 3.0.17"
    ''' <summary>
    ''' Adds a text Company column to three census tables and fills it from tblBusiness, then
    ''' recreates the related update and report queries.
    ''' </summary>
    Public Sub Upgrade317()
        ' Errors are ignored so that a Company column that is not there yet does not stop the
        ' step.
        Try
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkCANCensus_A", "Company")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_B", "Company")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_E", "Company")
        Catch ex As Exception
        End Try

        Try
            'Add Company column in CAN Census A, US Census F and G tab
            clsDBUpgrade.AddColumn("tblPeopleFileLinkCANCensus_A", "Company", cDBUpgrade.ColumnType.TEXT, 255, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_B", "Company", cDBUpgrade.ColumnType.TEXT, 255, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_E", "Company", cDBUpgrade.ColumnType.TEXT, 255, True)
            'populate CANCensus_A table
            Dim sSQLQuery As String = "UPDATE (tblPeopleFileLinkCANCensus_A INNER JOIN tblBusiness ON [tblPeopleFileLinkCANCensus_A].[InstitutionID] = [tblBusiness].[BusinessID]) INNER JOIN tblDocuments ON [tblPeopleFileLinkCANCensus_A].[DocumentID] = [tblDocuments].[DocumentID] SET [tblPeopleFileLinkCANCensus_A].[Company] = [tblBusiness].[Business/Organization Name] WHERE (([tblDocuments].[DocumentTypeID] = 62) OR ([tblDocuments].[DocumentTypeID] = 63))"
            clsDBUpgrade.SQLExecute(sSQLQuery)
            sSQLQuery = "UPDATE (tblPeopleFileLinkCANCensus_A INNER JOIN tblBusiness ON [tblPeopleFileLinkCANCensus_A].[CompanyID] = [tblBusiness].[BusinessID]) INNER JOIN tblDocuments ON [tblPeopleFileLinkCANCensus_A].[DocumentID] = [tblDocuments].[DocumentID] SET [tblPeopleFileLinkCANCensus_A].[Company] = [tblBusiness].[Business/Organization Name] WHERE ([tblDocuments].[DocumentTypeID] = 64)"
            clsDBUpgrade.SQLExecute(sSQLQuery)
            'populate tblPeopleFileLinkUSCensus_B
            sSQLQuery = "UPDATE (tblPeopleFileLinkUSCensus_B INNER JOIN tblBusiness ON [tblPeopleFileLinkUSCensus_B].[BusinessID] = [tblBusiness].[BusinessID]) INNER JOIN tblDocuments ON [tblPeopleFileLinkUSCensus_B].[DocumentID] = [tblDocuments].[DocumentID] SET [tblPeopleFileLinkUSCensus_B].[Company] = [tblBusiness].[Business/Organization Name] WHERE ([tblDocuments].[DocumentTypeID] IN (75, 81, 106))"
            clsDBUpgrade.SQLExecute(sSQLQuery)
            ' USCensus_E takes the name through CompanyID for document types 86 and 109.
            sSQLQuery = "UPDATE (tblPeopleFileLinkUSCensus_E INNER JOIN tblBusiness ON [tblPeopleFileLinkUSCensus_E].[CompanyID] = [tblBusiness].[BusinessID]) INNER JOIN tblDocuments ON [tblPeopleFileLinkUSCensus_E].[DocumentID] = [tblDocuments].[DocumentID] SET [tblPeopleFileLinkUSCensus_E].[Company] = [tblBusiness].[Business/Organization Name] WHERE ([tblDocuments].[DocumentTypeID] IN (86, 109))"
            clsDBUpgrade.SQLExecute(sSQLQuery)


            ' Each update query is dropped and recreated straight away, so the new Company column
            ' exists before the query is defined.
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkCANCensusUpdate_A1")
            clsDBUpgrade.AddQuery("qryPeopleFileLinkCANCensusUpdate_A1", "", qryPeopleFileLinkCANCensusUpdate_A1)
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkCANCensusUpdate_A2")
            clsDBUpgrade.AddQuery("qryPeopleFileLinkCANCensusUpdate_A2", "", qryPeopleFileLinkCANCensusUpdate_A2)
            'Modify qryPeopleFileLinkUSCensusUpdate_B
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusUpdate_B")
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusUpdate_B", "", qryPeopleFileLinkUSCensusUpdate_B)
            'Modify qryPeopleFileLinkUSCensusUpdate_E2
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusUpdate_E2")
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusUpdate_E2", "", qryPeopleFileLinkUSCensusUpdate_E2)

            'Update Report queries
            'Update Business Union report 
            clsDBUpgrade.DeleteQuery("qryReportBusinessUnion")
            'Delete CensusCANNonPop Report
            clsDBUpgrade.DeleteQuery("qryReportCensusCANNonPop")
            'Update Census1850ManTab Report
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1850Man")
            'Update CensusUS1880Man12 Report
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1880Man12")
            'Update CensusUS1880Man3456 Report
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1880Man3456")
            'Update CensusUS1880ManRest Report
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1880ManRest")
            'Update Business Union report 
            clsDBUpgrade.AddQuery("qryReportBusinessUnion", "", qryReportBusinessUnion)
            'Update CensusCANNonPop Report
            clsDBUpgrade.AddQuery("qryReportCensusCANNonPop", "", qryReportCensusCANNonPop)
            'Update Census1850ManTab Report
            clsDBUpgrade.AddQuery("qryReportCensusUS1850Man", "", qryReportCensusUS1850Man)
            'Update CensusUS1880Man12 Report
            clsDBUpgrade.AddQuery("qryReportCensusUS1880Man12", "", qryReportCensusUS1880Man12)
            'Update CensusUS1880Man3456 Report
            clsDBUpgrade.AddQuery("qryReportCensusUS1880Man3456", "", qryReportCensusUS1880Man3456)
            'Update CensusUS1880ManRest Report
            clsDBUpgrade.AddQuery("qryReportCensusUS1880ManRest", "", qryReportCensusUS1880ManRest)

        Catch ex As Exception
            ConversionLogMessage("Error while updating queries and tables, step 3.0.17.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.17 (query and table updates) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub
#End Region

#Region "Step 3.0.18"

    Public Sub Upgrade318()

        Try
            'Modify qryBaseBusinessDocumentTab 
            clsDBUpgrade.DeleteQuery("qryBaseBusinessDocumentTab")
            clsDBUpgrade.AddQuery("qryBaseBusinessDocumentTab", "[@BusinessID] INT", qryBaseBusinessDocumentTab)
            'Modify qryBaseBusinessCensusSubstTab
            clsDBUpgrade.DeleteQuery("qryBaseBusinessCensusSubstTab")
            clsDBUpgrade.AddQuery("qryBaseBusinessCensusSubstTab", "[@BusinessID] INT", qryBaseBusinessCensusSubstTab)
            'Modify qryBasePersonCensusSubstTab
            clsDBUpgrade.DeleteQuery("qryBasePersonCensusSubstTab")
            clsDBUpgrade.AddQuery("qryBasePersonCensusSubstTab", "[@PersonID] INT", qryBasePersonCensusSubstTab)
            'Modify qryBasePersonResearchTab 
            clsDBUpgrade.DeleteQuery("qryBasePersonResearchTab")
            clsDBUpgrade.AddQuery("qryBasePersonResearchTab", "[@PersonID] INT", qryBasePersonResearchTab)

        Catch ex As Exception
            ConversionLogMessage("Error while updating queries and tables, step 3.0.18.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.18 (query updates) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub
#End Region

#Region "Step 3.0.19"
    Public Sub Upgrade319()

        Try
            ' This compares the enum by its underlying numeric value, so it depends on how
            ' eFenvalixVersion is numbered. Databases below the threshold skip the patch but are
            ' still logged as successful.
            If mUserFenvalixDbVersion >= 18 Then
                ' Recreates the same query Upgrade317 rebuilt, using the current value of
                ' qryPeopleFileLinkUSCensusUpdate_B.
                clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusUpdate_B")
                clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusUpdate_B", "", qryPeopleFileLinkUSCensusUpdate_B)
            End If
        Catch ex As Exception
            ConversionLogMessage("Error while updating queries and tables, step 3.0.19.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.19 (query update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub
#End Region

#Region "Step 3.0.20"
    Public Sub Upgrade320()

        Try
            'Delete qryVillageDeleteByID
            clsDBUpgrade.DeleteQuery("qryVillageDeleteByID")
            'Delete qryEventDeleteByID
            clsDBUpgrade.DeleteQuery("qryEventDeleteByID")
            'Delete qrySurnameDeleteByID
            clsDBUpgrade.DeleteQuery("qrySurnameDeleteByID")
            'Delete qrySubjectDeleteByID
            clsDBUpgrade.DeleteQuery("qrySubjectDeleteByID")
            'Delete qryLRDeleteByID
            clsDBUpgrade.DeleteQuery("qryLRDeleteByID")
            'Delete qryDistrictDeleteByID
            clsDBUpgrade.DeleteQuery("qryDistrictDeleteByID")
            'Add qryEventDeleteByID
            clsDBUpgrade.AddQuery("qryEventDeleteByID", "[@IDET] INT", qryEventDeleteByID)
            'Add qryVillageDeleteByID
            clsDBUpgrade.AddQuery("qryVillageDeleteByID", "[@VillageID] INT", qryVillageDeleteByID)
            'Add qrySurnameDeleteByID
            clsDBUpgrade.AddQuery("qrySurnameDeleteByID", "[@SurnameID] INT", qrySurnameDeleteByID)
            'Add qrySubjectDeleteByID
            clsDBUpgrade.AddQuery("qrySubjectDeleteByID", "[@SubjectID] INT", qrySubjectDeleteByID)
            'Add qryLRDeleteByID
            clsDBUpgrade.AddQuery("qryLRDeleteByID", "[@IDLR] INT", qryLRDeleteByID)
            'Add qryDistrictDeleteByID
            clsDBUpgrade.AddQuery("qryDistrictDeleteByID", "[@DistrictID] INT", qryDistrictDeleteByID)
        Catch ex As Exception
            ConversionLogMessage("Error while updating queries, step 3.0.20.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub

        End Try

        ConversionLogMessage("Database upgrade step 3.0.20 (query updates) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub
#End Region

#Region "Step 3.0.21"
    ''' <summary>
    ''' Replaces qryReportDoc, which takes no parameters.
    ''' </summary>
    Public Sub Upgrade321()

        Try
            'Modify qryReportDoc
            clsDBUpgrade.DeleteQuery("qryReportDoc")
            clsDBUpgrade.AddQuery("qryReportDoc", "", qryReportDoc)
        Catch ex As Exception
            ConversionLogMessage("Error while updating queries, step 3.0.21.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub

        End Try

        ConversionLogMessage("Database upgrade step 3.0.21 (query updates) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub
#End Region

#Region "Step 3.0.22"
    ''' <summary>
    ''' Changes nothing in the database; it only logs success and sets the Information flag.
    ''' </summary>
    Public Sub Upgrade322()

        ConversionLogMessage("Database upgrade step 3.0.22 (query update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub
#End Region

#Region "Step 3.0.23"
    ''' <summary>
    ''' Adds three 10-character text sort columns to tblPeople, recreates the people insert and
    ''' update queries, and fills the new columns.
    ''' </summary>
    Public Sub Upgrade323()

        ' Errors are ignored so that missing sort columns do not stop the step; any values already
        ' stored in them are discarded.
        Try
            clsDBUpgrade.DeleteColumn("tblPeople", "SortBirth")
            clsDBUpgrade.DeleteColumn("tblPeople", "SortMarriage")
            clsDBUpgrade.DeleteColumn("tblPeople", "SortDeath")
        Catch ex As Exception
        End Try
        Try
            'Add sorted date columns
            clsDBUpgrade.AddColumn("tblPeople", "SortBirth", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeople", "SortMarriage", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeople", "SortDeath", cDBUpgrade.ColumnType.TEXT, 10, True)

            ' The insert and update queries are recreated only after the sort columns exist, so
            ' the new definitions can refer to them.
            clsDBUpgrade.DeleteQuery("qryPeopleInsert")
            clsDBUpgrade.AddQuery("qryPeopleInsert", "", qryPeopleInsert)
            clsDBUpgrade.DeleteQuery("qryPeopleUpdate")
            clsDBUpgrade.AddQuery("qryPeopleUpdate", "", qryPeopleUpdate)

            'Create Sorted dates
            clsDBUpgrade.FillSortedDates(eTypeOperation.Upgrade)

        Catch ex As Exception
            ConversionLogMessage("Error while adding sorted dates, updating queries, step 3.0.23.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub

        End Try

        ConversionLogMessage("Database upgrade step 3.0.23 (query updates; sorting of dates) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub
#End Region

#Region "Step 3.0.24"
    ''' <summary>
    ''' Rebuilds the PersonalFileID index on tblDocuments by dropping it and adding it again.
    ''' </summary>
    Public Sub Upgrade324()

        Try
            ' The inner Try swallows a failed drop, for example when the index is absent, so only
            ' an AddIndex failure reaches the outer handler and aborts the step.
            Try
                'Remove index on PersonalFileID
                clsDBUpgrade.DeleteIndex("tblDocuments", "PersonalFileID")
            Catch ex As Exception
            End Try

            'Add index on PersonalFileID
            clsDBUpgrade.AddIndex("tblDocuments", "PersonalFileID", "PersonalFileID", False, False)
        Catch ex As Exception
            ConversionLogMessage("Error while changing index parameters, step 3.0.24.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try
        ConversionLogMessage("Database upgrade step 3.0.24 (modify indexing) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub
#End Region

#Region "Step 3.0.25"
    ''' <summary>
    ''' Changes tblPeople.MarriageYear to a 255-character text column; any error ends the step with
    ''' the Error flag set.
    ''' </summary>
    Public Sub Upgrade325()

        Try
            clsDBUpgrade.ChangeColumn("tblPeople", "MarriageYear", cDBUpgrade.ColumnType.TEXT, 255, True)
        Catch ex As Exception
            ConversionLogMessage("Error while changing index parameters, step 3.0.25.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try
        ConversionLogMessage("Database upgrade step 3.0.25 (modify marriage column size) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub
#End Region

#End Region

End Class
