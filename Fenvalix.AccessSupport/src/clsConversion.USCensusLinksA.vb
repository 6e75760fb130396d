' Copies the old database's document-to-person links into tblPeopleFileLinkUSCensus_A, keeping
' only pairs whose document's Extra1 maps to country "US". Document and PeopleFileLink rows are
' joined in memory on PersonalFileID, the target table is cleared, and each matching pair is
' handed to AddNewRowTo_tblPeopleFileLinkUSCensus_A. The function returns the number of rows that
' insert reported as added, as a string, including when gCancelDBUpgrade stops the run early.
Imports System.Data.OleDb
Imports Fenvalix.sDataLayer
Imports Microsoft.VisualBasic.FileIO

Partial Public Class clsConversion

#Region "Section 1: Table Conversions"

#Region "2. Primary Tables"

#Region "2.* People table(s)"

#Region "2.1.1 tblPeopleMain_A & 2.1.2 tblPeopleLocation_A"
    Private Function tblPeopleFileLinkUSCensus_A(ByVal st As stTablesArray,
                                        ByVal oOldFenvalixConnect As OleDbConnection,
                                        ByVal oNewFenvalixConnect As OleDbConnection) As String
        Dim Adapter As New OleDbDataAdapter
        Dim Command As New OleDbCommand
        Dim i As Integer
        Dim oDataSet As New DataSet
        Dim sCommand As String
        Dim sCommand2 As String
        Dim oRelation As DataRelation

        sCommand = "select * from Document"
        sCommand2 = "select * from PeopleFileLink"
        Adapter.SelectCommand = New OleDbCommand(sCommand, oOldFenvalixConnect)
        Adapter.Fill(oDataSet, "Document")
        Adapter.SelectCommand = New OleDbCommand(sCommand2, oOldFenvalixConnect)
        Adapter.Fill(oDataSet, "PeopleFileLink")

        oRelation = New DataRelation("rlDocument",
            oDataSet.Tables("Document").Columns("PersonalFileID"),
                oDataSet.Tables("PeopleFileLink").Columns("PersonalFileID"), False)

        ' The relation is added without constraints, so a duplicate PersonalFileID in Document or a
        ' link without a matching document does not stop the table's conversion.
        oDataSet.Relations.Add(oRelation)
        ' Called once before the loop, so the country list is filled ahead of every
        ' GetCountryByExtra1 lookup.
        FillCountriesList()

        Call ClearNewFenvalixTable(oNewFenvalixConnect, "tblPeopleFileLinkUSCensus_A")

        For Each oParentRow As DataRow In oRelation.ParentTable.Rows
            ' A document with no links yields no child rows and is skipped, while a document with
            ' three links is tested and converted three times.
            Dim oChildRows As DataRow() = oParentRow.GetChildRows("rlDocument")

            For Each oChildRow As DataRow In oChildRows
                Dim sCountry As String = GetCountryByExtra1(oParentRow("Extra1"))
                If sCountry = "US" Then
                    BeginRowConversion(oParentRow, i)

                    ' i rises only when the insert succeeds, so after 3 successful rows the next
                    ' candidate is passed 4.
                    If AddNewRowTo_tblPeopleFileLinkUSCensus_A(oParentRow, oChildRow, oNewFenvalixConnect, i + 1) Then i += 1
                    EndRowConversion(i)
                End If
                ' Runs for every pair, including non-US ones, so the UI stays responsive and a
                ' cancel request is seen.
                DoEvents()

                'cancel conversion
                If gCancelDBUpgrade Then Return CStr(i)
            Next
        Next

        ' Zero is returned as "0" when no US pair is added.
        Return CStr(i)
    End Function
#End Region

#End Region

#End Region

#End Region


#Region "Section 5: Common Functions"

#End Region

End Class
