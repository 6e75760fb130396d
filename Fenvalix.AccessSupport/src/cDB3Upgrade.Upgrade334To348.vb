Imports Fenvalix.Common


Partial Public Class cDB3Upgrade

    Private Shared qrySyncRecLinkGetBySyncID2 As String
    Private Shared qrySyncRecLinkGetBySyncID3 As String
    Private Shared qrySyncRecLinkGetBySyncID4 As String
    Private Shared qrySourceInsert As String
    Private Shared qryBasePersonImageTab As Object
    Private Shared qryAllResearchForPersonID As String
    Private Shared qryAllResearchForBusinessID As String
    Private Shared qryAllResearchForSourceID As String
    Private Shared qryAllResearchForReposID As String
    Private Shared qryAllDocsForSourceID As String
    Private Shared qryAllImagesForSourceID As String
    Private Shared qryAllImagesForReposID As String
    Private Shared qryAllImagesForPersonID As String
    Private Shared qryAllImagesForBusinessID As String
    Private Shared qryCountDocsByPerson As String
    Private Shared qryCountDocsByBusiness As String
    Private Shared qryCountDocsBySource As String
    Private Shared qryCountSourcesByRepos As String
    Private Shared qryAllBuildingsForBusinessID As String
    Private Shared qryAllBuildingsForPersonID As String
    Private Shared qryAllBuildingsForSourceID As String
    Private Shared qryJpegUpdate As String

    ''' <summary>
    ''' Deletes and re-adds sixteen queries. Deletions are best-effort, additions must all succeed.
    ''' </summary>
    Public Sub Upgrade334()

        'Database update 3.2.2.34 - Change all queries to have return date formats so that they don't default to US date formats

        'We update the following queries:
        'qryAllBuildingsForBusinessID
        'qryAllBuildingsForPersonID
        'qryAllBuildingsForSourceID
        'qryAllDocsForSourceID
        'qryAllImagesForBusinessID
        'qryAllImagesForPersonID
        'qryAllImagesForReposID
        'qryAllImagesForSourceID
        'qryAllResearchForBusinessID
        'qryAllResearchForPersonID
        'qryAllResearchForReposID
        'qryAllResearchForSourceID
        'qryCountDocsByBusiness
        'qryCountDocsByPerson
        'qryCountDocsBySource
        'qryCountSourcesByRepos


        Try
            ' Delete errors are swallowed so a query that is already gone does not stop the
            ' re-add. The first failure still skips every remaining delete in this block.
            Try
                clsDBUpgrade.DeleteQuery("qryCountDocsByPerson")
                clsDBUpgrade.DeleteQuery("qryCountDocsByBusiness")
                clsDBUpgrade.DeleteQuery("qryCountDocsBySource")
                clsDBUpgrade.DeleteQuery("qryCountSourcesByRepos")

                clsDBUpgrade.DeleteQuery("qryAllDocsForSourceID")
                clsDBUpgrade.DeleteQuery("qryAllImagesForSourceID")
                clsDBUpgrade.DeleteQuery("qryAllImagesForBusinessID")
                clsDBUpgrade.DeleteQuery("qryAllImagesForPersonID")
                clsDBUpgrade.DeleteQuery("qryAllImagesForReposID")
                clsDBUpgrade.DeleteQuery("qryAllResearchForBusinessID")
                clsDBUpgrade.DeleteQuery("qryAllResearchForPersonID")
                clsDBUpgrade.DeleteQuery("qryAllResearchForReposID")
                clsDBUpgrade.DeleteQuery("qryAllResearchForSourceID")

                clsDBUpgrade.DeleteQuery("qryAllBuildingsForBusinessID")
                clsDBUpgrade.DeleteQuery("qryAllBuildingsForPersonID")
                clsDBUpgrade.DeleteQuery("qryAllBuildingsForSourceID")
            Catch ex As Exception

            End Try

            ' AddQuery failures are not swallowed. They end the step as an error, and the queries
            ' added before the failing one stay in place.
            clsDBUpgrade.AddQuery("qryCountDocsByPerson", "", qryCountDocsByPerson)
            clsDBUpgrade.AddQuery("qryCountDocsByBusiness", "", qryCountDocsByBusiness)
            clsDBUpgrade.AddQuery("qryCountDocsBySource", "", qryCountDocsBySource)
            clsDBUpgrade.AddQuery("qryCountSourcesByRepos", "", qryCountSourcesByRepos)

            clsDBUpgrade.AddQuery("qryAllDocsForSourceID", "[@SourceID] INT", qryAllDocsForSourceID)
            clsDBUpgrade.AddQuery("qryAllImagesForSourceID", "[@SourceID] INT", qryAllImagesForSourceID)
            clsDBUpgrade.AddQuery("qryAllImagesForBusinessID", "[@BusinessID] INT", qryAllImagesForBusinessID)
            clsDBUpgrade.AddQuery("qryAllImagesForPersonID", "[@PersonID] INT", qryAllImagesForPersonID)
            clsDBUpgrade.AddQuery("qryAllImagesForReposID", "[@IDAR] INT", qryAllImagesForReposID)
            clsDBUpgrade.AddQuery("qryAllResearchForBusinessID", "[@BusinessID] INT", qryAllResearchForBusinessID)
            clsDBUpgrade.AddQuery("qryAllResearchForPersonID", "[@PersonID] INT", qryAllResearchForPersonID)
            clsDBUpgrade.AddQuery("qryAllResearchForReposID", "[@IDAR] INT", qryAllResearchForReposID)
            clsDBUpgrade.AddQuery("qryAllResearchForSourceID", "[@SourceID] INT", qryAllResearchForSourceID)

            clsDBUpgrade.AddQuery("qryAllBuildingsForBusinessID", "[@BusinessID] INT", qryAllBuildingsForBusinessID)
            clsDBUpgrade.AddQuery("qryAllBuildingsForPersonID", "[@PersonID] INT", qryAllBuildingsForPersonID)
            clsDBUpgrade.AddQuery("qryAllBuildingsForSourceID", "[@SourceID] INT", qryAllBuildingsForSourceID)

        Catch ex As Exception
            ' Every step follows this pattern: on failure, log the error and set the error status,
            ' then exit before the success message. Queries added before the failing call remain
            ' in the database.
            ConversionLogMessage("Error while updating queries, step 3.34.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.34 (Census report query update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    Public Sub Upgrade335()
        'Database update 3.2.2.35 - Extends age field to 20 characters.  I made the age field 10 characters, but some people like to combine
        '                                                 2 ages, such "62/60".  Especially in Canadian census sheets.

        Try
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkDocument", "Age", cDBUpgrade.ColumnType.TEXT, 20, True)
        Catch ex As Exception
            ConversionLogMessage("Error while modifying age field size, step 3.35.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.35 (Field size change) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    ''' <summary>
    ''' Replaces qryAllDocsForPersonID with the current text of the field of the same name.
    ''' </summary>
    Public Sub Upgrade336()

        'Update SQL to protect against spurious spaces.
        'Database ID's (PersonID, BusinessID etc., have been stored as integers)
        'However, comma delimited lists of numbers give some odd selection problems if there are spaces. 
        'I expect this is a problem caused by hidden spaces - spaces at the end of the list. 
        'Normally this would not be a problem, since the query parsing is supposed to strip out any spaces. 
        'And it probably does, when it sees validation errors.
        'The fix for now is to trim the parsed strings.

        Try
            ' There is no inner Try here. If the query is missing, the delete throws and the step
            ' ends as an error without re-adding it.
            clsDBUpgrade.DeleteQuery("qryAllDocsForPersonID")
            clsDBUpgrade.AddQuery("qryAllDocsForPersonID", "", qryAllDocsForPersonID)
        Catch ex As Exception
            ConversionLogMessage("Error while updating query, step 3.36.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.36 (query update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    Public Sub Upgrade337()
        'Database 3.2.2.37 - Update of qryReportPersonUnion.  Add primary field so people can mark a relative as primary.  This
        '                                                       lets them be shown by family etc.
        Try
            clsDBUpgrade.DeleteQuery("qryReportPersonUnion")
            clsDBUpgrade.AddQuery("qryReportPersonUnion", "[@PersonID] INT, [@Primary] Bit", qryReportPersonUnion)
        Catch ex As Exception
            ConversionLogMessage("Error while updating query, step 3.37.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.37 (query update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    Public Sub Upgrade338()

        Try
            clsDBUpgrade.DeleteQuery("qryBaseBusinessImageTab")
            clsDBUpgrade.AddQuery("qryBaseBusinessImageTab", "[@BusinessID] INT", qryBaseBusinessImageTab)

            clsDBUpgrade.DeleteQuery("qryBasePersonImageTab")
            clsDBUpgrade.AddQuery("qryBasePersonImageTab", "[@PersonID] INT", qryBasePersonImageTab)
        Catch ex As Exception
            ConversionLogMessage("Error while updating queries, step 3.0.38.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.38 (query updates) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    Public Sub Upgrade339()

        'Get all jpegs and convert to photos to make sure they are listed in the gallery.
        'Folks running 3.1.x reported jpegs not being shown in the gallery.

        Try
            gclsDAFenvalix.SQLExecuteNoQuery(qryJpegUpdate)
        Catch ex As Exception
            ConversionLogMessage("Error while updating jpeg photo classifications., step 3.0.39.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.39 (jpeg file classifications) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub


    ''' <summary>
    ''' Adds type 141 and reclassifies type 58 records by state. It also re-registers the census and
    ''' sync queries.
    ''' </summary>
    Public Sub Upgrade340()
        'add support for Canada 1921 census.  We make NL a Newfoundland census, 
        'which is a combination 1935 and 1945, according to 
        'http://www.gov.nf.ca/vsa/GENEALOGY/genee/censrec.asp.
        'and in some cases, 1901 and 1911, according to
        '"http://www.nlsites.ca/nlsitesc/heritage/heritage_1.aspx?name=Population+Schedules+and+Censuses+1857-1935").
        'There is no strong justification to show only in one place Therefore we will upgrade
        'all censuses with type 1921 and state NL to "CAN1921 NL".  It will still display as Canada 1921.

        Dim strSQL As String

        Try

            ' These deletes are not individually guarded. Any missing query fails the whole step
            ' before the new census types are inserted.
            clsDBUpgrade.DeleteQuery("qryBaseBusinessCensusTabPeople")
            clsDBUpgrade.DeleteQuery("qryAllCensusGet")
            clsDBUpgrade.DeleteQuery("qryDocumentsGetCANCensuses")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1921")
            clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetBySyncID")

            ' Both rows use the fixed ID 141, and the reclassifying updates below set records to
            ' 141. These inserts must therefore run before those updates.
            strSQL = "INSERT INTO tblTemplate (TemplateID, Template) VALUES (141, ""Canada 1921"")"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "INSERT INTO tblDocumentType (DocumentTypeID, DocumentType) VALUES (141, ""CAN1921"")"
            clsDBUpgrade.SQLExecute(strSQL)

            ' After this rename, the two updates below move non-Newfoundland type 58 rows to 141.
            ' A type 58 row with state 'Ontario' becomes 141; one with 'NFLD' stays 58. The INNER
            ' JOIN never touches a row whose StateID has no match in tblState, so that row also
            ' stays 58 and now reads as CAN1921NL.
            strSQL = "UPDATE tblDocumentType SET [tblDocumentType].[DocumentType] = ""CAN1921NL"" WHERE [tblDocumentType].[DocumentTypeID] = 58"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "UPDATE tblDocumentType SET [tblDocumentType].[DocumentType] = ""CAN1935NL"" WHERE [tblDocumentType].[DocumentTypeID] = 59"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "UPDATE tblDocumentType SET [tblDocumentType].[DocumentType] = ""CAN1945NL"" WHERE [tblDocumentType].[DocumentTypeID] = 60"
            clsDBUpgrade.SQLExecute(strSQL)

            clsDBUpgrade.AddQuery("qryBaseBusinessCensusTabPeople", "", qryBaseBusinessCensusTabPeople)
            clsDBUpgrade.AddQuery("qryAllCensusGet", "", qryAllCensusGet)
            clsDBUpgrade.AddQuery("qryDocumentsGetCANCensuses", "", qryDocumentsGetCANCensuses)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkCANCensusUpdate_3", "", qryPeopleFileLinkCANCensusUpdate_3)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1921", "[@DocumentID] INT", qryReportCensusCAN1921)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1921NL", "[@DocumentID] INT", qryReportCensusCAN1921NL)

            ' These are registered as qrySyncRecLinkBetBySyncID through
            ' qrySyncRecLinkBetBySyncID4, not under the Get names removed above. Their @SyncID
            ' parameter is declared INT. Upgrade345 deletes both spellings and registers the Get
            ' names, with @SyncID as TEXT.
            clsDBUpgrade.AddQuery("qrySyncRecLinkBetBySyncID", "[@SyncFileID] INT, [@FenvalixRecType] INT, [@SyncID] INT", qrySyncRecLinkGetBySyncID)

            clsDBUpgrade.AddQuery("qrySyncRecLinkBetBySyncID2", "[@SyncFileID] INT, [@FenvalixRecType] INT, [@SyncID2] TEXT", qrySyncRecLinkGetBySyncID2)

            clsDBUpgrade.AddQuery("qrySyncRecLinkBetBySyncID3", "[@SyncFileID] INT, [@FenvalixRecType] INT, [@SyncID3] TEXT", qrySyncRecLinkGetBySyncID3)

            clsDBUpgrade.AddQuery("qrySyncRecLinkBetBySyncID4", "[@SyncFileID] INT, [@FenvalixRecType] INT, [@SyncID4] TEXT", qrySyncRecLinkGetBySyncID4)

            'add state to tables
            Try
                ' The state list and the type 58 filter must match the tblDocuments update below.
                ' Otherwise a document and its people links end up with different census types.
                strSQL = "UPDATE tblPeopleFileLinkCANCensus " &
                        "INNER JOIN (tblDocuments INNER JOIN tblState ON [tblDocuments].[StateID] = [tblState].[StateID])" &
                        " ON [tblPeopleFileLinkCANCensus].[DocumentID] = [tblDocuments].[DocumentID] SET [tblPeopleFileLinkCANCensus].[DocumentTypeID] = 141 WHERE ((([tblPeopleFileLinkCANCensus].[DocumentTypeID]) = 58)" &
                        " AND NOT ((([tblState].[State])='Newfoundland') OR (([tblState].[State])='NL') OR (([tblState].[State])='NFLD') OR (([tblState].[State])='NF')))"
                clsDBUpgrade.SQLExecute(strSQL)
            Catch ex As Exception
                ConversionLogMessage("Error while updating 1921 Canadian censuses., step 3.0.40.", ex.Message, ELogPriority.Error, False)
                SetStatusFlag(ELogPriority.Error)
                Exit Sub
            End Try

            Try
                ' If the link-table update above failed, the sub has already exited, so this
                ' update is only attempted after it succeeds.
                strSQL = "UPDATE tblDocuments " &
                            "INNER JOIN tblState ON [tblDocuments].[StateID] = [tblState].[StateID] " &
                            "SET [tblDocuments].[DocumentTypeID] = 141 " &
                            "WHERE ((([tblDocuments].[DocumentTypeID]) = 58) AND NOT ((([tblState].[State])='Newfoundland') OR (([tblState].[State])='NL') OR (([tblState].[State])='NFLD') OR (([tblState].[State])='NF')))"
                clsDBUpgrade.SQLExecute(strSQL)
            Catch ex As Exception
                ConversionLogMessage("Error while updating census type in document table., step 3.0.40.", ex.Message, ELogPriority.Error, False)
                SetStatusFlag(ELogPriority.Error)
                Exit Sub
            End Try

        Catch ex As Exception
            ConversionLogMessage("Error while updating census SQL queries., step 3.0.40.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.40 (Canada census query added) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    ''' <summary>
    ''' Changes tblSource.Location to MEMO.
    ''' </summary>
    Public Sub Upgrade341()
        'add support for url to source table
        Try
            clsDBUpgrade.ChangeColumn("tblSource", "Location", cDBUpgrade.ColumnType.MEMO, -1, True)
        Catch ex As Exception
            ConversionLogMessage("Error while updating Source table, step 3.41.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.41 (Source table update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    ''' <summary>
    ''' Adds CDPublYear, rebuilds two source queries, then seeds the new column from Year.
    ''' </summary>
    Public Sub Upgrade342()
        'source insert changes.  we now use two fields for publication year - PublYear (integer) and CD_PublYear (string) for labels
        'we change the insert query to remove the default value for published year (1961) and use the display label year.
        Try
            ' The column must exist before the copy below writes into it.
            clsDBUpgrade.AddColumn("tblSource", "CDPublYear", cDBUpgrade.ColumnType.TEXT, 50, True)

            Try
                clsDBUpgrade.DeleteQuery("qryReportSources")
                clsDBUpgrade.DeleteQuery("qrySourceUpdate")
            Catch ex As Exception

            End Try

            clsDBUpgrade.AddQuery("qryReportSources", "", qryReportSources)
            clsDBUpgrade.AddQuery("qrySourceUpdate", "", qrySourceUpdate)

            'copy the years into the new field - but only for the archival, periodic and non-periodic types.  Bible we will update in version 3.2.10.
            Dim strSQL As String = ""
            ' Only types 97, 98 and 101 get a value. All other source rows keep whatever
            ' CDPublYear held after the column was added. A Year of 1875 lands in the text column
            ' as "1875".
            strSQL = "UPDATE tblSource SET [CDPublYear] = [Year] WHERE [DocumentTypeID] IN (97,98,101)"
            clsDBUpgrade.SQLExecute(strSQL)
        Catch ex As Exception
            ConversionLogMessage("Error while updating Source table, step 3.42.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.42 (Source table update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    ''' <summary>
    ''' Makes no change but still logs success and sets the success status, like a completed step.
    ''' </summary>
    Public Sub Upgrade343()
        'drop pixel height and width - use the source id and ext to get from file.

        'We dropped this idea because:
        '1.  it required Access, and we only have it on our desktops, so changes would be easier to test.
        '2.  it would mean moving things around gklsDocMgr and image management code; that thing is an ugly beast already, and I don't want
        '    want to touch it too much.

        ConversionLogMessage("Database upgrade step 3.0.43 was skipped.  Not necessary.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    ''' <summary>
    ''' Rebuilds qrySyncCountByFile.
    ''' </summary>
    Public Sub Upgrade344()
        Try
            Try
                ' A missing query is ignored so the add below still runs.
                clsDBUpgrade.DeleteQuery("qrySyncCountByFile")
            Catch ex As Exception

            End Try

            clsDBUpgrade.AddQuery("qrySyncCountByFile", "", qrySyncCountByFile)
        Catch ex As Exception
            ConversionLogMessage("Error while updating queries, step 3.44.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.44 (Query update) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    ''' <summary>
    ''' Sets fixed Month and Day values per census type, then rebuilds the four Get sync queries.
    ''' </summary>
    Public Sub Upgrade345()

        'The month for the UK census dates was inconsistent.  Set each census type to its census date.

        Try

            Dim strSQL As String
            ' Each update overwrites Month and Day for every row of that type, whatever they held.
            ' Running the step again gives the same result.
            strSQL = "UPDATE tblDocuments SET [tblDocuments].[Month] = ""6"", [tblDocuments].[Day] = ""6"" WHERE [tblDocuments].[DocumentTypeID] = 22"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "UPDATE tblDocuments SET [tblDocuments].[Month] = ""3"", [tblDocuments].[Day] = ""30"" WHERE [tblDocuments].[DocumentTypeID] = 23"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "UPDATE tblDocuments SET [tblDocuments].[Month] = ""4"", [tblDocuments].[Day] = ""7"" WHERE [tblDocuments].[DocumentTypeID] = 24"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "UPDATE tblDocuments SET [tblDocuments].[Month] = ""4"", [tblDocuments].[Day] = ""2"" WHERE [tblDocuments].[DocumentTypeID] = 25"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "UPDATE tblDocuments SET [tblDocuments].[Month] = ""4"", [tblDocuments].[Day] = ""3"" WHERE [tblDocuments].[DocumentTypeID] = 26"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "UPDATE tblDocuments SET [tblDocuments].[Month] = ""4"", [tblDocuments].[Day] = ""5"" WHERE [tblDocuments].[DocumentTypeID] = 27"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "UPDATE tblDocuments SET [tblDocuments].[Month] = ""3"", [tblDocuments].[Day] = ""31"" WHERE [tblDocuments].[DocumentTypeID] = 28"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "UPDATE tblDocuments SET [tblDocuments].[Month] = ""4"", [tblDocuments].[Day] = ""2"" WHERE [tblDocuments].[DocumentTypeID] = 139"
            clsDBUpgrade.SQLExecute(strSQL)

            'update the queries which concatonate the document fields to make sure they don't show "0"
            Try
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkBetBySyncID")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkBetBySyncID2")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkBetBySyncID3")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkBetBySyncID4")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetBySyncID")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetBySyncID2")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetBySyncID3")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetBySyncID4")
            Catch ex As Exception

            End Try

            ' @SyncID is TEXT here, where the registration in Upgrade340 declared it INT.
            clsDBUpgrade.AddQuery("qrySyncRecLinkGetBySyncID", "[@SyncFileID] INT, [@FenvalixRecType] INT, [@SyncID] TEXT", qrySyncRecLinkGetBySyncID)
            clsDBUpgrade.AddQuery("qrySyncRecLinkGetBySyncID2", "[@SyncFileID] INT, [@FenvalixRecType] INT, [@SyncID2] TEXT", qrySyncRecLinkGetBySyncID2)
            clsDBUpgrade.AddQuery("qrySyncRecLinkGetBySyncID3", "[@SyncFileID] INT, [@FenvalixRecType] INT, [@SyncID3] TEXT", qrySyncRecLinkGetBySyncID3)
            clsDBUpgrade.AddQuery("qrySyncRecLinkGetBySyncID4", "[@SyncFileID] INT, [@FenvalixRecType] INT, [@SyncID4] TEXT", qrySyncRecLinkGetBySyncID4)


        Catch ex As Exception
            ConversionLogMessage("Error while updating UK census date values., step 3.0.45.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.45 (Correction of UK census dates) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    Public Sub Upgrade346()
        ' Solve a problem with qryRetrieveAllForPerson not returning records.  This is caused by deficient SQL that 
        ' assume records have relations.  We add 0 as relation if they have none.

        Try

            ' Both deletes must succeed before either query is added. A missing query fails the
            ' step and leaves neither re-added.
            clsDBUpgrade.DeleteQuery("qryAllDocsForPersonID")
            clsDBUpgrade.DeleteQuery("qryAllDocsForBusinessID")
            clsDBUpgrade.AddQuery("qryAllDocsForPersonID", "", qryAllDocsForPersonID)
            clsDBUpgrade.AddQuery("qryAllDocsForBusinessID", "[@BusinessID] INT", qryAllDocsForBusinessID)
        Catch ex As Exception
            ConversionLogMessage("Error while updating retrieval queries., step 3.0.46.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.46 (Update of retrieval queries) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    ''' <summary>
    ''' Rebuilds the source and repository insert queries. Both deletes are unguarded, so either
    ''' query missing fails the step.
    ''' </summary>
    Public Sub Upgrade347()
        'changes to allow for website field in source and repository add/update screens

        Try
            clsDBUpgrade.DeleteQuery("qrySourceInsert")
            clsDBUpgrade.DeleteQuery("qryReposInsert")

            clsDBUpgrade.AddQuery("qrySourceInsert", "", qrySourceInsert)
            clsDBUpgrade.AddQuery("qryReposInsert", "", qryReposInsert)
        Catch ex As Exception
            ConversionLogMessage("Error while updating source insert queries., step 3.0.47.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.47 (Update of source insert queries) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    ''' <summary>
    ''' Rebuilds qryAllDocsForBusinessID, tolerating its absence.
    ''' </summary>
    Public Sub Upgrade348()
        'work around Access date sorting problems by returning dates as text and figuring out the sort problem in the client
        Try
            Try
                ' This installs the same qryAllDocsForBusinessID text as Upgrade346, because both
                ' steps read the same field.
                clsDBUpgrade.DeleteQuery("qryAllDocsForBusinessID")
            Catch ex As Exception

            End Try

            clsDBUpgrade.AddQuery("qryAllDocsForBusinessID", "[@BusinessID] INT", qryAllDocsForBusinessID)
        Catch ex As Exception
            ConversionLogMessage("Error while updating retrieval queries., step 3.0.48.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.48 (Update of retrieval query) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub


End Class
