' Brings a user's Access database forward through numbered upgrade steps. Each public step method
' drops and recreates tables, columns, indexes and saved queries through clsDBUpgrade, then seeds
' or rewrites data with SQL. Where a step creates a saved query, it passes the shared string field
' of the same name as the query body. On an exception a step logs it, sets the error status and
' returns before its success message, except in the tolerant middle block of Upgrade310. Work done
' before the failing call stays in the database. Only Upgrade304 reads mUserFenvalixDbVersion to
' choose which parts run.
Imports Fenvalix.Common

Partial Public Class cDB3Upgrade

#Region "Local storage"
    ''' <summary>
    ''' SQL text for saved queries; a step that adds a saved query hands the field named like that
    ''' query to AddQuery as its body, after dropping any old copy of the query.
    ''' </summary>
    Private Shared qrySyncRecLinkInsert As String
    Private Shared qrySyncRecLinkDeleteByID As String
    Private Shared qrySyncFileUpdate As String
    Private Shared qrySyncRecLinkUpdate As String
    Private Shared qrySyncRecLinkGetByFenvalixID As String
    Private Shared qrySyncRecLinkGetByUniqueID As String
    Private Shared qrySyncRecLinkGetBySyncID As String
    Private Shared qrySyncRecLinkGetByID As String
    Private Shared qryDocPhotoLinkUpdate As String
    Private Shared qrySourceUpdate As String
    Private Shared qrySyncCountByFile As String
    Private Shared qryMediaTypeGetAll As String
    Private Shared qryMediaTypeInsert As String
    Private Shared qryMediaTypeUpdate As String
    Private Shared qryMediaTypeDeleteByID As String
    Private Shared qryItemTypeGetAll As String
    Private Shared qryItemTypeInsert As String
    Private Shared qryItemTypeUpdate As String
    Private Shared qryItemTypeDeleteByID As String
    Private Shared qryDocPhotoGetAllByRefID As String
    Private Shared qryDocPhotoLinkDeleteByID
    Private Shared qryPeopleFileLinkAllCensusGetByDocID
    Private Shared qryPeopleFileLinkCensusSubstGetByDocID
    Private Shared qryPeopleFileLinkUKCensusGetByDocID
    Private Shared qryPeopleFileLinkFRCensusGetByDocID
    Private Shared qryPeopleFileLinkFORCensusGetByDocID
    Private Shared qryPeopleFileLinkCANCensusGetByDocID_A
    Private Shared qryPeopleFileLinkCANCensusGetByDocID
    Private Shared qryPeopleFileLinkCANCensusGetByDocID_A_Business
    Private Shared qryPeopleFileLinkUSCensusGetByDocID
    Private Shared qryPeopleFileLinkUSCensusGetByDocID_A
    Private Shared qryPeopleFileLinkUSCensusGetByDocID_B
    Private Shared qryPeopleFileLinkUSCensusGetByDocID_B_Business
    Private Shared qryPeopleFileLinkUSCensusGetByDocID_C
    Private Shared qryPeopleFileLinkUSCensusGetByDocID_D
    Private Shared qryPeopleFileLinkUSCensusGetByDocID_E
    Private Shared qryPeopleFileLinkUSCensusGetByDocID_E_Business
    Private Shared qryBusinessFileLinkGetByDocumentID
    Private Shared qryPhotoFilesGetAll
    Private Shared qryBasePersonExtLinksTab
#End Region

#Region "Database conversion methods"

    ''' <summary>
    ''' Runs two version-gated blocks, then rebuilds tblSyncRecLink and its queries whatever version
    ''' the database came from.
    ''' </summary>
    Public Sub Upgrade304()
        ' major changes in the Photo tables, as well as the addition of export files and link tables

        Try
            ' Only an exact v303 database takes this branch. Because v303 also passes the < v304
            ' test below, it runs both blocks, while an earlier version runs only the second.
            If mUserFenvalixDbVersion = modVersionInfo.eFenvalixVersion.v303 Then
                ' beta version-only tables, we don't care whether they have been deleted or not
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetByFenvalixID")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetBySyncID")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetByUniqueID")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetByID")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkUpdate")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkInsert")
                clsDBUpgrade.DeleteQuery("qrySyncRecLinkDeleteByID")
                clsDBUpgrade.DeleteQuery("qrySyncFileUpdate")
                clsDBUpgrade.DeleteQuery("qryDocPhotoLinkUpdate")
                ' The indexes are removed ahead of their table; their names are the same ones the
                ' CREATE INDEX statements below give back.
                clsDBUpgrade.DeleteIndex("tblSyncRecLink", "SyncID")
                clsDBUpgrade.DeleteIndex("tblSyncRecLink", "SyncFileID")
                clsDBUpgrade.DeleteIndex("tblSyncRecLink", "SyncUniqueID")
                clsDBUpgrade.DeleteTable("tblSyncRecLink")
            End If

            ' The old values are held in temporary columns and copied back into the three
            ' re-added columns. The widths are 120, 120 and 255 characters.
            If mUserFenvalixDbVersion < modVersionInfo.eFenvalixVersion.v304 Then

                ' replace the three key fields
                clsDBUpgrade.AddColumn("tblPeople", "PrefixOld", cDBUpgrade.ColumnType.MEMO, -1, True)
                clsDBUpgrade.AddColumn("tblPeople", "SuffixOld", cDBUpgrade.ColumnType.MEMO, -1, True)
                clsDBUpgrade.AddColumn("tblPeople", "MarriedNamesOld", cDBUpgrade.ColumnType.MEMO, -1, True)
                ' The copy into the MEMO holding columns must finish before the originals are
                ' dropped on the next lines, or every Prefix, Suffix and MarriedNames value would
                ' be lost.
                clsDBUpgrade.SQLExecute("UPDATE tblPeople SET PrefixOld = Prefix, SuffixOld = Suffix, MarriedNamesOld = MarriedNames")
                clsDBUpgrade.DeleteColumn("tblPeople", "Prefix")
                clsDBUpgrade.DeleteColumn("tblPeople", "Suffix")
                clsDBUpgrade.DeleteColumn("tblPeople", "MarriedNames")
                ' The columns return under their original names as sized TEXT columns, so the next
                ' UPDATE can put the saved values back by name.
                clsDBUpgrade.AddColumn("tblPeople", "Prefix", cDBUpgrade.ColumnType.TEXT, 120, True)
                clsDBUpgrade.AddColumn("tblPeople", "Suffix", cDBUpgrade.ColumnType.TEXT, 120, True)
                clsDBUpgrade.AddColumn("tblPeople", "MarriedNames", cDBUpgrade.ColumnType.TEXT, 255, True)
                clsDBUpgrade.SQLExecute("UPDATE tblPeople SET Prefix = PrefixOld, Suffix = SuffixOld, MarriedNames = MarriedNamesOld")
                ' The holding columns go only after the copy back. If the copy raises, the catch
                ' returns first and the values are still in PrefixOld, SuffixOld and
                ' MarriedNamesOld.
                clsDBUpgrade.DeleteColumn("tblPeople", "PrefixOld")
                clsDBUpgrade.DeleteColumn("tblPeople", "SuffixOld")
                clsDBUpgrade.DeleteColumn("tblPeople", "MarriedNamesOld")
            End If

            ' Runs for every version, not only v303, so any rows already in tblSyncRecLink are
            ' discarded and the table below starts empty.
            clsDBUpgrade.DeleteTable("tblSyncRecLink")

            Dim strSQL As String = "CREATE TABLE [tblSyncRecLink]" _
                    & "(" _
                    & "[ID] AUTOINCREMENT CONSTRAINT PrimaryKey PRIMARY KEY, " _
                    & "[SyncFileID] INT, " _
                    & "[SyncUniqueID] TEXT (50), " _
                    & "[SyncID] TEXT (50), " _
                    & "[FenvalixID] INT, " _
                    & "[FenvalixRecType] INT, " _
                    & "[UpdateDate] DATETIME, " _
                    & "[UpdatedBy] TEXT (50)" _
                    & ");"
            clsDBUpgrade.SQLExecute(strSQL)
            ' Each index is named after its leading column name, and these are the names
            ' DeleteIndex targets in the v303 branch.
            strSQL = "CREATE INDEX [SyncFileID] ON [tblSyncRecLink] ([SyncFileID])"
            clsDBUpgrade.SQLExecute(strSQL)
            ' SyncFileID leads both composite indexes, matching the @SyncFileID that comes first
            ' in the parameter lists of qrySyncRecLinkGetByUniqueID and
            ' qrySyncRecLinkGetByFenvalixID.
            strSQL = "CREATE INDEX [SyncUniqueID] ON [tblSyncRecLink] ([SyncFileID],[SyncUniqueID])"
            clsDBUpgrade.SQLExecute(strSQL)
            strSQL = "CREATE INDEX [SyncID] ON [tblSyncRecLink] ([SyncFileID],[SyncID])"
            clsDBUpgrade.SQLExecute(strSQL)

            ' Each query is dropped before it is added again, so the AddQuery calls below do not
            ' meet a definition of the same name from a beta or earlier run.
            clsDBUpgrade.DeleteQuery("qrySyncRecLinkDeleteByID")
            clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetByUniqueID")
            clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetByFenvalixID")
            clsDBUpgrade.DeleteQuery("qrySyncRecLinkGetByID")
            clsDBUpgrade.DeleteQuery("qryDocPhotoLinkUpdate")
            clsDBUpgrade.DeleteQuery("qrySyncFileUpdate")

            ' The second argument lists parameters as comma-separated "[@Name] TYPE" pairs; an
            ' empty string declares none, as for qryDocPhotoLinkUpdate and qrySyncFileUpdate.
            clsDBUpgrade.AddQuery("qrySyncRecLinkDeleteByID", "[@ID] INT", qrySyncRecLinkDeleteByID)
            clsDBUpgrade.AddQuery("qrySyncRecLinkGetByUniqueID", "[@SyncFileID] INT, [@FenvalixRecType] INT, [@SyncUniqueID] TEXT", qrySyncRecLinkGetByUniqueID)
            clsDBUpgrade.AddQuery("qrySyncRecLinkGetByFenvalixID", "[@SyncFileID] INT, [@FenvalixRecType] INT, [@FenvalixID] INT", qrySyncRecLinkGetByFenvalixID)
            clsDBUpgrade.AddQuery("qrySyncRecLinkGetByID", "[@ID] INT", qrySyncRecLinkGetByID)
            clsDBUpgrade.AddQuery("qryDocPhotoLinkUpdate", "", qryDocPhotoLinkUpdate)
            clsDBUpgrade.AddQuery("qrySyncFileUpdate", "", qrySyncFileUpdate)

        Catch ex As Exception
            ' ex.Message becomes the log entry's detail. Nothing is undone here, so tables,
            ' columns or queries changed earlier in this step stay as they are.
            ConversionLogMessage("Error while performing upgrade step 3.0.4.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' Reached only when no call in the Try raised, because the catch returns before this
        ' point.
        ConversionLogMessage("Database upgrade step 3.0.4 completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub
    ''' <summary>
    ''' Surname and Given become zero-length strings instead of NULL, and the three year columns
    ''' lose surrounding blanks.
    ''' </summary>
    Public Sub Upgrade305()
        ' Non-null people fields, lose the leading/trailing blanks

        Try
            ' Each doubled quote in the VB literal yields one quote, so the SQL sent is SET
            ' Surname = "", a zero-length string in Access. Rows that already have a surname are
            ' untouched.
            clsDBUpgrade.SQLExecute("UPDATE tblPeople SET Surname = """" WHERE Surname IS NULL")
            clsDBUpgrade.SQLExecute("UPDATE tblPeople SET Given = """" WHERE Given IS NULL")
            ' TRIM strips leading and trailing spaces, for example " 1871 " becomes "1871". NULL
            ' rows are excluded by the WHERE clause and stay NULL.
            clsDBUpgrade.SQLExecute("UPDATE tblPeople SET BirthYear = TRIM(BirthYear) WHERE BirthYear IS NOT NULL")
            clsDBUpgrade.SQLExecute("UPDATE tblPeople SET MarriageYear = TRIM(MarriageYear) WHERE MarriageYear IS NOT NULL")
            clsDBUpgrade.SQLExecute("UPDATE tblPeople SET DeathYear = TRIM(DeathYear) WHERE DeathYear IS NOT NULL")
            ' Same drop-then-add pattern as the sync queries, with no parameters declared.
            clsDBUpgrade.DeleteQuery("qrySyncCountByFile")
            clsDBUpgrade.AddQuery("qrySyncCountByFile", "", qrySyncCountByFile)
        Catch ex As Exception
            ConversionLogMessage("Error while performing upgrade step 3.0.5.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.5 completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)
    End Sub

    ''' <summary>
    ''' Media and item type lists are rebuilt from scratch: both tables and their four queries each
    ''' are dropped, created empty and then seeded.
    ''' </summary>
    Public Sub Upgrade306()
        ' Media & Item type merge (from mainyear2015 app)
        Dim strSQL As String = ""

        Try
            ' Dropping the tables discards any existing media or item types. After this step the
            ' lists hold exactly the seven rows inserted at the end.
            clsDBUpgrade.DeleteTable("tblItemType")
            clsDBUpgrade.DeleteTable("tblMediaType")

            clsDBUpgrade.DeleteQuery("qryMediaTypeInsert")
            clsDBUpgrade.DeleteQuery("qryMediaTypeDeleteByID")
            clsDBUpgrade.DeleteQuery("qryMediaTypeGetAll")
            clsDBUpgrade.DeleteQuery("qryMediaTypeUpdate")

            clsDBUpgrade.DeleteQuery("qryItemTypeInsert")
            clsDBUpgrade.DeleteQuery("qryItemTypeDeleteByID")
            clsDBUpgrade.DeleteQuery("qryItemTypeGetAll")
            clsDBUpgrade.DeleteQuery("qryItemTypeUpdate")

            ' Dropped here ahead of the table rebuild and added again only after qrySourceUpdate.
            clsDBUpgrade.DeleteQuery("qryDocPhotoLinkDeleteByID")

            strSQL = "CREATE TABLE [tblItemType](" _
                        & "[ID] AUTOINCREMENT CONSTRAINT PrimaryKey PRIMARY KEY, " _
                        & "[ItemType] TEXT (255)" _
                        & ");"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "CREATE TABLE [tblMediaType](" _
                        & "[ID] AUTOINCREMENT CONSTRAINT PrimaryKey PRIMARY KEY, " _
                        & "[MediaType] TEXT (255)" _
                        & ");"
            clsDBUpgrade.SQLExecute(strSQL)

            clsDBUpgrade.AddQuery("qryMediaTypeInsert", "", qryMediaTypeInsert)
            clsDBUpgrade.AddQuery("qryMediaTypeDeleteByID", "[@ID] INT", qryMediaTypeDeleteByID)
            clsDBUpgrade.AddQuery("qryMediaTypeGetAll", "", qryMediaTypeGetAll)
            clsDBUpgrade.AddQuery("qryMediaTypeUpdate", "[@ID] INT", qryMediaTypeUpdate)

            clsDBUpgrade.AddQuery("qryItemTypeInsert", "", qryItemTypeInsert)
            clsDBUpgrade.AddQuery("qryItemTypeDeleteByID", "[@ID] INT", qryItemTypeDeleteByID)
            clsDBUpgrade.AddQuery("qryItemTypeGetAll", "", qryItemTypeGetAll)
            clsDBUpgrade.AddQuery("qryItemTypeUpdate", "[@ID] INT", qryItemTypeUpdate)

            clsDBUpgrade.DeleteQuery("qrySourceUpdate")
            clsDBUpgrade.AddQuery("qrySourceUpdate", "", qrySourceUpdate)

            clsDBUpgrade.AddQuery("qryDocPhotoLinkDeleteByID", "", qryDocPhotoLinkDeleteByID)

            ' add the new data from mainyear2015 app
            strSQL = "INSERT INTO tblMediaType (MediaType) VALUES (""microfilm"")"
            ' Four media types are inserted, then three item types. Each INSERT names only the
            ' text column, so ID comes from the AutoNumber.
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "INSERT INTO tblMediaType (MediaType) VALUES (""microfiche"")"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "INSERT INTO tblMediaType (MediaType) VALUES (""CD/DVD"")"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "INSERT INTO tblMediaType (MediaType) VALUES (""online copy (image)"")"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "INSERT INTO tblItemType (ItemType) VALUES (""article/paper"")"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "INSERT INTO tblItemType (ItemType) VALUES (""database"")"
            clsDBUpgrade.SQLExecute(strSQL)

            strSQL = "INSERT INTO tblItemType (ItemType) VALUES (""photo images"")"
            clsDBUpgrade.SQLExecute(strSQL)

        Catch ex As Exception
            ' A failure part way through the inserts leaves the rows already inserted in place,
            ' and the step returns without the success message.
            ConversionLogMessage("Error while performing upgrade step 3.0.6.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.6 completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub
    ''' <summary>
    ''' Drops the document/photo lookup query and the whole family of census and document link
    ''' queries, then stores each again from its current SQL text.
    ''' </summary>
    Public Sub Upgrade307()
        ' Expand the people links to provide for more detailed information. This requires a complete re-linking

        Try
            ' drop the top-level people links
            clsDBUpgrade.DeleteQuery("qryDocPhotoGetAllByRefID")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkAllCensusGetByDocID")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkCensusSubstGetByDocID")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkDocumentGetByDocID")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUKCensusGetByDocID")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkFRCensusGetByDocID")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkFORCensusGetByDocID")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkCANCensusGetByDocID")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkCANCensusGetByDocID_A")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkCANCensusGetByDocID_A_Business")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusGetByDocID")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusGetByDocID_A")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusGetByDocID_B")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusGetByDocID_B_Business")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusGetByDocID_C")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusGetByDocID_D")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusGetByDocID_E")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkUSCensusGetByDocID_E_Business")
            ' add back the old ones needed
            clsDBUpgrade.AddQuery("qryDocPhotoGetAllByRefID", "[@RefID] INT, [@RefType] INT", qryDocPhotoGetAllByRefID)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkAllCensusGetByDocID", "[@DocumentID] INT", qryPeopleFileLinkAllCensusGetByDocID)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkCensusSubstGetByDocID", "[@DocumentID] INT", qryPeopleFileLinkCensusSubstGetByDocID)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkDocumentGetByDocID", "[@DocumentID] INT", qryPeopleFileLinkDocumentGetByDocID)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUKCensusGetByDocID", "[@DocumentID] INT", qryPeopleFileLinkUKCensusGetByDocID)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkFRCensusGetByDocID", "[@DocumentID] INT", qryPeopleFileLinkFRCensusGetByDocID)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkFORCensusGetByDocID", "[@DocumentID] INT", qryPeopleFileLinkFORCensusGetByDocID)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkCANCensusGetByDocID", "[@DocumentID] INT", qryPeopleFileLinkCANCensusGetByDocID)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkCANCensusGetByDocID_A", "[@DocumentID] INT", qryPeopleFileLinkCANCensusGetByDocID_A)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkCANCensusGetByDocID_A_Business", "[@DocumentID] INT", qryPeopleFileLinkCANCensusGetByDocID_A_Business)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusGetByDocID", "[@DocumentID] INT", qryPeopleFileLinkUSCensusGetByDocID)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusGetByDocID_A", "[@DocumentID] INT", qryPeopleFileLinkUSCensusGetByDocID_A)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusGetByDocID_B", "[@DocumentID] INT", qryPeopleFileLinkUSCensusGetByDocID_B)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusGetByDocID_B_Business", "[@DocumentID] INT", qryPeopleFileLinkUSCensusGetByDocID_B_Business)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusGetByDocID_C", "[@DocumentID] INT", qryPeopleFileLinkUSCensusGetByDocID_C)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusGetByDocID_D", "[@DocumentID] INT", qryPeopleFileLinkUSCensusGetByDocID_D)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusGetByDocID_E", "[@DocumentID] INT", qryPeopleFileLinkUSCensusGetByDocID_E)
            clsDBUpgrade.AddQuery("qryPeopleFileLinkUSCensusGetByDocID_E_Business", "[@DocumentID] INT", qryPeopleFileLinkUSCensusGetByDocID_E_Business)
        Catch ex As Exception
            ConversionLogMessage("Error while performing upgrade step 3.0.7.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.7 completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub
    Public Sub Upgrade308()
        ' lost the Business link qries that I missed especially for business people

        Try
            clsDBUpgrade.DeleteQuery("qryBusinessFileLinkGetByDocumentID")
            clsDBUpgrade.AddQuery("qryBusinessFileLinkGetByDocumentID", "[@DocumentID] INT", qryBusinessFileLinkGetByDocumentID)

        Catch ex As Exception
            ConversionLogMessage("Error while performing upgrade step 3.0.8.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.8 completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    ''' <summary>
    ''' Two separate Try blocks give distinct log messages. MoveAttachedFiles runs only after the
    ''' File column change succeeded, because the first block returns on failure.
    ''' </summary>
    Public Sub Upgrade309()
        ' Changed Photo files to use the attachment feature to improve performance

        Try
            ' -1 is the size argument this file uses for MEMO and AUTONUMBER columns, which take
            ' no length.
            clsDBUpgrade.ChangeColumn("tblPhotoFiles", "File", cDBUpgrade.ColumnType.MEMO, -1, True)
        Catch ex As Exception
            ConversionLogMessage("Error while performing PhotoFiles upgrade step 3.0.9.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        Try
            clsDBUpgrade.MoveAttachedFiles()
        Catch ex As Exception
            ConversionLogMessage("Error while moving attached files in upgrade step 3.0.9.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.9 completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    Public Sub Upgrade310()
        ' add the PhotoFiles query needed to get what we want  - the Photo data

        Try
            ' Dropped and re-added with no parameters. This block returns on failure before any
            ' change to tblPhotoFiles.
            clsDBUpgrade.DeleteQuery("qryPhotoFilesGetAll")
            clsDBUpgrade.AddQuery("qryPhotoFilesGetAll", "", qryPhotoFilesGetAll)
        Catch ex As Exception
            ConversionLogMessage("Error while performing upgrade step 3.0.10.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' This block is allowed to fail. DeleteIndex and DeleteColumn discard their own errors, so
        ' an index or column that is already gone does not stop the rebuild below; any other error
        ' raised here is dropped as well and never logged.
        Try
            ' remove the PhotoID field from the Sources; remove the automatic deletion of Photos from the trigger
            ' allow non-unique entries in the Photo tables again
            clsDBUpgrade.DeleteIndex("tblPhotoFiles", "PhotoID")
            clsDBUpgrade.DeleteIndex("tblPhotoFiles", "PhotoFileID")
            clsDBUpgrade.DeleteIndex("tblPhotoFiles", "File")

            ' PhotoID is dropped only after the indexes above, since Access refuses to delete a
            ' field that is still part of an index.
            clsDBUpgrade.DeleteColumn("tblPhotoFiles", "PhotoID")

        Catch ex As System.Exception
            ' this likely happened when the user aborted out of a previous run
            ' we just clean up the rest to be all set

        End Try
        Try
            ' The column must exist again before the AddIndex call on it that follows.
            clsDBUpgrade.AddColumn("tblPhotoFiles", "PhotoID", cDBUpgrade.ColumnType.AUTONUMBER, -1, False)
            clsDBUpgrade.AddIndex("tblPhotoFiles", "PhotoID", "PhotoID", True, False)
            clsDBUpgrade.AddIndex("tblPhotoFiles", "PhotoFileID", "PhotoFileID", False, False)
            clsDBUpgrade.AddIndex("tblPhotoFiles", "File", "File", False, False)
        Catch ex As Exception
            ' A failure in the rebuild is logged, unlike in the block above, so a missing PhotoID
            ' column or index after this step shows up in the log.
            ConversionLogMessage("Error while performing Photo table upgrade step 3.0.10.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try


        ConversionLogMessage("Database upgrade step 3.0.10 completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub
    Public Sub Upgrade311()
        ' link to Book/Image extension existence

        Try
            clsDBUpgrade.DeleteQuery("qryBasePersonExtLinksTab")
            clsDBUpgrade.AddQuery("qryBasePersonExtLinksTab", "[@PersonID] INT", qryBasePersonExtLinksTab)

        Catch ex As Exception
            ConversionLogMessage("Error while performing upgrade step 3.0.11.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.11 completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    ''' <summary>
    ''' Only rows with DocumentTypeID 89 change. For those rows Age takes the Ages value when Ages
    ''' is not NULL and otherwise keeps its own value.
    ''' </summary>
    Public Sub Upgrade312()
        ' correct the 1900 ane Census entry

        Try
            ' For a row with Age NULL and Ages 34, Age becomes 34; for a row with Age 34 and Ages
            ' NULL, Age stays 34. A second run gives the same result, since Ages is not modified.
            clsDBUpgrade.SQLExecute("UPDATE tblPeopleFileLinkUSCensus_C SET Age = iif(Ages IS NULL,Age,Ages) WHERE DocumentTypeID=89")
        Catch ex As Exception
            ConversionLogMessage("Error while performing 1900 Census correction, step 3.0.12.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.12 (1900 Census correction) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub

    ''' <summary>
    ''' Both column changes share one Try, so if EditionNumber cannot be changed, VolumeNumber is
    ''' not attempted and the success line is skipped.
    ''' </summary>
    Public Sub Upgrade314()
        ' extend Source fields not to make the whole upgrade fail

        Try
            clsDBUpgrade.ChangeColumn("tblSource", "EditionNumber", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblSource", "VolumeNumber", cDBUpgrade.ColumnType.TEXT, 50, True)
        Catch ex As Exception
            ConversionLogMessage("Error while enlarging source fields, step 3.0.14.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' Logged only when both column changes completed without an exception.
        ConversionLogMessage("Database upgrade step 3.0.14 (Source field modification) completed successfully.", "", ELogPriority.Information, False)
        SetStatusFlag(ELogPriority.Information)

    End Sub
#End Region

End Class
