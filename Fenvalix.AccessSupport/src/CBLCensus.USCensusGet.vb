Imports System.Data.SqlClient

Partial Public Class CBLCensus

    Public Function USCensusGet(CensusType As Fenvalix.Common.v3DocTypeEnum, ID As Integer, CountryType As Integer) As Object
        ' Delegates to the overload, passing the shared MCommon.gclsDAFenvalix connection.
        Return USCensusGet(CensusType, ID, CountryType, MCommon.gclsDAFenvalix)
    End Function

    ''' <summary>
    ''' Loads one US census entry by its ID from the table its census type is kept in (the same
    ''' type groups as CensusLink), as USCensusDetails, USCensusDetails_E or USCensusDetails_F.
    ''' Each field takes the column of its own name; an empty column gives "" for text fields and
    ''' GetDefDate() for dates. Returns Nothing for a type that is not a US census or an ID with
    ''' no row. The US get queries take the ID alone, so CountryType is not passed on.
    ''' </summary>
    Public Function USCensusGet(CensusType As Fenvalix.Common.v3DocTypeEnum, ID As Integer, CountryType As Integer, daFenvalix As COLEDBDataAccess) As Object
        Dim strGetSQL As String
        Dim objCensus As Object
        Select Case CInt(CensusType)
            Case 69 To 71, 74, 78, 105
                strGetSQL = PFL_US_CENSUS_GET_BY_ID : objCensus = New USCensusDetails
            Case 72, 73, 103
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_A : objCensus = New USCensusDetails
            Case 75 To 77, 79 To 82, 93, 106, 107
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_B : objCensus = New USCensusDetails
            Case 85, 87 To 92, 104, 108, 110, 140
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_C : objCensus = New USCensusDetails
            Case 84
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_D : objCensus = New USCensusDetails
            Case 83, 86, 109, 111
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_E : objCensus = New USCensusDetails_E
            Case 112, 113
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_F : objCensus = New USCensusDetails_F
            Case Else
                Return Nothing
        End Select

        daFenvalix.mcomCommand.Parameters.Clear()
        Dim colParams As New ArrayList
        colParams.Add(New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("ID"), ID))
        Dim ds As DataSet = daFenvalix.SPExecute(strGetSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, colParams)
        If ds.Tables(0).Rows.Count = 0 Then Return Nothing

        Dim row As DataRow = ds.Tables(0).Rows(0)
        ' objCensus holds the boxed structure, so SetValue fills the copy that is returned.
        For Each fld As System.Reflection.FieldInfo In objCensus.GetType().GetFields()
            If row.Table.Columns.Contains(fld.Name) AndAlso Not IsDBNull(row(fld.Name)) _
                AndAlso GetType(IConvertible).IsAssignableFrom(fld.FieldType) Then
                fld.SetValue(objCensus, Convert.ChangeType(row(fld.Name), fld.FieldType))
            ElseIf fld.FieldType Is GetType(String) Then
                fld.SetValue(objCensus, "")
            ElseIf fld.FieldType Is GetType(Date) Then
                fld.SetValue(objCensus, MCommon.GetDefDate())
            End If
        Next
        Return objCensus
    End Function


End Class
