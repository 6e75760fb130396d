' Converts each record of the old repository table into a new address record in the output table,
' and keeps which new identity each old repository ID received. tblRepository reads the input
' table through a data reader on the old connection. It appends one row per record to a DataSet
' filled from the output table and saves that row at once, so that SELECT @@IDENTITY returns its
' key. The old-to-new ID pairs go into transAR, a map held outside this method, while
' gCancelDBUpgrade and EndRowConversion tie the loop to cancelling and progress.
Imports DevExpress.Mvvm.Native
Imports System.Data.Common
Imports System.Data.OleDb
Imports DevExpress.Mvvm
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.FileIO
Imports Fenvalix.Common

Partial Public Class clsConversion

    Private Function tblRepository(st As stTablesArray, OldFenvalixConnect As OleDbConnection,
                                   NewFenvalixConnect As OleDbConnection) As String
        Try
            Dim oInputDataAdapt As OleDbDataAdapter = New OleDbDataAdapter()
            Dim oInputCommand As OleDbCommand = New OleDbCommand()
            Dim oOutputDataAdapt As OleDbDataAdapter = New OleDbDataAdapter()
            Dim oOutputCommand As OleDbCommand = New OleDbCommand()
            Dim dsOutputData As DataSet = New DataSet()
            Dim dsInputData As DataSet = New DataSet()
            Dim sNRecSQL As String = "Select Count(*) from " & st.OutputTableName
            Dim sInputSQL As String = "select * from " & st.InputTableName & ""
            Dim sOutputSQL As String = "select * from " & st.OutputTableName & ""
            oOutputCommand.Connection = NewFenvalixConnect
            oOutputCommand.CommandText = sOutputSQL
            oOutputDataAdapt.SelectCommand = oOutputCommand
            ' The command builder derives the INSERT for the output adapter from the select of all
            ' columns, so Update can write new rows without a hand-written command.
            Dim cmdBuild As OleDbCommandBuilder = New OleDbCommandBuilder(oOutputDataAdapt)
            oOutputDataAdapt.Fill(dsOutputData, st.OutputTableName)
            oInputCommand.CommandText = sInputSQL
            oInputCommand.Connection = OldFenvalixConnect
            oInputDataAdapt.SelectCommand = oInputCommand
            Dim i As Integer
            Dim cmdInsert As OleDbCommand = New OleDbCommand("SELECT @@IDENTITY", oNewFenvalixConnect)
            Using oDataReader As OleDbDataReader = oInputCommand.ExecuteReader()
            i = 0
            ' Key 0 is seeded with 0 before any row is read, so a repository ID of 0 later
            ' overwrites this entry instead of adding a duplicate key.
            transAR.Add(0, 0)
            Do While oDataReader.Read()
                Dim iOldReposID As Integer =
                    IIf(IsDBNull(oDataReader("RepositoryID")), -1, oDataReader("RepositoryID"))
                Dim sOldRepository As String =
                    IIf(IsDBNull(oDataReader("Repository")), "", oDataReader("Repository"))
                Dim RecordID As Integer
                '-----------NEW CODE INSERT---------------------------
                Dim dsNewRow As DataRow
                dsNewRow = dsOutputData.Tables(st.OutputTableName).NewRow
                ' A null RepositoryID was turned into -1 above; such a record still gets a row,
                ' but with a null AddrName.
                If iOldReposID >= 0 Then
                    dsNewRow("AddrName") = sOldRepository
                Else
                    dsNewRow("AddrName") = DBNull.Value
                End If
                dsNewRow("Address1") = ""
                dsNewRow("Address2") = ""
                dsNewRow("City") = ""
                dsNewRow("State") = ""
                dsNewRow("ZipCode") = ""
                dsNewRow("Country") = ""
                dsNewRow("Phone1") = ""
                dsNewRow("Phone2") = ""
                dsNewRow("Email") = ""
                dsNewRow("HomePage") = ""
                dsNewRow("AddrNotes") = ""
                dsOutputData.Tables(st.OutputTableName).Rows.Add(dsNewRow)
                ' Saving each row right away is what lets the identity query below return this
                ' row's key; batching the updates would leave only the last one.
                oOutputDataAdapt.Update(dsOutputData.Tables(st.OutputTableName))
                RecordID = cmdInsert.ExecuteScalar()
                ' Example: old ID 7 saved as new key 42 adds 7→42, ID 0 replaces the seeded entry,
                ' and -1 adds no mapping at all.
                If iOldReposID > 0 Then
                    transAR.Add(iOldReposID, RecordID)
                ElseIf iOldReposID = 0 Then
                    transAR(0) = RecordID
                End If
                EndRowConversion(i)
                DoEvents()
                ' On cancel the method returns early, and rows already saved stay in the output
                ' table.
                If gCancelDBUpgrade Then
                    tblRepository = CStr(i)
                    Exit Function
                End If
            Loop
            End Using
            oOutputDataAdapt.Update(dsOutputData, st.OutputTableName)
            tblRepository = CStr(i)
            '-----------------END NEW CODE INSERT----------------------------------------
        Catch e As Exception
            ' Logs both table names with the error, then rethrows so the caller still sees the
            ' failure.
            WriteToLog("InputTable=" & st.InputTableName & "; OutputTable=" & st.OutputTableName,
                    e.Message, ELogPriority.Error, False)
            Throw e
        End Try
    End Function

End Class
