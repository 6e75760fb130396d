' Loads one census substitute record by its ID through a stored procedure and copies the first row
' it returns into a new CensusSubstDetails object. CensusSubstGet clears the parameters on the
' data access object's command, passes a single ID parameter to daFenvalix.SPExecute in query
' mode, then reads table 0, row 0 of the returned DataSet. Each column is copied to the property
' of the same name. Database nulls become 0 for the columns ending in ID and for Month,
' MCommon.GetDefDate() for UpdateDate, and an empty string for every other column. Option Strict
' Off is what allows the Object results of IIf to be assigned to the typed properties without
' explicit casts.
Option Strict Off
Option Explicit On

Imports System.Net.Mail
Imports System.Runtime.InteropServices.Marshal
Imports Fenvalix.Common
Imports System.Data.SqlClient


Partial Public Class CBLCensus

#Region "CensusSubst"

#Region "CensusSubst Services"

    ''' <summary>
    ''' Returns a freshly built CensusSubstDetails for the record whose key equals ID, using the
    ''' caller's daFenvalix connection wrapper. The lookup is driven only by ID, and CensusType
    ''' takes no part in the query or the mapping. The caller must pass an ID that exists, because a
    ''' missing row is not turned into an empty object.
    ''' </summary>
    Public Function CensusSubstGet(
        ByVal CensusType As v3DocTypeEnum,
        ID As Integer,
        daFenvalix As COLEDBDataAccess) As CensusSubstDetails

        ' Every failure in the query or the mapping ends up in the Catch below and reaches the
        ' caller as an exception, so this method never returns Nothing.
        Try
            'Initialization
            daFenvalix.mcomCommand.Parameters.Clear()

            'Define Params
            Dim arParams As New ArrayList
            ' The parameter name comes from passing the field name "ID" through
            ' MCommon.FieldNameToParamName, and its value is the ID argument. It is the only entry
            ' placed in arParams.
            Dim cmdParam As New OleDb.OleDbParameter(MCommon.FieldNameToParamName("ID"), ID)
            arParams.Add(cmdParam)

            'Execute
            Dim ds As New DataSet
            ' PFL_CENSUS_SUBST_GET_BY_ID names the stored procedure, and enmExecuteQuery asks for
            ' a result set, which arrives as the DataSet assigned here.
            ds = daFenvalix.SPExecute(PFL_CENSUS_SUBST_GET_BY_ID,
                                   COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery,
                                   arParams)

            'Get the first table, in the first row
            Dim tblCensusSubst As DataTable
            Dim rowCensusSubst As DataRow
            ' Only the first table is read, so the procedure must return the census substitute
            ' columns in its first result set.
            tblCensusSubst = ds.Tables(0)
            ' If no record matches ID, Rows(0) throws an IndexOutOfRangeException. If several rows
            ' come back, every row after the first is ignored.
            rowCensusSubst = tblCensusSubst.Rows(0)

            ' A new object is filled on each call, so callers never share an instance through this
            ' method.
            Dim censusSubst As New CensusSubstDetails
            With rowCensusSubst
                ' Each line follows the same pattern: IsDBNull picks a default, otherwise the raw
                ' column value is used, and the Object result is converted to the property's type
                ' on assignment. DataRow.Item throws an ArgumentException if the named column is
                ' absent from the result set, so every name here must match a column the procedure
                ' returns. For example, a NULL PersonID yields PersonID = 0.
                censusSubst.ID = IIf(IsDBNull(rowCensusSubst.Item("ID")), 0, rowCensusSubst.Item("ID"))
                censusSubst.PersonID = IIf(IsDBNull(rowCensusSubst.Item("PersonID")), 0, rowCensusSubst.Item("PersonID"))
                censusSubst.DocumentID = IIf(IsDBNull(rowCensusSubst.Item("DocumentID")), 0, rowCensusSubst.Item("DocumentID"))
                censusSubst.DocumentTypeID = IIf(IsDBNull(rowCensusSubst.Item("DocumentTypeID")), 0, rowCensusSubst.Item("DocumentTypeID"))
                ' Text-style columns such as Page fall back to an empty string rather than 0. Code
                ' that reads these properties can therefore test for "" but never needs to test
                ' for Nothing or DBNull.
                censusSubst.Page = IIf(IsDBNull(rowCensusSubst.Item("Page")), "", rowCensusSubst.Item("Page"))
                censusSubst.BusinessName = IIf(IsDBNull(rowCensusSubst.Item("BusinessName")), "", rowCensusSubst.Item("BusinessName"))
                ' The date parts use different defaults. For example, a row with Day NULL, Month 3
                ' and Year "1850" gives Day = "", Month = 3 and Year = "1850". A row with all
                ' three NULL gives Day = "", Month = 0 and Year = "".
                censusSubst.Day = IIf(IsDBNull(rowCensusSubst.Item("Day")), "", rowCensusSubst.Item("Day"))
                censusSubst.Month = IIf(IsDBNull(rowCensusSubst.Item("Month")), 0, rowCensusSubst.Item("Month"))
                censusSubst.Year = IIf(IsDBNull(rowCensusSubst.Item("Year")), "", rowCensusSubst.Item("Year"))
                censusSubst.Industry = IIf(IsDBNull(rowCensusSubst.Item("Industry")), "", rowCensusSubst.Item("Industry"))
                censusSubst.Remarks = IIf(IsDBNull(rowCensusSubst.Item("Remarks")), "", rowCensusSubst.Item("Remarks"))
                censusSubst.SurnameID = IIf(IsDBNull(rowCensusSubst.Item("SurnameID")), 0, rowCensusSubst.Item("SurnameID"))
                censusSubst.GivenID = IIf(IsDBNull(rowCensusSubst.Item("GivenID")), 0, rowCensusSubst.Item("GivenID"))
                censusSubst.CityID = IIf(IsDBNull(rowCensusSubst.Item("CityID")), 0, rowCensusSubst.Item("CityID"))
                censusSubst.StateID = IIf(IsDBNull(rowCensusSubst.Item("StateID")), 0, rowCensusSubst.Item("StateID"))
                censusSubst.StreetID = IIf(IsDBNull(rowCensusSubst.Item("StreetID")), 0, rowCensusSubst.Item("StreetID"))
                censusSubst.ParishID = IIf(IsDBNull(rowCensusSubst.Item("ParishID")), 0, rowCensusSubst.Item("ParishID"))
                censusSubst.CountryID = IIf(IsDBNull(rowCensusSubst.Item("CountryID")), 0, rowCensusSubst.Item("CountryID"))
                censusSubst.CountyID = IIf(IsDBNull(rowCensusSubst.Item("CountyID")), 0, rowCensusSubst.Item("CountyID"))
                censusSubst.DistrictID = IIf(IsDBNull(rowCensusSubst.Item("DistrictID")), 0, rowCensusSubst.Item("DistrictID"))
                censusSubst.RoleID = IIf(IsDBNull(rowCensusSubst.Item("RoleID")), 0, rowCensusSubst.Item("RoleID"))
                censusSubst.OccupationID = IIf(IsDBNull(rowCensusSubst.Item("OccupationID")), 0, rowCensusSubst.Item("OccupationID"))
                censusSubst.LandDesc = IIf(IsDBNull(rowCensusSubst.Item("LandDesc")), "", rowCensusSubst.Item("LandDesc"))
                censusSubst.Section = IIf(IsDBNull(rowCensusSubst.Item("Section")), "", rowCensusSubst.Item("Section"))
                censusSubst.TownshipNo = IIf(IsDBNull(rowCensusSubst.Item("TownshipNo")), "", rowCensusSubst.Item("TownshipNo"))
                censusSubst.Range = IIf(IsDBNull(rowCensusSubst.Item("Range")), "", rowCensusSubst.Item("Range"))
                censusSubst.Acres = IIf(IsDBNull(rowCensusSubst.Item("Acres")), "", rowCensusSubst.Item("Acres"))
                censusSubst.Employed = IIf(IsDBNull(rowCensusSubst.Item("Employed")), "", rowCensusSubst.Item("Employed"))
                censusSubst.OwnsHome = IIf(IsDBNull(rowCensusSubst.Item("OwnsHome")), "", rowCensusSubst.Item("OwnsHome"))
                censusSubst.RentsHome = IIf(IsDBNull(rowCensusSubst.Item("RentsHome")), "", rowCensusSubst.Item("RentsHome"))
                censusSubst.Boards = IIf(IsDBNull(rowCensusSubst.Item("Boards")), "", rowCensusSubst.Item("Boards"))
                censusSubst.WardNo = IIf(IsDBNull(rowCensusSubst.Item("WardNo")), "", rowCensusSubst.Item("WardNo"))
                censusSubst.PostalCode = IIf(IsDBNull(rowCensusSubst.Item("PostalCode")), "", rowCensusSubst.Item("PostalCode"))
                ' PlaceNameID follows the same 0 default as the other ID columns above.
                censusSubst.PlaceNameID = IIf(IsDBNull(rowCensusSubst.Item("PlaceNameID")), 0, rowCensusSubst.Item("PlaceNameID"))


                ' From this point to Extra5, every column ends in something other than ID and uses
                ' the empty-string default. The exceptions are TownlandID and ImmedLessorsID,
                ' which default to 0.
                censusSubst.PhoneNumber = IIf(IsDBNull(rowCensusSubst.Item("PhoneNumber")), "", rowCensusSubst.Item("PhoneNumber"))
                censusSubst.BirthYear = IIf(IsDBNull(rowCensusSubst.Item("BirthYear")), "", rowCensusSubst.Item("BirthYear"))
                censusSubst.Sex = IIf(IsDBNull(rowCensusSubst.Item("Sex")), "", rowCensusSubst.Item("Sex"))
                censusSubst.Age = IIf(IsDBNull(rowCensusSubst.Item("Age")), "", rowCensusSubst.Item("Age"))
                censusSubst.OnBallotNo = IIf(IsDBNull(rowCensusSubst.Item("OnBallotNo")), "", rowCensusSubst.Item("OnBallotNo"))
                censusSubst.PollTax = IIf(IsDBNull(rowCensusSubst.Item("PollTax")), "", rowCensusSubst.Item("PollTax"))
                censusSubst.Qualification = IIf(IsDBNull(rowCensusSubst.Item("Qualification")), "", rowCensusSubst.Item("Qualification"))
                censusSubst.LineNo = IIf(IsDBNull(rowCensusSubst.Item("LineNo")), "", rowCensusSubst.Item("LineNo"))
                censusSubst.Desc = IIf(IsDBNull(rowCensusSubst.Item("Desc")), "", rowCensusSubst.Item("Desc"))
                censusSubst.LotNo = IIf(IsDBNull(rowCensusSubst.Item("LotNo")), "", rowCensusSubst.Item("LotNo"))
                censusSubst.BlockNo = IIf(IsDBNull(rowCensusSubst.Item("BlockNo")), "", rowCensusSubst.Item("BlockNo"))
                censusSubst.LotSize = IIf(IsDBNull(rowCensusSubst.Item("LotSize")), "", rowCensusSubst.Item("LotSize"))
                censusSubst.RangeNo = IIf(IsDBNull(rowCensusSubst.Item("RangeNo")), "", rowCensusSubst.Item("RangeNo"))
                censusSubst.SectionNo = IIf(IsDBNull(rowCensusSubst.Item("SectionNo")), "", rowCensusSubst.Item("SectionNo"))
                ' The property values and tax amounts are copied as they come and default to ""
                ' when NULL. No arithmetic is done here, so TaxTotal is whatever the row holds,
                ' not a sum of the other tax columns.
                censusSubst.PropRealCash = IIf(IsDBNull(rowCensusSubst.Item("PropRealCash")), "", rowCensusSubst.Item("PropRealCash"))
                censusSubst.PropPersCash = IIf(IsDBNull(rowCensusSubst.Item("PropPersCash")), "", rowCensusSubst.Item("PropPersCash"))
                censusSubst.PropReal = IIf(IsDBNull(rowCensusSubst.Item("PropReal")), "", rowCensusSubst.Item("PropReal"))
                censusSubst.PropPers = IIf(IsDBNull(rowCensusSubst.Item("PropPers")), "", rowCensusSubst.Item("PropPers"))
                censusSubst.TaxGen = IIf(IsDBNull(rowCensusSubst.Item("TaxGen")), "", rowCensusSubst.Item("TaxGen"))
                censusSubst.TaxHigh = IIf(IsDBNull(rowCensusSubst.Item("TaxHigh")), "", rowCensusSubst.Item("TaxHigh"))
                censusSubst.TaxElec = IIf(IsDBNull(rowCensusSubst.Item("TaxElec")), "", rowCensusSubst.Item("TaxElec"))
                censusSubst.TaxOther1 = IIf(IsDBNull(rowCensusSubst.Item("TaxOther1")), "", rowCensusSubst.Item("TaxOther1"))
                censusSubst.TaxOther2 = IIf(IsDBNull(rowCensusSubst.Item("TaxOther2")), "", rowCensusSubst.Item("TaxOther2"))
                censusSubst.TaxOther3 = IIf(IsDBNull(rowCensusSubst.Item("TaxOther3")), "", rowCensusSubst.Item("TaxOther3"))
                censusSubst.TaxTotal = IIf(IsDBNull(rowCensusSubst.Item("TaxTotal")), "", rowCensusSubst.Item("TaxTotal"))
                ' TownlandID breaks the run of text columns and, like every other ID column,
                ' defaults to 0.
                censusSubst.TownlandID = IIf(IsDBNull(rowCensusSubst.Item("TownlandID")), 0, rowCensusSubst.Item("TownlandID"))
                censusSubst.MapNo = IIf(IsDBNull(rowCensusSubst.Item("MapNo")), "", rowCensusSubst.Item("MapNo"))
                censusSubst.MapRef = IIf(IsDBNull(rowCensusSubst.Item("MapRef")), "", rowCensusSubst.Item("MapRef"))
                censusSubst.ImmedLessorsID = IIf(IsDBNull(rowCensusSubst.Item("ImmedLessorsID")), 0, rowCensusSubst.Item("ImmedLessorsID"))
                ' ContA, ContR and ContP, and the J, S and D groups that follow, are each copied
                ' from the column of the same name, with "" for NULL.
                censusSubst.ContA = IIf(IsDBNull(rowCensusSubst.Item("ContA")), "", rowCensusSubst.Item("ContA"))
                censusSubst.ContR = IIf(IsDBNull(rowCensusSubst.Item("ContR")), "", rowCensusSubst.Item("ContR"))
                censusSubst.ContP = IIf(IsDBNull(rowCensusSubst.Item("ContP")), "", rowCensusSubst.Item("ContP"))
                censusSubst.LandJ = IIf(IsDBNull(rowCensusSubst.Item("LandJ")), "", rowCensusSubst.Item("LandJ"))
                censusSubst.LandS = IIf(IsDBNull(rowCensusSubst.Item("LandS")), "", rowCensusSubst.Item("LandS"))
                censusSubst.LandD = IIf(IsDBNull(rowCensusSubst.Item("LandD")), "", rowCensusSubst.Item("LandD"))
                censusSubst.BuildJ = IIf(IsDBNull(rowCensusSubst.Item("BuildJ")), "", rowCensusSubst.Item("BuildJ"))
                censusSubst.BuildS = IIf(IsDBNull(rowCensusSubst.Item("BuildS")), "", rowCensusSubst.Item("BuildS"))
                censusSubst.BuildD = IIf(IsDBNull(rowCensusSubst.Item("BuildD")), "", rowCensusSubst.Item("BuildD"))
                censusSubst.RailJ = IIf(IsDBNull(rowCensusSubst.Item("RailJ")), "", rowCensusSubst.Item("RailJ"))
                censusSubst.RailS = IIf(IsDBNull(rowCensusSubst.Item("RailS")), "", rowCensusSubst.Item("RailS"))
                censusSubst.RailD = IIf(IsDBNull(rowCensusSubst.Item("RailD")), "", rowCensusSubst.Item("RailD"))
                censusSubst.TotalJ = IIf(IsDBNull(rowCensusSubst.Item("TotalJ")), "", rowCensusSubst.Item("TotalJ"))
                censusSubst.TotalS = IIf(IsDBNull(rowCensusSubst.Item("TotalS")), "", rowCensusSubst.Item("TotalS"))
                censusSubst.TotalD = IIf(IsDBNull(rowCensusSubst.Item("TotalD")), "", rowCensusSubst.Item("TotalD"))
                censusSubst.TitheAcreS = IIf(IsDBNull(rowCensusSubst.Item("TitheAcreS")), "", rowCensusSubst.Item("TitheAcreS"))
                censusSubst.TitheAcreD = IIf(IsDBNull(rowCensusSubst.Item("TitheAcreD")), "", rowCensusSubst.Item("TitheAcreD"))
                censusSubst.TitheAnnJ = IIf(IsDBNull(rowCensusSubst.Item("TitheAnnJ")), "", rowCensusSubst.Item("TitheAnnJ"))
                censusSubst.TitheAnnS = IIf(IsDBNull(rowCensusSubst.Item("TitheAnnS")), "", rowCensusSubst.Item("TitheAnnS"))
                censusSubst.TitheAnnD = IIf(IsDBNull(rowCensusSubst.Item("TitheAnnD")), "", rowCensusSubst.Item("TitheAnnD"))
                ' Extra1 through Extra5 are read like the other text columns. If any of them is
                ' renamed or dropped by the procedure, this lookup fails with an
                ' ArgumentException.
                censusSubst.Extra1 = IIf(IsDBNull(rowCensusSubst.Item("Extra1")), "", rowCensusSubst.Item("Extra1"))
                censusSubst.Extra2 = IIf(IsDBNull(rowCensusSubst.Item("Extra2")), "", rowCensusSubst.Item("Extra2"))
                censusSubst.Extra3 = IIf(IsDBNull(rowCensusSubst.Item("Extra3")), "", rowCensusSubst.Item("Extra3"))
                censusSubst.Extra4 = IIf(IsDBNull(rowCensusSubst.Item("Extra4")), "", rowCensusSubst.Item("Extra4"))
                censusSubst.Extra5 = IIf(IsDBNull(rowCensusSubst.Item("Extra5")), "", rowCensusSubst.Item("Extra5"))



                ' A NULL UpdateDate is replaced by whatever MCommon.GetDefDate() returns, so
                ' UpdateDate always receives a value rather than DBNull.
                censusSubst.UpdateDate = IIf(IsDBNull(rowCensusSubst.Item("UpdateDate")), MCommon.GetDefDate(), rowCensusSubst.Item("UpdateDate"))
                ' UpdatedBy falls back to "" like the other text columns.
                censusSubst.UpdatedBy = IIf(IsDBNull(rowCensusSubst.Item("UpdatedBy")), "", rowCensusSubst.Item("UpdatedBy"))
            End With
            ' Execution reaches this line only after all the columns have been read without an
            ' exception, so the returned object is always fully populated.
            Return censusSubst
        Catch ex As Exception
            ' The caught exception is thrown again, so callers see the original exception type,
            ' such as the IndexOutOfRangeException for a missing row.
            Throw ex
        End Try
    End Function

#End Region

#End Region

End Class
