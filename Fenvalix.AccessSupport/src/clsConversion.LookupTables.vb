' Copies lookup tables from an old database into a new one over OLE DB, with one private function
' per table, each taking the table names in st and the two connections. Most functions load the
' input table into a DataSet, empty the output table with ClearNewFenvalixTable, build one new row
' per old row with its columns renamed, and write all of them in one adapter Update that uses SQL
' generated by an OleDbCommandBuilder. Every row loop reports through BeginRowConversion or
' EndRowConversion, calls DoEvents, and returns early when gCancelDBUpgrade is set. tblDistrict1
' stores its row count in mintDistrictIncreament, and tblDistrict2 adds that value to its IDs, so
' tblDistrict1 must run first. tblLocation and tblEvent also record old-to-new ID pairs in transLR
' and transET.
Imports Fenvalix.Common
Imports System.Collections.Generic


Partial Public Class clsConversion

	''' <summary>
	''' Unlike the others, this function runs a separate INSERT for each row as soon as it is built,
	''' so on cancel the rows already inserted stay in tblStreet. The count it returns is turned
	''' into a String by the declared return type.
	''' </summary>
	Private Function tblStreet(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String
		Dim oDA As New OleDb.OleDbDataAdapter
		Dim oC As New OleDb.OleDbCommand
		Dim oCOld As New OleDb.OleDbCommand
		Dim oDAOld As New OleDb.OleDbDataAdapter
		Dim ds As New DataSet
		Dim dsOld As New DataSet
		Dim intRowCount As Integer
		Dim sSelectORG As String
		Dim sSelectNEW As String

		sSelectORG = "Select * from " & st.InputTableName & ""
		sSelectNEW = "Select * from " & st.OutputTableName & ""
		oC.CommandText = sSelectNEW
		oC.Connection = oNewFenvalixConnect
		oDA.SelectCommand = oC
		oCOld.CommandText = sSelectORG
		oCOld.Connection = oOldFenvalixConnect
		oDAOld.SelectCommand = oCOld
		' The builder is tied to oDA and creates the INSERT for the output table from its SELECT
		' when Update runs, which is how the functions that use rows added to ds get them into the
		' new database.
		Dim oCB As New OleDb.OleDbCommandBuilder(oDA)
		' Fill opens a closed connection and closes it again afterwards, and it holds the whole
		' input table in memory before the loop starts.
		oDAOld.Fill(dsOld, st.InputTableName)
		oDA.Fill(ds, st.OutputTableName)

		' Clear Table before we conversion
		ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)

		For Each oRow As DataRow In dsOld.Tables(st.InputTableName).Rows
			intRowCount += 1
			BeginRowConversion(oRow, intRowCount)
			' OLE DB binds ? placeholders by position, not by the @ names given to AddWithValue,
			' so the order of the two AddWithValue calls must match the column list.
			Dim sNew As String = "insert into tblStreet (StreetID, Street) " & _
				" values(?,?)"
			Dim okCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sNew, oNewFenvalixConnect)
			okCmd.Parameters.AddWithValue("@StreetID", oRow("StreetID"))
			okCmd.Parameters.AddWithValue("@Street", oRow("Street"))
			okCmd.ExecuteNonQuery()
			EndRowConversion(intRowCount)
			DoEvents()
			If gCancelDBUpgrade Then
				Return intRowCount
			End If
		Next oRow
		oDA.Update(ds, st.OutputTableName)
		ds.AcceptChanges()

		Return intRowCount

	End Function

	'----------------------------------------------
	' tblSurname()
	'----------------------------------------------
	Private Function tblSurname(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String
		Dim oDA As New OleDb.OleDbDataAdapter
		Dim oC As New OleDb.OleDbCommand
		Dim oCOld As New OleDb.OleDbCommand
		Dim oDAOld As New OleDb.OleDbDataAdapter
		Dim oDSData As New DataSet
		Dim oDSOldData As New DataSet
		Dim intRowCount As Integer
		Dim sSelectORG As String
		Dim sSelectNEW As String

		sSelectORG = "Select * from " & st.InputTableName & ""
		sSelectNEW = "Select * from " & st.OutputTableName & ""
		oC.CommandText = sSelectNEW
		oC.Connection = oNewFenvalixConnect
		oDA.SelectCommand = oC
		oCOld.CommandText = sSelectORG
		oCOld.Connection = oOldFenvalixConnect
		oDAOld.SelectCommand = oCOld
		Dim oCB As New OleDb.OleDbCommandBuilder(oDA)
		oDAOld.Fill(oDSOldData, st.InputTableName)
		oDA.Fill(oDSData, st.OutputTableName)

		' Clear Table before we conversion
		ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)

		For Each dr As DataRow In oDSOldData.Tables(st.InputTableName).Rows
			intRowCount += 1
			BeginRowConversion(dr, intRowCount)
			Dim oDataRow As DataRow = oDSData.Tables(st.OutputTableName).NewRow

			Dim oCol As DataColumnCollection = oDSOldData.Tables(st.InputTableName).Columns

			' Surname is filled from the old "Alternate Surname" column. Concatenating with ""
			' turns a DBNull into an empty string instead of storing a null.
			oDataRow("SurnameID") = dr("SurnameID")
			oDataRow("Surname") = dr("Alternate Surname") & ""
			' Rows.Add marks the row as Added, which makes Update send an INSERT for it.
			oDSData.Tables(st.OutputTableName).Rows.Add(oDataRow)
			EndRowConversion(intRowCount)
			DoEvents()

			If gCancelDBUpgrade Then
				Return intRowCount
			End If
		Next dr

		' No row reaches the database until the loop has finished, so a cancel that returns inside
		' the loop writes nothing from this table.
		oDA.Update(oDSData, st.OutputTableName)
		oDSData.AcceptChanges()

		Return intRowCount

	End Function
	'----------------------------------------------
	' tblState()
	'----------------------------------------------
	Private Function tblState(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String
		Dim oDA As New OleDb.OleDbDataAdapter
		Dim oC As New OleDb.OleDbCommand
		Dim oCOld As New OleDb.OleDbCommand
		Dim oDAOld As New OleDb.OleDbDataAdapter
		Dim oDSData As New DataSet
		Dim oDSOldData As New DataSet
		Dim intRowCount As Integer
		Dim sSelectORG As String
		Dim sSelectNEW As String

		sSelectORG = "Select * from " & st.InputTableName & ""
		sSelectNEW = "Select * from " & st.OutputTableName & ""

		' Clear Table before we conversion
		ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)

		oC.CommandText = sSelectNEW
		oC.Connection = oNewFenvalixConnect
		oDA.SelectCommand = oC
		oCOld.CommandText = sSelectORG
		oCOld.Connection = oOldFenvalixConnect
		oDAOld.SelectCommand = oCOld
		Dim oCB As New OleDb.OleDbCommandBuilder(oDA)
		oDAOld.Fill(oDSOldData, st.InputTableName)
		oDA.Fill(oDSData, st.OutputTableName)
		' Tables(0) is the output table because it is the only table filled into oDSData.
		' Rows.Clear removes rows only from memory and does not mark them deleted, so Update sends
		' no DELETE for them.
		oDSData.Tables(0).Rows.Clear()
		For Each dr As DataRow In oDSOldData.Tables(st.InputTableName).Rows
			intRowCount += 1
			BeginRowConversion(dr, intRowCount)
			Dim oDataRow As DataRow = oDSData.Tables(st.OutputTableName).NewRow

			Dim oCol As DataColumnCollection = oDSOldData.Tables(st.InputTableName).Columns
			oDataRow("StateID") = dr("StateID")
			' IIf evaluates both branches before it chooses, and a DBNull State becomes a single
			' space.
			oDataRow("State") = IIf(IsDBNull(dr("State")), " ", dr("State"))
			' An empty string is also changed to a single space, so State is never left empty. For
			' example, "" becomes " " and "Kent" is kept as it is.
			If String.IsNullOrEmpty(oDataRow("State")) Then
				oDataRow("State") = " "
			End If
			oDSData.Tables(st.OutputTableName).Rows.Add(oDataRow)
			EndRowConversion(intRowCount)
			DoEvents()

			If gCancelDBUpgrade Then
				Return intRowCount
			End If
		Next dr

		oDA.Update(oDSData, st.OutputTableName)

		Return intRowCount

	End Function

	Private Function tblCountry(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String
		Dim oCOld As New OleDb.OleDbCommand
		Dim oDAOld As New OleDb.OleDbDataAdapter
		Dim oC As New OleDb.OleDbCommand
		Dim oDA As OleDb.OleDbDataAdapter
		Dim oDSData As New DataSet
		Dim oDSOldData As New DataSet
		Dim sSelectORG As String
		Dim sSelectNEW As String
		Dim intRowCount As Integer
		Dim oDR As DataRow

		sSelectORG = "select * from " & st.InputTableName & ""
		sSelectNEW = "select * from " & st.OutputTableName & ""

		' Read International Table
		oC.CommandText = sSelectORG
		' In this function oC reads from the old connection, and the adapter for the new table is
		' built from the SELECT string instead.
		oC.Connection = oOldFenvalixConnect
		oDAOld.SelectCommand = oC
		oDAOld.Fill(oDSOldData, st.InputTableName)

		' Read the Countries table
		oDA = New OleDb.OleDbDataAdapter(sSelectNEW, oNewFenvalixConnect)
		Dim cb As New OleDb.OleDbCommandBuilder(oDA)
		oDA.Fill(oDSData, st.OutputTableName)

		' clear current data from table, because we want to add records to it below
		ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)
		' Clearing and then accepting changes leaves the local table empty with no pending
		' deletes, so Update sees only the rows added in the loop.
		oDSData.Tables(st.OutputTableName).Rows.Clear()
		oDSData.AcceptChanges()

		For Each oDR In oDSOldData.Tables(st.InputTableName).Rows
			intRowCount += 1
			BeginRowConversion(oDR, intRowCount)
			Dim oDataRow As DataRow = oDSData.Tables(st.OutputTableName).NewRow

			Dim oCol As DataColumnCollection = oDSOldData.Tables(st.InputTableName).Columns
			oDataRow("CountryID") = oDR("CountryID")
			oDataRow("Country") = oDR("Country") & ""
			oDSData.Tables(st.OutputTableName).Rows.Add(oDataRow)
			EndRowConversion(intRowCount)
			DoEvents()

			If gCancelDBUpgrade Then
				Return intRowCount
			End If
		Next oDR

		oDA.Update(oDSData, st.OutputTableName)
		oDSData.AcceptChanges()

		Return intRowCount
	End Function
	'----------------------------------------------
	' tblParish()
	' 	Place 4
	'----------------------------------------------
	Private Function tblParish(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String
		Dim oDA As New OleDb.OleDbDataAdapter
		Dim oC As New OleDb.OleDbCommand
		Dim oCOld As New OleDb.OleDbCommand
		Dim oDAOld As New OleDb.OleDbDataAdapter
		Dim ds As New DataSet
		Dim dsOld As New DataSet
		Dim intRowCount As Integer
		Dim sSelectORG As String
		Dim sSelectNEW As String


		sSelectORG = "select * from " & st.InputTableName & ""
		sSelectNEW = "select * from " & st.OutputTableName & ""

		oC.CommandText = sSelectNEW
		oC.Connection = oNewFenvalixConnect
		oDA.SelectCommand = oC
		oCOld.CommandText = sSelectORG
		oCOld.Connection = oOldFenvalixConnect
		oDAOld.SelectCommand = oCOld
		Dim oCB As New OleDb.OleDbCommandBuilder(oDA)
		oDAOld.Fill(dsOld, st.InputTableName)
		oDA.Fill(ds, st.OutputTableName)

		' Clear Table before we conversion
		ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)

		For Each oRow As DataRow In dsOld.Tables(st.InputTableName).Rows
			intRowCount += 1
			BeginRowConversion(oRow, intRowCount)
			Dim oDataRow As DataRow = ds.Tables(st.OutputTableName).NewRow

			Dim oCol As DataColumnCollection = dsOld.Tables(st.InputTableName).Columns
			' The new key and name come from the old Place4ID and Place4 columns, and a null name
			' becomes an empty string.
			oDataRow("ParishID") = oRow("Place4ID")
			oDataRow("Parish") = oRow("Place4") & ""
			ds.Tables(st.OutputTableName).Rows.Add(oDataRow)
			EndRowConversion(intRowCount)
			DoEvents()

			If gCancelDBUpgrade Then
				Return intRowCount
			End If
		Next oRow

		oDA.Update(ds, st.OutputTableName)
		ds.AcceptChanges()

		Return intRowCount

	End Function

	Private Function tblVillage(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String
		Dim oDA As New OleDb.OleDbDataAdapter
		Dim oC As New OleDb.OleDbCommand
		Dim oCOld As New OleDb.OleDbCommand
		Dim oDAOld As New OleDb.OleDbDataAdapter
		Dim ds As New DataSet
		Dim dsOld As New DataSet
		Dim intRowCount As Integer
		Dim sSelectORG As String
		Dim sSelectNEW As String


		sSelectORG = "select * from " & st.InputTableName & ""
		sSelectNEW = "select * from " & st.OutputTableName & ""


		oC.CommandText = sSelectNEW
		oC.Connection = oNewFenvalixConnect
		oDA.SelectCommand = oC
		oCOld.CommandText = sSelectORG
		oCOld.Connection = oOldFenvalixConnect
		oDAOld.SelectCommand = oCOld
		Dim oCB As New OleDb.OleDbCommandBuilder(oDA)
		oDAOld.Fill(dsOld, st.InputTableName)
		oDA.Fill(ds, st.OutputTableName)

		' Clear Table before we conversion
		ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)

		For Each oRow As DataRow In dsOld.Tables(st.InputTableName).Rows
			intRowCount += 1
			BeginRowConversion(oRow, intRowCount)
			Dim oDataRow As DataRow = ds.Tables(st.OutputTableName).NewRow

			Dim oCol As DataColumnCollection = dsOld.Tables(st.InputTableName).Columns
			' VillageID and Village are copied from Place2ID and Place2 without any change to the
			' values.
			oDataRow("VillageID") = oRow("Place2ID")
			oDataRow("Village") = oRow("Place2") & ""
			ds.Tables(st.OutputTableName).Rows.Add(oDataRow)
			EndRowConversion(intRowCount)
			DoEvents()

			If gCancelDBUpgrade Then
				Return intRowCount
			End If
		Next oRow
		oDA.Update(ds, st.OutputTableName)
		ds.AcceptChanges()
		Return intRowCount

	End Function

	'-------------------------------
	' tblDistrict1()	(District 1)
	'-------------------------------
	Private Function tblDistrict1(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String
		Dim oDA As New OleDb.OleDbDataAdapter
		Dim oC As New OleDb.OleDbCommand
		Dim oCOld As New OleDb.OleDbCommand
		Dim oDAOld As New OleDb.OleDbDataAdapter
		Dim ds As New DataSet
		Dim dsOld As New DataSet
		Dim intRowCount As Integer
		Dim sSelectORG As String
		Dim sSelectNEW As String


		sSelectORG = "select * from " & st.InputTableName & ""
		sSelectNEW = "select * from " & st.OutputTableName & ""

		oC.CommandText = sSelectNEW
		oC.Connection = oNewFenvalixConnect
		oDA.SelectCommand = oC
		oCOld.CommandText = sSelectORG
		oCOld.Connection = oOldFenvalixConnect
		oDAOld.SelectCommand = oCOld
		Dim oCB As New OleDb.OleDbCommandBuilder(oDA)

		'Clear District Table before conversion begins
		ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)

		' The table is cleared before the Fill, so ds starts empty and Update inserts only the
		' rows read from the input table.
		oDAOld.Fill(dsOld, st.InputTableName)
		oDA.Fill(ds, st.OutputTableName)

		For Each oRow As DataRow In dsOld.Tables(st.InputTableName).Rows
			intRowCount += 1
			BeginRowConversion(oRow, intRowCount)
			Dim oDataRow As DataRow = ds.Tables(st.OutputTableName).NewRow

			Dim oCol As DataColumnCollection = dsOld.Tables(st.InputTableName).Columns
			' DistrictID keeps the old Place1ID value. tblDistrict2 writes into the same output
			' table, using IDs shifted by this function's row count.
			oDataRow("DistrictID") = oRow("Place1ID")
			oDataRow("District") = oRow("Place1") & ""
			ds.Tables(st.OutputTableName).Rows.Add(oDataRow)
			EndRowConversion(intRowCount)
			DoEvents()

			If gCancelDBUpgrade Then
				Return intRowCount
			End If
		Next oRow
		oDA.Update(ds, st.OutputTableName)
		ds.AcceptChanges()
		' This is set only after a loop that was not cancelled, because a cancel returns earlier
		' and leaves mintDistrictIncreament as it was. For example, 40 input rows give an offset
		' of 40.
		mintDistrictIncreament = intRowCount
		Return intRowCount

	End Function
	'-------------------------------
	' tblDistrict2()	(District 2)
	'-------------------------------
	Private Function tblDistrict2(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String
		Dim oDA As New OleDb.OleDbDataAdapter
		Dim oC As New OleDb.OleDbCommand
		Dim oCOld As New OleDb.OleDbCommand
		Dim oDAOld As New OleDb.OleDbDataAdapter
		Dim ds As New DataSet
		Dim dsOld As New DataSet
		Dim intRowCount As Integer
		Dim sSelectORG As String
		Dim sSelectNEW As String


		sSelectORG = "select * from " & st.InputTableName & ""
		sSelectNEW = "select * from " & st.OutputTableName & ""
		oC.CommandText = sSelectNEW
		oC.Connection = oNewFenvalixConnect
		oDA.SelectCommand = oC
		oCOld.CommandText = sSelectORG
		oCOld.Connection = oOldFenvalixConnect
		oDAOld.SelectCommand = oCOld
		Dim oCB As New OleDb.OleDbCommandBuilder(oDA)
		' This function does not clear the output table, so the rows written by tblDistrict1 stay
		' and these rows are added after them.
		oDAOld.Fill(dsOld, st.InputTableName)
		oDA.Fill(ds, st.OutputTableName)

		For Each oRow As DataRow In dsOld.Tables(st.InputTableName).Rows
			intRowCount += 1
			BeginRowConversion(oRow, intRowCount)
			Dim oDataRow As DataRow = ds.Tables(st.OutputTableName).NewRow

			Dim oCol As DataColumnCollection = dsOld.Tables(st.InputTableName).Columns

			' The offset from tblDistrict1 moves these IDs into another range. With
			' mintDistrictIncreament at 40, a Place3ID of 5 is stored as DistrictID 45.
			oDataRow("DistrictID") = oRow("Place3ID") + mintDistrictIncreament
			oDataRow("District") = oRow("Place3") & ""
			ds.Tables(st.OutputTableName).Rows.Add(oDataRow)
			EndRowConversion(intRowCount)
			DoEvents()

			If gCancelDBUpgrade Then
				Return intRowCount
			End If
		Next oRow
		oDA.Update(ds, st.OutputTableName)
		ds.AcceptChanges()

		Return intRowCount

	End Function

	Private Function tblRole(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDb.OleDbConnection, ByVal oNewFenvalixConnect As OleDb.OleDbConnection) As String
		Dim oDA As New OleDb.OleDbDataAdapter
		Dim oC As New OleDb.OleDbCommand
		Dim oCOld As New OleDb.OleDbCommand
		Dim oDAOld As New OleDb.OleDbDataAdapter
		Dim ds As New DataSet
		Dim dsOld As New DataSet
		Dim intRowCount As Integer
		Dim sSelectORG As String
		Dim sSelectNEW As String


		sSelectORG = "select * from " & st.InputTableName & ""
		sSelectNEW = "select * from " & st.OutputTableName & ""

		oC.CommandText = sSelectNEW
		oC.Connection = oNewFenvalixConnect
		oDA.SelectCommand = oC
		oCOld.CommandText = sSelectORG
		oCOld.Connection = oOldFenvalixConnect
		oDAOld.SelectCommand = oCOld
		Dim oCB As New OleDb.OleDbCommandBuilder(oDA)
		oDAOld.Fill(dsOld, st.InputTableName)
		oDA.Fill(ds, st.OutputTableName)

		'Clear Table before we conversion
		ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)

		For Each oRow As DataRow In dsOld.Tables(st.InputTableName).Rows
			intRowCount += 1
			BeginRowConversion(oRow, intRowCount)
			Dim oDataRow As DataRow = ds.Tables(st.OutputTableName).NewRow

			Dim oCol As DataColumnCollection = dsOld.Tables(st.InputTableName).Columns
			' RoleID and Role come from Place5ID and Place5, and a null name becomes an empty
			' string.
			oDataRow("RoleID") = oRow("Place5ID")
			oDataRow("Role") = oRow("Place5") & ""
			ds.Tables(st.OutputTableName).Rows.Add(oDataRow)
			EndRowConversion(intRowCount)
			DoEvents()

			If gCancelDBUpgrade Then
				Return intRowCount
			End If
		Next oRow

		oDA.Update(ds, st.OutputTableName)
		ds.AcceptChanges()

		Return intRowCount
	End Function

	''' <summary>
	''' Only the Location text is copied, and the new database assigns the key. The key it assigns
	''' is read back into IDLR and paired with the old LocationID in transLR.
	''' </summary>
	Private Function tblLocation(ByVal st As stTablesArray, ByVal OldFenvalixConnect As OleDb.OleDbConnection, ByVal NewFenvalixConnect As OleDb.OleDbConnection) As String

		Dim oDA As New OleDb.OleDbDataAdapter
		Dim oC As New OleDb.OleDbCommand
		Dim oCOld As New OleDb.OleDbCommand
		Dim oDATMP As New OleDb.OleDbDataAdapter
		Dim ds As New DataSet
		Dim oDSOld As New DataSet
		Dim sSelectORG As String
		Dim sSelectNEW As String


		sSelectORG = "select * from " & st.InputTableName & ""
		sSelectNEW = "select * from " & st.OutputTableName & ""


		oC.CommandText = sSelectNEW
		oC.Connection = NewFenvalixConnect
		oDA.SelectCommand = oC
		Dim oCB As New OleDb.OleDbCommandBuilder(oDA)
		' The handler runs after each row's command during Update, and it fills IDLR on each row
		' that was inserted successfully.
		AddHandler oDA.RowUpdated, AddressOf LocationRowUpdated
		oDA.Fill(ds, st.OutputTableName)



		oCOld.CommandText = sSelectORG
		oCOld.Connection = OldFenvalixConnect
		oDATMP.SelectCommand = oCOld
		oDATMP.Fill(oDSOld, st.InputTableName)

		' intMaxID is the upper limit of the loop, which tries every LocationID from 1 up to that
		' value.
		Dim intMaxID As Integer = MCommon.MaxIDGet(oDSOld)
		Dim intRow As Integer
		' Rows.Find needs a primary key on the table, and LocationID is that key here.
		Dim colPK(0) As DataColumn
		colPK(0) = oDSOld.Tables(st.InputTableName).Columns("LocationID")
		oDSOld.Tables(st.InputTableName).PrimaryKey = colPK
		' transLR also maps 0 to 0, next to the real pairs added after Update.
		transLR.Add(0, 0)
		Dim dctPending As New Dictionary(Of Object, DataRow)

		' Walking the IDs in order inserts rows in ascending LocationID order. An ID with no row,
		' such as 3 when only 1, 2 and 4 exist, returns Nothing from Find and is skipped.
		For intRow = 1 To intMaxID
			Dim dr As DataRow = oDSOld.Tables(st.InputTableName).Rows.Find(intRow)
			BeginRowConversion(dr, intRow)
			Dim odataRow = ds.Tables(st.OutputTableName).NewRow()
			If Not dr Is Nothing Then
				odataRow("Location") = dr("Location")

				ds.Tables(st.OutputTableName).Rows.Add(odataRow)
				EndRowConversion(intRow)
				' The row is kept with its old ID; IDLR is read after the Update below has
				' stored it. Add throws on a repeated LocationID.
				dctPending.Add(dr("LocationID"), odataRow)
			End If
			DoEvents()

			If gCancelDBUpgrade Then
				' On cancel this returns the loop index, which is the last ID tried and not a
				' count. Update and the transLR pairs are skipped, so transLR holds only the 0
				' pair.
				Return intRow
			End If

		Next intRow

		' commit new data to table
		oDA.Update(ds, st.OutputTableName)
		' This loop must run after Update, because IDLR has a value only once LocationRowUpdated
		' has run for that row.
		For Each kv As KeyValuePair(Of Object, DataRow) In dctPending
			transLR.Add(kv.Key, kv.Value("IDLR"))
		Next kv

		' The result is the highest ID, not the number of rows found. With IDs 1, 2 and 4 and a
		' maximum of 4, it returns 4.
		Return intMaxID

	End Function

	''' <summary>
	''' Reads the key the database generated for the row just inserted and stores it in the
	''' in-memory row's IDLR column, which is the row held in dctPending.
	''' </summary>
	Private Sub LocationRowUpdated(ByVal sender As Object, ByVal e As OleDb.OleDbRowUpdatedEventArgs)
		If e.Status = UpdateStatus.Continue AndAlso e.StatementType = StatementType.Insert Then
			' @@IDENTITY is kept per connection, so the query must run on the same connection as
			' the INSERT. That is why it uses e.Command.Connection.
			Dim oCID As New OleDb.OleDbCommand("SELECT @@IDENTITY", e.Command.Connection)
			e.Row("IDLR") = oCID.ExecuteScalar()
		End If
	End Sub

	''' <summary>
	''' Reads the old events one at a time and turns each event text into an ID from GetDictID. It
	''' records each old EventID against that new ID in transET.
	''' </summary>
	Private Function tblEvent(ByVal st As stTablesArray, ByVal OldFenvalixConnect As OleDb.OleDbConnection, ByVal NewFenvalixConnect As OleDb.OleDbConnection) As String

		Dim oCOld As New OleDb.OleDbCommand
		Dim oDAOLD As New OleDb.OleDbDataAdapter
		Dim dsOLD As New DataSet
		Dim sSelectORG As String
		Dim intNewID As Integer
		Dim intOldID As Integer
		Dim strEventText As String


		sSelectORG = "select * from " & st.InputTableName & ""

		oCOld.CommandText = sSelectORG
		oCOld.Connection = OldFenvalixConnect
		oDAOLD.SelectCommand = oCOld

		' Unlike Fill, ExecuteReader does not open the connection, so OldFenvalixConnect must already
		' be open.
		Dim oDRED As OleDb.OleDbDataReader = oCOld.ExecuteReader
		Dim intRow As Integer = 0
		Try
		' Zero maps to zero, as in transLR.
		transET.Add(0, 0)

		Do While (oDRED.Read())
			' A null EventID becomes -1, so the check below skips that row, and a null event text
			' becomes "".
			intOldID = IIf(IsDBNull(oDRED("EventID")), -1, oDRED("EventID"))
			strEventText = IIf(IsDBNull(oDRED("Event")), "", oDRED("Event"))
			' Skipped rows are not counted. For example, rows with EventIDs 7, null and 9 give an
			' intRow of 2.
			If (intOldID >= 0) Then
				intNewID = GetDictID(CBLDictionary.DictionaryModesEnum.dmEvent, strEventText)
				transET.Add(intOldID, intNewID)
				intRow += 1
				EndRowConversion(intRow)
			End If
			DoEvents()

			If gCancelDBUpgrade Then
				' Returning from inside the Try still runs the Finally block, so the reader is
				' closed on cancel too.
				Return intRow
			End If
		Loop

		Finally
			' Closing the reader frees the connection, which cannot run another command while the
			' reader is open.
			oDRED.Close()
		End Try


		' This returns the number of converted rows, like the cancel path.
		Return intRow

	End Function


End Class
