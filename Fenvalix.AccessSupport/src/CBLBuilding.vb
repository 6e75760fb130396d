' Reads and writes the detail records that link a person or a business to a document. Data moves
' between query results, two plain structures and the parameter list of the shared command held by
' MCommon.gclsDAFenvalix. The DetailsGet methods run a by-ID query and copy the first returned row
' into a structure, replacing database nulls with 0, an empty string or MCommon.GetDefDate. The
' DetailUpdate methods clear the shared command, let the matching ParametersFill method load it,
' run the update query and clear it again. ParametersFill reverses the null replacement, so a
' record that is read and then written back keeps its nulls.
#Region "Imports"
Imports Fenvalix.Common
Imports COLEDBDataAccess
Imports System.Data.OleDb
#End Region

''' <summary>Class of helper functions for Builings linking UI</summary>
Public Class CBLBuilding

	''' <summary>Get the details of the PeopleFileLink</summary>
	Public Function PFLDetailsGet(ByVal DocumentType As v3DocTypeEnum,
			ByVal ID As Integer) As PeopleFileLinkDetails
		' Any failure is rethrown to the caller, including a missing row or a failed cast of a
		' column. Nothing is handled here.
		Try 'Reset the parameters
			Dim drPFL As System.Data.DataRow
			Dim udtDetails As New PeopleFileLinkDetails
			Dim arrParams As System.Collections.ArrayList = New System.Collections.ArrayList
			Dim paramID As OleDbParameter
			With MCommon.gclsDAFenvalix
				' The command and its parameter list are shared by every method in this class.
				' Clearing them stops leftovers from an earlier call from going out with this
				' query. The ID itself travels in arrParams, not in this list.
				.mcomCommand.Parameters.Clear()
				' The same helper names the ID parameter in PFLParametersFill, so reads and
				' updates use one naming rule for ID.
				paramID = New OleDbParameter(MCommon.FieldNameToParamName("ID"), ID) 'ID
				arrParams.Add(paramID)
				' SPExecute's result is cast to DataSet here, but the update methods convert it
				' with CInt. Its type therefore follows the execute mode passed in.
				Dim dsCBLRecords As DataSet = CType(.SPExecute(
					"qryPeopleFileLinkGetByID", COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, arrParams), DataSet)
				With udtDetails 'Fill out the structure
					' Only the first row is read. If the ID matches nothing, Rows(0) throws and
					' the exception passes out through the Catch, so callers should pass an ID
					' that exists.
					drPFL = dsCBLRecords.Tables(0).Rows(0)

					' Each integer column maps DBNull to 0. For example, a row with a null CityID
					' gives CityID = 0, and PFLParametersFill turns that 0 back into DBNull on
					' update. IIf evaluates both branches, which does no harm here because both
					' only read the row.
					.ID = CInt(IIf(IsDBNull(drPFL.Item("ID")), 0, drPFL.Item("ID")))
					.PersonID = CInt(IIf(IsDBNull(drPFL.Item("PersonID")), 0, drPFL.Item("PersonID")))
					.DocumentID = CInt(IIf(IsDBNull(drPFL.Item("DocumentID")), 0, drPFL.Item("DocumentID")))
					.DocumentTypeID = CInt(IIf(IsDBNull(drPFL.Item("DocumentTypeID")), 0, drPFL.Item("DocumentTypeID")))
					.SurnameID = CInt(IIf(IsDBNull(drPFL.Item("SurnameID")), 0, drPFL.Item("SurnameID")))
					.GivenID = CInt(IIf(IsDBNull(drPFL.Item("GivenID")), 0, drPFL.Item("GivenID")))
					.MonthID = CInt(IIf(IsDBNull(drPFL.Item("MonthID")), 0, drPFL.Item("MonthID")))
					.CityID = CInt(IIf(IsDBNull(drPFL.Item("CityID")), 0, drPFL.Item("CityID")))
					.TownshipID = CInt(IIf(IsDBNull(drPFL.Item("TownshipID")), 0, drPFL.Item("TownshipID")))
					.CountyID = CInt(IIf(IsDBNull(drPFL.Item("CountyID")), 0, drPFL.Item("CountyID")))
					.CountryID = CInt(IIf(IsDBNull(drPFL.Item("CountryID")), 0, drPFL.Item("CountryID")))
					.StreetID = CInt(IIf(IsDBNull(drPFL.Item("StreetID")), 0, drPFL.Item("StreetID")))
					.StateID = CInt(IIf(IsDBNull(drPFL.Item("StateID")), 0, drPFL.Item("StateID")))
					' String columns map DBNull to an empty string. Values such as PurchasePrice
					' or DatePurchased stay as text, in whatever form CStr produces from the
					' stored value.
					.Page = CStr(IIf(IsDBNull(drPFL.Item("Page")), "", drPFL.Item("Page")))
					.Day = CStr(IIf(IsDBNull(drPFL.Item("Day")), "", drPFL.Item("Day")))
					.Year = CStr(IIf(IsDBNull(drPFL.Item("Year")), "", drPFL.Item("Year")))
					.AptSuite = CStr(IIf(IsDBNull(drPFL.Item("AptSuite")), "", drPFL.Item("AptSuite")))
					.O_R = CStr(IIf(IsDBNull(drPFL.Item("O_R")), "", drPFL.Item("O_R")))
					.DatePurchased = CStr(IIf(IsDBNull(drPFL.Item("DatePurchased")), "", drPFL.Item("DatePurchased")))
					.PurchasedInstr = CStr(IIf(IsDBNull(drPFL.Item("PurchasedInstr")), "", drPFL.Item("PurchasedInstr")))
					.PurchasePrice = CStr(IIf(IsDBNull(drPFL.Item("PurchasePrice")), "", drPFL.Item("PurchasePrice")))
					.PurchasedFrom = CStr(IIf(IsDBNull(drPFL.Item("PurchasedFrom")), "", drPFL.Item("PurchasedFrom")))
					.DateSold = CStr(IIf(IsDBNull(drPFL.Item("DateSold")), "", drPFL.Item("DateSold")))
					.SalePrice = CStr(IIf(IsDBNull(drPFL.Item("SalePrice")), "", drPFL.Item("SalePrice")))
					.SoldTo = CStr(IIf(IsDBNull(drPFL.Item("SoldTo")), "", drPFL.Item("SoldTo")))
					.Improvments = CStr(IIf(IsDBNull(drPFL.Item("Improvments")), "", drPFL.Item("Improvments")))
					.Remarks = CStr(IIf(IsDBNull(drPFL.Item("Remarks")), "", drPFL.Item("Remarks")))
					' The Date field has no null state, so a null UpdateDate becomes the
					' MCommon.GetDefDate value instead.
					.UpdateDate = CDate(IIf(IsDBNull(drPFL.Item("UpdateDate")), MCommon.GetDefDate, drPFL.Item("UpdateDate")))
					.UpdatedBy = CStr(IIf(IsDBNull(drPFL.Item("UpdatedBy")), "", drPFL.Item("UpdatedBy")))
				End With
			End With
			' The structure is a value type, so the caller receives its own copy.
			Return udtDetails
		Catch theException As Exception
			Throw theException
		End Try
	End Function
	''' <summary>Get the details of the BuisnessLInk</summary>
	Public Function BLDetailsGet(ByVal DocumentType As v3DocTypeEnum,
			ByVal ID As Integer) As BusinessLinkDetails
		Try
			Dim drBL As System.Data.DataRow
			Dim udtDetails As New BusinessLinkDetails
			Dim arrParams As System.Collections.ArrayList = New System.Collections.ArrayList
			Dim paramID As OleDbParameter
			With MCommon.gclsDAFenvalix
				.mcomCommand.Parameters.Clear()
				paramID = New OleDbParameter(MCommon.FieldNameToParamName("ID"), ID) 'ID
				arrParams.Add(paramID)
				' Works the same way as PFLDetailsGet but against the business query, with
				' BusinessID in place of PersonID and one extra column.
				Dim dsBLRecords As DataSet = CType(.SPExecute(
					"qryBusinessFileLinkDetalGetByID", COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, arrParams), DataSet)
				With udtDetails 'Fill out the structure
					drBL = dsBLRecords.Tables(0).Rows(0)

					.ID = CInt(IIf(IsDBNull(drBL.Item("ID")), 0, drBL.Item("ID")))
					.BusinessID = CInt(IIf(IsDBNull(drBL.Item("BusinessID")), 0, drBL.Item("BusinessID")))
					.DocumentID = CInt(IIf(IsDBNull(drBL.Item("DocumentID")), 0, drBL.Item("DocumentID")))
					.DocumentTypeID = CInt(IIf(IsDBNull(drBL.Item("DocumentTypeID")), 0, drBL.Item("DocumentTypeID")))
					.SurnameID = CInt(IIf(IsDBNull(drBL.Item("SurnameID")), 0, drBL.Item("SurnameID")))
					.GivenID = CInt(IIf(IsDBNull(drBL.Item("GivenID")), 0, drBL.Item("GivenID")))
					.MonthID = CInt(IIf(IsDBNull(drBL.Item("MonthID")), 0, drBL.Item("MonthID")))
					.CityID = CInt(IIf(IsDBNull(drBL.Item("CityID")), 0, drBL.Item("CityID")))
					.TownshipID = CInt(IIf(IsDBNull(drBL.Item("TownshipID")), 0, drBL.Item("TownshipID")))
					.CountyID = CInt(IIf(IsDBNull(drBL.Item("CountyID")), 0, drBL.Item("CountyID")))
					.CountryID = CInt(IIf(IsDBNull(drBL.Item("CountryID")), 0, drBL.Item("CountryID")))
					.StreetID = CInt(IIf(IsDBNull(drBL.Item("StreetID")), 0, drBL.Item("StreetID")))
					.StateID = CInt(IIf(IsDBNull(drBL.Item("StateID")), 0, drBL.Item("StateID")))
					.Page = CStr(IIf(IsDBNull(drBL.Item("Page")), "", drBL.Item("Page")))
					.Day = CStr(IIf(IsDBNull(drBL.Item("Day")), "", drBL.Item("Day")))
					.Year = CStr(IIf(IsDBNull(drBL.Item("Year")), "", drBL.Item("Year")))
					.AptSuite = CStr(IIf(IsDBNull(drBL.Item("AptSuite")), "", drBL.Item("AptSuite")))
					.O_R = CStr(IIf(IsDBNull(drBL.Item("O_R")), "", drBL.Item("O_R")))
					.DatePurchased = CStr(IIf(IsDBNull(drBL.Item("DatePurchased")), "", drBL.Item("DatePurchased")))
					.PurchasedInstr = CStr(IIf(IsDBNull(drBL.Item("PurchasedInstr")), "", drBL.Item("PurchasedInstr")))
					.PurchasePrice = CStr(IIf(IsDBNull(drBL.Item("PurchasePrice")), "", drBL.Item("PurchasePrice")))
					.PurchasedFrom = CStr(IIf(IsDBNull(drBL.Item("PurchasedFrom")), "", drBL.Item("PurchasedFrom")))
					.DateSold = CStr(IIf(IsDBNull(drBL.Item("DateSold")), "", drBL.Item("DateSold")))
					.SalePrice = CStr(IIf(IsDBNull(drBL.Item("SalePrice")), "", drBL.Item("SalePrice")))
					.SoldTo = CStr(IIf(IsDBNull(drBL.Item("SoldTo")), "", drBL.Item("SoldTo")))
					.Improvments = CStr(IIf(IsDBNull(drBL.Item("Improvments")), "", drBL.Item("Improvments")))
					.Remarks = CStr(IIf(IsDBNull(drBL.Item("Remarks")), "", drBL.Item("Remarks")))
					.UpdateDate = CDate(IIf(IsDBNull(drBL.Item("UpdateDate")), MCommon.GetDefDate, drBL.Item("UpdateDate")))
					.UpdatedBy = CStr(IIf(IsDBNull(drBL.Item("UpdatedBy")), "", drBL.Item("UpdatedBy")))
					' AKA is the only column whose name differs from its field. It fills Name, and
					' BLParametersFill sends Name back as @AKA.
					.Name = CStr(IIf(IsDBNull(drBL.Item("AKA")), "", drBL.Item("AKA")))
				End With
			End With
			Return udtDetails
		Catch theException As Exception
			Throw theException
		End Try
	End Function
	''' <summary>Update the details of the PeopleFileLink</summary>
	Public Function PFLDetailUpdate(ByVal DocumentType As v3DocTypeEnum,
				ByVal Detail As PeopleFileLinkDetails) As Integer
		Dim UpdatedRows As Integer
		With MCommon.gclsDAFenvalix
			.mcomCommand.Parameters.Clear()
			' PFLParametersFill writes straight into mcomCommand.Parameters, which is why
			' SPExecute receives Nothing for its own list. The clear just above must stay, or
			' stale parameters would sit ahead of these and shift every position.
			PFLParametersFill(MCommon.enmActionTypes.atUpdate, Detail)
			' CInt turns SPExecute's non-query result into the count this method returns.
			UpdatedRows = CInt(.SPExecute("qryPeopleFileLinkUpdate",
									COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing))
			' -1 is the only value that skips MCommon.UpdateAltSurnames, so PersonID 0 still
			' triggers it. The call comes after the link row has been written.
			If Detail.PersonID <> -1 Then MCommon.UpdateAltSurnames(Detail.PersonID)
			' Clearing again leaves the shared command empty for the next caller. If SPExecute
			' throws, this line is skipped, and the parameters stay until another method clears
			' them at its start.
			.mcomCommand.Parameters.Clear()
			Return UpdatedRows
		End With
	End Function
	''' <summary>Update the details of the BuisnessLInk</summary>
	Public Function BLDetailUpdate(ByVal DocumentType As v3DocTypeEnum,
				ByVal Detail As BusinessLinkDetails) As Integer
		Dim UpdatedRows As Integer
		With MCommon.gclsDAFenvalix
			.mcomCommand.Parameters.Clear()
			' Same sequence as PFLDetailUpdate, except that nothing runs after the business
			' update.
			BLParametersFill(MCommon.enmActionTypes.atUpdate, Detail)
			UpdatedRows = CInt(.SPExecute("qryBusinessFileLinkUpdate",
									COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing))
			.mcomCommand.Parameters.Clear()
			Return UpdatedRows
		End With
	End Function
	''' <summary>Fill the collection of parameters for insert/update</summary>
	Public Sub PFLParametersFill(ByVal Actiontype As MCommon.enmActionTypes,
			ByVal udtPFLDetails As PeopleFileLinkDetails)
		' This collection is the shared command's own, so each AddWithValue changes state that
		' SPExecute later uses, and the caller must clear it first. OleDb binds parameters by
		' position rather than by name, so the order of these calls must match the parameter order
		' in the saved query.
		Dim paramColl As OleDbParameterCollection = MCommon.gclsDAFenvalix.mcomCommand.Parameters

		'Add params for INSERT
		If Actiontype = MCommon.enmActionTypes.atAdd Then 'ID
			' For an add, the ID is placed first. For an update, it is placed last, below. Any
			' other action type sends no ID at all.
			paramColl.AddWithValue(MCommon.FieldNameToParamName("ID"), udtPFLDetails.ID)
		End If
		' Integer fields use 0 for "no value" and send it as DBNull, so a real value of 0 cannot
		' be stored. For example, PersonID = 0 is written as null, while PersonID = 17 is written
		' as 17.
		paramColl.AddWithValue("@PersonID", IIf(udtPFLDetails.PersonID = 0, DBNull.Value, udtPFLDetails.PersonID))
		paramColl.AddWithValue("@DocumentID", IIf(udtPFLDetails.DocumentID = 0, DBNull.Value, udtPFLDetails.DocumentID))
		paramColl.AddWithValue("@DocumentTypeID", IIf(udtPFLDetails.DocumentTypeID = 0, DBNull.Value, udtPFLDetails.DocumentTypeID))
		paramColl.AddWithValue("@SurnameID", IIf(udtPFLDetails.SurnameID = 0, DBNull.Value, udtPFLDetails.SurnameID))
		paramColl.AddWithValue("@GivenID", IIf(udtPFLDetails.GivenID = 0, DBNull.Value, udtPFLDetails.GivenID))
		paramColl.AddWithValue("@MonthID", IIf(udtPFLDetails.MonthID = 0, DBNull.Value, udtPFLDetails.MonthID))
		paramColl.AddWithValue("@CityID", IIf(udtPFLDetails.CityID = 0, DBNull.Value, udtPFLDetails.CityID))
		paramColl.AddWithValue("@TownshipID", IIf(udtPFLDetails.TownshipID = 0, DBNull.Value, udtPFLDetails.TownshipID))
		paramColl.AddWithValue("@CountyID", IIf(udtPFLDetails.CountyID = 0, DBNull.Value, udtPFLDetails.CountyID))
		paramColl.AddWithValue("@CountryID", IIf(udtPFLDetails.CountryID = 0, DBNull.Value, udtPFLDetails.CountryID))
		paramColl.AddWithValue("@StreetID", IIf(udtPFLDetails.StreetID = 0, DBNull.Value, udtPFLDetails.StreetID))
		paramColl.AddWithValue("@StateID", IIf(udtPFLDetails.StateID = 0, DBNull.Value, udtPFLDetails.StateID))
		' In Visual Basic, a string compared with = Nothing is also equal when it is empty. Both
		' Nothing and "" are therefore sent as DBNull, while Page = "12" is sent as "12".
		paramColl.AddWithValue("@Page", IIf(udtPFLDetails.Page = Nothing, DBNull.Value, udtPFLDetails.Page))
		paramColl.AddWithValue("@Day", IIf(udtPFLDetails.Day = Nothing, DBNull.Value, udtPFLDetails.Day))
		paramColl.AddWithValue("@Year", IIf(udtPFLDetails.Year = Nothing, DBNull.Value, udtPFLDetails.Year))
		paramColl.AddWithValue("@AptSuite", IIf(udtPFLDetails.AptSuite = Nothing, DBNull.Value, udtPFLDetails.AptSuite))
		paramColl.AddWithValue("@O_R", IIf(udtPFLDetails.O_R = Nothing, DBNull.Value, udtPFLDetails.O_R))
		paramColl.AddWithValue("@DatePurchased", IIf(udtPFLDetails.DatePurchased = Nothing, DBNull.Value, udtPFLDetails.DatePurchased))
		paramColl.AddWithValue("@PurchasedInstr", IIf(udtPFLDetails.PurchasedInstr = Nothing, DBNull.Value, udtPFLDetails.PurchasedInstr))
		paramColl.AddWithValue("@PurchasePrice", IIf(udtPFLDetails.PurchasePrice = Nothing, DBNull.Value, udtPFLDetails.PurchasePrice))
		paramColl.AddWithValue("@PurchasedFrom", IIf(udtPFLDetails.PurchasedFrom = Nothing, DBNull.Value, udtPFLDetails.PurchasedFrom))
		paramColl.AddWithValue("@DateSold", IIf(udtPFLDetails.DateSold = Nothing, DBNull.Value, udtPFLDetails.DateSold))
		paramColl.AddWithValue("@SalePrice", IIf(udtPFLDetails.SalePrice = Nothing, DBNull.Value, udtPFLDetails.SalePrice))
		paramColl.AddWithValue("@SoldTo", IIf(udtPFLDetails.SoldTo = Nothing, DBNull.Value, udtPFLDetails.SoldTo))
		paramColl.AddWithValue("@Improvments", IIf(udtPFLDetails.Improvments = Nothing, DBNull.Value, udtPFLDetails.Improvments))
		paramColl.AddWithValue("@Remarks", IIf(udtPFLDetails.Remarks = Nothing, DBNull.Value, udtPFLDetails.Remarks))
		' UpdateDate is sent as text from Date.ToString, which uses the current culture's format.
		' A date that came from GetDefDate is sent as text too, not as null.
		paramColl.AddWithValue("@UpdateDate", udtPFLDetails.UpdateDate.ToString)
		' Unlike the other strings, UpdatedBy is passed without the empty-to-null swap.
		paramColl.AddWithValue("@UpdatedBy", udtPFLDetails.UpdatedBy)
		'NB NO SURNAME \\
		'PFL does NOT hace a Aka
		If Actiontype = MCommon.enmActionTypes.atUpdate Then 'ID
			' Placed last to match the update query's final parameter. Under positional binding,
			' moving it would hand the ID to another placeholder.
			paramColl.AddWithValue(MCommon.FieldNameToParamName("ID"), udtPFLDetails.ID)
		End If
	End Sub
	''' <summary>Fill the collection of parameters for insert/update</summary>
	Public Sub BLParametersFill(ByVal Actiontype As MCommon.enmActionTypes,
			ByVal udtBLDetails As BusinessLinkDetails)
		' Same positional layout as PFLParametersFill, with @BusinessID in place of @PersonID and
		' @AKA added after @UpdatedBy. The business queries therefore expect one more parameter
		' than the people queries.
		Dim paramColl As OleDbParameterCollection = MCommon.gclsDAFenvalix.mcomCommand.Parameters
		'Add params for INSERT
		If Actiontype = MCommon.enmActionTypes.atAdd Then 'ID
			paramColl.AddWithValue(MCommon.FieldNameToParamName("ID"), udtBLDetails.ID)
		End If

		paramColl.AddWithValue("@BusinessID", IIf(udtBLDetails.BusinessID = 0, DBNull.Value, udtBLDetails.BusinessID))
		paramColl.AddWithValue("@DocumentID", IIf(udtBLDetails.DocumentID = 0, DBNull.Value, udtBLDetails.DocumentID))
		paramColl.AddWithValue("@DocumentTypeID", IIf(udtBLDetails.DocumentTypeID = 0, DBNull.Value, udtBLDetails.DocumentTypeID))
		paramColl.AddWithValue("@SurnameID", IIf(udtBLDetails.SurnameID = 0, DBNull.Value, udtBLDetails.SurnameID))
		paramColl.AddWithValue("@GivenID", IIf(udtBLDetails.GivenID = 0, DBNull.Value, udtBLDetails.GivenID))
		paramColl.AddWithValue("@MonthID", IIf(udtBLDetails.MonthID = 0, DBNull.Value, udtBLDetails.MonthID))
		paramColl.AddWithValue("@CityID", IIf(udtBLDetails.CityID = 0, DBNull.Value, udtBLDetails.CityID))
		paramColl.AddWithValue("@TownshipID", IIf(udtBLDetails.TownshipID = 0, DBNull.Value, udtBLDetails.TownshipID))
		paramColl.AddWithValue("@CountyID", IIf(udtBLDetails.CountyID = 0, DBNull.Value, udtBLDetails.CountyID))
		paramColl.AddWithValue("@CountryID", IIf(udtBLDetails.CountryID = 0, DBNull.Value, udtBLDetails.CountryID))
		paramColl.AddWithValue("@StreetID", IIf(udtBLDetails.StreetID = 0, DBNull.Value, udtBLDetails.StreetID))
		paramColl.AddWithValue("@StateID", IIf(udtBLDetails.StateID = 0, DBNull.Value, udtBLDetails.StateID))
		paramColl.AddWithValue("@Page", IIf(udtBLDetails.Page = Nothing, DBNull.Value, udtBLDetails.Page))
		paramColl.AddWithValue("@Day", IIf(udtBLDetails.Day = Nothing, DBNull.Value, udtBLDetails.Day))
		paramColl.AddWithValue("@Year", IIf(udtBLDetails.Year = Nothing, DBNull.Value, udtBLDetails.Year))
		paramColl.AddWithValue("@AptSuite", IIf(udtBLDetails.AptSuite = Nothing, DBNull.Value, udtBLDetails.AptSuite))
		paramColl.AddWithValue("@O_R", IIf(udtBLDetails.O_R = Nothing, DBNull.Value, udtBLDetails.O_R))
		paramColl.AddWithValue("@DatePurchased", IIf(udtBLDetails.DatePurchased = Nothing, DBNull.Value, udtBLDetails.DatePurchased))
		paramColl.AddWithValue("@PurchasedInstr", IIf(udtBLDetails.PurchasedInstr = Nothing, DBNull.Value, udtBLDetails.PurchasedInstr))
		paramColl.AddWithValue("@PurchasePrice", IIf(udtBLDetails.PurchasePrice = Nothing, DBNull.Value, udtBLDetails.PurchasePrice))
		paramColl.AddWithValue("@PurchasedFrom", IIf(udtBLDetails.PurchasedFrom = Nothing, DBNull.Value, udtBLDetails.PurchasedFrom))
		paramColl.AddWithValue("@DateSold", IIf(udtBLDetails.DateSold = Nothing, DBNull.Value, udtBLDetails.DateSold))
		paramColl.AddWithValue("@SalePrice", IIf(udtBLDetails.SalePrice = Nothing, DBNull.Value, udtBLDetails.SalePrice))
		paramColl.AddWithValue("@SoldTo", IIf(udtBLDetails.SoldTo = Nothing, DBNull.Value, udtBLDetails.SoldTo))
		paramColl.AddWithValue("@Improvments", IIf(udtBLDetails.Improvments = Nothing, DBNull.Value, udtBLDetails.Improvments))
		paramColl.AddWithValue("@Remarks", IIf(udtBLDetails.Remarks = Nothing, DBNull.Value, udtBLDetails.Remarks))
		paramColl.AddWithValue("@UpdateDate", udtBLDetails.UpdateDate.ToString)
		paramColl.AddWithValue("@UpdatedBy", udtBLDetails.UpdatedBy)
		' Name is sent as @AKA, mirroring the read in BLDetailsGet. Nothing or an empty Name
		' becomes DBNull.
		paramColl.AddWithValue("@AKA", IIf(udtBLDetails.Name = Nothing, DBNull.Value, udtBLDetails.Name))
		'Add the final parameter in case this is an update (ID is last in qry).
		If Actiontype = MCommon.enmActionTypes.atUpdate Then 'ID
			' The comment above gives the reason: the query expects ID in the last position for an
			' update.
			paramColl.AddWithValue(MCommon.FieldNameToParamName("ID"), udtBLDetails.ID)
		End If
	End Sub

	''' <summary>
	''' Holds one person-to-document link as read by PFLDetailsGet, where 0 and empty strings stand
	''' for database nulls. Surname, GivenName and Name are neither filled nor sent by the methods
	''' here.
	''' </summary>
	Public Structure PeopleFileLinkDetails
		''' <summary>
		''' Sent under the name built by FieldNameToParamName, not under a literal @ name like the
		''' other fields.
		''' </summary>
		Public ID As Integer
		Public PersonID As Integer
		Public DocumentID As Integer
		Public DocumentTypeID As Integer
		Public SurnameID As Integer
		Public GivenID As Integer
		Public Surname As String 'NB not used for UPDATE
		Public GivenName As String 'NB not used for UPDATE
		Public MonthID As Integer 'n/a
		Public CityID As Integer 'n/a
		Public TownshipID As Integer 'n/a
		Public CountyID As Integer 'n/a
		Public CountryID As Integer 'n/a
		Public StreetID As Integer
		Public StateID As Integer 'n/a
		Public Page As String
		Public Day As String
		Public Year As String
		Public AptSuite As String 'n/a
		Public O_R As String
		Public DatePurchased As String
		Public PurchasedInstr As String
		Public PurchasePrice As String
		Public PurchasedFrom As String
		Public DateSold As String
		Public SalePrice As String
		Public SoldTo As String
		Public Improvments As String
		Public Remarks As String
		''' <summary>
		''' Filled with MCommon.GetDefDate when the column is null, and always sent to the database
		''' as text.
		''' </summary>
		Public UpdateDate As Date
		Public UpdatedBy As String
		Public Name As String 'n/a (not used for update)
	End Structure
	''' <summary>
	''' Business counterpart of PeopleFileLinkDetails. Name carries the AKA column, and each other
	''' field maps to a column of the same name, with 0 and empty strings standing for nulls.
	''' </summary>
	Public Structure BusinessLinkDetails
		Public ID As Integer
		Public BusinessID As Integer
		Public DocumentID As Integer
		Public DocumentTypeID As Integer
		Public SurnameID As Integer
		Public GivenID As Integer
		Public MonthID As Integer  'n/a
		Public CityID As Integer  'n/a
		Public TownshipID As Integer  'n/a
		Public CountyID As Integer  'n/a
		Public CountryID As Integer  'n/a
		Public StreetID As Integer  'n/a (other tables only!?)
		Public StateID As Integer  'n/a
		Public Page As String  'n/a (other tables only!?)
		Public Day As String
		Public Year As String
		Public AptSuite As String  'n/a
		Public O_R As String  'n/a
		Public DatePurchased As String
		Public PurchasedInstr As String
		Public PurchasePrice As String
		Public PurchasedFrom As String
		Public DateSold As String
		Public SalePrice As String
		Public SoldTo As String
		Public Improvments As String
		Public Remarks As String
		Public UpdateDate As Date
		Public UpdatedBy As String
		Public Name As String
	End Structure
End Class
