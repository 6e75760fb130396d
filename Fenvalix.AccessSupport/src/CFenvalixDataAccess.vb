' Opens a Fenvalix Access database file through the Jet OLE DB provider and copies its data into
' the database the program already works on. Open and ConnectionOpen connect conMain and refuse a
' file whose DatabaseVersion the parser ranks too low. FillDTMgrDataSet then loads people, sources
' and several document-based tables into dsDataSet, which the person and source lookups search in
' memory. SetupLists reads each lookup list from conMain, compares it with the same table read
' through MCommon.gclsDAFenvalix, adds the values the current database lacks and keeps pairs of
' file ID and current ID in the trans maps that SetID reads. ImportPeople writes chosen people
' rows with fresh IDs, and progress and log text leave through the People events and WriteToLog.
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports Fenvalix.Common


''' <summary>
''' An instance serves one opened file: conMain, dsDataSet, dict and the trans maps are fields
''' shared by its methods. The order the code needs is Open first, then FillDTMgrDataSet before any
''' GetPersonBy or GetSourceBySrcID call, and SetupLists only while both conMain and
''' MCommon.gclsDAFenvalix are open. Close then ends the use of conMain.
''' </summary>
Public Class cFenvalixDataAccess
    Private Const MODULE_NAME As String = "CFenvalixDataAccess."
    ''' <summary>
    ''' Connection to the opened file, created once with the instance. ConnectionOpen only
    ''' configures it while its state is Closed, so calling Open again on an instance whose
    ''' connection is still open returns False instead of switching to the new file.
    ''' </summary>
    Private conMain As New OleDbConnection
    Friend mcomCommand As New OleDbCommand
    ''' <summary>
    ''' Replaced as a whole by each FillDTMgrDataSet call. The person lookups address its table at
    ''' index 0 directly, while GetSourceBySrcID finds its table by the name tblSource, so the load
    ''' order and the table names both matter.
    ''' </summary>
    Private dsDataSet As DataSet
    Private dsLists As DataSet
    'public event data
    Public Event PeopleStart(ByVal strMessage As String, ByVal PeopleAmount As Integer)
    ''' <summary>
    ''' PeopleStart, PeopleRowConverted and PeopleEnd report progress for both FillDTMgrDataSet and
    ''' SetupLists. FillDTMgrDataSet raises them with 0. SetupLists opens with a total of 23, passes
    ''' a step number after each list, and ends with PeopleEnd(23).
    ''' </summary>
    Public Event PeopleRowConverted(ByVal RowIndex As Integer)
    Public Event PeopleEnd(ByVal PeopleAmount As Integer)
    Public Event SourcesStart(ByVal strMessage As String, ByVal PeopleAmount As Integer)
    Public Event SourcesRowConverted(ByVal RowIndex As Integer)
    Public Event SourcesEnd(ByVal PeopleAmount As Integer)
    ''' <summary>
    ''' Raised by WriteToLog for Information, Warning and Error entries. For errors, the message
    ''' argument is the error text alone, not the sentence that names the failing record.
    ''' </summary>
    Public Event LogMessage(ByVal message As String, ByVal TypeMessage As ELogPriority)
    ' from CBL
    Private dict As CBLDictionary
    Private census As CBLCensus
    Private link As CBLLink
    Private docs As CBLDoc
    Private people As CBLPeople
    Private business As CBLBusiness
    Private image As CBLImage
    Private building As CBLBuilding
    Private mSyncFileID As Integer
    Private mbExportError As Boolean = False
    Private strFilePath As String
    Private logfilename As String = "Export.txt"
    Private mAdvancedImport As Integer = 0
    Private mAdvancedExport As Integer = 0
    ''' <summary>
    ''' Open sets this to eFileInterfaceType.Fenvalix before the connection is tried. The
    ''' ExtFileType property can overwrite it afterwards without any effect on conMain.
    ''' </summary>
    Private mExtFileType As modOpenDatabase.eFileInterfaceType

    ''' <summary>
    ''' Open sets the backing field only after File.Exists succeeds. Assigning the property directly
    ''' just stores the text and does not reconnect conMain.
    ''' </summary>
    Public Property FilePath() As String
        Get
            Return strFilePath
        End Get
        Set(ByVal value As String)
            strFilePath = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this replaces what the lookups search. A replacement DataSet must keep a people
    ''' table with UniqueID and LinkedID columns at index 0, and a table named tblSource, or the
    ''' lookups return their not-found results or throw from Select.
    ''' </summary>
    Public Property DataSet() As DataSet
        Get
            Return dsDataSet
        End Get
        Set(ByVal value As DataSet)
            dsDataSet = value
        End Set
    End Property
    Public Property SyncFileID() As Integer
        Get
            Return mSyncFileID
        End Get
        Set(ByVal value As Integer)
            mSyncFileID = value
        End Set
    End Property
    Public Property ExportError() As Boolean
        Get
            Return mbExportError
        End Get
        Set(ByVal value As Boolean)
            mbExportError = value
        End Set
    End Property
    ''' <summary>
    ''' Only stores the name. WriteToLog always writes to Transfer.txt, whatever this property
    ''' holds.
    ''' </summary>
    Public Property ExportFileName() As String
        Get
            Return logfilename
        End Get
        Set(ByVal value As String)
            logfilename = value
        End Set
    End Property

    Public Property ExtFileType() As modOpenDatabase.eFileInterfaceType
        Get
            Return Me.mExtFileType
        End Get
        Set(ByVal value As modOpenDatabase.eFileInterfaceType)
            Me.mExtFileType = value
        End Set
    End Property

    ''' <summary>
    ''' Each map goes from an ID in the opened file to the ID of the same value in the current
    ''' database. SetupLists recreates the lookup maps and seeds each one with the pair 0 to 0.
    ''' SetID reads them and falls back to 0 when a key is missing.
    ''' </summary>
    Private transBusiness As Dictionary(Of Integer, Integer)
    Private transCities As Dictionary(Of Integer, Integer)
    Private transCountry As Dictionary(Of Integer, Integer)
    Private transCounty As Dictionary(Of Integer, Integer)
    Private transDistrict As Dictionary(Of Integer, Integer)
    Private transDocuments As Dictionary(Of Integer, Integer)
    Private transEstab As Dictionary(Of Integer, Integer)
    Private transEvents As Dictionary(Of Integer, Integer)
    Private transFarm As Dictionary(Of Integer, Integer)
    Private transGiven As Dictionary(Of Integer, Integer)
    Private transLocations As Dictionary(Of Integer, Integer)
    Private transName As Dictionary(Of Integer, Integer)
    Private transNationality As Dictionary(Of Integer, Integer)
    Private transOccupation As Dictionary(Of Integer, Integer)
    Private transParish As Dictionary(Of Integer, Integer)
    Private transPeople As Dictionary(Of Integer, Integer)
    Private transPhotoFiles As Dictionary(Of Integer, Integer)
    Private transPlace As Dictionary(Of Integer, Integer)
    Private transReligion As Dictionary(Of Integer, Integer)
    Private transRepos As Dictionary(Of Integer, Integer)
    Private transRelation As Dictionary(Of Integer, Integer)
    Private transRole As Dictionary(Of Integer, Integer)
    Private transSource As Dictionary(Of Integer, Integer)
    Private transState As Dictionary(Of Integer, Integer)
    Private transStreet As Dictionary(Of Integer, Integer)
    Private transSubject As Dictionary(Of Integer, Integer)
    Private transSurname As Dictionary(Of Integer, Integer)
    Private transTownship As Dictionary(Of Integer, Integer)
    Private transVillage As Dictionary(Of Integer, Integer)
    Private trans1880EF As Dictionary(Of Integer, Integer)
    Private transItemType As Dictionary(Of Integer, Integer)
    Private transMediaType As Dictionary(Of Integer, Integer)
    Private transBuildingType As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Shares conMain once ConnectionOpen has opened it. It is given the connection before the
    ''' version check, so a file refused by that check leaves it holding the same, now closed,
    ''' connection.
    ''' </summary>
    Private mDAFenvalix As COLEDBDataAccess = New COLEDBDataAccess

    ''' <summary>
    ''' Returns False without changing any state when the path does not exist. Otherwise it records
    ''' the path and the file type first, so FilePath and ExtFileType hold the new values even when
    ''' ConnectionOpen then refuses the file.
    ''' </summary>
    Public Function Open(ByVal filepath As String) As Boolean
        If Not File.Exists(filepath) Then
            ' The dialog is modal, so Open does not return False until the user closes it.
            System.Windows.MessageBox.Show(String.Format("{0}" & vbCrLf & "Does not exist.", filepath), "Data File Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            Return False
        End If
        strFilePath = filepath
        mExtFileType = modOpenDatabase.eFileInterfaceType.Fenvalix
        ' Open's result is exactly what ConnectionOpen reports. That includes False for an empty
        ' connection string, an already open connection or a file version that is too old.
        Open = ConnectionOpen(ConnectionString(filepath))
    End Function
    ''' <summary>
    ''' Returns True only when conMain was Closed, opened with the given string and holds a
    ''' DatabaseVersion the parser accepts. An empty string or a connection that is not Closed
    ''' returns False without connecting. Exceptions raised while opening, querying or parsing are
    ''' rethrown to the caller.
    ''' </summary>
    Private Function ConnectionOpen(ByVal Connectionstring As String) As Boolean
        Dim strVersion As String
        Dim strSQL As String
        Dim bFenvalixFile As Boolean
        If Connectionstring.Length = 0 Then
            Return False
        End If
        ' Only a Closed connection is reconfigured, because OleDbConnection does not allow
        ' ConnectionString to change while the connection is open. Any other state falls through
        ' to the Else branch and returns False.
        If conMain.State = ConnectionState.Closed Then
            conMain.ConnectionString = Connectionstring
            Try
                conMain.Open()
                ' mDAFenvalix is handed conMain itself, so closing conMain affects it too.
                mDAFenvalix.Connection = conMain
                strVersion = ""
                ' The version lives in one row of tblSystem, keyed by the Parameter column, and is
                ' read from its Value column.
                strSQL = "SELECT [Value] FROM tblSystem Where [Parameter]='DatabaseVersion'"
                ' ExecuteScalar returns the first column of the first row, here the Value of the
                ' DatabaseVersion row.
                strVersion = New OleDbCommand(strSQL, conMain).ExecuteScalar
                ' A DBNull in Value is turned into an empty string, so the parser receives text
                ' rather than DBNull.
                If IsDBNull(strVersion) Then
                    strVersion = ""
                End If
                bFenvalixFile = False
                Dim v2ver As modVersionInfo.eFenvalixVersion = modVersionInfo.ClzVersionParser(strVersion)
                ' A file the parser ranks below v348, or as eFenvalixVersion.v99, is refused. Or
                ' evaluates both comparisons.
                If v2ver < modVersionInfo.eFenvalixVersion.v348 Or v2ver = modVersionInfo.eFenvalixVersion.v99 Then
                    bFenvalixFile = False
                Else
                    bFenvalixFile = True
                End If
                ' A refused file gets a dialog and its connection closed before False is returned.
                ' No DataSet or map is touched, so the instance keeps whatever an earlier load
                ' left.
                If Not bFenvalixFile Then
                    System.Windows.MessageBox.Show("Fenvalix file needs to be upgraded to version 3 or better." & vbCrLf & "Open with the Fenvalix program (as primary file) first.", "Old Fenvalix File Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                    ' Close rather than Dispose leaves conMain in the Closed state, so a later
                    ' Open on the same instance can try another file.
                    conMain.Close()
                    Return False
                End If

            Catch ex As Exception
                ' When the failure comes after conMain.Open succeeded, the connection stays open,
                ' and a later ConnectionOpen call on it takes the Else branch and returns False.
                Throw ex
            End Try
        Else
            Return False
        End If
        ConnectionOpen = True
    End Function

    ''' <summary>
    ''' Builds a Jet 4.0 OLE DB connection string from the path alone, with no password or mode
    ''' options. The file is therefore opened with the provider's defaults.
    ''' </summary>
    Private Function ConnectionString(ByVal iFileDataBaseName As String) As String
        ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & iFileDataBaseName
    End Function
    ''' <summary>
    ''' Returns True whenever ConnectionClose does not throw. A failure is rethrown to the caller
    ''' rather than turned into False.
    ''' </summary>
    Public Function Close() As Boolean
        ConnectionClose()
        Return True
    End Function
    ''' <summary>
    ''' Closes conMain only when it is not already Closed, then disposes it in either case. Any
    ''' exception from Close or Dispose is rethrown.
    ''' </summary>
    Public Sub ConnectionClose()
        Try
            If conMain.State <> ConnectionState.Closed Then conMain.Close()
            conMain.Dispose()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Function ConnectionStateGet() As ConnectionState
        Try
            Return conMain.State
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function GetDBVersion() As String
        Return ""

    End Function
    Public Function FillRefDataSet() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Rebuilds dsDataSet from the opened file as seven tables, added in a fixed order so that
    ''' indexes 0 to 6 are tblPeople, tblSource, tblDocuments, tblImages, tblBusinesses,
    ''' tblBuildings and tblResearch. Returns False with a dialog when conMain is not open. An OLE
    ''' DB or other exception is rethrown, leaving dsDataSet holding only the tables filled before
    ''' the failure.
    ''' </summary>
    Public Function FillDTMgrDataSet() As Boolean
        Dim RecommandPeople As OleDbCommand = New OleDbCommand
        Dim RecommandSource As OleDbCommand = New OleDbCommand
        Dim RecommandDocuments As OleDbCommand = New OleDbCommand
        Dim RecommandImages As OleDbCommand = New OleDbCommand
        Dim RecommandBusiness As OleDbCommand = New OleDbCommand
        Dim RecommandBuilding As OleDbCommand = New OleDbCommand
        Dim RecommandResearch As OleDbCommand = New OleDbCommand
        Try
            ' The DataSet is replaced before the connection check. A False return therefore leaves
            ' an empty DataSet, and the person and source lookups then return their not-found
            ' results.
            dsDataSet = New System.Data.DataSet
            ' OrElse stops at Nothing, so State is only read on an existing connection.
            If conMain Is Nothing OrElse conMain.State <> ConnectionState.Open Then
                MsgBox("Project Name: FENVALIX." & ControlChars.CrLf & _
                "Source: Fenvalix database access." & ControlChars.CrLf & _
                "Description: Connection not opened.", MsgBoxStyle.Critical, "Error")
                Return False
            End If
            ' Progress for this load is only PeopleStart, one PeopleRowConverted after the people
            ' table, and PeopleEnd after the last table. PeopleEnd is not raised when an exception
            ' leaves the method.
            RaiseEvent PeopleStart("", 0)
            'get people
            RecommandPeople.Parameters.Clear()
            RecommandPeople.CommandType = CommandType.Text
            RecommandPeople.Connection = conMain
            ' UniqueID and LinkedID are both copies of PersonID, so both lookups find the same row
            ' for the same number. GivenT joins prefix, given name and suffix: Prefix "Dr", Given
            ' "Anna" and Suffix "Jr" give "Dr Anna, Jr", and with empty Prefix and Suffix it is
            ' just "Anna". In Access SQL a Null Given makes the + chain Null, so GivenT is then
            ' Null.
            RecommandPeople.CommandText = "SELECT *, PersonID as UniqueID, PersonID as LinkedID, IIf([tblPeople]![Prefix]>'',[tblPeople]![Prefix]+' ','')+[tblPeople]![Given]+IIf([tblPeople]![Suffix]>'',', '+[tblPeople]![Suffix],'') AS GivenT FROM(tblPeople) ORDER BY Surname, Given"
            Dim dtrPeopleAdapter As New OleDbDataAdapter(RecommandPeople)
            dsDataSet.Tables.Add(New DataTable)
            ' Filling an empty DataTable creates its columns from the query result. The table is
            ' named only afterwards, so lookups by name work after this line.
            dtrPeopleAdapter.Fill(dsDataSet.Tables(0))
            ' The DataSet names match the source tables for people, sources and documents. Images,
            ' businesses, buildings and research get new names, which callers must use instead of
            ' the file's table names.
            dsDataSet.Tables(0).TableName = "tblPeople"
            RaiseEvent PeopleRowConverted(0)

            ' SOURCES
            RecommandSource.Parameters.Clear()
            RecommandSource.CommandType = CommandType.Text
            RecommandSource.Connection = conMain
            ' Source Author is the article author's name when ArticleAuthorID finds a tblName row;
            ' otherwise it is the publisher's name found through PublisherID in the second copy of
            ' tblName. With neither name, the column is Null, which GetSourceBySrcID turns into an
            ' empty string. Source Name and Source Title both repeat SourceTitle for callers that
            ' read either column.
            RecommandSource.CommandText = "SELECT tblSource.*, tblSource.SourceTitle as [Source Name], tblSource.SourceTitle AS [Source Title], iif(tblName.Name IS NULL,tblName_1.Name,tblName.Name) AS [Source Author], tblDocumentType.DocumentType AS [Document Type] FROM tblName AS tblName_1 RIGHT JOIN ((tblSource LEFT JOIN tblDocumentType ON tblSource.DocumentTypeID=tblDocumentType.DocumentTypeID) LEFT JOIN tblName ON tblSource.ArticleAuthorID=tblName.NameID) ON tblName_1.NameID=tblSource.PublisherID ORDER BY tblSource.SourceTitle"
            Dim dtrSourceAdapter As New OleDbDataAdapter(RecommandSource)
            dsDataSet.Tables.Add(New DataTable)
            ' Index 1 follows from this being the second table added. GetSourceBySrcID does not
            ' rely on the index, because it finds the table by the name set on the next line.
            dtrSourceAdapter.Fill(dsDataSet.Tables(1))
            dsDataSet.Tables(1).TableName = "tblSource"

            ' DOCUMENTS
            RecommandDocuments.Parameters.Clear()
            RecommandDocuments.CommandType = CommandType.Text
            RecommandDocuments.Connection = conMain
            ' Only documents whose DocumentTypeID lies in one of three ranges are kept; the
            ' BETWEEN bounds are inclusive. For example, type 93 is kept, while 94, 100 and 135
            ' are left out.
            RecommandDocuments.CommandText = "SELECT * FROM tblDocuments WHERE (((DocumentTypeID BETWEEN 6 AND 93) OR (DocumentTypeID BETWEEN 103 AND 126)) OR (DocumentTypeID BETWEEN 138 AND 140))"
            Dim dtrDocumentAdapter As New OleDbDataAdapter(RecommandDocuments)
            dsDataSet.Tables.Add(New DataTable)
            dtrDocumentAdapter.Fill(dsDataSet.Tables(2))
            dsDataSet.Tables(2).TableName = "tblDocuments"

            'PHOTOS
            RecommandImages.Parameters.Clear()
            RecommandImages.CommandType = CommandType.Text
            RecommandImages.Connection = conMain
            ' Every row of tblPhotoFiles is loaded, with no filter, and exposed under the name
            ' tblImages.
            RecommandImages.CommandText = "SELECT * FROM tblPhotoFiles"
            Dim dtrImagesAdapter As New OleDbDataAdapter(RecommandImages)
            dsDataSet.Tables.Add(New DataTable)
            dtrImagesAdapter.Fill(dsDataSet.Tables(3))
            dsDataSet.Tables(3).TableName = "tblImages"

            ' Businesses 
            RecommandBusiness.Parameters.Clear()
            RecommandBusiness.CommandType = CommandType.Text
            RecommandBusiness.Connection = conMain
            RecommandBusiness.CommandText = "SELECT * FROM tblBusiness"
            Dim dtrBusinessAdapter As New OleDbDataAdapter(RecommandBusiness)
            dsDataSet.Tables.Add(New DataTable)
            dtrBusinessAdapter.Fill(dsDataSet.Tables(4))
            ' Businesses come straight from tblBusiness, unfiltered, under the plural table name
            ' tblBusinesses.
            dsDataSet.Tables(4).TableName = "tblBusinesses"


            'BUILDINGS
            RecommandBuilding.Parameters.Clear()
            RecommandBuilding.CommandType = CommandType.Text
            RecommandBuilding.Connection = conMain
            ' Buildings are tblDocuments rows with DocumentTypeID 1. This value lies outside the
            ' three ranges loaded into tblDocuments, so no row appears in both tables.
            RecommandBuilding.CommandText = "SELECT * FROM tblDocuments WHERE [DocumentTypeID] = 1"
            Dim dtrBuildingAdapter As New OleDbDataAdapter(RecommandBuilding)
            dsDataSet.Tables.Add(New DataTable)
            dtrBuildingAdapter.Fill(dsDataSet.Tables(5))
            dsDataSet.Tables(5).TableName = "tblBuildings"

            'RESEARCH LOG
            RecommandResearch.Parameters.Clear()
            RecommandResearch.CommandType = CommandType.Text
            RecommandResearch.Connection = conMain
            ' Research entries are tblDocuments rows with DocumentTypeID 135, which is also
            ' outside the three document ranges. The building, research and document tables
            ' therefore hold disjoint rows.
            RecommandResearch.CommandText = "SELECT * FROM tblDocuments WHERE [DocumentTypeID] = 135"
            Dim dtrResearchAdapter As New OleDbDataAdapter(RecommandResearch)
            dsDataSet.Tables.Add(New DataTable)
            dtrResearchAdapter.Fill(dsDataSet.Tables(6))
            dsDataSet.Tables(6).TableName = "tblResearch"
            RaiseEvent PeopleEnd(0)

        Catch exOle As System.Data.OleDb.OleDbException
            Throw exOle
        Catch ex As Exception
            Throw ex
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Returns a Person built from the first people row whose UniqueID matches. When dsDataSet is
    ''' Nothing, holds no table or has no matching row, the result is a new Person whose UniqueID is
    ''' an empty string, which is how the caller can tell that nothing was found.
    ''' </summary>
    Public Function GetPersonByUniqueID(UniqueID As String) As CBLPeople.Person
        Dim result As CBLPeople.Person
        Dim row As DataRow
        result = New CBLPeople.Person
        result.UniqueID = ""
        ' Both checks are needed: dsDataSet is Nothing before the first FillDTMgrDataSet call, and
        ' it is empty after a load refused for a closed connection.
        If Not (dsDataSet Is Nothing) Then
            If dsDataSet.Tables.Count > 0 Then
                Dim rows() As DataRow
                ' The argument is placed into the filter unquoted, so it must be a numeric
                ' literal. For example, "42" gives "UniqueID = 42", which matches the row whose
                ' PersonID is 42. An empty or non-numeric string makes Select throw.
                rows = dsDataSet.Tables(0).Select("UniqueID = " & UniqueID)
                If rows.Length > 0 Then
                    row = rows(0)
                    ' IIf evaluates both branches before choosing one. Each column named here must
                    ' therefore exist in table 0, even when its value is DBNull; a DBNull value
                    ' becomes an empty string.
                    result.UniqueID = IIf(IsDBNull(row("UniqueID")), "", row("UniqueID"))
                    result.LinkedID = IIf(IsDBNull(row("LinkedID")), "", row("LinkedID"))
                    result.Given = IIf(IsDBNull(row("Given")), "", row("Given"))
                    result.Surname = IIf(IsDBNull(row("Surname")), "", row("Surname"))
                    result.Prefix = IIf(IsDBNull(row("Prefix")), "", row("Prefix"))
                    result.Suffix = IIf(IsDBNull(row("Suffix")), "", row("Suffix"))
                    result.MarriedNames = IIf(IsDBNull(row("MarriedNames")), "", row("MarriedNames"))
                    ' The year columns are copied as they stand, with DBNull replaced by an empty
                    ' string, so each year property receives either the stored value or "".
                    result.BirthYear = IIf(IsDBNull(row("BirthYear")), "", row("BirthYear"))
                    result.MarriageYear = IIf(IsDBNull(row("MarriageYear")), "", row("MarriageYear"))
                    result.DeathYear = IIf(IsDBNull(row("DeathYear")), "", row("DeathYear"))
                    ' These fields are not read from the row and are cleared, unlike ImportPeople,
                    ' which copies AltSurnames from its row.
                    result.AlternatePersonID = ""
                    result.AltSurnames = ""
                    result.AFN = ""
                    result.RefNo = ""
                    result.FSID = ""
                    ' The update stamp is today's date and the user name held in
                    ' MCommon.gstrUserName, not the values stored in the file.
                    result.UpdateDate = Now.Date
                    result.UpdatedBy = MCommon.gstrUserName
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same result rules as GetPersonByUniqueID, but the match is on LinkedID. Since the loaded
    ''' table fills LinkedID from PersonID too, both methods return the same person for the same
    ''' number.
    ''' </summary>
    Public Function GetPersonByLinkedID(LinkedID As String) As CBLPeople.Person
        Dim result As CBLPeople.Person
        Dim row As DataRow
        result = New CBLPeople.Person
        result.UniqueID = ""
        If Not (dsDataSet Is Nothing) Then
            If dsDataSet.Tables.Count > 0 Then
                Dim rows() As DataRow
                ' As in the UniqueID lookup, the argument is placed into the filter unquoted and
                ' must be a numeric literal, such as "42" giving "LinkedID = 42".
                rows = dsDataSet.Tables(0).Select("LinkedID = " & LinkedID)
                If rows.Length > 0 Then
                    row = rows(0)
                    result.UniqueID = IIf(IsDBNull(row("UniqueID")), "", row("UniqueID"))
                    result.LinkedID = IIf(IsDBNull(row("LinkedID")), "", row("LinkedID"))
                    result.Given = IIf(IsDBNull(row("Given")), "", row("Given"))
                    result.Surname = IIf(IsDBNull(row("Surname")), "", row("Surname"))
                    result.Prefix = IIf(IsDBNull(row("Prefix")), "", row("Prefix"))
                    result.Suffix = IIf(IsDBNull(row("Suffix")), "", row("Suffix"))
                    result.MarriedNames = IIf(IsDBNull(row("MarriedNames")), "", row("MarriedNames"))
                    result.BirthYear = IIf(IsDBNull(row("BirthYear")), "", row("BirthYear"))
                    result.MarriageYear = IIf(IsDBNull(row("MarriageYear")), "", row("MarriageYear"))
                    result.DeathYear = IIf(IsDBNull(row("DeathYear")), "", row("DeathYear"))
                    result.AlternatePersonID = ""
                    result.AltSurnames = ""
                    result.AFN = ""
                    result.RefNo = ""
                    result.FSID = ""
                    result.UpdatedBy = MCommon.gstrUserName
                    result.UpdateDate = Now.Date
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Writes one new person to the current database for each row in checkedRows, in list order.
    ''' The rows need the column set of the loaded tblPeople table, including the aliased UniqueID
    ''' and LinkedID and the AltSurnames column.
    ''' </summary>
    Public Sub ImportPeople(ByRef checkedRows As List(Of DataRow), attached As Boolean)
        Dim row As DataRow
        Dim people As New CBLPeople
        Dim person As CBLPeople.Person
        Dim i As Integer
        i = 1
        ' An empty list writes nothing. A row missing one of the columns read below throws, and
        ' that stops the loop after the earlier rows were already added.
        For Each row In checkedRows
            person = New CBLPeople.Person()
            ' The next ID is read again for every row, so rows receive consecutive IDs only if
            ' PersonAdd stores each person before the next MaxIDGet. For example, with a highest
            ' PersonID of 120, the first row gets 121 and, once it is stored, the second gets 122.
            person.PersonID = MCommon.MaxIDGet("tblPeople", "PersonID") + 1
            ' UniqueID and LinkedID take the file's PersonID, through the aliases in the people
            ' query. The new person therefore keeps its original file ID alongside its new
            ' PersonID.
            person.UniqueID = IIf(IsDBNull(row("UniqueID")), "", row("UniqueID"))
            person.LinkedID = IIf(IsDBNull(row("LinkedID")), "", row("LinkedID"))
            person.AlternatePersonID = ""
            person.Given = IIf(IsDBNull(row("Given")), "", row("Given"))
            person.Surname = IIf(IsDBNull(row("Surname")), "", row("Surname"))
            person.Prefix = IIf(IsDBNull(row("Prefix")), "", row("Prefix"))
            person.Suffix = IIf(IsDBNull(row("Suffix")), "", row("Suffix"))
            person.MarriedNames = IIf(IsDBNull(row("MarriedNames")), "", row("MarriedNames"))
            person.BirthYear = IIf(IsDBNull(row("BirthYear")), "", row("BirthYear"))
            person.MarriageYear = IIf(IsDBNull(row("MarriageYear")), "", row("MarriageYear"))
            person.DeathYear = IIf(IsDBNull(row("DeathYear")), "", row("DeathYear"))
            ' AltSurnames is copied from the row here, while the GetPersonBy methods clear it.
            person.AltSurnames = IIf(IsDBNull(row("AltSurnames")), "", row("AltSurnames"))
            person.AFN = ""
            person.RefNo = ""
            person.FSID = ""
            person.UpdateDate = Now.Date
            person.UpdatedBy = MCommon.gstrUserName
            ' The local CBLPeople created at the top of this method performs every add. The class
            ' field named people is not used here.
            people.PersonAdd(person)
            i += 1
        Next
    End Sub
    Public Function GetSourceByTitle(ByRef title As String, ByRef label As String, ByRef author As String) As SourceDataStruct
        Dim result As SourceDataStruct
        result = New SourceDataStruct
        result.SourceID = -1
        Return result
    End Function

    ''' <summary>
    ''' Returns the source whose SourceID matches srcID, with the repository name from the opened
    ''' file. SourceID stays -1 when dsDataSet is Nothing or empty, or when no source row matches.
    ''' </summary>
    Public Function GetSourceBySrcID(ByVal srcID As String) As SourceDataStruct
        Dim result As SourceDataStruct
        Dim row As DataRow
        result = New SourceDataStruct
        ' -1 is the not-found marker that callers test.
        result.SourceID = -1
        Dim sSQL As New StringBuilder(15000)
        If Not (dsDataSet Is Nothing) Then
            If dsDataSet.Tables.Count > 0 Then
                Dim rows() As DataRow
                ' The table is found by name, so the tblSource table from FillDTMgrDataSet must be
                ' present. The ID is quoted in the filter, for example "SourceID = '7'".
                rows = dsDataSet.Tables("tblSource").Select(String.Format("SourceID = '{0}'", srcID))
                If rows.Length > 0 Then
                    row = rows(0)
                    ' SourceID is copied without a DBNull check, unlike the other columns.
                    result.SourceID = row("SourceID")
                    ' A DBNull IDAR becomes 0, and 0 is then used in the tblAR query below.
                    result.IDAR = IIf(IsDBNull(row("IDAR")), 0, row("IDAR"))
                    result.SourceLabel = IIf(IsDBNull(row("SourceLabel")), "", row("SourceLabel"))
                    result.SourceTitle = IIf(IsDBNull(row("SourceTitle")), "", row("SourceTitle"))
                    result.BulkCapture = IIf(IsDBNull(row("BulkCapture")), "", row("BulkCapture"))
                    result.tAuthor = IIf(IsDBNull(row("Source Author")), "", row("Source Author"))
                    result.UpdatedBy = MCommon.gstrUserName
                    result.UpdateDate = Now.Date
                    Dim cmdCommand As OleDbCommand
                    cmdCommand = conMain.CreateCommand
                    ' The repository is read through conMain, from the opened file rather than the
                    ' current database, using the IDAR just copied. For example, IDAR 3 gives
                    ' "SELECT * FROM tblAR WHERE IDAR=3".
                    cmdCommand.CommandText = String.Format("SELECT * FROM tblAR WHERE IDAR={0}", result.IDAR)
                    Dim lrReader As OleDbDataReader = cmdCommand.ExecuteReader

                    result.tRepository = ""
                    ' When several rows match, the last row read wins. When none matches,
                    ' tRepository keeps the empty string set above.
                    While lrReader.Read
                        result.tRepository = lrReader.Item("AddrName")
                    End While
                    lrReader.Close()
                    ' The publisher is not looked up and is returned as an empty string.
                    result.tPublisher = ""
                End If
            End If
        End If
        Return result
    End Function
#Region "repositories"
    Public Function GetRepositoryById(idar As Integer) As CBLDoc.Repository
        Dim result As CBLDoc.Repository
        result = New CBLDoc.Repository

        Return result


    End Function
#End Region
    ''' <summary>
    ''' Merges each lookup list of the opened file into the current database and builds, per list, a
    ''' map from the file's ID to the ID of the same value in the current database. All maps are
    ''' recreated on each call, so earlier mappings are lost. Needs a successful Open and an open
    ''' MCommon.gclsDAFenvalix connection.
    ''' </summary>
    Private Sub SetupLists()
        ' These locals are reused by every list block below. Each block resets the three counters.
        ' iOldID and strData carry the values of the row being processed, which the Catch uses to
        ' name the record in the log.
        Dim drRows As DataRow()
        Dim iOldID As Integer
        Dim strData As String
        Dim strID As String
        Dim strFilter As String
        Dim strStreetNo As String, strFormerStreetName As String
        Dim iNewID As Integer
        Dim dtLists As DataTable
        Dim RecommandListData As OleDbCommand
        Dim dtrListDataAdapter As OleDbDataAdapter
        Dim lTotalRecs As Integer, lExists As Integer, lAdded As Integer

        'Setup Dictionary Items
        RaiseEvent PeopleStart("Copying List Data...", 23)
        'Dictionaries
        'will run through all lists - showing progress
        transCities = New Dictionary(Of Integer, Integer)
        transCountry = New Dictionary(Of Integer, Integer)
        transCounty = New Dictionary(Of Integer, Integer)
        transDistrict = New Dictionary(Of Integer, Integer)
        transEstab = New Dictionary(Of Integer, Integer)
        transEvents = New Dictionary(Of Integer, Integer)
        transFarm = New Dictionary(Of Integer, Integer)
        transGiven = New Dictionary(Of Integer, Integer)
        transLocations = New Dictionary(Of Integer, Integer)
        transName = New Dictionary(Of Integer, Integer)
        transNationality = New Dictionary(Of Integer, Integer)
        transOccupation = New Dictionary(Of Integer, Integer)
        transParish = New Dictionary(Of Integer, Integer)
        transPlace = New Dictionary(Of Integer, Integer)
        transReligion = New Dictionary(Of Integer, Integer)
        transRepos = New Dictionary(Of Integer, Integer)
        transRelation = New Dictionary(Of Integer, Integer)
        transRole = New Dictionary(Of Integer, Integer)
        transState = New Dictionary(Of Integer, Integer)
        transStreet = New Dictionary(Of Integer, Integer)
        transSubject = New Dictionary(Of Integer, Integer)
        transSurname = New Dictionary(Of Integer, Integer)
        transTownship = New Dictionary(Of Integer, Integer)
        transVillage = New Dictionary(Of Integer, Integer)
        trans1880EF = New Dictionary(Of Integer, Integer)
        transItemType = New Dictionary(Of Integer, Integer)
        transMediaType = New Dictionary(Of Integer, Integer)
        transBuildingType = New Dictionary(Of Integer, Integer)

        ' dict performs the adds for the plain lists below. Repositories, at the end, go through a
        ' local CBLDoc instead.
        dict = New CBLDictionary

        Dim cmdCommand As OleDbCommand
        Dim drtResults As OleDbDataReader

        Dim strMsg As String
        ' One command on conMain serves every list. Each block closes its reader before the next
        ' block sets CommandText and calls ExecuteReader again.
        cmdCommand = conMain.CreateCommand
        strData = ""

        ' dtLists is filled through MCommon.gclsDAFenvalix.Connection, the current database, while
        ' cmdCommand reads through conMain, the opened file. Every list below compares the file's
        ' values with a copy of the current database's table, so both connections must be open
        ' before SetupLists runs.
        RecommandListData = MCommon.gclsDAFenvalix.Connection.CreateCommand   ' Dictionary
        ' Each block reads the table twice: the current database's copy through RecommandListData,
        ' which feeds dtLists, and the file's copy through cmdCommand.
        RecommandListData.CommandText = "SELECT * FROM tblCities"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        ' dtLists is a snapshot taken before the loop, so a value added earlier in the same loop
        ' is not found by later rows. A failure in Fill or ExecuteReader, such as a missing table,
        ' is outside the row Try and ends SetupLists, leaving the maps built so far in place.
        dtrListDataAdapter.Fill(dtLists)

        ' The counters restart for each list, so each summary line below reports that list alone.
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblCities"
        drtResults = cmdCommand.ExecuteReader
        ' Seeding the pair 0 to 0 lets SetID translate an unset ID of 0 without a warning. It also
        ' means a file row with CityID 0 could not be added here, but such rows are skipped
        ' anyway.
        transCities.Add(0, 0)

        While drtResults.Read
            Try
                lTotalRecs += 1
                ' null fix here
                iOldID = IIf(IsDBNull(drtResults.Item("CityID")), 0, drtResults.Item("CityID"))

                strData = IIf(IsDBNull(drtResults.Item("City")), "", drtResults.Item("City"))

                ' Rows with an ID of 0 or below are counted in lTotalRecs but get no mapping and
                ' count as neither a match nor an addition.
                If iOldID > 0 Then
                    ' A blank or whitespace-only city is not added; its file ID is mapped to 0.
                    ' Trim comes before the emptiness test here, so "   " counts as blank.
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transCities.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        ' Doubling apostrophes keeps the DataTable filter valid: "St Mary's"
                        ' becomes "St Mary''s", and the filter reads City = 'St Mary''s'.
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("City = '{0}'", strFilter)
                        ' DataTable filters compare strings without regard to case by default, so
                        ' "springfield" in the file matches "Springfield" in the current database.
                        ' Only an exact match of the whole value after that counts as existing.
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' The new ID is one above the current highest CityID in the current
                            ' database. For example, with a highest CityID of 57, the new city
                            ' gets 58.
                            iNewID = CBLCommon.MaxIDGet("tblCities", "CityID") + 1
                            ' The city value is passed as a one-element array. Most of the other
                            ' lists below pass the plain string, and streets pass three values.
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmCities, iNewID, {strData}) < 1 Then
                                strMsg = String.Format("Error writing to Cities table, ID: {0}, Value: {1}.", iNewID.ToString, strData)
                                ' A failed city add opens a dialog, one for each failing row,
                                ' while the other lists only log the failure.
                                System.Windows.MessageBox.Show(strMsg)
                                iNewID = 0
                            End If
                            ' A failed add is mapped to 0, and lAdded still counts it, so the
                            ' additions in the summary include failed attempts.
                            transCities.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            lExists += 1
                            ' The first column of the first matching row is taken as the current
                            ' ID, which requires the ID column to come first in tblCities. The
                            ' same holds for every list that maps from drRows.
                            transCities.Add(iOldID, drRows(0).Item(0))
                        End If
                    End If
                End If
            Catch ex As Exception
                ' this does not show a dialog - it is sent to log
                ' not sure is this a good idea - but can't cover all the time - but the user may not see it
                strID = iOldID.ToString
                ' A second file row with an ID already in transCities makes Add throw, and it
                ' lands here. The first mapping is kept and the duplicate is only logged.
                WriteToLog(String.Format("Error processing city list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        ' For example, 40 rows with 3 of ID 0, 30 matches and 7 additions are logged as "Records
        ' Processed: 40, including 30 matches and 7 additions".
        WriteToLog(String.Format("City list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        ' The step number goes to the progress listener after each list completes.
        RaiseEvent PeopleRowConverted(1)

        RecommandListData.CommandText = "SELECT * FROM tblCountry"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblCountry"
        drtResults = cmdCommand.ExecuteReader
        transCountry.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                ' The country block repeats the city steps on CountryID and Country, against
                ' tblCountry in both databases.
                iOldID = IIf(IsDBNull(drtResults.Item("CountryID")), 0, drtResults.Item("CountryID"))
                strData = IIf(IsDBNull(drtResults.Item("Country")), "", drtResults.Item("Country"))
                If iOldID > 0 Then

                    If String.IsNullOrEmpty(strData.Trim) Then
                        transCountry.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Country = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblCountry", "CountryID") + 1
                            ' Unlike cities, countries pass the value as a plain string, and a
                            ' failed add is only logged with "Unknown dictionary issue." rather
                            ' than shown in a dialog.
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmCountry, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding country list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            ' As with cities, a failed add maps the file ID to 0 and still counts
                            ' as an addition.
                            transCountry.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transCountry.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                ' Exceptions raised inside the row, such as a duplicate ID or a missing column,
                ' are logged here and the loop moves on to the next country row.
                WriteToLog(String.Format("Error processing country list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Country list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(2)

        ' Counties follow the same steps. The ID column is CountyID and both the value and the
        ' filter use the County column.
        RecommandListData.CommandText = "SELECT * FROM tblCounty"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblCounty"
        drtResults = cmdCommand.ExecuteReader
        transCounty.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                ' A county row with a DBNull CountyID becomes 0 and is skipped, so it never
                ' reaches transCounty.
                iOldID = IIf(IsDBNull(drtResults.Item("CountyID")), 0, drtResults.Item("CountyID"))
                strData = IIf(IsDBNull(drtResults.Item("County")), "", drtResults.Item("County"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transCounty.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("County = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblCounty", "CountyID") + 1
                            ' A new county gets the highest CountyID in the current database plus
                            ' 1. For example, with a highest of 210, it gets 211.
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmCounty, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding county list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transCounty.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transCounty.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing county list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("County list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(3)

        ' District names are matched against tblDistrict in the current database by the District
        ' column.
        RecommandListData.CommandText = "SELECT * FROM tblDistrict"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblDistrict"
        drtResults = cmdCommand.ExecuteReader
        transDistrict.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("DistrictID")), 0, drtResults.Item("DistrictID"))
                strData = IIf(IsDBNull(drtResults.Item("District")), "", drtResults.Item("District"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transDistrict.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("District = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' A district added during this loop raises the highest DistrictID, so
                            ' the next addition reads one more. For example, 12 and then 13.
                            iNewID = CBLCommon.MaxIDGet("tblDistrict", "DistrictID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmDistrict, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding district list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transDistrict.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transDistrict.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing district list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("District list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(4)

        ' Establishments are stored in transEstab. The table and both columns are spelled out in
        ' full: tblEstablishment, EstablishmentID and Establishment.
        RecommandListData.CommandText = "SELECT * FROM tblEstablishment"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblEstablishment"
        drtResults = cmdCommand.ExecuteReader
        transEstab.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("EstablishmentID")), 0, drtResults.Item("EstablishmentID"))
                strData = IIf(IsDBNull(drtResults.Item("Establishment")), "", drtResults.Item("Establishment"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transEstab.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Establishment = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' The next establishment ID comes from the current database's highest
                            ' EstablishmentID plus 1.
                            iNewID = CBLCommon.MaxIDGet("tblEstablishment", "EstablishmentID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmEstablishment, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding establishment list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transEstab.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transEstab.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing establishment list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Establishment list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(5)

        ' Farms follow the same pattern on FarmID and Farm.
        RecommandListData.CommandText = "SELECT * FROM tblFarm"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblFarm"
        drtResults = cmdCommand.ExecuteReader
        transFarm.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("FarmID")), 0, drtResults.Item("FarmID"))
                strData = IIf(IsDBNull(drtResults.Item("Farm")), "", drtResults.Item("Farm"))
                If iOldID > 0 Then
                    ' Trim is applied first, so a farm name of only spaces maps to 0 and is not
                    ' added.
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transFarm.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Farm = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblFarm", "FarmID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmFarm, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding farm list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transFarm.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transFarm.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing farm list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Farm list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(6)

        ' Given names use GivenID for the mapping, but the value compared and added is the
        ' AlternateGiven column.
        RecommandListData.CommandText = "SELECT * FROM tblGiven"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblGiven"
        drtResults = cmdCommand.ExecuteReader
        transGiven.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("GivenID")), 0, drtResults.Item("GivenID"))
                ' The current database's tblGiven must also have an AlternateGiven column.
                ' Otherwise the Select below throws for each row, and every row is logged as an
                ' error.
                strData = IIf(IsDBNull(drtResults.Item("AlternateGiven")), "", drtResults.Item("AlternateGiven"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transGiven.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        ' For example, "D'Arcy" becomes the filter AlternateGiven = 'D''Arcy'.
                        strFilter = String.Format("AlternateGiven = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblGiven", "GivenID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmGiven, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding given names list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transGiven.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transGiven.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing given names list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Given names list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(7)

        ' Name values are matched on the Name column, and their IDs go to transName. tblName is
        ' the same table the source query uses for author and publisher names.
        RecommandListData.CommandText = "SELECT * FROM tblName"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblName"
        drtResults = cmdCommand.ExecuteReader
        transName.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("NameID")), 0, drtResults.Item("NameID"))
                ' An empty Name maps its ID to 0 in transName, so a reference to it in the file
                ' translates to 0.
                strData = IIf(IsDBNull(drtResults.Item("Name")), "", drtResults.Item("Name"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transName.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Name = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblName", "NameID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmName, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding name list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transName.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transName.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing name list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Name list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(8)

        ' Nationalities follow the same steps on NationalityID and Nationality.
        RecommandListData.CommandText = "SELECT * FROM tblNationality"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblNationality"
        drtResults = cmdCommand.ExecuteReader
        transNationality.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("NationalityID")), 0, drtResults.Item("NationalityID"))
                strData = IIf(IsDBNull(drtResults.Item("Nationality")), "", drtResults.Item("Nationality"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transNationality.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Nationality = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' The next nationality ID comes from the highest NationalityID in the
                            ' current database plus 1.
                            iNewID = CBLCommon.MaxIDGet("tblNationality", "NationalityID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmNationality, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding nationality list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transNationality.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transNationality.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing nationality list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Nationality list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(9)

        ' Occupations follow the same steps on OccupationID and Occupation.
        RecommandListData.CommandText = "SELECT * FROM tblOccupation"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblOccupation"
        drtResults = cmdCommand.ExecuteReader
        transOccupation.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("OccupationID")), 0, drtResults.Item("OccupationID"))
                strData = IIf(IsDBNull(drtResults.Item("Occupation")), "", drtResults.Item("Occupation"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transOccupation.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        ' Because the filter ignores case, "farmer" in the file maps to an
                        ' existing "Farmer" rather than adding a second entry.
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Occupation = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblOccupation", "OccupationID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmOccupation, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding occupation list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transOccupation.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transOccupation.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing occupation list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Occupation list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(10)

        ' Parishes follow the same steps on ParishID and Parish.
        RecommandListData.CommandText = "SELECT * FROM tblParish"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblParish"
        drtResults = cmdCommand.ExecuteReader
        transParish.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("ParishID")), 0, drtResults.Item("ParishID"))
                strData = IIf(IsDBNull(drtResults.Item("Parish")), "", drtResults.Item("Parish"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transParish.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        ' For example, "St Mary's" becomes the filter Parish = 'St Mary''s'.
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Parish = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblParish", "ParishID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmParish, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding parish list record: {0}; '{1}.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transParish.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transParish.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing parish list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Parish list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(11)

        ' Places follow the same steps on PlaceID and Place.
        RecommandListData.CommandText = "SELECT * FROM tblPlace"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblPlace"
        drtResults = cmdCommand.ExecuteReader
        transPlace.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("PlaceID")), 0, drtResults.Item("PlaceID"))
                strData = IIf(IsDBNull(drtResults.Item("Place")), "", drtResults.Item("Place"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transPlace.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Place = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' The next place ID comes from the highest PlaceID in the current
                            ' database plus 1.
                            iNewID = CBLCommon.MaxIDGet("tblPlace", "PlaceID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmPlace, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding place list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transPlace.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transPlace.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing place list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Place list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(12)

        ' Religions follow the same steps on ReligionID and Religion.
        RecommandListData.CommandText = "SELECT * FROM tblReligion"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblReligion"
        drtResults = cmdCommand.ExecuteReader
        transReligion.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("ReligionID")), 0, drtResults.Item("ReligionID"))
                strData = IIf(IsDBNull(drtResults.Item("Religion")), "", drtResults.Item("Religion"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transReligion.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Religion = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' The next religion ID comes from the highest ReligionID in the
                            ' current database plus 1.
                            iNewID = CBLCommon.MaxIDGet("tblReligion", "ReligionID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmReligion, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding religion list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transReligion.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transReligion.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing religion list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Religion list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(13)

        ' Relations follow the matching steps on RelationID and Relation, but they are added
        ' through the dmRelationship dictionary mode.
        RecommandListData.CommandText = "SELECT * FROM tblRelation"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblRelation"
        drtResults = cmdCommand.ExecuteReader
        transRelation.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("RelationID")), 0, drtResults.Item("RelationID"))
                ' A DBNull Relation becomes an empty string, which maps its ID to 0 below.
                strData = IIf(IsDBNull(drtResults.Item("Relation")), "", drtResults.Item("Relation"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transRelation.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Relation = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmRelationship, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding Relation list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            Else
                                ' The relation's mapped ID is read back with FenvalixIdentityGet
                                ' after a successful add, as for events, locations and
                                ' repositories.
                                iNewID = MCommon.FenvalixIdentityGet()
                            End If
                            transRelation.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transRelation.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing Relation list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Relation list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(14)

        ' Roles follow the same steps on RoleID and Role.
        RecommandListData.CommandText = "SELECT * FROM tblRole"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblRole"
        drtResults = cmdCommand.ExecuteReader
        transRole.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("RoleID")), 0, drtResults.Item("RoleID"))
                strData = IIf(IsDBNull(drtResults.Item("Role")), "", drtResults.Item("Role"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transRole.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Role = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' The next role ID comes from the highest RoleID in the current
                            ' database plus 1.
                            iNewID = CBLCommon.MaxIDGet("tblRole", "RoleID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmRole, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding role list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transRole.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transRole.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing role list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Role list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(14)

        ' States follow the same steps on StateID and State.
        RecommandListData.CommandText = "SELECT * FROM tblState"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblState"
        drtResults = cmdCommand.ExecuteReader
        transState.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("StateID")), 0, drtResults.Item("StateID"))
                strData = IIf(IsDBNull(drtResults.Item("State")), "", drtResults.Item("State"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transState.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("State = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' The next state ID comes from the highest StateID in the current
                            ' database plus 1.
                            iNewID = CBLCommon.MaxIDGet("tblState", "StateID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmState, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding state list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transState.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transState.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing state list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("State list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(15)

        ' Streets are matched on the Street column alone. StreetNo and FormerStreetName are only
        ' carried along when a new street is added.
        RecommandListData.CommandText = "SELECT * FROM tblStreet"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblStreet"
        drtResults = cmdCommand.ExecuteReader
        transStreet.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("StreetID")), 0, drtResults.Item("StreetID"))
                strData = IIf(IsDBNull(drtResults.Item("Street")), "", drtResults.Item("Street"))
                ' IIf evaluates both branches, so the file's tblStreet must have StreetNo and
                ' FormerStreetName columns. Without them, each row throws here and is logged.
                strStreetNo = IIf(IsDBNull(drtResults.Item("StreetNo")), "", drtResults.Item("StreetNo"))
                strFormerStreetName = IIf(IsDBNull(drtResults.Item("FormerStreetName")), "", drtResults.Item("FormerStreetName"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transStreet.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Street = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblStreet", "StreetID") + 1
                            ' A new street is passed as three values in the order street number,
                            ' street name, former name.
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmStreet, iNewID, New String() {strStreetNo, strData, strFormerStreetName}) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding street name list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transStreet.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            ' A matched street keeps the current database's number and former
                            ' name. The file's values for these columns are not copied.
                            transStreet.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing street name list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Street name list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(16)

        ' Subjects follow the same steps on SubjectID and Subject.
        RecommandListData.CommandText = "SELECT * FROM tblSubject"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblSubject"
        drtResults = cmdCommand.ExecuteReader
        transSubject.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("SubjectID")), 0, drtResults.Item("SubjectID"))
                strData = IIf(IsDBNull(drtResults.Item("Subject")), "", drtResults.Item("Subject"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transSubject.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Subject = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' The next subject ID comes from the highest SubjectID in the current
                            ' database plus 1.
                            iNewID = CBLCommon.MaxIDGet("tblSubject", "SubjectID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmSubject, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding subject list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transSubject.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transSubject.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing subject list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Subject list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(17)

        ' Surnames follow the same steps on SurnameID and Surname.
        RecommandListData.CommandText = "SELECT * FROM tblSurname"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblSurname"
        drtResults = cmdCommand.ExecuteReader
        transSurname.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("SurnameID")), 0, drtResults.Item("SurnameID"))
                strData = IIf(IsDBNull(drtResults.Item("Surname")), "", drtResults.Item("Surname"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transSurname.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        ' For example, "O'Neill" becomes the filter Surname = 'O''Neill'. A match
                        ' with different case, such as "O'NEILL", reuses the existing ID.
                        strFilter = String.Format("Surname = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblSurname", "SurnameID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmSurname, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding surname list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transSurname.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transSurname.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing surname list record: {0}; '{1}'. ", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Surname list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(18)

        ' Townships follow the same steps on TownshipID and Township.
        RecommandListData.CommandText = "SELECT * FROM tblTownship"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblTownship"
        drtResults = cmdCommand.ExecuteReader
        transTownship.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("TownshipID")), 0, drtResults.Item("TownshipID"))
                strData = IIf(IsDBNull(drtResults.Item("Township")), "", drtResults.Item("Township"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transTownship.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Township = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' The next township ID comes from the highest TownshipID in the
                            ' current database plus 1.
                            iNewID = CBLCommon.MaxIDGet("tblTownship", "TownshipID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmTownship, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding township list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transTownship.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transTownship.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing township list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Township list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(19)

        ' Villages follow the same steps on VillageID and Village.
        RecommandListData.CommandText = "SELECT * FROM tblVillage"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblVillage"
        drtResults = cmdCommand.ExecuteReader
        transVillage.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("VillageID")), 0, drtResults.Item("VillageID"))
                strData = IIf(IsDBNull(drtResults.Item("Village")), "", drtResults.Item("Village"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transVillage.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        ' Only apostrophes are doubled. Other characters in the value reach the
                        ' filter expression as they are.
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Village = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblVillage", "VillageID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmVillage, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding village list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transVillage.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transVillage.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing village list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Village list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(20)


        ' The item type table keys on a column named ID rather than ItemTypeID, and it is read and
        ' added under that name.
        RecommandListData.CommandText = "SELECT * FROM tblItemType"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblItemType"
        drtResults = cmdCommand.ExecuteReader
        transItemType.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                ' The ID column is named plainly ID in both the file and the current database.
                iOldID = IIf(IsDBNull(drtResults.Item("ID")), 0, drtResults.Item("ID"))
                strData = IIf(IsDBNull(drtResults.Item("ItemType")), "", drtResults.Item("ItemType"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData.Trim) Then
                        transItemType.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("ItemType = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' The next item type ID comes from the highest ID in the current
                            ' database's tblItemType plus 1.
                            iNewID = CBLCommon.MaxIDGet("tblItemType", "ID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmItemType, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding ItemType list record: {0}; '{1}.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transItemType.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transItemType.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing ItemType list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("ItemType list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(11)


        ' Media types also key on a column named ID.
        RecommandListData.CommandText = "SELECT * FROM tblMediaType"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblMediaType"
        drtResults = cmdCommand.ExecuteReader
        transMediaType.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                iOldID = IIf(IsDBNull(drtResults.Item("ID")), 0, drtResults.Item("ID"))
                strData = IIf(IsDBNull(drtResults.Item("MediaType")), "", drtResults.Item("MediaType"))
                If iOldID > 0 Then
                    ' Here the emptiness test has no Trim, so a value of only spaces is looked up
                    ' and can be added, unlike the lists above it.
                    If String.IsNullOrEmpty(strData) Then
                        transMediaType.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("MediaType = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblMediaType", "ID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmMediaType, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding MediaType list record: {0}; '{1}.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transMediaType.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transMediaType.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing MediaType list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("MediaType list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(11)

        ' The generic tblType table feeds transBuildingType, through the TypeID and Type columns.
        RecommandListData.CommandText = "SELECT * FROM tblType"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblType"
        drtResults = cmdCommand.ExecuteReader
        ' As with media types, only a null or empty Type maps to 0; spaces alone are looked up.
        transBuildingType.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                ' The value column is named Type, which is also the name used in the filter.
                iOldID = IIf(IsDBNull(drtResults.Item("TypeID")), 0, drtResults.Item("TypeID"))
                strData = IIf(IsDBNull(drtResults.Item("Type")), "", drtResults.Item("Type"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData) Then
                        transBuildingType.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Type = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            iNewID = CBLCommon.MaxIDGet("tblType", "TypeID") + 1
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmType, iNewID, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding Building Type list record: {0}; '{1}.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            End If
                            transBuildingType.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transBuildingType.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing Building Type list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Building Type list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(11)


        ' Event types come from tblET, with IDET as the ID and EventType as the value.
        RecommandListData.CommandText = "SELECT * FROM tblET"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblET"
        drtResults = cmdCommand.ExecuteReader
        transEvents.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                ' A DBNull IDET becomes 0, and the check below then skips the row.
                iOldID = IIf(IsDBNull(drtResults.Item("IDET")), 0, drtResults.Item("IDET"))
                strData = IIf(IsDBNull(drtResults.Item("EventType")), "", drtResults.Item("EventType"))
                If iOldID > 0 Then
                    If String.IsNullOrEmpty(strData) Then
                        transEvents.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("EventType = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' Event types are added with ID 0. The mapped ID is read back with
                            ' FenvalixIdentityGet after a successful add instead of coming from
                            ' MaxIDGet.
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmEvent, 0, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding event list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            Else
                                iNewID = MCommon.FenvalixIdentityGet()
                            End If
                            transEvents.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transEvents.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing event list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        RaiseEvent PeopleRowConverted(21)
        WriteToLog(String.Format("Event list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)

        ' Locations come from tblLR, with IDLR as the ID and Location as the value.
        RecommandListData.CommandText = "SELECT * FROM tblLR"
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        cmdCommand.CommandText = "SELECT * FROM tblLR"
        drtResults = cmdCommand.ExecuteReader
        transLocations.Add(0, 0)
        While drtResults.Read
            ' lTotalRecs is counted before the Try here, so the count stays the same even if a row
            ' fails.
            lTotalRecs += 1
            Try
                iOldID = IIf(IsDBNull(drtResults.Item("IDLR")), 0, drtResults.Item("IDLR"))
                strData = IIf(IsDBNull(drtResults.Item("Location")), "", drtResults.Item("Location"))
                If iOldID > 0 Then
                    ' Only a null or empty Location maps to 0; a location of spaces alone is
                    ' looked up and can be added.
                    If String.IsNullOrEmpty(strData) Then
                        transLocations.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = strData
                        If strFilter.IndexOf("'"c) > -1 Then strFilter = strFilter.Replace("'", "''")
                        strFilter = String.Format("Location = '{0}'", strFilter)
                        drRows = dtLists.Select(strFilter)
                        If drRows.Length = 0 Then
                            ' As with events, locations are added with ID 0, and the mapped ID is
                            ' read back with FenvalixIdentityGet after a successful add.
                            If dict.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmLocation, 0, strData) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding location list record: {0}; '{1}'.", strID, strData), "Unknown dictionary issue.", ELogPriority.Error)
                                iNewID = 0
                            Else
                                iNewID = MCommon.FenvalixIdentityGet()
                            End If
                            transLocations.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            transLocations.Add(iOldID, drRows(0).Item(0))
                            lExists += 1
                        End If
                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing locations list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        drtResults.Close()
        WriteToLog(String.Format("Location list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        RaiseEvent PeopleRowConverted(22)

        ' repositories 
        RecommandListData.CommandText = "SELECT * FROM tblAR"
        ' The current database's tblAR is loaded into dtLists, but the matching below goes through
        ' CBLDoc by name.
        dtrListDataAdapter = New OleDbDataAdapter(RecommandListData)
        dtLists = New DataTable
        dtrListDataAdapter.Fill(dtLists)
        lTotalRecs = 0 : lAdded = 0 : lExists = 0
        ' One CBLDoc instance serves the whole repository loop for lookups, adds and updates.
        Dim newDoc As New CBLDoc
        Dim newRepos As New CBLDoc.Repository
        Dim oldRepos As New CBLDoc.Repository
        Dim modified As Boolean
        modified = False
        cmdCommand.CommandText = "SELECT * FROM tblAR"
        drtResults = cmdCommand.ExecuteReader
        transRepos.Add(0, 0)
        While drtResults.Read
            Try
                lTotalRecs += 1
                newRepos = New CBLDoc.Repository
                ' Every field read from the file passes through QuoteDoubler, which doubles double
                ' quotes. The integer IDAR holds no quote character, so its value comes through
                ' unchanged.
                newRepos.IDAR = QuoteDoubler(CInt(IIf(IsDBNull(drtResults.Item("IDAR")), 0, drtResults.Item("IDAR"))))
                ' The name that decides matching is the quote-doubled AddrName. For example, a
                ' name containing "Hall" in double quotes is looked up with each quote doubled.
                newRepos.AddrName = QuoteDoubler(IIf(IsDBNull(drtResults.Item("AddrName")), "", drtResults.Item("AddrName")))
                newRepos.Address1 = QuoteDoubler(IIf(IsDBNull(drtResults.Item("Address1")), "", drtResults.Item("Address1")))
                newRepos.Address2 = QuoteDoubler(IIf(IsDBNull(drtResults.Item("Address2")), "", drtResults.Item("Address2")))
                newRepos.City = QuoteDoubler(IIf(IsDBNull(drtResults.Item("City")), "", drtResults.Item("City")))
                newRepos.State = QuoteDoubler(IIf(IsDBNull(drtResults.Item("State")), "", drtResults.Item("State")))
                newRepos.ZipCode = QuoteDoubler(IIf(IsDBNull(drtResults.Item("ZipCode")), "", drtResults.Item("ZipCode")))
                newRepos.Country = QuoteDoubler(IIf(IsDBNull(drtResults.Item("Country")), "", drtResults.Item("Country")))
                newRepos.Phone1 = QuoteDoubler(IIf(IsDBNull(drtResults.Item("Phone1")), "", drtResults.Item("Phone1")))
                newRepos.Phone2 = QuoteDoubler(IIf(IsDBNull(drtResults.Item("Phone2")), "", drtResults.Item("Phone2")))
                newRepos.Email = QuoteDoubler(IIf(IsDBNull(drtResults.Item("Email")), "", drtResults.Item("Email")))
                newRepos.HomePage = QuoteDoubler(IIf(IsDBNull(drtResults.Item("HomePage")), "", drtResults.Item("HomePage")))
                newRepos.AddrNotes = QuoteDoubler(IIf(IsDBNull(drtResults.Item("AddrNotes")), "", drtResults.Item("AddrNotes")))
                ' iOldID and strData come from the quote-doubled record, so the map key is the
                ' file's IDAR and the logged name is the doubled name.
                iOldID = newRepos.IDAR
                strData = newRepos.AddrName
                If iOldID > 0 Then
                    ' A repository without a name maps its file IDAR to 0 and is neither added nor
                    ' merged.
                    If String.IsNullOrEmpty(strData) Then
                        transRepos.Add(iOldID, 0)
                    Else
                        ' avoid quotes from breaking SQL
                        strFilter = QuoteDoubler(strData)
                        ' A name not in the current database gives IDAR 0, so the row is added.
                        oldRepos = newDoc.ReposGet(newDoc.ReposIDbyName(strData))
                        If oldRepos.IDAR = 0 Then
                            If newDoc.ReposManage(MCommon.enmActionTypes.atAdd, newRepos) < 1 Then
                                strID = iOldID.ToString
                                WriteToLog(String.Format("Error adding repository list record: {0}; '{1}'.", strID, strData), "Repository table issue", ELogPriority.Error)
                                iNewID = 0
                            Else
                                ' The mapped ID is what FenvalixIdentityGet returns after the add. A
                                ' failed add maps to 0 and is logged.
                                iNewID = MCommon.FenvalixIdentityGet()
                            End If
                            transRepos.Add(iOldID, iNewID)
                            lAdded += 1
                        Else
                            ' The file's IDAR maps to the IDAR of the existing repository with
                            ' that name.
                            transRepos.Add(iOldID, oldRepos.IDAR)
                            lExists += 1
                            ' modified starts False for each matched row, so only this row's
                            ' changes decide whether an update is sent.
                            modified = False
                            ' update the current address to fill in all missing fields
                            If String.IsNullOrEmpty(oldRepos.Address1) And Not String.IsNullOrEmpty(newRepos.Address1) Then
                                oldRepos.Address1 = QuoteDoubler(newRepos.Address1)
                                modified = True
                            End If

                            If String.IsNullOrEmpty(oldRepos.Address2) And Not String.IsNullOrEmpty(newRepos.Address2) Then
                                oldRepos.Address2 = QuoteDoubler(newRepos.Address2)
                                modified = True
                            End If

                            If String.IsNullOrEmpty(oldRepos.City) And Not String.IsNullOrEmpty(newRepos.City) Then
                                oldRepos.City = QuoteDoubler(newRepos.City)
                                modified = True
                            End If

                            If String.IsNullOrEmpty(oldRepos.State) And Not String.IsNullOrEmpty(newRepos.State) Then
                                oldRepos.State = QuoteDoubler(newRepos.State)
                                modified = True
                            End If

                            If String.IsNullOrEmpty(oldRepos.ZipCode) And Not String.IsNullOrEmpty(newRepos.ZipCode) Then
                                oldRepos.ZipCode = QuoteDoubler(newRepos.ZipCode)
                                modified = True
                            End If

                            If String.IsNullOrEmpty(oldRepos.Country) And Not String.IsNullOrEmpty(newRepos.Country) Then
                                oldRepos.Country = QuoteDoubler(newRepos.Country)
                                modified = True
                            End If

                            If String.IsNullOrEmpty(oldRepos.Phone1) And Not String.IsNullOrEmpty(newRepos.Phone1) Then
                                oldRepos.Phone1 = QuoteDoubler(newRepos.Phone1)
                                modified = True
                            End If

                            If String.IsNullOrEmpty(oldRepos.Phone2) And Not String.IsNullOrEmpty(newRepos.Phone2) Then
                                oldRepos.Phone2 = QuoteDoubler(newRepos.Phone2)
                                modified = True
                            End If

                            If String.IsNullOrEmpty(oldRepos.Email) And Not String.IsNullOrEmpty(newRepos.Email) Then
                                oldRepos.Email = QuoteDoubler(newRepos.Email)
                                modified = True
                            End If

                            If String.IsNullOrEmpty(oldRepos.HomePage) And Not String.IsNullOrEmpty(newRepos.HomePage) Then
                                oldRepos.HomePage = QuoteDoubler(newRepos.HomePage)
                                modified = True
                            End If

                            If String.IsNullOrEmpty(oldRepos.AddrNotes) And Not String.IsNullOrEmpty(newRepos.AddrNotes) Then
                                oldRepos.AddrNotes = QuoteDoubler(newRepos.AddrNotes)
                                modified = True
                            End If

                            ' The update is sent only when at least one field was filled. A
                            ' matched repository with nothing to add is not written.
                            If modified Then
                                newDoc.ReposManage(MCommon.enmActionTypes.atUpdate, oldRepos)
                            End If
                        End If

                    End If
                End If
            Catch ex As Exception
                strID = iOldID.ToString
                WriteToLog(String.Format("Error processing repository list record: {0}; '{1}'.", strID, strData), ex.Message, ELogPriority.Error)
            End Try
        End While
        ' The reader is closed before the completion events, ending the last use of cmdCommand in
        ' SetupLists.
        drtResults.Close()
        ' PeopleEnd passes the same total of 23 that PeopleStart announced.
        RaiseEvent PeopleEnd(23)
        WriteToLog(String.Format("Repository list transfer completed. Records Processed: {0}, including {1} matches and {2} additions", lTotalRecs, lExists, lAdded), "", ELogPriority.Information)
        ' Only the last adapter instance is disposed here. Each earlier block replaced
        ' dtrListDataAdapter with a new instance.
        dtrListDataAdapter.Dispose()


    End Sub
    ''' <summary>
    ''' Doubles each double quote so the text can sit inside a double-quoted literal. For example,
    ''' Old "North" Hall becomes Old ""North"" Hall. Nothing and empty strings are returned
    ''' unchanged.
    ''' </summary>
    Public Function QuoteDoubler(ByVal astr As String) As String
        If Not String.IsNullOrEmpty(astr) Then
            ' The IndexOf test skips Replace when the text holds no double quote, returning the
            ' same string.
            If astr.IndexOf(Chr(34)) > -1 Then
                astr = astr.Replace(Chr(34), Chr(34) & Chr(34))
            End If
        End If
        Return astr
    End Function
    ''' <summary>
    ''' Counts the rows of one table in the opened file through conMain.
    ''' </summary>
    Private Function GetTableCount(ByVal tblName As String) As Integer
        Dim cmdCommand As OleDbCommand
        Dim varCount As Object

        cmdCommand = conMain.CreateCommand
        ' The table name is joined into the SQL as it is, so tblName must be a plain table name of
        ' the opened file.
        cmdCommand.CommandText = "SELECT COUNT(*) FROM " & tblName
        varCount = cmdCommand.ExecuteScalar

        Return CInt(varCount)

    End Function

    ''' <summary>
    ''' Translates a file ID through one trans map. The key is passed as newid, despite the name.
    ''' For example, with transCities holding 0 to 0 and 5 to 58, a key of 5 gives 58. A key missing
    ''' from the map, such as 9, is logged as a warning and gives 0.
    ''' </summary>
    Private Function SetID(ByRef transroutine As Dictionary(Of Integer, Integer), ByVal newid As Integer, ByVal stranstype As String) As Object
        Try
            ' A map that was never created, because SetupLists has not run, also throws here and
            ' ends in the same warning and 0.
            SetID = transroutine(newid)
        Catch ex As Exception
            ' stranstype only names the map in the warning text, for example "from City".
            WriteToLog(String.Format("Missing value for new ID: {0} from {1}", newid, stranstype), "", ELogPriority.Warning)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Every entry goes to Transfer.txt through MCommon.OutputToLog, whatever its priority. Only
    ''' Information, Error and Warning entries also raise LogMessage.
    ''' </summary>
    Private Sub WriteToLog(ByVal FullString As String, ByVal [Error] As String, ByVal e As ELogPriority)
        MCommon.OutputToLog(FullString, [Error], e, "Transfer.txt")

        ' Information and Warning pass the full sentence to listeners. Error passes the error text
        ' instead, such as the exception message or "Unknown dictionary issue.".
        If e = ELogPriority.Information Then
            RaiseEvent LogMessage(FullString, ELogPriority.Information)
        ElseIf e = ELogPriority.Error Then
            RaiseEvent LogMessage([Error], ELogPriority.Error)
        ElseIf e = ELogPriority.Warning Then
            RaiseEvent LogMessage(FullString, ELogPriority.Warning)
        End If
    End Sub

End Class
