' Shared constants, enumerations, global state and helper routines for a genealogy-style data
' layer over OLE DB. Nearly every query runs on the data-access object held in gclsDAFenvalix, so
' that object must be created and its connection opened before most of these methods are called.
' tblSystem serves as a parameter/value store: the setters run an UPDATE, and some of them INSERT
' a blank row and repeat the UPDATE when no row was changed. Other routines build sortable date
' text and Soundex codes from user-entered strings, assemble location and name lists from
' dictionary and link tables, and fill report DataSets column by column when the matching column
' exists.
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports Fenvalix.Common

Public Module MCommon

#Region "Constants (copied from the Fenvalix.CLMain project)"
    ''' <summary>
    ''' MODULE_NAME and PROJECT_NAME go into the header of the exceptions RecordFind throws. The
    ''' *_TITLE constants start each line of the MsgBox texts built in the Catch blocks, for example
    ''' "Project Name: FENVALIX." then "Source: Type.Method" then "Description: message".
    ''' </summary>
    Private Const MODULE_NAME As String = "MCommon."

    Friend Const PROJECT_NAME As String = "FENVALIX."
    Public Const PROJECT_NAME_TITLE As String = "Project Name: "
    Public Const MODULE_NAME_TITLE As String = "Module Name: "
    Public Const SOURCE_TITLE As String = "Source: "
    Public Const DESC_TITLE As String = "Description: "
    ''' <summary>
    ''' Caption passed to MsgBox by every Catch block in this module.
    ''' </summary>
    Public Const ERROR_TITLE As String = "Error"

    Friend Const ERR_NO_SELECTED_ROW As String = "Please, select a row first."
    Friend Const ERR_TABLE_IS_EMPTY As String = "Table is empty."
    Friend Const ERR_CONNECTION_CLOSESD As String = "Connection to DB is closed."
    Friend Const ERR_CONNECTION_OPEN As String = "Connection to DB is open."
    Friend Const ERR_CONN_STR_LENGTH As String = "Connection String is zero length."
    Friend Const ERR_CONN_CANT_ESTAB As String = "Could not establish connection." & vbCrLf & vbTab & "Check connection string and server."
    Friend Const ERR_DA_TABLE_NAME_LENGTH As String = "Table name is zero length."
    Friend Const ERR_DA_SP_NAME_LENGTH As String = "Stored procedure name is zero length."
    Friend Const ERR_DA_INVALID_EXECTYPE As String = "Invalid execution type."
    Friend Const ERR_DA_CANT_EXEC_QUERY As String = "Could not execute DB query."
    ''' <summary>
    ''' Used by RecordFind when DataMember or ID has zero length.
    ''' </summary>
    Friend Const ERR_STRING_LENGTH As String = "Passed string is zero length."
    ''' <summary>
    ''' Used by RecordFind when DataSource is Nothing.
    ''' </summary>
    Friend Const ERR_OBJECT_IS_NOTHING As String = "Required object is Nothing."
    Friend Const ERR_FORM_DISPLAY As String = "Could not display form."
    Friend Const ERR_OPEN_FILE As String = "Could not open file."
    Friend Const ERR_IMAGE_CONVERT As String = "Could not convert image."

#End Region

#Region "Enumerations (copied from the Fenvalix.CLMain project)"

    ''' <summary>
    ''' Numbering starts at 1, so atUpdate is 2 and atDelete is 3; 0 is not a member.
    ''' </summary>
    Public Enum enmActionTypes
        atAdd = 1
        atUpdate
        atDelete
    End Enum

    Public Enum eTypeLogMessage As Integer
        Information = 1             'Just log the message, no reaction
        [Error]                           'Log the message and stop the sync operation
        Warning                     'Log the message but continue running
    End Enum

    Public Enum eTypeOperation As Integer
        Initialize = 1
        Upgrade
    End Enum

    ''' <summary>
    ''' The values are distinct powers of two, so several can be added into one Integer.
    ''' GetAvailableIDTypes returns such sums, and gbAvailableIDTypes starts at 1, the value of
    ''' None.
    ''' </summary>
    Public Enum eIDType
        None = 1
        RIN = 2
        UserRef = 4
        AFN = 8
        FSID = 16
    End Enum

    ''' <summary>
    ''' Unlike the other enums here, this one starts at 0.
    ''' </summary>
    Public Enum eRefType
        None = 0
        Document = 1
        Source = 2
        Repository = 3
    End Enum
    ''' <summary>
    ''' Member order is the index into FenvalixEventNames.
    ''' </summary>
    Public Enum FenvalixEventType
        Undeclared
        GenericEventType
        Birth
        Marriage
        Death
        Funeral
        Burial
        Occupation
        Religion
        Residence
        Immigration
        Naturalization
        Citizenship
        Census
        Deed
        PhysicalDescription
        SocSecNo
        School
        Land
        Bapt
        Chr
    End Enum

#End Region

    Friend gstrCurrentID As String

    ''' <summary>
    ''' Connection object for nearly every query below. Only GetLegacyDatabasePath,
    ''' GetLegacyDatabaseName and GetUseLegacy check that its connection is open; the others assume
    ''' it.
    ''' </summary>
    Friend gclsDAFenvalix As COLEDBDataAccess = Nothing
    Friend gclsDALegacy As COLEDBDataAccess = Nothing
    Friend gclsDAFenvalixOld As COLEDBDataAccess = Nothing
    Friend gbSyncFileRefType As eFileInterfaceType

    Private FindExcludes As Hashtable

    Friend gbSaveLayoutonExit As Boolean = True

    ''' <summary>
    ''' Prefix that GetShortFilePath replaces with "...\" and GetFullFilePath puts back; while it is
    ''' empty, paths are never shortened.
    ''' </summary>
    Friend gbFileRootDirectory As String = ""
    ''' <summary>
    ''' -1 means no prime sync file, the same value that SystemDBSyncFileSet stores for 0 and that
    ''' SystemDBSyncFileGet returns when nothing is stored.
    ''' </summary>
    Friend gbPrimeSyncFileID As Integer = -1
    Friend gbPrimeSyncFileName As String = "None"
    Friend gbPrimeSyncFileType As eFileInterfaceType = eFileInterfaceType.None
    Friend gbAlternateIDType As eIDType = eIDType.None
    Friend gbAvailableIDTypes As Integer = 1
    Friend gbExtSourceID As Integer = 0 '0 indictes not yet selected.
    Friend gstrUserName As String = ""
    Friend gbFilterInUse As Boolean = False
    ''' <summary>
    ''' Resolves the location IDs of a CommonLocs into names inside BuildDocLocation.
    ''' </summary>
    Friend glbDict As CBLDictionary = New CBLDictionary
    Public mbAsktoFillDetails As Boolean = True
    Public gdsMain As DataSet
    ''' <summary>
    ''' Folder used by OutputToLog, joined with a backslash and the file name.
    ''' </summary>
    Friend User_App_Data_Path As String = ""


    'Legacy related PUBLIC variables
    Public gblnIsLegacyPresent As Boolean 'Legacy program presence on the computer.
    ''' <summary>
    ''' Set by CheckLegacyVersion from tblHR, even when the version check then fails.
    ''' </summary>
    Public gblsLegacyDBVersion As String  'Identifies database version if Legacy db was opened
    Public gblsLegacyInstallPath As String ' If Legacy is present, stores install path.
    ''' <summary>
    ''' IsLegacyPresent fills this with the name of the registry subkey where InstallPath was found.
    ''' </summary>
    Public gblsLegacySWVersion As String 'stores legacy software version from registry, then database version.
    Public gblnIsLegacyInUse As Boolean

    '=== Public constants, variables and types added to support DB_Compare (Main module is not available)
    Public gRefIDType As eIDType = eIDType.None
    Public gRefFilePath As String = ""
    Public gRefFileID As Integer = "-1"
    Public gRefFileType As eFileInterfaceType = eFileInterfaceType.None
    Public gTargetIDType As eIDType = eIDType.None
    Public gintLastAddedRecordId As Integer = -1
    Public gstrInitialDirectory As String = ""

    ''' <summary>
    ''' Indexed by FenvalixEventType: Undeclared and GenericEventType map to "", Birth is index 2 and
    ''' Chr is index 20. Adding an enum member needs a name at the same index.
    ''' </summary>
    Public FenvalixEventNames() As String = {"", "", "Birth", "Marriage", "Death", "Funeral", "Burial", "Occupation", "Religion", "Residence", "Immigration", "Naturalization", "Citizenship", "Census", "Deed", "Physcial Description", "Soc. Sec. Number", "School", "Land", "Baptism", "Christening"}

    ''' <summary>
    ''' Each location level pairs a dictionary ID with a label. BuildDocLocation uses a level only
    ''' when its ID is above zero, and puts the label into the types list at the same index as the
    ''' name.
    ''' </summary>
    Public Structure CommonLocs
        Dim ParishID As Int32
        Dim ParishDesc As String
        Dim DistrictID As Int32
        Dim DistrictDesc As String
        Dim VillageID As Int32
        Dim VillageDesc As String
        Dim TownshipID As Int32
        Dim TownshipDesc As String
        Dim CityID As Int32
        Dim CityDesc As String
        Dim CountyID As Int32
        Dim CountyDesc As String
        Dim StateID As Int32
        Dim StateDesc As String
        Dim CountryID As Int32
        Dim CountryDesc As String
    End Structure

    Public Structure SourceReport
        Dim SourceID As Int32
        Dim LegacyID As Int32
        Dim Title As String
        Dim MPub As String
        Dim RollNum As String
        Dim DigitalFile As String
        Dim RepositoryID As Int32
        Dim Repository As String
    End Structure
    Public Structure Census
        Dim PersonalFileID As String
    End Structure

    ''' <summary>
    ''' Maps a sync file's stored type to a code made of eIDType values. A file ID of zero or less,
    ''' or a file with no stored type, gives eFileInterfaceType.None and 1. The type is also passed
    ''' back through syncFileRefType.
    ''' </summary>
    Public Function GetAvailableIDTypes(ByVal syncfileid As Integer, ByRef syncFileRefType As eFileInterfaceType) As Integer
        If syncfileid = 0 OrElse syncfileid < 0 Then
            syncFileRefType = eFileInterfaceType.None
            Return 1

        Else
            Dim sExec As String = String.Format("SELECT [SyncFileType] FROM tblSyncFile Where [FileID]={0}", syncfileid)
            Dim cmdSQL As OleDbCommand = New System.Data.OleDb.OleDbCommand(sExec, gclsDAFenvalix.Connection)
            Dim ReferrerResult As Object = cmdSQL.ExecuteScalar
            ' ExecuteScalar returns Nothing when no row matches. Nothing converts to 0, so a
            ' missing row and a DB null both take the ReferrerType = 0 branch.
            Dim ReferrerType As Integer = If(IsDBNull(ReferrerResult), 0, ReferrerResult)
            If ReferrerType = 0 Then
                'Set initial value if nothing is registered yet or row was removed
                syncFileRefType = eFileInterfaceType.None 'corresponds to FENVALIX type
                Return 1
            Else
                ' The integer is stored in the ByRef enum before the Select, so the caller
                ' receives it even when it matches no case and the result is 1.
                syncFileRefType = ReferrerType
                ' Each result equals a sum of eIDType values: 3 = None + RIN, 7 = None + RIN +
                ' UserRef, 31 = all five members.
                Select Case syncFileRefType
                    Case eFileInterfaceType.None
                        Return 1
                    Case eFileInterfaceType.Fenvalix
                        Return 3
                    Case eFileInterfaceType.Legacy
                        Return 31
                    Case eFileInterfaceType.RootsMagic
                        Return 31
                    Case eFileInterfaceType.TMG
                        Return 3
                    Case eFileInterfaceType.GEDCOM
                        Return 31
                    Case eFileInterfaceType.FHist
                        Return 7
                    Case eFileInterfaceType.FTM
                        Return 3
                    Case eFileInterfaceType.AncQuest
                        Return 31
                    Case Else
                        Return 1
                End Select
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the same fixed date with the time at noon, built fresh on each call.
    ''' </summary>
    Public Function GetDefDate() As Date
        Return New Date(1996, 1, 1, 12, 0, 0, 0)
    End Function

    ''' <summary>
    ''' DBNull, Nothing and "" all give ""; any other value goes through CStr and Trim, so "  abc "
    ''' returns "abc". The ByRef argument is never changed.
    ''' </summary>
    Public Function SetToString(ByRef sInput As Object) As String
        Dim sValue As String = ""
        If Not IsDBNull(sInput) AndAlso Not String.IsNullOrEmpty(sInput) Then
            sValue = CStr(sInput)
        End If
        Return sValue.Trim

    End Function

    ''' <summary>
    ''' Builds presize spaces, then s padded to fieldwidth, then postsize spaces. For example,
    ''' InsertString("42", 1, 2, 5) gives one space, three pad spaces, "42" and two spaces, eight
    ''' characters in total; with RightJustify False the pad spaces follow "42".
    ''' </summary>
    Public Function InsertString(ByVal s As String, ByVal presize As Integer, ByVal postsize As Integer, ByVal fieldwidth As Integer, Optional ByVal RightJustify As Boolean = True) As String
        Dim val As New Text.StringBuilder(Space(presize))
        ' When s is as long as fieldwidth or longer it is appended whole, with no padding and no
        ' truncation.
        If fieldwidth > s.Length Then
            If RightJustify Then
                val.Append(Space(fieldwidth - s.Length))
                val.Append(s)
            Else
                val.Append(s)
                val.Append(Space(fieldwidth - s.Length))
            End If
        Else
            val.Append(s)
        End If
        If postsize > 0 Then
            val.Append(Space(postsize))
        End If
        Return val.ToString
    End Function

    ''' <summary>
    ''' Builds a comma-separated place string, smallest unit first, and refills the two parallel
    ''' lists: evtLocList gets each resolved name and evtLocTypes gets the matching Desc label. With
    ''' only CityID and StateID set and doctype 1, the result is "City, State, ,", because a missing
    ''' country appends a bare comma.
    ''' </summary>
    Public Function BuildDocLocation(ByRef Locs As CommonLocs, ByRef evtLocList As ArrayList, ByRef evtLocTypes As ArrayList, ByVal doctype As Integer) As String
        evtLocList.Clear()
        evtLocTypes.Clear()
        Dim sb As New System.Text.StringBuilder
        Dim location As String
        Dim prevtest As Boolean = False

        If Locs.ParishID > 0 Then
            location = glbDict.GetDictString(Locs.ParishID, CBLDictionary.DictionaryModesEnum.dmParish).Trim
            evtLocList.Add(location)
            evtLocTypes.Add(Locs.ParishDesc)
            sb.Append(location)
            sb.Append(", ")
            prevtest = False
        End If
        If Locs.DistrictID > 0 Then
            location = glbDict.GetDictString(Locs.DistrictID, CBLDictionary.DictionaryModesEnum.dmDistrict).Trim
            evtLocList.Add(location)
            evtLocTypes.Add(Locs.DistrictDesc)
            sb.Append(location)
            sb.Append(", ")
            prevtest = False
        End If
        If Locs.VillageID > 0 Then
            location = glbDict.GetDictString(Locs.VillageID, CBLDictionary.DictionaryModesEnum.dmVillage).Trim
            evtLocList.Add(location)
            evtLocTypes.Add(Locs.VillageDesc)
            sb.Append(location)
            sb.Append(", ")
            prevtest = False
        End If
        ' For doctype 9 or 7 the township moves to after the city (handled further down); for
        ' every other doctype it comes before the city.
        If Locs.TownshipID > 0 And Not (doctype = 9 Or doctype = 7) Then
            location = glbDict.GetDictString(Locs.TownshipID, CBLDictionary.DictionaryModesEnum.dmTownship).Trim
            evtLocList.Add(location)
            evtLocTypes.Add(Locs.TownshipDesc)
            sb.Append(location)
            sb.Append(", ")
            prevtest = False
        End If
        If Locs.CityID > 0 Then
            location = glbDict.GetDictString(Locs.CityID, CBLDictionary.DictionaryModesEnum.dmCities).Trim
            evtLocList.Add(location)
            evtLocTypes.Add(Locs.CityDesc)
            sb.Append(location)
            sb.Append(", ")
            prevtest = False
        End If
        ' For doctype 9 or 7 a missing township still adds an empty ", " slot, so later parts keep
        ' their position in the string.
        If Locs.TownshipID > 0 And (doctype = 9 Or doctype = 7) Then
            location = glbDict.GetDictString(Locs.TownshipID, CBLDictionary.DictionaryModesEnum.dmTownship).Trim
            evtLocList.Add(location)
            evtLocTypes.Add(Locs.TownshipDesc)
            sb.Append(location)
            sb.Append(", ")
        ElseIf (doctype = 9 Or doctype = 7) Then
            sb.Append(", ")
        End If
        If Locs.CountyID > 0 Then
            location = glbDict.GetDictString(Locs.CountyID, CBLDictionary.DictionaryModesEnum.dmCounty).Trim
            evtLocList.Add(location)
            evtLocTypes.Add(Locs.CountyDesc)
            sb.Append(location)
            sb.Append(", ")
            prevtest = False
        End If
        If prevtest Then sb.Append(", ")
        If Locs.StateID > 0 Then
            location = glbDict.GetDictString(Locs.StateID, CBLDictionary.DictionaryModesEnum.dmState).Trim
            evtLocList.Add(location)
            evtLocTypes.Add(Locs.StateDesc)
            sb.Append(location)
            sb.Append(", ")
            prevtest = False
        End If
        If prevtest Then
            If Not (doctype = 9 Or doctype = 7) Then sb.Append(", ")
        End If
        ' A missing country becomes "Ireland" for doctype 9 or 7, with the fixed label "Country"
        ' in place of a Desc from Locs; other doctypes end with ",".
        If Locs.CountryID > 0 Then
            location = glbDict.GetDictString(Locs.CountryID, CBLDictionary.DictionaryModesEnum.dmCountry).Trim
            evtLocList.Add(location)
            evtLocTypes.Add(Locs.CountryDesc)
            sb.Append(location)
        ElseIf (doctype = 9 Or doctype = 7) Then
            location = "Ireland"
            evtLocList.Add(location)
            evtLocTypes.Add("Country")
            sb.Append("Ireland")
        Else
            sb.Append(",")
        End If
        location = sb.ToString
        ' Output made only of separators becomes "". With no IDs and doctype 1 the string is ",",
        ' which is cleared. With doctype 9 and no IDs it is ", Ireland", which is kept.
        If location.Trim = "," Or location = ", , " Or location = ", , , " Then location = ""
        Return location
    End Function

    ''' <summary>
    ''' Collects a person's alternate surnames: first the married names, then every surname
    ''' referenced by that person's rows in the 16 link tables. Names equal to the person's own
    ''' surname are left out, and duplicates are dropped ignoring case. Returns Nothing when the
    ''' person is not found.
    ''' </summary>
    Public Function GetNameForms(ByVal PersonID) As ArrayList
        Dim ResultArr As New ArrayList
        Dim NFSnID As Integer
        Dim NFGvID As Integer
        Dim NameForm As String
        Dim tbl As DataTable
        Dim dcarr(1) As DataColumn
        Dim row As DataRow
        Dim cmd As OleDbCommand
        Dim reader As OleDbDataReader
        Dim FileLink As String
        Dim ListOfLinks() As String = {
            "tblPeopleFileLink",
            "tblPeopleFileLinkAllCensus",
            "tblPeopleFileLinkCANCensus",
            "tblPeopleFileLinkCANCensus_A",
            "tblPeopleFileLinkCensusSubst",
            "tblPeopleFileLinkDocument",
            "tblPeopleFileLinkFORCensus",
            "tblPeopleFileLinkFRCensus",
            "tblPeopleFileLinkUKCensus",
            "tblPeopleFileLinkUSCensus",
            "tblPeopleFileLinkUSCensus_A",
            "tblPeopleFileLinkUSCensus_B",
            "tblPeopleFileLinkUSCensus_C",
            "tblPeopleFileLinkUSCensus_D",
            "tblPeopleFileLinkUSCensus_E",
            "tblPeopleFileLinkUSCensus_F"
            }

        Dim Persons As New CBLPeople
        Dim PersonData As CBLPeople.Person

        ' All of tblSurname is loaded once and keyed on SurnameID, so each link row is resolved
        ' with Rows.Find and no further query. row.Item(1) takes the surname text from the table's
        ' second column.
        Dim da As New OleDbDataAdapter("SELECT * FROM tblSurname", gclsDAFenvalix.Connection)
        tbl = New DataTable
        da.Fill(tbl)
        dcarr(0) = tbl.Columns.Item("SurnameID")
        tbl.PrimaryKey = dcarr

        cmd = gclsDAFenvalix.Connection.CreateCommand
        PersonData = Persons.PersonGet(PersonID)
        ' PersonGet signals "not found" with PersonID -1. Returning Nothing here, rather than an
        ' empty list, makes UpdateAltSurnames skip its update.
        If PersonData.PersonID = -1 Then Return Nothing

        PersonData.Surname = PersonData.Surname.Trim

        'copy the married names
        Dim delim() As String = {",", "|", ":", ";"}
        Dim mnames() As String = PersonData.MarriedNames.Split(delim, StringSplitOptions.RemoveEmptyEntries)
        Dim nm As String
        For Each nm In mnames
            nm = nm.Trim
            If nm <> PersonData.Surname Then
                If Not TestNameList(nm, ResultArr) Then ResultArr.Add(nm)
            End If

        Next nm

        ' One command object is reused for every table. Each reader is closed before the next
        ' ExecuteReader, because an OLE DB connection allows only one open reader.
        For Each FileLink In ListOfLinks

            If FileLink = "tblPeopleFileLinkDocumentxxxxxxxxxxxxx" Then
                cmd.CommandText = "SELECT [ID], [PersonID], [DocumentID], [DocumentTypeID], [SurnameID], [GivenID] FROM " _
                & FileLink & " WHERE ([PersonID]=" & PersonID.ToString & ") AND ([Primary]=TRUE OR [DocumentTypeID] In (13,19,20,21))"
            Else
                cmd.CommandText = "SELECT [ID], [PersonID], [DocumentID], [DocumentTypeID], [SurnameID], [GivenID] FROM " _
                & FileLink & " WHERE [PersonID]=" & PersonID.ToString
            End If
            reader = cmd.ExecuteReader

            While reader.Read
                ' Null IDs become 0 before the surname lookup.
                NFSnID = IIf(IsDBNull(reader("SurnameID")), 0, reader("SurnameID"))
                NFGvID = IIf(IsDBNull(reader("GivenID")), 0, reader("GivenID"))

                row = tbl.Rows.Find(NFSnID)
                If Not row Is Nothing Then
                    NameForm = IIf(IsDBNull(row.Item(1)), "", row.Item(1))
                    NameForm = NameForm.Trim
                    If NameForm.ToUpper <> PersonData.Surname.ToUpper Then
                        If Not TestNameList(NameForm, ResultArr) Then ResultArr.Add(NameForm)
                    End If
                End If

            End While
            reader.Close()
        Next
        Return ResultArr

    End Function

    ''' <summary>
    ''' Returns True when any entry equals name after trimming and uppercasing both; a linear scan
    ''' of the list.
    ''' </summary>
    Private Function TestNameList(ByVal name As String, ByRef namelist As ArrayList) As Boolean
        For Each nm As String In namelist
            If name.Trim.ToUpper = nm.Trim.ToUpper Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Writes the list from GetNameForms into tblPeople.AltSurnames, joined with " | ". If
    ''' GetNameForms returns Nothing, nothing is written.
    ''' </summary>
    Public Sub UpdateAltSurnames(ByVal PersonID)
        Dim ResultArr As ArrayList = GetNameForms(PersonID)
        If Not ResultArr Is Nothing Then
            Dim nm As String = ""
            If ResultArr.Count > 0 Then
                Dim ctr As Integer = 0
                For Each a As String In ResultArr
                    ' For example, {"Smyth", "Smith"} gives "Smyth | Smith". An empty list leaves
                    ' nm as "", which clears the column.
                    nm = IIf(ctr = 0, ResultArr(ctr), nm & " | " & ResultArr(ctr))
                    ctr += 1
                Next
            End If
            Dim cmd = gclsDAFenvalix.Connection.CreateCommand
            Try
                ' The value is placed in a double-quoted literal, so QuoteDoubler doubles any
                ' embedded double quote first.
                cmd.CommandText = "UPDATE tblPeople SET AltSurnames = " & Chr(34) & QuoteDoubler(nm) & Chr(34) & " WHERE PersonID = " & PersonID.ToString
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Looks up a row by PersonID in the first table of DataSource and returns it, or Nothing.
    ''' DataMember is only checked for length; the table searched is always Tables(0).
    ''' </summary>
    Public Function RecordFind(ByVal DataSource As DataSet, ByVal DataMember As String, _
                             ByVal ID As String) As DataRow
        If DataMember.Length = 0 Or ID.Length = 0 Then
            Throw New Exception(PROJECT_NAME_TITLE & PROJECT_NAME & vbCrLf & MODULE_NAME_TITLE & MODULE_NAME & vbCrLf & _
                                DESC_TITLE & ERR_STRING_LENGTH)
        End If

        If DataSource Is Nothing Then
            Throw New Exception(PROJECT_NAME_TITLE & PROJECT_NAME & vbCrLf & MODULE_NAME_TITLE & MODULE_NAME & vbCrLf & _
                                DESC_TITLE & ERR_OBJECT_IS_NOTHING)
        End If

        Dim dtTableToSearch As New DataTable
        Dim drRowIndex As Int32


        dtTableToSearch = DataSource.Tables(0)

        ' Setting Sort on the table's DefaultView changes that shared view, and the PersonID sort
        ' stays in place after this returns.
        dtTableToSearch.DefaultView.Sort = "PersonID asc"

        ' Find matches ID against the sort key and returns the row's index in the sorted view, or
        ' -1 when no row matches.
        drRowIndex = dtTableToSearch.DefaultView.Find(ID)

        If drRowIndex <> -1 Then
            'Row found. Returns this row
            Return dtTableToSearch.DefaultView(drRowIndex).Row
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds an AND-joined equality query from parallel name and value arrays. Values go in
    ''' unquoted, so text values must already carry their quotes. Example: ("tblPeople",
    ''' {"PersonID", "Sex"}, {"5", "'M'"}) gives "SELECT * FROM tblPeople WHERE [PersonID] = 5 AND
    ''' [Sex] = 'M'". iFieldValue needs at least as many entries as iFieldName.
    ''' </summary>
    Public Function RecordFind(ByVal iTableName As String, ByVal iFieldName() As String, _
     ByVal iFieldValue() As String) As Integer
        Dim ictr As Int64 = 0
        Dim strSQL As String = "SELECT * FROM " & iTableName & " WHERE "
        While ictr <> iFieldName.Length
            strSQL &= "[" & iFieldName(ictr) & "] = " & iFieldValue(ictr)
            If ictr < iFieldName.Length - 1 Then
                strSQL &= " AND "
            End If
            ictr += 1
        End While
        Dim ds As DataSet = gclsDAFenvalix.SQLExecute(strSQL)
        ' Returns the first column of the first matching row as an Integer, or 0 when no row
        ' matches.
        If ds.Tables(0).Rows.Count = 0 Then Return 0
        Return CType(ds.Tables(0).Rows(0)(0), Integer)
    End Function

    ''' <summary>
    ''' Returns the largest value in the first column of the first table, or 0 when that table has
    ''' no rows.
    ''' </summary>
    Public Function MaxIDGet(ByVal DataSet As DataSet) As Integer
        'Find and return MAX(ID) in the first column of the first table of the DS

        If DataSet.Tables(0).Rows.Count > 0 Then
            Dim ID As Integer
            ' Sorting the view descending puts the largest value first: IDs 3, 7 and 5 give 7.
            ' Sort is then set to "", which also drops any sort the caller had set on this view.
            DataSet.Tables(0).DefaultView.Sort = DataSet.Tables(0).Columns(0).ColumnName & " DESC"
            ID = CType(DataSet.Tables(0).DefaultView(0).Item(DataSet.Tables(0).Columns(0).ColumnName), Integer)
            DataSet.Tables(0).DefaultView.Sort = ""
            Return ID
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Delegates to CBLCommon.MaxIDGet for a lookup by table and column name.
    ''' </summary>
    Public Function MaxIDGet(ByVal TableName As String, ByVal IDColumnName As String) As Integer
        Return CBLCommon.MaxIDGet(TableName, IDColumnName)
    End Function

    ''' <summary>
    ''' Opens the given database file on its own data-access object and reads the Version setting
    ''' from tblHR. Returns True only when the first character of the version is "6" or higher as
    ''' text, so "6.1" and "7.0" pass and "5.2" fails.
    ''' </summary>
    Public Function CheckLegacyVersion(ByVal LegacyDbPath As String) As Boolean
        'Critical functions are within a try-catch-finally block
        Dim rslt As Boolean = False
        Dim legdb As New COLEDBDataAccess
        Try
            ' A separate object is used here, not one of the module's global connections, and it
            ' is closed in Finally whatever the outcome.
            legdb.ConnectionOpen("Provider=Microsoft.Jet.OLEDB.4.0;OLE DB Services = -2;Data Source = " & LegacyDbPath)
            Dim ds As DataSet = legdb.SQLExecute("Select Setting  from tblHR Where Item=" & Chr(34) & "Version" & Chr(34))
            If Not ds.Tables.Count = 0 Then
                If Not ds.Tables(0).Rows(0) Is Nothing Then
                    If Not IsDBNull(ds.Tables(0).Rows(0).Item(0)) Then
                        'check that version is 6 or higher
                        gblsLegacyDBVersion = ds.Tables(0).Rows(0).Item(0)
                        Dim s As String = gblsLegacyDBVersion.Substring(0, 1)
                        If s >= "6" Then rslt = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure, whether opening the file, running the query or reading a row that is
            ' not there, shows this message and returns False.
            MsgBox(PROJECT_NAME_TITLE & PROJECT_NAME & vbCrLf & SOURCE_TITLE & ex.TargetSite.ReflectedType.Name _
                   & "." & ex.TargetSite.Name & vbCrLf & DESC_TITLE & ex.Message, MsgBoxStyle.Critical, ERROR_TITLE)
            rslt = False

        Finally
            'Cleanup code
            If Not legdb.Connection.State = ConnectionState.Closed Then legdb.ConnectionClose()
            legdb = Nothing
        End Try
        Return rslt

    End Function

    ''' <summary>
    ''' Looks in HKLM for the key named in keypath, then under Wow6432Node. Returns True when some
    ''' subkey whose name contains "Legacy" has an InstallPath value. The install-path and version
    ''' globals are reset to empty only when the parent key is found.
    ''' </summary>
    Public Function IsLegacyPresent() As Boolean
        Dim keypath As String = "SOFTWARE\Millennia Corporation"


        Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(keypath)
        If regKey Is Nothing Then
            'Try 64-bit address
            keypath = "SOFTWARE\Wow6432Node\Millennia Corporation"
            regKey = Registry.LocalMachine.OpenSubKey(keypath)
        End If


        If Not regKey Is Nothing Then
            Dim subkeys() As String = regKey.GetSubKeyNames
            Dim LegacyFound As Boolean = False
            gblsLegacyInstallPath = String.Empty
            gblsLegacySWVersion = String.Empty
            ' Every matching subkey overwrites the globals, so the last one enumerated wins.
            ' gblsLegacySWVersion receives the subkey's name, not a value read from inside it.
            For Each a As String In subkeys
                If a.Contains("Legacy") Then
                    ' The path is rebuilt from keypath, so it follows whichever root, plain or
                    ' Wow6432Node, was opened above.
                    Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(keypath & "\" & a)
                    If Not key Is Nothing Then
                        If key.GetValue("InstallPath") IsNot Nothing Then
                            gblsLegacyInstallPath = key.GetValue("InstallPath")
                            gblsLegacySWVersion = a
                            LegacyFound = True
                        End If
                        key.Close()
                    End If
                End If
            Next
            regKey.Close()
            Return LegacyFound
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the LegacyDatabasePath value from tblSystem. Returns Nothing when the connection is
    ''' not open, the row is missing or the value is null. GetLegacyDatabaseName below follows the
    ''' same rules for LegacyDatabaseName.
    ''' </summary>
    Public Function GetLegacyDatabasePath() As String
        If gclsDAFenvalix.Connection.State = ConnectionState.Open Then
            Dim ds As DataSet = gclsDAFenvalix.SQLExecute("Select [Value] from tblSystem Where Parameter=" & Chr(34) & "LegacyDatabasePath" & Chr(34))
            If ds.Tables(0).Rows.Count > 0 Then
                If IsDBNull(ds.Tables(0).Rows(0)("Value")) Then Return Nothing
                Return CType(ds.Tables(0).Rows(0)("Value"), String)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function GetLegacyDatabaseName() As String
        If gclsDAFenvalix.Connection.State = ConnectionState.Open Then
            Dim ds As DataSet = gclsDAFenvalix.SQLExecute("Select [Value] from tblSystem Where Parameter=" & Chr(34) & "LegacyDatabaseName" & Chr(34))
            If ds.Tables(0).Rows.Count > 0 Then
                If IsDBNull(ds.Tables(0).Rows(0)("Value")) Then Return Nothing
                Return CType(ds.Tables(0).Rows(0)("Value"), String)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Stores the full path and its last backslash-separated part in two tblSystem rows. For
    ''' example, "C:\Data\family.fdb" stores that path and "family.fdb". Values go in double-quoted
    ''' literals through QuoteDoubler.
    ''' </summary>
    Public Sub SetLegacyDatabasePathName(ByVal LegacyDatabasePath As String)
        'splits full path to path and name
        'Set path in tblSystem
        'Set database name in tblSystem
        Dim arr() As String = LegacyDatabasePath.Split("\")
        Dim LegacyDatabaseName = arr(UBound(arr))
        Dim sb As String
        sb = "Update tblSystem SET [Value]=" & Chr(34) & QuoteDoubler(LegacyDatabasePath) & Chr(34) & " WHERE Parameter=" & Chr(34) & "LegacyDatabasePath" & Chr(34)
        ' These are plain UPDATEs; if the parameter rows do not exist, nothing is stored.
        ' SystemDBInfoSetValue, by contrast, inserts a missing row.
        gclsDAFenvalix.SQLExecuteNoQuery(sb)
        sb = "Update tblSystem SET [Value]=" & Chr(34) & QuoteDoubler(LegacyDatabaseName) & Chr(34) & " WHERE Parameter=" & Chr(34) & "LegacyDatabaseName" & Chr(34)
        gclsDAFenvalix.SQLExecuteNoQuery(sb)
    End Sub

    ''' <summary>
    ''' Reads the text that SetUseLegacy writes ("True" or "False") and converts it with CType.
    ''' Returns False when the connection is closed, the row is missing or the value is null.
    ''' </summary>
    Public Function GetUseLegacy() As Boolean
        If gclsDAFenvalix.Connection.State = ConnectionState.Open Then
            Dim ds As DataSet = gclsDAFenvalix.SQLExecute("Select [Value] from tblSystem Where Parameter=" & Chr(34) & "UseLegacy" & Chr(34))
            If ds.Tables(0).Rows.Count > 0 Then
                If IsDBNull(ds.Tables(0).Rows(0)("Value")) Then Return False
                Return CType(ds.Tables(0).Rows(0)("Value"), Boolean)
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Declared with no return type, so it returns an Object, and that value is always True.
    ''' </summary>
    Public Function SetUseLegacy(ByVal Value As Boolean)
        Dim sb As String = "Update tblSystem SET [Value]=" & Chr(34) & Value.ToString & Chr(34) & " WHERE Parameter=" & Chr(34) & "UseLegacy" & Chr(34)
        gclsDAFenvalix.SQLExecuteNoQuery(sb)
        Return True
    End Function

    ''' <summary>
    ''' Copies the event name from tblET into each row's "Event" column by matching EventID to IDET.
    ''' Runs only when the first table has an EventID column; it also needs an "Event" column to
    ''' write to. Rows with no match keep their old value.
    ''' </summary>
    Public Sub FillwithEvents(ByRef dsDataSet As DataSet)
        If dsDataSet.Tables(0).Columns.Contains("EventID") Then
            Dim strSQL As String = "SELECT IDET, EventType AS Event FROM tblET"
            Dim dsEventDetails As DataSet = gclsDAFenvalix.SQLExecute(strSQL)
            Dim cols(0) As DataColumn
            cols(0) = dsEventDetails.Tables(0).Columns("IDET")
            dsEventDetails.Tables(0).PrimaryKey = cols
            Dim I As Int32
            Dim drEventDetailsRow As DataRow
            For I = 0 To dsDataSet.Tables(0).Rows.Count - 1
                drEventDetailsRow = dsEventDetails.Tables(0).Rows.Find(dsDataSet.Tables(0).Rows(I).Item("EventID"))
                If drEventDetailsRow IsNot Nothing Then
                    dsDataSet.Tables(0).Rows(I).Item("Event") = drEventDetailsRow.Item("Event")
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Rewrites the "File" column of every row in place to the short form; GetFullFilePath turns
    ''' each value back. dsDataSet has no declared type, so these calls are late-bound.
    ''' </summary>
    Public Sub ShowShortFilePaths(ByRef dsDataSet)
        Dim ImagePersist As New CBLImage
        Dim I As Integer
        Dim strFullPath As String
        Dim drDataRow As DataRow

        'Convert the paths to a short form for display
        For I = 0 To dsDataSet.Tables(0).Rows.Count - 1
            drDataRow = dsDataSet.Tables(0).Rows(I)
            strFullPath = drDataRow("File")
            drDataRow("File") = GetShortFilePath(strFullPath)
        Next I
    End Sub

    ''' <summary>
    ''' ByRef is needed because the caller's variable is replaced by a new DataSet holding all of
    ''' tblAR sorted by AddrName. The first table is renamed "tblAR".
    ''' </summary>
    Public Sub FillwithAddresses(ByRef dsDataSet)
        Dim strSQL As String = "SELECT * FROM tblAR ORDER BY AddrName;"
        dsDataSet = gclsDAFenvalix.SQLExecute(strSQL)
        dsDataSet.Tables(0).TableName = "tblAR"
    End Sub
    ''' <summary>
    ''' Appends one entry to a log file in User_App_Data_Path, formatted by priority.
    ''' </summary>
    Public Sub OutputToLog(ByVal FullString As String, ByVal [Error] As String, ByVal e As Fenvalix.Common.ELogPriority, sFilename As String)
        'Abstracted code for all sub-processes

        Dim fs As FileStream
        ' An existing log is appended to; otherwise a new file is created.
        If IO.File.Exists(User_App_Data_Path & "\" & sFilename) Then
            fs = New FileStream(User_App_Data_Path & "\" & sFilename, FileMode.Append, FileAccess.Write, FileShare.Write)
        Else
            fs = New FileStream(User_App_Data_Path & "\" & sFilename, FileMode.Create, FileAccess.Write, FileShare.Write)
        End If

        Dim w As New StreamWriter(fs)

        ' Error writes the "Error message:" line even when [Error] is empty. Information and
        ' Warning write the second line only when it has text. Any other priority value writes
        ' nothing, but the file is still opened or created.
        Select Case e
            Case Fenvalix.Common.ELogPriority.Information
                w.WriteLine(FullString)
                If Not String.IsNullOrEmpty([Error]) Then w.WriteLine([Error])
            Case Fenvalix.Common.ELogPriority.Error
                w.Write("****** ERROR: ")
                w.WriteLine(vbTab & FullString)
                w.Write("Error message:")
                w.WriteLine(vbTab & [Error])
            Case Fenvalix.Common.ELogPriority.Warning
                w.Write("------ WARNING: ")
                w.WriteLine(vbTab & FullString)
                If Not String.IsNullOrEmpty([Error]) Then w.WriteLine([Error])
        End Select
        w.Flush()
        w.Close()
        fs.Close()
    End Sub

    ''' <summary>
    ''' True when any token, split on space / , . :, is exactly four digits. "12 mar 1850" gives
    ''' True; "mar 50" gives False.
    ''' </summary>
    Private Function HasYearPsn(ByVal adatestr As String) As Boolean
        Dim delim() As String = {" ", "/", ",", ".", ":"}
        Dim dtarr() = adatestr.Split(delim, StringSplitOptions.RemoveEmptyEntries)
        For Each dt As String In dtarr
            If dt.Length = 4 Then
                Dim ch() As Char = dt.ToCharArray
                If Char.IsDigit(ch(0)) AndAlso Char.IsDigit(ch(1)) AndAlso Char.IsDigit(ch(2)) AndAlso Char.IsDigit(ch(3)) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Chooses which side of a range separator to date. The caller has already checked that delimch
    ''' occurs in fullstr.
    ''' </summary>
    Private Function GetEvalStr(ByVal fullstr As String, ByVal delimch As String, ByRef othstr As String) As String
        Dim tststr As String = fullstr
        Dim ds As Integer = fullstr.IndexOf(delimch)
        tststr = fullstr.Substring(0, ds)
        ' An earlier part that holds a year is kept, and othstr is left as it was: "1850-1860"
        ' gives "1850".
        If HasYearPsn(tststr) Then
            Return tststr
        Else
            ' Otherwise the earlier part goes into othstr and the text after the delimiter's index
            ' is returned; "jan - mar 1850" gives " mar 1850", with othstr "jan ". When the
            ' delimiter is the last character, the whole string is returned.
            If fullstr.Length - 1 > ds Then
                othstr = tststr
                tststr = fullstr.Substring(ds + 1, fullstr.Length - ds - 1)
            Else
                tststr = fullstr
            End If
            Return tststr
        End If
    End Function

    ''' <summary>
    ''' Turns free-form date text into "yyyymmdd" so that dates sort correctly as strings; unknown
    ''' month or day become "00". Empty input, input with no four-digit year, and any exception give
    ''' "00000000". Three-letter month prefixes are matched, so "march" counts as month 03.
    ''' </summary>
    Public Function getSortDate(ByVal origuserdate As String) As String
        Dim delim() As String = {" ", "/", ",", ".", ":"}
        Dim sDate As String = ""
        Dim dtstr As String = origuserdate.ToLower

        Dim othdatestr As String = ""

        If String.IsNullOrEmpty(dtstr) Then
            Return "00000000"
        End If

        Try
            ' Range separators are handled in the order -, &, and, until. Each step works on
            ' whatever the step before left.
            If dtstr.Contains("-") Then
                'get first (preferred) date
                dtstr = GetEvalStr(dtstr, "-", othdatestr)
            End If
            If dtstr.ToLower.Contains("&") Then
                'get first (preferred) date
                dtstr = GetEvalStr(dtstr, "&", othdatestr)
            End If
            If dtstr.ToLower.Contains("and") Then
                'get first (preferred) date
                dtstr = GetEvalStr(dtstr, "and", othdatestr)
            End If
            If dtstr.ToLower.Contains("until") Then
                'get first (preferred) date
                dtstr = GetEvalStr(dtstr, "until", othdatestr)
            End If

            Dim res As Boolean = origuserdate.ToLower.StartsWith(dtstr)

            Dim datarr() As String = dtstr.Split(delim, StringSplitOptions.RemoveEmptyEntries)
            Dim otharr() As String = othdatestr.Split(delim, StringSplitOptions.RemoveEmptyEntries)
            Dim I As Integer = 0
            Dim Jint As Integer = -1
            Dim MonthInt As Integer = 0
            Dim YearPos As Integer = 0
            Dim MonthPos As Integer = -99
            Dim monthnames() = {"jan", "feb", "mar", "apr", "may", "jun", "jul", "aug", "sep", "oct", "nov", "dec"}
            ' The first token of exactly four digits is the year; Jint holds its index in datarr.
            For Each dt As String In datarr
                If dt.Length = 4 Then
                    Dim ch() As Char = dt.ToCharArray
                    If Char.IsDigit(ch(0)) AndAlso Char.IsDigit(ch(1)) AndAlso Char.IsDigit(ch(2)) AndAlso Char.IsDigit(ch(3)) Then
                        Jint = I
                        sDate = dt
                        Exit For
                    End If
                End If
                I += 1
            Next
            If Jint > -1 Then
                MonthInt = 1
                ' For each month name in turn, the token just before the year is tested, then the
                ' token two before. Matching is by prefix on lowercase text.
                For Each a As String In monthnames
                    If Jint > 0 AndAlso datarr(Jint - 1).StartsWith(a) Then
                        MonthPos = Jint - 1
                        Exit For
                    ElseIf Jint > 1 AndAlso datarr(Jint - 2).StartsWith(a) Then
                        MonthPos = Jint - 2
                        Exit For
                    End If
                    MonthInt += 1
                Next
                ' MonthInt reaches 13 only when the loop finished without a match; the search then
                ' looks at the token after the year.
                If MonthInt = 13 Then
                    'nothing found before the year. try for after
                    MonthInt = 1
                    For Each a As String In monthnames
                        If Jint + 1 < datarr.Length AndAlso datarr(Jint + 1).StartsWith(a) Then
                            MonthPos = Jint + 1
                            Exit For
                        End If
                        MonthInt += 1
                    Next
                End If
                ' A month in the last token of the earlier part of a range replaces the one found
                ' here. MonthPos drops below zero, so no day is taken. Example: "jan - mar
                ' 1850" gives "18500100".
                If othdatestr.Length > 0 Then
                    Dim OthMonthInt As Integer = 1
                    For Each a As String In monthnames
                        If otharr.Length > 0 AndAlso otharr(otharr.Length - 1).StartsWith(a) Then
                            'if exists, it should be in the last field
                            MonthPos = -1 * otharr.Length
                            MonthInt = OthMonthInt
                            Exit For
                        End If
                        OthMonthInt += 1
                    Next

                End If

                'set final month
                If MonthInt = 13 Then
                    ' With no month found anywhere, the result is the year plus "0000": "1850" and
                    ' "abt 1850" both give "18500000".
                    MonthInt = 0
                    Return sDate & "0000"
                End If
                ' ToString("00") pads the month to two digits, so March becomes "03".
                sDate &= MonthInt.ToString("00")
                Dim Iint As Integer = -1
                ' Day position depends on the month. If the month is right before the year, the
                ' day is the token before the month ("12 mar 1850" gives "18500312"). If the month
                ' is two before, the day is the token between month and year. If the month is
                ' after the year, the day is the token after it ("1850 mar 12").
                If MonthPos >= 0 Then
                    If MonthPos < Jint Then
                        If MonthPos = Jint - 1 Then
                            Iint = MonthPos - 1
                        Else
                            Iint = Jint - 1
                        End If
                    Else
                        Iint = MonthPos + 1
                        If Iint = datarr.Length Then Iint = -1
                    End If
                End If

                ' A day token is used only when it has at most two characters and is all digits.
                ' "5 mar 1850" gives "18500305"; "12th mar 1850" gives "18500300".
                If Iint > -1 Then
                    'see if appropriate value will fit
                    If datarr(Iint).Length <= 2 Then
                        'day before month. see if it's a number
                        Dim DayInt = 0
                        Dim ch() As Char = datarr(Iint)
                        If datarr(Iint).Length = 2 Then
                            If Char.IsDigit(ch(0)) AndAlso Char.IsDigit(ch(1)) Then
                                DayInt = Integer.Parse(datarr(Iint))
                                sDate &= DayInt.ToString("00")
                            Else
                                sDate &= "00"
                            End If
                        ElseIf Char.IsDigit(ch(0)) Then
                            DayInt = Integer.Parse(datarr(Iint))
                            sDate &= DayInt.ToString("00")
                        Else
                            sDate &= "00"
                        End If
                    Else
                        'set default value
                        sDate &= "00"
                    End If
                Else
                    'set default value
                    sDate &= "00"
                End If
            Else
                sDate = "00000000"
            End If
        Catch ex As Exception
            ' Exceptions inside the Try are shown to the user and not rethrown, so callers always
            ' get an eight-character string.
            MsgBox(PROJECT_NAME_TITLE & PROJECT_NAME & vbCrLf & SOURCE_TITLE & ex.TargetSite.ReflectedType.Name _
                   & "." & ex.TargetSite.Name & vbCrLf & DESC_TITLE & ex.Message _
                   & vbCrLf & "(While generating sorted date fields.)", MsgBoxStyle.Critical, ERROR_TITLE)
            sDate = "00000000"
        End Try

        Return sDate
    End Function

    ''' <summary>
    ''' With gbFileRootDirectory "C:\Fam\", "C:\Fam\img\a.jpg" becomes "...\img\a.jpg". Paths
    ''' outside the root, or any path while the root is empty, come back unchanged.
    ''' </summary>
    Public Function GetShortFilePath(ByVal fullPath As String) As String
        'Convert the full path to a short path for display on reports
        If gbFileRootDirectory <> "" And fullPath.StartsWith(gbFileRootDirectory) Then
            Return fullPath.Replace(gbFileRootDirectory, "...\")
        Else
            Return fullPath
        End If

    End Function


    ''' <summary>
    ''' Reverses GetShortFilePath: "...\img\a.jpg" becomes the root followed by "img\a.jpg". Strings
    ''' without the "...\" prefix are returned as they are.
    ''' </summary>
    Public Function GetFullFilePath(ByVal shortPath As String) As String
        'Convert a short path back to the full path
        If shortPath.StartsWith("...\") Then
            Return shortPath.Replace("...\", gbFileRootDirectory)
        Else
            Return shortPath
        End If

    End Function

    ''' <summary>
    ''' Walks the columns and compares each name with =; returns False for a table with no columns.
    ''' </summary>
    Private Function IsFieldExists(ByVal Table As DataTable, ByVal ColumnName As String) As Boolean
        For Each column As DataColumn In Table.Columns
            If column.ColumnName = ColumnName Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Writes the same DatabaseName and ReportTitle into every row of the first table, setting each
    ''' column only when it exists. ReportTitle defaults to "".
    ''' </summary>
    Public Sub FillDSWithDatabaseReportName(ByRef DS As DataSet, ByVal DatabaseName As String, Optional ByVal ReportTitle As String = "")
        Dim DatabaseNameFlag As Boolean = IsFieldExists(DS.Tables(0), "DatabaseName")
        Dim ReportTitleFlag As Boolean = IsFieldExists(DS.Tables(0), "ReportTitle")

        For Each Row As DataRow In DS.Tables(0).Rows
            If DatabaseNameFlag Then
                Row.Item("DatabaseName") = DatabaseName
            End If
            If ReportTitleFlag Then
                Row.Item("ReportTitle") = ReportTitle
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills each row's Location from tblLR by matching IDLR. Unmatched rows get "". The first
    ''' table must have both IDLR and Location columns.
    ''' </summary>
    Public Sub FillDSWithLocationNames(ByRef DS As DataSet)
        Dim strSQL As String = "SELECT IDLR, Location FROM tblLR"
        Dim dsLocations As DataSet = gclsDAFenvalix.SQLExecute(strSQL)
        Dim cols(0) As DataColumn
        cols(0) = dsLocations.Tables(0).Columns("IDLR")
        dsLocations.Tables(0).PrimaryKey = cols
        Dim I As Int32
        Dim drLocationsRow As DataRow
        For I = 0 To DS.Tables(0).Rows.Count - 1
            drLocationsRow = dsLocations.Tables(0).Rows.Find(DS.Tables(0).Rows(I).Item("IDLR"))
            If drLocationsRow IsNot Nothing Then
                DS.Tables(0).Rows(I).Item("Location") = drLocationsRow.Item("Location")
            Else
                DS.Tables(0).Rows(I).Item("Location") = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs only when an "Event" column exists, and reads EventID from each row. Unmatched rows
    ''' keep their value unless AddEmptyName is set, in which case they get "&lt;No Event Name&gt;".
    ''' </summary>
    Public Sub FillDSWithEventNames(ByRef DS As DataSet, Optional ByVal AddEmptyName As Boolean = False)
        If IsFieldExists(DS.Tables(0), "Event") Then
            Dim strSQL As String = "SELECT IDET, EventType AS Event FROM tblET"
            Dim dsEventDetails As DataSet = gclsDAFenvalix.SQLExecute(strSQL)
            Dim cols(0) As DataColumn
            cols(0) = dsEventDetails.Tables(0).Columns("IDET")
            dsEventDetails.Tables(0).PrimaryKey = cols
            Dim I As Int32
            Dim drEventDetailsRow As DataRow
            For I = 0 To DS.Tables(0).Rows.Count - 1
                drEventDetailsRow = dsEventDetails.Tables(0).Rows.Find(DS.Tables(0).Rows(I).Item("EventID"))
                If drEventDetailsRow IsNot Nothing Then
                    DS.Tables(0).Rows(I).Item("Event") = drEventDetailsRow.Item("Event")
                ElseIf AddEmptyName Then
                    DS.Tables(0).Rows(I).Item("Event") = "<No Event Name>"
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' For each row, looks up its source in tblSource, left-joined to tblAR for the repository
    ''' name, and copies fields into whichever target columns exist. MPub and CDNum both take
    ''' SrcMPub, RollNum and RollNumber take SrcRollNum, CallNum and CallNumber take SrcCallNum,
    ''' Title and SourceTitle take SourceTitle, and Evaluation takes SrcNote.
    ''' </summary>
    Public Sub FillDSWithSourceInfo(ByRef DS As DataSet)
        Dim SourceIDFlag As Boolean = IsFieldExists(DS.Tables(0), "SourceID")
        Dim MPubFlag As Boolean = IsFieldExists(DS.Tables(0), "MPub")
        Dim CDNumFlag As Boolean = IsFieldExists(DS.Tables(0), "CDNum")
        Dim RollNumFlag As Boolean = IsFieldExists(DS.Tables(0), "RollNum")
        Dim RollNumberFlag As Boolean = IsFieldExists(DS.Tables(0), "RollNumber")
        Dim CallNumFlag As Boolean = IsFieldExists(DS.Tables(0), "CallNum")
        Dim CallNumberFlag As Boolean = IsFieldExists(DS.Tables(0), "CallNumber")
        Dim RepositoryFlag As Boolean = IsFieldExists(DS.Tables(0), "Repository")
        Dim TitleFlag As Boolean = IsFieldExists(DS.Tables(0), "Title")
        Dim SourceTitleFlag As Boolean = IsFieldExists(DS.Tables(0), "SourceTitle")
        Dim DatabaseNameFlag As Boolean = IsFieldExists(DS.Tables(0), "DatabaseName")
        Dim EvaluationFlag As Boolean = IsFieldExists(DS.Tables(0), "Evaluation")
        Dim DocumentTypeIDFlag As Boolean = IsFieldExists(DS.Tables(0), "DocumentTypeID")

        If DS.Tables(0).Rows.Count > 0 Then
            For Each Row As DataRow In DS.Tables(0).Rows
                If Row IsNot Nothing Then
                    Dim SourceID As Int32
                    If SourceIDFlag Then
                        ' Without a SourceID column the query uses 0, and rows are changed only if
                        ' a source with ID 0 exists.
                        SourceID = Row.Item("SourceID")
                    Else
                        SourceID = 0
                    End If
                    Dim strSQL As String = "SELECT [tblSource].*, tblAR.AddrName FROM " & _
                           "tblSource LEFT JOIN tblAR ON " & _
                           "tblSource.IDAR = tblAR.IDAR WHERE " & _
                           "tblSource.SourceID=" & SourceID.ToString
                    ' One query runs per row, so the cost grows with the row count.
                    Dim dsSourceInfo As DataSet = gclsDAFenvalix.SQLExecute(strSQL)
                    If dsSourceInfo.Tables(0).Rows.Count > 0 Then
                        If MPubFlag Then
                            ' Appending "" turns a DBNull field into "" before it is stored.
                            Row.Item("Mpub") = dsSourceInfo.Tables(0).Rows(0).Item("SrcMPub") & ""
                        End If
                        If CDNumFlag Then
                            Row.Item("CDNum") = dsSourceInfo.Tables(0).Rows(0).Item("SrcMPub") & ""
                        End If
                        If RollNumFlag Then
                            Row.Item("RollNum") = dsSourceInfo.Tables(0).Rows(0).Item("SrcRollNum") & ""
                        End If
                        If RollNumberFlag Then
                            Row.Item("RollNumber") = dsSourceInfo.Tables(0).Rows(0).Item("SrcRollNum") & ""
                        End If
                        If CallNumFlag Then
                            Row.Item("CallNum") = dsSourceInfo.Tables(0).Rows(0).Item("SrcCallNum") & ""
                        End If
                        If CallNumberFlag Then
                            Row.Item("CallNumber") = dsSourceInfo.Tables(0).Rows(0).Item("SrcCallNum") & ""
                        End If
                        If RepositoryFlag Then
                            Row.Item("Repository") = dsSourceInfo.Tables(0).Rows(0).Item("AddrName") & ""
                        End If
                        If TitleFlag Then
                            Row.Item("Title") = dsSourceInfo.Tables(0).Rows(0).Item("SourceTitle") & ""
                        End If
                        If SourceTitleFlag Then
                            Row.Item("SourceTitle") = dsSourceInfo.Tables(0).Rows(0).Item("SourceTitle") & ""
                        End If
                        If EvaluationFlag Then
                            Row.Item("Evaluation") = dsSourceInfo.Tables(0).Rows(0).Item("SrcNote") & ""
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes each character's code as a decimal number, separated by commas: "AB" gives "65,66"
    ''' and "" gives "". A character whose code is above 255 makes Convert.ToByte throw
    ''' OverflowException.
    ''' </summary>
    Public Function EncodeXMLString(ByVal XMLString As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim I As Int32
        Dim bytCharNumber As Byte

        For Each ch As Char In XMLString.ToCharArray
            bytCharNumber = Convert.ToByte(ch)
            sb.Append(bytCharNumber & ",")
            I += 1
        Next
        Dim AltxtStr As String = sb.ToString
        ' Removes the comma left after the last code.
        If AltxtStr.EndsWith(",") Then AltxtStr = AltxtStr.Substring(0, AltxtStr.Length - 1)

        Return AltxtStr

    End Function

    ''' <summary>
    ''' Reverses EncodeXMLString: "65,66" gives "AB". Each comma-separated item must convert to a
    ''' Byte, so the input should be non-empty output of EncodeXMLString.
    ''' </summary>
    Public Function DecodeXMLString(ByVal XMLString As String) As String
        Dim arr() As String = XMLString.Split(",")

        Dim str As String = ""
        Dim ch As Char
        For Each item As String In arr
            ch = Convert.ToChar(CType(item, Byte))
            str &= ch
        Next

        Return str

    End Function

    'supports a generic facility for saving key value pairs
    Public Sub SystemDBInfoSetValue(ByVal param As String, ByVal value As String)
        ' Stores value under param in tblSystem and adds the row if it is missing; an empty param
        ' does nothing.
        If String.IsNullOrEmpty(param) Then Exit Sub
        ' Both strings sit inside single-quoted literals, so ApposDoubler doubles their
        ' apostrophes.
        Dim sqlstring As String = String.Format("UPDATE tblSystem SET [Value]='{0}' Where [Parameter]='{1}'", ApposDoubler(value), ApposDoubler(param))
        Try
            Dim I As Integer = gclsDAFenvalix.SQLExecuteNoQuery(sqlstring)
            ' Zero updated rows means the parameter does not exist yet: a row with an empty value
            ' is inserted, then the same UPDATE runs again. The INSERT uses double-quoted
            ' literals, so param goes through QuoteDoubler there.
            If I = 0 And Not String.IsNullOrEmpty(param) Then
                'record doesn't exist. Create it.
                sqlstring = String.Format("INSERT INTO tblSystem ([Parameter], [Value]) VALUES (""{0}"", """")", QuoteDoubler(param))
                gclsDAFenvalix.SQLExecute(sqlstring)
                sqlstring = String.Format("UPDATE tblSystem SET [Value]='{0}' Where [Parameter]='{1}'", ApposDoubler(value), ApposDoubler(param))
                gclsDAFenvalix.SQLExecuteNoQuery(sqlstring)
            End If
        Catch ex As Exception
            ' Errors are only shown to the user; the caller is not told that the value was not
            ' saved.
            MsgBox(PROJECT_NAME_TITLE & PROJECT_NAME & vbCrLf & SOURCE_TITLE & ex.TargetSite.ReflectedType.Name _
                   & "." & ex.TargetSite.Name & vbCrLf & DESC_TITLE & ex.Message, MsgBoxStyle.Critical, ERROR_TITLE)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the stored value for param, or "" when param is empty. When no row matches,
    ''' ExecuteScalar returns Nothing.
    ''' </summary>
    Public Function SystemDBInfoGet(ByVal param As String) As String
        If String.IsNullOrEmpty(param) Then
            Return ""
        Else
            Dim sqlstring As String = String.Format("SELECT [Value] FROM tblSystem Where [Parameter]='{0}'", ApposDoubler(param))
            Dim cmdSQL As OleDbCommand = New System.Data.OleDb.OleDbCommand(sqlstring, gclsDAFenvalix.Connection)
            Return cmdSQL.ExecuteScalar
        End If
    End Function

    ''' <summary>
    ''' 0 is stored as -1, the same "no prime file" value that SystemDBSyncFileGet returns. It uses
    ''' the same update, then insert and update pattern as SystemDBInfoSetValue.
    ''' </summary>
    Public Sub SystemDBSyncFileSet(ByVal SyncFileID As Integer)
        If SyncFileID = 0 Then SyncFileID = -1
        Dim sqlstring As String = String.Format("UPDATE tblSystem SET [Value]='{0}' Where [Parameter]='PrimeSyncFileID'", SyncFileID.ToString)
        Try
            Dim I As Integer = gclsDAFenvalix.SQLExecuteNoQuery(sqlstring)
            If I = 0 Then
                'record doesn't exist. Create it.
                sqlstring = String.Format("INSERT INTO tblSystem ([Parameter], [Value]) VALUES (""{0}"", """")", "PrimeSyncFileID")
                gclsDAFenvalix.SQLExecute(sqlstring)
                sqlstring = String.Format("UPDATE tblSystem SET [Value]='{0}' Where [Parameter]='PrimeSyncFileID'", SyncFileID.ToString)
                gclsDAFenvalix.SQLExecuteNoQuery(sqlstring)
            End If
        Catch ex As Exception
            MsgBox(PROJECT_NAME_TITLE & PROJECT_NAME & vbCrLf & SOURCE_TITLE & ex.TargetSite.ReflectedType.Name _
                   & "." & ex.TargetSite.Name & vbCrLf & DESC_TITLE & ex.Message, MsgBoxStyle.Critical, ERROR_TITLE)
        End Try

    End Sub

    'Get Sync file queue record for primary file
    Public Function SystemDBSyncFileGet(ByRef filepath As String, ByRef filetype As eFileInterfaceType) As Integer
        ' Returns the stored PrimeSyncFileID and passes back that file's path and type. -1, "None"
        ' and eFileInterfaceType.None are the results when no prime file is set.
        Dim sqlstring As String = "SELECT [Value] FROM tblSystem Where [Parameter]='PrimeSyncFileID'"
        Dim cmdSQL As OleDbCommand = New System.Data.OleDb.OleDbCommand(sqlstring, gclsDAFenvalix.Connection)
        Dim result As Object = cmdSQL.ExecuteScalar
        Dim sid As String
        ' A missing row gives Nothing, which is not DBNull; CStr(Nothing) is "", so it is treated
        ' as -1 too.
        If IsDBNull(result) Then
            sid = ""
        Else
            sid = CStr(result)
        End If
        If String.IsNullOrEmpty(sid) Then
            sid = "-1"               'there is no primary sync file
        End If
        ' Integer.Parse throws for stored text that is not a number, and nothing here catches it.
        Dim FileID As Integer = Integer.Parse(sid)
        If FileID > -1 Then
            sqlstring = String.Format("SELECT [SyncFilePath] FROM tblSyncFile WHERE [FileID]={0}", FileID.ToString)
            cmdSQL = New System.Data.OleDb.OleDbCommand(sqlstring, gclsDAFenvalix.Connection)
            result = cmdSQL.ExecuteScalar()
            If IsDBNull(result) Then
                filepath = ""
            Else
                filepath = CStr(result)
            End If
            ' "None" matches the default of gbPrimeSyncFileName.
            If String.IsNullOrEmpty(filepath) Then filepath = "None"
            sqlstring = String.Format("SELECT [SyncFileType] FROM tblSyncFile WHERE [FileID]={0}", FileID.ToString)
            cmdSQL = New System.Data.OleDb.OleDbCommand(sqlstring, gclsDAFenvalix.Connection)
            Dim inttype As Object
            inttype = cmdSQL.ExecuteScalar()
            If IsDBNull(inttype) Then
                filetype = eFileInterfaceType.None
            Else
                filetype = CType(inttype, eFileInterfaceType)
            End If
        Else
            filepath = "None"
            filetype = eFileInterfaceType.None
        End If
        Return FileID

    End Function

    ''' <summary>
    ''' Saves the alternate ID type under AlternateIDType, using the same update, then insert and
    ''' update pattern as SystemDBInfoSetValue.
    ''' </summary>
    Public Sub SystemDBAltIDTypeSet(ByVal AltIDType As Integer)
        If AltIDType = 0 Then AltIDType = 0
        Dim sqlstring As String = String.Format("UPDATE tblSystem SET [Value]='{0}' Where [Parameter]='AlternateIDType'", AltIDType.ToString)
        Try
            Dim I As Integer = gclsDAFenvalix.SQLExecuteNoQuery(sqlstring)
            If I = 0 Then
                'record doesn't exist. Create it.
                sqlstring = "INSERT INTO tblSystem ([Parameter], [Value]) VALUES (""AlternateIDType"", """")"
                gclsDAFenvalix.SQLExecute(sqlstring)
                sqlstring = String.Format("UPDATE tblSystem SET [Value]='{0}' Where [Parameter]='AlternateIDType'", AltIDType.ToString)
                gclsDAFenvalix.SQLExecuteNoQuery(sqlstring)
            End If
        Catch ex As Exception
            MsgBox(PROJECT_NAME_TITLE & PROJECT_NAME & vbCrLf & SOURCE_TITLE & ex.TargetSite.ReflectedType.Name _
                   & "." & ex.TargetSite.Name & vbCrLf & DESC_TITLE & ex.Message, MsgBoxStyle.Critical, ERROR_TITLE)
        End Try

    End Sub

    ''' <summary>
    ''' A missing or empty value gives 1, the value of eIDType.None. CInt throws for text that is
    ''' not numeric.
    ''' </summary>
    Public Function SystemDBAltIDTypeGet() As Integer
        Dim sqlstring As String = "SELECT [Value] FROM tblSystem Where [Parameter]='AlternateIDType'"
        Dim cmdSQL As OleDbCommand = New System.Data.OleDb.OleDbCommand(sqlstring, gclsDAFenvalix.Connection)
        Dim result As Object = cmdSQL.ExecuteScalar
        Dim s As String
        If IsDBNull(result) Then
            s = ""
        Else
            s = CStr(result)
        End If

        If String.IsNullOrEmpty(s) Then
            s = "1"               'there is no id type
        End If
        Return CInt(s)
    End Function
    ''' <summary>
    ''' Same pattern as SystemDBAltIDTypeSet, stored under ExtSourceIDType.
    ''' </summary>
    Public Sub SystemDBExtSrcIDTypeSet(ByVal AltIDType As Integer)
        If AltIDType = 0 Then AltIDType = 0
        Dim sqlstring As String = String.Format("UPDATE tblSystem SET [Value]='{0}' Where [Parameter]='ExtSourceIDType'", AltIDType.ToString)
        Try
            Dim I As Integer = gclsDAFenvalix.SQLExecuteNoQuery(sqlstring)
            If I = 0 Then
                'record doesn't exist. Create it.
                sqlstring = "INSERT INTO tblSystem ([Parameter], [Value]) VALUES (""ExtSourceIDType"", """")"
                gclsDAFenvalix.SQLExecute(sqlstring)
                sqlstring = String.Format("UPDATE tblSystem SET [Value]='{0}' Where [Parameter]='ExtSourceIDType'", AltIDType.ToString)
                gclsDAFenvalix.SQLExecuteNoQuery(sqlstring)
            End If
        Catch ex As Exception
            MsgBox(PROJECT_NAME_TITLE & PROJECT_NAME & vbCrLf & SOURCE_TITLE & ex.TargetSite.ReflectedType.Name _
                   & "." & ex.TargetSite.Name & vbCrLf & DESC_TITLE & ex.Message, MsgBoxStyle.Critical, ERROR_TITLE)
        End Try

    End Sub

    ''' <summary>
    ''' A missing or empty value gives 0, the same "not yet selected" value that gbExtSourceID
    ''' starts with.
    ''' </summary>
    Public Function SystemDBExtSrcIDTypeGet() As Integer
        Dim sqlstring As String = "SELECT [Value] FROM tblSystem Where [Parameter]='ExtSourceIDType'"
        Dim cmdSQL As OleDbCommand = New System.Data.OleDb.OleDbCommand(sqlstring, gclsDAFenvalix.Connection)
        Dim result As Object = cmdSQL.ExecuteScalar
        Dim s As String
        If IsDBNull(result) Then
            s = ""
        Else
            s = CStr(result)
        End If

        If String.IsNullOrEmpty(s) Then
            s = "0"               'there is no id type
        End If
        Return CInt(s)
    End Function
    ''' <summary>
    ''' Plain UPDATEs: if the DatabaseVersion or DateCreated rows are missing, nothing is stored.
    ''' </summary>
    Public Sub SystemDBInfoSet(ByVal SystemVersion As String, ByVal DateCreated As String)
        Dim strSQL As String = "UPDATE tblSystem SET [Value]='" & ApposDoubler(SystemVersion) & "' Where [Parameter]='DatabaseVersion'"
        gclsDAFenvalix.SQLExecuteNoQuery(strSQL)
        strSQL = "UPDATE tblSystem SET [Value]='" & ApposDoubler(DateCreated) & "' Where [Parameter]='DateCreated'"
        gclsDAFenvalix.SQLExecuteNoQuery(strSQL)

    End Sub

    ''' <summary>
    ''' Reads DatabaseVersion and DateCreated. A null value, or a missing row (CStr(Nothing) gives
    ''' ""), comes back as "".
    ''' </summary>
    Public Sub SystemDBInfoGet(ByRef DBVersion As String, ByRef DateCreated As String)
        Dim sqlstring As String = "SELECT [Value] FROM tblSystem Where [Parameter]='DatabaseVersion'"
        Dim cmdSQL As OleDbCommand = New System.Data.OleDb.OleDbCommand(sqlstring, gclsDAFenvalix.Connection)
        Dim result As Object = cmdSQL.ExecuteScalar
        If IsDBNull(result) Then
            DBVersion = ""
        Else
            DBVersion = CStr(result)
        End If

        sqlstring = "SELECT [Value] FROM tblSystem Where [Parameter]='DateCreated'"
        ' The same command is reused for the second read, with only its text changed.
        cmdSQL.CommandText = sqlstring
        Dim resultate As Object = cmdSQL.ExecuteScalar
        Dim datestr As String
        If IsDBNull(resultate) Then
            datestr = ""
        Else
            datestr = CStr(resultate)
        End If
        If String.IsNullOrEmpty(datestr) Then
            datestr = ""
        End If
        DateCreated = datestr


    End Sub

    ''' <summary>
    ''' Returns the Soundex of the whole name. For names starting with VAN or CON (three letters) or
    ''' DE, DI, LA or LE (two letters), it also passes back through altsoundex the code of the name
    ''' without that prefix. "VANDYKE" returns "V532" and sets altsoundex to "D200". altsoundex is
    ''' left untouched when there is no prefix or the name is too short.
    ''' </summary>
    Public Function GetSoundex(ByVal name As String, ByRef altsoundex As String) As String
        name = name.ToUpper
        If name.StartsWith("VAN") Or name.StartsWith("CON") Then
            If name.Length < 4 Then
                Return GetSoundex(name)
            End If
            Dim tests As String = name.Substring(3)
            altsoundex = GetSoundex(tests)
            Return GetSoundex(name)
        ElseIf name.StartsWith("DE") Or name.StartsWith("DI") Or name.StartsWith("LA") Or name.StartsWith("LE") Then
            ' A name that is exactly a two-letter prefix, such as "DE", has nothing left to code,
            ' so no alternate is set.
            If name.Length < 3 Then
                Return GetSoundex(name)
            End If
            Dim tests As String = name.Substring(2)
            altsoundex = GetSoundex(tests)
            Return GetSoundex(name)
        Else
            Return GetSoundex(name)
        End If


    End Function
    ''' <summary>
    ''' Keeps the first character as it is, then appends digit codes from TransFormChar. Callers
    ''' pass uppercase text, because lowercase letters code as 0. The first letter's code counts as
    ''' the previous code, so "Pfister" gives "P236" and "Robert" gives "R163".
    ''' </summary>
    Private Function GetSoundex(ByVal name As String) As String

        Dim fpos, len As Integer
        Dim prevcd, curcd As Integer
        Dim dblcd As Boolean
        Dim sb As New System.Text.StringBuilder

        len = name.Length
        dblcd = False
        If len = 0 Then Return ""
        curcd = 0

        sb.Append(name.Substring(0, 1))
        prevcd = TransFormChar(name.Substring(0, 1))

        ' A vowel or Y between two letters with the same code lets the code repeat, so "Tymczak"
        ' gives "T522". H and W clear that flag, so the same code on both sides of them is written
        ' once: "Ashcraft" gives "A261". Characters coded 0 are skipped and leave the flag as it
        ' was.
        For fpos = 1 To len - 1
            curcd = TransFormChar(name.Substring(fpos, 1))
            Select Case curcd
                Case 0
                Case -3
                    'suppressor
                    dblcd = True
                Case -2
                    'divider
                    dblcd = False
                Case -1
                    'suppressor if after prefix
                    dblcd = True
                Case 1 To 6
                    If curcd <> prevcd Then
                        sb.Append(curcd.ToString)
                        prevcd = curcd
                    Else
                        If dblcd Then
                            sb.Append(curcd.ToString)
                            prevcd = curcd
                        End If
                    End If
                    dblcd = False
            End Select

        Next fpos
        ' Padding with "0000" and keeping four characters makes every result exactly four long:
        ' "Lee" gives "L000".
        sb.Append("0000")

        Return sb.ToString.Substring(0, 4)

    End Function

    ''' <summary>
    ''' Takes one character: vowels give -3, H and W give -2, Y gives -1, consonants give their
    ''' Soundex digit 1 to 6, and any other character, lowercase letters included, gives 0.
    ''' </summary>
    Private Function TransFormChar(ByVal aString As String) As Integer
        Select Case aString
            Case "A", "E", "I", "O", "U"
                Return -3
            Case "H", "W"
                Return -2
            Case "Y"
                Return -1
            Case "B", "F", "P", "V"
                Return 1
            Case "C", "G", "J", "K", "Q", "S", "X", "Z"
                Return 2
            Case "D", "T"
                Return 3
            Case "L"
                Return 4
            Case "M", "N"
                Return 5
            Case "R"
                Return 6
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Left-pads to maxwidth: "42" becomes three spaces plus "42". Longer strings come back
    ''' unchanged, and Nothing or "" gives "".
    ''' </summary>
    Public Function PaddedStr(ByVal aStr As String, Optional ByVal maxwidth As Integer = 5) As String
        If String.IsNullOrEmpty(aStr) Then
            Return ""
        Else
            Return aStr.PadLeft(maxwidth)
        End If
    End Function

    ''' <summary>
    ''' Doubles every double quote so the text can sit inside a double-quoted SQL literal; Nothing
    ''' or "" gives "".
    ''' </summary>
    Public Function QuoteDoubler(ByVal astr As String) As String
        If String.IsNullOrEmpty(astr) Then
            Return ""
        Else
            If astr.IndexOf(Chr(34)) > -1 Then
                astr = astr.Replace(Chr(34), Chr(34) & Chr(34))
            End If
            Return astr
        End If
    End Function

    ''' <summary>
    ''' Doubles apostrophes for single-quoted SQL literals: O'Brien becomes O''Brien. Nothing or ""
    ''' gives "".
    ''' </summary>
    Public Function ApposDoubler(ByVal astr As String) As String
        Const apostrophe As Char = Chr(39)
        If String.IsNullOrEmpty(astr) Then
            Return ""
        Else
            If astr.IndexOf(apostrophe) > -1 Then
                astr = astr.Replace(apostrophe, apostrophe & apostrophe)
            End If
            Return astr
        End If
    End Function

    ''' <summary>
    ''' Returns its arguments as an array, a short way to build the name and value arrays that
    ''' RecordFind takes.
    ''' </summary>
    Public Function ParamsCreate(ByVal ParamArray iField() As String) As String()
        Return iField
    End Function

    Public Function FieldNameToParamName(ByVal FieldName As String) As String
        'Transform field name to SQL parameter name
        FieldName = FieldName.Replace(" ", "")
        FieldName = FieldName.Replace("#", "")
        FieldName = FieldName.Replace("/", "")
        FieldName = FieldName.Replace("-", "")
        FieldName = FieldName.Replace("+", "")
        FieldName = FieldName.Replace("?", "")
        FieldName = FieldName.Replace("'", "")
        FieldName = FieldName.Replace("&", "")
        FieldName = "@" & FieldName
        Return FieldName
    End Function

    ''' <summary>
    ''' Clears UpdateDate and UpdatedBy on both arguments before Equals, so two documents that
    ''' differ only in those fields compare as equal.
    ''' </summary>
    Public Function StructuresCompare(ByVal Structure1 As CBLDoc.Document, ByVal Structure2 As CBLDoc.Document) As Boolean
        Structure1.UpdateDate = Nothing
        Structure1.UpdatedBy = Nothing
        Structure2.UpdateDate = Nothing
        Structure2.UpdatedBy = Nothing
        Return Structure1.Equals(Structure2)
    End Function

    'Find last identity (Fenvalix record ID)
    Public Function FenvalixIdentityGet() As Integer
        ' @@IDENTITY returns the last autonumber generated on this connection, so call this on the
        ' same connection right after the INSERT. A value that is not numeric gives 0.
        Dim ds As New DataSet
        ds = gclsDAFenvalix.SQLExecute("Select @@IDENTITY")
        If IsNumeric(ds.Tables(0).Rows(0).Item(0)) Then
            Return CType(ds.Tables(0).Rows(0).Item(0), Integer)
        Else
            Return 0
        End If
    End Function

End Module
