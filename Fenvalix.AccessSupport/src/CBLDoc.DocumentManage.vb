' Inserts or updates one document record through stored procedures, using the shared data-access
' object gclsDAFenvalix and its single command object. DocumentManage first checks that the shared
' connection is open, clears the command's parameter collection, has ParametersFill load it from a
' Document, and then runs the insert or update procedure as a non-query. Because the OleDb
' provider binds parameters by position, the order in which ParametersFill adds them must match
' the procedure's parameter order. The collection is cleared before and after each call so that no
' other use of the shared command inherits stale values.
Imports System.Data.OleDb
Imports Fenvalix.Common
Imports Fenvalix.Common.MCommon
Imports Fenvalix.Common.CommonSupport


Partial Public Class CBLDoc

    'Insert Document

    'Update Document


    'use this function to modify the document in the data layer
    Public Function DocumentManage(ByVal Actiontype As enmActionTypes, ByVal Document As CBLDoc.Document) As Integer
        ' When the connection is not open, nothing is executed: a message box is shown and the
        ' function returns its default value of 0.
        If gclsDAFenvalix.ConnectionStateGet() = ConnectionState.Open Then

            Try
                ' Any action type other than atAdd or atUpdate falls through with no work done,
                ' and the function returns 0.
                Select Case Actiontype

                    Case enmActionTypes.atAdd
                        ' The command is shared, so parameters left over from an earlier call
                        ' would shift every positional binding. Clearing first guarantees that the
                        ' collection holds exactly what ParametersFill adds.
                        gclsDAFenvalix.mcomCommand.Parameters.Clear()

                        ParametersFill(enmActionTypes.atAdd, Document)


                        ' The result is whatever SPExecute returns for enmExecuteNonQuery,
                        ' converted with CInt.
                        DocumentManage = CInt(gclsDAFenvalix.SPExecute(DOCUMENT_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing))

                        ' This line is only reached on success. If SPExecute throws, the
                        ' parameters stay on the shared command until the next Clear at the start
                        ' of a later call.
                        gclsDAFenvalix.mcomCommand.Parameters.Clear()

                    Case enmActionTypes.atUpdate
                        gclsDAFenvalix.mcomCommand.Parameters.Clear()

                        ParametersFill(enmActionTypes.atUpdate, Document)

                        DocumentManage = CInt(gclsDAFenvalix.SPExecute(DOCUMENT_SP_UPDATE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing))

                        gclsDAFenvalix.mcomCommand.Parameters.Clear()


                End Select

            Catch ex As OleDbException
                ' Database errors are passed to the caller unchanged, so callers must handle
                ' failures themselves.
                Throw ex

            Catch ex As Exception
                Throw ex

            End Try

        Else
            ' This only informs the user; the caller gets 0 and no exception.
            MsgBox("Connection to DB is not open", MsgBoxStyle.Exclamation, "Error")
        End If

    End Function


#Region " Parameter Filler "


    ''' <summary>
    ''' Appends one parameter per Document field to the shared command, in a fixed order that the
    ''' insert and update procedures rely on. The caller must clear the collection first, because
    ''' this routine only adds.
    ''' </summary>
    Public Sub ParametersFill(ByVal Actiontype As enmActionTypes, ByVal NewDocument As CBLDoc.Document)
        Dim parms As OleDbParameterCollection

        ' This is a reference to the command's own collection, so every AddWithValue lands
        ' directly on the command that DocumentManage runs next.
        parms = gclsDAFenvalix.mcomCommand.Parameters

        If Actiontype = enmActionTypes.atAdd Then
            ' For an insert, the document ID is the first parameter; for an update it is added
            ' last instead, so the position differs between the two procedures.
            parms.AddWithValue(MCommon.FieldNameToParamName("DocumentID"), _
        NewDocument.ID)
        End If


        ' The "= Nothing" test uses the type's default value: for a string, an empty string also
        ' matches and is sent as DBNull, and for a number, zero does. For example, Year = 0 is
        ' stored as NULL, not 0. IIf evaluates both branches before choosing, so each property is
        ' read even when it is replaced.
        parms.AddWithValue("@PersonalFileID", IIf(NewDocument.PersonalFileID = Nothing, DBNull.Value, NewDocument.PersonalFileID))
        parms.AddWithValue("@Roll", IIf(NewDocument.Roll = Nothing, DBNull.Value, NewDocument.Roll))
        parms.AddWithValue("@MPub", IIf(NewDocument.MPub = Nothing, DBNull.Value, NewDocument.MPub))
        parms.AddWithValue("@Year", IIf(NewDocument.Year = Nothing, DBNull.Value, NewDocument.Year))
        ' Month is sent as text in both cases. An unset month becomes "0" rather than NULL, and a
        ' month of 7 becomes "7".
        parms.AddWithValue("@Month", IIf(NewDocument.Month = Nothing, "0", NewDocument.Month.ToString))
        parms.AddWithValue("@Day", IIf(NewDocument.Day = Nothing, DBNull.Value, NewDocument.Day))
        parms.AddWithValue("@YearPub", IIf(NewDocument.YearPub = Nothing, DBNull.Value, NewDocument.YearPub))

        ' Lookup and location IDs use 0 instead of DBNull when unset, so the procedures receive 0
        ' for "no link".
        parms.AddWithValue("@RepositoryID", IIf(NewDocument.RepositoryID = Nothing, 0, NewDocument.RepositoryID))
        parms.AddWithValue("@StreetID", IIf(NewDocument.StreetID = Nothing, 0, NewDocument.StreetID))
        parms.AddWithValue("@CityID", IIf(NewDocument.CityID = Nothing, 0, NewDocument.CityID))
        parms.AddWithValue("@TownshipID", IIf(NewDocument.TownshipID = Nothing, 0, NewDocument.TownshipID))
        parms.AddWithValue("@CountyID", IIf(NewDocument.CountyID = Nothing, 0, NewDocument.CountyID))
        parms.AddWithValue("@StateID", IIf(NewDocument.StateID = Nothing, 0, NewDocument.StateID))
        parms.AddWithValue("@CountryID", IIf(NewDocument.CountryID = Nothing, 0, NewDocument.CountryID))
        parms.AddWithValue("@TypeID", IIf(NewDocument.TypeID = Nothing, 0, NewDocument.TypeID))
        parms.AddWithValue("@TitleID", IIf(NewDocument.TitleID = Nothing, 0, NewDocument.TitleID))
        parms.AddWithValue("@EventID", IIf(NewDocument.EventID = Nothing, 0, NewDocument.EventID))
        parms.AddWithValue("@DocumentTypeID", IIf(NewDocument.DocumentTypeID = Nothing, 0, NewDocument.DocumentTypeID))

        ' The parameter is named @Call but takes its value from CallNo, so its position, not its
        ' name, ties it to the procedure.
        parms.AddWithValue("@Call", IIf(NewDocument.CallNo = Nothing, DBNull.Value, NewDocument.CallNo))
        parms.AddWithValue("@ED", IIf(NewDocument.ED = Nothing, DBNull.Value, NewDocument.ED))
        parms.AddWithValue("@SD", IIf(NewDocument.SD = Nothing, DBNull.Value, NewDocument.SD))
        parms.AddWithValue("@OS", IIf(NewDocument.OS = Nothing, DBNull.Value, NewDocument.OS))
        parms.AddWithValue("@OnFormB", IIf(NewDocument.OnFormB = Nothing, DBNull.Value, NewDocument.OnFormB))
        ' Head and All are passed as they are, with no substitution for unset values.
        parms.AddWithValue("@Head", NewDocument.Head)
        parms.AddWithValue("@All", NewDocument.All)
        ' The five place links follow the same rule as the other IDs, with 0 when unset.
        parms.AddWithValue("@Place1ID", IIf(NewDocument.Place1ID = Nothing, 0, NewDocument.Place1ID))
        parms.AddWithValue("@Place2ID", IIf(NewDocument.Place2ID = Nothing, 0, NewDocument.Place2ID))
        parms.AddWithValue("@Place3ID", IIf(NewDocument.Place3ID = Nothing, 0, NewDocument.Place3ID))
        parms.AddWithValue("@Place4ID", IIf(NewDocument.Place4ID = Nothing, 0, NewDocument.Place4ID))
        parms.AddWithValue("@Place5ID", IIf(NewDocument.Place5ID = Nothing, 0, NewDocument.Place5ID))
        ' Free-text extras become NULL when empty, so an empty string and an unset value are
        ' stored the same way.
        parms.AddWithValue("@Extra1", IIf(NewDocument.Extra1 = Nothing, DBNull.Value, NewDocument.Extra1))
        parms.AddWithValue("@Extra2", IIf(NewDocument.Extra2 = Nothing, DBNull.Value, NewDocument.Extra2))

        parms.AddWithValue("@Extra3", IIf(NewDocument.Extra3 = Nothing, DBNull.Value, NewDocument.Extra3))
        parms.AddWithValue("@Extra4", IIf(NewDocument.Extra4 = Nothing, DBNull.Value, NewDocument.Extra4))
        parms.AddWithValue("@Extra5", IIf(NewDocument.Extra5 = Nothing, DBNull.Value, NewDocument.Extra5))
        parms.AddWithValue("@Extra6", IIf(NewDocument.Extra6 = Nothing, DBNull.Value, NewDocument.Extra6))
        parms.AddWithValue("@Extra7", IIf(NewDocument.Extra7 = Nothing, DBNull.Value, NewDocument.Extra7))
        parms.AddWithValue("@Extra8", IIf(NewDocument.Extra8 = Nothing, DBNull.Value, NewDocument.Extra8))
        parms.AddWithValue("@Extra9", IIf(NewDocument.Extra9 = Nothing, DBNull.Value, NewDocument.Extra9))
        parms.AddWithValue("@Extra10", IIf(NewDocument.Extra10 = Nothing, DBNull.Value, NewDocument.Extra10))

        parms.AddWithValue("@FHL", IIf(NewDocument.FHL = Nothing, DBNull.Value, NewDocument.FHL))
        parms.AddWithValue("@Item", IIf(NewDocument.Item = Nothing, DBNull.Value, NewDocument.Item))
        parms.AddWithValue("@Description", IIf(NewDocument.Description = Nothing, DBNull.Value, NewDocument.Description))
        parms.AddWithValue("@File", IIf(NewDocument.File = Nothing, DBNull.Value, NewDocument.File))
        parms.AddWithValue("@FileType", IIf(NewDocument.FileType = Nothing, DBNull.Value, NewDocument.FileType))
        parms.AddWithValue("@HistoricName", IIf(NewDocument.HistoricName = Nothing, DBNull.Value, NewDocument.HistoricName))
        parms.AddWithValue("@OtherName", IIf(NewDocument.OtherName = Nothing, DBNull.Value, NewDocument.OtherName))

        'Historic Ressources
        parms.AddWithValue("@HistoricFunction", IIf(NewDocument.HistoricFunction = Nothing, DBNull.Value, NewDocument.HistoricFunction))
        parms.AddWithValue("@CurrentFunction", IIf(NewDocument.CurrentFunction = Nothing, DBNull.Value, NewDocument.CurrentFunction))
        parms.AddWithValue("@Ownership", IIf(NewDocument.Ownership = Nothing, DBNull.Value, NewDocument.Ownership))
        parms.AddWithValue("@Foundation", IIf(NewDocument.Foundation = Nothing, DBNull.Value, NewDocument.Foundation))
        parms.AddWithValue("@Walls", IIf(NewDocument.Walls = Nothing, DBNull.Value, NewDocument.Walls))
        parms.AddWithValue("@Roof", IIf(NewDocument.Roof = Nothing, DBNull.Value, NewDocument.Roof))
        parms.AddWithValue("@Other", IIf(NewDocument.Other = Nothing, DBNull.Value, NewDocument.Other))
        parms.AddWithValue("@OtherBuildingsFeatures", IIf(NewDocument.OtherBuildingsFeatures = Nothing, DBNull.Value, NewDocument.OtherBuildingsFeatures))
        parms.AddWithValue("@History", IIf(NewDocument.History = Nothing, DBNull.Value, NewDocument.History))
        parms.AddWithValue("@Maps", IIf(NewDocument.Maps = Nothing, DBNull.Value, NewDocument.Maps))
        parms.AddWithValue("@TitleSearch", IIf(NewDocument.TitleSearch = Nothing, DBNull.Value, NewDocument.TitleSearch))
        parms.AddWithValue("@OriginalOwner", IIf(NewDocument.OriginalOwner = Nothing, DBNull.Value, NewDocument.OriginalOwner))
        parms.AddWithValue("@HistoricalSignificance", IIf(NewDocument.HistoricalSignificance = Nothing, DBNull.Value, NewDocument.HistoricalSignificance))
        parms.AddWithValue("@SignificanceStatement", IIf(NewDocument.SignificanceStatement = Nothing, DBNull.Value, NewDocument.SignificanceStatement))
        parms.AddWithValue("@SearchObjective", IIf(NewDocument.SearchObjective = Nothing, DBNull.Value, NewDocument.SearchObjective))
        parms.AddWithValue("@TimePeriod", IIf(NewDocument.TimePeriod = Nothing, DBNull.Value, NewDocument.TimePeriod))
        parms.AddWithValue("@Results", IIf(NewDocument.Results = Nothing, DBNull.Value, NewDocument.Results))


        ' Parish, farm, district and village links also default to 0.
        parms.AddWithValue("@ParishID", IIf(NewDocument.ParishID = Nothing, 0, NewDocument.ParishID))
        parms.AddWithValue("@ParishSubID", IIf(NewDocument.ParishSubID = Nothing, 0, NewDocument.ParishSubID))
        parms.AddWithValue("@FarmID", IIf(NewDocument.FarmID = Nothing, 0, NewDocument.FarmID))
        parms.AddWithValue("@DistrictID", IIf(NewDocument.DistrictID = Nothing, 0, NewDocument.DistrictID))
        parms.AddWithValue("@VillageID", IIf(NewDocument.VillageID = Nothing, 0, NewDocument.VillageID))

        ' This is a reference check, not a default-value check: only a missing thumbnail becomes
        ' 0, while any assigned object, even an empty one, is sent as it is.
        parms.AddWithValue("@Thumbnail", IIf(NewDocument.Thumbnail Is Nothing, 0, NewDocument.Thumbnail))

        parms.AddWithValue("@ShipName", IIf(NewDocument.ShipName = Nothing, DBNull.Value, NewDocument.ShipName))
        parms.AddWithValue("@DepPort", IIf(NewDocument.DepPort = Nothing, DBNull.Value, NewDocument.DepPort))
        parms.AddWithValue("@ArPort", IIf(NewDocument.ArPort = Nothing, DBNull.Value, NewDocument.ArPort))

        ' UpdateDate is checked for DBNull rather than Nothing, and when it is DBNull, GetDefDate
        ' supplies the value sent.
        parms.AddWithValue("@UpdateDate", IIf(IsDBNull(NewDocument.UpdateDate), GetDefDate(), NewDocument.UpdateDate))

        ' The registration IDs default to 0, while their companion number fields default to
        ' DBNull, which matches the split used above for IDs and text.
        parms.AddWithValue("@RegDID", IIf(NewDocument.RegDID = Nothing, 0, NewDocument.RegDID))
        parms.AddWithValue("@RegDNo", IIf(NewDocument.RegDNo = Nothing, DBNull.Value, NewDocument.RegDNo))
        parms.AddWithValue("@SubRDID", IIf(NewDocument.SubRDID = Nothing, 0, NewDocument.SubRDID))
        parms.AddWithValue("@SubRDNo", IIf(NewDocument.SubRDNo = Nothing, DBNull.Value, NewDocument.SubRDNo))
        parms.AddWithValue("@ED2", IIf(NewDocument.ED2 = Nothing, DBNull.Value, NewDocument.ED2))

        ' UpdatedBy is sent as NULL when unset, so no user is recorded in that case.
        parms.AddWithValue("@UpdatedBy", IIf(NewDocument.UpdatedBy = Nothing, DBNull.Value, NewDocument.UpdatedBy))

        ' For an update, the ID must be the last parameter, after every data field.
        If Actiontype = enmActionTypes.atUpdate Then
            parms.AddWithValue(MCommon.FieldNameToParamName("DocumentID"), _
                               NewDocument.ID)
        End If

        ' This only drops the local reference. The filled collection stays attached to the shared
        ' command for DocumentManage to execute and then clear.
        parms = Nothing
    End Sub

#End Region

End Class
