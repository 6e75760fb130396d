' Builds the parameter list for a census document-detail insert or update by copying every field
' of a DocumentsDetails object into the shared command held by gclsDAFenvalix.mcomCommand. Each
' value goes through FieldNameToParamName for its parameter name, and unset values (0 for numeric
' IDs, an empty string for text) become DBNull so the database stores NULL. The action type
' decides only where the ID goes: first for an add, last for an update, where it keys the WHERE
' clause. The caller prepares the command text and runs the command after this returns.
Imports Microsoft.VisualBasic
Imports MCommon.gclsLogger
Imports MCommon.gclsErrorMessage
Imports MCommon.gclsDAFenvalix
Imports MCommon.gclsNGENNetClasses

Partial Public Class CBLCensus


    ''' <summary>
    ''' Appends to the shared command's existing Parameters collection and never clears it, so the
    ''' caller must start from an empty collection or stale parameters will remain ahead of these.
    ''' For an action type other than atAdd or atUpdate, no ID parameter is added at all, and only
    ''' the data and audit fields are supplied.
    ''' </summary>
    Public Sub DocumentsDetailParametersFill(ByVal Actiontype As MCommon.enmActionTypes, ByVal Subst As DocumentsDetails)

        ' Parameters are appended in call order, so this sequence fixes each parameter's position
        ' in the collection. If the command text binds by position rather than by name, its column
        ' list must follow the same order.
        With gclsDAFenvalix.mcomCommand.Parameters

            ' On an add the ID leads the list. An ID of 0 is sent as NULL, which leaves the key
            ' for the database to supply or reject.
            If Actiontype = MCommon.enmActionTypes.atAdd Then
                .AddWithValue(FieldNameToParamName("ID"), IIf(Subst.ID = 0, DBNull.Value, Subst.ID))
            End If

            ' Zero stands for an unset lookup ID throughout, so a real ID of 0 can never be
            ' stored. For example, PersonID 0 is sent as DBNull, while PersonID 57 is sent as 57.
            .AddWithValue(FieldNameToParamName("PersonID"), IIf(Subst.PersonID = 0, DBNull.Value, Subst.PersonID))
            .AddWithValue(FieldNameToParamName("DocumentID"), IIf(Subst.DocumentID = 0, DBNull.Value, Subst.DocumentID))
            .AddWithValue(FieldNameToParamName("DocumentTypeID"), IIf(Subst.DocumentTypeID = 0, DBNull.Value, Subst.DocumentTypeID))
            ' Text fields use the empty string as the unset marker. In Visual Basic a Nothing
            ' string also compares equal to "", so both become DBNull, while a value of only
            ' spaces is not equal to "" and is stored as it stands.
            .AddWithValue(FieldNameToParamName("Page"), IIf(Subst.Page = "", DBNull.Value, Subst.Page))
            .AddWithValue(FieldNameToParamName("BusinessName"), IIf(Subst.BusinessName = "", DBNull.Value, Subst.BusinessName))
            .AddWithValue(FieldNameToParamName("Day"), IIf(Subst.Day = "", DBNull.Value, Subst.Day))
            ' The parameter is named for the Month column but takes its value from MonthID, and it
            ' uses the numeric zero test rather than the string test used for Day and Year.
            .AddWithValue(FieldNameToParamName("Month"), IIf(Subst.MonthID = 0, DBNull.Value, Subst.MonthID))
            .AddWithValue(FieldNameToParamName("Year"), IIf(Subst.Year = "", DBNull.Value, Subst.Year))
            .AddWithValue(FieldNameToParamName("Industry"), IIf(Subst.Industry = "", DBNull.Value, Subst.Industry))
            .AddWithValue(FieldNameToParamName("Remarks"), IIf(Subst.Remarks = "", DBNull.Value, Subst.Remarks))
            .AddWithValue(FieldNameToParamName("SurnameID"), IIf(Subst.SurnameID = 0, DBNull.Value, Subst.SurnameID))
            .AddWithValue(FieldNameToParamName("GivenID"), IIf(Subst.GivenID = 0, DBNull.Value, Subst.GivenID))
            .AddWithValue(FieldNameToParamName("CityID"), IIf(Subst.CityID = 0, DBNull.Value, Subst.CityID))
            .AddWithValue(FieldNameToParamName("StateID"), IIf(Subst.StateID = 0, DBNull.Value, Subst.StateID))
            .AddWithValue(FieldNameToParamName("StreetID"), IIf(Subst.StreetID = 0, DBNull.Value, Subst.StreetID))
            .AddWithValue(FieldNameToParamName("ParishID"), IIf(Subst.ParishID = 0, DBNull.Value, Subst.ParishID))
            .AddWithValue(FieldNameToParamName("CountryID"), IIf(Subst.CountryID = 0, DBNull.Value, Subst.CountryID))
            .AddWithValue(FieldNameToParamName("CountyID"), IIf(Subst.CountyID = 0, DBNull.Value, Subst.CountyID))
            .AddWithValue(FieldNameToParamName("DistrictID"), IIf(Subst.DistrictID = 0, DBNull.Value, Subst.DistrictID))
            .AddWithValue(FieldNameToParamName("RoleID"), IIf(Subst.RoleID = 0, DBNull.Value, Subst.RoleID))
            .AddWithValue(FieldNameToParamName("OccupationID"), IIf(Subst.OccupationID = 0, DBNull.Value, Subst.OccupationID))
            .AddWithValue(FieldNameToParamName("LandDesc"), IIf(Subst.LandDesc = "", DBNull.Value, Subst.LandDesc))
            .AddWithValue(FieldNameToParamName("Section"), IIf(Subst.Section = "", DBNull.Value, Subst.Section))
            .AddWithValue(FieldNameToParamName("TownshipNo"), IIf(Subst.TownshipNo = "", DBNull.Value, Subst.TownshipNo))
            .AddWithValue(FieldNameToParamName("Range"), IIf(Subst.Range = "", DBNull.Value, Subst.Range))
            .AddWithValue(FieldNameToParamName("Acres"), IIf(Subst.Acres = "", DBNull.Value, Subst.Acres))
            .AddWithValue(FieldNameToParamName("Employed"), IIf(Subst.Employed = "", DBNull.Value, Subst.Employed))
            .AddWithValue(FieldNameToParamName("OwnsHome"), IIf(Subst.OwnsHome = "", DBNull.Value, Subst.OwnsHome))
            .AddWithValue(FieldNameToParamName("RentsHome"), IIf(Subst.RentsHome = "", DBNull.Value, Subst.RentsHome))
            .AddWithValue(FieldNameToParamName("Boards"), IIf(Subst.Boards = "", DBNull.Value, Subst.Boards))
            .AddWithValue(FieldNameToParamName("WardNo"), IIf(Subst.WardNo = "", DBNull.Value, Subst.WardNo))
            .AddWithValue(FieldNameToParamName("PostalCode"), IIf(Subst.PostalCode = "", DBNull.Value, Subst.PostalCode))
            .AddWithValue(FieldNameToParamName("PlaceNameID"), IIf(Subst.PlaceNameID = 0, DBNull.Value, Subst.PlaceNameID))
            .AddWithValue(FieldNameToParamName("PhoneNumber"), IIf(Subst.PhoneNumber = "", DBNull.Value, Subst.PhoneNumber))
            ' BirthYear and Age are passed as text without any numeric check, so whatever string
            ' the object holds, such as "1872" or "abt 40", reaches the database unchanged.
            .AddWithValue(FieldNameToParamName("BirthYear"), IIf(Subst.BirthYear = "", DBNull.Value, Subst.BirthYear))
            .AddWithValue(FieldNameToParamName("Sex"), IIf(Subst.Sex = "", DBNull.Value, Subst.Sex))
            .AddWithValue(FieldNameToParamName("Age"), IIf(Subst.Age = "", DBNull.Value, Subst.Age))
            .AddWithValue(FieldNameToParamName("OnBallotNo"), IIf(Subst.OnBallotNo = "", DBNull.Value, Subst.OnBallotNo))
            .AddWithValue(FieldNameToParamName("PollTax"), IIf(Subst.PollTax = "", DBNull.Value, Subst.PollTax))
            .AddWithValue(FieldNameToParamName("Qualification"), IIf(Subst.Qualification = "", DBNull.Value, Subst.Qualification))
            .AddWithValue(FieldNameToParamName("LineNo"), IIf(Subst.LineNo = "", DBNull.Value, Subst.LineNo))
            .AddWithValue(FieldNameToParamName("Desc"), IIf(Subst.Desc = "", DBNull.Value, Subst.Desc))
            .AddWithValue(FieldNameToParamName("LotNo"), IIf(Subst.LotNo = "", DBNull.Value, Subst.LotNo))
            .AddWithValue(FieldNameToParamName("BlockNo"), IIf(Subst.BlockNo = "", DBNull.Value, Subst.BlockNo))
            .AddWithValue(FieldNameToParamName("LotSize"), IIf(Subst.LotSize = "", DBNull.Value, Subst.LotSize))
            .AddWithValue(FieldNameToParamName("RangeNo"), IIf(Subst.RangeNo = "", DBNull.Value, Subst.RangeNo))
            .AddWithValue(FieldNameToParamName("SectionNo"), IIf(Subst.SectionNo = "", DBNull.Value, Subst.SectionNo))
            ' The property values and taxes are also passed as text, so any formatting or currency
            ' symbols are kept as entered, and only an empty string becomes NULL.
            .AddWithValue(FieldNameToParamName("PropRealCash"), IIf(Subst.PropRealCash = "", DBNull.Value, Subst.PropRealCash))
            .AddWithValue(FieldNameToParamName("PropPersCash"), IIf(Subst.PropPersCash = "", DBNull.Value, Subst.PropPersCash))
            .AddWithValue(FieldNameToParamName("PropReal"), IIf(Subst.PropReal = "", DBNull.Value, Subst.PropReal))
            .AddWithValue(FieldNameToParamName("PropPers"), IIf(Subst.PropPers = "", DBNull.Value, Subst.PropPers))
            .AddWithValue(FieldNameToParamName("TaxGen"), IIf(Subst.TaxGen = "", DBNull.Value, Subst.TaxGen))
            .AddWithValue(FieldNameToParamName("TaxHigh"), IIf(Subst.TaxHigh = "", DBNull.Value, Subst.TaxHigh))
            .AddWithValue(FieldNameToParamName("TaxElec"), IIf(Subst.TaxElec = "", DBNull.Value, Subst.TaxElec))
            .AddWithValue(FieldNameToParamName("TaxOther1"), IIf(Subst.TaxOther1 = "", DBNull.Value, Subst.TaxOther1))
            .AddWithValue(FieldNameToParamName("TaxOther2"), IIf(Subst.TaxOther2 = "", DBNull.Value, Subst.TaxOther2))
            .AddWithValue(FieldNameToParamName("TaxOther3"), IIf(Subst.TaxOther3 = "", DBNull.Value, Subst.TaxOther3))
            .AddWithValue(FieldNameToParamName("TaxTotal"), IIf(Subst.TaxTotal = "", DBNull.Value, Subst.TaxTotal))
            .AddWithValue(FieldNameToParamName("TownlandID"), IIf(Subst.TownlandID = 0, DBNull.Value, Subst.TownlandID))
            .AddWithValue(FieldNameToParamName("MapNo"), IIf(Subst.MapNo = "", DBNull.Value, Subst.MapNo))
            .AddWithValue(FieldNameToParamName("MapRef"), IIf(Subst.MapRef = "", DBNull.Value, Subst.MapRef))
            .AddWithValue(FieldNameToParamName("ImmedLessorsID"), IIf(Subst.ImmedLessorsID = 0, DBNull.Value, Subst.ImmedLessorsID))
            .AddWithValue(FieldNameToParamName("ContA"), IIf(Subst.ContA = "", DBNull.Value, Subst.ContA))
            .AddWithValue(FieldNameToParamName("ContR"), IIf(Subst.ContR = "", DBNull.Value, Subst.ContR))
            .AddWithValue(FieldNameToParamName("ContP"), IIf(Subst.ContP = "", DBNull.Value, Subst.ContP))
            ' Each land, building, rail and total amount is split across three J, S and D fields
            ' that are stored independently. Nothing here checks that the parts agree with each
            ' other or with the totals.
            .AddWithValue(FieldNameToParamName("LandJ"), IIf(Subst.LandJ = "", DBNull.Value, Subst.LandJ))
            .AddWithValue(FieldNameToParamName("LandS"), IIf(Subst.LandS = "", DBNull.Value, Subst.LandS))
            .AddWithValue(FieldNameToParamName("LandD"), IIf(Subst.LandD = "", DBNull.Value, Subst.LandD))
            .AddWithValue(FieldNameToParamName("BuildJ"), IIf(Subst.BuildJ = "", DBNull.Value, Subst.BuildJ))
            .AddWithValue(FieldNameToParamName("BuildS"), IIf(Subst.BuildS = "", DBNull.Value, Subst.BuildS))
            .AddWithValue(FieldNameToParamName("BuildD"), IIf(Subst.BuildD = "", DBNull.Value, Subst.BuildD))
            .AddWithValue(FieldNameToParamName("RailJ"), IIf(Subst.RailJ = "", DBNull.Value, Subst.RailJ))
            .AddWithValue(FieldNameToParamName("RailS"), IIf(Subst.RailS = "", DBNull.Value, Subst.RailS))
            .AddWithValue(FieldNameToParamName("RailD"), IIf(Subst.RailD = "", DBNull.Value, Subst.RailD))
            .AddWithValue(FieldNameToParamName("TotalJ"), IIf(Subst.TotalJ = "", DBNull.Value, Subst.TotalJ))
            .AddWithValue(FieldNameToParamName("TotalS"), IIf(Subst.TotalS = "", DBNull.Value, Subst.TotalS))
            .AddWithValue(FieldNameToParamName("TotalD"), IIf(Subst.TotalD = "", DBNull.Value, Subst.TotalD))
            .AddWithValue(FieldNameToParamName("TitheAcreS"), IIf(Subst.TitheAcreS = "", DBNull.Value, Subst.TitheAcreS))
            .AddWithValue(FieldNameToParamName("TitheAcreD"), IIf(Subst.TitheAcreD = "", DBNull.Value, Subst.TitheAcreD))
            .AddWithValue(FieldNameToParamName("TitheAnnJ"), IIf(Subst.TitheAnnJ = "", DBNull.Value, Subst.TitheAnnJ))
            .AddWithValue(FieldNameToParamName("TitheAnnS"), IIf(Subst.TitheAnnS = "", DBNull.Value, Subst.TitheAnnS))
            .AddWithValue(FieldNameToParamName("TitheAnnD"), IIf(Subst.TitheAnnD = "", DBNull.Value, Subst.TitheAnnD))
            ' The Extra1 to Extra5 fields follow the same rule: an empty string becomes NULL, and
            ' any other text is stored as is.
            .AddWithValue(FieldNameToParamName("Extra1"), IIf(Subst.Extra1 = "", DBNull.Value, Subst.Extra1))
            .AddWithValue(FieldNameToParamName("Extra2"), IIf(Subst.Extra2 = "", DBNull.Value, Subst.Extra2))
            .AddWithValue(FieldNameToParamName("Extra3"), IIf(Subst.Extra3 = "", DBNull.Value, Subst.Extra3))
            .AddWithValue(FieldNameToParamName("Extra4"), IIf(Subst.Extra4 = "", DBNull.Value, Subst.Extra4))
            .AddWithValue(FieldNameToParamName("Extra5"), IIf(Subst.Extra5 = "", DBNull.Value, Subst.Extra5))

            ' Common to all Action types
            ' Add audit fields
            .AddWithValue(FieldNameToParamName("UpdateDate"), Subst.UpdateDate)
            ' UpdateDate and UpdatedBy skip the sentinel test applied above, so their values are
            ' passed unchanged, whether the action is an add, an update or anything else.
            .AddWithValue(FieldNameToParamName("UpdatedBy"), Subst.UpdatedBy)

            ' Add key for the SQL WHERE clause
            If Actiontype = MCommon.enmActionTypes.atUpdate Then
                ' On an update the ID is added after every other field, so it is the last
                ' parameter, matching a command that lists it only in the WHERE clause. If it were
                ' 0 it would be sent as NULL, which compares unknown in SQL, so the WHERE clause
                ' would match no row.
                .AddWithValue(FieldNameToParamName("ID"), IIf(Subst.ID = 0, DBNull.Value, Subst.ID))
            End If

        End With

    End Sub

End Class
