' Wraps a single SQL Server connection for opening, closing, reading whole tables and running
' stored procedures. ConnectionOpen sets the connection string and opens it, and the data methods
' run against that same connection. ConnectionClose closes it but keeps the object, so it can be
' reopened. Unlike the OLE DB wrapper, each stored-procedure call builds a fresh command, so no
' parameters or settings carry over between calls.
Imports System.Data.SqlClient

Public Class CSQLDataAccess

    Const MODULE_NAME As String = "CSQLDataAccess."

    Public Enum CommandExecuteEnum As Integer
        enmExecuteQuery = 1
        enmExecuteNonQuery = 2
        enmExecuteScalar = 3
    End Enum

    Dim conMain As New SqlConnection

    ''' <summary>
    ''' Throws if the connection is not Closed, so a second call without ConnectionClose fails
    ''' instead of replacing the connection string.
    ''' </summary>
    Public Sub ConnectionOpen(ByVal Connectionstring As String)
        If Connectionstring.Length = 0 Then
            Throw New Exception("Project Name: FENVALIX." & vbCrLf & "Module Name: CSQLDataAccess." & vbCrLf & "Description: Connection String is zero length.")
        End If

        If conMain.State = ConnectionState.Closed Then

            conMain.ConnectionString = Connectionstring

            Try
                conMain.Open()
            Catch exThrown As Exception
                Throw exThrown
            End Try
        Else
            Throw New Exception("Project Name: FENVALIX." & vbCrLf & "Module Name: CSQLDataAccess." & vbCrLf & "Description: Connection to DB is open.")
        End If
    End Sub

    ''' <summary>
    ''' Closes without disposing, so ConnectionOpen can later reuse the same SqlConnection with a
    ''' new connection string.
    ''' </summary>
    Public Sub ConnectionClose()
        Try
            If conMain.State <> ConnectionState.Closed Then
                conMain.Close()
            End If
        Catch exThrown As Exception
            Throw exThrown
        End Try
    End Sub

    Public Function ConnectionStateGet() As ConnectionState
        Try
            Return conMain.State
        Catch exThrown As Exception
            Throw exThrown
        End Try
    End Function

    ''' <summary>
    ''' Returns every row of one table: for TableName "Orders" the query becomes "Select * from
    ''' Orders". The name is concatenated as given, and the adapter opens a closed connection for
    ''' the fill and closes it again.
    ''' </summary>
    Public Function DataGetAll(ByVal TableName As String) As DataSet
        Dim adaGet As SqlDataAdapter
        Dim strSQL As String
        Dim dstGet As DataSet

        If TableName.Length = 0 Then
            Throw New Exception("Project Name: FENVALIX." & vbCrLf & "Module Name: CSQLDataAccess." & vbCrLf & "Description: Table name is zero length.")
        End If

        strSQL = "Select * from " & TableName

        Try
            adaGet = New SqlDataAdapter(strSQL, conMain)
            dstGet = New DataSet()
            adaGet.Fill(dstGet)
            Return dstGet
        Catch exThrown As Exception
            Throw exThrown
        End Try

    End Function

    ''' <summary>
    ''' Runs a stored procedure and returns a DataSet, an Integer row count or the first value of
    ''' the first row, depending on ExecuteType. Values outside the three enum members raise an
    ''' exception.
    ''' </summary>
    Public Function SPExecute(ByVal SPName As String, ByVal ExecuteType As CommandExecuteEnum, Optional ByVal Parameters As ArrayList = Nothing) As Object
        Dim Cmd As SqlCommand
        Dim param As SqlParameter
        Dim dataGet As SqlDataAdapter
        Dim dstGet As DataSet

        Cmd = New SqlCommand

        If SPName.Length = 0 Then
            Throw New Exception("Project Name: FENVALIX." & vbCrLf & "Module Name: CSQLDataAccess." & vbCrLf & "Description: Stored procedure name is zero length.")
        End If

        Cmd.CommandType = CommandType.StoredProcedure
        Cmd.Connection = conMain
        Cmd.CommandText = SPName

        ' Each list item is cast to SqlParameter as it is added, and a Nothing list runs the
        ' procedure with no arguments.
        If Parameters Is Nothing = False Then
            For Each param In Parameters
                Cmd.Parameters.Add(param)
            Next
        End If

        Try
            Select Case ExecuteType
                Case CommandExecuteEnum.enmExecuteQuery : dataGet = New SqlDataAdapter(Cmd) : dstGet = New DataSet : dataGet.Fill(dstGet) : Return dstGet
                Case CommandExecuteEnum.enmExecuteNonQuery : Return Cmd.ExecuteNonQuery()
                Case CommandExecuteEnum.enmExecuteScalar : Return Cmd.ExecuteScalar()
                Case Else : Throw New Exception("Project Name: FENVALIX." & vbCrLf & "Module Name: CSQLDataAccess." & vbCrLf & "Description: Invalid execution type.")
            End Select
        Catch ExThrown As Exception
            Throw ExThrown
        End Try
    End Function
End Class
