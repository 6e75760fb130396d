' Loads one document record by its ID through a stored procedure and copies the columns of the
' first returned row into a new Document object. The shared command on gclsDAFenvalix has its
' parameters cleared first, then a parameter list holding only the ID is passed to SPExecute,
' which is run as a query and returns a DataSet. Nullable numeric columns fall back to 0, text
' columns go through SetToString, the update date falls back to GetDefDate and the thumbnail to
' Nothing. Any failure along the way reaches the caller as an exception rather than as a partly
' filled Document.
Imports Fenvalix.Common.Service.Interfaces
Imports System.Data.OleDb
Imports Fenvalix.Common.Control.Interfaces
Imports COLEDBDataAccess.CommandExecuteEnum

Partial Public Class CBLDoc

    ''' <summary>
    ''' Gets a document for a specified ID and Type
    ''' </summary>
    ''' <param name="DocumentType">Document type</param>
    ''' <param name="DocumentID">Document ID</param>
    ''' <returns>Document object</returns>
    Public Function DocumentGet(ByVal DocumentType As v3DocTypeEnum, ByVal DocumentID As Integer) As Document

        Try
            ' SPExecute receives its parameters through this list; only the DocumentID parameter
            ' is added, and FieldNameToParamName supplies its name.
            Dim pcolParms As New ArrayList
            Dim ldrRowOutput As DataRow

            'Clear the command
            gclsDAFenvalix.mcomCommand.Parameters.Clear()

            'Add the parameters
            pcolParms.Add(New OleDbParameter(FieldNameToParamName("DocumentID"), DocumentID))

            ' SPExecute's result is cast to DataSet, so the query execute mode is requested. If
            ' the call returned something else, CType would throw InvalidCastException.
            Dim dsData As DataSet = CType(gclsDAFenvalix.SPExecute(DOCUMENT_SP_GET_BY_ID, _
                                              COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, pcolParms), DataSet)

            'Read the row, construct
            Dim objThis As New Document

            'Write read data into new object
            ldrRowOutput = dsData.Tables(0).Rows(0)

            ' Only the first row of the first table is used, and it is taken without checking the
            ' row count, so an ID with no matching record makes Rows(0) throw. VB's IIf evaluates
            ' both branches and returns Object, which is then implicitly converted to the
            ' property's type. For example, a null CityID gives 0, while a stored 12 gives 12.
            objThis.All = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_ALL)), 0, ldrRowOutput(DOCUMENT_COL_ALL))
            ' Text columns are passed to SetToString instead of the IsDBNull test used for the
            ' numeric columns.
            objThis.CallNo = SetToString(ldrRowOutput(DOCUMENT_COL_CALL_NO))
            objThis.CityID = IIf(IsDBNull(ldrRowOutput("CityID")), 0, ldrRowOutput("CityID"))
            objThis.CountryID = IIf(IsDBNull(ldrRowOutput("CountryID")), 0, ldrRowOutput("CountryID"))
            objThis.CountyID = IIf(IsDBNull(ldrRowOutput("CountyID")), 0, ldrRowOutput("CountyID"))
            objThis.CurrentFunction = SetToString(ldrRowOutput(DOCUMENT_COL_CURR_FUNC))
            objThis.Day = SetToString(ldrRowOutput("Day"))
            objThis.Description = SetToString(ldrRowOutput("Description"))
            objThis.DocumentTypeID = IIf(IsDBNull(ldrRowOutput("DocumentTypeID")), 0, ldrRowOutput("DocumentTypeID"))
            ' Looking up a column name or DOCUMENT_COL_ constant that is absent from the
            ' procedure's result makes the DataRow indexer throw ArgumentException. So every name
            ' here must match a column the procedure returns.
            objThis.ED = SetToString(ldrRowOutput(DOCUMENT_COL_ED))
            objThis.EventID = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_EVENT_ID)), 0, ldrRowOutput(DOCUMENT_COL_EVENT_ID))
            objThis.Extra1 = SetToString(ldrRowOutput(DOCUMENT_COL_EXTRA_1))
            objThis.Extra2 = SetToString(ldrRowOutput(DOCUMENT_COL_EXTRA_2))
            objThis.Extra3 = SetToString(ldrRowOutput(DOCUMENT_COL_EXTRA_3))
            objThis.Extra4 = SetToString(ldrRowOutput(DOCUMENT_COL_EXTRA_4))
            objThis.Extra5 = SetToString(ldrRowOutput(DOCUMENT_COL_EXTRA_5))
            objThis.Extra6 = SetToString(ldrRowOutput(DOCUMENT_COL_EXTRA_6))
            objThis.Extra7 = SetToString(ldrRowOutput(DOCUMENT_COL_EXTRA_7))
            objThis.Extra8 = SetToString(ldrRowOutput(DOCUMENT_COL_EXTRA_8))
            objThis.Extra9 = SetToString(ldrRowOutput(DOCUMENT_COL_EXTRA_9))
            objThis.Extra10 = SetToString(ldrRowOutput(DOCUMENT_COL_EXTRA_10))
            objThis.FHL = SetToString(ldrRowOutput(DOCUMENT_COL_FHL))
            objThis.File = SetToString(ldrRowOutput(DOCUMENT_COL_FILE))
            objThis.FileType = SetToString(ldrRowOutput(DOCUMENT_COL_FILE_TYPE))
            objThis.Foundation = SetToString(ldrRowOutput(DOCUMENT_COL_FOUNDATION))
            objThis.Head = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_HEAD)), 0, ldrRowOutput(DOCUMENT_COL_HEAD))
            objThis.HistoricalSignificance = SetToString(ldrRowOutput(DOCUMENT_COL_HIST_SIGN))
            objThis.HistoricFunction = SetToString(ldrRowOutput(DOCUMENT_COL_HIST_FUNC))
            objThis.HistoricName = SetToString(ldrRowOutput(DOCUMENT_COL_HIST_NAME))
            objThis.History = SetToString(ldrRowOutput(DOCUMENT_COL_HISTORY))
            ' The ID is read back from the returned DocumentID column rather than copied from the
            ' DocumentID argument.
            objThis.ID = IIf(IsDBNull(ldrRowOutput("DocumentID")), 0, ldrRowOutput("DocumentID"))
            objThis.Item = SetToString(ldrRowOutput(DOCUMENT_COL_ITEM))
            objThis.Maps = SetToString(ldrRowOutput(DOCUMENT_COL_MAPS))
            objThis.Month = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_MONTH)), 0, ldrRowOutput(DOCUMENT_COL_MONTH))
            objThis.MPub = SetToString(ldrRowOutput(DOCUMENT_COL_MPUB))
            objThis.OnFormB = SetToString(ldrRowOutput(DOCUMENT_COL_ON_FORM_B))
            objThis.OriginalOwner = SetToString(ldrRowOutput(DOCUMENT_COL_ORIGINAL_OWNER))
            objThis.OS = SetToString(ldrRowOutput(DOCUMENT_COL_OS))
            objThis.Other = SetToString(ldrRowOutput(DOCUMENT_COL_OTHER))
            objThis.OtherBuildingsFeatures = SetToString(ldrRowOutput(DOCUMENT_COL_OTHER_FEATURES))
            objThis.OtherName = SetToString(ldrRowOutput(DOCUMENT_COL_OTHER_NAME))
            objThis.Ownership = SetToString(ldrRowOutput(DOCUMENT_COL_OWNERSHIP))
            objThis.PersonalFileID = SetToString(ldrRowOutput(DOCUMENT_COL_PERSONAL_FILE_ID))
            objThis.Place1ID = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_PLACE_1)), 0, ldrRowOutput(DOCUMENT_COL_PLACE_1))
            objThis.Place2ID = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_PLACE_2)), 0, ldrRowOutput(DOCUMENT_COL_PLACE_2))
            objThis.Place3ID = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_PLACE_3)), 0, ldrRowOutput(DOCUMENT_COL_PLACE_3))
            objThis.Place4ID = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_PLACE_4)), 0, ldrRowOutput(DOCUMENT_COL_PLACE_4))
            objThis.Place5ID = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_PLACE_5)), 0, ldrRowOutput(DOCUMENT_COL_PLACE_5))
            objThis.RepositoryID = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_REPOS_ID)), 0, ldrRowOutput(DOCUMENT_COL_REPOS_ID))
            objThis.Roll = SetToString(ldrRowOutput(DOCUMENT_COL_ROLL))
            objThis.Roof = SetToString(ldrRowOutput(DOCUMENT_COL_ROOF))
            objThis.SD = SetToString(ldrRowOutput(DOCUMENT_COL_SD))
            ' Unlike its neighbours, SignificanceStatement uses an IIf fallback directly instead
            ' of SetToString, so a null value becomes the literal in the first branch.
            objThis.SignificanceStatement = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_SIGN_STATEMENT)), "", ldrRowOutput(DOCUMENT_COL_SIGN_STATEMENT))
            objThis.StateID = IIf(IsDBNull(ldrRowOutput("StateID")), 0, ldrRowOutput("StateID"))
            objThis.StreetID = IIf(IsDBNull(ldrRowOutput("StreetID")), 0, ldrRowOutput("StreetID"))
            objThis.TitleID = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_TITLE_ID)), 0, ldrRowOutput(DOCUMENT_COL_TITLE_ID))
            objThis.TitleSearch = SetToString(ldrRowOutput(DOCUMENT_COL_TITLE_SEARCH))
            objThis.TownshipID = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_TOWNSHIP_ID)), 0, ldrRowOutput(DOCUMENT_COL_TOWNSHIP_ID))
            objThis.TypeID = IIf(IsDBNull(ldrRowOutput(DOCUMENT_COL_TYPE_ID)), 0, ldrRowOutput(DOCUMENT_COL_TYPE_ID))
            ' Because IIf evaluates both arguments, GetDefDate() is called even when UpdateDate
            ' holds a value. Only its result is discarded in that case.
            objThis.UpdateDate = IIf(IsDBNull(ldrRowOutput("UpdateDate")), GetDefDate(), ldrRowOutput("UpdateDate"))
            objThis.UpdatedBy = SetToString(ldrRowOutput("UpdatedBy"))
            objThis.Walls = SetToString(ldrRowOutput(DOCUMENT_COL_WALLS))
            objThis.Year = SetToString(ldrRowOutput("Year"))
            objThis.YearPub = SetToString(ldrRowOutput(DOCUMENT_COL_YEAR_PUB))
            ' ParishID is located through a PFL_DOCUMENTS_COL_ constant rather than a
            ' DOCUMENT_COL_ one. It still has to name a column in this procedure's result set.
            objThis.ParishID = IIf(IsDBNull(ldrRowOutput(PFL_DOCUMENTS_COL_PARISHID)), 0, ldrRowOutput(PFL_DOCUMENTS_COL_PARISHID))
            objThis.ParishSubID = IIf(IsDBNull(ldrRowOutput("ParishSubID")), 0, ldrRowOutput("ParishSubID"))
            objThis.FarmID = IIf(IsDBNull(ldrRowOutput("FarmID")), 0, ldrRowOutput("FarmID"))
            objThis.DistrictID = IIf(IsDBNull(ldrRowOutput("DistrictID")), 0, ldrRowOutput("DistrictID"))
            objThis.VillageID = IIf(IsDBNull(ldrRowOutput("VillageID")), 0, ldrRowOutput("VillageID"))
            ' A null thumbnail leaves the property as Nothing instead of a default value, so
            ' callers must test for Nothing before using it.
            objThis.Thumbnail = IIf(IsDBNull(ldrRowOutput("Thumbnail")), Nothing, ldrRowOutput("Thumbnail"))
            objThis.SearchObjective = SetToString(ldrRowOutput(DOCUMENT_COL_SEARCH_OBJECTIVE))
            objThis.ShipName = SetToString(ldrRowOutput("ShipName"))
            objThis.DepPort = SetToString(ldrRowOutput("DepPort"))
            objThis.ArPort = SetToString(ldrRowOutput("ArPort"))
            ' The RegDID and SubRDID columns are numeric and default to 0 when null. Their RegDNo
            ' and SubRDNo partners are read as text.
            objThis.RegDID = IIf(IsDBNull(ldrRowOutput("RegDID")), 0, ldrRowOutput("RegDID"))
            objThis.RegDNo = SetToString(ldrRowOutput("RegDNo"))
            objThis.SubRDID = IIf(IsDBNull(ldrRowOutput("SubRDID")), 0, ldrRowOutput("SubRDID"))
            objThis.SubRDNo = SetToString(ldrRowOutput("SubRDNo"))
            objThis.ED2 = SetToString(ldrRowOutput("ED2"))
            ' Only the local row reference is cleared here. The Document already holds the values
            ' assigned above and is returned as built.
            ldrRowOutput = Nothing
            Return objThis
        Catch ex As Exception
            ' Errors such as a missing row, a missing column or a failed type conversion are
            ' rethrown to the caller, so no partly filled Document is returned.
            Throw ex
        End Try
    End Function
End Class
