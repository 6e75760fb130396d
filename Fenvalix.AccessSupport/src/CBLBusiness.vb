Imports Fenvalix.Common
Imports System.Data.OleDb

''' <summary>
''' Data access for tblBusiness through the saved Access queries named below. Every call goes
''' through the shared gclsDAFenvalix command.
''' </summary>
Public Class CBLBusiness
    Public Const MODULE_NAME As String = "CBLBusiness."

    ''' <summary>
    ''' One row of tblBusiness. The dates opened and closed are held as strings, with "" for Null.
    ''' Only UpdateDate is a Date.
    ''' </summary>
    Public Structure Business
        Dim BusinessID As String
        Dim AlternateBusinessID As String
        Dim BusinessName As String
        Dim OwnerName As String
        Dim DateOpened As String
        Dim DateClosed As String
        Dim Remarks As String
        Dim UpdateDate As Date
        Dim UpdatedBy As String
    End Structure

    Public Const BUSINESS_TABLE_NAME As String = "tblBusiness"
    Public Const BUSINESS_COL_BUSINESSID As String = "BusinessID"
    Public Const BUSINESS_COL_ALT_BUSINESSID As String = "AlternateBusinessID"
    Public Const BUSINESS_COL_BUSINESS_NAME As String = "Business/Organization Name"
    Public Const BUSINESS_COL_OWNER_NAME As String = "Owner Name"
    Public Const BUSINESS_COL_DATE_OPENED As String = "Date Opened"
    Public Const BUSINESS_COL_DATE_CLOSED As String = "Date Closed"
    Public Const BUSINESS_COL_REMARKS As String = "Remarks"
    Public Const BUSINESS_COL_UPDATE_DATE As String = "UpdateDate"
    Public Const BUSINESS_COL_UPDATED_BY As String = "UpdatedBy"

    'The parameter names assume the form of the field name, but without
    'the "tbl" prefix.  So the ParamID points to the BusinessID field.
    'Note the the params should be entered to the database exactly as
    'they are entered below - if the database has the upper/lower
    'properly (IE, the Business/Organization Name has "Name" capitalized),
    'the system will NOT recognise that the parameter name is the proper
    'field name.  Therefore, "@BusinessOrganizationName"...  if I hadn't
    'named it exactly as is in the database, it would have tried to
    'update "Business/Organization Name"...
    'A better way to name parameters is as in BusinessAdd
    'where I use the Name function to get the name and make sure that it
    'exactly matches the field name.
    Public Const BUSINESS_PARAM_BUSINESSID As String = "@BusinessID"
    Public Const BUSINESS_PARAM_ALT_BUSINESSID As String = "@AlternateBusinessID"
    Public Const BUSINESS_PARAM_BUSINESS_NAME As String = "@BusinessOrganizationName"
    Public Const BUSINESS_PARAM_OWNER_NAME As String = "@OwnerName"
    Public Const BUSINESS_PARAM_DATE_OPENED As String = "@DateOpened"
    Public Const BUSINESS_PARAM_DATE_CLOSED As String = "@DateClosed"
    Public Const BUSINESS_PARAM_REMARKS As String = "@Remarks "
    Public Const BUSINESS_PARAM_UPDATE_DATE As String = "@UpdateDate "
    Public Const BUSINESS_PARAM_UPDATED_BY As String = "@UpdatedBy "

    Public Const BUSINESS_SP_INSERT As String = "qryBusinessInsert"
    Public Const BUSINESS_SP_UPDATE As String = "qryBusinessUpdate"
    Public Const BUSINESS_SP_DELETE As String = "qryBusinessDeleteByID"
    Public Const BUSINESS_SP_GET_ALL As String = "qryBusinessGetAll"
    Public Const BUSINESS_SP_GET_BY_ID As String = "qryBusinessGetByID"
    Public Const BUSINESS_SP_GET_MAX_ID As String = "qryBusinessGetMaxID"

    ''' <summary>
    ''' Fetches one record by its BusinessID. Null columns come back as "", or as GetDefDate() for
    ''' UpdateDate.
    ''' </summary>
    Public Function BusinessGet(ByVal BusinessID As Integer) As Business
        'This function returns the requested Business record.

        Try
            ' The command object is shared on gclsDAFenvalix, so clear the parameters left by an
            ' earlier call before adding these.
            gclsDAFenvalix.mcomCommand.Parameters.Clear()
            Dim alParams As New ArrayList
            Dim oPrm As OleDbParameter
            oPrm = New OleDbParameter(BUSINESS_PARAM_BUSINESSID, BusinessID)
            alParams.Add(oPrm)
            Dim oDSet As New DataSet, oDRow As DataRow
            oDSet = gclsDAFenvalix.SPExecute(BUSINESS_SP_GET_BY_ID, gclsDAFenvalix.CommandExecuteEnum.enmExecuteQuery, alParams)
            With BusinessGet
                ' If no record matches BusinessID, Rows(0) throws, and the exception goes to the
                ' caller. No empty Business is returned.
                oDRow = oDSet.Tables(0).Rows(0)
                ' IIf evaluates both branches. That is harmless here because reading a DBNull item
                ' does not throw. Null text columns become "", so callers cannot tell Null from an
                ' empty value.
                .BusinessID = IIf(IsDBNull(oDRow.Item(BUSINESS_COL_BUSINESSID)), "", oDRow.Item(BUSINESS_COL_BUSINESSID))
                .AlternateBusinessID = IIf(IsDBNull(oDRow.Item(BUSINESS_COL_ALT_BUSINESSID)), "", oDRow.Item(BUSINESS_COL_ALT_BUSINESSID))
                .BusinessName = IIf(IsDBNull(oDRow.Item(BUSINESS_COL_BUSINESS_NAME)), "", oDRow.Item(BUSINESS_COL_BUSINESS_NAME))
                .OwnerName = IIf(IsDBNull(oDRow.Item(BUSINESS_COL_OWNER_NAME)), "", oDRow.Item(BUSINESS_COL_OWNER_NAME))
                .DateOpened = IIf(IsDBNull(oDRow.Item(BUSINESS_COL_DATE_OPENED)), "", oDRow.Item(BUSINESS_COL_DATE_OPENED))
                .DateClosed = IIf(IsDBNull(oDRow.Item(BUSINESS_COL_DATE_CLOSED)), "", oDRow.Item(BUSINESS_COL_DATE_CLOSED))
                .Remarks = IIf(IsDBNull(oDRow.Item(BUSINESS_COL_REMARKS)), "", oDRow.Item(BUSINESS_COL_REMARKS))
                ' A Null UpdateDate becomes GetDefDate(), not Nothing, because the field is a
                ' Date.
                .UpdateDate = IIf(IsDBNull(oDRow.Item(BUSINESS_COL_UPDATE_DATE)), GetDefDate(), oDRow.Item(BUSINESS_COL_UPDATE_DATE))
                .UpdatedBy = IIf(IsDBNull(oDRow.Item(BUSINESS_COL_UPDATED_BY)), "", oDRow.Item(BUSINESS_COL_UPDATED_BY))
            End With
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Inserts every field of NewBusiness, including BusinessID, UpdateDate and UpdatedBy, as the
    ''' caller set them. Nothing is filled in here.
    ''' </summary>
    Public Function BusinessAdd(ByVal NewBusiness As Business) As Integer
        'This function adds the passed NewBusiness to the database.
        'The database connection must already be open, otherwise an exception is thrown.

        Dim iResults As Integer = 0
        ' The connection is never opened or closed here, so the caller decides how long it stays
        ' open. A closed connection throws before any parameter is built.
        If gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            'DO NOT OPEN THE CONNECTION           

            gclsDAFenvalix.mcomCommand.Parameters.Clear()
            Try
                '29JUN12 - Note:  We could be smart about this and put all field names into
                'an array (or arraylist) and then use looping and such to build the parameters,
                'but at this time, I think the long form is easier to read and track.

                Dim alParams As New ArrayList
                Dim oPrm As OleDbParameter
                ' The order here must match the parameters of qryBusinessInsert, because OLE DB
                ' binds them by position. The names come from the column constants rather than the
                ' BUSINESS_PARAM constants.
                oPrm = New OleDbParameter(FieldNameToParamName(BUSINESS_COL_BUSINESSID), NewBusiness.BusinessID)
                alParams.Add(oPrm)
                oPrm = New OleDbParameter(FieldNameToParamName(BUSINESS_COL_ALT_BUSINESSID), NewBusiness.AlternateBusinessID)
                alParams.Add(oPrm)
                oPrm = New OleDbParameter(FieldNameToParamName(BUSINESS_COL_BUSINESS_NAME), NewBusiness.BusinessName)
                alParams.Add(oPrm)
                oPrm = New OleDbParameter(FieldNameToParamName(BUSINESS_COL_OWNER_NAME), NewBusiness.OwnerName)
                alParams.Add(oPrm)
                oPrm = New OleDbParameter(FieldNameToParamName(BUSINESS_COL_DATE_OPENED), NewBusiness.DateOpened)
                alParams.Add(oPrm)
                oPrm = New OleDbParameter(FieldNameToParamName(BUSINESS_COL_DATE_CLOSED), NewBusiness.DateClosed)
                alParams.Add(oPrm)
                oPrm = New OleDbParameter(FieldNameToParamName(BUSINESS_COL_REMARKS), NewBusiness.Remarks)
                alParams.Add(oPrm)
                oPrm = New OleDbParameter(FieldNameToParamName(BUSINESS_COL_UPDATE_DATE), NewBusiness.UpdateDate)
                alParams.Add(oPrm)
                oPrm = New OleDbParameter(FieldNameToParamName(BUSINESS_COL_UPDATED_BY), NewBusiness.UpdatedBy)
                alParams.Add(oPrm)
                iResults = gclsDAFenvalix.SPExecute(BUSINESS_SP_INSERT, gclsDAFenvalix.CommandExecuteEnum.enmExecuteNonQuery, alParams)
            Catch ex As Exception
                Throw (ex)
            End Try
        Else
            Throw New Exception("Connection to DB is not open")
        End If

        BusinessAdd = iResults
    End Function

    ''' <summary>
    ''' Overwrites every field of the record whose BusinessID matches Business.BusinessID.
    ''' BusinessID itself is only matched, never changed.
    ''' </summary>
    Public Function BusinessUpdate(ByVal Business As Business) As Integer
        'This function updates the passed Business record with the info.
        'contained within the passed Business record.  The updated date
        'should be set to the current date time before calling the function.
        'The database connection must already be open, otherwise an exception is thrown.

        'Edit 31JUL08 - I'm going to change this to require the CALLER
        'to pass in the entire BUSINESS record and not figure
        'it out inside of this function.

        'Edit 20NOV09 - Got to change this to pass the update date/time
        'It will have to be overridden for multiple sets of updates.

        Dim iResults As Integer = 0

        ' As in BusinessAdd, a closed connection throws, and no parameters are built or sent.
        If gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            'DO NOT OPEN THE CONNECTION

            gclsDAFenvalix.mcomCommand.Parameters.Clear()
            Try
                '29JUN12 - Note:  We could be smart about this and put all field names into
                'an array (or arraylist) and then use looping and such to build the parameters,
                'but at this time, I think the long form is easier to read and track.

                Dim alParams As New ArrayList
                Dim oPrm As OleDbParameter
                ' OLE DB binds these by position, not by name, so this order must match the
                ' parameter order in qryBusinessUpdate. BusinessID comes last, after every field
                ' it sets, and must stay last.
                oPrm = New OleDbParameter(BUSINESS_PARAM_ALT_BUSINESSID, Business.AlternateBusinessID)
                alParams.Add(oPrm)
                oPrm = New OleDbParameter
                oPrm.ParameterName = BUSINESS_PARAM_BUSINESS_NAME
                oPrm.Value = Business.BusinessName
                alParams.Add(oPrm)
                oPrm = New OleDbParameter
                oPrm.ParameterName = BUSINESS_PARAM_OWNER_NAME
                oPrm.Value = Business.OwnerName
                alParams.Add(oPrm)
                oPrm = New OleDbParameter
                oPrm.ParameterName = BUSINESS_PARAM_DATE_OPENED
                oPrm.Value = Business.DateOpened
                alParams.Add(oPrm)
                oPrm = New OleDbParameter
                oPrm.ParameterName = BUSINESS_PARAM_DATE_CLOSED
                oPrm.Value = Business.DateClosed
                alParams.Add(oPrm)
                oPrm = New OleDbParameter
                oPrm.ParameterName = BUSINESS_PARAM_REMARKS
                oPrm.Value = Business.Remarks
                alParams.Add(oPrm)
                oPrm = New OleDbParameter
                oPrm.ParameterName = BUSINESS_PARAM_UPDATE_DATE
                ' Only UpdateDate gets an explicit DbType. The others take their type from the
                ' value, so Date Opened and Date Closed are sent as text.
                oPrm.DbType = DbType.DateTime
                oPrm.Value = Business.UpdateDate
                alParams.Add(oPrm)
                oPrm = New OleDbParameter
                oPrm.ParameterName = BUSINESS_PARAM_UPDATED_BY
                oPrm.Value = Business.UpdatedBy
                alParams.Add(oPrm)
                oPrm = New OleDbParameter
                oPrm.ParameterName = BUSINESS_PARAM_BUSINESSID
                oPrm.Value = Business.BusinessID
                alParams.Add(oPrm)
                iResults = gclsDAFenvalix.SPExecute(BUSINESS_SP_UPDATE, gclsDAFenvalix.CommandExecuteEnum.enmExecuteNonQuery, alParams)
            Catch ex As Exception
                Throw (ex)
            End Try
        Else
            Throw New Exception("Connection to DB is not open")
        End If

        BusinessUpdate = iResults
    End Function

    ''' <summary>
    ''' Returns the result of qryBusinessGetMaxID. This needs no parameters.
    ''' </summary>
    Public Function MaxIDGet() As Integer
        Try
            Dim oResult As Object
            oResult = gclsDAFenvalix.SPExecute(BUSINESS_SP_GET_MAX_ID, gclsDAFenvalix.CommandExecuteEnum.enmExecuteScalar, Nothing)
            ' A DBNull result, as from an empty table, is returned as 0.
            MaxIDGet = IIf(IsDBNull(oResult), 0, oResult)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
End Class
