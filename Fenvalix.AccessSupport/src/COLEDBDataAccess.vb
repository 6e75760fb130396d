' Wraps one OLE DB connection and one reusable command object so callers can open a Jet database,
' run stored procedures or SQL text against it, and close it again. A caller usually builds a
' connection string through the default indexed property and passes it to ConnectionOpen. It then
' runs any of the execute methods and finishes with ConnectionClose. SPExecute and
' SQLExecuteScalar share mcomCommand and reset its type, connection and text on each call, while
' SQLExecute and SQLExecuteNoQuery build their own adapter or command. When ConnectionClose has
' left the connection field as Nothing, a later ConnectionOpen creates a fresh connection.
Imports System.Data.OleDb

Public Class COLEDBDataAccess

    Const MODULE_NAME As String = "COLEDBDataAccess."

    ''' <summary>
    ''' Selects how SPExecute runs the command, and so what it returns: a DataSet, an affected-row
    ''' count, the first value, or an open data reader.
    ''' </summary>
    Public Enum CommandExecuteEnum As Integer
        enmExecuteQuery = 1
        enmExecuteNonQuery = 2
        enmExecuteScalar = 3
        enmExecuteReader = 4  'Use this only if
        'you need to return a variant of Type
        'OleDbDataReader
    End Enum

    Dim _conMain As New Data.OleDb.OleDbConnection
    ''' <summary>
    ''' Friend access lets other code in the assembly read or replace the connection that every
    ''' execute method uses.
    ''' </summary>
    Friend Property Connection() As Data.OleDb.OleDbConnection
        Get
            Return _conMain
        End Get
        Set(ByVal value As Data.OleDb.OleDbConnection)
            _conMain = value
        End Set
    End Property

    ''' <summary>
    ''' SPExecute and SQLExecuteScalar share this command, and each call overwrites its settings, so
    ''' it keeps state from the last call, including its parameter list.
    ''' </summary>
    Friend mcomCommand As New Data.OleDb.OleDbCommand


    ''' <summary>
    ''' The connection must be Closed, and calling this on an open connection throws rather than
    ''' reconnecting. A Nothing connection, as left by ConnectionClose, is replaced first.
    ''' </summary>
    Public Sub ConnectionOpen(ByVal Connectionstring As String)
        If _conMain Is Nothing = True Then
            _conMain = New System.Data.OleDb.OleDbConnection
        End If
        If Connectionstring.Length = 0 Then
            Throw New Exception("Project Name: FENVALIX." & vbCrLf & "Module Name: COLEDBDataAccess." & vbCrLf & "Description: Connection String is zero length.")
        End If

        If _conMain.State = ConnectionState.Closed Then

            _conMain.ConnectionString = Connectionstring

            Try
                _conMain.Open()
            Catch exThrown As Exception
                Throw exThrown
            End Try
        Else
            Throw New Exception("Connection is already open")
        End If
    End Sub

    ''' <summary>
    ''' Because this is the default indexed property, obj("data.mdb") yields the Jet 4.0 provider
    ''' string with that file appended as the Data Source. The name is inserted as given, without
    ''' quoting.
    ''' </summary>
    Default Public ReadOnly Property ConnectionString(ByVal iFileDataBaseName As String) As String
        Get
            Return "Provider=Microsoft.Jet.OLEDB.4.0;OLE DB Services = -2;Data Source = " & iFileDataBaseName
        End Get
    End Property

    ''' <summary>
    ''' Closes only if not already closed, then disposes and drops the connection and disposes the
    ''' shared command, so the instance must go through ConnectionOpen again before further use.
    ''' </summary>
    Public Sub ConnectionClose()
        Try
            If _conMain Is Nothing = False Then
                If _conMain.State <> ConnectionState.Closed Then
                    _conMain.Close()
                End If
                _conMain.Dispose()
            End If
            _conMain = Nothing
            If mcomCommand Is Nothing = False Then
                mcomCommand.Connection = Nothing
                mcomCommand.Dispose()
            End If
        Catch exThrown As Exception
            Throw exThrown
        End Try
    End Sub

    Public Function ConnectionStateGet() As ConnectionState
        Try
            Return _conMain.State
        Catch exThrown As Exception
            Throw exThrown
        End Try
    End Function

    ''' <summary>
    ''' Runs a stored procedure on the open connection and returns a DataSet, an Integer row count,
    ''' a scalar Object or an OleDbDataReader according to ExecuteType. Parameters should hold
    ''' OleDbParameter items, since the For Each casts each one.
    ''' </summary>
    Public Function SPExecute(ByVal SPName As String, ByVal ExecuteType As CommandExecuteEnum, Optional ByVal Parameters As ArrayList = Nothing) As Object
        Dim param As OleDbParameter
        Dim paramNoQuery As OleDbParameter
        Dim dataGet As OleDbDataAdapter
        Dim dstGet As DataSet

        If String.IsNullOrEmpty(SPName) = True Then
            Throw New Exception("Project Name: FENVALIX." & vbCrLf & "Module Name: COLEDBDataAccess." & vbCrLf & "Description: Stored procedure name is zero length.")
        End If
        Try
            'Prepare SP command object
            mcomCommand.CommandType = CommandType.StoredProcedure
            mcomCommand.Connection = _conMain
            mcomCommand.CommandText = SPName


            ' Existing parameters are cleared only when the new list has entries, so an empty or
            ' absent list leaves whatever parameters the shared command already carries.
            If Parameters Is Nothing = False Then
                If Parameters.Count > 0 Then
                    mcomCommand.Parameters.Clear()
                End If

                For Each param In Parameters
                    mcomCommand.Parameters.Add(param)
                Next
            End If

            Select Case ExecuteType
                Case CommandExecuteEnum.enmExecuteQuery : dataGet = New OleDbDataAdapter(mcomCommand) : dstGet = New DataSet : dataGet.Fill(dstGet) : Return dstGet
                Case CommandExecuteEnum.enmExecuteNonQuery
                    ' Before a non-query, any String-typed parameter whose value is Nothing gets
                    ' an empty string, so a parameter added with DbType.String but never assigned
                    ' is sent as "".
                    paramNoQuery = New OleDbParameter
                    For Each paramNoQuery In mcomCommand.Parameters
                        If paramNoQuery.DbType = DbType.String And paramNoQuery.Value Is Nothing = True Then
                            paramNoQuery.Value = ""
                        End If
                    Next
                    Return mcomCommand.ExecuteNonQuery()
                Case CommandExecuteEnum.enmExecuteScalar : Return mcomCommand.ExecuteScalar
                ' The reader is returned open on the shared connection, so the caller is
                ' responsible for closing it.
                Case CommandExecuteEnum.enmExecuteReader : Return mcomCommand.ExecuteReader()
                Case Else : Throw New Exception("Project Name: FENVALIX." & vbCrLf & "Module Name: COLEDBDataAccess." & vbCrLf & "Description: Invalid execution type.")
            End Select
        Catch exThrown As OleDbException
            Throw exThrown
        Catch exThrown As Exception
            Throw exThrown
        End Try
    End Function

    ''' <summary>
    ''' Fills a DataSet from SQL text using its own adapter. The adapter opens the connection if it
    ''' is closed and returns it to that state afterwards.
    ''' </summary>
    Public Function SQLExecute(ByVal SQL As String) As DataSet
        Dim da As OleDbDataAdapter
        Dim dsRet As DataSet

        da = New OleDbDataAdapter(SQL, _conMain)
        dsRet = New DataSet

        da.Fill(dsRet)

        Return dsRet
    End Function

    Public Function SQLExecuteScalar(ByVal SqL As String) As Object
        'Executes SQL command & returns the first value
        Try
            'SQL Scalar command
            mcomCommand.CommandType = CommandType.Text
            mcomCommand.Connection = _conMain
            mcomCommand.CommandText = SqL
            Return mcomCommand.ExecuteScalar()
        Catch exThrown As Exception
            Throw exThrown
        End Try
    End Function
    ''' <summary>
    ''' Runs one SQL statement inside its own transaction and returns the affected-row count. The
    ''' connection must already be open for BeginTransaction to succeed.
    ''' </summary>
    Public Function SQLExecuteNoQuery(ByVal SQL As String) As Integer
        Dim comExecute As OleDbCommand
        Dim OleDbTransCheckIn As OleDbTransaction = Nothing

        comExecute = New OleDbCommand(SQL, _conMain)

        Try
            OleDbTransCheckIn = _conMain.BeginTransaction

            comExecute.Transaction = OleDbTransCheckIn
            SQLExecuteNoQuery = comExecute.ExecuteNonQuery

            OleDbTransCheckIn.Commit()
        Catch ExOleDbException As System.Data.OleDb.OleDbException
            Try
                ' A failing rollback is ignored so that the original OleDbException, not the
                ' rollback error, reaches the caller.
                OleDbTransCheckIn.Rollback()
            Catch
            End Try

            ' Errors are passed to the caller after rollback. Exceptions that are
            ' not OleDbException skip the rollback.
            Throw
        End Try
    End Function

End Class
