' Copies an older Fenvalix Access database into a newer one, one table at a time, over two Jet OLE
' DB connections. Start opens both connections, removes the previous conversion log file and loads
' the old event list. It then walks TablesArray in order, sending each entry either to
' AutoConvertDB for a straight column-by-column copy or to a table-specific handler chosen by
' name. Progress for the whole run, for each table and for each row is broadcast as
' UpgradeStatusMessage objects through the DevExpress Messenger, and DoEvents lets the dispatcher
' catch up between steps. A global cancel flag is checked after every table and every copied row.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Data.OleDb

Imports DevExpress.Mvvm
Imports System.Threading
Imports Fenvalix.Common
Imports System.IO

Partial Public Class clsConversion

    ''' <summary>
    ''' Path of the source database, used by Start as the Data Source of the old connection; it is
    ''' fixed by the constructor.
    ''' </summary>
    Private ReadOnly OldFenvalixDBName As String
    ''' <summary>
    ''' Built in Start from the path; it stays empty until Start runs.
    ''' </summary>
    Private OldFenvalixConnectionString As String

    ''' <summary>
    ''' Path of the target database, used by Start as the Data Source of the new connection.
    ''' </summary>
    Private ReadOnly NewFenvalixDBName As String
    Private NewFenvalixConnectionString As String

    ''' <summary>
    ''' Borrowed from the shared data-access objects in Start and passed to every table handler;
    ''' Start sets both to Nothing after closing them, which is why the outer error handlers close
    ''' them with ?.
    ''' </summary>
    Private oOldFenvalixConnect As OleDbConnection
    Private oNewFenvalixConnect As OleDbConnection

    ''' <summary>
    ''' Integer-to-Integer maps held per instance, so whatever goes into them lasts from one table
    ''' to the next within a Start run.
    ''' </summary>
    Private transET As New Generic.Dictionary(Of Integer, Integer)
    Private transAR As New Generic.Dictionary(Of Integer, Integer)
    Private transLR As New Generic.Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Offsets start at zero for each new instance.
    ''' </summary>
    Private mintRepositoryOffset As Integer = 0
    Private mintEventOffset As Integer = 0
    Private mintLocationOffset As Integer = 0
    Private mintSourceOffset As Integer = 0
    ''' <summary>
    ''' Filled in Start with EventID and Event from the old tblEvent before any table is converted,
    ''' so it is already loaded when the per-table loop begins.
    ''' </summary>
    Private mdsEvent As New DataSet
    Private mintDistrictIncreament As Integer

    ''' <summary>
    ''' Order matters: Start converts entries strictly top to bottom. Each entry pairs an old input
    ''' table with a new output table. Automatic entries go through AutoConvertDB; Custom entries
    ''' are dispatched by InputTableName, and for PeopleFileLink by OutputTableName. Input names can
    ''' repeat, as PeopleFileLink does nine times, and two entries, tblPlace1 and tblPlace3, both
    ''' write tblDistrict. A new Custom entry needs a matching Case in Start.
    ''' </summary>
    Private ReadOnly TablesArray() As stTablesArray = {New stTablesArray("tblLocation", "tblLR", eTypeOperation.Custom),
                                         New stTablesArray("tblRepository", "tblAR", eTypeOperation.Custom),
                                         New stTablesArray("tblEvent", "tblET", eTypeOperation.Custom),
                                         New stTablesArray("tblTitle", "tblSource", eTypeOperation.Custom),
                                         New stTablesArray("PhotoFiles", "tblPhotoFiles", eTypeOperation.Custom),
                                         New stTablesArray("People", "tblPeople", eTypeOperation.Automatic),
                                         New stTablesArray("tblCountry", "tblCountry", eTypeOperation.Custom),
                                         New stTablesArray("tblCities", "tblCities", eTypeOperation.Automatic),
                                         New stTablesArray("tblGiven", "tblGiven", eTypeOperation.Automatic),
                                         New stTablesArray("tblPlace1", "tblDistrict", eTypeOperation.Custom),
                                         New stTablesArray("tblPlace2", "tblVillage", eTypeOperation.Custom),
                                         New stTablesArray("tblPlace3", "tblDistrict", eTypeOperation.Custom),
                                         New stTablesArray("tblPlace4", "tblParish", eTypeOperation.Custom),
                                         New stTablesArray("tblPlace5", "tblRole", eTypeOperation.Custom),
                                         New stTablesArray("tblOccupation", "tblOccupation", eTypeOperation.Automatic),
                                         New stTablesArray("tblReligion", "tblReligion", eTypeOperation.Automatic),
                                         New stTablesArray("tblState", "tblState", eTypeOperation.Custom),
                                         New stTablesArray("tblCounty", "tblCounty", eTypeOperation.Automatic),
                                         New stTablesArray("tblSurname", "tblSurname", eTypeOperation.Custom),
                                         New stTablesArray("tblTownship", "tblTownship", eTypeOperation.Automatic),
                                         New stTablesArray("tblStreet", "tblStreet", eTypeOperation.Custom),
                                         New stTablesArray("Document", "tblDocuments", eTypeOperation.Custom),
                                         New stTablesArray("PeopleFileLink", "tblPeopleFileLinkDocument", eTypeOperation.Custom),
                                         New stTablesArray("PeopleFileLink", "tblPeopleFileLinkCensusSubst", eTypeOperation.Custom),
                                         New stTablesArray("PeopleFileLink", "tblPeopleFileLinkCANCensus", eTypeOperation.Custom),
                                         New stTablesArray("PeopleFileLink", "tblPeopleFileLinkFORCensus", eTypeOperation.Custom),
                                         New stTablesArray("PeopleFileLink", "tblPeopleFileLinkUKCensus", eTypeOperation.Custom),
                                         New stTablesArray("PeopleFileLink", "tblPeopleFileLinkUSCensus", eTypeOperation.Custom),
                                         New stTablesArray("PeopleFileLink", "tblPeopleFileLinkUSCensus_A", eTypeOperation.Custom),
                                         New stTablesArray("PeopleFileLink", "tblPeopleFileLinkUSCensus_B", eTypeOperation.Custom),
                                         New stTablesArray("PeopleFileLink", "tblPeopleFileLinkUSCensus_C", eTypeOperation.Custom)}
    Private CountriesList As New Hashtable

    Private mblnPFLReference As Boolean
    Private mblnPFLDescription As Boolean
    Private mblnPFLColor As Boolean
    Private mblnPFLEntered As Boolean

    ''' <summary>
    ''' Only stores the two paths; no connection is opened until Start.
    ''' </summary>
    Public Sub New(ByVal _OldFenvalixDBName As String, ByVal _NewFenvalixDBName As String)
        OldFenvalixDBName = _OldFenvalixDBName
        NewFenvalixDBName = _NewFenvalixDBName
    End Sub

#Region "Conversion Log Report"
    ''' <summary>
    ''' Every reporting method below wraps its arguments in a new UpgradeStatusMessage. The Action
    ''' value tells recipients which progress step it is, and the message is broadcast through the
    ''' DevExpress default messenger to anything registered for that message type.
    ''' </summary>
    Public Sub BeginConversion(ByVal Message As String)
        Dim bm As New Common.UpgradeStatusMessage
        bm.Action = Common.EConvMsgType.cvBeginConversion
        bm.Message = Message
        Messenger.Default.Send(bm)
    End Sub

    Public Sub EndConversion()
        Dim bm As New Common.UpgradeStatusMessage
        bm.Action = Common.EConvMsgType.cvEndConversion
        ' The end message always carries the fixed text 1.23 rather than a value from the caller.
        bm.Message = "1.23"
        Messenger.Default.Send(bm)
    End Sub

    Public Sub ErrorConversion(ByVal Message As String, ByVal ExMsg As String)
        Dim bm As New Common.UpgradeStatusMessage
        bm.Action = Common.EConvMsgType.cvError
        bm.Message = Message
        Messenger.Default.Send(bm)
    End Sub

    ''' <summary>
    ''' Display is passed through so a recipient can tell whether the entry should be shown; it
    ''' defaults to False.
    ''' </summary>
    Public Sub ConversionLogMessage(ByVal message As String, ByVal TypeMessage As Common.ELogPriority, Optional ByVal Display As Boolean = False)
        Dim bm As New Common.UpgradeStatusMessage
        bm.Action = Common.EConvMsgType.cvLog
        bm.Message = message
        bm.TypeMessage = TypeMessage
        bm.Display = Display
        Messenger.Default.Send(bm)
    End Sub

    ''' <summary>
    ''' Rows here is the source row count that Start obtains before converting. EndTableConversion
    ''' sends the count the handler actually returned instead.
    ''' </summary>
    Public Sub BeginTableConversion(ByVal TableNameConvertionFrom As String, ByVal TableNameConvertionTo As String, ByVal Rows As Integer)
        Dim bm As New Common.UpgradeStatusMessage
        bm.Action = Common.EConvMsgType.cvBeginTask
        bm.TableNameConversionFrom = TableNameConvertionFrom
        bm.TableNameConversionTo = TableNameConvertionTo
        bm.Rows = Rows
        Messenger.Default.Send(bm)
    End Sub

    Public Sub EndTableConversion(ByVal TableNameConvertionFrom As String, ByVal TableNameConvertionTo As String, ByVal Rows As Integer)
        Dim bm As New Common.UpgradeStatusMessage
        bm.Action = Common.EConvMsgType.cvEndTask
        bm.TableNameConversionFrom = TableNameConvertionFrom
        bm.TableNameConversionTo = TableNameConvertionTo
        bm.Rows = Rows
        Messenger.Default.Send(bm)
    End Sub

    ''' <summary>
    ''' In AutoConvertDB, RowIndex is 1-based: it is the running count of rows copied so far in the
    ''' current table.
    ''' </summary>
    Public Sub BeginRowConversion(ByVal DataRow As DataRow, ByVal RowIndex As Integer)
        Dim bm As New Common.UpgradeStatusMessage
        bm.Action = Common.EConvMsgType.cvBeginItem
        bm.DataRow = DataRow
        bm.RowIndex = RowIndex
        Messenger.Default.Send(bm)
    End Sub

    Public Sub EndRowConversion(ByVal RowIndex As Integer)
        Dim bm As New Common.UpgradeStatusMessage
        bm.Action = Common.EConvMsgType.cvEndItem
        bm.RowIndex = RowIndex
        Messenger.Default.Send(bm)
    End Sub

    Public Sub ImageFileError(ByVal RowIndex As Integer, ByVal Message As String)
        Dim bm As New Common.UpgradeStatusMessage
        bm.Action = Common.EConvMsgType.cvImageError
        bm.RowIndex = RowIndex
        bm.Message = Message
        Messenger.Default.Send(bm)
    End Sub
    ''' <summary>
    ''' Runs a nested dispatcher loop so pending dispatcher work is processed during the long
    ''' conversion; the attribute demands unmanaged-code permission from callers.
    ''' </summary>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, Flags:=Security.Permissions.SecurityPermissionFlag.UnmanagedCode)>
    Public Sub DoEvents()
        ' PushFrame blocks until ExitFrame clears Continue. Because ExitFrame is queued at
        ' Background priority, work already queued at higher priority, such as input and
        ' rendering, runs first, so the UI can repaint and respond between steps.
        Dim f As New Windows.Threading.DispatcherFrame()
        Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Background, New Windows.Threading.DispatcherOperationCallback(AddressOf ExitFrame), f)
        Windows.Threading.Dispatcher.PushFrame(f)
    End Sub

    ''' <summary>
    ''' Callback queued by DoEvents. f must be the DispatcherFrame passed as the BeginInvoke
    ''' argument, and setting Continue to False makes PushFrame return.
    ''' </summary>
    Public Function ExitFrame(ByVal f As Object) As Object
        CType(f, Windows.Threading.DispatcherFrame).Continue = False
        Return Nothing
    End Function
#End Region

#Region "Properties"
    ReadOnly Property pInputDBName As String
        Get
            Return OldFenvalixDBName
        End Get
    End Property

    ReadOnly Property pFenvalixDBName As String
        Get
            Return NewFenvalixDBName
        End Get
    End Property

    ReadOnly Property pTablesArray As stTablesArray()
        Get
            Return TablesArray
        End Get
    End Property

    ReadOnly Property pCountTables As Integer
        Get
            ' Returns the last valid index rather than the element count: with the 31 entries
            ' above this gives 30, the same limit as the For loop in Start.
            Return TablesArray.GetUpperBound(0)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Returns True only after every entry has been attempted without cancellation and the version
    ''' info has been written. It returns False when the user cancels, or when an exception escapes
    ''' outside the per-table handler.
    ''' </summary>
    Public Function Start() As Boolean

        Dim stNewTable As stTablesArray

        Dim intRowsInTable As Integer

        ' Gives the outer Catch blocks empty names to report if the failure happens before the
        ' first entry is picked.
        stNewTable.InputTableName = ""
        stNewTable.OutputTableName = ""

        ' Both connections use the Jet 4.0 provider, so the two paths must name files that
        ' provider can open.
        OldFenvalixConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;OLE DB Services = -2;Data Source=" & pInputDBName
        NewFenvalixConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;OLE DB Services = -2;Data Source=" & pFenvalixDBName

        Try
            ' This branch closes gclsDAFenvalix without a Nothing check, so it relies on gclsDAFenvalix
            ' existing whenever gclsDAFenvalixOld does.
            If gclsDAFenvalixOld Is Nothing Then
                gclsDAFenvalixOld = New COLEDBDataAccess
            Else
                gclsDAFenvalix.ConnectionClose()
                gclsDAFenvalixOld.ConnectionClose()
            End If
            If gclsDAFenvalix Is Nothing Then
                gclsDAFenvalix = New COLEDBDataAccess
            End If

            ' The data-access objects own the connections; this method takes them through
            ' Connection and closes them itself at the end, on cancel, or on error.
            gclsDAFenvalix.ConnectionOpen(NewFenvalixConnectionString)
            gclsDAFenvalixOld.ConnectionOpen(OldFenvalixConnectionString)
            oOldFenvalixConnect = gclsDAFenvalixOld.Connection
            oNewFenvalixConnect = gclsDAFenvalix.Connection

            ' Removes any Conversion.txt left from an earlier run before this run writes its first
            ' log entries.
            If File.Exists(User_App_Data_Path & "\Conversion.txt") Then
                File.Delete(User_App_Data_Path & "\Conversion.txt")
            End If

            WriteToLog("----------Version 1.23 Upgrade starting " & Date.Now & " ---------------------", "", ELogPriority.Information, True)
            WriteToLog("Converting from '" & pInputDBName & "' to '" & pFenvalixDBName & "'", "", ELogPriority.Information, True)

            Dim sql = "Select EventID, Event from tblEvent"

            Dim commandET As OleDbCommand = New OleDbCommand(sql, oOldFenvalixConnect)
            Dim adapterET As OleDbDataAdapter = New OleDbDataAdapter(commandET)
            ' Loads the event list from the old connection before the loop, so it does not depend
            ' on the order of entries in TablesArray.
            adapterET.Fill(mdsEvent)

            BeginConversion("1.23")

            Dim CountFromTable As Integer
            ' Because entries run in order, every handler runs after all entries above it have
            ' finished.
            For CountFromTable = 0 To TablesArray.GetUpperBound(0)
                ' An exception in one table is logged and broadcast, then the loop moves to the
                ' next entry, so one bad table does not stop the run; the cancel check is skipped
                ' for that iteration.
                Try
                    stNewTable = TablesArray(CountFromTable)
                    If stNewTable.TypeOperation = eTypeOperation.Automatic Then
                        ' GetRows supplies the source row count that recipients receive before any
                        ' row is copied.
                        BeginTableConversion(stNewTable.InputTableName, stNewTable.OutputTableName, GetRows(stNewTable.InputTableName, oOldFenvalixConnect))
                        intRowsInTable = AutoConvertDB(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                    ElseIf stNewTable.TypeOperation = eTypeOperation.Custom Then
                        BeginTableConversion(stNewTable.InputTableName, stNewTable.OutputTableName, GetRows(stNewTable.InputTableName, oOldFenvalixConnect))
                        ' A Custom entry with no matching Case leaves intRowsInTable at the
                        ' previous table's count, and that stale count would be logged and
                        ' broadcast. For example, tblPlace1 and tblPlace3 share the output
                        ' tblDistrict but go to different handlers.
                        Select Case stNewTable.InputTableName
                            Case "tblCountry"
                                intRowsInTable = tblCountry(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "tblState"
                                intRowsInTable = tblState(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "tblStreet"
                                intRowsInTable = tblStreet(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "tblSurname"
                                intRowsInTable = tblSurname(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)

                            Case "tblPlace1"
                                intRowsInTable = tblDistrict1(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "tblPlace3"
                                intRowsInTable = tblDistrict2(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "tblPlace2"
                                intRowsInTable = tblVillage(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "tblPlace4"
                                intRowsInTable = tblParish(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "tblPlace5"
                                intRowsInTable = tblRole(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "tblLocation"
                                intRowsInTable = tblLocation(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "tblEvent"
                                intRowsInTable = tblEvent(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "tblRepository"
                                intRowsInTable = tblRepository(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "tblTitle"
                                intRowsInTable = tblTitle(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "Document"
                                intRowsInTable = tblDocuments(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                            Case "PhotoFiles"
                                intRowsInTable = tblPhotoFiles(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)

                            Case "PeopleFileLink"
                                ' PeopleFileLink is the input for nine entries, so only the output
                                ' name can tell them apart.
                                Select Case stNewTable.OutputTableName
                                    Case "tblPeopleFileLinkDocument"
                                        intRowsInTable = tblPeopleFileLinkDocument(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                                    Case "tblPeopleFileLinkCensusSubst"
                                        intRowsInTable = tblPeopleFileLinkCensusSubst(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                                    Case "tblPeopleFileLinkCANCensus"
                                        intRowsInTable = tblPeopleFileLinkCANCensus(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                                    Case "tblPeopleFileLinkFORCensus"
                                        intRowsInTable = tblPeopleFileLinkFORCensus(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                                    Case "tblPeopleFileLinkUKCensus"
                                        intRowsInTable = tblPeopleFileLinkUKCensus(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                                    Case "tblPeopleFileLinkUSCensus"
                                        intRowsInTable = tblPeopleFileLinkUSCensus(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                                    Case "tblPeopleFileLinkUSCensus_A"
                                        intRowsInTable = tblPeopleFileLinkUSCensus_A(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                                    Case "tblPeopleFileLinkUSCensus_B"
                                        intRowsInTable = tblPeopleFileLinkUSCensus_B(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                                    Case "tblPeopleFileLinkUSCensus_C"
                                        intRowsInTable = tblPeopleFileLinkUSCensus_C(stNewTable, oOldFenvalixConnect, oNewFenvalixConnect)
                                End Select
                        End Select
                    End If
                    ' This runs even when a handler returned early because of cancellation; the
                    ' count logged is whatever the handler returned, which can be partial.
                    WriteToLog("Conversion successful for: InputTable " & stNewTable.InputTableName & " to " & stNewTable.OutputTableName & "; CountRows=" & intRowsInTable, "", ELogPriority.Information, True)
                    EndTableConversion(stNewTable.InputTableName, stNewTable.OutputTableName, intRowsInTable)

                    DoEvents()

                    ' Cancellation is only noticed here between tables, or inside handlers such as
                    ' AutoConvertDB. Start closes both connections, sends EndConversion and skips
                    ' the version update.
                    If gCancelDBUpgrade Then
                        oOldFenvalixConnect.Close()
                        oOldFenvalixConnect = Nothing
                        oNewFenvalixConnect.Close()
                        oNewFenvalixConnect = Nothing
                        ConversionLogMessage("Database upgrade cancelled by user.", ELogPriority.Information, False)
                        EndConversion()

                        Return False
                    End If
                Catch ex As Exception
                    WriteToLog("An error occurred converting table " & stNewTable.InputTableName & " to " & stNewTable.OutputTableName, ex.Message, ELogPriority.Error, False)
                    ErrorConversion("Error converting table " & stNewTable.InputTableName & " to " & stNewTable.OutputTableName, ex.Message)
                End Try
            Next

            ''Set Version parameters in SystemDB              
            Dim strAppVersion = ""
            Dim strDBVersion = ""
            ' strAppVersion is passed on from the get call unchanged, while the second argument is
            ' today's date as text rather than strDBVersion.
            SystemDBInfoGet(strAppVersion, strDBVersion)
            SystemDBInfoSet(strAppVersion, Now.Date.ToString)

            ' On the normal path this is the only place the connections are closed; the final
            ' broadcast is a log message marked for display.
            oOldFenvalixConnect.Close()
            oOldFenvalixConnect = Nothing
            oNewFenvalixConnect.Close()
            oNewFenvalixConnect = Nothing
            WriteToLog("--------Version 1.23 to 3 portion completed " & Date.Now & " ---------------------", "", ELogPriority.Information, False)
            ConversionLogMessage("Initial step of converting version 1.23 data to version 3 has been completed.", ELogPriority.Information, True)
            Return True
        Catch ex As ThreadAbortException
            WriteToLog("An error occurred converting table " & stNewTable.InputTableName & " to " & stNewTable.OutputTableName, ex.Message, ELogPriority.Error, False)
            ' ?. is needed because either connection may still be Nothing, or already set back to
            ' Nothing, when the exception is raised.
            oOldFenvalixConnect?.Close()
            oNewFenvalixConnect?.Close()
            Return False
        Catch ex As Exception
            WriteToLog("An Error occurred converting table " & stNewTable.InputTableName & " To " & stNewTable.OutputTableName, ex.Message, ELogPriority.Error, False)
            ' Reached for failures outside the per-table Try, such as opening the connections or
            ' filling mdsEvent; stNewTable holds whatever entry was last picked.
            oOldFenvalixConnect?.Close()
            oNewFenvalixConnect?.Close()
            ErrorConversion("Error converting table " & stNewTable.InputTableName & " To " & stNewTable.OutputTableName, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies every row of the input table into the output table, after clearing the output table.
    ''' Columns are matched by name, and all new rows are written in one Update at the end. It
    ''' returns the number of rows copied: three source rows give RowIndex 1, 2 and 3 in the
    ''' progress messages and a return value of 3.
    ''' </summary>
    Private Function AutoConvertDB(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDbConnection, ByVal oNewFenvalixConnect As OleDbConnection) As Integer
        Dim m_RowCountAppend As Integer
        Dim mAdapterOld As New OleDbDataAdapter
        Dim mCommandOld As New OleDbCommand
        Dim mAdapterNew As New OleDbDataAdapter
        Dim mCommandNew As New OleDbCommand
        Dim mNewDataSet As New DataSet
        Dim mOldDataSet As New DataSet

        Dim mSQL = "Select * from " & st.InputTableName
        Dim mSQLinsert = "Select * from " & st.OutputTableName

        mCommandNew.CommandText = mSQLinsert
        mCommandNew.Connection = oNewFenvalixConnect
        mAdapterNew.SelectCommand = mCommandNew

        mCommandOld.CommandText = mSQL
        mCommandOld.Connection = oOldFenvalixConnect
        mAdapterOld.SelectCommand = mCommandOld

        ' The builder derives insert, update and delete commands from mAdapterNew's SELECT, which
        ' lets the Update call below write the added rows.
        Dim mCommandBuilder = New OleDbCommandBuilder(mAdapterNew)
        ''Clear all rows in the new table before copying.
        ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)

        ' After clearing, filling the new table mostly supplies its schema, so NewRow has the
        ' output columns.
        mAdapterOld.Fill(mOldDataSet, st.InputTableName)
        mAdapterNew.Fill(mNewDataSet, st.OutputTableName)

        For Each odr As DataRow In mOldDataSet.Tables(st.InputTableName).Rows
            m_RowCountAppend += 1
            BeginRowConversion(odr, m_RowCountAppend)

            Dim newrow As DataRow = mNewDataSet.Tables(st.OutputTableName).NewRow()
            ' Each column of the old table must exist by name in the output table, or the
            ' assignment throws and the table fails before Update. Columns that exist only in the
            ' output keep their defaults.
            For Each ocl As DataColumn In mOldDataSet.Tables(st.InputTableName).Columns
                newrow(ocl.ColumnName) = odr.Item(ocl.ColumnName)
            Next
            ' Rows added this way are in the Added state, which is what Update turns into inserts.
            mNewDataSet.Tables(st.OutputTableName).Rows.Add(newrow)
            EndRowConversion(m_RowCountAppend)

            DoEvents()

            ' On cancel the method returns before Update. The output table has already been
            ' cleared, and the rows copied so far stay only in mNewDataSet; after two of five
            ' rows, it returns 2 with nothing inserted.
            If gCancelDBUpgrade Then
                Return m_RowCountAppend
            End If

        Next
        ' All inserts go through in this single call. AcceptChanges then marks the rows unchanged,
        ' so a later Update would not insert them again.
        mAdapterNew.Update(mNewDataSet, st.OutputTableName)
        mNewDataSet.AcceptChanges()
        Return m_RowCountAppend

    End Function

End Class
