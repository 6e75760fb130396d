' Builds command parameters for saving a repository record and reads the highest stored IDs, all
' through the shared data access object gclsDAFenvalix and its single command. The parameter
' filler appends to whatever that command already holds, while both max-ID getters clear the
' collection before and after executing so no parameters leak into the next call.
Imports COLEDBDataAccess.CommandExecuteEnum
Imports System.Security.Cryptography
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports System.Data.Common


Partial Public Class CBLDoc
    'constants used to work with Source fields



    Public Sub FenvalixReposParametersFill(ByVal Actiontype As enmActionTypes, ByVal iNewRepos As Repository)
        With gclsDAFenvalix.mcomCommand.Parameters
            'add information about the new repository
            .AddWithValue(FieldNameToParamName(REPOS_COL_AddrName), IIf(iNewRepos.AddrName = Nothing, DBNull.Value, iNewRepos.AddrName))
            .AddWithValue(FieldNameToParamName(REPOS_COL_Address1), IIf(iNewRepos.Address1 = Nothing, DBNull.Value, iNewRepos.Address1))
            .AddWithValue(FieldNameToParamName(REPOS_COL_Address2), IIf(iNewRepos.Address2 = Nothing, DBNull.Value, iNewRepos.Address2))
            .AddWithValue(FieldNameToParamName(REPOS_COL_City), IIf(iNewRepos.City = Nothing, DBNull.Value, iNewRepos.City))
            .AddWithValue(FieldNameToParamName(REPOS_COL_State), IIf(iNewRepos.State = Nothing, DBNull.Value, iNewRepos.State))
            .AddWithValue(FieldNameToParamName(REPOS_COL_ZipCode), IIf(iNewRepos.ZipCode = Nothing, DBNull.Value, iNewRepos.ZipCode))
            .AddWithValue(FieldNameToParamName(REPOS_COL_Country), IIf(iNewRepos.Country = Nothing, DBNull.Value, iNewRepos.Country))
            .AddWithValue(FieldNameToParamName(REPOS_COL_Phone1), IIf(iNewRepos.Phone1 = Nothing, DBNull.Value, iNewRepos.Phone1))
            .AddWithValue(FieldNameToParamName(REPOS_COL_Phone2), IIf(iNewRepos.Phone2 = Nothing, DBNull.Value, iNewRepos.Phone2))
            .AddWithValue(FieldNameToParamName(REPOS_COL_Email), IIf(iNewRepos.Email = Nothing, DBNull.Value, iNewRepos.Email))
            .AddWithValue(FieldNameToParamName(REPOS_COL_HomePage), IIf(iNewRepos.HomePage = Nothing, DBNull.Value, iNewRepos.HomePage))
            .AddWithValue(FieldNameToParamName(REPOS_COL_AddrNotes), IIf(iNewRepos.AddrNotes = Nothing, DBNull.Value, iNewRepos.AddrNotes))

            ' The IDAR value is added only for updates and comes after every address field. An
            ' empty or Nothing IDAR is sent as 0. IIf evaluates both branches before choosing.
            If Actiontype = enmActionTypes.atUpdate Then .AddWithValue(FieldNameToParamName("IDAR"), IIf(iNewRepos.IDAR = CStr(Nothing), 0, iNewRepos.IDAR))
        End With
    End Sub

    Public Function MaxSourceCloozeIDGet() As Integer
        Dim ds As New DataSet
        ' With the connection closed, the user sees a message and the function returns the Integer
        ' default of 0.
        If Not gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            MsgBox("Connection to DB is not open", vbExclamation, "Error") : Exit Function
        End If
        Try
            ' Clearing first drops parameters left by earlier calls, which would otherwise be sent
            ' with this parameterless query.
            gclsDAFenvalix.mcomCommand.Parameters.Clear()
            ds = gclsDAFenvalix.SPExecute(FENVALIX_SOURCE_SP_GET_MAX_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)
            gclsDAFenvalix.mcomCommand.Parameters.Clear()
            ' A NULL maximum, for example when the table holds no sources, yields 0. A result with
            ' no row throws, and the Catch rethrows it.
            MaxSourceCloozeIDGet = IIf(IsDBNull(ds.Tables(0).Rows(0).Item(0)), 0, ds.Tables(0).Rows(0).Item(0))
        Catch ex As Exception
            Throw (ex) : Exit Function
        End Try
    End Function

    Public Function MaxDocIDGet() As Integer
        Dim ds As New DataSet
        If Not gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            MsgBox("Connection to DB is not open", vbExclamation, "Error") : Exit Function
        End If
        Try
            gclsDAFenvalix.mcomCommand.Parameters.Clear()
            ' Same pattern as the source lookup, but it runs the named documents query.
            ds = gclsDAFenvalix.SPExecute("qryDocumentsGetMaxID", COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)
            gclsDAFenvalix.mcomCommand.Parameters.Clear()
            MaxDocIDGet = IIf(IsDBNull(ds.Tables(0).Rows(0).Item(0)), 0, ds.Tables(0).Rows(0).Item(0))
        Catch ex As Exception
            Throw (ex) : Exit Function
        End Try
    End Function

    Public Function DocumentDetailsGet(ByVal iDocumentDetailType As v3DocTypeEnum, ByVal iDocumentID As Integer) As PeopleFileLinkDocument
        ' Forwards to the overload that also takes a data access object, passing the shared
        ' gclsDAFenvalix.
        Return DocumentDetailsGet(iDocumentDetailType, iDocumentID, gclsDAFenvalix)
    End Function
End Class
