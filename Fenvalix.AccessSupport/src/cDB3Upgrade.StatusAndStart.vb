' Upgrades an Access database to the last version 3 schema, working on a temporary copy and
' reporting progress as it goes. The status helpers write each event to the DB_Upgrade.txt log
' through MCommon.OutputToLog and broadcast an UpgradeStatusMessage on the default Messenger,
' whose Action value tells a listener which fields to read. StartUpgradingDB3 resets the log,
' closes the shared connection, copies the database to a .cdbt file beside it and points
' gstrFenvalixDBName at the copy. It then reconnects, runs ExecuteUpgrade and reads the error,
' warning and success flags to decide whether to delete the copy or keep it. Initialization
' instead records the connection with InitializeDB and runs ExecuteInitialize through
' StartInitializationDB. Upgrade21 is one list of column and stored query changes made through the
' shared cDBUpgrade instance.
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.IO
Imports DALModule
Imports System.Windows
Imports System.Windows.Threading
Imports Fenvalix.Common

Partial Public Class cDB3Upgrade

    ''' <summary>
    ''' Schema helper shared by the upgrade and initialization paths. Each start call replaces it
    ''' with a new instance bound to mconFenvalix, so Upgrade21 must run only after one of them has
    ''' set it. It is declared WithEvents so this class can handle events the helper raises.
    ''' </summary>
    Private WithEvents clsDBUpgrade As cDBUpgrade

    ''' <summary>
    ''' Read-only view of the error flag. StartUpgradingDB3 checks it first, so errors outrank
    ''' warnings and success when deciding the outcome.
    ''' </summary>
    Public ReadOnly Property pErrorFlag() As Boolean
        Get
            Return ErrorFlag
        End Get
    End Property

    ''' <summary>
    ''' Read-only view of the warning flag. It is consulted only when no error was recorded.
    ''' </summary>
    Public ReadOnly Property pWarningFlag() As Boolean
        Get
            Return WarningFlag
        End Get
    End Property

    ''' <summary>
    ''' Read-only view of the success flag. It decides the outcome only when neither errors nor
    ''' warnings were recorded.
    ''' </summary>
    Public ReadOnly Property pSuccessfulFlag() As Boolean
        Get
            Return SuccessfulFlag
        End Get
    End Property

    ''' <summary>
    ''' This only ever raises flags and never clears them. Information marks success.
    ''' </summary>
    Private Sub SetStatusFlag(ByVal TypeMessage As ELogPriority)

        ' Any other priority value falls through and leaves all three flags unchanged.
        If TypeMessage = ELogPriority.Information Then
            SuccessfulFlag = True
        ElseIf TypeMessage = ELogPriority.Error Then
            ErrorFlag = True
        ElseIf TypeMessage = ELogPriority.Warning Then
            WarningFlag = True
        End If

    End Sub

    ''' <summary>
    ''' Reports a failure to listeners as a cvError message carrying only the text. TypeMessage and
    ''' ExMsg reach the log file but not the message sent to listeners.
    ''' </summary>
    Public Sub ErrorConversion(ByVal Message As String, ByVal ExMsg As String, ByVal TypeMessage As ELogPriority)

        Dim upgradeMsg As New UpgradeStatusMessage()
        upgradeMsg.Action = EConvMsgType.cvError
        upgradeMsg.Message = Message

        ' This is the same log file name that StartUpgradingDB3 deletes at the start and offers to
        ' open when it finishes.
        MCommon.OutputToLog(Message, ExMsg, TypeMessage, "DB_Upgrade.txt")

        ' Listeners registered on the default Messenger for UpgradeStatusMessage receive this, so
        ' the view can update without a reference to this class.
        DevExpress.Mvvm.Messenger.Default.Send(upgradeMsg)

    End Sub

    ''' <summary>
    ''' Logs a line and sends a cvLog message that carries the priority and the Display choice, so
    ''' listeners can decide whether to show it. Display defaults to False, which is used for lines
    ''' meant only for the log.
    ''' </summary>
    Public Sub ConversionLogMessage(ByVal message As String, ByVal exceptionMsg As String, _
            ByVal TypeMessage As ELogPriority, Optional ByVal Display As Boolean = False)

        Dim upgradeMsg As New UpgradeStatusMessage()
        upgradeMsg.Action = EConvMsgType.cvLog
        upgradeMsg.Message = message
        upgradeMsg.TypeMessage = TypeMessage
        upgradeMsg.Display = Display

        MCommon.OutputToLog(message, exceptionMsg, TypeMessage, "DB_Upgrade.txt")

        DevExpress.Mvvm.Messenger.Default.Send(upgradeMsg)

    End Sub

    ''' <summary>
    ''' Starts a progress task. MaxValue travels in Rows, so a call such as
    ''' BeginConversionTask("Images", 250) gives listeners a range of 250 items. Nothing is written
    ''' to the log file here.
    ''' </summary>
    Public Sub BeginConversionTask(ByVal Message As String, ByVal MaxValue As Integer)

        Dim upgradeMsg As New UpgradeStatusMessage()
        upgradeMsg.Action = EConvMsgType.cvBeginTask
        upgradeMsg.Message = Message
        upgradeMsg.Rows = MaxValue

        DevExpress.Mvvm.Messenger.Default.Send(upgradeMsg)

    End Sub

    ''' <summary>
    ''' Closes the current progress task. The message carries only its Action value.
    ''' </summary>
    Public Sub EndConversionTask()

        Dim upgradeMsg As New UpgradeStatusMessage()
        upgradeMsg.Action = EConvMsgType.cvEndTask
        DevExpress.Mvvm.Messenger.Default.Send(upgradeMsg)

    End Sub

    ''' <summary>
    ''' Marks one item of the current task as done. Its position travels in RowIndex so listeners
    ''' can advance their progress display.
    ''' </summary>
    Public Sub EndItemConversion(ByVal index As Integer)
        Dim upgradeMsg As New UpgradeStatusMessage()
        upgradeMsg.Action = EConvMsgType.cvEndItem
        upgradeMsg.RowIndex = index
        DevExpress.Mvvm.Messenger.Default.Send(upgradeMsg)
    End Sub

    ''' <summary>
    ''' Flags a problem with one row's image file, passing the row position and text in a
    ''' cvImageError message. It does not write to the log or change any status flag.
    ''' </summary>
    Public Sub ImageFileError(ByVal RowIndex As Integer, ByVal Message As String)

        Dim upgradeMsg As New UpgradeStatusMessage()
        upgradeMsg.Action = EConvMsgType.cvImageError
        upgradeMsg.RowIndex = RowIndex
        upgradeMsg.Message = Message

        DevExpress.Mvvm.Messenger.Default.Send(upgradeMsg)

    End Sub

	''' <summary>
	''' Lets queued dispatcher work run during a long synchronous step, so the interface can redraw
	''' while the upgrade holds the calling thread.
	''' </summary>
	<Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, Flags:=Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
	Public Sub DoEvents()


		Dim Frame As DispatcherFrame = New DispatcherFrame()
		' Queues ExitFrame at Background priority. The nested frame therefore ends only after the
		' work queued ahead of it at higher priority has been processed.
		Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf ExitFrame), Frame)
		' Blocks here, running a nested message loop until ExitFrame sets Continue to False on
		' this frame.
		Dispatcher.PushFrame(Frame)


	End Sub

	''' <summary>
	''' Callback for DoEvents. It expects a DispatcherFrame as its argument and stops that frame's
	''' nested loop. The Nothing it returns is unused.
	''' </summary>
	Public Function ExitFrame(ByVal f As Object) As Object

		CType(f, DispatcherFrame).Continue = False

		Return Nothing

	End Function

    ''' <summary>
    ''' Runs the version 3 upgrade against a copy of the database and returns SuccessfulFlag. The
    ''' result is False on cancel, on errors, when the user chooses to restore, or on an exception.
    ''' It is True only when the result was clean or the user accepted the warnings.
    ''' </summary>
    Public Function StartUpgradingDB3(ByVal FenvalixConn As OleDbConnection, ByVal dbversion As modVersionInfo.eFenvalixVersion) As Boolean

        Try
            ' These fields are shared with the rest of the class, which reads the connection, the
            ' mode and the starting version.
            mconFenvalix = FenvalixConn
            mstrMode = "Upgrade"
            mUserFenvalixDbVersion = dbversion
            StartUpgradingDB3 = False

            ' The helper must be bound to the connection before ExecuteUpgrade or Upgrade21 make
            ' any schema calls.
            clsDBUpgrade = New cDBUpgrade()
            clsDBUpgrade.Init(mconFenvalix)

            ' The old log is removed before the first ConversionLogMessage, so the header lines
            ' below start the new log rather than being deleted with the old one.
            If System.IO.File.Exists(User_App_Data_Path & "\DB_Upgrade.txt") Then
                System.IO.File.Delete(User_App_Data_Path & "\DB_Upgrade.txt")
            End If

            ConversionLogMessage("---------Version 3 Update started " & Date.Now & " ---------------------", "", ELogPriority.Information, True)
            ConversionLogMessage(String.Format("Updating Fenvalix database: {0}  to rev 3.0.47 (latest for version 3).", gstrFenvalixDBName), "", ELogPriority.Information, True)

            'Close open connections
            If gCancelDBUpgrade Then
                ' An early cancel returns before the connection is closed or any copy is made, so
                ' nothing needs to be cleaned up.
                ConversionLogMessage("Upgrade cancelled by user.", "", ELogPriority.Information, True)
                Return False
            End If
            ' The shared connection is closed before the file is copied so the database file is
            ' not held open during File.Copy.
            gclsDAFenvalix.Connection.Close()

            'Create temp file
            Dim strTempFile As String = Path.GetDirectoryName(gstrFenvalixDBName) & "\" & Path.GetFileNameWithoutExtension(gstrFenvalixDBName) & ".cdbt"
            ' Any stale copy from an earlier run is removed first, since File.Copy without
            ' overwrite would fail if the target already exists.
            If File.Exists(strTempFile) Then
                File.Delete(strTempFile)
            End If

            ' For a database at C:\Data\Town.mdb the copy is C:\Data\Town.cdbt, in the same folder
            ' and with the same base name.
            File.Copy(gstrFenvalixDBName, strTempFile)
            ' From here on the global name points at the copy, so later code that opens
            ' gstrFenvalixDBName works on the copy and leaves the original file as it was.
            gstrFenvalixDBName = strTempFile
            ConversionLogMessage("A temporary file has been created for the version 3 update process.  Original file untouched.", "", ELogPriority.Information, True)

            'Reopen connections
            CreateConnections(False)

            ' The upgrade steps run here and set the status flags that the checks below read.
            ExecuteUpgrade()

            ' A cancel during the upgrade discards the copy and returns False. The original file
            ' needs no restore because it was never opened for writing.
            If gCancelDBUpgrade Then
                ConversionLogMessage("Upgrade cancelled by user.", "", ELogPriority.Information, True)
                SuccessfulFlag = False
                gclsDAFenvalix.Connection.Close()
                ' The extension check limits the delete to the .cdbt copy, so the original
                ' database is never removed here. ToLower makes the match case-insensitive.
                If Path.GetExtension(gstrFenvalixDBName).ToLower = ".cdbt" Then
                    ' Forcing a collection and waiting for finalizers lets objects that still hold
                    ' the file release it before File.Delete runs.
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    File.Delete(gstrFenvalixDBName)
                End If
                Return False
            End If

            'Decide to restore or keep
            If pErrorFlag Then
                ' Errors outrank warnings here. Even if steps also logged successes, the run
                ' counts as failed and the copy is discarded below.
                SuccessfulFlag = False
                ConversionLogMessage("The preliminary Fenvalix database upgrade completed with errors.", "", ELogPriority.Information)
                ' The log file may be opened for viewing before the copy is deleted. The answer to
                ' this prompt does not change the outcome.
                If MessageBox.Show("The preliminary upgrade of your Fenvalix database to the lastest version 3 format had some errors." & vbCrLf & _
            "Do you want to view the upgrade log?", "FENVALIX Database Upgrade", MessageBoxButton.YesNo, MessageBoxImage.Error) = MessageBoxResult.Yes Then
                    System.Diagnostics.Process.Start(User_App_Data_Path & "\DB_Upgrade.txt")
                End If
                ConversionLogMessage("The database upgrade is being cancelled due to errors.", "", ELogPriority.Information, True)
                gclsDAFenvalix.Connection.Close()
                If Path.GetExtension(gstrFenvalixDBName).ToLower = ".cdbt" Then
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    File.Delete(gstrFenvalixDBName)
                End If

            ElseIf pWarningFlag Then
                ' Warnings alone leave the choice to the user. The first prompt only offers the
                ' log, and the second prompt decides the outcome.
                ConversionLogMessage("Fenvalix database upgrade completed with warnings.", "", ELogPriority.Information)

                If MessageBox.Show("The preliminary upgrade of your Fenvalix database to the version 3 format had some warnings." & vbCrLf & _
                "Do you want to view the upgrade log?", "FENVALIX Database Upgrade", MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes Then
                    System.Diagnostics.Process.Start(User_App_Data_Path & "\DB_Upgrade.txt")
                End If

                ' Answering Yes deletes the copy and returns False. Answering No keeps the copy,
                ' with gstrFenvalixDBName still pointing at it, and returns True.
                If MessageBox.Show("Restore original Fenvalix database? " & vbCrLf & _
                    "Recommended response: Yes, unless you are sure the issues are acceptable.", "FENVALIX Database Upgrade", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    'Roll back
                    gclsDAFenvalix.Connection.Close()
                    If Path.GetExtension(gstrFenvalixDBName).ToLower = ".cdbt" Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        File.Delete(gstrFenvalixDBName)
                    End If
                    ConversionLogMessage("Upgrade being terminated per user selection due to warnings.", "", ELogPriority.Information, True)
                    SuccessfulFlag = False
                Else
                    ConversionLogMessage("User determined warnings were acceptable, and is proceeding with the upgrade.", "", ELogPriority.Information, True)
                    SuccessfulFlag = True
                End If

                'Successful
            ElseIf pSuccessfulFlag Then
                ' This branch is reached only when neither the error flag nor the warning flag was
                ' raised. If no flag was raised at all, no branch runs and the current
                ' SuccessfulFlag value is returned.
                SuccessfulFlag = True
                ConversionLogMessage("Fenvalix database update to the last revision for Fenvalix 3 was successfully completed.", "", ELogPriority.Information, True)
            End If

        Catch ex As Exception

            ' Source is built as the declaring type name and method name of the failing method,
            ' for example cDBUpgrade.ChangeColumn.
            MsgBox("Project Name: FENVALIX." & vbCrLf & _
            "Source: " & ex.TargetSite.ReflectedType.Name & "." & ex.TargetSite.Name & vbCrLf & _
            "Description: " & ex.Message, vbCritical + vbOKOnly, "Error")
            ' After an exception the result is False, and the name swap and any copy made before
            ' the failure stay as they are.
            SuccessfulFlag = False

        End Try

        ' The outcome is read from the flag rather than from the function's own return variable,
        ' so every branch that reaches this line returns SuccessfulFlag.
        Return SuccessfulFlag

    End Function

    ''' <summary>
    ''' This only records the connection and mode. StartInitializationDB must follow, since it
    ''' passes mconFenvalix to cDBUpgrade.Init.
    ''' </summary>
    Public Sub InitializeDB(ByVal FenvalixConn As OleDbConnection)
        mconFenvalix = FenvalixConn
        mstrMode = "Initialize"
    End Sub

    ''' <summary>
    ''' Binds a new schema helper to the connection stored by InitializeDB and runs the
    ''' initialization steps through ExecuteInitialize.
    ''' </summary>
    Public Sub StartInitializationDB()

        Try
            clsDBUpgrade = New cDBUpgrade()
            clsDBUpgrade.Init(mconFenvalix)
            ExecuteInitialize()

        Catch ex As Exception
            ' On failure this path shows a message box, and logs the error as the upgrade steps do,
            ' which raises the error flag that the caller reads.
            MsgBox("Project Name: FENVALIX." & vbCrLf & _
            "Source: " & ex.TargetSite.ReflectedType.Name & "." & ex.TargetSite.Name & vbCrLf & _
            "Description: " & ex.Message, vbCritical + vbOKOnly, "Error")
            ' The exception text goes to the log through the second argument, and Display False
            ' keeps this line out of the displayed messages.
            ConversionLogMessage("Error while initializing the database.", ex.Message, ELogPriority.Error, False)
            SetStatusFlag(ELogPriority.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Applies the 2.1 schema changes in a fixed order: it widens or retypes columns, recreates
    ''' some columns and replaces stored queries. One Try covers every step, so the first exception
    ''' skips all later steps and is logged under the single step label 2.1.0.
    ''' </summary>
    Public Sub Upgrade21()
        Try

            ' Each Page column is changed in place to TEXT of length 100. The same call is
            ' repeated for every file and photo link table.
            clsDBUpgrade.ChangeColumn("tblBusinessFileLink", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblBusinessPhotoLink", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLink", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkAllCensus", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkCANCensus", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkCANCensus_A", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkCensusSubst", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkDocument", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkFORCensus", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkFRCensus", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkUKCensus", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkUSCensus", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkUSCensus_A", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkUSCensus_B", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkUSCensus_C", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkUSCensus_D", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkUSCensus_E", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            clsDBUpgrade.ChangeColumn("tblPeoplePhotoLink", "Page", cDBUpgrade.ColumnType.TEXT, 100, True)
            ' For MEMO and NUMBER types the size argument is passed as -1, while TEXT columns get
            ' an explicit length.
            clsDBUpgrade.ChangeColumn("tblSource", "SourceTitle", cDBUpgrade.ColumnType.MEMO, -1, True)
            ' Each query is replaced by deleting it and adding it again. The second argument holds
            ' its parameter declarations, such as "[@BusinessID] INT", and an empty string means
            ' the query takes no parameters.
            clsDBUpgrade.DeleteQuery("qryBaseBusinessResearchTab")
            clsDBUpgrade.AddQuery("qryBaseBusinessResearchTab", "[@BusinessID] INT", qryBaseBusinessResearchTab)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLink", "Improvments", cDBUpgrade.ColumnType.MEMO, -1, True)
            clsDBUpgrade.ChangeColumn("tblBusinessFileLink", "Improvments", cDBUpgrade.ColumnType.MEMO, -1, True)
            clsDBUpgrade.DeleteQuery("qryBasePersonDocumentTab")
            clsDBUpgrade.AddQuery("qryBasePersonDocumentTab", "[@PersonID] INT", qryBasePersonDocumentTab)
            clsDBUpgrade.DeleteQuery("qryReportPersonUnion")
            clsDBUpgrade.AddQuery("qryReportPersonUnion", "[@PersonID] INT, [@Primary] Bit", qryReportPersonUnion)
            ' This column is dropped and added back as TEXT 50 rather than changed in place. The
            ' same delete and add pattern is used for tblReportID.Name and the four Raw and
            ' Products columns below.
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkFRCensus", "Sex")
            clsDBUpgrade.AddColumn("tblPeopleFileLinkFRCensus", "Sex", cDBUpgrade.ColumnType.TEXT, 50, True)
            ' Renames a single document type row, picked by its fixed key of 32. Double quotes
            ' inside the VB string become quotes in the SQL text.
            clsDBUpgrade.SQLExecute("UPDATE tblDocumentType SET DocumentType=""FR1846Census"" WHERE DocumentTypeID=32")
            clsDBUpgrade.DeleteQuery("qryPeopleFileLinkFRCensusUpdate")
            clsDBUpgrade.AddQuery("qryPeopleFileLinkFRCensusUpdate", "", qryPeopleFileLinkFRCensusUpdate)
            clsDBUpgrade.ChangeColumn("tblDocuments", "File", cDBUpgrade.ColumnType.MEMO, -1, True)
            clsDBUpgrade.ChangeColumn("tblSource", "DigitalFile", cDBUpgrade.ColumnType.MEMO, -1, True)
            ' PhysicianID is changed to NUMBER in place, using the same -1 size argument as the
            ' MEMO changes.
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkUSCensus_C", "PhysicianID", cDBUpgrade.ColumnType.NUMBER, -1, True)
            clsDBUpgrade.ChangeColumn("tblDocuments", "Extra1", cDBUpgrade.ColumnType.MEMO, -1, True)
            clsDBUpgrade.ChangeColumn("tblDocuments", "Extra2", cDBUpgrade.ColumnType.MEMO, -1, True)
            clsDBUpgrade.ChangeColumn("tblDocuments", "OS", cDBUpgrade.ColumnType.MEMO, -1, True)
            clsDBUpgrade.DeleteColumn("tblReportID", "Name")
            clsDBUpgrade.AddColumn("tblReportID", "Name", cDBUpgrade.ColumnType.TEXT, 255, True)
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkCANCensus_A", "RawKind")
            clsDBUpgrade.AddColumn("tblPeopleFileLinkCANCensus_A", "RawKind", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkCANCensus_A", "RawQty")
            clsDBUpgrade.AddColumn("tblPeopleFileLinkCANCensus_A", "RawQty", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkCANCensus_A", "ProductsKind")
            clsDBUpgrade.AddColumn("tblPeopleFileLinkCANCensus_A", "ProductsKind", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.DeleteColumn("tblPeopleFileLinkCANCensus_A", "ProductsQty")
            clsDBUpgrade.AddColumn("tblPeopleFileLinkCANCensus_A", "ProductsQty", cDBUpgrade.ColumnType.TEXT, 50, True)
            clsDBUpgrade.DeleteQuery("qryBaseBusinessCensusTab")
            clsDBUpgrade.AddQuery("qryBaseBusinessCensusTab", "", qryBaseBusinessCensusTab)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkCensusSubst", "Day", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.ChangeColumn("tblPeopleFileLinkCensusSubst", "Year", cDBUpgrade.ColumnType.TEXT, 10, True)
            clsDBUpgrade.DeleteQuery("qryReportSubst")
            clsDBUpgrade.DeleteQuery("qryReportSources")
            clsDBUpgrade.DeleteQuery("qryReportPeople")
            ' Both the qryReportBusines and the qryReportBusiness spellings are deleted, but only
            ' qryReportBusiness is added back below.
            clsDBUpgrade.DeleteQuery("qryReportBusines")
            clsDBUpgrade.DeleteQuery("qryReportBusiness")
            ' The report queries are added only after the whole group has been deleted, so a query
            ' in the group never meets an existing one of the same name when it is added.
            clsDBUpgrade.AddQuery("qryReportSubst", "", qryReportSubst)
            clsDBUpgrade.AddQuery("qryReportSources", "", qryReportSources)
            clsDBUpgrade.AddQuery("qryReportPeople", "", qryReportPeople)
            clsDBUpgrade.AddQuery("qryReportBusiness", "", qryReportBusiness)
            clsDBUpgrade.DeleteQuery("qryReportImageAll")
            clsDBUpgrade.DeleteQuery("qryReportImageMapBusiness")
            clsDBUpgrade.DeleteQuery("qryReportImageMapPeople")
            clsDBUpgrade.AddQuery("qryReportImageAll", "", qryReportImageAll)
            clsDBUpgrade.AddQuery("qryReportImageMapBusiness", "", qryReportImageMapBusiness)
            clsDBUpgrade.AddQuery("qryReportImageMapPeople", "", qryReportImageMapPeople)
            clsDBUpgrade.DeleteQuery("qryReportBuildingAll")
            clsDBUpgrade.DeleteQuery("qryReportBuildingPeople")
            clsDBUpgrade.DeleteQuery("qryReportBuildingBusiness")
            clsDBUpgrade.DeleteQuery("qryReportBuildingNoLinks")
            clsDBUpgrade.AddQuery("qryReportBuildingAll", "", qryReportBuildingAll)
            clsDBUpgrade.AddQuery("qryReportBuildingPeople", "", qryReportBuildingPeople)
            clsDBUpgrade.AddQuery("qryReportBuildingBusiness", "", qryReportBuildingBusiness)
            clsDBUpgrade.AddQuery("qryReportBuildingNoLinks", "", qryReportBuildingNoLinks)
            clsDBUpgrade.DeleteQuery("qryReportResearchBusiness")
            clsDBUpgrade.DeleteQuery("qryReportResearchPeople")
            clsDBUpgrade.AddQuery("qryReportResearchBusiness", "", qryReportResearchBusiness)
            clsDBUpgrade.AddQuery("qryReportResearchPeople", "", qryReportResearchPeople)
            clsDBUpgrade.DeleteQuery("qryReportCensus")
            clsDBUpgrade.AddQuery("qryReportCensus", "", qryReportCensus)
            clsDBUpgrade.DeleteQuery("qryReportCensusFR")
            clsDBUpgrade.AddQuery("qryReportCensusFR", "[@DocumentTypeID] INT, [@DocumentID] INT", qryReportCensusFR)
            clsDBUpgrade.DeleteQuery("qryReportDocRest")
            clsDBUpgrade.DeleteQuery("qryReportDocRestBus")
            clsDBUpgrade.DeleteQuery("qryReportDocGeneric")
            clsDBUpgrade.DeleteQuery("qryReportDocGenericBus")
            clsDBUpgrade.AddQuery("qryReportDocRest", "[@DocumentTypeID] INT, [@DocumentID] INT", qryReportDocRest)
            clsDBUpgrade.AddQuery("qryReportDocRestBus", "", qryReportDocRestBus)
            clsDBUpgrade.AddQuery("qryReportDocGeneric", "[@DocumentID] INT", qryReportDocGeneric)
            clsDBUpgrade.AddQuery("qryReportDocGenericBus", "", qryReportDocGenericBus)
            clsDBUpgrade.DeleteQuery("qryReportSubstDirFarmBusiness")
            clsDBUpgrade.DeleteQuery("qryReportSubstDirFarmPeople")
            clsDBUpgrade.DeleteQuery("qryReportSubstDirPopBusiness")
            clsDBUpgrade.DeleteQuery("qryReportSubstDirPopPeople")
            clsDBUpgrade.DeleteQuery("qryReportSubstDirRel")
            clsDBUpgrade.DeleteQuery("qryReportSubstDirSch")
            clsDBUpgrade.DeleteQuery("qryReportSubstTax")
            clsDBUpgrade.DeleteQuery("qryReportSubstBus")
            clsDBUpgrade.DeleteQuery("qryReportSubstTithe")
            clsDBUpgrade.DeleteQuery("qryReportSubstVal")
            clsDBUpgrade.DeleteQuery("qryReportSubstVoting")
            clsDBUpgrade.AddQuery("qryReportSubstDirFarmBusiness", "[@DocumentID] INT", qryReportSubstDirFarmBusiness)
            clsDBUpgrade.AddQuery("qryReportSubstDirFarmPeople", "[@DocumentID] INT", qryReportSubstDirFarmPeople)
            clsDBUpgrade.AddQuery("qryReportSubstDirPopBusiness", "[@DocumentID] INT", qryReportSubstDirPopBusiness)
            clsDBUpgrade.AddQuery("qryReportSubstDirPopPeople", "[@DocumentID] INT", qryReportSubstDirPopPeople)
            clsDBUpgrade.AddQuery("qryReportSubstDirRel", "[@DocumentID] INT", qryReportSubstDirRel)
            clsDBUpgrade.AddQuery("qryReportSubstDirSch", "[@DocumentID] INT", qryReportSubstDirSch)
            clsDBUpgrade.AddQuery("qryReportSubstTax", "[@DocumentID] INT", qryReportSubstTax)
            clsDBUpgrade.AddQuery("qryReportSubstBus", "", qryReportSubstBus)
            clsDBUpgrade.AddQuery("qryReportSubstTithe", "[@DocumentID] INT", qryReportSubstTithe)
            clsDBUpgrade.AddQuery("qryReportSubstVal", "[@DocumentID] INT", qryReportSubstVal)
            clsDBUpgrade.AddQuery("qryReportSubstVoting", "[@DocumentID] INT", qryReportSubstVoting)
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1850Mort")
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1860Mort")
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1870Mort")
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1880Mort")
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1885Mort")
            clsDBUpgrade.AddQuery("qryReportCensusUS1850Mort", "[@DocumentID] INT", qryReportCensusUS1850Mort)
            clsDBUpgrade.AddQuery("qryReportCensusUS1860Mort", "[@DocumentID] INT", qryReportCensusUS1860Mort)
            clsDBUpgrade.AddQuery("qryReportCensusUS1870Mort", "[@DocumentID] INT", qryReportCensusUS1870Mort)
            clsDBUpgrade.AddQuery("qryReportCensusUS1880Mort", "[@DocumentID] INT", qryReportCensusUS1880Mort)
            clsDBUpgrade.AddQuery("qryReportCensusUS1885Mort", "[@DocumentID] INT", qryReportCensusUS1885Mort)
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1850AG")
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1880AG")
            clsDBUpgrade.AddQuery("qryReportCensusUS1850AG", "", qryReportCensusUS1850AG)
            clsDBUpgrade.AddQuery("qryReportCensusUS1880AG", "", qryReportCensusUS1880AG)
            clsDBUpgrade.DeleteQuery("qryReportCensusUS1880DDD")
            clsDBUpgrade.AddQuery("qryReportCensusUS1880DDD", "", qryReportCensusUS1880DDD)
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1851")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1861")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1871")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1881")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1891")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1901")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1906")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1911")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1921")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1935")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1945")
            clsDBUpgrade.DeleteQuery("qryReportCensusCAN1871MORT")
            clsDBUpgrade.AddQuery("qryReportCensusCAN1851", "[@DocumentID] INT", qryReportCensusCAN1851)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1861", "[@DocumentID] INT", qryReportCensusCAN1861)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1871", "[@DocumentID] INT", qryReportCensusCAN1871)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1881", "[@DocumentID] INT", qryReportCensusCAN1881)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1891", "[@DocumentID] INT", qryReportCensusCAN1891)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1901", "[@DocumentID] INT", qryReportCensusCAN1901)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1906", "[@DocumentID] INT", qryReportCensusCAN1906)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1911", "[@DocumentID] INT", qryReportCensusCAN1911)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1921", "[@DocumentID] INT", qryReportCensusCAN1921)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1935", "[@DocumentID] INT", qryReportCensusCAN1935)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1945", "[@DocumentID] INT", qryReportCensusCAN1945)
            clsDBUpgrade.AddQuery("qryReportCensusCAN1871MORT", "", qryReportCensusCAN1871MORT)
            clsDBUpgrade.DeleteQuery("qryReportCensusGER1819")
            clsDBUpgrade.DeleteQuery("qryReportCensusIR1901")
            clsDBUpgrade.DeleteQuery("qryReportCensusIR1911")
            clsDBUpgrade.AddQuery("qryReportCensusGER1819", "[@DocumentID] INT", qryReportCensusGER1819)
            clsDBUpgrade.AddQuery("qryReportCensusIR1901", "[@DocumentID] INT", qryReportCensusIR1901)
            clsDBUpgrade.AddQuery("qryReportCensusIR1911", "[@DocumentID] INT", qryReportCensusIR1911)
            clsDBUpgrade.DeleteQuery("qryReportCensusNRW")
            clsDBUpgrade.AddQuery("qryReportCensusNRW", "[@DocumentTypeID] INT, [@DocumentID] INT", qryReportCensusNRW)

        Catch ex As Exception
            ' The exception text goes to the log, and the error flag is raised so that
            ' StartUpgradingDB3 takes its error branch and discards the copy.
            ConversionLogMessage("Error while upgrading to version 2.1 format, step 2.1.0.", ex.Message, ELogPriority.Error)
            SetStatusFlag(ELogPriority.Error)
        End Try
    End Sub

End Class
