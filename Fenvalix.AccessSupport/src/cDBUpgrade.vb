' Upgrades an Access database over OleDb. It builds and runs Jet DDL for tables, indexes, columns,
' defaults and stored queries, and runs data passes that rebuild alternate surnames, sort dates,
' census relationship IDs and attached-file links, and that fold Legacy events, repositories and
' sources into the current tables. Each progress method wraps its arguments in an
' UpgradeStatusMessage and broadcasts it through DevExpress Messenger.Default, so listeners get
' Begin, progress and End messages in the order the passes send them. InitializeOtherSurnames
' collects link rows and hands them to InitializeAltSurnames. AbsorbLegacyLists chains its passes
' through old-to-new ID dictionaries, and logging runs from WriteToLog into ConversionLogMessage.
Imports System.Data.OleDb
Imports System.Windows
Imports Fenvalix.Common
Imports DevExpress.Mvvm

''' <summary>
''' The only state that matters is the connection stored by Init. The progress and log methods never
''' touch it, so they can be called before Init.
''' </summary>
Public Class cDBUpgrade

#Region " Class Variable Declarations"

    ''' <summary>
    ''' AddTable, AddColumn and ChangeColumn write these member names into the DDL text through
    ''' ToString, so renaming a member changes the SQL type name that Jet receives. AUTONUMBER is
    ''' the one name that is rewritten before use.
    ''' </summary>
    Enum ColumnType
        INT
        TEXT
        MEMO
        NUMBER
        DATETIME
        CURRENCY
        AUTONUMBER
        YESNO
    End Enum

    Dim User_App_Data_Path As String = ""

    ''' <summary>
    ''' Set by Init. The DDL routines, SQLExecute and the tblPeople passes run on this connection,
    ''' so calling them before Init fails on a null connection. The attached-file, relationship and
    ''' Legacy routines use gclsDAFenvalix.Connection instead.
    ''' </summary>
    Private mconUpgrade As OleDb.OleDbConnection

#End Region

#Region " Progress Information "

    ''' <summary>Initialize the upgrade object for status messages which occur outside of the SetDBVersion method. (The SetDBVersion method initializes on its own)</summary>
    ''' <param name="Conn">The connection</param>
    Public Sub Init(ByVal Conn As OleDb.OleDbConnection)
        ' Only the reference is stored. The connection is not opened here, so the caller must pass
        ' one that is already open before any DDL or tblPeople pass runs, because ExecuteNonQuery
        ' and ExecuteReader need an open connection.
        mconUpgrade = Conn
    End Sub

    ''' <summary>
    ''' Begin a document Conversion step, which ordinarily has multiple processes.
    ''' </summary>
    ''' <param name="Message">The message.</param>
    Public Sub BeginConversion(ByVal Message As String)
        ' Every progress method sends this same message type and sets Action to a different
        ' EConvMsgType value. A receiver can tell a conversion start from a task or row event only
        ' by Action.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvBeginConversion,
            .Message = Message
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' Ends a document Conversion step, which ordinarily has multiple processes.
    ''' </summary>
    Public Sub EndConversion()
        ' Sends cvEndConversion with a fixed Message string instead of any caller text.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvEndConversion,
            .Message = "3"
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' Error Conversion.
    ''' </summary>
    ''' <param name="Message">The message.</param>
    ''' <param name="ExMsg">The ex MSG.</param>
    Public Sub ErrorConversion(Message As String, ExMsg As String)
        ' Sends a cvError message with the given text. Unlike ConversionLogMessage, nothing is
        ' written to a log file here.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvError,
            .Message = Message
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' Conversion log message.
    ''' </summary>
    ''' <param name="message">The message.</param>
    ''' <param name="exceptText">The except text.</param>
    ''' <param name="TypeMessage">The type message.</param>
    ''' <param name="Display">if set to <c>true</c> [display].</param>
    Public Sub ConversionLogMessage(message As String, exceptText As String, ByVal TypeMessage As ELogPriority, Optional ByVal Display As Boolean = False)
        ' The text is written to DB_Upgrade.txt first and then broadcast. exceptText goes only to
        ' the file, while Display and TypeMessage travel in the message so the receiver can decide
        ' how to show it.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvLog,
            .Message = message,
            .TypeMessage = TypeMessage,
            .Display = Display
        }
        OutputToLog(message, exceptText, TypeMessage, "DB_Upgrade.txt")
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' Begin table conversion.
    ''' </summary>
    ''' <param name="TableNameConvertionFrom">The table name convertion from.</param>
    ''' <param name="TableNameConvertionTo">The table name convertion to.</param>
    ''' <param name="Rows">The rows.</param>
    Public Sub BeginTableConversion(ByVal TableNameConvertionFrom As String, ByVal TableNameConvertionTo As String, ByVal Rows As Integer)
        ' Uses the same cvBeginTask action as BeginConversionTask and BeginInitialization. The
        ' only difference a receiver can see is that the two table-name fields are filled along
        ' with Rows.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvBeginTask,
            .TableNameConversionFrom = TableNameConvertionFrom,
            .TableNameConversionTo = TableNameConvertionTo,
            .Rows = Rows
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' End table conversion.
    ''' </summary>
    ''' <param name="TableNameConvertionFrom">The table name convertion from.</param>
    ''' <param name="TableNameConvertionTo">The table name convertion to.</param>
    ''' <param name="Rows">The rows.</param>
    Public Sub EndTableConversion(ByVal TableNameConvertionFrom As String, ByVal TableNameConvertionTo As String, ByVal Rows As Integer)
        ' Sends cvEndTask, the same action as EndConversionTask and EndInitialization, with the
        ' table names and final row count attached.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvEndTask,
            .TableNameConversionFrom = TableNameConvertionFrom,
            .TableNameConversionTo = TableNameConvertionTo,
            .Rows = Rows
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' Begin conversion task.
    ''' </summary>
    ''' <param name="Message">The message.</param>
    ''' <param name="MaxValue">The max value.</param>
    Public Sub BeginConversionTask(ByVal Message As String, ByVal MaxValue As Integer)
        ' MaxValue goes into Rows and sets the upper bound that later InitializationProgress
        ' values are measured against.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvBeginTask,
            .Message = Message,
            .Rows = MaxValue
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' Ends the conversion task.
    ''' </summary>
    Public Sub EndConversionTask()
        ' A bare cvEndTask with no other fields set. It closes whichever task the receiver has
        ' open.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvEndTask
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' Begin row conversion.
    ''' </summary>
    ''' <param name="RowIndex">Index of the row.</param>
    Public Sub BeginRowConversion(ByVal RowIndex As Integer)
        ' Marks the start of one item with cvBeginItem. RowIndex is passed through unchanged.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvBeginItem,
            .RowIndex = RowIndex
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' End row conversion.
    ''' </summary>
    ''' <param name="RowIndex">Index of the row.</param>
    Public Sub EndRowConversion(ByVal RowIndex As Integer)
        ' Sends cvEndItem. InitializationProgress sends the same action, so a receiver sees a
        ' progress update and a finished row as the same event.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvEndItem,
            .RowIndex = RowIndex
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' Image file error.
    ''' </summary>
    ''' <param name="RowIndex">Index of the row.</param>
    ''' <param name="Message">The message.</param>
    Public Sub ImageFileError(ByVal RowIndex As Integer, ByVal Message As String)
        ' Carries both the row position and the error text, so a receiver can tie the image
        ' failure to a specific item.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvImageError,
            .RowIndex = RowIndex,
            .Message = Message
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' Begin initialization.
    ''' </summary>
    ''' <param name="Title">The title.</param>
    ''' <param name="MaxValue">The max value.</param>
    Public Sub BeginInitialization(ByVal Title As String, ByVal MaxValue As Integer)
        ' Sends the same content as BeginConversionTask, with Title as Message and MaxValue as
        ' Rows. The passes in this class use it with different units for MaxValue: 100 for the
        ' percentage-style passes, a table count in InitializeOtherSurnames, and row counts in
        ' MoveAttachedFiles and SetupRelationshipList.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvBeginTask,
            .Message = Title,
            .Rows = MaxValue
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' Ends the initialization.
    ''' </summary>
    Public Sub EndInitialization()
        ' Closes the task opened by BeginInitialization. Every pass below calls it once per
        ' BeginInitialization, including on its failure paths.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvEndTask
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

    ''' <summary>
    ''' Initializations the progress.
    ''' </summary>
    ''' <param name="value">The value.</param>
    Public Sub InitializationProgress(ByVal value As Integer)
        ' value is an absolute position, not an increment. Callers send running counts (1, 2, 3,
        ' ...) or cumulative percentages (10, 20, 30, ...), to be read against the MaxValue of the
        ' preceding BeginInitialization.
        Dim MsgToSend As New UpgradeStatusMessage() With {
            .Action = EConvMsgType.cvEndItem,
            .RowIndex = value
        }
        Messenger.Default.Send(MsgToSend)
    End Sub

#End Region
    ''' <summary>
    ''' Executes the SQL.
    ''' </summary>
    ''' <param name="SQL">The SQL.</param>
    Public Sub SQLExecute(ByVal SQL As String)
        ' Runs any statement text on mconUpgrade without parameters. Exceptions from
        ' ExecuteNonQuery propagate to the caller, and a call before Init fails on the null
        ' connection.
        Dim cmd As OleDb.OleDbCommand

        cmd = mconUpgrade.CreateCommand
        cmd.CommandText = SQL
        cmd.ExecuteNonQuery()
        cmd = Nothing
    End Sub

#Region " Table Functions"

    ''' <summary>
    ''' Creates a table that has exactly one column; more columns come from AddColumn. For example,
    ''' AddTable("T", "Name", ColumnType.TEXT, 50, False) sends "CREATE TABLE [T]([Name] TEXT(50)
    ''' NOT NULL);".
    ''' </summary>
    Public Sub AddTable(ByVal TableName As String, ByVal ColumnName As String, ByVal ColumnType As ColumnType, Optional ByVal ColumnSize As Integer = -1, Optional ByVal ColumnNullable As Boolean = True)
        Dim strType As String
        Dim strNull As String
        Dim strText As String

        ' -1 is the "no size" marker. Any value from 0 up adds a suffix, so 0 yields TEXT(0),
        ' while -2 or less is treated like -1.
        If ColumnSize > -1 Then
            strType = ColumnType.ToString + "(" + ColumnSize.ToString + ")"
        Else
            strType = ColumnType.ToString
        End If

        If ColumnNullable Then
            strNull = "NULL"
        Else
            strNull = "NOT NULL"
        End If

        ' This runs after the size suffix is appended, so only the type name is replaced and any
        ' (n) suffix stays in place.
        strType = strType.Replace("AUTONUMBER", "AUTOINCREMENT")

        ' Names are wrapped in square brackets, so spaces and reserved words are accepted. A name
        ' that itself contains ] would end the bracket early, so callers must not pass one.
        strText = "CREATE TABLE [" & TableName & _
                    "](" & _
                        "[" & ColumnName & "] " & strType & " " & strNull & _
                    ");"

        Dim cmdCreateTable = mconUpgrade.CreateCommand
        cmdCreateTable.CommandText = strText
        cmdCreateTable.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' All exceptions are discarded, so dropping a table that does not exist returns normally. The
    ''' caller gets no signal of whether the drop happened.
    ''' </summary>
    Public Sub DeleteTable(ByVal TableName As String)
        Try
            Dim strText As String = "DROP TABLE [" & TableName & "];"

            Dim cmdCreateTable = mconUpgrade.CreateCommand
            cmdCreateTable.CommandText = strText
            cmdCreateTable.ExecuteNonQuery()
        Catch Ex As Exception
        End Try
    End Sub

#End Region

#Region " Index Functions"

    ''' <summary>
    ''' IndexFields is inserted raw between the parentheses, so the caller supplies the whole column
    ''' list, with brackets if needed, for example "[LastName], [FirstName]". Both flags default to
    ''' True, so AddIndex("T", "PK", "[ID]") sends "CREATE UNIQUE INDEX [PK] ON [T] ([ID]) WITH
    ''' PRIMARY;". A secondary index requires passing False for IndexPrimary.
    ''' </summary>
    Public Sub AddIndex(ByVal TableName As String, ByVal IndexName As String, ByVal IndexFields As String, Optional ByVal IndexPrimary As Boolean = True, Optional ByVal IndexUnique As Boolean = True)
        Dim sbText As String
        Dim strClause As String = String.Empty
        Dim strUnique As String = String.Empty

        If IndexPrimary Then
            strClause = " WITH PRIMARY"
        End If

        If IndexUnique Then
            strUnique = "UNIQUE "
        End If

        sbText = "CREATE " & strUnique & "INDEX [" & IndexName & "] " & _
                    "ON [" & TableName & "] " & _
                        "(" & IndexFields & ")" & strClause & ";"

        Dim Cmd = mconUpgrade.CreateCommand
        Cmd.CommandText = sbText
        Cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Failures, including a missing index or table, are swallowed the same way as in DeleteTable.
    ''' </summary>
    Public Sub DeleteIndex(ByVal TableName As String, ByVal IndexName As String)
        Try
            Dim sbText As String = "DROP INDEX [" & IndexName & "] ON [" & TableName & "];"

            Dim Cmd = mconUpgrade.CreateCommand
            Cmd.CommandText = sbText
            Cmd.ExecuteNonQuery()
        Catch Ex As Exception
        End Try
    End Sub

#End Region

#Region " Column Functions"

    ''' <summary>
    ''' Builds the type and null clause the same way as AddTable. For example, AddColumn("T", "C",
    ''' ColumnType.TEXT, 20) sends "ALTER TABLE [T] ADD COLUMN [C] TEXT(20) NULL;". Any failure
    ''' propagates to the caller.
    ''' </summary>
    Public Sub AddColumn(ByVal TableName As String, ByVal ColumnName As String, ByVal ColumnType As ColumnType, Optional ByVal ColumnSize As Integer = -1, Optional ByVal ColumnNullable As Boolean = True)
        Dim sbText As String
        Dim strType As String
        Dim strNull As String

        If ColumnSize > -1 Then
            strType = ColumnType.ToString + "(" + ColumnSize.ToString + ")"
        Else
            strType = ColumnType.ToString
        End If

        ' Jet DDL spells the autonumber type AUTOINCREMENT, so the enum name is rewritten before
        ' the statement is built. AddTable and ChangeColumn rewrite it the same way.
        strType = strType.Replace("AUTONUMBER", "AUTOINCREMENT")

        If ColumnNullable Then
            strNull = "NULL"
        Else
            strNull = "NOT NULL"
        End If

        sbText = "ALTER TABLE [" & TableName & "] " & _
                    "ADD COLUMN [" & ColumnName & "] " & strType & " " & strNull & ";"

        Dim Cmd = mconUpgrade.CreateCommand
        Cmd.CommandText = sbText
        Cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' A missing column or table is ignored, like the other Delete methods, because every exception
    ''' is caught and discarded.
    ''' </summary>
    Public Sub DeleteColumn(ByVal TableName As String, ByVal ColumnName As String)
        Try
            Dim sbText As String = "ALTER TABLE [" & TableName & "] " & _
                                    "DROP COLUMN [" & ColumnName & "];"

            Dim Cmd = mconUpgrade.CreateCommand
            Cmd.CommandText = sbText
            Cmd.ExecuteNonQuery()
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the column's type and nullability in one ALTER COLUMN statement built like
    ''' AddColumn's. Unlike the Delete methods, failures propagate to the caller.
    ''' </summary>
    Public Sub ChangeColumn(ByVal TableName As String, ByVal ColumnName As String, ByVal ColumnType As ColumnType, Optional ByVal ColumnSize As Integer = -1, Optional ByVal ColumnNullable As Boolean = True)
        Dim sbText As String
        Dim strType As String
        Dim strNull As String

        If ColumnSize > -1 Then
            strType = ColumnType.ToString + "(" + ColumnSize.ToString + ")"
        Else
            strType = ColumnType.ToString
        End If

        If ColumnNullable Then
            strNull = "NULL"
        Else
            strNull = "NOT NULL"
        End If

        strType = strType.Replace("AUTONUMBER", "AUTOINCREMENT")

        sbText = "ALTER TABLE [" & TableName & "] " & _
                    "ALTER COLUMN [" & ColumnName & "] " & strType & " " & strNull & ";"

        Dim Cmd = mconUpgrade.CreateCommand
        Cmd.CommandText = sbText
        Cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' The integer is written as a quoted literal, so a value of 5 produces "ALTER TABLE [T] ALTER
    ''' COLUMN [C] SET DEFAULT '5';". Only integer defaults can be set through this signature.
    ''' </summary>
    Public Sub ChangeColumnDefault(ByVal TableName As String, ByVal ColumnName As String, ByVal ColumnValue As Integer)
        Dim sbText As String

        sbText = "ALTER TABLE [" & TableName & "] " & _
                    "ALTER COLUMN [" & ColumnName & "] " & "SET DEFAULT '" & ColumnValue.ToString.Trim & "';"

        Dim Cmd = mconUpgrade.CreateCommand
        Cmd.CommandText = sbText
        Cmd.ExecuteNonQuery()
    End Sub

#End Region

#Region " Query Functions"

    ''' <summary>
    ''' Jet stores CREATE PROC as a saved query. For example, AddQuery("qA", "pID Long", "SELECT *
    ''' FROM T WHERE ID = pID") sends "CREATE PROC [qA](pID Long) AS SELECT * FROM T WHERE ID =
    ''' pID;".
    ''' </summary>
    Public Sub AddQuery(ByVal QueryName As String, ByVal Parameters As String, ByVal QueryText As String)
        Dim sbText As String

        ' In VB, Nothing = "" is True, so a Nothing Parameters argument also takes this branch and
        ' no parentheses are emitted.
        If Parameters = "" Then
            sbText = "CREATE PROC [" & QueryName & "]" & " " & _
                        "AS " & QueryText & ";"
        Else
            sbText = "CREATE PROC [" & QueryName & "]" & _
                        "(" & Parameters & ")" & " " & _
                        "AS " & QueryText & ";"
        End If

        Dim Cmd = mconUpgrade.CreateCommand
        Cmd.CommandText = sbText
        Cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' A missing query is ignored because every exception is discarded.
    ''' </summary>
    Public Sub DeleteQuery(ByVal QueryName As String)
        Try
            Dim sbText As String = "DROP PROC [" & QueryName & "];"

            Dim Cmd = mconUpgrade.CreateCommand
            Cmd.CommandText = sbText
            Cmd.ExecuteNonQuery()
        Catch Ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' A linear, case-insensitive membership test on trimmed text, so " smith" matches "SMITH".
    ''' Every list item is cast to String by the loop, and name must not be Nothing, because Trim is
    ''' called on it.
    ''' </summary>
    Private Function TestNameList(ByVal name As String, ByRef namelist As ArrayList) As Boolean

        For Each newname As String In namelist

            If name.Trim.ToUpper = newname.Trim.ToUpper Then
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Move surnames from tblSurname to tblPeople (field "OtherSurnames")
    ''' </summary>
    Public Function InitializeOtherSurnames(ByVal emode As eTypeOperation) As Boolean
        ' dsData's first table is filled from tblPersonaNames and then used as an in-memory
        ' buffer. Rows are added to it but no Update is ever called, so nothing here is written
        ' back to tblPersonaNames; the buffer only feeds InitializeAltSurnames.
        Dim dsData As New DataSet
        Dim cmdData As OleDbCommand
        Dim dadata As OleDbDataAdapter
        Dim drNew As DataRow
        Dim rdrData As OleDbDataReader
        Dim intCnt As Integer
        Dim ListTable As String
        Dim ListCnt As Integer
        ' Every table listed must have the ID, PersonID, DocumentID, SurnameID and GivenID columns
        ' selected below. If any table lacks one, ExecuteReader throws and the whole pass returns
        ' False.
        Dim NamesTables() As String = New String() {
            "tblPeopleFileLink",                            'Not a census table, but works for this task
            "tblPeopleFileLinkAllCensus",                   'Not a census table, but works for this task
            "tblPeopleFileLinkCANCensus",
            "tblPeopleFileLinkCANCensus_A",                 'The old tblPeopleFileLinkCANCensus_A table did contain alternate surnames, except no person notes and possibly a 50 char length name field. 
            "tblPeopleFileLinkCensusSubst",                 'Not a census table, but works for this task
            "tblPeopleFileLinkDocument",                    'Not a census table, but works for this task
            "tblPeopleFileLinkFORCensus",
            "tblPeopleFileLinkFRCensus",
            "tblPeopleFileLinkUKCensus",
            "tblPeopleFileLinkUSCensus",
            "tblPeopleFileLinkUSCensus_A",
            "tblPeopleFileLinkUSCensus_B",
            "tblPeopleFileLinkUSCensus_C",
            "tblPeopleFileLinkUSCensus_D",
            "tblPeopleFileLinkUSCensus_E",
            "tblPeopleFileLinkUSCensus_F"}
        Dim fInitializeOK As Boolean = True
        Dim strInitialize As String

        Try
            ' One command is reused for every table. Each reader is closed before the next
            ' ExecuteReader is issued on it.
            cmdData = mconUpgrade.CreateCommand()
            dadata = New OleDbDataAdapter
            dadata.SelectCommand = mconUpgrade.CreateCommand()
            dadata.SelectCommand.CommandText = "SELECT * FROM tblPersonaNames"
            dadata.Fill(dsData)
            ' If tblPersonaNames already holds rows, the method returns True without doing
            ' anything else, so the rebuild runs only against an empty table. A repeat run after a
            ' successful one also skips InitializeAltSurnames.
            If dsData.Tables.Count > 0 Then
                If dsData.Tables(0).Rows.Count <= 0 Then
                    'Begin list here
                Else
                    Return True
                End If
            Else
                WriteToLog("Error building persona name lists (for other surname field).", "Database is missing tblPersonaNames", ELogPriority.Error, emode)
                Return False
            End If

            ' MaxValue is the number of tables (16), so progress moves one step per table read,
            ' not per row.
            ListCnt = NamesTables.Length
            intCnt = 0
            BeginInitialization("Getting names used in documents...", ListCnt)
            For Each ListTable In NamesTables
                ' Table names come from the fixed array above and are not bracketed. Each source
                ' row's ID is kept as DetailID so later warnings can point at the exact link row.
                cmdData.CommandText = "SELECT [ID], [PersonID], [DocumentID], [SurnameID], [GivenID] FROM " & ListTable
                rdrData = cmdData.ExecuteReader

                Do While rdrData.Read()
                    ' NewRow takes tblPersonaNames' schema, so that table must have DetailID,
                    ' PersonID, DocumentID, SurnameID and GivenID columns for these assignments to
                    ' succeed.
                    drNew = dsData.Tables(0).NewRow
                    ' DBNull values become 0 before CInt. A SurnameID of 0 is later skipped by the
                    ' n > 0 test in InitializeAltSurnames, so such rows contribute no surname.
                    drNew.Item("DetailID") = CInt(IIf(IsDBNull(rdrData.Item("ID")), 0, rdrData.Item("ID")))
                    drNew.Item("PersonID") = CInt(IIf(IsDBNull(rdrData.Item("PersonID")), 0, rdrData.Item("PersonID")))
                    drNew.Item("DocumentID") = CInt(IIf(IsDBNull(rdrData.Item("DocumentID")), 0, rdrData.Item("DocumentID")))
                    drNew.Item("SurnameID") = CInt(IIf(IsDBNull(rdrData.Item("SurnameID")), 0, rdrData.Item("SurnameID")))
                    drNew.Item("GivenID") = CInt(IIf(IsDBNull(rdrData.Item("GivenID")), 0, rdrData.Item("GivenID")))
                    dsData.Tables(0).Rows.Add(drNew)
                Loop
                rdrData.Close()
                intCnt = intCnt + 1
                InitializationProgress(intCnt)
            Next

        Catch Ex As Exception
            ' Any failure on any table drops every row collected so far and skips
            ' InitializeAltSurnames entirely. The open reader is closed first so the connection is
            ' free.
            If rdrData IsNot Nothing AndAlso Not rdrData.IsClosed Then rdrData.Close()
            WriteToLog("Error building persona name lists (for other surname field)", Ex.Message, ELogPriority.Error, emode)
            EndInitialization()
            Return False
        End Try

        'End the task now since Initialize Alt Surnames would begin another task (while ending it's own ending this one). Using one command (incorrectly) to end two tasks.
        EndInitialization()
        If dsData.Tables.Count > 0 Then
            ' Returns False if InitializeAltSurnames reports any per-person error, even though it
            ' still updated every other person.
            If Not InitializeAltSurnames(dsData.Tables(0), emode) Then fInitializeOK = False
        Else
            WriteToLog("Initialization of other surnames successfully completed. (none found)", "", ELogPriority.Information, emode, True)
        End If


        Return fInitializeOK
    End Function
    ''' <summary>
    ''' For each person in tblPeople, collects the surnames linked to that person in dtPersona
    ''' (SurnameID resolved through tblSurname) and drops blanks, the person's own surname and
    ''' repeats, ignoring case. It joins the rest with " | " into AltSurnames. For example, own
    ''' surname Smith with linked names Smyth, SMITH, Smyth and Schmidt gives "Smyth | Schmidt".
    ''' </summary>
    Public Function InitializeAltSurnames(ByRef dtPersona As DataTable, ByVal emode As eTypeOperation) As Boolean
        Dim daSurnames As New OleDbDataAdapter("SELECT * FROM tblSurname", mconUpgrade)
        Dim dtSurnames As New DataTable
        Dim dr As DataRow
        Dim cols(1) As DataColumn
        Dim fInitializeOK As Boolean = True
        Dim lngPersonaID As Integer = 0
        Dim cmdCount As OleDbCommand
        Dim rowCount As Integer
        Dim rowReadMod As Integer
        Dim inc As Integer
        Dim fProgressInc As Integer
        Dim n As Integer

        daSurnames.Fill(dtSurnames)
        ' Making SurnameID the primary key is what lets Rows.Find(n) below look up a surname by
        ' its ID.
        cols.SetValue(dtSurnames.Columns("SurnameID"), 0)
        dtSurnames.PrimaryKey = cols

        cmdCount = mconUpgrade.CreateCommand()
        cmdCount.CommandText = "SELECT COUNT(*) FROM tblPeople"
        rowCount = cmdCount.ExecuteScalar()
        If IsDBNull(rowCount) Then rowCount = 0
        ' Assigning the Double quotient to an Integer rounds to the nearest even integer. For 95
        ' people, 95 / 10 = 9.5 rounds to 10, and because the test below is inc > rowReadMod, a
        ' 10-point step is sent after every 11th row.
        rowReadMod = rowCount / 10
        fProgressInc = 10
        inc = 0
        ' MaxValue is 100, so the progress values sent below are percentage points in steps of 10.
        BeginInitialization("Adding alternate surnames for each person...", 100)

        Dim cmd As OleDbCommand
        Dim rdr As OleDbDataReader
        Dim objDoc As CBLDoc.Document
        Dim docBL As CBLDoc
        Dim intDocID As Integer
        Dim intDetailID As Integer
        Dim drFound As DataRow
        Dim drSurname() As DataRow

        Dim surname As String
        Dim altSurnames As String
        Dim altSurnamesNew As String
        Dim altSNList As ArrayList
        Dim cntAlts As Integer
        Dim altSurname As String
        'Process by getting data from tblPeople (which has all surnameIDs) and use surnameID to link to the surname itself.
        cmd = mconUpgrade.CreateCommand()
        cmd.CommandText = "SELECT * FROM tblPeople"

        rdr = cmd.ExecuteReader
        While rdr.Read()
            Try
                ' The first column of tblPeople is taken as the person ID. It must hold the same
                ' value as PersonID, which the UPDATE below matches on.
                lngPersonaID = rdr.Item(0)
                ' Filters the buffered link rows for this person with one scan per person. People
                ' with no link rows are skipped without touching their stored AltSurnames.
                drSurname = dtPersona.Select("PersonID = " & lngPersonaID.ToString)
                If drSurname Is Nothing Then Continue While
                If drSurname.Length = 0 Then Continue While

                altSurnamesNew = ""
                altSNList = New ArrayList
                altSurnames = IIf(IsDBNull(rdr.Item("AltSurnames")), "", rdr.Item("AltSurnames"))
                surname = CStr(IIf(IsDBNull(rdr.Item("Surname")), "", rdr.Item("Surname"))).Trim

                For Each dr In drSurname
                    n = dr.Item("SurnameID")
                    If n > 0 Then
                        'Other Surnames are now broken out by personID and detail RecordID. So, multiple sets of names in each document will be linked to a person, but listed separately.
                        drFound = dtSurnames.Rows.Find(n)
                        ' When a SurnameID has no tblSurname row, a warning names the document's
                        ' personal file ID. If the document lookup itself fails, "<error>" is
                        ' logged in its place so the loop keeps going.
                        If drFound Is Nothing Then
                            docBL = New CBLDoc
                            intDocID = dr.Item("DocumentID")
                            Dim strFileID As String
                            Try
                                objDoc = docBL.DocumentGet(CBLDoc.v3DocTypeEnum.dtDocument, intDocID)
                                strFileID = objDoc.PersonalFileID
                            Catch ExDoc As Exception
                                strFileID = "<error>"
                            End Try
                            intDetailID = dr.Item("DetailID")
                            WriteToLog(String.Format("Warning:  Surname (ID: {0}; used in document ID: {1}, Personal File ID: {2}, Detail ID: {3}) is missing from the surname list.", n, intDocID, strFileID, intDetailID), "", ELogPriority.Warning, emode, True)
                        Else
                            ' The surname text is read by position, so tblSurname's second column
                            ' must hold the name.
                            altSurname = CStr(IIf(IsDBNull(drFound.Item(1)), "", drFound.Item(1))).Trim
                            ' Blank names, the person's own surname and names already collected
                            ' are left out, all compared without regard to case, so each name
                            ' appears once.
                            If Not String.IsNullOrEmpty(altSurname) _
                                AndAlso altSurname.ToUpper <> surname.ToUpper _
                                AndAlso Not TestNameList(altSurname, altSNList) Then

                                altSNList.Add(altSurname)

                            End If
                        End If
                    End If
                Next

                cntAlts = 0
                If altSNList.Count > 0 Then
                    Dim alttemp As String
                    For Each alttemp In altSNList
                        ' The first item stands alone and each later one is prefixed with " | ".
                        ' For example, ["Smyth", "Schmidt"] becomes "Smyth | Schmidt". The loop
                        ' variable is not read; cntAlts does the indexing.
                        altSurnamesNew = IIf(cntAlts = 0, altSNList.Item(cntAlts), altSurnamesNew & " | " & altSNList.Item(cntAlts))
                        cntAlts = cntAlts + 1
                    Next
                End If

                ' Writes only when the value changed, so a rerun on unchanged data issues no
                ' UPDATEs. A stored list that now resolves to nothing is cleared to "".
                If altSurnames <> altSurnamesNew Then
                    Dim cmdUpdate As OleDbCommand = mconUpgrade.CreateCommand
                    ' OleDb binds ? placeholders by position and ignores the parameter names, so
                    ' the two AddWithValue calls must stay in this order.
                    cmdUpdate.CommandText = "UPDATE tblPeople SET AltSurnames = ? WHERE PersonID = ?"
                    cmdUpdate.Parameters.AddWithValue("@AltSurnames", altSurnamesNew)
                    cmdUpdate.Parameters.AddWithValue("@PersonID", lngPersonaID)
                    cmdUpdate.ExecuteNonQuery()
                End If

                'Update progress.
                inc = inc + 1
                ' Sends cumulative percentages 10, 20, 30, ... and resets the row counter after
                ' each step.
                If inc > rowReadMod Then
                    InitializationProgress(fProgressInc)
                    fProgressInc = fProgressInc + 10
                    inc = 0
                End If
            Catch Ex As Exception
                ' A failure affects only the current person. The loop moves on, and the method
                ' later returns False.
                WriteToLog("Error processing persona names (for other surnames field)", Ex.Message, ELogPriority.Error, emode)
                fInitializeOK = False
            End Try
        End While
        rdr.Close()
        WriteToLog("Initialization of alternate surnames successfully completed.", "", ELogPriority.Information, emode, True)

        EndInitialization()
        Return fInitializeOK
    End Function

    ''' <summary>
    ''' Map older repositories and events into the current structures (housed in the Data in the new version)
    ''' </summary>
    ''' <returns>True if operation completed successfully, False if not.</returns>
    ''' <remarks>The steps performed here are:
    ''' <list type="number">
    ''' <item>Merge events in Legacy with Fenvalix.</item>
    ''' <item>Merge repositories in Legacy with Fenvalix.</item>
    ''' <item>Update eventIDs in Legacy Docs, PhotoFiles tables to reflect new event structures.</item>
    ''' <item>Transfer notes, links to publication info in Legacy Source with Fenvalix and relink them to source, source type and location. (Prep for tblSource migration to Fenvalix format in ScrubDatabase.)</item></list></remarks>
    Public Function AbsorbLegacyLists() As Boolean

        ' The passes run in a fixed order because later ones read maps filled by earlier ones.
        ' Events fill tblEvents, which the document and photo passes use. Repositories fill
        ' tblRepositories, and the source pass uses it along with locations cached in
        ' tblSourceLoc. Per-row errors are logged and set fSuccess to False without stopping; an
        ' error outside a row skips all remaining passes.
        Dim LegacyData As New cLegacyImport
        Dim cmdLegacy As OleDbCommand
        Dim rdrLegacy As OleDbDataReader
        Dim fSuccess As Boolean = True
        Dim lngOldID As Integer
        Dim lngNewID As Integer
        Dim lngEventID As Integer
        Dim lngDocID As Integer

        ' When the Legacy database cannot be opened, the user sees a message box and nothing is
        ' changed. BeginInitialization has not been sent yet, so no progress task is left open.
        If Not LegacyData.Open(GetLegacyDatabasePath) Then
            MessageBox.Show("Attempt to open the Legacy database failed." & vbCrLf &
            "Repositories, event names, and some source information have not been upgraded properly.", "Legacy Data Access Error",
            MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        cmdLegacy = LegacyData.Connection.CreateCommand

        ' Each dictionary maps a Legacy ID to the ID assigned in the current database.
        ' Dictionary.Add throws on a duplicate key, which the per-row catch would log as an error.
        Dim tblCollection As New Dictionary(Of Integer, Integer)
        Dim tblEvents As New Dictionary(Of Integer, Integer)
        Dim tblSourceLoc As New Dictionary(Of Integer, Integer)
        Dim tblRepositories As New Dictionary(Of Integer, Integer)

        Dim dictDAL As New CBLDictionary

        'TBLET is now a list of Events in TBLDICT1 with ID type 1
        'Import any non-user events
        BeginInitialization("Consolidating data tables...", 100)
        Try
            ' IDs of 1 and below are excluded here and again by the lngOldID > 1 test, so they
            ' never get an entry in tblEvents.
            cmdLegacy.CommandText = "SELECT * FROM tblET WHERE IDET > 1"
            rdrLegacy = cmdLegacy.ExecuteReader
            Do While rdrLegacy.Read
                Try
                    lngOldID = IIf(IsDBNull(rdrLegacy.Item("IDET")), 0, rdrLegacy.Item("IDET"))
                    Dim str As String = IIf(IsDBNull(rdrLegacy.Item("EventType")), "", rdrLegacy.Item("EventType"))
                    If lngOldID > 1 Then
                        ' A result below 1 counts as a failed add. A message box is shown for that
                        ' row and the event gets no map entry, so documents and photo files that
                        ' use it are later set to EventID 0.
                        If dictDAL.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmEvent, 0, {str}) < 1 Then
                            MessageBox.Show(String.Format("Error writing to Event table, ID: {0}, Value: {1}.", lngOldID, str))
                        Else
                            ' The value from FenvalixIdentityGet, read right after the add, is
                            ' recorded as the new event's ID.
                            lngNewID = FenvalixIdentityGet()
                            tblEvents.Add(lngOldID, lngNewID)
                        End If
                    End If
                Catch Ex As Exception
                    WriteToLog(String.Format("Error adding event type ({0}) from Legacy.", lngOldID), Ex.Message, ELogPriority.Error, eTypeOperation.Upgrade)
                    fSuccess = False
                End Try
            Loop
            rdrLegacy.Close()
            InitializationProgress(20)

            'Create Repositories
            Dim Repos As New CBLDoc
            ' One Repository instance is reused for every row. All the fields set below are
            ' overwritten before each add, so no value carries over from the previous repository.
            Dim repo As New CBLDoc.Repository
            ' The join returns a repository once for each source that references it, so the same
            ' IDAR can come back many times. The ContainsKey test adds each one only once.
            cmdLegacy.CommandText = "SELECT tblAR.* FROM tblAR INNER JOIN tblSR ON tblAR.IDAR = tblSR.IDAR WHERE (((tblSR.IDAR)>1))"
            rdrLegacy = cmdLegacy.ExecuteReader
            Do While rdrLegacy.Read
                Try
                    lngOldID = IIf(IsDBNull(rdrLegacy.Item("IDAR")), 0, rdrLegacy.Item("IDAR"))

                    'Get repo only if this is the only repository with this LegacyID number
                    If Not (tblRepositories.ContainsKey(lngOldID)) Then

                        repo.AddrName = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("AddrName")), "", rdrLegacy.Item("AddrName")))
                        repo.Address1 = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("Address1")), "", rdrLegacy.Item("Address1")))
                        repo.Address2 = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("Address2")), "", rdrLegacy.Item("Address2")))
                        repo.City = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("City")), "", rdrLegacy.Item("City")))
                        repo.State = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("State")), "", rdrLegacy.Item("State")))
                        repo.ZipCode = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("ZipCode")), "", rdrLegacy.Item("ZipCode")))
                        repo.Country = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("Country")), "", rdrLegacy.Item("Country")))
                        repo.Phone1 = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("Phone1")), "", rdrLegacy.Item("Phone1")))
                        repo.Phone2 = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("Phone2")), "", rdrLegacy.Item("Phone2")))
                        repo.Email = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("Email")), "", rdrLegacy.Item("Email")))
                        repo.HomePage = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("HomePage")), "", rdrLegacy.Item("HomePage")))
                        repo.AddrNotes = QuoteDoubler(IIf(IsDBNull(rdrLegacy.Item("AddrNotes")), "", rdrLegacy.Item("AddrNotes")))

                        Repos.ReposManage(enmActionTypes.atAdd, repo)

                        ' As with events, the value from FenvalixIdentityGet right after
                        ' ReposManage is stored as the repository's new ID.
                        lngNewID = FenvalixIdentityGet()
                        tblRepositories.Add(lngOldID, lngNewID)
                    End If
                Catch Ex As Exception
                    WriteToLog(String.Format("Error adding repository ({0}) from Legacy.", lngOldID), Ex.Message, ELogPriority.Error, eTypeOperation.Upgrade)
                    fSuccess = False
                End Try
            Loop
            rdrLegacy.Close()
            InitializationProgress(40)

            'Update eventIDs for Documents, PhotoFiles
            Dim docPhoto As New CBLImage
            Dim cmdFenvalix As OleDbCommand

            ' The document, photo file and source passes read the current database through
            ' gclsDAFenvalix.
            cmdFenvalix = gclsDAFenvalix.Connection.CreateCommand
            ' IDs are formatted into the UPDATE as plain numbers, so no quoting is involved. The
            ' updates go through gclsDAFenvalix while this reader stays open.
            cmdFenvalix.CommandText = "SELECT * FROM tblDocuments"
            rdrLegacy = cmdFenvalix.ExecuteReader
            Dim strSQL As String
            Do While rdrLegacy.Read
                Try
                    lngDocID = IIf(IsDBNull(rdrLegacy.Item("DocumentID")), 0, rdrLegacy.Item("DocumentID"))
                    lngEventID = IIf(IsDBNull(rdrLegacy.Item("EventID")), 0, rdrLegacy.Item("EventID"))
                    ' Only EventIDs above 1 are rewritten. An EventID with no map entry is set to
                    ' 0 rather than keeping its Legacy value: for example, EventID 7 mapped to 42
                    ' becomes 42, and an unmapped 9 becomes 0.
                    If lngEventID > 1 Then
                        If tblEvents.ContainsKey(lngEventID) Then
                            lngNewID = tblEvents(lngEventID)
                        Else
                            lngNewID = 0
                        End If
                        strSQL = String.Format("UPDATE tblDocuments SET EventID = {0} WHERE DocumentID = {1}", lngNewID, lngDocID)
                        gclsDAFenvalix.SQLExecuteNoQuery(strSQL)
                    End If
                Catch Ex As Exception
                    WriteToLog(String.Format("Error updating eventID {0} to {1} for Document: ID = {2}.", lngEventID, lngNewID, lngDocID), Ex.Message, ELogPriority.Error, eTypeOperation.Upgrade)
                    fSuccess = False
                End Try
            Loop
            rdrLegacy.Close()
            InitializationProgress(60)

            cmdFenvalix.CommandText = "SELECT * FROM tblPhotoFiles"
            rdrLegacy = cmdFenvalix.ExecuteReader
            Do While rdrLegacy.Read
                Try
                    ' Mirrors the document pass for tblPhotoFiles, with lngOldID holding the
                    ' PhotoFileID.
                    lngOldID = IIf(IsDBNull(rdrLegacy.Item("PhotoFileID")), 0, rdrLegacy.Item("PhotoFileID"))
                    lngEventID = IIf(IsDBNull(rdrLegacy.Item("EventID")), 0, rdrLegacy.Item("EventID"))
                    If lngEventID > 1 Then
                        If tblEvents.ContainsKey(lngEventID) Then
                            lngNewID = tblEvents(lngEventID)
                        Else
                            lngNewID = 0
                        End If
                        strSQL = String.Format("UPDATE tblPhotoFiles SET EventID = {0} WHERE PhotoFileID = {1}", lngNewID, lngOldID)
                        gclsDAFenvalix.SQLExecuteNoQuery(strSQL)
                    End If
                Catch Ex As Exception
                    WriteToLog(String.Format("Error updating eventID {0} to {1} for PhotoFile: ID = {2}.", lngEventID, lngNewID, lngOldID), Ex.Message, ELogPriority.Error, eTypeOperation.Upgrade)
                    fSuccess = False
                End Try
            Loop
            rdrLegacy.Close()
            InitializationProgress(80)


            'Update Sources
            'Get the publication info and relink it to the appropriate Fenvalix repository and location fields
            'Note: Source Type field will temporarily default to 0 because the script previously ran which would clear it has been removed (00413_DBUpgrade.sql), since the legacy data still needs it.
            'It is being set to Fenvalix value of 0 so the a subsequent script to default (and convert text title data) the field in the sample database won't cause problems.
            LegacyData.FillDTMgrDataSet()
            LegacyData.AddTblLRtoDS()
            Dim lngLegacyID As Integer, intIDLR As Integer, intnewIDLR As Integer, lngRepoID As Integer, lngNewRepoID As Integer, srow As DataRow, lrow As DataRow
            Dim strLocation As String
            cmdFenvalix.CommandText = "SELECT * FROM tblSource"
            rdrLegacy = cmdFenvalix.ExecuteReader
            Do While rdrLegacy.Read
                Try
                    lngOldID = IIf(IsDBNull(rdrLegacy.Item("SourceID")), 0, rdrLegacy.Item("SourceID"))
                    lngLegacyID = IIf(IsDBNull(rdrLegacy.Item("LegacyID")), 0, rdrLegacy.Item("LegacyID"))
                    intIDLR = IIf(IsDBNull(rdrLegacy.Item("IDLR")), 0, rdrLegacy.Item("IDLR"))
                    ' Only sources whose LegacyID is above 1 are rewritten; all other tblSource
                    ' rows are left untouched.
                    If lngLegacyID > 1 Then
                        'if lngEventID = 1 then no value for event was included in the Legacy Source (in the User event)
                        If lngEventID > 1 And tblEvents.ContainsKey(lngEventID) Then
                            lngNewID = tblEvents(lngEventID)
                        Else
                            lngNewID = 0
                        End If

                        ' When the Legacy source row is gone, the source is logged as a warning
                        ' and skipped, so its tblSource row stays as it was.
                        srow = LegacyData.DataSet.Tables("tblSource").Rows.Find(lngLegacyID)
                        If srow Is Nothing Then
                            WriteToLog(String.Format("Warning: Legacy Source ID {0} was missing from the Legacy database (Fenvalix Source ID: {1}).", lngLegacyID, lngOldID), "", ELogPriority.Warning, eTypeOperation.Upgrade)
                            Continue Do
                        End If
                        'We use the new LocationID if there is one (for the Location field in the Details) get it.
                        If intIDLR > 1 Then
                            ' A location is added on first use and cached, so sources that share a
                            ' Legacy location share one new location ID. A missing tblLR row skips
                            ' the whole source, not just its location.
                            If Not tblSourceLoc.ContainsKey(intIDLR) Then
                                lrow = LegacyData.DataSet.Tables("tblLR").Rows.Find(intIDLR)
                                If lrow Is Nothing Then
                                    WriteToLog(String.Format("Warning: Location ({0}) used in Fenvalix Source ID {1} was missing from the Legacy database.", intIDLR, lngOldID), "", ELogPriority.Warning, eTypeOperation.Upgrade)
                                    Continue Do
                                End If
                                ' Concatenating with "" turns a DBNull Location into an empty
                                ' string before it is added.
                                strLocation = lrow.Item("Location") & ""
                                ' A failed add gives IDLR 0 and caches nothing, so the next source
                                ' with the same Legacy location tries the add again.
                                If dictDAL.DictionaryDataAdd(CBLDictionary.DictionaryModesEnum.dmLocation, 0, {strLocation}) < 1 Then
                                    MessageBox.Show(String.Format("Error writing to Location table, ID: {0}, Value: {1}.", intIDLR, strLocation))
                                    intnewIDLR = 0
                                Else
                                    intnewIDLR = FenvalixIdentityGet()
                                    tblSourceLoc.Add(intIDLR, intnewIDLR)
                                End If
                            Else
                                intnewIDLR = tblSourceLoc(intIDLR)
                            End If
                        Else
                            intnewIDLR = 0
                        End If

                        ' A DBNull IDAR cannot convert to Integer, so such a source throws into
                        ' the per-row catch and is logged as an error.
                        lngRepoID = srow.Item("IDAR")
                        If lngRepoID > 1 Then
                            If tblRepositories.ContainsKey(lngRepoID) Then
                                lngNewRepoID = tblRepositories(lngRepoID)
                            Else
                                lngNewRepoID = 0
                            End If
                        Else
                            lngNewRepoID = 0
                        End If
                        ' Each text field has DBNull turned into "" and any double quotes doubled,
                        ' because the values go inside "..." literals in the UPDATE. For example,
                        ' He said "no" becomes He said ""no"".
                        Dim strNote As String = srow.Item("SrcNote") & ""
                        If strNote IsNot Nothing AndAlso strNote.IndexOf(ControlChars.Quote) > -1 Then
                            strNote = strNote.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote)
                        End If
                        Dim strMpub As String = srow.Item("SrcMPub") & ""
                        If strMpub IsNot Nothing AndAlso strMpub.IndexOf(ControlChars.Quote) > -1 Then
                            strMpub = strMpub.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote)
                        End If
                        Dim strRoll As String = srow.Item("SrcRollNum") & ""
                        If strRoll IsNot Nothing AndAlso strRoll.IndexOf(ControlChars.Quote) > -1 Then
                            strRoll = strRoll.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote)
                        End If
                        Dim strFlRf As String = srow.Item("FilingRef") & ""
                        If strFlRf IsNot Nothing AndAlso strFlRf.IndexOf(ControlChars.Quote) > -1 Then
                            strFlRf = strFlRf.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote)
                        End If
                        Dim strCall As String = srow.Item("SrcCallNum") & ""
                        If strCall IsNot Nothing AndAlso strCall.IndexOf(ControlChars.Quote) > -1 Then
                            strCall = strCall.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote)
                        End If
                        ' Two Legacy fields are merged into two labeled lines. Document Type
                        ' "Census" and SrcPubl "Gov" give "Source Type: Census", a line break,
                        ' then "Publisher Info: Gov".
                        Dim strBulk As String = String.Format("Source Type: {0} " & vbCrLf & "Publisher Info: {1}", srow.Item("Document Type"), srow.Item("SrcPubl"))
                        If strBulk IsNot Nothing AndAlso strBulk.IndexOf(ControlChars.Quote) > -1 Then
                            strBulk = strBulk.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote)
                        End If

                        ' The WHERE matches on LegacyID, not SourceID, so every tblSource row that
                        ' shares the LegacyID receives the same values. IDST is always written as
                        ' 0.
                        strSQL = String.Format("UPDATE tblSource SET IDAR = {0}, IDST = 0, IDLR = {1}, SrcNote = ""{2}"", SrcMPub = ""{3}"", SrcRollNum = ""{4}"", FilingRef = ""{5}"", SrcCallNum = ""{6}"", BulkCapture = ""{7}"" WHERE LegacyID = {8}",
                                               lngNewRepoID, intnewIDLR, strNote, strMpub, strRoll, strFlRf, strCall, strBulk, lngLegacyID)
                        gclsDAFenvalix.SQLExecuteNoQuery(strSQL)
                    End If
                Catch Ex As Exception
                    WriteToLog(String.Format("Error transfering Legacy Source: ID = {0}.", lngOldID), Ex.Message, ELogPriority.Error, eTypeOperation.Upgrade)
                    fSuccess = False
                End Try
            Loop
            rdrLegacy.Close()


        Catch Ex As Exception
            ' Reached only for errors outside the per-row handlers. The remaining passes are
            ' skipped, but EndInitialization and closing the Legacy connection still run below.
            WriteToLog("Error while consolidating Legacy source/repository data into Fenvalix.", Ex.Message, ELogPriority.Error, eTypeOperation.Upgrade)
            fSuccess = False
        End Try
        EndInitialization()
        LegacyData.Connection.Close()
        WriteToLog("Consolidation of Legacy source/repository data into Fenvalix completed.", "", ELogPriority.Information, eTypeOperation.Upgrade, True)

        Return fSuccess
    End Function

    ''' <summary>
    ''' Links a file to a source or document. It reuses the tblPhotoFiles row whose File equals the
    ''' path, or else creates one with ID MaxDocIDGet() + 1, and then adds a link row pointing at
    ''' that file. An empty path or type does nothing. Failures are logged with the reference type
    ''' and are not rethrown.
    ''' </summary>
    Private Sub AddAttachedFile(ByVal Path As String, ftype As String, ByVal refId As Integer, ByVal refType As Integer, ByVal desc As String)
        Dim Img As New CBLImage
        Dim refimgID As Integer = -1
        Dim rdrFiles As OleDbDataReader
        Dim imgLink As CBLImage.DocPhotoLink

        If Not String.IsNullOrEmpty(Path) AndAlso ftype <> "" Then
            Try

                ' Double quotes are removed rather than doubled, because the path is placed inside
                ' "..." in the search SQL. The same quote-free path is stored as File, so later
                ' searches for it match.
                If Path.Contains(ControlChars.Quote) Then Path = Path.Replace(ControlChars.Quote, "")
                Dim cmdSearch As OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
                cmdSearch.CommandText = "SELECT PhotoFileID FROM tblPhotoFiles WHERE File= """ & Path & """"

                rdrFiles = cmdSearch.ExecuteReader()
                ' Only the first matching row is used; further duplicates are ignored.
                Do While rdrFiles.Read
                    refimgID = rdrFiles.Item("PhotoFileID")
                    Exit Do
                Loop
                ' refimgID stays at -1 when no row matched.
                If refimgID < 0 Then       'File does not yet exist, add it.
                    ' new Image structure.
                    Dim Ima As New CBLImage.ImageStruct With {
                        .PhotoFileID = Img.MaxDocIDGet() + 1,
                        .PhotoFile = "",
                        .File = Path,
                        .FileType = ftype,
                        .DocumentTypeID = 97,
                        .UpdateDate = Now.Date,
                        .UpdatedBy = gstrUserName
                    }
                    ' The link below uses the ID chosen here, not one read back after ImageManage.
                    refimgID = Ima.PhotoFileID
                    ' A "Picture" keeps that type only for BMP, JPG, GIF, PNG, TIF or WMF
                    ' extensions, compared in upper case; any other extension, for example .PDF,
                    ' becomes "Document". The result decides below whether a thumbnail is made.
                    If ftype = "Picture" Then
                        Dim cExt As String = ""
                        cExt = System.IO.Path.GetExtension(Path).ToUpper
                        If cExt = ".BMP" Or cExt = ".JPG" Or cExt = ".GIF" Or cExt = ".PNG" Or
                            cExt = ".TIF" Or cExt = ".WMF" Then
                            ftype = "Picture"
                        Else
                            ftype = "Document"
                        End If
                    End If
                    ' A thumbnail is generated only for a Picture whose file exists. A missing
                    ' file of either type is logged as a warning, and the record is still added
                    ' without a thumbnail. Other types skip the file check.
                    If ftype = "Picture" Or ftype = "Document" Then
                        If System.IO.File.Exists(Path) Then
                            If ftype = "Picture" Then Ima.Thumbnail = cDBImage.CreateThumbnailBytes(Path, 100)
                        Else
                            WriteToLog(String.Format("File not found (Thumbnail not generated): {0} ", Path), "", ELogPriority.Warning, eTypeOperation.Upgrade)
                        End If

                    End If

                    Img.ImageManage(enmActionTypes.atAdd, Ima)

                End If
                ' The link is added whether the file row was just found or just created, with an
                ' empty caption and the caller's description.
                With imgLink
                    .Caption = ""
                    .RefID = refId
                    .PhotoFileID = refimgID
                    .RefType = refType
                    .Description = desc
                End With

                Img.DocPhotoLinkManage(enmActionTypes.atAdd, imgLink)
                rdrFiles.Close()

            Catch Ex As Exception
                ' The reference type becomes a readable label for the log. Values other than
                ' Document and Source keep the default text.
                Dim reftypetxt As String = "Type not specifed -"

                Select Case refType
                    Case eRefType.Document
                        reftypetxt = "Document"
                    Case eRefType.Source
                        reftypetxt = "Source"
                End Select
                WriteToLog(String.Format("Error moving attached file: {0}  ({1} ID: {2})", Path, reftypetxt, refId), Ex.Message, ELogPriority.Error, eTypeOperation.Upgrade)
            Finally
                ' The reader is closed even when an exception is thrown before the normal close
                ' above.
                If rdrFiles IsNot Nothing AndAlso Not rdrFiles.IsClosed Then rdrFiles.Close()
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Move attached files to new linking structure (tblPhotoFiles linked to tblDocuments and tblSource using tblPhotoDocJunction).
    ''' </summary>
    ''' <remarks>Actual moving of the data is done here, the tblPhotoFiles are created by AddAttachedFile (called by here) for each link.</remarks>
    Public Sub MoveAttachedFiles()
        ' Runs two passes. Sources take their path from DigitalFile and get an empty description;
        ' documents take it from File and pass their Description along. The document count is read
        ' up front so each pass's MaxValue matches its row count.
        Dim fType As eRefType
        Dim lngRefID, lngCntRows, lngCntRowProcessed, lngCntRowSteps As Integer
        Dim cmdImages As OleDbCommand
        Dim rdrFiles As OleDbDataReader
        Dim path As String, PathType As String, desc As String

        lngCntRows = 0
        lngCntRowProcessed = 0
        lngCntRowSteps = 0

        fType = eRefType.Source
        cmdImages = gclsDAFenvalix.Connection.CreateCommand
        cmdImages.CommandText = "SELECT COUNT(*) FROM tblSource"
        ' Both counts are read before the source pass begins, and each becomes the MaxValue for
        ' its own pass.
        lngCntRows = cmdImages.ExecuteScalar()
        If IsDBNull(lngCntRows) Then lngCntRows = 0
        cmdImages.CommandText = "SELECT COUNT(*) FROM tblDocuments"
        lngCntRowSteps = cmdImages.ExecuteScalar()
        If IsDBNull(lngCntRowSteps) Then lngCntRowSteps = 0
        BeginInitialization("Building image link table for Sources...", lngCntRows)

        'Process all sources (in tblSource)
        cmdImages.CommandText = "SELECT * FROM tblSource"
        desc = ""
        rdrFiles = cmdImages.ExecuteReader
        Do While rdrFiles.Read()
            path = IIf(IsDBNull(rdrFiles.Item("DigitalFile")), "", rdrFiles.Item("DigitalFile"))
            PathType = IIf(IsDBNull(rdrFiles.Item("FileType")), "", rdrFiles.Item("FileType"))
            lngRefID = rdrFiles.Item("SourceID")
            ' Rows without both a path and a type are skipped but still counted, so progress
            ' reaches the full row count.
            If path <> String.Empty And PathType <> String.Empty Then
                AddAttachedFile(path, PathType, lngRefID, fType, desc)
            End If
            lngCntRowProcessed = lngCntRowProcessed + 1
            InitializationProgress(lngCntRowProcessed)
        Loop
        rdrFiles.Close()
        EndInitialization()

        fType = eRefType.Document
        cmdImages.CommandText = "SELECT * FROM tblDocuments"
        rdrFiles = cmdImages.ExecuteReader
        lngCntRowProcessed = 0
        BeginInitialization("Building image link table for Documents...", lngCntRowSteps)
        Do While rdrFiles.Read()
            path = IIf(IsDBNull(rdrFiles.Item("File")), "", rdrFiles.Item("File"))
            PathType = IIf(IsDBNull(rdrFiles.Item("FileType")), "", rdrFiles.Item("FileType"))
            desc = IIf(IsDBNull(rdrFiles.Item("Description")), "", rdrFiles.Item("Description"))
            lngRefID = rdrFiles.Item("DocumentID")
            If path <> String.Empty And PathType <> String.Empty Then
                AddAttachedFile(path, PathType, lngRefID, fType, desc)
            End If
            lngCntRowProcessed = lngCntRowProcessed + 1
            InitializationProgress(lngCntRowProcessed)
        Loop
        rdrFiles.Close()
        EndInitialization()


    End Sub

    ''' <summary>
    ''' Setups the relationship list.
    ''' </summary>
    Public Sub SetupRelationshipList()
        ' Gives each distinct relationship text found in six census link tables a dictionary
        ' entry, then writes the new ID into RelationID on every row of all six tables that has
        ' the same text. Two tables keep the text in Relation and four in Relationship. Rows in
        ' tables read later then already carry an ID and are skipped.
        Dim lngRecCnt As Integer = 0
        Dim intCnt As Integer
        Dim cmdData As OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
        Dim oldListTables() As String = New String() {
                    "tblPeopleFileLinkUKCensus",
                    "tblPeopleFileLinkCANCensus",
                    "tblPeopleFileLinkFORCensus",
                    "tblPeopleFileLinkFRCensus",
                    "tblPeopleFileLinkUSCensus_C",
                    "tblPeopleFileLinkUSCensus_D"}
        Dim ListTable As String, relNew As Integer
        Dim rdrData As OleDbDataReader
        Dim relText As String
        Dim RelName As String
        Dim createNew As Integer    'Integer value of column with relName (0 = "Relation" field, 1 = "Relationship")

        ' The first loop only sums row counts across the six tables to form MaxValue for progress.
        For Each ListTable In oldListTables
            cmdData.CommandText = String.Format("SELECT COUNT(*) FROM {0}", ListTable)
            cmdData.CommandType = CommandType.Text
            lngRecCnt += cmdData.ExecuteScalar
        Next
        BeginInitialization("Building List of Census Relationships...", lngRecCnt)
        intCnt = 0
        relText = "" : RelName = ""
        createNew = 0
        Dim dicDAL As New CBLDictionary
        Dim DSDAL As New DataSet
        Dim modeDAL As CBLDictionary.DictionaryModesEnum = CBLDictionary.DictionaryModesEnum.dmRelationship
        Dim cmd As OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
        Dim cntTotalRelationships As Integer = 0

        For Each ListTable In oldListTables
            cmdData.CommandText = String.Format("SELECT * FROM {0}", ListTable)
            cmdData.CommandType = CommandType.Text
            rdrData = cmdData.ExecuteReader
            While rdrData.Read()
                Dim rID As Integer = rdrData.Item("ID")

                relNew = IIf(IsDBNull(rdrData.Item("RelationID")), 0, rdrData.Item("RelationID"))
                ' For example, a UK row with Relation "Head" yields relText "Head", while a FOR
                ' row reads the Relationship column instead.
                If ListTable = "tblPeopleFileLinkUKCensus" OrElse ListTable = "tblPeopleFileLinkCANCensus" Then
                    relText = IIf(IsDBNull(rdrData.Item("Relation")), "", rdrData.Item("Relation"))
                ElseIf ListTable = "tblPeopleFileLinkFORCensus" _
                        OrElse ListTable = "tblPeopleFileLinkFRCensus" _
                        OrElse ListTable = "tblPeopleFileLinkUSCensus_C" _
                        OrElse ListTable = "tblPeopleFileLinkUSCensus_D" Then
                    relText = IIf(IsDBNull(rdrData.Item("Relationship")), "", rdrData.Item("Relationship"))
                End If
                relText = relText.Trim
                ' Quotes are doubled because the text goes inside "..." literals in the UPDATE
                ' statements below. DictionaryDataAdd gets the text as it is, undoubled.
                Dim relPlain As String = relText
                relText = relText.Replace(ControlChars.Quote, ControlChars.Quote & ControlChars.Quote)

                ' And and AndAlso share precedence and evaluate left to right, so
                ' DictionaryDataAdd is called only when the row has no RelationID and has text. A
                ' result of 0 or less leaves the row unmapped.
                If relNew = 0 And Not String.IsNullOrEmpty(relText) _
                    AndAlso dicDAL.DictionaryDataAdd(modeDAL, -1, {relPlain}) > 0 Then
                    'New relationship written to the database
                    relNew = FenvalixIdentityGet()
                    cntTotalRelationships = cntTotalRelationships + 1
                    Dim cmdSQL = ""
                    ' Every one of the six tables is updated for each new relationship, matching
                    ' the text exactly as read and trimmed, with quotes doubled for the literal.
                    For Each oldTable In oldListTables
                        If oldTable = "tblPeopleFileLinkUKCensus" OrElse oldTable = "tblPeopleFileLinkCANCensus" Then
                            cmdSQL = String.Format("UPDATE {0} SET [RelationID] = {1} WHERE [Relation]=""{2}""", oldTable, relNew, relText)
                        ElseIf oldTable = "tblPeopleFileLinkFORCensus" _
                        OrElse oldTable = "tblPeopleFileLinkFRCensus" _
                        OrElse oldTable = "tblPeopleFileLinkUSCensus_C" _
                        OrElse oldTable = "tblPeopleFileLinkUSCensus_D" Then
                            cmdSQL = String.Format("UPDATE {0} SET [RelationID] = {1} WHERE [Relationship]=""{2}""", oldTable, relNew, relText)
                        End If

                        cmd.CommandText = cmdSQL
                        cmd.ExecuteNonQuery()
                    Next
                End If
                ' Every row read is counted, whether or not it created a relationship, so progress
                ' ends at the total from the first loop.
                intCnt = intCnt + 1
                InitializationProgress(intCnt)
            End While
            rdrData.Close()
        Next
        EndInitialization()
        WriteToLog(String.Format("Relationship list setup completed. Records Processed: {0}, including {1} different relationships", intCnt, cntTotalRelationships), "", ELogPriority.Information, eTypeOperation.Upgrade)
    End Sub

    ''' <summary>
    ''' Fills the sorted dates.
    ''' </summary>
    ''' <param name="emode">The emode.</param>
    Public Sub FillSortedDates(ByVal emode As eTypeOperation)
        ' For each person, getSortDate turns BirthYear, MarriageYear and DeathYear into sort
        ' strings, which are written to SortBirth, SortMarriage and SortDeath. Errors are per
        ' person: they are logged and the pass continues, and unlike InitializeAltSurnames nothing
        ' is returned to signal failure.
        Dim intPersonID As Integer = 0
        Dim intRowCount As Integer
        Dim cmdCount As OleDbCommand = mconUpgrade.CreateCommand()

        cmdCount.CommandText = "SELECT COUNT(*) FROM tblPeople"
        intRowCount = cmdCount.ExecuteScalar()
        ' Rounded the same way as in InitializeAltSurnames. For 1,000 people this gives 100, so a
        ' 10-point step is sent after every 101st row.
        Dim rowReadMod As Integer = intRowCount / 10
        Dim fProgressInc As Integer = 10
        Dim inc As Integer = 0

        BeginInitialization("Generating sort date values for vital events...", 100)

        Dim cmd As OleDbCommand
        Dim rdr As OleDbDataReader
        'Process by getting data from tblPeople and compute the sort value of each vital date.
        cmd = mconUpgrade.CreateCommand()
        cmd.CommandText = "SELECT * FROM tblPeople"
        rdr = cmd.ExecuteReader
        Do While rdr.Read
            Try
                intPersonID = CInt(rdr.Item(0))
                Dim strBirthDate As String = IIf(IsDBNull(rdr.Item("BirthYear")), "", rdr.Item("BirthYear"))
                Dim strMarriageDate As String = IIf(IsDBNull(rdr.Item("MarriageYear")), "", rdr.Item("MarriageYear"))
                Dim strDeathDate As String = IIf(IsDBNull(rdr.Item("DeathYear")), "", rdr.Item("DeathYear"))

                Dim sdBirth As String = getSortDate(strBirthDate)
                Dim sdMarriage As String = getSortDate(strMarriageDate)
                Dim sdDeath As String = getSortDate(strDeathDate)

                ' When all three are empty, no UPDATE is issued and the stored sort values stay.
                ' Otherwise all three are written, so an empty result clears that column to "".
                If sdBirth <> String.Empty _
                OrElse sdMarriage <> String.Empty _
                OrElse sdDeath <> String.Empty Then
                    Dim cmdUpdate As OleDbCommand = mconUpgrade.CreateCommand
                    ' The three values go in as quoted literals and PersonID as a plain number.
                    cmdUpdate.CommandText = "UPDATE tblPeople SET SortBirth = """ & sdBirth.ToString & """, " & _
                        "SortMarriage = """ & sdMarriage.ToString & """, " & _
                        "SortDeath = """ & sdDeath.ToString & """ " & _
                        "WHERE PersonID = " & intPersonID.ToString
                    cmdUpdate.ExecuteNonQuery()
                End If

                'Update progress.
                inc = inc + 1
                If inc > rowReadMod Then
                    InitializationProgress(fProgressInc)
                    fProgressInc = fProgressInc + 10
                    inc = 0
                End If

            Catch Ex As Exception
                WriteToLog("Error generating sort date values", Ex.Message, ELogPriority.Error, emode)
            End Try
        Loop
        rdr.Close()

        WriteToLog("Initialization of sorted date fields successfully completed.", "", ELogPriority.Information, emode, True)
        EndInitialization()
    End Sub

#Region "Private Routines"
    ''' <summary>
    ''' Always writes to Conversion.txt, then forwards by priority. Information uses the caller's
    ''' Display flag, while Error and Warning are always displayed, except that errors whose text
    ''' starts with "Image" are kept to the file only. Each forwarded message is also written to
    ''' DB_Upgrade.txt by ConversionLogMessage, and any other priority goes only to Conversion.txt.
    ''' </summary>
    Private Sub WriteToLog(ByVal FullString As String, ByVal [Error] As String, ByVal e As ELogPriority, ByVal operation As eTypeOperation, Optional ByVal Display As Boolean = False)
        OutputToLog(FullString, [Error], e, "Conversion.txt")

        If e = ELogPriority.Information Then
            'If displaying the message then ConversionLogMessage handles sending the message.
            ConversionLogMessage(FullString, [Error], ELogPriority.Information, Display)
        ElseIf e = ELogPriority.Error Then
            'Compensating for keep displaying the doc image file not found error.................change if use error in other section of upgrade 
            If Not FullString.StartsWith("Image") Then
                ConversionLogMessage(FullString, [Error], ELogPriority.Error, True)
            End If
        ElseIf e = ELogPriority.Warning Then
            ConversionLogMessage(FullString, [Error], ELogPriority.Warning, True)
        End If
    End Sub
#End Region
End Class
