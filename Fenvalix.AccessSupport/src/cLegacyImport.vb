' Reads a genealogy database held in an Access/Jet file through the Jet OLE DB provider and loads
' its people and sources into a DataSet. It also offers helpers that look up, add or allocate
' records in the same file. Open must run first: it opens the connection, reads the tblHR settings
' table into mLegacyHROptions and derives the version fields, media folders and option flags that
' most other methods branch on. FillDTMgrDataSet then builds the tblPeople and tblSource tables,
' repairing media rows before the read and merging marriage data into tblPeople after it. The
' lookup and insert helpers all work on conMain, and the insert helpers read the new key back with
' LegacyIdentityGet.
Imports System.Data.OleDb

Imports Fenvalix
Imports Fenvalix.Common

Public Class cLegacyImport
    ''' <summary>
    ''' FillDTMgrDataSet raises PeopleStart with 100, PeopleRowConverted with 50 and PeopleEnd with
    ''' 0 as its progress points; the Sources events are declared with the same shape.
    ''' </summary>
    Public Event PeopleStart(ByVal strMessage As String, ByVal PeopleAmount As Integer)
    Public Event PeopleRowConverted(ByVal RowIndex As Integer)
    Public Event PeopleEnd(ByVal PeopleAmount As Integer)

    Public Event SourcesStart(ByVal strMessage As String, ByVal PeopleAmount As Integer)
    Public Event SourcesRowConverted(ByVal RowIndex As Integer)
    Public Event SourcesEnd(ByVal PeopleAmount As Integer)

    ''' <summary>
    ''' Raised by WriteToLog, so a listener receives the same entries that are written to the log
    ''' file.
    ''' </summary>
    Public Event LogMessage(ByVal message As String, ByVal TypeMessage As ELogPriority)

    ''' <summary>
    ''' Replaced wholesale by FillDTMgrDataSet, whereas AddTblLRtoDS adds a table to whatever
    ''' DataSet is present and creates one only when none exists.
    ''' </summary>
    Private dsDataSet As DataSet
    Private strFilePath As String

    Private Const MODULE_NAME As String = "CLegacyDataAccess."
    ''' <summary>
    ''' The one connection that every query here uses. ConnectionOpen also hands it to mDALegacy, so
    ''' the max-ID and identity queries run on it too.
    ''' </summary>
    Private conMain As OleDbConnection = New OleDbConnection
    Friend mcomCommand As OleDbCommand = New OleDbCommand

    Private mDALegacy As COLEDBDataAccess = New COLEDBDataAccess

    Private mSyncFileID As Integer = -1
    Private mDBVersion As String = ""
    ''' <summary>
    ''' mDBMajorVersion and mDBMinorVersion are set only through the DBVersion setter, from the
    ''' first and second characters of mDBVersion.
    ''' </summary>
    Private mDBMajorVersion As Integer = 0
    Private mDBMinorVersion As String = ""
    Private mSrcRefresh As Integer = 0
    Private mcblDict As CBLDictionary = New CBLDictionary
    Private mcblDoc As CBLDoc = New CBLDoc
    Private mtransPersIDtoIDIR As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
    Private mtransPersIDtoID As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Holds every Item/Setting pair from tblHR and is filled by Open. Open's flag logic and
    ''' GetSortLocation read their keys from it.
    ''' </summary>
    Private mLegacyHROptions As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private mLegacyUser7Options As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Set to True by the helpers that catch or log a database failure; nothing in this class sets
    ''' it back to False.
    ''' </summary>
    Private mbExportError As Boolean = False
    ''' <summary>
    ''' ConnectionOpen resets this to False. While it is True, AddSourceType and AddEventType log
    ''' each type name they insert.
    ''' </summary>
    Private mbDocumentExportInProgress As Boolean = False
    ''' <summary>
    ''' Comes from the tblHR key "[fs122]" and is the base folder for the "[Default Media Folder]"
    ''' token in RemoveMyDocsToken and AddMyDocsToken.
    ''' </summary>
    Private mDefaultMediaFolder As String = ""
    Private mbLegacyUseBaptism As Boolean = False
    ''' <summary>
    ''' Set from the tblHR key "UseDelIR". When True, GetNextIDIR hands out an ID from the
    ''' deleted-ID table tblXI before it falls back to the maximum plus one.
    ''' </summary>
    Private mbLegacyReuseRIN As Boolean = False
    Private mMyDocsFolder As String = ""
    ''' <summary>
    ''' Folder name joined to the My Documents path for GetDefaultMediaFolder and for the
    ''' "[MyDocsLFTPath]" token. Open replaces this default with one of two names, chosen by the
    ''' data file's folder.
    ''' </summary>
    Private mLFTFolder As String = "Legacy Family Tree Beta 8"

    ''' <summary>
    ''' Log file used by the OutputToLog calls in the lookup and insert helpers. WriteToLog writes
    ''' to "Transfer.txt" instead.
    ''' </summary>
    Private logfilename As String = "Export.txt"
    Private mAdvancedImport As Integer = 0
    Private mAdvancedExport As Integer = 0
    Private bSourceMatchWarningDone As Boolean = False
    Private mExtFileType As modOpenDatabase.eFileInterfaceType

    Public Property FilePath() As String
        Get
            Return strFilePath
        End Get
        Set(ByVal value As String)
            strFilePath = value
        End Set
    End Property

    Public Property Connection() As OleDbConnection
        Get
            Return conMain
        End Get
        Set(ByVal value As OleDbConnection)
            conMain = value
        End Set
    End Property
    Public Property DataSet() As DataSet
        Get
            Return dsDataSet
        End Get
        Set(ByVal value As DataSet)
            dsDataSet = value
        End Set
    End Property

    ''' <summary>
    ''' The first character is read as the major version and the second as the minor. For example,
    ''' "7n" gives major 7 and minor "n". A value shorter than two characters gives major 0 or
    ''' minor "" for the missing part.
    ''' </summary>
    Public Property DBVersion() As String
        Get
            Return mDBVersion
        End Get
        Set(ByVal value As String)
            mDBVersion = value
            ' A first character that is not a digit also leaves mDBMajorVersion at 0, because
            ' TryParse stores 0 when parsing fails.
            Integer.TryParse(Left(mDBVersion, 1), mDBMajorVersion)
            mDBMinorVersion = Mid(mDBVersion, 2, 1)
        End Set
    End Property

    Public Property ExtFileType() As modOpenDatabase.eFileInterfaceType
        Get
            Return mExtFileType
        End Get
        Set(ByVal value As modOpenDatabase.eFileInterfaceType)
            mExtFileType = value
        End Set
    End Property

    ''' <summary>
    ''' Event labels indexed by position, with positions 0 and 1 empty. AltLegacyEventNames has an
    ''' "Alt." label only at positions whose event has an alternate form, and "" elsewhere. Both
    ''' arrays must stay the same length so that one position means the same event in each.
    ''' </summary>
    Public LegacyEventNames() As String = New String() _
        {"", _
            "", _
            "Birth", _
            "Marriage", _
            "Death", _
            "Funeral", _
            "Burial", _
            "Occupation", _
            "Religion", _
            "Residence", _
            "Immigration", _
            "Naturalization", _
            "Citizenship", _
            "Census", _
            "Deed", _
            "Physcial Description", _
            "Soc. Sec. Number", _
            "School", _
            "Land", _
            "Baptism", _
            "Christening"}

    Public AltLegacyEventNames() As String = New String() _
        {"", _
            "", _
            "Alt. Birth", _
            "Alt. Marriage", _
            "Alt. Death", _
            "", _
            "Alt. Burial", _
            "", _
            "", _
            "", _
            "", _
            "", _
            "", _
            "", _
            "", _
            "", _
            "", _
            "", _
            "", _
            "Alt. Baptism", _
            "Alt.Christening"}

    ''' <summary>
    ''' IDERTYPE_INDIV_EVENTS (30) also serves as the character limit for source type names in
    ''' GetSourceTypeIndex and AddSourceType.
    ''' </summary>
    Public Const IDERTYPE_BIRTH As Integer = 1
    Public Const IDERTYPE_BAPTISM As Integer = 2
    Public Const IDERTYPE_DEATH As Integer = 3
    Public Const IDERTYPE_BURIAL As Integer = 4
    Public Const IDERTYPE_MARRIAGE As Integer = 20
    Public Const IDERTYPE_MARR_WITNESS As Integer = 21
    Public Const IDERTYPE_INDIV_EVENTS As Integer = 30

    Public Const IDTYPE_INDIV As Integer = 0
    Public Const IDTYPE_MARRIAGE As Integer = 20

#Region "Connection"
    ''' <summary>
    ''' Opens the data file and loads its settings. A missing file shows an error box, clears
    ''' FilePath and returns False without touching the connection. Otherwise ConnectionOpen runs,
    ''' and on success tblHR is read. The version, source refresh value, baptism flag, default media
    ''' folder, ID reuse flag and My Documents subfolder are then derived from tblHR and from the
    ''' file's location. Returns the result of ConnectionOpen.
    ''' </summary>
    Public Function Open(ByVal filepath As String) As Boolean
        Dim bRet As Boolean = False

        ' ExtFileType is set before the existence check, so it changes even when the file turns
        ' out to be missing.
        mExtFileType = modOpenDatabase.eFileInterfaceType.Legacy
        If Not IO.File.Exists(filepath) Then
            System.Windows.MessageBox.Show(String.Format("{0}{1}Does not exist.", filepath, vbCrLf), "Data File Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            strFilePath = ""
            Return False
        End If

        strFilePath = filepath
        bRet = ConnectionOpen(ConnectionString(filepath))

        If bRet Then
            ' Clearing first lets Open be called again without keeping settings from an earlier
            ' file. Dictionary.Add throws if tblHR holds the same Item value twice.
            mLegacyHROptions.Clear()

            Dim comGet As OleDbCommand = conMain.CreateCommand()
            Dim dr As OleDbDataReader
            comGet.CommandText = "SELECT * FROM tblHR"
            dr = comGet.ExecuteReader()
            While dr.Read()
                mLegacyHROptions.Add(dr.Item("Item"), dr.Item("Setting"))
            End While
            dr.Close()
            If mLegacyHROptions.ContainsKey("Version") Then
                ' Assigning through the DBVersion property rather than the field also updates
                ' mDBMajorVersion and mDBMinorVersion, which the branch below and the media
                ' helpers test.
                DBVersion = mLegacyHROptions("Version")
            End If

            If mLegacyHROptions.ContainsKey("SrcRefresh") Then
                Integer.TryParse(mLegacyHROptions("SrcRefresh"), mSrcRefresh)
            End If

            If mDBMajorVersion < 8 Then
                Try
                    ' Determine whether Legacy is set to use "Christening" as default
                    Dim userVersion As String = ""
                    Dim settingVersion As String = ""
                    Dim appdatapath As String = MCommon.User_App_Data_Path
                    Dim index As Integer = 0
                    Dim usrfiledir As String = ""

                    If appdatapath.Contains(":\Users\") Then
                        index = appdatapath.IndexOf("\Roaming\")
                        appdatapath = appdatapath.Substring(0, index)
                        appdatapath += "\Local\VirtualStore\Program Files"
                        userVersion = " (x86)\Legacy\"
                        settingVersion = "\Legacy\"
                        usrfiledir = appdatapath + userVersion
                        If System.IO.Directory.Exists(usrfiledir) Then
                            usrfiledir += "Legacy.usr"
                        Else
                            ' When neither folder exists, usrfiledir is left as a folder path with
                            ' no file name, so the File.Exists test below fails and the flag stays
                            ' False.
                            usrfiledir = appdatapath + settingVersion
                            If System.IO.Directory.Exists(usrfiledir) Then
                                usrfiledir += "Legacy.usr"
                            End If
                        End If
                    Else
                        ' Windows XP
                        appdatapath = "C:\Program Files\Legacy\"
                        ' On other profile layouts, two fixed folders are tried in turn. When
                        ' neither exists, usrfiledir stays empty.
                        If System.IO.Directory.Exists(appdatapath) Then
                            usrfiledir = appdatapath + "Legacy.usr"
                        Else
                            appdatapath = "C:\Legacy\"
                            If System.IO.Directory.Exists(appdatapath) Then
                                usrfiledir = appdatapath + "Legacy.usr"
                            Else
                                usrfiledir = ""
                                ' Assumed false
                            End If
                        End If
                    End If

                    If (Not String.IsNullOrEmpty(usrfiledir)) AndAlso IO.File.Exists(usrfiledir) Then
                        ' read usr file
                        Dim userfile As System.IO.StreamReader = New IO.StreamReader(usrfiledir)
                        Dim strLine As String = ""

                        For i As Integer = 1 To 211
                            strLine = userfile.ReadLine()
                        Next
                        If strLine.Trim().StartsWith("1") Then
                            mbLegacyUseBaptism = True
                        Else
                            mbLegacyUseBaptism = False
                        End If

                        userfile.Close()
                    Else
                        mbLegacyUseBaptism = False
                    End If
                Catch ex As Exception
                    mbLegacyUseBaptism = False
                End Try
            End If
            ' End Christening option retrieval code

            If mLegacyHROptions.ContainsKey("[fi31]") Then
                ' When tblHR holds "[fi31]", it decides the flag regardless of what the usr file
                ' said: 1 means True and any other number means False. A non-numeric value makes
                ' CInt throw out of Open.
                If CInt(mLegacyHROptions("[fi31]")) = 1 Then
                    mbLegacyUseBaptism = True
                Else
                    mbLegacyUseBaptism = False
                End If
            End If
            If mLegacyHROptions.ContainsKey("[fs122]") Then
                mDefaultMediaFolder = mLegacyHROptions("[fs122]")
            End If
            If mLegacyHROptions.ContainsKey("UseDelIR") Then
                ' Any nonzero integer counts as True; a non-numeric value makes CInt throw.
                If CInt(mLegacyHROptions("UseDelIR")) <> 0 Then
                    mbLegacyReuseRIN = True
                Else
                    mbLegacyReuseRIN = False
                End If
            End If
            mMyDocsFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            Dim lftPath As String = IO.Path.GetDirectoryName(filepath)
            ' The test ignores case. EndingBackSlash adds a final separator, so a file stored
            ' directly in a folder with that name matches as well as one in a deeper subfolder.
            If EndingBackSlash(lftPath).ToLower().Contains("legacy family tree beta 9\") Then
                mLFTFolder = "Legacy Family Tree Beta 9"
            Else
                mLFTFolder = "Legacy Family Tree"
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Opens conMain with the given string only when it is Closed. An already open connection
    ''' returns True and keeps its current connection string, even if that string points at another
    ''' file. Any other state, such as Connecting, returns False. A failed open shows a message box
    ''' built from the exception's TargetSite and returns False.
    ''' </summary>
    Private Function ConnectionOpen(ByVal Connectionstring As String) As Boolean
        'Load connection string and open connection
        If Connectionstring.Length = 0 Then
            Return False
        Else
            mbDocumentExportInProgress = False
            Select Case conMain.State
                Case ConnectionState.Closed
                    conMain.ConnectionString = Connectionstring
                    Try
                        conMain.Open()
                        ' mDALegacy is given the same connection object, so its queries see the
                        ' same file and the same session.
                        mDALegacy.Connection = conMain
                    Catch ex As Exception
                        'non intercept error!
                        MsgBox(String.Format("Project Name: FENVALIX.{0}Source: {1}.{2}{0}Description: {3}", vbCrLf, ex.TargetSite.ReflectedType.Name, ex.TargetSite.Name, ex.Message), _
                               MsgBoxStyle.Critical, "Error")
                        Return False
                    End Try
                Case ConnectionState.Open
                    Return True
                Case Else
                    Return False
            End Select
            Return True
        End If

    End Function

    Private Function ConnectionString(ByVal iFileDataBaseName As String) As String
        ' The path is appended as it stands, without quoting.
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & iFileDataBaseName
    End Function

    ''' <summary>
    ''' Always returns True; exceptions from ConnectionClose propagate to the caller.
    ''' </summary>
    Public Function Close() As Boolean
        'Close any OleDb Connection objects
        ConnectionClose()

        Return True
    End Function

    ''' <summary>
    ''' Closes conMain when it is not already closed and disposes it in either case. Any exception
    ''' is rethrown.
    ''' </summary>
    Public Sub ConnectionClose()
        Try
            'Checking and closing connection
            If Not conMain.State = ConnectionState.Closed Then
                conMain.Close()
            End If
            'Disposing of connection
            conMain.Dispose()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Function ConnectionStateGet() As ConnectionState
        'Returns current state of connection
        Try
            Return conMain.State
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Re-reads the "Version" setting directly from tblHR rather than from mLegacyHROptions, and
    ''' passes it through DBVersion so the major and minor parts follow. When there is no such row,
    ''' the result is stored as "", giving major 0 and minor "".
    ''' </summary>
    Public Function GetDBVersion() As String
        Dim objectGetVersion As OleDbCommand = Connection.CreateCommand
        objectGetVersion.CommandText = "SELECT tblHR.Setting FROM tblHR WHERE tblHR.Item = 'Version'"
        Dim versionNumber As String = CType(objectGetVersion.ExecuteScalar(), String)
        If versionNumber Is Nothing Then
            versionNumber = ""
        End If
        DBVersion = versionNumber
        Return DBVersion
    End Function

#End Region

#Region "Import/Export Routines"

    ''' <summary>
    ''' Appends "\" unless the string already ends with one; Nothing or "" gives "". For example,
    ''' "D:\Docs" becomes "D:\Docs\", and "D:\Docs\" is returned unchanged. The token helpers rely
    ''' on this so that prefix lengths include the separator.
    ''' </summary>
    Public Function EndingBackSlash(ByVal astring As String) As String
        If Not String.IsNullOrEmpty(astring) Then
            If Not astring.EndsWith("\") Then
                astring = astring & "\"
            End If
        Else
            astring = ""
        End If
        Return astring
    End Function

    ''' <summary>
    ''' Returns "" for major versions below 8. Otherwise it returns the My Documents path, then
    ''' mLFTFolder, then a backslash: with "D:\Docs" and a folder name "F", the result is
    ''' "D:\Docs\F\".
    ''' </summary>
    Public Function GetDefaultMediaFolder() As String
        If mDBMajorVersion < 8 Then Return ""

        Dim DefMediaFolder As String = EndingBackSlash(mMyDocsFolder) & mLFTFolder
        DefMediaFolder = EndingBackSlash(DefMediaFolder)
        Return DefMediaFolder
    End Function
    ''' <summary>
    ''' Expands a leading placeholder token in a stored media path into a real folder. It tries
    ''' Family File Folder, Default Media Folder, My Documents, My Pictures and Desktop in that
    ''' order and returns at the first match. Tokens match without regard to case. A name with no
    ''' token, or any name when the major version is below 8, comes back unchanged. Each branch
    ''' skips the token plus one more character, which is the backslash that AddMyDocsToken writes
    ''' after it.
    ''' </summary>
    Public Function RemoveMyDocsToken(ByVal sName As String) As String
        Dim iLen As Integer
        Dim astring As String

        If mDBMajorVersion < 8 Then Return sName

        If Not String.IsNullOrEmpty(sName) Then
            ' Side effect: mMyDocsFolder, and further down mDefaultMediaFolder, are stored back
            ' with a trailing backslash.
            mMyDocsFolder = EndingBackSlash(mMyDocsFolder)
            iLen = EndingBackSlash(IO.Path.GetDirectoryName(Me.FilePath)).Length
            If iLen > 0 Then
                ' "[Family File Folder]" is 20 characters long. So for "[Family File
                ' Folder]\media\a.jpg" with the data file in "D:\Trees", the result is "D:\Trees\"
                ' plus Substring(21), that is "media\a.jpg".
                iLen = Len("[Family File Folder]")
                If sName.ToLower.StartsWith("[family file folder]") Then
                    astring = EndingBackSlash(IO.Path.GetDirectoryName(Me.FilePath)) & sName.Substring(iLen + 1)
                    Return astring
                End If
            End If

            mDefaultMediaFolder = EndingBackSlash(mDefaultMediaFolder)
            iLen = mDefaultMediaFolder.Length
            If iLen > 0 Then
                iLen = Len("[Default Media Folder]")
                If sName.ToLower.StartsWith("[default media folder]") Then
                    sName = mDefaultMediaFolder & sName.Substring(iLen + 1)
                    ' The default media folder setting may itself begin with "[MyDocsLFTPath]", so
                    ' after concatenation that token is replaced by My Documents plus mLFTFolder.
                    ' Replace only matches that exact casing.
                    If sName.ToLower().StartsWith("[mydocslftpath]") Then
                        sName = sName.Replace("[MyDocsLFTPath]", mMyDocsFolder & mLFTFolder)
                    End If

                    Return sName
                End If
            End If

            If mMyDocsFolder.Length > 0 Then
                iLen = Len("[My Documents]")
                If sName.ToLower.StartsWith("[my documents]") Then
                    astring = mMyDocsFolder & sName.Substring(iLen + 1)
                    Return astring
                End If
            End If

            ' The My Pictures and Desktop branches are skipped when the system reports no such
            ' folder, because EndingBackSlash turns an empty path into "".
            astring = EndingBackSlash(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
            If astring.Length <> 0 Then
                iLen = Len("[My Pictures]")
                If sName.ToLower.StartsWith("[my pictures]") Then
                    astring = EndingBackSlash(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)) & sName.Substring(iLen + 1)
                    Return astring
                End If
            End If

            astring = EndingBackSlash(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
            If astring.Length <> 0 Then
                iLen = Len("[Desktop]")
                If sName.ToLower.StartsWith("[desktop]") Then
                    astring = EndingBackSlash(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)) & sName.Substring(iLen + 1)
                    Return astring
                End If
            End If
        End If

        Return sName
    End Function

    ''' <summary>
    ''' Reverse of RemoveMyDocsToken: replaces a leading known folder with its token followed by
    ''' "\". Prefixes are compared without regard to case and tried in the order Family File Folder,
    ''' Default Media Folder, My Documents, My Pictures, Desktop, so the first folder that contains
    ''' the path wins. For example, with the data file in "D:\Docs\Trees\", the path
    ''' "D:\Docs\Trees\a.jpg" becomes "[Family File Folder]\a.jpg", even though it also lies under
    ''' My Documents "D:\Docs\".
    ''' </summary>
    Public Function AddMyDocsToken(ByVal sName As String) As String
        Dim iLen As Integer
        Dim astring As String

        If mDBMajorVersion < 8 Then Return sName

        If Len(sName) <> 0 Then
            mMyDocsFolder = EndingBackSlash(mMyDocsFolder)

            ' An incoming "[MyDocsLFTPath]" is expanded first so that the folder comparisons below
            ' can match the real path.
            If sName.ToLower().StartsWith("[mydocslftpath]") Then
                sName = sName.Replace("[MyDocsLFTPath]", mMyDocsFolder & mLFTFolder)
            End If

            astring = EndingBackSlash(IO.Path.GetDirectoryName(Me.FilePath))
            iLen = astring.Length
            If iLen > 0 Then
                If sName.ToLower().StartsWith(astring.ToLower()) Then
                    astring = "[Family File Folder]\" & sName.Substring(iLen)
                    Return astring
                End If
            End If

            astring = EndingBackSlash(mDefaultMediaFolder)
            ' The default media folder setting is expanded the same way, so a setting stored as
            ' "[MyDocsLFTPath]\Media\" is compared as a real path.
            If astring.ToLower().StartsWith("[mydocslftpath]") Then
                astring = astring.Replace("[MyDocsLFTPath]", mMyDocsFolder & mLFTFolder)
            End If
            iLen = astring.Length
            If iLen > 0 Then
                If sName.ToLower().StartsWith(astring.ToLower()) Then
                    astring = "[Default Media Folder]\" & sName.Substring(iLen)
                    Return astring
                End If
            End If

            iLen = mMyDocsFolder.Length
            If iLen > 0 Then
                If sName.ToLower().StartsWith(mMyDocsFolder.ToLower()) Then
                    astring = "[My Documents]\" & sName.Substring(iLen)
                    Return astring
                End If
            End If

            astring = EndingBackSlash(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
            iLen = astring.Length
            If iLen > 0 Then
                If sName.ToLower().StartsWith(astring.ToLower()) Then
                    astring = "[My Pictures]\" & sName.Substring(iLen)
                    Return astring
                End If
            End If

            astring = EndingBackSlash(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
            iLen = astring.Length
            If iLen > 0 Then
                If sName.ToLower().StartsWith(astring.ToLower()) Then
                    astring = "[Desktop]\" & sName.Substring(iLen)
                    Return astring
                End If
            End If
        End If

        Return sName
    End Function

#End Region

#Region "Transfer"
    ''' <summary>
    ''' For files of version 8 and above, rewrites tblBR media rows so that the link target sits in
    ''' the URL fields and the path ID fields hold the values the later layout expects. Only rows
    ''' whose target field is still empty are changed, so a second pass leaves repaired rows alone.
    ''' Each change is a separate UPDATE. A failed UPDATE is logged through WriteToLog and rethrown,
    ''' which ends the pass.
    ''' </summary>
    Private Sub RepairMediaRecs()
        Dim comGet As System.Data.OleDb.OleDbCommand
        Dim dataReader As System.Data.OleDb.OleDbDataReader
        Dim IDLegacy As Integer
        Dim PicName As String
        Dim PicNameUrl As String
        Dim PicSoundName As String
        Dim PicSoundNameURL As String
        Dim sSQLstring As String
        Dim IDBPPic As Integer
        Dim IDBPSound As Integer
        Dim PicType As Integer
        Dim changeONE As Boolean = False

        Try
            'Fix Media Lists based on media type
            ' (Legacy 7 stored PNU in column 6, shifted to column 7 in Legacy 8)
            ' (Legacy 8 ver 8.0 stored some PNUs in BPPic fields in error)

            If mDBVersion.ToLower() < "8" Then Return

            ' The early return above compares strings, so "7n" sorts below "8" and "8a" does not.
            comGet = Connection.CreateCommand
            ' Only rows with a media type, a path ID above 1, and FilingRef containing "fenvalix"
            ' in any case are examined.
            comGet.CommandText = "SELECT * FROM tblBR WHERE ((PicType>0) AND (IDBPPic>1) AND (InStr(LCase([FilingRef]),'fenvalix')>0));"
            dataReader = comGet.ExecuteReader

            While dataReader.Read
                IDLegacy = dataReader.Item("IDBR")
                ' Text fields are read with DBNull mapped to "" and their quotes doubled, because
                ' they are placed inside double-quoted literals in the UPDATE text.
                PicName = MCommon.QuoteDoubler(IIf(IsDBNull(dataReader.Item("PicName")), "", dataReader.Item("PicName")))
                PicNameUrl = MCommon.QuoteDoubler(IIf(IsDBNull(dataReader.Item("PicNameURL")), "", dataReader.Item("PicNameURL")))
                PicSoundName = MCommon.QuoteDoubler(IIf(IsDBNull(dataReader.Item("PicSoundName")), "", dataReader.Item("PicSoundName")))
                PicSoundNameURL = MCommon.QuoteDoubler(IIf(IsDBNull(dataReader.Item("PicSoundNameURL")), "", dataReader.Item("PicSoundNameURL")))
                IDBPPic = dataReader.Item("IDBPPic")
                IDBPSound = dataReader.Item("IDBPSound")
                PicType = dataReader.Item("PicType")

                Select Case PicType
                    ' For types 1 to 3 with an empty PicNameURL, the old name moves to PicNameURL
                    ' and a fixed image name per type takes its place. The path ID moves from
                    ' IDBPPic to IDBPSound, IDBPPic becomes 1, and the sound name fields are
                    ' cleared. For example, a type 2 row with PicName "page.htm" and IDBPPic 7
                    ' ends with PicNameURL "page.htm", PicName "lv.jpg", IDBPSound 7 and IDBPPic
                    ' 1.
                    Case 1
                        ' File File
                        If String.IsNullOrEmpty(PicNameUrl) Then
                            ' Change PPFile to BPPic
                            PicSoundNameURL = ""
                            PicSoundName = ""
                            PicNameUrl = PicName
                            PicName = "ls.jpg"
                            IDBPSound = IDBPPic
                            IDBPPic = 1
                            changeONE = True
                        End If
                    Case 2
                        ' Link to web page
                        If String.IsNullOrEmpty(PicNameUrl) Then
                            ' Change PPFile to BPPic
                            PicSoundNameURL = ""
                            PicSoundName = ""
                            PicNameUrl = PicName
                            PicName = "lv.jpg"
                            IDBPSound = IDBPPic
                            IDBPPic = 1
                            changeONE = True
                        End If
                    Case 3
                        ' Link to folder
                        If String.IsNullOrEmpty(PicNameUrl) Then
                            ' Change PPFile to BPPic
                            PicSoundNameURL = ""
                            PicSoundName = ""
                            PicNameUrl = PicName
                            PicName = "lf.jpg"
                            IDBPSound = IDBPPic
                            IDBPPic = 1
                            changeONE = True
                        End If
                    Case 4
                        ' Web Address
                        If String.IsNullOrEmpty(PicSoundNameURL) Then
                            PicSoundNameURL = PicSoundName
                            PicSoundName = ""
                            PicName = "lw.jpg"
                            PicNameUrl = ""
                            IDBPPic = 1
                            IDBPSound = 1

                            changeONE = True
                        End If
                End Select

                If changeONE Then
                    ' Reset before the update so the next row starts out unchanged.
                    changeONE = False
                    sSQLstring = String.Format(
                        "UPDATE tblBR SET PicName = ""{0}"", PicSoundname = ""{1}"", PicNameURL = ""{2}"", PicSoundNameURL = ""{3}"", IDBPPic = {4}, IDBPSound = {5} WHERE IDBR = {6}",
                        PicName,
                        PicSoundName,
                        PicNameUrl,
                        PicSoundNameURL,
                        IDBPPic,
                        IDBPSound,
                        IDLegacy
                        )
                    ' The UPDATE runs on conMain while dataReader is still open on the same
                    ' connection.
                    Dim comAdd As New OleDbCommand(sSQLstring, conMain)

                    Try
                        comAdd.ExecuteNonQuery()
                    Catch ex As Exception
                        WriteToLog(String.Format("Repairing Media Records.  SQL String: {0}", sSQLstring), ex.Message, ELogPriority.Error)
                        Throw ex
                    End Try
                End If
            End While

            dataReader.Close()

        Catch exo As OleDbException
            Throw exo
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Shortens oStr in place to at most maxLen characters. Nothing, "" and shorter strings are
    ''' left as they are; for example, "abcdef" with 4 becomes "abcd".
    ''' </summary>
    Private Sub LimitStringLength(ByRef oStr As String, ByVal maxLen As Integer)
        If Not String.IsNullOrEmpty(oStr) Then
            If oStr.Length > maxLen Then
                oStr = oStr.Substring(0, maxLen)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the MarriageYear and MarriedNames columns of tblPeople, which the people query returns
    ''' as empty strings, from tblMR. For each marriage, MarD is appended to the row whose LinkedID
    ''' matches the husband and then to the wife's row, separated by " | ". Someone in two marriages
    ''' therefore ends with "A | B". Rows with IDIRHusb 0 are skipped entirely, so the wife's row is
    ''' not touched for them either. Must run after tblPeople is in dsDataSet.
    ''' </summary>
    Private Sub ProcessMarriages()
        Dim tbl As DataTable = dsDataSet.Tables("tblPeople")
        Dim pkey(0) As DataColumn
        ' Setting LinkedID as the key requires it to be unique and not null in tblPeople; a
        ' duplicate makes this assignment throw.
        pkey(0) = tbl.Columns("LinkedID")
        tbl.PrimaryKey = pkey

        Dim comMR As OleDbCommand = conMain.CreateCommand()
        comMR.CommandText = "SELECT * FROM tblMR"
        Dim drMR As OleDbDataReader = comMR.ExecuteReader()
        Dim dr As DataRow
        Dim snameHusb As String
        Dim sexHusb As String
        Dim sexWife As String
        Dim curYear As String
        Dim idir As Integer
        Dim mrCount As Integer = 0

        While drMR.Read()
            snameHusb = ""
            sexHusb = ""
            sexWife = ""

            ' Process husbands first
            idir = drMR.Item("IDIRHusb")
            If Not idir = 0 Then
                ' Process each husband.
                Dim drs As DataRow()
                ' Select returns the rows with this LinkedID; with the key set above, that is at
                ' most one row.
                drs = tbl.Select("LinkedID = " & idir)
                For Each dr In drs
                    snameHusb = dr("Surname").ToString()
                    sexHusb = dr("Sex").ToString()
                    curYear = dr("MarriageYear").ToString()
                    If curYear = String.Empty Then
                        dr("MarriageYear") = drMR.Item("MarD")
                    Else
                        dr("MarriageYear") = curYear & " | " & drMR.Item("MarD")
                    End If
                Next

                ' Process wife/wives...
                idir = drMR.Item("IDIRWife")
                If Not idir = 0 Then
                    ' Process each wife.
                    Dim drs2 As DataRow()
                    drs2 = tbl.Select("LinkedID = " & idir)
                    For Each dr In drs2
                        sexWife = dr("Sex").ToString()
                        curYear = dr("MarriageYear").ToString()
                        If curYear = String.Empty Then
                            dr("MarriageYear") = drMR.Item("MarD")
                        Else
                            dr("MarriageYear") = curYear & " | " & drMR.Item("MarD")
                        End If

                        ' Now, "Married names" ...
                        If sexWife = "1" And sexWife <> sexHusb And Not String.IsNullOrEmpty(snameHusb) Then
                            curYear = dr("MarriedNames").ToString()
                            If curYear = String.Empty Then
                                dr("MarriedNames") = snameHusb
                            Else
                                If Not curYear.Contains(snameHusb) Then
                                    dr("MarriedNames") = curYear & " | " & snameHusb
                                End If
                            End If
                        End If
                    Next
                    mrCount += 1
                End If
            End If

        End While

        ' AcceptChanges marks the edited rows as unchanged, so the DataSet shows no pending edits
        ' to a later update.
        tbl.AcceptChanges()
        drMR.Close()
    End Sub

    Public Function FillRefDataSet() As Boolean
        'Populate any Lookup based DataSets
        Return FillDTMgrDataSet()
    End Function

    ''' <summary>
    ''' Builds dsDataSet from scratch. tblPeople comes from tblIR rows with ID above 1, and
    ''' tblSource comes from tblSR joined to tblST for IDSR above 1, keyed on SourceID;
    ''' ProcessMarriages then runs. Media rows are repaired first when the version string is "8" or
    ''' higher. The query text depends on the version string. Database errors are rethrown, and
    ''' success returns True.
    ''' </summary>
    Public Function FillDTMgrDataSet() As Boolean
        'Populate the DTManager Dataset
        Dim tbl As DataTable
        Dim pkey(0) As DataColumn

        dsDataSet = New DataSet

        Try
            If mDBVersion.ToLower() >= "8" Then
                RepairMediaRecs()
            End If

            Dim comPeople As OleDbCommand = conMain.CreateCommand
            Dim comSources As OleDbCommand = conMain.CreateCommand
            dsDataSet = New DataSet()

            ' People table....
            RaiseEvent PeopleStart("Reading Legacy Database...", 100)

            ' Version strings are compared as text. "7k" takes this first query, which returns an
            ' empty FSID. "7m" takes the second, which reads tblIR.FSID. "7n" and later take the
            ' third, which gets FSID from tblFS through a left join, so people without a tblFS row
            ' still appear.
            If mDBVersion.ToLower() < "7l" Then
                ' GivenT joins prefix, given name and title: Prefix "Dr", GivenName "Ann" and
                ' Title "Jr" give "Dr Ann, Jr". An empty prefix or title also drops its space or
                ' comma.
                comPeople.CommandText = _
                "SELECT " & _
                "tblIR.ID AS UniqueID, " & _
                "tblIR.IDIR AS LinkedID, " & _
                "'' AS AlternatePersonID, " & _
                "'' AS AltSurnames, " & _
                "tblIR.Surname as Surname, " & _
                "IIf([tblIR]![Prefix]>'',[tblIR]![Prefix]+' ','')+[tblIR]![GivenName]+IIf([tblIR]![Title]>'',', '+[tblIR]![Title],'') AS GivenT, " & _
                "tblIR.GivenName AS Given, " & _
                "tblIR.Prefix as Prefix, " & _
                "tblIR.Title as Suffix, " & _
                "'' AS MarriedNames, " & _
                "tblIR.Gender as Sex, " & _
                "tblIR.BirthD AS BirthYear, " & _
                "'' AS MarriageYear, " & _
                "tblIR.DeathD AS DeathYear, " & _
                "tblIR.UserRef AS RefNo, " & _
                "tblIR.AncestralRef as AFN, " & _
                "'' as FSID " & _
                "FROM tblIR WHERE tblIR.ID > 1"
            ElseIf mDBVersion.ToLower() < "7n" Then
                comPeople.CommandText = _
                "SELECT " & _
                "tblIR.ID AS UniqueID, " & _
                "tblIR.IDIR AS LinkedID, " & _
                "'' AS AlternatePersonID, " & _
                "'' AS AltSurnames, " & _
                "tblIR.Surname as Surname, " & _
                "IIf([tblIR]![Prefix]>'',[tblIR]![Prefix]+' ','')+[tblIR]![GivenName]+IIf([tblIR]![Title]>'',', '+[tblIR]![Title],'') AS GivenT, " & _
                "tblIR.GivenName AS Given, " & _
                "tblIR.Prefix as Prefix, " & _
                "tblIR.Title as Suffix, " & _
                "'' AS MarriedNames, " & _
                "tblIR.Gender as Sex, " & _
                "tblIR.BirthD AS BirthYear, " & _
                "'' AS MarriageYear, " & _
                "tblIR.DeathD AS DeathYear, " & _
                "tblIR.UserRef AS RefNo, " & _
                "tblIR.AncestralRef as AFN, " & _
                "tblIR.FSID as FSID " & _
                "FROM tblIR WHERE tblIR.ID > 1"
            Else
                comPeople.CommandText = _
                "SELECT " & _
                "tblIR.ID AS UniqueID, " & _
                "tblIR.IDIR AS LinkedID, " & _
                "'' AS AlternatePersonID, " & _
                "'' AS AltSurnames, " & _
                "tblIR.Surname as Surname, " & _
                "IIf([tblIR]![Prefix]>'',[tblIR]![Prefix]+' ','')+[tblIR]![GivenName]+IIf([tblIR]![Title]>'',', '+[tblIR]![Title],'') AS GivenT, " & _
                "tblIR.GivenName AS Given, " & _
                "tblIR.Prefix as Prefix, " & _
                "tblIR.Title as Suffix, " & _
                "'' AS MarriedNames, " & _
                "tblIR.Gender as Sex, " & _
                "tblIR.BirthD AS BirthYear, " & _
                "'' AS MarriageYear, " & _
                "tblIR.DeathD AS DeathYear, " & _
                "tblIR.UserRef AS RefNo, " & _
                "tblIR.AncestralRef as AFN, " & _
                "tblFS.FSID as FSID " & _
                "FROM tblIR LEFT JOIN tblFS ON tblIR.IDIR = tblFS.IDIR WHERE tblIR.ID > 1"
            End If
            Dim adapterPeople As OleDbDataAdapter = New OleDbDataAdapter(comPeople)
            dsDataSet.Tables.Add(New DataTable)
            ' The table is filled at index 0 and then renamed; ProcessMarriages finds it by the
            ' name "tblPeople".
            adapterPeople.Fill(dsDataSet.Tables(0))
            dsDataSet.Tables(0).TableName = "tblPeople"
            RaiseEvent PeopleRowConverted(50)

            ' Sources tables...
            If mDBMajorVersion <= 6 Then
                comSources.CommandText = _
               "SELECT " & _
               "tblSR.IDSR AS SourceID, " & _
               "tblSR.IDSR AS LegacyID, " & _
               "tblSR.SrcTitle AS [SourceTitle], " & _
               "tblSr.SrcName as [SourceLabel], " & _
               "tblSR.SrcAuthor AS [Source Author], " & _
                "IIF(tblSR.SrcName IS NULL, tblSR.SrcTitle, tblSR.SrcName) AS [Source Name], " & _
               "tblSR.SrcPubl as [SrcPubl], " & _
               "tblSR.SrcNote as [SrcNote], " & _
               "tblSR.SrcCallNum as [SrcCallNum], " & _
               "tblSR.SrcRollNum as [SrcRollNum], " & _
               "tblSR.SrcMPub as [SrcMPub], " & _
                "tblSR.FilingRef as [FilingRef], " & _
                "tblSR.IDAR as [IDAR], " & _
                "tblST.SrcType AS [Document Type] " & _
               "FROM tblSR INNER JOIN tblST ON tblSR.IDST = tblST.IDST " & _
                "WHERE [tblSR].[IDSR] > 1"
            Else
                comSources.CommandText = _
               "SELECT " & _
               "tblSR.IDSR AS SourceID, " & _
               "tblSR.IDSR AS LegacyID, " & _
               "tblSR.SrcTitle AS [SourceTitle], " & _
               "tblSr.SrcName as [SourceLabel], " & _
               "tblSR.SrcAuthor AS [Source Author], " & _
                "IIF(tblSR.SrcName IS NULL, tblSR.SrcTitle, tblSR.SrcName) AS [Source Name], " & _
               "tblSR.SrcPubl as [SrcPubl], " & _
               "tblSR.SrcNote as [SrcNote], " & _
               "tblSR.SrcCallNum as [SrcCallNum], " & _
               """"" as [SrcRollNum], " & _
               """"" as [SrcMPub], " & _
                "tblSR.FilingRef as [FilingRef], " & _
                "tblSR.IDAR as [IDAR], " & _
                "tblST.SrcType AS [Document Type] " & _
               "FROM tblSR INNER JOIN tblST ON tblSR.IDST = tblST.IDST " & _
                "WHERE [tblSR].[IDSR] > 1"
            End If
            Dim adapterSources As OleDbDataAdapter = New OleDbDataAdapter(comSources)
            dsDataSet.Tables.Add(New DataTable)
            adapterSources.Fill(dsDataSet.Tables(1))
            dsDataSet.Tables(1).TableName = "tblSource"

            tbl = dsDataSet.Tables("tblSource")
            ' pkey is reused for the source key; SourceID is IDSR, so it is unique.
            pkey(0) = tbl.Columns("SourceID")
            tbl.PrimaryKey = pkey

            ' Finish Source Tables
            RaiseEvent PeopleEnd(0)
        Catch exo As OleDbException
            Throw exo
        Catch ex As Exception
            Throw ex
        End Try

        Try
            ' ProcessMarriages runs only after both tables exist, and its errors are rethrown as
            ' well.
            ProcessMarriages()
        Catch ex As Exception
            Throw ex
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Appends tblLR, with only IDLR and Location, to the current DataSet as its last table, keyed
    ''' on IDLR. The index is read after the add, so this works whatever tables are already present.
    ''' </summary>
    Public Sub AddTblLRtoDS()
        Try
            If dsDataSet Is Nothing Then
                dsDataSet = New DataSet
            End If

            Dim LRindex As Integer = 0
            Dim comLR As OleDbCommand = conMain.CreateCommand
            comLR.CommandText = "SELECT IDLR, Location FROM tblLR"
            Dim adapterLR As OleDbDataAdapter = New OleDbDataAdapter(comLR)
            dsDataSet.Tables.Add(New DataTable)
            LRindex = dsDataSet.Tables.Count - 1
            adapterLR.Fill(dsDataSet.Tables(LRindex))
            dsDataSet.Tables(LRindex).TableName = "tblLR"
            Dim pkey(0) As DataColumn
            pkey(0) = dsDataSet.Tables(LRindex).Columns("IDLR")
            dsDataSet.Tables(LRindex).PrimaryKey = pkey

        Catch exo As OleDbException
            Throw exo
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Function LegacyIdentityGet() As Integer
        'Returns the ID of the last record against the specified DataTable
        Dim result As Integer
        Dim SystemSyncFileIdentityDs As New DataSet

        SystemSyncFileIdentityDs = mDALegacy.SQLExecute("Select @@IDENTITY")

        If IsNumeric(SystemSyncFileIdentityDs.Tables(0).Rows(0).Item(0)) Then
            result = CInt(SystemSyncFileIdentityDs.Tables(0).Rows(0).Item(0))
        Else
            result = 0
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the highest IDIR, converted to Integer on return. GetNextIDIR builds a new person ID
    ''' from it; the three methods below do the same for marriages, sources and repositories.
    ''' </summary>
    Public Function MaxLegacyPeopleIDGet() As Integer
        Dim comMaxLegacy As OleDbCommand
        Dim sSQLstring As String

        sSQLstring = "Select max(IDIR) as MaxID from tblIR"
        comMaxLegacy = New OleDbCommand(sSQLstring, mDALegacy.Connection)

        Return comMaxLegacy.ExecuteScalar()
    End Function

    Public Function MaxLegacyMarriageIDGet() As Integer
        Dim comMaxLegacy As OleDbCommand
        Dim sSQLstring As String

        sSQLstring = "Select max(IDMR) as MaxID from tblMR"
        comMaxLegacy = New OleDbCommand(sSQLstring, mDALegacy.Connection)

        Return comMaxLegacy.ExecuteScalar()
    End Function

    Public Function MaxLegacySourceIDGet() As Integer
        Dim comMaxLegacy As OleDbCommand
        Dim sSQLstring As String

        sSQLstring = "Select max(IDSR) as MaxID from tblSR"
        comMaxLegacy = New OleDbCommand(sSQLstring, mDALegacy.Connection)

        Return comMaxLegacy.ExecuteScalar()
    End Function

    Public Function MaxLegacyReposIDGet() As Integer
        Dim comMaxLegacy As OleDbCommand
        Dim sSQLstring As String

        sSQLstring = "Select max(IDAR) as MaxID from tblAR"
        comMaxLegacy = New OleDbCommand(sSQLstring, mDALegacy.Connection)

        Return comMaxLegacy.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Picks the ID for a new person. When ID reuse is on, the first row of tblXI supplies a
    ''' deleted ID. Otherwise, or when tblXI is empty, the ID is the highest IDIR plus one, so a
    ''' highest IDIR of 57 gives 58. The chosen deleted ID stays in tblXI until ClearIDirDeleteList
    ''' removes it, so two calls without clearing return the same ID.
    ''' </summary>
    Public Function GetNextIDIR() As Integer
        Dim comRIN As OleDbCommand
        Dim drRIN As OleDbDataReader
        Dim newID As Integer = 0

        comRIN = conMain.CreateCommand
        comRIN.CommandText = "Select * FROM tblXI"
        drRIN = comRIN.ExecuteReader

        ' Are we reusing RINS? If so, is there a "deleted" RIN
        If mbLegacyReuseRIN Then
            ' Get a deleted personID
            While drRIN.Read
                newID = drRIN.Item("DeletedID")
                drRIN.Close()
                Return newID
            End While
            drRIN.Close()
        End If

        ' Not reusing RINS or no deleted RIN; get MAX(RIN)+1
        newID = MaxLegacyPeopleIDGet()

        ' Both tests reduce to newID < 1, so a maximum of 0 or below yields 1 after the increment.
        If newID = 0 Or newID < 1 Then
            newID = 0
        End If

        newID = newID + 1
        Return newID
    End Function

    ''' <summary>
    ''' Works like GetNextIDIR for marriages, except that a deleted ID from tblXM is used first
    ''' whatever the reuse setting. The entry is not removed here; ClearMDirDeleteList does that.
    ''' </summary>
    Public Function GetNextMDIR() As Integer
        Dim comRIN As OleDbCommand
        Dim drRIN As OleDbDataReader
        Dim newID As Integer = 0

        comRIN = conMain.CreateCommand
        comRIN.CommandText = "Select * FROM tblXM"
        drRIN = comRIN.ExecuteReader

        ' Always reuse "deleted" RINs
        While drRIN.Read
            newID = drRIN.Item("DeletedID")
            drRIN.Close()
            Return newID
        End While

        ' Not deleted RIN; get MAX(RIN)+1
        newID = MaxLegacyMarriageIDGet()

        If newID = 0 Or newID < 1 Then
            newID = 0
        End If

        newID = newID + 1

        ' The MDIR "deleted" table is not cleaned out here; doing so causes problems.

        drRIN.Close()
        Return newID
    End Function

    ''' <summary>
    ''' Deletes one reused person ID from tblXI so GetNextIDIR stops offering it. The integer is
    ''' formatted straight into the SQL text.
    ''' </summary>
    Public Sub ClearIDirDeleteList(ByVal idir As Integer)
        Dim sSQLstring As String

        Try
            sSQLstring = String.Format("Delete * FROM tblXI WHERE DeletedID = {0}", idir.ToString())
            mDALegacy.SQLExecute(sSQLstring)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub ClearMDirDeleteList(ByVal mdir As Integer)
        Dim sSQLstring As String

        Try
            sSQLstring = String.Format("Delete * FROM tblXM WHERE DeletedID = {0}", mdir.ToString())
            mDALegacy.SQLExecute(sSQLstring)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Maps text to an ID in one of the application's dictionaries and adds the text when missing.
    ''' DBNull or "" gives 0. The search trims and ignores case, so " Boston" matches "boston", and
    ''' it returns column 0 of the first match. A new place or name gets its table's largest ID plus
    ''' one. A new location or event is added with -1 and then takes its ID from
    ''' MCommon.FenvalixIdentityGet. Any other mode is added with ID 0 and returns 0.
    ''' </summary>
    Private Function GetDictID(ByVal DictMode As CBLDictionary.DictionaryModesEnum, ByVal Text As Object) As Integer
        'Returns dictionary number for item.  Adds item if not already in list
        Dim row As DataRow
        If IsDBNull(Text) Then Return 0
        If Text = "" Then Return 0
        Text = CStr(Text)
        Dim cblDicts As New CBLDictionary
        Dim ds As DataSet = cblDicts.DictionaryDataGet(DictMode)
        'Verify text does not already exist.  If it does, return the id
        For Each row In ds.Tables(0).Rows
            If Not IsDBNull(row.Item(1)) Then
                If row.Item(1).trim.ToLower = Text.trim.ToLower Then
                    Return row.Item(0)
                End If
            End If
        Next
        Dim astring(0) As String
        Dim newId As Integer
        astring(0) = CStr(Text)
        Select Case DictMode
            Case CBLDictionary.DictionaryModesEnum.dmPlace
                newId = CBLCommon.MaxIDGet("tblPlace", "PlaceID") + 1
            Case CBLDictionary.DictionaryModesEnum.dmName
                newId = CBLCommon.MaxIDGet("tblName", "NameID") + 1
            Case CBLDictionary.DictionaryModesEnum.dmLocation
                newId = -1
            Case CBLDictionary.DictionaryModesEnum.dmEvent
                newId = -1
        End Select
        'Text was not in dictionary.  Add it.
        cblDicts.DictionaryDataAdd(DictMode, newId, astring)
        If DictMode = CBLDictionary.DictionaryModesEnum.dmLocation Or _
           DictMode = CBLDictionary.DictionaryModesEnum.dmEvent Then
            newId = MCommon.FenvalixIdentityGet()
        End If
        Return newId

    End Function

    Public Sub MergeDatabase()

    End Sub

    ''' <summary>
    ''' Builds a composite title and writes it back into Src.SourceTitle through ByRef, so the
    ''' caller's structure changes as well as receiving the result. Certificates append person name
    ''' and certificate number: "Records", "Ann" and "123" give "Records, Ann, 123". A positive IDAR
    ''' also replaces LegacySrcAuthor with the repository name. Journals and newspapers put the
    ''' article title first and websites put it last; other types are left unchanged.
    ''' </summary>
    Public Function GetTitleString(ByRef Src As SourceDataStruct) As String
        Dim cblText As New CBLDoc
        'Get composite source title
        Select Case Src.DocumentTypeID
            Case v3DocTypeEnum.dtSourcesCertificate '"Published Works" - 96
                If Not String.IsNullOrEmpty(Src.PersonName) Then
                    Src.SourceTitle = String.Format("{0}, {1}", Src.SourceTitle, Src.PersonName)
                End If
                If Not String.IsNullOrEmpty(Src.CertificateNumber) Then
                    Src.SourceTitle = String.Format("{0}, {1}", Src.SourceTitle, Src.CertificateNumber)
                End If
                If Src.IDAR > 0 Then
                    Src.LegacySrcAuthor = CType(cblText.ReposGet(Src.IDAR), CBLDoc.Repository).AddrName
                End If
            Case v3DocTypeEnum.dtSourcesJournal '"Published Articles" - 99
                If Not String.IsNullOrEmpty(Src.ArticleTitle) Then
                    Src.SourceTitle = String.Format("{0}, {1}", Src.ArticleTitle, Src.SourceTitle)
                End If
            Case v3DocTypeEnum.dtSourcesNewspaper '"Published Collections" - 100
                If Not String.IsNullOrEmpty(Src.ArticleTitle) Then
                    Src.SourceTitle = String.Format("{0}, {1}", Src.ArticleTitle, Src.SourceTitle)
                End If
            Case v3DocTypeEnum.dtSourcesWebsite '"Online Text or Image Database" - 102
                If Not String.IsNullOrEmpty(Src.ArticleTitle) Then
                    Src.SourceTitle = String.Format("{0}, {1}", Src.SourceTitle, Src.ArticleTitle)
                End If
            Case v3DocTypeEnum.dtSourcesBook '"Published" - 95
                'Skip
        End Select
        Return Src.SourceTitle
    End Function

    ''' <summary>
    ''' Builds the publication text in two stages: a part that depends on the document type, then a
    ''' media part shared by all types. String replacements then remove the gaps left by empty
    ''' fields. Dictionary IDs are turned into text through mcblDict, and the result is trimmed.
    ''' </summary>
    Public Function GetPublString(ByRef Src As SourceDataStruct) As String
        'Get composite publish string (Publisher)
        Dim strPubl As String = ""
        Dim CDPublisher As String
        Dim CDCity As String
        Dim CDState As String
        Dim CDCountry As String
        Dim mediatext As String
        Dim CDPublisherString As String
        Dim DataInfoString As String
        Dim CDLocationString As String
        Dim strTemp As String
        Dim strPubDate As String
        Dim strLocation As String
        Dim strDataInfo As String
        Select Case Src.DocumentTypeID
            Case v3DocTypeEnum.dtSourcesBook '"Published" - 95
                Dim strEditN As String = ""
                'Edition number? ... Number of volumes? ... Reprint year?...
                Dim strLoc As String = mcblDict.GetDictString(Src.IDLR, CBLDictionary.DictionaryModesEnum.dmLocation)
                Dim strPublisher As String = mcblDict.GetDictString(Src.PublisherID, CBLDictionary.DictionaryModesEnum.dmName)
                If Not String.IsNullOrEmpty(Src.EditionNumber) Then
                    strPubl = String.Format("Edition {0}", Src.EditionNumber)
                End If
                If Not String.IsNullOrEmpty(Src.NumberOfVolumes) Then
                    If strPubl.Length > 0 Then
                        strPubl = String.Format("{0}, {1} volumes ", strPubl, Src.NumberOfVolumes)
                    Else
                        strPubl = String.Format("{0} volumes ", Src.NumberOfVolumes)
                    End If
                End If
                ' Example: edition "2", 3 volumes, reprint year "R", location "Boston", publisher
                ' "Pub" and year "Y" give "Edition 2, 3 volumes (R; reprint, Boston: Pub, Y) ".
                ' Location, publisher and year are added only when a location exists.
                If Src.ReprintYear.Length > 0 Then
                    strEditN = String.Format("{0}; reprint, ", Src.ReprintYear)
                End If
                If strLoc.Length > 0 Then
                    strEditN = String.Format("{0}{1}: {2}, {3}", strEditN, strLoc, strPublisher, Src.Year)
                End If
                ' These replacements collapse empty parts; with no publisher, "Boston: , Y"
                ' becomes "Boston: Y".
                strEditN = strEditN.Replace(", : ", ", ")
                strEditN = strEditN.Replace(": , ", ": ")
                strEditN = strEditN.Replace(", , ", ", ")
                If strEditN.Length > 0 Then
                    strPubl = String.Format("{0}({1}) ", strPubl, strEditN)
                End If
            Case v3DocTypeEnum.dtSourcesCertificate '"Published Works" - 96
                strPubl = ""
            Case v3DocTypeEnum.dtSourcesDocument, v3DocTypeEnum.dtSourcesImage, v3DocTypeEnum.dtSourcesRegister '"Original Documents", "Interview (with person)", "Referral to Unpub Work
                strPubl = Src.FileOrCollectionName
                If Src.ItemNumber.Length > 0 Then
                    strPubl = String.Format("{0}, item: {1}", strPubl, Src.ItemNumber)
                End If
                If Src.FileNumber.Length > 0 Then
                    strPubl = String.Format("{0}, file: {1}", strPubl, Src.FileNumber)
                End If
                If Src.CollectionNumber.Length > 0 Then
                    strPubl = String.Format("{0}, collection: {1}", strPubl, Src.CollectionNumber)
                End If
            Case v3DocTypeEnum.dtSourcesJournal '"Published Articles" - 99
                'In Publisher field, holds Volume number if given.
                If Src.VolumeNumber.Length > 0 Then
                    ' Example: volume "5", month 3 and year "Y" give "volume 5 (March, Y):". With
                    ' neither month nor year, the "():" is removed, leaving "volume 5 ".
                    strPubl = String.Format("volume {0} ", Src.VolumeNumber)
                End If
                'Build Publication Date string from monthnumber and pubyear
                strTemp = ""
                If Src.PublMonth > 0 Then
                    strTemp = GetMonthNameByNumber(Src.PublMonth)
                End If
                If Src.Year.Length > 0 Then
                    If strTemp.Length > 0 Then
                        strTemp = String.Format("{0}, {1}", strTemp, Src.Year)
                    Else
                        strTemp = Src.Year
                    End If
                End If
                strPubl = String.Format("{0}({1}):", strPubl, strTemp)
                strPubl = strPubl.Replace("():", "")
            Case v3DocTypeEnum.dtSourcesNewspaper   '"Published Collections" - 100
                'In Publisher field, holds Volume number if given.
                If Src.VolumeNumber.Length > 0 Then
                    strPubl = String.Format("volume {0} ", Src.VolumeNumber)
                End If
                'Build Publication Date string from monthnumber, pubday, and pubyear
                strPubDate = ""
                If Src.PublDay.Length > 0 Then
                    strPubDate = Src.PublDay & " "
                End If
                If Src.PublMonth > 0 Then
                    strPubDate = String.Format("{0}{1}", strPubDate, GetMonthNameByNumber(Src.PublMonth))
                End If
                If Src.Year.Length > 0 Then
                    If strPubDate.Length > 0 Then
                        strPubDate = String.Format("{0}, {1}", strPubDate, Src.Year)
                    Else
                        strPubDate = Src.Year
                    End If
                End If
                'Build string from locid, publisheridstring, and publicationdate
                strPubl = String.Format("{0}{1} ", strPubl, strPubDate)
                If strPubl = " " Then strPubl = ""
                strTemp = ""
                'now get locid, publisher and publicationdate
                strLocation = mcblDict.GetDictString(Src.IDLR, CBLDictionary.DictionaryModesEnum.dmLocation)
                strDataInfo = mcblDict.GetDictString(Src.PublisherID, CBLDictionary.DictionaryModesEnum.dmName)
                If strLocation.Length > 0 Then
                    If strDataInfo.Length > 0 Then
                        strTemp = String.Format("{0}: {1}", strLocation, strDataInfo)
                    Else
                        strTemp = strLocation
                    End If
                Else
                    strTemp = strDataInfo
                End If
                If Src.Year.Length > 0 Then
                    strTemp = String.Format("{0}, {1}", strTemp, Src.Year)
                End If
                If strTemp.StartsWith(", ") Then
                    strTemp = Src.Year
                End If
                If strTemp.Length > 0 Then
                    strPubl = String.Format("{0}({1}) ", strPubl, strTemp)
                End If
            Case v3DocTypeEnum.dtSourcesWebsite '"Online Text or Image Database" - 102
                'Publication info is in URL and PublDay, PublMonth, PublYear.
                'Create publication info and Add it to end of bibliography
                strPubl = "online"
                If Src.URL.Length > 0 Then
                    strPubl = String.Format("{0} <{1}>", strPubl, Src.URL)
                End If
                'Build Publication Date string from monthnumber, pubday, and pubyear
                strPubDate = ""
                If Src.PublDay.Length > 0 Then
                    strPubDate = Src.PublDay & " "
                End If
                If Src.PublMonth > 0 Then
                    strPubDate = String.Format("{0}{1}", strPubDate, GetMonthNameByNumber(Src.PublMonth))
                End If
                If Src.Year.Length > 0 Then
                    If strPubDate.Length > 0 Then
                        strPubDate = String.Format("{0}, {1}", strPubDate, Src.Year)
                    Else
                        strPubDate = Src.Year
                    End If
                End If
                If strPubDate.Length > 0 Then
                    strPubl = String.Format("{0}, accessed {1} ", strPubl, strPubDate)
                End If


        End Select
        mediatext = mcblDict.GetDictString(Src.MediaTypeID, CBLDictionary.DictionaryModesEnum.dmMediaType)
        CDPublisher = mcblDict.GetDictString(Src.CDPublisherID, CBLDictionary.DictionaryModesEnum.dmName)
        CDCity = mcblDict.GetDictString(Src.CityID, CBLDictionary.DictionaryModesEnum.dmCities)
        CDState = mcblDict.GetDictString(Src.StateID, CBLDictionary.DictionaryModesEnum.dmState)
        CDCountry = mcblDict.GetDictString(Src.CountryID, CBLDictionary.DictionaryModesEnum.dmCountry)
        CDPublisherString = mediatext
        DataInfoString = ""
        CDLocationString = ""
        'If there are media series or roll, add to end of media info after a space.
        If Src.SrcMPub.Length > 0 Then
            ' Series and roll number extend the media type text; with no media type they still
            ' appear, as in " series 4".
            CDPublisherString = String.Format("{0} series {1}", CDPublisherString, Src.SrcMPub)
        End If
        If Src.SrcRollNum.Length > 0 Then
            CDPublisherString = String.Format("{0} roll/part {1}", CDPublisherString, Src.SrcRollNum)
        End If
        If CDPublisherString.Length > 0 Then
            strPubl = strPubl & " " & CDPublisherString
        End If
        'Instantiate datainfo string.
        'datainfo string looks like: ([city], [state], [country]: [cd publisher], [cd publication year])
        'Various info may be left out as needed.
        'Always in this order.
        If CDCity.Length > 0 Then
            CDLocationString = String.Format("{0}, ", CDCity)
        End If
        If CDState.Length > 0 Then
            CDLocationString = String.Format("{0}{1}, ", CDLocationString, CDState)
        End If
        If CDCountry.Length > 0 Then
            CDLocationString = String.Format("{0}{1}", CDLocationString, CDCountry)
        End If
        If CDLocationString.EndsWith(", ") Then
            CDLocationString = CDLocationString.Substring(0, CDLocationString.Length - 2)
        End If
        ' DataInfoString is never empty, so only the website check decides whether it is added.
        ' With every part empty it is "(: , )", which the replacements below reduce step by step
        ' to "(, )", then "()", then "".
        DataInfoString = String.Format("({0}: {1}, {2})", CDLocationString, CDPublisher, Src.CDPublYear)
        If DataInfoString.Length > 0 And Src.DocumentTypeID <> v3DocTypeEnum.dtSourcesWebsite Then
            strPubl = String.Format("{0} {1}", strPubl, DataInfoString)
        End If
        ' Each replacement runs once, in this order, so later ones depend on what earlier ones
        ' leave behind.
        strPubl = strPubl.Replace("(: ", "(")
        strPubl = strPubl.Replace("  ", " ")
        strPubl = strPubl.Replace(", )", ")")
        strPubl = strPubl.Replace("()", "")
        strPubl = strPubl.Replace("(,", "(")

        'If there is an online location in cd info, add it here.
        If Src.Location.Length > 0 Then
            strPubl = String.Format("{0}, online <{1}>", strPubl, Src.Location)
        End If
        'If there is a call number in cd info, add it here.
        If Src.CDCallNumber.Length > 0 Then
            strPubl = String.Format("{0}, call number {1}", strPubl, Src.CDCallNumber)
        End If
        'If there is an item number in cd info, add it here.
        If Src.CDItemNumber.Length > 0 Then
            strPubl = String.Format("{0}, item number {1}", strPubl, Src.CDItemNumber)
        End If
        ' The credit line follows a full stop and two spaces.
        If Src.CreditLine.Length > 0 Then
            strPubl = String.Format("{0}.  {1}", strPubl, Src.CreditLine)
        End If
        Return strPubl.Trim()
    End Function
    ''' <summary>
    ''' Numbers outside 1 to 12, including 0 for an unset month, give "".
    ''' </summary>
    Private Function GetMonthNameByNumber(ByVal Month As Integer) As String
        Select Case Month
            Case 1
                Return "January"
            Case 2
                Return "February"
            Case 3
                Return "March"
            Case 4
                Return "April"
            Case 5
                Return "May"
            Case 6
                Return "June"
            Case 7
                Return "July"
            Case 8
                Return "August"
            Case 9
                Return "September"
            Case 10
                Return "October"
            Case 11
                Return "November"
            Case 12
                Return "December"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Writes to "Transfer.txt" through MCommon.OutputToLog and raises LogMessage. The event
    ''' carries the full text for information and warning entries and the error text for errors;
    ''' other priorities raise no event.
    ''' </summary>
    Private Sub WriteToLog(ByVal FullString As String, ByVal [Error] As String, ByVal e As ELogPriority)
        MCommon.OutputToLog(FullString, [Error], e, "Transfer.txt")

        'Also raise log message event so that client is notified on firehose
        If e = ELogPriority.Information Then
            RaiseEvent LogMessage(FullString, ELogPriority.Information)
        ElseIf e = ELogPriority.Error Then
            RaiseEvent LogMessage([Error], ELogPriority.Error)
        ElseIf e = ELogPriority.Warning Then
            RaiseEvent LogMessage(FullString, ELogPriority.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Counts tblBR rows for one owner ID and ID type, with both values formatted into the SQL
    ''' text. COUNT(*) gives 0 when no row matches.
    ''' </summary>
    Friend Function GetFileCount(ByVal idir As Integer, ByVal idtype As Integer) As Integer
        Dim comFile As OleDbCommand

        comFile = conMain.CreateCommand()
        comFile.CommandText = String.Format("SELECT COUNT(*) FROM tblBR WHERE IDIR={0} and IDTYPE={1}", idir.ToString(), idtype.ToString())
        Dim filecount As Integer = CType(comFile.ExecuteScalar(), Integer)
        If IsDBNull(filecount) Then
            filecount = 0
        End If
        Return filecount
    End Function

    ''' <summary>
    ''' Looks up the tblBP ID for an exact path using a parameter, so quotes in the path need no
    ''' doubling; Nothing is sent as "". Returns the first match's IDBP, or -1 when nothing matches
    ''' or the query fails. A failure is also logged and sets mbExportError.
    ''' </summary>
    Friend Function GetPathID(ByVal PicPath As String) As Integer
        Dim comGetPath As OleDbCommand
        Dim drGetPath As OleDbDataReader
        Dim PathID As Integer
        Dim sSQLstring As String

        Try
            'SQL String to get id of path
            comGetPath = Me.Connection.CreateCommand
            sSQLstring = "SELECT * FROM tblBP WHERE PicPath=?"
            comGetPath.CommandText = sSQLstring
            comGetPath.Parameters.AddWithValue("@PicPath", If(PicPath, ""))
            drGetPath = comGetPath.ExecuteReader

            While drGetPath.Read
                PathID = drGetPath.Item("IDBP")
                drGetPath.Close()
                Return PathID
            End While

            drGetPath.Close()
        Catch ex As Exception
            mbExportError = True
            MCommon.OutputToLog(String.Format("Error checking file path list ({0}) in Legacy.", PicPath), _
                                ex.Message, _
                                ELogPriority.Error, _
                                logfilename)
        End Try

        Return -1
    End Function

    ''' <summary>
    ''' Finds the tblST ID for a source type name, cut to 30 characters and trimmed, compared
    ''' without regard to case. When nothing matches, the title picks a fallback type. A title
    ''' containing "Census" (case-sensitive) tries any type containing CENSUS. For type
    ''' "Certificate", titles mentioning birth, death or marriage try VITAL, and otherwise baptism
    ''' or confirmation try CHURCH. Errors are logged, flagged and rethrown.
    ''' </summary>
    Private Function GetSourceTypeIndex(ByVal sType As String, ByVal sTitle As String) As Integer
        Dim index As Integer = 1
        Dim SQLString As String
        Dim comSourceType As OleDbCommand

        If sType.Length > IDERTYPE_INDIV_EVENTS Then sType = sType.Substring(0, IDERTYPE_INDIV_EVENTS)
        SQLString = "SELECT tblST.IDST FROM tblST WHERE UCASE(tblST.SrcType) = UCASE(?)"
        comSourceType = New OleDbCommand(SQLString, conMain)
        comSourceType.CommandText = SQLString
        comSourceType.Parameters.AddWithValue("@SrcType", sType.Trim())
        Try
            ' When no row matches, ExecuteScalar returns Nothing, which becomes 0. The fallbacks
            ' below try again on 0, and a 0 left after them is mapped to 1.
            index = comSourceType.ExecuteScalar()
            If index = 0 AndAlso sTitle.Contains("Census") Then
                ' Try again
                SQLString = "SELECT tblST.IDST FROM tblST WHERE UCASE(tblST.SrcType) LIKE ""%CENSUS%"""
                comSourceType = New OleDbCommand(SQLString, conMain)
                index = comSourceType.ExecuteScalar()
                If IsDBNull(index) Then index = 1
            Else
                If index = 0 AndAlso sType = "Certificate" Then
                    If sTitle.ToLower.Contains("birth") _
                     Or sTitle.ToLower.Contains("death") _
                     Or sTitle.ToLower.Contains("marriage") Then
                        ' Try again
                        SQLString = "SELECT tblST.IDST FROM tblST WHERE UCASE(tblST.SrcType) LIKE ""%VITAL%"""
                        comSourceType = New OleDbCommand(SQLString, conMain)
                        index = comSourceType.ExecuteScalar()
                        If IsDBNull(index) Then index = 1
                    Else
                        If sTitle.ToLower.Contains("baptism") Or sTitle.ToLower.Contains("confirmation") Then
                            ' Try again
                            SQLString = "SELECT tblST.IDST FROM tblST WHERE UCASE(tblST.SrcType) LIKE ""%CHURCH%"""
                            comSourceType = New OleDbCommand(SQLString, conMain)
                            index = comSourceType.ExecuteScalar()
                            If IsDBNull(index) Then index = 1
                        End If
                    End If
                End If
            End If
            If IsDBNull(index) OrElse index = 0 Then
                index = 1
            End If
        Catch ex As Exception
            mbExportError = True
            MCommon.OutputToLog(String.Format("GetSourceTypeIndex, SQL String: {0}", SQLString), _
                        ex.Message, _
                        ELogPriority.Error, _
                        logfilename)
            Throw ex
        End Try

        Return index
    End Function

    ''' <summary>
    ''' Inserts a trimmed type name, cut to 30 characters, into tblST and returns the new ID from
    ''' LegacyIdentityGet. Nothing or "" inserts nothing and returns 0. No existing-name check is
    ''' made here, so a name already in tblST is inserted again.
    ''' </summary>
    Private Function AddSourceType(ByVal sType As String) As Integer
        Dim sSQLstring As String
        Dim comAdd As OleDbCommand

        If String.IsNullOrEmpty(sType) Then Return 0

        sType = sType.Trim()
        If sType.Length > IDERTYPE_INDIV_EVENTS Then sType = sType.Substring(0, IDERTYPE_INDIV_EVENTS)

        sSQLstring = "INSERT INTO tblST(SrcType) VALUES(? )"

        comAdd = New OleDbCommand(sSQLstring, conMain)
        comAdd.Parameters.AddWithValue("@SrcType", sType)

        Try
            comAdd.ExecuteNonQuery()
        Catch ex As Exception
            mbExportError = True
            MCommon.OutputToLog(String.Format("AddSourceType, SQL String: {0}", sSQLstring), _
                        ex.Message, _
                        ELogPriority.Error, _
                        logfilename)
            Throw ex
        End Try

        If mbDocumentExportInProgress Then
            MCommon.OutputToLog(String.Format("Source type added: {0}", sType), _
                        "", _
                        ELogPriority.Information, _
                        logfilename)
        End If

        Return LegacyIdentityGet()
    End Function

    ''' <summary>
    ''' Returns the type names and fills idList with the matching IDs in the same order, so position
    ''' i in both lists is one tblST row. idList is cleared first.
    ''' </summary>
    Private Function GetSrcTypeList(ByRef idList As List(Of Integer)) As List(Of String)
        Dim comGetList As OleDbCommand
        Dim drGetList As OleDbDataReader
        Dim list As List(Of String) = New List(Of String)

        idList.Clear()
        comGetList = conMain.CreateCommand()
        comGetList.CommandText = "SELECT * FROM tblST"
        drGetList = comGetList.ExecuteReader
        While drGetList.Read
            list.Add(CStr(drGetList.Item("SrcType")))
            idList.Add(CInt(drGetList.Item("IDST")))
        End While
        drGetList.Close()

        Return list
    End Function

    ''' <summary>
    ''' Returns the fixed value 99999 without querying for Birth, Death, Christening, Baptism,
    ''' Burial, Buried and Marriage. With bForceUser, the "XXX" prefix makes those names miss the
    ''' Select Case so they are looked up in tblET like any other; the prefix is removed again
    ''' before the query. Names are cut to 100 characters, and no match gives 0.
    ''' </summary>
    Private Function GetEventTypeIndex(ByVal sType As String, Optional ByVal bForceUser As Boolean = False) As Integer
        Dim sSQLstring As String
        Dim comGetType As OleDbCommand
        Dim index As Integer = 0

        If sType.Length > 100 Then sType = sType.Substring(0, 100)

        If bForceUser Then sType = "XXX" & sType
        Select Case sType
            Case "Birth", "Death", "Christening", "Baptism", "Burial", "Buried", "Marriage"
                Return 99999
        End Select
        If bForceUser Then sType = sType.Replace("XXX", "")

        sSQLstring = "SELECT tblET.IDET FROM tblET WHERE tblET.EventType = ?"
        comGetType = New OleDbCommand(sSQLstring, conMain)
        comGetType.CommandText = sSQLstring
        comGetType.Parameters.AddWithValue("@EventType", sType.Trim())
        Try
            index = comGetType.ExecuteScalar()
            If IsDBNull(index) Then
                index = 0
            End If
        Catch ex As Exception
            mbExportError = True
            MCommon.OutputToLog(String.Format("GetEventTypeIndex, SQL String: {0}", sSQLstring), _
                        ex.Message, _
                        ELogPriority.Error, _
                        logfilename)
            Throw ex
        End Try

        Return index
    End Function

    ''' <summary>
    ''' Same as AddSourceType, but for tblET with a 100-character limit: returns the new IDET, or 0
    ''' for Nothing or "".
    ''' </summary>
    Private Function AddEventType(ByVal sType As String) As Integer
        Dim sSQLstring As String
        Dim comAdd As OleDbCommand

        If String.IsNullOrEmpty(sType) Then Return 0

        sType = sType.Trim()
        If sType.Length > 100 Then sType = sType.Substring(0, 100)

        sSQLstring = "INSERT INTO tblET(EventType) VALUES(? )"

        comAdd = New OleDbCommand(sSQLstring, conMain)
        comAdd.Parameters.AddWithValue("@EventType", sType)

        Try
            comAdd.ExecuteNonQuery()
        Catch ex As Exception
            mbExportError = True
            MCommon.OutputToLog(String.Format("Adding event type.  SQL String: {0}", sSQLstring), _
                        ex.Message, _
                        ELogPriority.Error, _
                        logfilename)
            Throw ex
        End Try

        If mbDocumentExportInProgress Then
            MCommon.OutputToLog(String.Format("Event Type added: {0}", sType), _
                        "", _
                        ELogPriority.Information, _
                        logfilename)
        End If

        Return LegacyIdentityGet()
    End Function

    ''' <summary>
    ''' Same as GetSrcTypeList for tblET: names and IDs come back in matching positions, and idList
    ''' is cleared first.
    ''' </summary>
    Private Function GetEvtTypeList(ByRef idList As List(Of Integer)) As List(Of String)
        Dim comGetList As OleDbCommand
        Dim drGetList As OleDbDataReader
        Dim list As List(Of String) = New List(Of String)

        idList.Clear()
        comGetList = conMain.CreateCommand()
        comGetList.CommandText = "SELECT * FROM tblET"
        drGetList = comGetList.ExecuteReader
        While drGetList.Read
            list.Add(CStr(drGetList.Item("EventType")))
            idList.Add(CInt(drGetList.Item("IDET")))
        End While
        drGetList.Close()

        Return list
    End Function

    ''' <summary>
    ''' Reads one tblIR row into the ByRef arguments. Surname and given name come back with quotes
    ''' doubled, ready for the double-quoted literals in UpdateMRRec. Gender 0, 1 and 2 map to "M",
    ''' "F" and "?"; any other value leaves sex as passed in. When no row matches, every argument
    ''' keeps its incoming value.
    ''' </summary>
    Private Sub getIRdetails(ByVal idir As Integer, _
            ByRef surname As String, _
            ByRef givenname As String, _
            ByRef sortdate As Integer, _
            ByRef sex As String, _
            ByRef idmrPref As Integer, _
            ByRef idmrParents As Integer)
        Dim comGet As OleDbCommand
        Dim drGet As OleDbDataReader
        Dim genderval As Integer

        comGet = conMain.CreateCommand()
        comGet.CommandText = String.Format("SELECT IDIR, Surname, GivenName, BirthSD, Gender, IDMRPref, IDMRParents " & _
                                            "FROM tblIR WHERE IDIR={0}", idir)
        drGet = comGet.ExecuteReader
        While drGet.Read
            surname = MCommon.QuoteDoubler(CStr(drGet.Item("Surname")))
            givenname = MCommon.QuoteDoubler(CStr(drGet.Item("GivenName")))
            sortdate = CInt(drGet.Item("BirthSD"))
            genderval = CInt(drGet.Item("Gender"))
            idmrPref = CInt(drGet.Item("IDMRPref"))
            idmrParents = CInt(drGet.Item("IDMRParents"))
            Select Case genderval
                Case 0
                    sex = "M"
                Case 1
                    sex = "F"
                Case 2
                    sex = "?"
            End Select
        End While
        drGet.Close()
    End Sub

    ''' <summary>
    ''' Returns True when tblCR links this person to this marriage and stores the link's IDCR. With
    ''' several rows, the last one read wins; with none, IDCR is left unchanged.
    ''' </summary>
    Private Function CR_Exists(ByVal idir As Integer, ByVal mrin As Integer, ByRef IDCR As Integer) As Boolean
        Dim comGet As OleDbCommand
        Dim drGet As OleDbDataReader
        Dim rc As Boolean = False

        comGet = conMain.CreateCommand()
        comGet.CommandText = String.Format("SELECT IDCR, IDIR, IDMR FROM tblCR WHERE (IDIR={0} AND IDMR={1})", idir, mrin)
        drGet = comGet.ExecuteReader()
        While drGet.Read()
            IDCR = drGet.Item("IDCR")
            rc = True
        End While
        drGet.Close()
        Return rc
    End Function

    ''' <summary>
    ''' Counts tblCR rows for one marriage. A query error is logged, sets mbExportError and returns
    ''' 0.
    ''' </summary>
    Friend Function GetCRCount(ByVal mrin As Integer) As Integer
        Dim comGet As OleDbCommand
        Dim crcount As Integer

        comGet = conMain.CreateCommand()
        Try
            comGet.CommandText = String.Format("SELECT COUNT(*) FROM tblCR WHERE IDMR={0}", mrin)
            crcount = CType(comGet.ExecuteScalar(), Integer)
            If IsDBNull(crcount) OrElse (crcount = 0) Then
                crcount = 0
            End If
        Catch ex As Exception
            mbExportError = True
            MCommon.OutputToLog("Error checking child-parent count in Legacy.", _
                                ex.Message, _
                                ELogPriority.Error, _
                                logfilename)
        End Try
        Return crcount
    End Function

    ''' <summary>
    ''' ptype is joined into the column name, so it must form a real tblMR column, such as "Husb"
    ''' for IDIRHusb or "Wife" for IDIRWife. A query error is logged, sets mbExportError and returns
    ''' 0.
    ''' </summary>
    Friend Function GetMRCount(ByVal idir As Integer, ByVal ptype As String) As Integer
        Dim comGet As OleDbCommand
        Dim crcount As Integer
        ' Get the Legacy IDMR for this event.
        comGet = conMain.CreateCommand()
        Try
            comGet.CommandText = String.Format("SELECT COUNT(*) FROM tblMR WHERE IDIR{0} = {1}", ptype, idir)
            crcount = CType(comGet.ExecuteScalar(), Integer)
            If IsDBNull(crcount) OrElse (crcount = 0) Then
                crcount = 0
            End If
        Catch ex As Exception
            mbExportError = True
            MCommon.OutputToLog("Error checking marriage count in Legacy.", _
                                ex.Message, _
                                ELogPriority.Error, _
                                logfilename)
        End Try
        Return crcount
    End Function

    ''' <summary>
    ''' Copies a person's current ID, surname, given name and BirthSD into one side of a tblMR row.
    ''' ptype picks the side: "Husb" sets IDIRHusb, HusbSurname, HusbGivenName and HusbBirthSD. The
    ''' details come from getIRdetails, so quotes in the names are already doubled. Success is
    ''' logged; a failure is logged, flagged and rethrown.
    ''' </summary>
    Private Sub UpdateMRRec(ByVal mrin As Integer, _
            ByVal idir As Integer, _
            ByVal ptype As String)

        Dim comUpdate As OleDbCommand
        Dim sSQLstring As String
        Dim nowDate As DateTime = DateTime.Now
        Dim datestamp As Integer
        Dim nowTime As String
        Dim surname As String = ""
        Dim givenname As String = ""
        Dim sortdate As Integer = 0
        Dim sex As String = ""
        Dim idmrPref As Integer = 0
        Dim idmrParents As Integer = 0

        datestamp = nowDate.Year * 10000 + nowDate.Month * 100 + nowDate.Day

        nowTime = nowDate.Hour.ToString("D2") & ":" & nowDate.Minute.ToString("D2")
        ' Always check for updated stuff...
        getIRdetails(idir, surname, givenname, sortdate, sex, idmrPref, idmrParents)

        sSQLstring = String.Format("UPDATE tblMR SET IDIR{0} = {1}, " & _
                                    "{0}Surname = ""{2}"", {0}GivenName = ""{3}"", {0}BirthSD = {4} " & _
                                    "WHERE IDMR = {5}", ptype, _
                                    idir.ToString(), _
                                    surname, _
                                    givenname, _
                                    sortdate.ToString(), _
                                    mrin.ToString())
        comUpdate = New OleDbCommand(sSQLstring, conMain)

        Try
            comUpdate.ExecuteNonQuery()
            MCommon.OutputToLog(String.Format("Marriage record updated for MRIN {0}  ({1}/{2}).", mrin, ptype, idir), _
                        "", ELogPriority.Information, logfilename)
        Catch ex As Exception
            mbExportError = True
            MCommon.OutputToLog(String.Format("Updating Indiv Vital event, SQL: {0}", sSQLstring), _
                        ex.Message, _
                        ELogPriority.Error, _
                        logfilename)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Reads both spouses of a marriage into the ByRef arguments. A spouse ID of 0 or less gives
    ''' surname "Unknown" and given name "". Returns True when at least one spouse has a positive
    ''' ID, and False when the row is missing or neither has one.
    ''' </summary>
    Private Function getMRdetails(ByVal mrin As Integer, _
            ByRef idirHusb As Integer, _
            ByRef snameHusb As String, _
            ByRef gnameHusb As String, _
            ByRef idirWife As Integer, _
            ByRef snameWife As String, _
            ByRef gnameWife As String) As Boolean
        Dim comGet As OleDbCommand
        Dim drGet As OleDbDataReader
        Dim rc As Boolean = False

        comGet = conMain.CreateCommand()
        comGet.CommandText = String.Format("SELECT IDIRHusb, HusbSurname, HusbGivenName, IDIRWife, WifeSurname, WifeGivenName " & _
                                            "FROM tblMR WHERE IDMR={0}", mrin)
        drGet = comGet.ExecuteReader
        While drGet.Read
            'Get the details of the marriage record's spouses
            idirHusb = CInt(drGet.Item("IDIRHusb"))
            If idirHusb > 0 Then
                snameHusb = CStr(drGet.Item("HusbSurname"))
                gnameHusb = CStr(drGet.Item("HusbGivenName"))
                rc = True
            Else
                snameHusb = "Unknown"
                gnameHusb = ""
            End If
            idirWife = CInt(drGet.Item("IDIRWife"))
            If idirWife > 0 Then
                snameWife = CStr(drGet.Item("WifeSurname"))
                gnameWife = CStr(drGet.Item("WifeGivenName"))
                rc = True
            Else
                snameWife = "Unknown"
                gnameWife = ""
            End If
        End While
        drGet.Close()
        Return rc
    End Function

    ''' <summary>
    ''' Finds the tblMR row with exactly this husband and this wife in those roles, stores its ID in
    ''' id and returns its IDMR. A couple stored the other way round is not found. With no match, it
    ''' returns -1 and leaves id unchanged.
    ''' </summary>
    Private Function GetMarriageEvent(ByVal idirHusb As Integer, _
            ByVal idirWife As Integer, _
            ByRef id As Integer) As Integer
        Dim comGet As OleDbCommand
        Dim drGet As OleDbDataReader
        Dim mrin As Integer = -1

        'Try to find the marriage by idir as the husb.
        comGet = conMain.CreateCommand()
        comGet.CommandText = String.Format("SELECT * FROM tblMR WHERE tblMR.IDIRHusb={0} AND tblMR.IDIRWife={1}", idirHusb, idirWife)
        drGet = comGet.ExecuteReader
        While drGet.Read
            id = drGet.Item("ID")
            mrin = CInt(drGet.Item("IDMR"))
            drGet.Close()
            Return mrin
        End While
        drGet.Close()
        Return mrin
    End Function

#End Region

#Region "Location Lookups"

    ''' <summary>
    ''' Rearranges a comma-separated place into the sort order set in tblHR. LocSortBy0 to
    ''' LocSortBy8 name the input part that fills each slot, slot i taking part i by default.
    ''' LocSortDir 1 emits the slots from 8 down to 0. Slots still holding "^" are skipped. With the
    ''' defaults, "A, B, C, D" stays "A, B, C, D" for direction 0 and becomes "D, C, B, A" for
    ''' direction 1.
    ''' </summary>
    Private Function GetSortLocation(ByVal loc As String) As String
        ' Get location default sort format from legacy...
        Dim index As Integer = 0
        Dim sortdir As Integer = 0
        Dim locpivots() As Integer = {0, 1, 2, 3, 4, 5, 6, 7, 8}
        Dim locparts() As String = {"^", "^", "^", "^", "^", "^", "^", "^", "^"}
        If mLegacyHROptions.ContainsKey("LocSortDir") Then
            Integer.TryParse(mLegacyHROptions("LocSortDir"), sortdir)
        End If
        If mLegacyHROptions.ContainsKey("LocSortBy0") Then
            Integer.TryParse(mLegacyHROptions("LocSortBy0"), locpivots(0))
        End If
        If mLegacyHROptions.ContainsKey("LocSortBy1") Then
            Integer.TryParse(mLegacyHROptions("LocSortBy1"), locpivots(1))
        End If
        If mLegacyHROptions.ContainsKey("LocSortBy2") Then
            Integer.TryParse(mLegacyHROptions("LocSortBy2"), locpivots(2))
        End If
        If mLegacyHROptions.ContainsKey("LocSortBy3") Then
            Integer.TryParse(mLegacyHROptions("LocSortBy3"), locpivots(3))
        End If
        If mLegacyHROptions.ContainsKey("LocSortBy4") Then
            Integer.TryParse(mLegacyHROptions("LocSortBy4"), locpivots(4))
        End If
        If mLegacyHROptions.ContainsKey("LocSortBy5") Then
            Integer.TryParse(mLegacyHROptions("LocSortBy5"), locpivots(5))
        End If
        If mLegacyHROptions.ContainsKey("LocSortBy6") Then
            Integer.TryParse(mLegacyHROptions("LocSortBy6"), locpivots(6))
        End If
        If mLegacyHROptions.ContainsKey("LocSortBy7") Then
            Integer.TryParse(mLegacyHROptions("LocSortBy7"), locpivots(7))
        End If
        If mLegacyHROptions.ContainsKey("LocSortBy8") Then
            Integer.TryParse(mLegacyHROptions("LocSortBy8"), locpivots(8))
        End If
        For index = 0 To 8
            Dim dummy As Integer = locpivots(index)
        Next
        ' Split keeps empty parts, so "A,,C" has three parts and the empty middle one is written
        ' out, giving "A, , C".
        Dim locsplit() As String = loc.Split(New String() {","}, StringSplitOptions.None)
        For index = 0 To locsplit.Length - 1
            ' A slot whose pivot is past the last part keeps "^" and is left out of the result.
            If locpivots(index) < locsplit.Length Then
                locparts(index) = locsplit(locpivots(index)).Trim()
            End If
        Next
        Dim locnew As New System.Text.StringBuilder
        Dim needcomma As Boolean = False
        For index = 0 To 8
            Dim sortPos As Integer
            If sortdir = 1 Then
                sortPos = Math.Abs(index - 8)
            Else
                sortPos = index
            End If
            If locparts(sortPos) <> "^" Then
                If needcomma Then
                    locnew.Append(", ")
                End If
                needcomma = True
                locnew.Append(locparts(sortPos))
            End If
        Next
        Return locnew.ToString()
    End Function

    ''' <summary>
    ''' Looks up tblLR by exact location text after cutting it to 255 characters and trimming.
    ''' Returns the first match's IDLR, 0 when none matches, and 0 after logging when the query
    ''' fails.
    ''' </summary>
    Private Function GetLocationID(ByVal location As String) As Integer
        Dim sSQLstring As String
        Dim ID As Integer = 0
        Dim comGet As OleDbCommand
        Dim dr As OleDbDataReader

        If location.Length > 255 Then location = location.Substring(0, 255)

        'SQL String "Get Location id
        sSQLstring = "SELECT * FROM tblLR WHERE [Location] = ?"
        comGet = New OleDbCommand(sSQLstring, conMain)
        comGet.Parameters.AddWithValue("@Location", location.Trim())

        Try
            dr = comGet.ExecuteReader()
            If dr.Read Then
                ID = CInt(dr.Item("IDLR"))
            End If
            dr.Close()
        Catch ex As Exception
            mbExportError = True
            MCommon.OutputToLog(String.Format("Get Location ID Error... SQL String: {0}", sSQLstring), _
                        ex.Message, _
                        ELogPriority.Error, _
                        logfilename)
            ID = 0
        End Try

        Return ID
    End Function

    ''' <summary>
    ''' Returns the existing tblLR ID for a location, or inserts the location with its sorted form
    ''' and the given Used value and returns the new ID. A new row whose identity reads as 0 returns
    ''' 1, and so does any error.
    ''' </summary>
    Private Function AddLocation(ByVal location As String, ByVal used As Integer) As Integer
        Dim ID As Integer = 0
        Dim sSQLstring As String = ""
        Dim comAdd As OleDbCommand
        Dim sortloc As String

        Try
            ' The text is cut before the lookup so that the searched and stored values are the
            ' same.
            LimitStringLength(location, 255)
            ID = GetLocationID(location)
            sortloc = GetSortLocation(location)
            ' For an Integer, comparing with Nothing is the same test as comparing with 0.
            If ID = Nothing OrElse ID = 0 Then
                ' Used is formatted into the SQL, while both texts go through parameters. OleDb
                ' binds parameters by position, so they must be added in the order of the ? marks.
                sSQLstring = String.Format("INSERT INTO tblLR(Location,SortedLocation,Used) VALUES(?,?,{0})", used)
                comAdd = New OleDbCommand(sSQLstring, conMain)
                comAdd.CommandText = sSQLstring
                comAdd.Parameters.AddWithValue("@Location", location)
                comAdd.Parameters.AddWithValue("@SortedLocation", sortloc)
                comAdd.ExecuteNonQuery()
                ID = LegacyIdentityGet()
                If ID = 0 Then
                    ID = 1
                End If
            End If
        Catch ex As Exception
            mbExportError = True
            MCommon.OutputToLog(String.Format("Adding Location.  SQL String: {0}", sSQLstring), _
                        ex.Message, _
                        ELogPriority.Error, _
                        logfilename)
            ID = 1
        End Try

        Return ID
    End Function
#End Region

End Class
