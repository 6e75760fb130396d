' Reads one census record by its ID through a stored procedure and copies the first returned row
' into a FRCensusDetails object. Database NULLs are replaced with 0, an empty string or
' GetDefDate, depending on the field's type. FRCensusGet works against a data access object the
' caller supplies. FORCensusGet forwards to its four-argument overload with the shared
' gclsDAFenvalix.
Imports System.Data.OleDb
Imports Fenvalix.Common

Partial Public Class CBLCensus

#Region " Constant "

#End Region

#Region " Methods "

    Public Function FRCensusGet(ByVal CensusType As v3DocTypeEnum, ByVal ID As Integer, ByVal daFenvalix As COLEDBDataAccess) As FRCensusDetails
        Try
            ' Blank the command
            daFenvalix.mcomCommand.Parameters.Clear()
            ' Clearing first keeps parameters left on the shared command by an earlier call from
            ' being carried into this query.
            Dim myList As ArrayList = New ArrayList
            ' The single ID parameter's name comes from FieldNameToParamName, so it follows the
            ' same naming rule as the other parameter lists passed to SPExecute.
            Dim param As OleDbParameter = New OleDbParameter(FieldNameToParamName("ID"), ID)
            myList.Add(param)
            Dim myData As DataSet = New DataSet
            ' Load the table
            myData = DirectCast(daFenvalix.SPExecute(PFL_FR_CENSUS_GET_BY_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, myList), DataSet)
            Dim myItem As FRCensusDetails = New FRCensusDetails

            ' An empty result makes Rows(0) throw, and the catch rethrows it, so a missing ID
            ' reaches the caller as an exception rather than an empty object. If several rows come
            ' back, only the first is read.
            With myData.Tables(0).Rows(0)

                ' Assign the values if not NULL
                myItem.ID = CInt(IIf(IsDBNull(.Item("ID")), 0, .Item("ID")))
                ' IIf evaluates both branches before choosing, which is harmless here because each
                ' branch is a plain value.
                myItem.PersonID = CInt(IIf(IsDBNull(.Item("PersonID")), 0, .Item("PersonID")))
                myItem.DocumentID = CInt(IIf(IsDBNull(.Item("DocumentID")), 0, .Item("DocumentID")))
                myItem.DocumentTypeID = CInt(IIf(IsDBNull(.Item("DocumentTypeID")), 0, .Item("DocumentTypeID")))
                myItem.Page = CStr(IIf(IsDBNull(.Item("Page")), "", .Item("Page")))
                myItem.Line = CStr(IIf(IsDBNull(.Item("Line")), "", .Item("Line")))
                myItem.Day = CStr(IIf(IsDBNull(.Item("Day")), "", .Item("Day")))
                ' Month is held as an integer while Day and Year are strings. So a NULL Month
                ' becomes 0, but a NULL Day or Year becomes "".
                myItem.Month = CInt(IIf(IsDBNull(.Item("Month")), 0, .Item("Month")))
                myItem.Year = CStr(IIf(IsDBNull(.Item("Year")), "", .Item("Year")))
                myItem.StreetID = CInt(IIf(IsDBNull(.Item("StreetID")), 0, .Item("StreetID")))
                myItem.DwellingNo = CStr(IIf(IsDBNull(.Item("DwellingNo")), "", .Item("DwellingNo")))
                myItem.FamilyNo = CStr(IIf(IsDBNull(.Item("FamilyNo")), "", .Item("FamilyNo")))
                myItem.SurnameID = CInt(IIf(IsDBNull(.Item("SurnameID")), 0, .Item("SurnameID")))
                myItem.GivenID = CInt(IIf(IsDBNull(.Item("GivenID")), 0, .Item("GivenID")))
                myItem.Age = CStr(IIf(IsDBNull(.Item("Age")), "", .Item("Age")))
                myItem.MartialStatus = CStr(IIf(IsDBNull(.Item("MartialStatus")), "", .Item("MartialStatus")))
                myItem.OccupationID = CInt(IIf(IsDBNull(.Item("OccupationID")), 0, .Item("OccupationID")))
                myItem.CityID = CInt(IIf(IsDBNull(.Item("CityID")), 0, .Item("CityID")))
                myItem.Remarks = CStr(IIf(IsDBNull(.Item("Remarks")), "", .Item("Remarks")))
                myItem.Nationality = CInt(IIf(IsDBNull(.Item("Nationality")), 0, .Item("Nationality")))
                myItem.ReligionID = CInt(IIf(IsDBNull(.Item("ReligionID")), 0, .Item("ReligionID")))
                myItem.Disability = CStr(IIf(IsDBNull(.Item("Disability")), "", .Item("Disability")))
                myItem.BirthPlace = CStr(IIf(IsDBNull(.Item("BirthPlace")), "", .Item("BirthPlace")))
                myItem.Relationship = CStr(IIf(IsDBNull(.Item("Relationship")), "", .Item("Relationship")))
                myItem.RelationID = CInt(IIf(IsDBNull(.Item("RelationID")), 0, .Item("RelationID")))
                myItem.EmplType = CStr(IIf(IsDBNull(.Item("EmplType")), "", .Item("EmplType")))
                ' A NULL UpdateDate takes the GetDefDate value instead of zero or an empty string.
                myItem.UpdateDate = CDate(IIf(IsDBNull(.Item("UpdateDate")), GetDefDate, .Item("UpdateDate")))
                myItem.UpdatedBy = CStr(IIf(IsDBNull(.Item("UpdatedBy")), "", .Item("UpdatedBy")))
                myItem.Sex = CStr(IIf(IsDBNull(.Item("Sex")), "", .Item("Sex")))
            End With
            Return (myItem)
        Catch ex As Exception
            ' Every failure, whether from SPExecute, a missing column or a failed conversion,
            ' reaches the caller from here.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same lookup, using the shared gclsDAFenvalix data access object instead of one supplied by the
    ''' caller.
    ''' </summary>
    Public Function FORCensusGet(ByVal CensusType As v3DocTypeEnum, ByVal ID As Integer, ByVal CountryType As Integer) As FORCensusDetails
        ' The CensusType, ID and CountryType arguments pass through unchanged.
        Return FORCensusGet(CensusType, ID, CountryType, gclsDAFenvalix)
    End Function

#End Region

End Class
