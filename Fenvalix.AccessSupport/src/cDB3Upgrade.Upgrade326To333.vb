' Upgrades the Access database schema through steps 3.26 and 3.28 to 3.33, each step a public
' method that changes columns, stored queries and data through clsDBUpgrade. Most steps follow a
' delete-then-add pattern: an object is dropped inside a Try whose exception is ignored, because
' it may not exist yet, and then it is recreated, so a step can run again. The shared string
' fields hold SQL text that the steps install as stored queries, or in step 3.33 run directly.
' Each step reports through ConversionLogMessage and SetStatusFlag, with Error on a failure it
' stops for and Information when it reaches its end. No step here calls another one.
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports Fenvalix.Common
Imports Fenvalix.DBUtils
Imports Fenvalix.Sheets
Imports System.Windows.Controls
Imports System.Diagnostics.Eventing.Reader

Partial Public Class cDB3Upgrade

    ''' <summary>
    ''' The SQL text for the queries Upgrade328 recreates under the same names through AddQuery is
    ''' held in the fields from here to qryReportPeopleSync.
    ''' </summary>
    Private Shared qryPeopleGetAll As String
    Private Shared qrySyncID As String
    Private Shared qryPeopleGetAllwithSync As String
    Private Shared qrySourceGetAll As String
    Private Shared qrySyncSrcID
    Private Shared qrySourceGetAllwithSync
    Private Shared qryPeopleGetAllwithSyncRecent
    Private Shared qrySourceGetAllwithSyncRecent
    Private Shared qryReportPeopleSync
    ''' <summary>
    ''' The fields from qryBasePersonCensusTab to qryPFLSyncByDocID, plus qryAllSourcesByRepos and
    ''' the two ByImage fields, are the query bodies Upgrade331 installs.
    ''' </summary>
    Private Shared qryBasePersonCensusTab As String
    Private Shared qryAllDocsForPersonID As String
    Private Shared qryPFLAllCensusSyncByDocID As String
    Private Shared qryPFLCANCensusSyncByDocID As String
    Private Shared qryPFLCANCensusASyncByDocID As String
    Private Shared qryPFLCenSubstSyncByDocID As String
    Private Shared qryPFLDocSyncByDocID As String
    Private Shared qryPFLFORCensusSyncByDocID As String
    Private Shared qryPFLFRCensusSyncByDocID As String
    Private Shared qryPFLUKCensusSyncByDocID As String
    Private Shared qryPFLUSCensusASyncByDocID As String
    Private Shared qryPFLUSCensusBSyncByDocID As String
    Private Shared qryPFLUSCensusCSyncByDocID As String
    Private Shared qryPFLUSCensusDSyncByDocID As String
    Private Shared qryPFLUSCensusESyncByDocID As String
    Private Shared qryPFLUSCensusSyncByDocID As String
    Private Shared qryPFLSyncByDocID As String
    ''' <summary>
    ''' qryAllDocsForBusinessID, qryBusinessGetAll and the four qryCountPeopleBus fields are the
    ''' query bodies Upgrade332 installs.
    ''' </summary>
    Private Shared qryAllDocsForBusinessID As String
    Private Shared qryAllSourcesByRepos As String
    Private Shared qryAllPeopleByImage As String
    Private Shared qryAllBusinessByImage As String
    Private Shared qryCountPeopleBusByImage As String
    Private Shared qryCountPeopleBusByDocs As String
    Private Shared qryCountPeopleBusByBuilding As String
    Private Shared qryCountPeopleBusByResearch As String
    Private Shared qryBusinessGetAll As String
    ''' <summary>
    ''' These two are run once as statements by Upgrade333 and are never stored as queries.
    ''' </summary>
    Private Shared qrySourceIDARUpdate As String
    Private Shared qryDocTitleIDUpdate As String

    ''' <summary>
    ''' Drops and re-adds the source and sync columns, recreates qrySourceUpdate, and then fills URL
    ''' and both census relationship columns from existing data.
    ''' </summary>
    Public Sub Upgrade326()

        'first delete columns

        Try
            'tblSource
            clsDBUpgrade.DeleteColumn("tblSource", "URL")
            'tblSyncRecLink
            clsDBUpgrade.DeleteColumn("tblSyncRecLink", "SyncID2")
            ' The first DeleteColumn that throws ends this Try, so the deletes after it run only
            ' if the ones before it succeeded.
            clsDBUpgrade.DeleteColumn("tblSyncRecLink", "SyncID3")
            clsDBUpgrade.DeleteColumn("tblSyncRecLink", "SyncID4")
            'tblSyncFile
            clsDBUpgrade.DeleteColumn("tblSyncFile", "SyncIDType")
        Catch ex As Exception
        End Try

        ' A length of -1 is passed for the MEMO and INT columns, while the TEXT columns get 50.
        ' Because URL was dropped above, it comes back empty and is refilled from DigitalFile
        ' below.
        Try
            clsDBUpgrade.AddColumn("tblSource", "URL", cDBUpgrade.ColumnType.MEMO, -1, True)
            ' qrySourceUpdate is dropped and recreated after URL exists again. If DeleteQuery
            ' throws here, the step logs an error and exits, because this call is not wrapped on
            ' its own.
            clsDBUpgrade.DeleteQuery("qrySourceUpdate")
            clsDBUpgrade.AddQuery("qrySourceUpdate", "", qrySourceUpdate)
            clsDBUpgrade.AddColumn("tblSyncRecLink", "SyncID2", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.AddColumn("tblSyncRecLink", "SyncID3", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.AddColumn("tblSyncRecLink", "SyncID4", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.AddColumn("tblSyncFile", "SyncIDType", cDBUpgrade.ColumnType.INT, -1, True)
        Catch ex As Exception
            ' The step stops here, so the data updates below never run against a partly rebuilt
            ' schema.
            ConversionLogMessage("Error while modifying source, sync, and census table fields, step 3.0.26.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        Try
            Dim stSQL As String = ""
            ' UCASE makes the prefix test case-insensitive. For example, a DigitalFile starting
            ' with "Https:" becomes "HTTPS:" and matches the six-character check, while a local
            ' path such as "C:\scans" matches neither check and leaves URL null.
            stSQL = "UPDATE tblSource SET [URL] = [DigitalFile] WHERE UCASE(LEFT(DigitalFile, 5))=""HTTP:"" OR UCASE(LEFT(DigitalFile, 6))=""HTTPS:"";"
            clsDBUpgrade.SQLExecute(stSQL)
            ' The two statements sync the Relationship and Relatinship columns in both directions,
            ' and each one fills only nulls. A row of (null, "Son") gets Relationship = "Son"
            ' here. A row of ("Wife", null) is skipped here and gets Relatinship = "Wife" in the
            ' next statement. A row where both columns are set keeps both values.
            stSQL = "UPDATE tblPeopleFileLinkUSCensus_C SET [Relationship] = [Relatinship] WHERE ([Relationship] IS NULL) AND ([Relatinship] IS NOT NULL);"
            clsDBUpgrade.SQLExecute(stSQL)
            stSQL = "UPDATE tblPeopleFileLinkUSCensus_C SET [Relatinship] = [Relationship] WHERE ([Relatinship] IS NULL) AND ([Relationship] IS NOT NULL);"
            clsDBUpgrade.SQLExecute(stSQL)
        Catch ex As Exception
            ConversionLogMessage("Error while updating data content, step 3.26.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' This is reached only when neither Exit Sub ran. Errors swallowed in the first block do
        ' not change the outcome.
        ConversionLogMessage("Database upgrade step 3.26 (source, sync, and census field mods) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    ''' <summary>
    ''' Recreates the people, source and sync queries, then sets the sizes of the address columns in
    ''' tblAR and the call-number columns in tblSource.
    ''' </summary>
    Public Sub Upgrade328()

        ' The outer Try covers every AddQuery and ChangeColumn call, so the first failure among
        ' them skips all later ones and exits the step.
        Try
            ' Failures here are ignored because a query may not exist yet. The first failing
            ' delete skips the deletes listed after it.
            Try
                clsDBUpgrade.DeleteQuery("qryPeopleGetAllwithSync")
                clsDBUpgrade.DeleteQuery("qryPeopleGetAllwithSyncRecent")
                clsDBUpgrade.DeleteQuery("qrySyncID")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkUpdate")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkInsert")
                clsDBUpgrade.DeleteQuery("qrySyncSrcID")
                clsDBUpgrade.DeleteQuery("qrySourceGetAllwithSync")
                clsDBUpgrade.DeleteQuery("qrySourceGetAllwithSyncRecent")
                clsDBUpgrade.DeleteQuery("qryPeopleGetAll")
                clsDBUpgrade.DeleteQuery("qrySourceGetAll")
                clsDBUpgrade.DeleteQuery("qryReportPeopleSync")
            Catch ex As Exception
            End Try
            ' Each query is added right after its deletion, under the same name, and with an empty
            ' parameter string except for qrySyncID.
            clsDBUpgrade.AddQuery("qryPeopleGetAll", "", qryPeopleGetAll)
            clsDBUpgrade.AddQuery("qrySourceGetAll", "", qrySourceGetAll)
            ' qrySyncID is the only query in this step declared with parameters. Callers must
            ' supply FileID and FenvalixRecType as integers.
            clsDBUpgrade.AddQuery("qrySyncID", "[@FileID] INT, [@FenvalixRecType] INT", qrySyncID)
            clsDBUpgrade.AddQuery("qryPeopleGetAllwithSync", "", qryPeopleGetAllwithSync)
            clsDBUpgrade.AddQuery("qryPeopleGetAllwithSyncRecent", "", qryPeopleGetAllwithSyncRecent)
            clsDBUpgrade.AddQuery("qrySyncRecLinkInsert", "", qrySyncRecLinkInsert)
            clsDBUpgrade.AddQuery("qrySyncRecLinkUpdate", "", qrySyncRecLinkUpdate)
            clsDBUpgrade.AddQuery("qrySyncSrcID", "", qrySyncSrcID)
            clsDBUpgrade.AddQuery("qrySourceGetAllwithSync", "", qrySourceGetAllwithSync)
            clsDBUpgrade.AddQuery("qrySourceGetAllwithSyncRecent", "", qrySourceGetAllwithSyncRecent)
            clsDBUpgrade.AddQuery("qryReportPeopleSync", "", qryReportPeopleSync)

            ' The ChangeColumn calls run only if every AddQuery above succeeded. HomePage becomes
            ' MEMO with -1 as its length, and the other columns become TEXT of 255 or 100.
            clsDBUpgrade.ChangeColumn("tblAR", "Address1", cDBUpgrade.ColumnType.TEXT, 255, True)
            clsDBUpgrade.ChangeColumn("tblAR", "Address2", cDBUpgrade.ColumnType.TEXT, 255, True)
            clsDBUpgrade.ChangeColumn("tblAR", "City", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblAR", "State", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblAR", "Country", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblAR", "Email", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblAR", "HomePage", cDBUpgrade.ColumnType.MEMO, -1, True)
            clsDBUpgrade.ChangeColumn("tblSource", "CDCallNumber", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblSource", "CDItemNumber", cDBUpgrade.ColumnType.TEXT, 100, True)
        Catch ex As Exception
            ConversionLogMessage("Error while updating queries, step 3.28.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.28 (query updates) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    ''' <summary>
    ''' Resets the rows with IDs 138 to 140, rebuilds the Folio column for UK census links,
    ''' recreates the UK census queries, inserts three document types and templates, and re-adds
    ''' qryAllCensusGet.
    ''' </summary>
    Public Sub Upgrade329()
        Dim stSQL As String = ""

        Try
            Try
                ' The rows with IDs 138, 139 and 140 are removed first so that the INSERT
                ' statements at the end can run again without duplicate keys.
                stSQL = "DELETE * FROM tblTemplate WHERE TemplateID IN (138, 139, 140)"
                clsDBUpgrade.SQLExecute(stSQL)
                stSQL = "DELETE * FROM tblDocumentType WHERE DocumentTypeID IN (138, 139, 140)"
                clsDBUpgrade.SQLExecute(stSQL)
            Catch ex As Exception
                'report - likely just the first time through
            End Try

            Try
                ' qryAllCensusGet is dropped early and added back only as the step's last action,
                ' after the new document types exist.
                clsDBUpgrade.DeleteQuery("qryAllCensusGet")
            Catch ex As Exception
                'likely just a report - about ignorable
            End Try

            Try
                ' Dropping Folio before adding it back means the column always starts empty before
                ' the copy below.
                clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "Folio")
            Catch ex As Exception
                'report - likely just the first time through
            End Try

            Try
                ' The step cannot continue without Folio, so a failure here exits the step.
                clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "Folio", cDBUpgrade.ColumnType.TEXT, 50, True)
            Catch ex As Exception
                ConversionLogMessage("Error while adding folio column to UK census PFL, step 3.29.", ex.Message, ELogPriority.Error, False)
                SetStatusFlag(ELogPriority.Error)
                Exit Sub
            End Try

            Try
                'copy the Documents.ED to the Folio field
                stSQL = "UPDATE tblPeopleFileLinkUKCensus INNER JOIN tblDocuments ON [tblPeopleFileLinkUKCensus].[DocumentID] = [tblDocuments].[DocumentID] " &
                    "SET [tblPeopleFileLinkUKCensus].[Folio] = [tblDocuments].[ED] "
                clsDBUpgrade.SQLExecute(stSQL)

                'then copy over the ED2 to ED, if that's all populated.
                stSQL = "UPDATE tblDocuments SET [ED] = [ED2] WHERE [DocumentTypeID] IN (22,23,24,25,26,27,28,139)"
                clsDBUpgrade.SQLExecute(stSQL)

            Catch ex As Exception
                ConversionLogMessage("Error while updating Folio values, step 3.29.", ex.Message, ELogPriority.Error, False)
                SetStatusFlag(ELogPriority.Error)
                Exit Sub
            End Try

            ' An error in this block is logged without Exit Sub, so the inserts below still run
            ' and the success message can still be written.
            Try
                clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUKCensusUpdate")
                clsDBUpgrade.AddQuery("qryPeopleFileLinkUKCensusUpdate", "", qryPeopleFileLinkUKCensusUpdate)
                clsDBUpgrade.DeleteQuery("qryReportCensusUK1841")
                clsDBUpgrade.DeleteQuery("qryReportCensusUK1851")
                clsDBUpgrade.DeleteQuery("qryReportCensusUK1861")
                clsDBUpgrade.DeleteQuery("qryReportCensusUK1871")
                clsDBUpgrade.DeleteQuery("qryReportCensusUK1881")
                clsDBUpgrade.DeleteQuery("qryReportCensusUK1891")
                clsDBUpgrade.DeleteQuery("qryReportCensusUK1901")
                clsDBUpgrade.DeleteQuery("qryReportCensusUK1911")

                ' Each UK census report query is stored with a single integer DocumentID
                ' parameter.
                clsDBUpgrade.AddQuery("qryReportCensusUK1841", "[@DocumentID] INT", qryReportCensusUK1841)
                clsDBUpgrade.AddQuery("qryReportCensusUK1851", "[@DocumentID] INT", qryReportCensusUK1851)
                clsDBUpgrade.AddQuery("qryReportCensusUK1861", "[@DocumentID] INT", qryReportCensusUK1861)
                clsDBUpgrade.AddQuery("qryReportCensusUK1871", "[@DocumentID] INT", qryReportCensusUK1871)
                clsDBUpgrade.AddQuery("qryReportCensusUK1881", "[@DocumentID] INT", qryReportCensusUK1881)
                clsDBUpgrade.AddQuery("qryReportCensusUK1891", "[@DocumentID] INT", qryReportCensusUK1891)
                clsDBUpgrade.AddQuery("qryReportCensusUK1901", "[@DocumentID] INT", qryReportCensusUK1901)
                clsDBUpgrade.AddQuery("qryReportCensusUK1911", "[@DocumentID] INT", qryReportCensusUK1911)

                clsDBUpgrade.DeleteQuery("qryDocumentsGetUKCensuses")
                clsDBUpgrade.AddQuery("qryDocumentsGetUKCensuses", "", qryDocumentsGetUKCensuses)
            Catch ex As Exception
                ConversionLogMessage("Error while updating UK Census queries, step 3.29.", ex.Message, ELogPriority.Error, False)
                SetStatusFlag(ELogPriority.Error)
            End Try

            'finally, add in new doctype and template values!
            stSQL = "INSERT INTO tblDocumentType (DocumentTypeID, DocumentType) VALUES (138, ""CAN1916"")"
            clsDBUpgrade.SQLExecute(stSQL)
            stSQL = "INSERT INTO tblDocumentType (DocumentTypeID, DocumentType) VALUES (139, ""UK1911"")"
            clsDBUpgrade.SQLExecute(stSQL)
            stSQL = "INSERT INTO tblDocumentType (DocumentTypeID, DocumentType) VALUES (140, ""US1940"")"
            clsDBUpgrade.SQLExecute(stSQL)
            stSQL = "INSERT INTO tblTemplate (TemplateID, Template) VALUES (138, ""Canada 1916"")"
            clsDBUpgrade.SQLExecute(stSQL)
            stSQL = "INSERT INTO tblTemplate (TemplateID, Template) VALUES (139, ""UK 1911"")"
            clsDBUpgrade.SQLExecute(stSQL)
            stSQL = "INSERT INTO tblTemplate (TemplateID, Template) VALUES (140, ""US 1940"")"
            clsDBUpgrade.SQLExecute(stSQL)

            ' This is the only place qryAllCensusGet is added back after its deletion earlier in
            ' the step.
            clsDBUpgrade.AddQuery("qryAllCensusGet", "", qryAllCensusGet)

        Catch ex As Exception
            ConversionLogMessage("Error while updating tables and queries, step 3.29.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.29 (doctype table update and all census query update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    ''' <summary>
    ''' Recreates the single qryReportCensus query.
    ''' </summary>
    Public Sub Upgrade330()

        Try
            ' An error from the delete is ignored, since the query may not exist yet.
            Try
                clsDBUpgrade.DeleteQuery("qryReportCensus")
            Catch ex As Exception

            End Try
            Try
                ' An AddQuery failure is logged but does not exit, so the success message below is
                ' still written after it.
                clsDBUpgrade.AddQuery("qryReportCensus", "", qryReportCensus)
            Catch ex As Exception
                ConversionLogMessage("Error while updating report Census query, step 3.30.", ex.Message, ELogPriority.Error, False)
                SetStatusFlag(ELogPriority.Error)
            End Try

        Catch ex As Exception
            ConversionLogMessage("Error while updating queries, step 3.30.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.30 (Census report query update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    ''' <summary>
    ''' Recreates the census tab, person document and sync-by-document queries with their integer
    ''' parameters.
    ''' </summary>
    Public Sub Upgrade331()

        Try
            ' The first delete that throws skips the deletes listed after it, and the error is
            ' ignored.
            Try
                clsDBUpgrade.DeleteQuery("qryBasePersonCensusTab")
                clsDBUpgrade.DeleteQuery("qryAllDocsForPersonID")
                clsDBUpgrade.DeleteQuery("qryPFLAllCensusSyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLCANCensusASyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLCANCensusSyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLCenSubstSyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLDocSyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLFORCensusSyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLFRCensusSyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLUKCensusSyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLUSCensusASyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLUSCensusBSyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLUSCensusCSyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLUSCensusDSyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLUSCensusESyncByDocID")
                clsDBUpgrade.DeleteQuery("qryPFLUSCensusSyncByDocID")
                clsDBUpgrade.DeleteQuery("qryAllSourcesByRepos")
                clsDBUpgrade.DeleteQuery("qryAllPeopleByImage")
                clsDBUpgrade.DeleteQuery("qryAllBusinessByImage")
                clsDBUpgrade.DeleteQuery("qryPFLSyncByDocID")
            Catch ex As Exception
            End Try
            Try
                ' This query gets its own Try, so a failure here does not block the larger set of
                ' queries added next.
                clsDBUpgrade.AddQuery("qryBasePersonCensusTab", "", qryBasePersonCensusTab)
            Catch ex As Exception
                ' The error is logged, but the step goes on to the next block.
                ConversionLogMessage("Error while updating Base Person Census query, step 3.31.", ex.Message, ELogPriority.Error, False)
                SetStatusFlag(ELogPriority.Error)
            End Try
            Try
                ' The first AddQuery that throws in this block skips every AddQuery after it.
                clsDBUpgrade.AddQuery("qryAllDocsForPersonID", "", qryAllDocsForPersonID)
                ' Every sync query here takes DocumentID, FileID and FenvalixRecType as integers, in
                ' that order.
                clsDBUpgrade.AddQuery("qryPFLAllCensusSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLAllCensusSyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLCANCensusASyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLCANCensusASyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLCANCensusSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLCANCensusSyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLCenSubstSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLCenSubstSyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLDocSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLDocSyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLFORCensusSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLFORCensusSyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLFRCensusSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLFRCensusSyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLUKCensusSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLUKCensusSyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLUSCensusASyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLUSCensusASyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLUSCensusBSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLUSCensusBSyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLUSCensusCSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLUSCensusCSyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLUSCensusDSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLUSCensusDSyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLUSCensusESyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLUSCensusESyncByDocID)
                clsDBUpgrade.AddQuery("qryPFLUSCensusSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLUSCensusSyncByDocID)
                ' This query is keyed by IDAR in place of DocumentID, and like the others it takes
                ' FileID and FenvalixRecType as well.
                clsDBUpgrade.AddQuery("qryAllSourcesByRepos", "[@IDAR] INT, [@FileID] INT, [@FenvalixRecType] INT", qryAllSourcesByRepos)
                ' qryAllBusinessByImage takes only PhotoFileID, unlike the people version, which
                ' also takes FileID and FenvalixRecType.
                clsDBUpgrade.AddQuery("qryAllPeopleByImage", "[@PhotoFileID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryAllPeopleByImage)
                clsDBUpgrade.AddQuery("qryAllBusinessByImage", "[@PhotoFileID] INT", qryAllBusinessByImage)
                ' qryPFLSyncByDocID is added last, with the same three parameters as the other
                ' sync queries.
                clsDBUpgrade.AddQuery("qryPFLSyncByDocID", "[@DocumentID] INT, [@FileID] INT, [@FenvalixRecType] INT", qryPFLSyncByDocID)
            Catch ex As Exception
                ConversionLogMessage("Error while adding new set of queries, step 3.31.", ex.Message, ELogPriority.Error, False)
                SetStatusFlag(ELogPriority.Error)
            End Try

        Catch ex As Exception
            ConversionLogMessage("Error while updating queries, step 3.31.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' Failures in the inner blocks do not exit, so this message is written even after they
        ' have logged errors.
        ConversionLogMessage("Database upgrade step 3.31 (Census report query update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    ''' <summary>
    ''' Recreates the business list, business document and count queries.
    ''' </summary>
    Public Sub Upgrade332()

        Try
            Try
                ' The first delete that throws skips the deletes listed after it, and the error is
                ' ignored.
                clsDBUpgrade.DeleteQuery("qryBusinessGetAll")
                clsDBUpgrade.DeleteQuery("qryAllDocsForBusinessID")
                clsDBUpgrade.DeleteQuery("qryCountPeopleBusByImage")
                clsDBUpgrade.DeleteQuery("qryCountPeopleBusByDocs")
                clsDBUpgrade.DeleteQuery("qryCountPeopleBusByBuilding")
                clsDBUpgrade.DeleteQuery("qryCountPeopleBusByResearch")
            Catch ex As Exception
            End Try
            Try
                ' Among these six queries, only qryAllDocsForBusinessID is stored with a
                ' parameter, an integer BusinessID.
                clsDBUpgrade.AddQuery("qryBusinessGetAll", "", qryBusinessGetAll)
                clsDBUpgrade.AddQuery("qryAllDocsForBusinessID", "[@BusinessID] INT", qryAllDocsForBusinessID)
                clsDBUpgrade.AddQuery("qryCountPeopleBusByImage", "", qryCountPeopleBusByImage)
                clsDBUpgrade.AddQuery("qryCountPeopleBusByDocs", "", qryCountPeopleBusByDocs)
                clsDBUpgrade.AddQuery("qryCountPeopleBusByBuilding", "", qryCountPeopleBusByBuilding)
                clsDBUpgrade.AddQuery("qryCountPeopleBusByResearch", "", qryCountPeopleBusByResearch)
            Catch ex As Exception
                ' The error is logged without exiting, so the success message below still follows.
                ConversionLogMessage("Error while adding new set of queries, step 3.32.", ex.Message, ELogPriority.Error, False)
                SetStatusFlag(ELogPriority.Error)
            End Try

        Catch ex As Exception
            ConversionLogMessage("Error while updating queries, step 3.32.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.32 (Census report query update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    ''' <summary>
    ''' These strings are executed once as statements through gclsDAFenvalix rather than stored as
    ''' queries. If the first statement fails, the second is skipped.
    ''' </summary>
    Public Sub Upgrade333()

        ' Unlike the other steps, this one drops nothing first. It runs the two statements
        ' directly through the shared data-access object instead of clsDBUpgrade.
        Try
            ' qrySourceIDARUpdate always runs before qryDocTitleIDUpdate.
            MCommon.gclsDAFenvalix.SQLExecuteNoQuery(qrySourceIDARUpdate)
            MCommon.gclsDAFenvalix.SQLExecuteNoQuery(qryDocTitleIDUpdate)
        Catch ex As Exception
            ConversionLogMessage("Error while updating queries, step 3.33.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' This is reached only if both statements ran without throwing.
        ConversionLogMessage("Database upgrade step 3.33 (Census report query update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

End Class
