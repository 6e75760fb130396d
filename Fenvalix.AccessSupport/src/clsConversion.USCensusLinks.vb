Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Drawing
Imports DevExpress.Mvvm.Native

Partial Public Class clsConversion


#Region "tblPeopleFileLinkusCensus"
    Private Function tblPeopleFileLinkUSCensus(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String
        'USE US Census numbers as the table

        Dim oOldFenvalixAdapter As New System.Data.OleDb.OleDbDataAdapter
        Dim oOldcommand As New OleDb.OleDbCommand

        Dim oDS As DataSet = New DataSet
        Dim relation As System.Data.DataRelation

        Dim selectCommand As String = "select * from Document"
        Dim selectNameCitationCommand As String = "select * from PeopleFileLink"

        Dim iCount As Integer


        oOldFenvalixAdapter.SelectCommand = New OleDb.OleDbCommand(selectCommand, oOldFenvalixConnect)
        oOldFenvalixAdapter.Fill(oDS, "Document")

        oOldFenvalixAdapter.SelectCommand = New OleDb.OleDbCommand(selectNameCitationCommand, oOldFenvalixConnect)
        oOldFenvalixAdapter.Fill(oDS, "PeopleFileLink")


        ' The relation is added without constraints, so a duplicate PersonalFileID in Document or a
        ' link without a matching document does not stop the table's conversion.
        relation = New DataRelation("rlDocument", oDS.Tables("Document").Columns("PersonalFileID"), oDS.Tables("PeopleFileLink").Columns("PersonalFileID"), False)

        oDS.Relations.Add(relation)
        'should have the US dataset now

        FillCountriesList()

        ' The target table is emptied first so that a rerun does not duplicate rows. A cancelled
        ' run leaves only the rows added so far.
        ClearNewFenvalixTable(oNewFenvalixConnect, "tblPeopleFileLinkUSCensus")

        Dim oPersonRow As DataRow
        Dim oDocItemRow As DataRow

        'Start of the looping of file items, breaking out each column into pieces
        For Each oPersonRow In relation.ParentTable.Rows
            Dim oChildRows() As DataRow = oPersonRow.GetChildRows("rlDocument")

            For Each oDocItemRow In oChildRows
                ' Country comes from the Document row, so every link of one document gets the same
                ' result.
                Dim oCountry As String = GetCountryByExtra1(oPersonRow("Extra1"))
                If oCountry = "US" Then
                    'Continuing from country parsing above (found US country)
                    BeginRowConversion(oPersonRow, iCount)

                    'call add routine for US CENSUS data, adding record by record, column by column
                    If AddNewRowTo_tblPeopleFileLinkUSCensus(oPersonRow, oDocItemRow, oNewFenvalixConnect, iCount + 1) Then
                        iCount += 1
                    End If
                    EndRowConversion(iCount)

                End If

                'so we can break
                DoEvents()
                ' Cancellation is checked after each link, and returns the count added so far.
                If gCancelDBUpgrade Then
                    Return iCount
                End If

            Next
        Next

        Return iCount

    End Function

#End Region

End Class
