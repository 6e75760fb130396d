' Upgrades an existing database schema through three steps named 3.0.1, 3.0.2 and 3.0.3, each a
' public method on the partial class cDB3Upgrade. Each step follows a drop-then-recreate pattern:
' it deletes columns, tables or stored queries through clsDBUpgrade and then adds them back with
' the definitions given here. Results are reported through ConversionLogMessage and SetStatusFlag,
' and an exception in a guarded block ends the step early without its success message. Query SQL
' comes from instance members reached through Me and, in step 3.0.3, from the Shared string fields
' declared at the top. Step 3.0.3 ends by running surname initialization and legacy list
' absorption, whose results only adjust the status flag.
Imports System.IO
Imports Fenvalix.Common

Partial Public Class cDB3Upgrade

    ''' <summary>
    ''' Shared SQL texts that Upgrade303 passes to AddQuery as the bodies of the stored queries with
    ''' the same names. Because they are Shared, every instance of cDB3Upgrade sees the same text,
    ''' unlike the census and report SQL, which is read from instance members through Me.
    ''' </summary>
    Private Shared qrySyncFileInsert As String
    Private Shared qrySyncFileDeleteByID As String
    Private Shared qrySyncFileGetByID As String
    Private Shared qrySyncFileGetByPath As String
    Private Shared qryDocPhotoLinkInsert As String
    Private Shared qryDocPhotoLinkDeleteByRefID As String
    Private Shared qryDocPhotoLinkGetByRefID As String
    Private Shared qryDocPhotoLinkGetByID As String
    Private Shared qryReposInsert As String
    Private Shared qryReposDelete As String
    Private Shared qryReposUpdate As String
    Private Shared qryReposGetByID As String
    Private Shared qryDocumentsInsert As String


#Region " Version 3.x File Upgrade "

    ''' -------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Upgrade database for Version 3.0.1 changes:
    '''     - remove the PersonalFileID index from tblDocuments
    '''     - recreate the census columns and census queries
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -------------------------------------------------------------------------------------------
    Public Sub Upgrade301()

        ' An exception anywhere in this block, except inside the nested MilSvc block, jumps to the
        ' outer Catch, logs an Error, sets the Error status and leaves the method. Nothing here
        ' undoes the deletes or adds that already ran before the failure.
        Try
            clsDBUpgrade.DeleteIndex("tblDocuments", "PersonalFileID")

            ' The first MilSvc add runs in its own Try, so a failure logs a Warning and the step
            ' goes on. Whatever the outcome, MilSvc is deleted just below and added again with the
            ' other census columns, so the column ends up with the TEXT 50 definition either way.
            Try
                clsDBUpgrade.AddColumn("tblPeopleFileLinkCANCensus", "MilSvc", cDBUpgrade.ColumnType.TEXT, 50, True)

            Catch ex As Exception
                ' The warning text is joined with Chr(13) + Chr(10) pairs so that each sentence
                ' lands on its own line between two rows of asterisks in the conversion log.
                Dim sMsg As String = "********************************" &
                    Chr(13) + Chr(10) + "It appears this database has previously been upgraded, and then perhaps reopened with Fenvalix version 2.1." &
                    Chr(13) + Chr(10) + "This upgraded file will still be useable in version 3.0," &
                    Chr(13) + Chr(10) + "but could have duplication of source and location entries." &
                    Chr(13) + Chr(10) + "It is best if you can locate an up to date version 2.1 file that has not already been upgraded to version 3.0," &
                    Chr(13) + Chr(10) + "and upgrade that file instead." &
                    Chr(13) + Chr(10) + "********************************"

                ' The whole explanation goes in the first argument with an empty second argument,
                ' while the error paths in this file pass ex.Message as the second argument
                ' instead.
                ConversionLogMessage("Warning while performing database upgrade." + Chr(13) + Chr(10) + sMsg, "", ELogPriority.Warning, False)
                SetStatusFlag(ELogPriority.Warning)
            End Try

            'eliminate any extraneous columns
            'in simple tables
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkCANCensus", "MilSvc")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkCANCensus", "WhereEmployed")

            ' Every column deleted in this group is added back further down with an explicit type
            ' and size, so the delete and add lists have to stay matched name for name; a name
            ' removed from only one list would either lose the column or fail the add.
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "YearsMarried")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "TotalChildBorn")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "TotalStillAlive")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "TotalDied")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "Industry")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "Nationality")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "NumMales")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "NumFemales")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "TotalPersons")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "PostalAddress")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "Signature")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "Language")

            ' These US census columns come back as a mix of YESNO, TEXT and NUMBER columns; for
            ' example FarmB2 returns as YESNO and Wages as TEXT 50.
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "FarmB2")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "WPA")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "Job")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "EmplStatus")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "Hours")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "WeeksWorked")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "Wages")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "UnearnedIncome")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "ChildVetB")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "SSB")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "DeductIns")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "TypeDeduct")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "UsualOccID")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "UsualIndustry")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "UsualOA")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "MultipleMarriage")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_C", "SheetNo")

            'Recreate added column tables (since they are inadvertently created at the end)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkCANCensus", "MilSvc", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkCANCensus", "WhereEmployed", cDBUpgrade.ColumnType.TEXT, 100, True)

            ' TEXT columns get their length as the fourth argument, for example 10 for
            ' YearsMarried and 255 for Industry, while YESNO and NUMBER columns below pass -1 in
            ' that position.
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "YearsMarried", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "TotalChildBorn", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "TotalStillAlive", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "TotalDied", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "Industry", cDBUpgrade.ColumnType.TEXT, 255, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "Nationality", cDBUpgrade.ColumnType.TEXT, 200, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "NumMales", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "NumFemales", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "TotalPersons", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "PostalAddress", cDBUpgrade.ColumnType.TEXT, 255, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "Signature", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "Language", cDBUpgrade.ColumnType.TEXT, 100, True)

            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "FarmB2", cDBUpgrade.ColumnType.YESNO, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "WPA", cDBUpgrade.ColumnType.YESNO, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "Job", cDBUpgrade.ColumnType.YESNO, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "EmplStatus", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "Hours", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "WeeksWorked", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "Wages", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "UnearnedIncome", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "ChildVetB", cDBUpgrade.ColumnType.YESNO, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "SSB", cDBUpgrade.ColumnType.YESNO, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "DeductIns", cDBUpgrade.ColumnType.YESNO, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "TypeDeduct", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "UsualOccID", cDBUpgrade.ColumnType.NUMBER, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "UsualIndustry", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "UsualOA", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "MultipleMarriage", cDBUpgrade.ColumnType.YESNO, -1, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_C", "SheetNo", cDBUpgrade.ColumnType.TEXT, 50, True)

            'fix queries
            clsDBUpgrade.DeleteQuery("qryDocumentsGetUSCensuses")
            ' All four census queries are deleted before any is added again, so the adds below
            ' recreate each name from the current SQL held in the instance members.
            clsDBUpgrade.DeleteQuery("qryDocumentsGetCANCensuses")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1916")
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1940")
            ' The report queries declare one integer parameter named @DocumentID, while the two
            ' list queries below pass an empty parameter string.
            clsDBUpgrade.AddQuery("qryReportCensusCAN1916", "[@DocumentID] INT", Me.qryReportCensusCAN1916)
            clsDBUpgrade.AddQuery("qryReportCensusUS1940", "[@DocumentID] INT", Me.qryReportCensusUS1940)
            clsDBUpgrade.AddQuery("qryDocumentsGetUSCensuses", "", Me.qryDocumentsGetUSCensuses)
            clsDBUpgrade.AddQuery("qryDocumentsGetCANCensuses", "", Me.qryDocumentsGetCANCensuses)

        Catch ex As Exception
            ' The message carries ex.Message as its detail, and Exit Sub skips the success
            ' message, so a logged success for this step means every call in the outer Try
            ' returned without an exception.
            ConversionLogMessage("Error while perform upgrade step 3.0.1.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub

        End Try

        ' Reached even when the MilSvc probe logged a Warning, because that failure was caught
        ' inside its own Try and never reached the outer Catch.
        ConversionLogMessage("Database upgrade step 3.0.1 completed successfully.", "", ELogPriority.Information, False)

    End Sub

    ''' -------------------------------------------------------------------------------------------
    ''' <summary>
    '''  Upgrade database for Version 3.0.2 changes:
    '''     - revise queries to account for the presence of regd#, srd# in tblDocuments
    '''     - revise qryReports to include logic for multiple marriages
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -------------------------------------------------------------------------------------------
    Public Sub Upgrade302()
        'do common remove of fields for all versions, except for the 2.1 version (there is no structural upgrade from her to 3.0)

        Try

            ' The five tblDocuments columns and the two UK census age columns are dropped and then
            ' added back, so afterwards they hold the definitions given here: NUMBER for the two
            ' ID columns and TEXT 10 for the rest.
            clsDBUpgrade.DeleteColumn("tblDocuments", "RegDID")
            clsDBUpgrade.DeleteColumn("tblDocuments", "RegDNo")
            clsDBUpgrade.DeleteColumn("tblDocuments", "SubRDID")
            clsDBUpgrade.DeleteColumn("tblDocuments", "SubRDNo")
            clsDBUpgrade.DeleteColumn("tblDocuments", "ED2")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "AgeM")
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUKCensus", "AgeF")

            clsDBUpgrade.AddColumn("tblDocuments", "RegDID", cDBUpgrade.ColumnType.NUMBER, -1, True)
            clsDBUpgrade.AddColumn("tblDocuments", "RegDNo", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblDocuments", "SubRDID", cDBUpgrade.ColumnType.NUMBER, -1, True)
            clsDBUpgrade.AddColumn("tblDocuments", "SubRDNo", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblDocuments", "ED2", cDBUpgrade.ColumnType.TEXT, 10, True)

            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "AgeM", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.AddColumn("tblPeopleFileLinkUKCensus", "AgeF", cDBUpgrade.ColumnType.TEXT, 10, True)

            ' Each query dropped here is added again below, and the adds run only after the column
            ' adds above, so the rebuilt queries are created against the recreated RegDID, RegDNo,
            ' SubRDID, SubRDNo, ED2, AgeM and AgeF columns.
            clsDBUpgrade.DeleteQuery("qryBaseBusinessCensusTabPeople")
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1940")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1916")
            clsDBUpgrade.DeleteQuery("qryDocumentsUpdate")
            clsDBUpgrade.DeleteQuery("qryDocumentsGetGENCensuses")
            clsDBUpgrade.DeleteQuery("qryBasePersonDocumentTab")
            clsDBUpgrade.DeleteQuery("qryReportDocBirth")
            clsDBUpgrade.DeleteQuery("qryReportDocBurial")
            clsDBUpgrade.DeleteQuery("qryReportDocDeath")
            clsDBUpgrade.DeleteQuery("qryReportDocMarriage")
            clsDBUpgrade.DeleteQuery("qryReportCensusGENHH")
            clsDBUpgrade.DeleteQuery("qryReportCensusGENEM")
            ' qryBaseBusinessCensusTabPeople, qryDocumentsUpdate and qryDocumentsGetGENCensuses
            ' are added with an empty parameter string, while the report queries after them take
            ' @DocumentID.
            clsDBUpgrade.AddQuery("qryBaseBusinessCensusTabPeople", "", Me.qryBaseBusinessCensusTabPeople)
            clsDBUpgrade.AddQuery("qryDocumentsUpdate", "", Me.qryDocumentsUpdate)
            clsDBUpgrade.AddQuery("qryDocumentsGetGENCensuses", "", Me.qryDocumentsGetGENCensuses)
            clsDBUpgrade.AddQuery("qryReportCensusUS1940", "[@DocumentID] INT", Me.qryReportCensusUS1940)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1916", "[@DocumentID] INT", Me.qryReportCensusCAN1916)
            clsDBUpgrade.AddQuery("qryReportCensusGENHH", "[@DocumentID] INT", Me.qryReportCensusGENHH)
            clsDBUpgrade.AddQuery("qryReportCensusGENEM", "[@DocumentID] INT", Me.qryReportCensusGENEM)

            ' qryBasePersonDocumentTab is keyed by @PersonID, whereas the four document report
            ' queries after it are keyed by @DocumentID like the census reports.
            clsDBUpgrade.AddQuery("qryBasePersonDocumentTab", "[@PersonID] INT", Me.qryBasePersonDocumentTab)
            clsDBUpgrade.AddQuery("qryReportDocBirth", "[@DocumentID] INT", Me.qryReportDocBirth)
            clsDBUpgrade.AddQuery("qryReportDocBurial", "[@DocumentID] INT", Me.qryReportDocBurial)
            clsDBUpgrade.AddQuery("qryReportDocMarriage", "[@DocumentID] INT", Me.qryReportDocMarriage)
            clsDBUpgrade.AddQuery("qryReportDocDeath", "[@DocumentID] INT", Me.qryReportDocDeath)
            ' This runs last, after RegDID, RegDNo, SubRDID, SubRDNo and ED2 exist again and the
            ' queries are rebuilt. It goes through gclsDAFenvalix rather than clsDBUpgrade, and an
            ' exception here still fails the whole step.
            MCommon.gclsDAFenvalix.SQLExecuteNoQuery(Me.qryDocRegUpdate)

        Catch ex As Exception
            ' Any exception, including one from the final SQLExecuteNoQuery, leaves the method
            ' here, so the success message at the end is logged only after the document update
            ' statement has run.
            ConversionLogMessage("Error while performing upgrade step 3.0.2.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ConversionLogMessage("Database upgrade step 3.0.2 completed successfully.", "", ELogPriority.Information, False)
    End Sub

    ''' -------------------------------------------------------------------------------------------
    ''' <summary>
    '''  Upgrade database for Version 3.0.3 changes:
    '''     - NEW: tblPersonaNames that tracks various versions of names used for non-census documents referring to the same person (maiden / married name switches etc.)
    '''     - NEW: tblDocPhotoLink and tblSyncFile
    '''     - EXISTING: tblAR, tblLR, tblET, tblST recreated with unique IDs
    '''     - add SrcNote, SrcMPub and SrcRollNum to the source table
    '''     - recreate the document, sync file, photo link and repository queries
    '''     - initialize the other surnames and absorb legacy lists
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -------------------------------------------------------------------------------------------
    Public Sub Upgrade303()
        ' One SQL buffer is reused for every CREATE TABLE and CREATE INDEX statement in this step;
        ' each assignment replaces the previous text before it is executed.
        Dim sSqlID As String = ""

        ' The outer Try covers the unguarded table and query work below, including the tblAR,
        ' tblET, tblLR, tblST and tblSyncFile rebuilds and the query deletions, which have no
        ' inner Try of their own.
        Try
            's3.0.3  add PersonID to source table
            's3.0.3 Unique and Link IDs to People record
            's3.0.3 - Surname2, In=itialize in tblPersonaSurnames
            Try
                ' Each column listed in this block is first deleted and then added again below
                ' with its new type, so a failure in any single call ends the whole step through
                ' the Catch after the adds.
                clsDBUpgrade.DeleteColumn("tblPeople", "UniqueID")
                clsDBUpgrade.DeleteColumn("tblPeople", "LinkedID")
                clsDBUpgrade.DeleteColumn("tblPeople", "AltSurnames")

                clsDBUpgrade.DeleteColumn("tblPeopleFileLinkCANCensus_A", "DocumentTypeID")
                clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_B", "DocumentTypeID")
                clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_E", "DocumentTypeID")
                clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_F", "DocumentTypeID")
                clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_F", "SurnameID")
                clsDBUpgrade.DeleteColumn("tblPeopleFileLinkUSCensus_F", "GivenID")

                clsDBUpgrade.DeleteColumn("tblSource", "BulkCapture")
                clsDBUpgrade.DeleteColumn("tblSource", "SrcNote")
                clsDBUpgrade.DeleteColumn("tblSource", "SrcMPub")
                clsDBUpgrade.DeleteColumn("tblSource", "SrcRollNum")
                clsDBUpgrade.DeleteColumn("tblSource", "IDST")
                clsDBUpgrade.DeleteColumn("tblSource", "IDAR")
                clsDBUpgrade.DeleteColumn("tblSource", "FilingRef")
                clsDBUpgrade.DeleteColumn("tblSource", "SrcCallNum")
                clsDBUpgrade.DeleteColumn("tblSource", "CreditLine")
                clsDBUpgrade.DeleteColumn("tblSource", "ItemTypeID")
                clsDBUpgrade.DeleteColumn("tblSource", "MediaTypeID")

                clsDBUpgrade.AddColumn("tblPeople", "UniqueID", cDBUpgrade.ColumnType.TEXT, 50, True)
                clsDBUpgrade.AddColumn("tblPeople", "LinkedID", cDBUpgrade.ColumnType.TEXT, 50, True)
                clsDBUpgrade.AddColumn("tblPeople", "AltSurnames", cDBUpgrade.ColumnType.TEXT, 255, True)

                ' DocumentTypeID, SurnameID and GivenID are INT columns, so they pass -1 in place
                ' of a text length, as the MEMO columns on tblSource do further down.
                clsDBUpgrade.AddColumn("tblPeopleFileLinkCANCensus_A", "DocumentTypeID", cDBUpgrade.ColumnType.INT, -1, True)
                clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_B", "DocumentTypeID", cDBUpgrade.ColumnType.INT, -1, True)
                clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_E", "DocumentTypeID", cDBUpgrade.ColumnType.INT, -1, True)
                clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_F", "DocumentTypeID", cDBUpgrade.ColumnType.INT, -1, True)
                clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_F", "SurnameID", cDBUpgrade.ColumnType.INT, -1, True)
                clsDBUpgrade.AddColumn("tblPeopleFileLinkUSCensus_F", "GivenID", cDBUpgrade.ColumnType.INT, -1, True)

                ' Free-text fields such as BulkCapture, SrcNote and CreditLine become MEMO
                ' columns, while short reference fields such as SrcMPub, SrcRollNum and SrcCallNum
                ' are TEXT 255 and FilingRef is TEXT 50.
                clsDBUpgrade.AddColumn("tblSource", "BulkCapture", cDBUpgrade.ColumnType.MEMO, -1, True)
                clsDBUpgrade.AddColumn("tblSource", "SrcNote", cDBUpgrade.ColumnType.MEMO, -1, True)
                clsDBUpgrade.AddColumn("tblSource", "SrcMPub", cDBUpgrade.ColumnType.TEXT, 255, True)
                clsDBUpgrade.AddColumn("tblSource", "SrcRollNum", cDBUpgrade.ColumnType.TEXT, 255, True)
                clsDBUpgrade.AddColumn("tblSource", "IDST", cDBUpgrade.ColumnType.INT, -1, True)
                clsDBUpgrade.AddColumn("tblSource", "IDAR", cDBUpgrade.ColumnType.INT, -1, True)
                clsDBUpgrade.AddColumn("tblSource", "FilingRef", cDBUpgrade.ColumnType.TEXT, 50, True)
                clsDBUpgrade.AddColumn("tblSource", "SrcCallNum", cDBUpgrade.ColumnType.TEXT, 255, True)
                clsDBUpgrade.AddColumn("tblSource", "CreditLine", cDBUpgrade.ColumnType.MEMO, -1, True)
                clsDBUpgrade.AddColumn("tblSource", "ItemTypeID", cDBUpgrade.ColumnType.INT, -1, True)
                clsDBUpgrade.AddColumn("tblSource", "MediaTypeID", cDBUpgrade.ColumnType.INT, -1, True)

            Catch ex As Exception
                ' The column-additions suffix in this message separates a failure here from the
                ' later table and query failures, which log the same step name.
                ConversionLogMessage("Error while performing upgrade step 3.0.3. (column additions)", ex.Message, ELogPriority.Error, False)
                SetStatusFlag(ELogPriority.Error)
                Exit Sub
            End Try

            's3.0.3 PersonaNames table
            Try
                ' The table is dropped and created again, so the CREATE statement always runs
                ' against a name freed by DeleteTable. All columns except ID and PrimeSurname are
                ' NOT NULL, and ID is filled by AUTOINCREMENT.
                clsDBUpgrade.DeleteTable("tblPersonaNames")
                sSqlID = "CREATE TABLE [tblPersonaNames](" &
                "[ID] AUTOINCREMENT CONSTRAINT PrimaryKey PRIMARY KEY, " &
                "[PersonID] INTEGER NOT NULL, " &
                "[DocumentID] INTEGER NOT NULL, " &
                "[DocumentTypeID] INTEGER NOT NULL, " &
                "[SurnameID] INTEGER NOT NULL, " &
                "[GivenID] INTEGER NOT NULL, " &
                "[DetailID] INTEGER NOT NULL, " &
                "[PrimeSurname] TEXT (120));"
                clsDBUpgrade.SQLExecute(sSqlID)
            Catch ex As Exception
                ' A failure while rebuilding tblPersonaNames is tolerated only when the recorded
                ' user database version is v302: in that case nothing is logged and the step moves
                ' on to tblDocPhotoLink. For any other version the error is logged and the step
                ' ends.
                If Not mUserFenvalixDbVersion = modVersionInfo.eFenvalixVersion.v302 Then
                    ConversionLogMessage("Error while performing upgrade step 3.0.3. (tblPersonaNames)", ex.Message, ELogPriority.Error, False)
                    SetStatusFlag(ELogPriority.Error)
                    Exit Sub
                End If
            End Try

            's3.0.3  tblDocPhotoLink
            Try
                ' Same drop-then-create pattern as tblPersonaNames, and the same tolerance
                ' applies: with a v302 database, a failure in the table or index statement is
                ' passed over silently.
                clsDBUpgrade.DeleteTable("tblDocPhotoLink")
                sSqlID = "CREATE TABLE [tblDocPhotoLink](" &
                "[ID] AUTOINCREMENT CONSTRAINT PrimaryKey PRIMARY KEY, " &
                "[RefID] INTEGER NOT NULL, " &
                "[PhotoFileID] INTEGER NOT NULL, " &
                "[RefType] INTEGER NOT NULL, " &
                "[Caption] TEXT (255), Description MEMO);"
                clsDBUpgrade.SQLExecute(sSqlID)

                ' RefType is the leading column of this index, so it serves lookups that filter on
                ' RefType alone as well as on RefType together with RefID.
                sSqlID = "CREATE INDEX [ByReference] ON [tblDocPhotoLink] ([RefType],[RefID])"
                clsDBUpgrade.SQLExecute(sSqlID)

            Catch ex As Exception
                If Not mUserFenvalixDbVersion = modVersionInfo.eFenvalixVersion.v302 Then
                    ConversionLogMessage("Error while performing upgrade step 3.0.3. (tblDocPhotoLink)", ex.Message, ELogPriority.Error, False)
                    SetStatusFlag(ELogPriority.Error)
                    Exit Sub
                End If
            End Try

            's3.0.3 tblSource and NoteFiles

            clsDBUpgrade.DeleteTable("tblAR")
            clsDBUpgrade.DeleteTable("tblET")
            clsDBUpgrade.DeleteTable("tblLR")
            clsDBUpgrade.DeleteTable("tblST")

            ' tblAR, tblET, tblLR and tblST are rebuilt with AUTOINCREMENT primary keys named
            ' IDAR, IDET, IDLR and IDST. Any rows the dropped tables held are not copied into the
            ' new tables by this code.
            sSqlID = "CREATE TABLE [tblAR](" &
            "[IDAR] AUTOINCREMENT CONSTRAINT PrimaryKey PRIMARY KEY, " &
            "[AddrName] TEXT (255), " &
            "[Address1] TEXT (50), " &
            "[Address2] TEXT (50), " &
            "[City] TEXT (50), " &
            "[State] TEXT (50), " &
            "[ZipCode] TEXT (50), " &
            "[Country] TEXT (50), " &
            "[Phone1] TEXT (50), " &
            "[Phone2] TEXT (50), " &
            "[Email] TEXT (50), " &
            "[HomePage] TEXT (255), " &
            "AddrNotes MEMO);"
            clsDBUpgrade.SQLExecute(sSqlID)

            sSqlID = "CREATE TABLE [tblET](" &
            "[IDET] AUTOINCREMENT CONSTRAINT PrimaryKey PRIMARY KEY, " &
            "[EventType] TEXT (100));"
            clsDBUpgrade.SQLExecute(sSqlID)

            sSqlID = "CREATE TABLE [tblLR](" &
            "[IDLR] AUTOINCREMENT CONSTRAINT PrimaryKey PRIMARY KEY, " &
            "[Location] TEXT (255));"
            clsDBUpgrade.SQLExecute(sSqlID)

            sSqlID = "CREATE TABLE [tblST](" &
            "[IDST] AUTOINCREMENT CONSTRAINT PrimaryKey PRIMARY KEY, " &
            "[SrcType] TEXT (30));"
            clsDBUpgrade.SQLExecute(sSqlID)

            's3.0.3 tblSyncFile
            clsDBUpgrade.DeleteTable("tblSyncFile")
            ' tblSyncFile keys each row by an AUTOINCREMENT FileID and stores the path as TEXT
            ' 255, together with a type code, an update date and the name of the updater.
            sSqlID = "CREATE TABLE [tblSyncFile](" &
                "[FileID] AUTOINCREMENT CONSTRAINT PrimaryKey PRIMARY KEY, " &
                "[SyncFilePath] TEXT (255), " &
                "[SyncFileType] INT, " &
                "[UpdateDate] DATETIME, " &
                "[UpdatedBy] TEXT (50));"
            clsDBUpgrade.SQLExecute(sSqlID)

            's3.0.3 remove queries from previous addition (if any) and recreate all
            clsDBUpgrade.DeleteQuery("qryDocumentsInsert")
            ' These deletions run outside the inner Try below, so a failure here goes straight to
            ' the outer Catch rather than to the query-add handler.
            clsDBUpgrade.DeleteQuery("qrySyncFileInsert")
            clsDBUpgrade.DeleteQuery("qrySyncFileDeleteByID")
            clsDBUpgrade.DeleteQuery("qrySyncFileGetByID")
            clsDBUpgrade.DeleteQuery("qrySyncFileGetByPath")
            clsDBUpgrade.DeleteQuery("qryDocPhotoLinkInsert")
            clsDBUpgrade.DeleteQuery("qryDocPhotoLinkDeleteByRefID")
            clsDBUpgrade.DeleteQuery("qryDocPhotoLinkGetByRefID")
            clsDBUpgrade.DeleteQuery("qryDocPhotoLinkGetByID")
            clsDBUpgrade.DeleteQuery("qryReposInsert")
            clsDBUpgrade.DeleteQuery("qryReposDelete")
            clsDBUpgrade.DeleteQuery("qryReposUpdate")
            clsDBUpgrade.DeleteQuery("qryReposGetByID")

            Try
                'add new queries
                clsDBUpgrade.AddQuery("qryDocumentsInsert", "", qryDocumentsInsert)
                ' Parameter strings match each query's lookup key: @FileID for the sync file ID
                ' queries, @SyncFilePath TEXT for the path lookup, @RefType for the photo link
                ' reference queries, @ID for a single photo link and @IDAR for the repository
                ' queries; the insert queries take none.
                clsDBUpgrade.AddQuery("qrySyncFileInsert", "", qrySyncFileInsert)
                clsDBUpgrade.AddQuery("qrySyncFileDeleteByID", "[@FileID] INT", qrySyncFileDeleteByID)
                clsDBUpgrade.AddQuery("qrySyncFileGetByID", "[@FileID] INT", qrySyncFileGetByID)
                clsDBUpgrade.AddQuery("qrySyncFileGetByPath", "[@SyncFilePath] TEXT", qrySyncFileGetByPath)
                clsDBUpgrade.AddQuery("qryDocPhotoLinkInsert", "", qryDocPhotoLinkInsert)
                clsDBUpgrade.AddQuery("qryDocPhotoLinkDeleteByRefID", "[@RefType] INT", qryDocPhotoLinkDeleteByRefID)
                clsDBUpgrade.AddQuery("qryDocPhotoLinkGetByRefID", "[@RefType] INT", qryDocPhotoLinkGetByRefID)
                clsDBUpgrade.AddQuery("qryDocPhotoLinkGetByID", "[@ID] INT", qryDocPhotoLinkGetByID)
                clsDBUpgrade.AddQuery("qryReposInsert", "", qryReposInsert)
                clsDBUpgrade.AddQuery("qryReposDelete", "[@IDAR] INT", qryReposDelete)
                clsDBUpgrade.AddQuery("qryReposUpdate", "[@IDAR] INT", qryReposUpdate)
                clsDBUpgrade.AddQuery("qryReposGetByID", "[@IDAR] INT", qryReposGetByID)


            Catch ex As Exception
                ' This handler logs the same text as the outer Catch, so the log alone does not
                ' show whether the failure came from a query add or from an earlier unguarded
                ' statement.
                ConversionLogMessage("Error while performing upgrade step 3.0.3.", ex.Message, ELogPriority.Error, False)
                SetStatusFlag(ELogPriority.Error)
                Exit Sub
            End Try

        Catch ex As Exception
            ConversionLogMessage("Error while performing upgrade step 3.0.3.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
            Exit Sub
        End Try

        ' Reached only when none of the guarded blocks above called Exit Sub, which includes the
        ' v302 cases where a table rebuild failed but was passed over.
        ConversionLogMessage("Database upgrade step 3.0.3 completed successfully.", "", ELogPriority.Information, False)
        ' Success is set right after the success message. The initializations below can still set
        ' Warning or Error, so a logged success does not mean the final status stays success.
        SetStatusFlag(ELogPriority.Information)


        'PP-nemo-741 Prepare the Other Surnames Upgrade which needs almost everything.
        Try
            ' A False result from InitializeOtherSurnames only raises the status to Warning, and a
            ' False result from AbsorbLegacyLists raises it to Error. Neither result logs its own
            ' message here, and both calls run even when the first one returns False.
            If Not clsDBUpgrade.InitializeOtherSurnames(MCommon.eTypeOperation.Upgrade) Then
                SetStatusFlag(ELogPriority.Warning)
            End If
            'PP-nemo-811 Absorb if missed
            If Not clsDBUpgrade.AbsorbLegacyLists() Then
                SetStatusFlag(ELogPriority.Error)
            End If

        Catch ex As Exception
            ' Only exceptions thrown by the two calls reach this handler. The message is logged
            ' with ex.Message as its detail, and the step still finishes normally after it.
            ConversionLogMessage("Unhandled Error while performing initializations in step 3.0.3.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
        End Try


    End Sub
#End Region

End Class
