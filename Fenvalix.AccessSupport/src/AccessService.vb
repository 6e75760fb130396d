' Upgrades Fenvalix databases to the version 3 format at revision 3.48. It can convert a version 1
' .mdb file into a new .cdbt file, upgrade a version 3 file in place, or check access before a
' version 3 to 4 step. Progress travels as UpgradeStatusMessage objects on the DevExpress
' Messenger; this class both sends and listens to them, turning priorities into flags that
' ConvertFenvalixVer1DB reads after conversion. Most state is global: database names,
' gclsDAFenvalix, gclsDALegacy and the connections from CreateConnections, so each public method
' sets gstrFenvalixDBName before opening connections.
Imports DevExpress.Mvvm
Imports System.IO
Imports System.Security
Imports System.Windows
Public Class AccessService
    ''' <summary>
    ''' Supplies the legacy-database file picker and the exception dialog shown by CloseV3File.
    ''' </summary>
    Private _DialogService As Common.IFenvalixDialogService
    ''' <summary>
    ''' Created anew on each StartFenvalix1Upgrade run; it converts the file named in
    ''' gstrFenvalixDBNameToConvert into the new target path.
    ''' </summary>
    Friend WithEvents con As clsConversion
    ''' <summary>
    ''' Apart from the p-property setters, only ProcessMessage writes these three flags and it only
    ''' sets them to True, so they accumulate across messages and calls on the same instance.
    ''' </summary>
    Private ErrorFlag As Boolean = False
    Private WarningFlag As Boolean = False
    Private SuccessfulFlag As Boolean = False
    Private _v3FenvalixPath As String = ""
    ''' <summary>
    ''' Registering with Messenger.Default means this instance receives every UpgradeStatusMessage
    ''' sent through the default messenger, including the ones it sends itself.
    ''' </summary>
    Public Sub New(ByRef dialogSvc As Common.IFenvalixDialogService)
        _DialogService = dialogSvc

        Messenger.Default.Register(Of Common.UpgradeStatusMessage)(Me, AddressOf ProcessMessage)
        Messenger.Default.Register(Of Common.MediaErrorMessage)(Me, AddressOf MediaMessage)
    End Sub

    ''' <summary>
    ''' Reads and writes the global gCancelDBUpgrade rather than instance state, so every
    ''' AccessService instance sees the same value.
    ''' </summary>
    Public Property CancelDBUpgrade As Boolean
        Get
            Return gCancelDBUpgrade
        End Get
        Set(value As Boolean)
            gCancelDBUpgrade = value
        End Set
    End Property
    Public Property pErrorFlag As Boolean
        Get
            Return ErrorFlag
        End Get
        Set(value As Boolean)
            ErrorFlag = value
        End Set
    End Property
    Public Property pWarningFlag As Boolean
        Get
            Return WarningFlag
        End Get
        Set(value As Boolean)
            WarningFlag = value
        End Set
    End Property
    Public Property pSuccessfulFlag As Boolean
        Get
            Return SuccessfulFlag
        End Get
        Set(value As Boolean)
            SuccessfulFlag = value
        End Set
    End Property

    Public Property V3FenvalixPath As String
        Get
            Return _v3FenvalixPath
        End Get
        Set(value As String)
            _v3FenvalixPath = value
        End Set
    End Property

    ''' <summary>
    ''' Relays a media error as an Information-level log message. Because this instance is also
    ''' registered for UpgradeStatusMessage, the relayed message comes back through ProcessMessage
    ''' and raises SuccessfulFlag rather than the error flag.
    ''' </summary>
    Private Sub MediaMessage(origmsg As Common.MediaErrorMessage)
        Dim NewUpgradeMessage As New Common.UpgradeStatusMessage()
        NewUpgradeMessage.Action = Common.EConvMsgType.cvLog
        NewUpgradeMessage.Message = origmsg.ErrorMessage
        NewUpgradeMessage.TypeMessage = Common.ELogPriority.Information
        NewUpgradeMessage.ExceptionMsg = ""
        Messenger.Default.Send(NewUpgradeMessage)
    End Sub
    ''' <summary>
    ''' Both cvError and cvLog messages raise ErrorFlag or WarningFlag according to their priority,
    ''' but only a cvLog with Information priority raises SuccessfulFlag; other actions such as
    ''' cvBeginConversion and cvEndConversion change no flag.
    ''' </summary>
    Private Sub ProcessMessage(msg As Common.UpgradeStatusMessage)

        Select Case msg.Action
            Case Common.EConvMsgType.cvError
                Select Case msg.TypeMessage
                    Case Common.ELogPriority.Warning
                        WarningFlag = True
                    Case Common.ELogPriority.Error
                        ErrorFlag = True
                End Select
            Case Common.EConvMsgType.cvLog
                Select Case msg.TypeMessage
                    Case Common.ELogPriority.Error
                        ErrorFlag = True
                    Case Common.ELogPriority.Warning
                        WarningFlag = True
                    Case Common.ELogPriority.Information
                        SuccessfulFlag = True
                End Select

        End Select
    End Sub
    ''' <summary>
    ''' Returns True only when a legacy .fdb database has been located, is named in gstrLegacyDBName
    ''' and passes CheckLegacyVersion. A stored path that exists is used as is; otherwise the user
    ''' is asked to locate the file, and a file picked there is written back with
    ''' SetLegacyDatabasePathName. Cancelling either the message box or the picker returns False.
    ''' </summary>
    Private Function FindAndCheckLegacyDatabase() As Boolean
        If gclsDAFenvalix.Connection.State = ConnectionState.Closed Then
            gclsDAFenvalix.ConnectionOpen(gclsDAFenvalix(gstrFenvalixDBName))
        End If
        Dim strLegacyDBPath As String
        Dim blnOpenForDBFile As Boolean

        strLegacyDBPath = GetLegacyDatabasePath()
        Dim blnLegacyFileSelected = False
        If strLegacyDBPath IsNot Nothing AndAlso IO.File.Exists(strLegacyDBPath) Then
            gstrLegacyDBName = strLegacyDBPath
        Else
            ' The stored name, if any, is handed to the picker as a hint.
            Dim strLegacyDBName As String = GetLegacyDatabaseName()
            Dim MissingDbForm = MessageBox.Show("You have selected a file associated with Fenvalix 2, which used two database files.  The second file was not at the location specified in the first file.  Please locate the associated database with the .fdb extension so Fenvalix can use it when upgrading the database.",
                                                    "Legacy Database Missing", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation, MessageBoxResult.Cancel)
            If MissingDbForm = MessageBoxResult.Cancel Then
                Return False
            Else

                ' Within this branch the stored path is either empty or names a missing file, so
                ' blnOpenForDBFile ends up True exactly when a path was stored and a legacy name
                ' is known; a stored path "D:\old\x.fdb" that no longer exists plus a stored name
                ' gives True, while no stored path gives False.
                If String.IsNullOrEmpty(strLegacyDBPath) Then
                    blnOpenForDBFile = False
                ElseIf Not System.IO.File.Exists(strLegacyDBPath) Then
                    If Not String.IsNullOrEmpty(strLegacyDBName) Then
                        blnOpenForDBFile = True
                    Else
                        blnOpenForDBFile = False
                    End If
                End If

                ' The dialog starts in the folder of the Fenvalix database.
                gstrLegacyDBName = _DialogService.GetLegacyDBPath(Path.GetDirectoryName(gstrFenvalixDBName), blnOpenForDBFile, strLegacyDBName)
                If String.IsNullOrEmpty(gstrLegacyDBName) Then
                    'user cancelled
                    Return False
                Else
                    blnLegacyFileSelected = True
                End If
            End If
        End If
        ' Only a path picked in the dialog is persisted; a stored path that already existed is not
        ' rewritten.
        If blnLegacyFileSelected Then
            SetLegacyDatabasePathName(gstrLegacyDBName)
            blnLegacyFileSelected = False
        End If

        ' On a failed version check the legacy data-access object is dropped, so UpgradeToV3
        ' creates a fresh one on a later attempt.
        If Not CheckLegacyVersion(gstrLegacyDBName) Then
            MsgBox("Legacy database you are trying to use should be Version 6.0 (or higher). Please upgrade your database first using Legacy.")
            gclsDALegacy = Nothing
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Brings the open version 3 database to revision v348. The version from SystemDBInfoGet is
    ''' parsed and compared with the goal: lower runs cDB3Upgrade from that version, higher is
    ''' refused, equal counts as success. On success the stored version becomes "3.48" with today's
    ''' date, so a database already at v348 is still re-stamped with the current date. Failures send
    ''' a message and return False.
    ''' </summary>
    Public Function DBUpgrade() As Boolean


        Dim strDeployDBVer As String = ""
        Dim strDailyUpdate As String = ""
        SystemDBInfoGet(strDeployDBVer, strDailyUpdate)
        Dim upgradeReturn As eFenvalixVersion = ClzVersionParser(strDeployDBVer)
        Dim DbLevelGoal = eFenvalixVersion.v348
        Dim upgradeSuccessful As Boolean = False
        If upgradeReturn < DbLevelGoal Then
            ' Any exception inside the upgrade becomes a cvError message carrying the exception
            ' text, so callers only see False.
            Try
                Dim dbUp3 As New cDB3Upgrade
                upgradeSuccessful = dbUp3.StartUpgradingDB3(gclsDAFenvalix.Connection, upgradeReturn)
            Catch ex As Exception
                Dim UpgradeError = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvError, .Message = "An error occurred during the version 3 portion of the upgrade process.", .ExceptionMsg = ex.Message}
                Messenger.Default.Send(Of Common.UpgradeStatusMessage)(UpgradeError)
                Return False
            End Try
        ElseIf upgradeReturn > DbLevelGoal Then 'downgrade not supported, 3.35 or earlier might not work with this version of database
            Dim UpgradeError = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvError, .Message = "Database cannot be updated.  From a newer software release.", .ExceptionMsg = ""}
            Messenger.Default.Send(Of Common.UpgradeStatusMessage)(UpgradeError)
            Return False
        Else ' already at the latest rev of the DB
            upgradeSuccessful = True
        End If
        If upgradeSuccessful Then
            SystemDBInfoSet("3.48", Now.Date.ToString)
            Return True
        Else
            Dim UpgradeError = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvLog, .Message = "Version 3 database could not be updated to latest version.", .ExceptionMsg = ""}
            Messenger.Default.Send(Of Common.UpgradeStatusMessage)(UpgradeError)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Upgrades the version 3 file at v3FilePath in place. It points gstrFenvalixDBName at the
    ''' file, opens connections and announces cvBeginConversion with message "3". Files whose parsed
    ''' version is below 4 also need their legacy database, found, checked and opened on
    ''' gclsDALegacy before DBUpgrade runs. Each path returning False sends cvEndConversion; on
    ''' success the connections are closed and the path is written back into v3FilePath.
    ''' </summary>
    Public Function UpgradeToV3(ByRef v3FilePath As String) As Boolean
        gstrFenvalixDBName = v3FilePath

        User_App_Data_Path = Common.SystemInfo.FenvalixProgDataPath(True)
        CreateConnections(False)
        Dim strFenvalixVersion As String = ""
        Dim strLastUpdate As String = ""
        ' The version read here only decides whether the legacy database is needed; DBUpgrade
        ' reads it again for itself.
        SystemDBInfoGet(strFenvalixVersion, strLastUpdate)
        Dim FenvalixVersion As eFenvalixVersion = ClzVersionParser(strFenvalixVersion)
        Common.LogUtil.Log($"In UpgradeToV3   Version {FenvalixVersion}", Common.ELogPriority.Information)
        Dim UpgradeMsg = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvBeginConversion, .Message = "3", .ExceptionMsg = ""}
        Messenger.Default.Send(Of Common.UpgradeStatusMessage)(UpgradeMsg)
        If FenvalixVersion < 4 Then ' get legacy database path and open it
            If Not FindAndCheckLegacyDatabase() Then
                ' The legacy globals are reset and connections closed before reporting, so nothing
                ' from the failed lookup stays open.
                gblnIsLegacyInUse = False
                gstrLegacyDBName = ""
                CloseConnections()
                Dim ConvInfo = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvLog, .Message = "Legacy Database was not found.", .ExceptionMsg = "", .Display = True}
                Messenger.Default.Send(Of Common.UpgradeStatusMessage)(ConvInfo)
                Dim ConvCancel = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvEndConversion, .Message = "", .ExceptionMsg = ""}
                Messenger.Default.Send(Of Common.UpgradeStatusMessage)(ConvCancel)
                Return False
            Else
                ' An existing legacy data-access object is reused; one is created only when none
                ' exists.
                If gclsDALegacy Is Nothing Then
                    gclsDALegacy = New COLEDBDataAccess
                End If
                gclsDALegacy.ConnectionOpen(gclsDAFenvalix(gstrLegacyDBName))
                ' GetUseLegacy runs only after the legacy connection has been opened.
                gblnIsLegacyInUse = GetUseLegacy()
            End If
        Else
            gblnIsLegacyInUse = False
        End If

        If Not DBUpgrade() Then
            ' The Nothing and State checks let this run whether or not a legacy connection was
            ' opened above.
            If gclsDALegacy IsNot Nothing AndAlso gclsDALegacy.Connection.State <> ConnectionState.Closed Then
                gclsDALegacy.ConnectionClose()
            End If
            Dim ConvCancel = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvEndConversion, .Message = "", .ExceptionMsg = ""}
            Messenger.Default.Send(Of Common.UpgradeStatusMessage)(ConvCancel)
            Return False
        Else
            v3FilePath = gstrFenvalixDBName
            If gclsDALegacy IsNot Nothing AndAlso gclsDALegacy.Connection.State <> ConnectionState.Closed Then
                gclsDALegacy.ConnectionClose()
            End If
            ' Clearing the legacy globals leaves no legacy state behind for the next upgrade.
            gblnIsLegacyInUse = False
            gclsDALegacy = Nothing
            CloseConnections()
            Dim ConvInfo = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvLog, .Message = "Version 3 database is the latest revision.", .ExceptionMsg = "", .Display = True}
            Messenger.Default.Send(Of Common.UpgradeStatusMessage)(ConvInfo)
            Common.LogUtil.Log("UpgradeToV3 Completed.", Common.ELogPriority.Information)
            Return True

        End If

    End Function
    ''' <summary>
    ''' Derives the .cdbt target from gstrFenvalixDBNameToConvert, deletes any existing target,
    ''' creates the clsConversion, copies the Fenvalix3.dbm template from the application folder
    ''' onto the target and returns what con.Start returns. Any exception becomes a cvError message
    ''' naming the type and method where it was thrown, and yields False.
    ''' </summary>
    Private Function StartFenvalix1Upgrade() As Boolean

        User_App_Data_Path = Fenvalix.Common.SystemInfo.FenvalixProgDataPath(True)
        Common.LogUtil.Log($"StartFenvalixUpgrade with AppDataPath  {User_App_Data_Path}", Common.ELogPriority.Information)

        Try
            ' Case-insensitive and replaces every occurrence, not just the extension:
            ' "C:\Data\Family.MDB" becomes "C:\Data\Family.cdbt". If the name has no ".mdb",
            ' ".cdbt" is appended so the target never equals the source path.
            gstrFenvalixDBName = Replace(gstrFenvalixDBNameToConvert, ".mdb", ".cdbt", 1, -1, CompareMethod.Text)
            If gstrFenvalixDBName = gstrFenvalixDBNameToConvert Then gstrFenvalixDBName &= ".cdbt"
            ' A target left from an earlier run is removed before the new conversion is set up.
            If File.Exists(gstrFenvalixDBName) Then
                File.Delete(gstrFenvalixDBName)
            End If

            con = New clsConversion(gstrFenvalixDBNameToConvert, gstrFenvalixDBName)
            ' Overwrite is True, so the target always starts as a fresh copy of the template.
            File.Copy(Common.SystemInfo.ApplicationFolder + "\Fenvalix3.dbm", gstrFenvalixDBName, True)
            ' The legacy name is cleared here; ConvertFenvalixVer1DB later stores this empty name
            ' as the legacy path.
            gstrLegacyDBName = ""


            ' Flags raised by messages during Start are checked by ConvertFenvalixVer1DB after it
            ' returns.
            If con.Start = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Dim UpgradeError = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvError, .Message = "Unable to start file conversion in: " & ex.TargetSite.ReflectedType.Name & "." & ex.TargetSite.Name, .ExceptionMsg = ex.Message}
            Messenger.Default.Send(Of Common.UpgradeStatusMessage)(UpgradeError)

            Return False

        End Try

    End Function
    ' convert fenvalix 1 to 3 
    Public Function ConvertFenvalixVer1DB(dbPath As String, ByRef v3DbPath As String) As Boolean
        ' Converts the version 1 file at dbPath and returns the new .cdbt path through v3DbPath,
        ' which stays empty if the conversion cannot start. After StartFenvalix1Upgrade the new
        ' file is initialized with cDB3Upgrade, then the flags raised during the run decide the
        ' outcome: errors and warnings each offer to open Conversion.txt and to continue or abort,
        ' and aborting deletes the target and returns False.
        Dim blnConversionSuccessful = False
        Common.LogUtil.Log("ConvertFenvalixVer1DB:   Start", Common.ELogPriority.Information)
        Dim blnUseLegacy As Boolean = False
        ' StartFenvalix1Upgrade reads these globals to find the source file and to clear the
        ' legacy name.
        gstrFenvalixDBNameToConvert = dbPath
        gstrLegacyDBName = ""
        v3DbPath = ""

        If StartFenvalix1Upgrade() Then
            ' successfully upgraded to fenvalix v3
            blnConversionSuccessful = True
        Else
            CloseConnections()

            blnConversionSuccessful = False

            ' The extension check deletes only a ".cdbt" target; the target is never the source
            ' file.
            If Path.GetExtension(gstrFenvalixDBName).ToLower = ".cdbt" And IO.File.Exists(gstrFenvalixDBName) Then
                ' Forcing a collection and waiting for finalizers lets objects that still hold the
                ' target file release it before the delete.
                GC.Collect()
                GC.WaitForPendingFinalizers()
                IO.File.Delete(gstrFenvalixDBName)
            End If
            Return blnConversionSuccessful
        End If

        ' Connections are opened on the new target so cDB3Upgrade can initialize it, then closed
        ' again before any dialog is shown.
        CreateConnections(False)
        v3DbPath = gstrFenvalixDBName
        Dim udb3 As New cDB3Upgrade
        udb3.InitializeDB(gclsDAFenvalix.Connection)
        udb3.StartInitializationDB()

        CloseConnections()

        ' Only one branch runs, with errors checked first, so when both errors and warnings were
        ' raised only the error prompts appear. If no flag is set, the connections stay closed and
        ' the method goes on to return True.
        If pErrorFlag Then 'errors occurred with conversion
            ' An empty target name returns False without showing any prompt.
            If gstrFenvalixDBName = "" Then
                blnConversionSuccessful = False
                Return False
            End If
            If MessageBox.Show("Your old FENVALIX database was upgraded with errors." & Environment.NewLine() & "Do you want to view the upgrade log?", "FENVALIX Database Conversion", MessageBoxButton.YesNo, MessageBoxImage.Error) = MessageBoxResult.Yes Then
                ' The log opens with whatever program the shell associates with .txt files.
                Process.Start(User_App_Data_Path & "\Conversion.txt")
            End If
            If MessageBox.Show("Continue the database conversion (ignoring errors)?" & Environment.NewLine() & "(Recommended answer: No, and consult with support@vendor.example)", "FENVALIX Database Conversion", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                'user wants to continue with the correct information
                Dim UpgradeStatus = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvLog, .Message = "User decided to ignore errors from ver 1.23 conversion and continue the upgrade process.", .TypeMessage = Common.ELogPriority.Information, .Display = True}
                Messenger.Default.Send(Of Common.UpgradeStatusMessage)(UpgradeStatus)
            Else
                Dim UpgradeStatus = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvLog, .Message = "Database upgrade aborted by user due to errors", .TypeMessage = Common.ELogPriority.Information, .Display = True}
                Messenger.Default.Send(Of Common.UpgradeStatusMessage)(UpgradeStatus)
                blnConversionSuccessful = False
                ' The same cleanup as when the conversion fails to start, so an aborted run leaves
                ' no .cdbt file behind.
                If Path.GetExtension(gstrFenvalixDBName).ToLower = ".cdbt" And IO.File.Exists(gstrFenvalixDBName) Then
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    IO.File.Delete(gstrFenvalixDBName)
                End If
                Return False
            End If
            CreateConnections(False)
        ElseIf pWarningFlag Then
            If gstrFenvalixDBName = "" Then
                blnConversionSuccessful = False
                Return False
            End If
            If MessageBox.Show("Your old FENVALIX database was upgraded with warnings." & Environment.NewLine() & "Do you want to view the upgrade log?", "FENVALIX Database Conversion", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                Process.Start(User_App_Data_Path & "\Conversion.txt")
            End If
            If MessageBox.Show("Continue the database conversion (ignoring warnings)?", "FENVALIX Database Conversion", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                'user wants to continue with the correct information
                Dim UpgradeStatus = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvLog, .Message = "User decided to ignore warnings from ver 1.23 conversion and continue the upgrade process.", .TypeMessage = Common.ELogPriority.Information, .Display = True}
                Messenger.Default.Send(Of Common.UpgradeStatusMessage)(UpgradeStatus)
            Else
                Dim UpgradeStatus = New Common.UpgradeStatusMessage With {.Action = Common.EConvMsgType.cvLog, .Message = "Database upgrade aborted by user due to warnings.", .TypeMessage = Common.ELogPriority.Information, .Display = True}
                Messenger.Default.Send(Of Common.UpgradeStatusMessage)(UpgradeStatus)
                blnConversionSuccessful = False
                If Path.GetExtension(gstrFenvalixDBName).ToLower = ".cdbt" And IO.File.Exists(gstrFenvalixDBName) Then
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    IO.File.Delete(gstrFenvalixDBName)
                End If
                Return False
            End If
            CreateConnections(False)
        ElseIf pSuccessfulFlag Then
            CreateConnections(False)
        End If


        ' gstrLegacyDBName was emptied by StartFenvalix1Upgrade and blnUseLegacy is never changed
        ' from False, so this records no legacy database and legacy use switched off.
        SetLegacyDatabasePathName(gstrLegacyDBName)
        SetUseLegacy(blnUseLegacy)
        gblnIsLegacyInUse = blnUseLegacy
        blnConversionSuccessful = True
        Return blnConversionSuccessful

    End Function
    ''' <summary>
    ''' Prepares a version 3 file for the step to version 4. The file must exist, and a file under
    ''' Program Files or Temporary Internet Files must grant the current user write rights or grant
    ''' read to Authenticated Users or Users. On success gstrFenvalixDBName names the file and
    ''' connections are open; the ByRef path is left unchanged.
    ''' </summary>
    Public Function SetupV3to4Upgrade(ByRef FenvalixDBPath As String) As Boolean

        If String.IsNullOrEmpty(FenvalixDBPath) OrElse Not IO.File.Exists(FenvalixDBPath) Then
            MessageBox.Show($"The version 3 Fenvalix file could not be found ({FenvalixDBPath})", "Fenvalix Database Upgrade Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        Else
            gstrFenvalixDBName = FenvalixDBPath
            CloseConnections()
            Dim fSecurity As System.Security.AccessControl.FileSecurity
            Dim bRightsOK As Boolean = False
            Dim strUserName As String = Environment.UserDomainName & "\" & Environment.UserName
            Dim bHasUsers As Boolean = False
            Dim bHasAuthUsersRead As Boolean = False
            ' The test is a case-insensitive substring match, so "C:\Program Files
            ' (x86)\App\data.cdbt" is checked while "D:\Data\family.cdbt" skips the access-rule
            ' check entirely.
            If gstrFenvalixDBName.ToLower.Contains("\program files") Or gstrFenvalixDBName.ToLower.Contains("\temporary internet") Then
                fSecurity = IO.File.GetAccessControl(gstrFenvalixDBName)
                Dim strSid As String = New System.Security.Principal.NTAccount(strUserName).Translate(GetType(System.Security.Principal.SecurityIdentifier)).ToString()
                ' Both explicit and inherited rules are requested with NTAccount identities, so
                ' each IdentityReference value is compared as text against the names below.
                For Each f As System.Security.AccessControl.FileSystemAccessRule In _
                        fSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.NTAccount))
                    ' For the user's own account, Write, Modify or FullControl counts; each mask
                    ' is compared whole, so a rule must carry every bit of one of them. No branch
                    ' looks at Deny rules, so only Allow rules can grant access.
                    If f.IdentityReference.Value.ToString = strUserName Then
                        If f.AccessControlType = AccessControl.AccessControlType.Allow Then
                            If (f.FileSystemRights And AccessControl.FileSystemRights.FullControl) = AccessControl.FileSystemRights.FullControl _
                            Or (f.FileSystemRights And AccessControl.FileSystemRights.Modify) = AccessControl.FileSystemRights.Modify _
                            Or (f.FileSystemRights And AccessControl.FileSystemRights.Write) = AccessControl.FileSystemRights.Write Then
                                bRightsOK = True
                            End If
                        End If
                    ElseIf f.IdentityReference.Value.ToString = strSid Then
                        If f.AccessControlType = AccessControl.AccessControlType.Allow Then
                            If (f.FileSystemRights And AccessControl.FileSystemRights.FullControl) = AccessControl.FileSystemRights.FullControl _
                            Or (f.FileSystemRights And AccessControl.FileSystemRights.Read) = AccessControl.FileSystemRights.Read Then
                                bRightsOK = True
                            End If
                        End If
                    ElseIf f.IdentityReference.Value.ToString = "NT AUTHORITY\Authenticated Users" Then
                        If f.AccessControlType = AccessControl.AccessControlType.Allow Then
                            If (f.FileSystemRights And AccessControl.FileSystemRights.FullControl) = AccessControl.FileSystemRights.FullControl _
                              Or (f.FileSystemRights And AccessControl.FileSystemRights.Read) = AccessControl.FileSystemRights.Read Then
                                bHasAuthUsersRead = True
                            End If
                        End If

                    ElseIf f.IdentityReference.Value.ToString = "BUILTIN\Users" Then
                        If f.AccessControlType = AccessControl.AccessControlType.Allow Then
                            If (f.FileSystemRights And AccessControl.FileSystemRights.FullControl) = AccessControl.FileSystemRights.FullControl _
                               Or (f.FileSystemRights And AccessControl.FileSystemRights.Read) = AccessControl.FileSystemRights.Read Then
                                bHasUsers = True
                            End If
                        End If
                    End If
                Next
                ' Any one of the three grants is enough, so read access through the Users or
                ' Authenticated Users group passes even without write rights.
                If Not (bRightsOK Or bHasAuthUsersRead Or bHasUsers) Then
                    System.Windows.MessageBox.Show(String.Format("You do not have sufficient rights to work with this database." & vbNewLine & "Select a database within your My Documents area."), "Read Only Access", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return False
                End If
            End If
            CreateConnections(False)
            Return True
        End If

    End Function
    ''' <summary>
    ''' Closes the connections, reporting any exception through the dialog service instead of
    ''' letting it reach the caller.
    ''' </summary>
    Public Sub CloseV3File()
        Try
            CloseConnections()
        Catch ex As Exception
            _DialogService.ShowExceptionMessage("An error occurred while closing the version 3 files.", "Contact Fenvalix Support for assistance", ex.Message, True)
        End Try
    End Sub
End Class
