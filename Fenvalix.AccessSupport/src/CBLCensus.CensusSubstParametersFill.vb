' Builds the parameter list for inserting or updating one CensusSubstDetails record on the shared
' command held by gclsDAFenvalix. A single method reads each property of the object and appends it
' as a named parameter. A zero numeric value or an empty text value becomes a database null. The
' action type only decides where the ID parameter goes: first for an add, last for an update, with
' every other parameter in a fixed order between them. Because the ID moves between the head and
' the tail of the list, the command text used with each action must place its ID placeholder to
' match.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports DevExpress.Mvvm.POCO
Imports System.Data.OleDb
Imports Fenvalix.ToolsCommon
Imports Fenvalix.ApplicationCommon

Partial Public Class CBLCensus

    ''' <summary>
    ''' Only appends to gclsDAFenvalix.mcomCommand.Parameters. Nothing is removed from the
    ''' collection first, so parameters left from an earlier use stay ahead of these. For atAdd or
    ''' atUpdate the collection gains 90 parameters: the ID, 87 detail fields, UpdateDate and
    ''' UpdatedBy. Any other action type adds only the 89 without an ID. A Subst of Nothing fails on
    ''' the first property read.
    ''' </summary>
    Public Sub CensusSubstDetailParametersFill(ByVal Actiontype As enmActionTypes, ByVal Subst As CensusSubstDetails)

        With gclsDAFenvalix.mcomCommand.Parameters

            ' On insert the ID is the first parameter, so it lines up with a column list that
            ' starts with ID. A zero ID is sent as null rather than as 0.
            If Actiontype = enmActionTypes.atAdd Then

                'insert the surrogate key
                .AddWithValue(FieldNameToParamName("ID"), IIf(Subst.ID = 0, System.DBNull.Value, Subst.ID))

            End If

            ' Numeric fields use 0 to mean not set: PersonID = 0 becomes DBNull.Value, while
            ' PersonID = 42 is sent as 42. IIf returns Object, so both branches fit the value
            ' argument under Option Strict. It evaluates both branches, which does no harm here
            ' since neither has side effects.
            .AddWithValue(FieldNameToParamName("PersonID"), IIf(Subst.PersonID = 0, System.DBNull.Value, Subst.PersonID))
            .AddWithValue(FieldNameToParamName("DocumentID"), IIf(Subst.DocumentID = 0, System.DBNull.Value, Subst.DocumentID))
            .AddWithValue(FieldNameToParamName("DocumentTypeID"), IIf(Subst.DocumentTypeID = 0, System.DBNull.Value, Subst.DocumentTypeID))
            ' Text fields map the empty string to null. In Visual Basic a Nothing string also
            ' compares equal to "", so a Page of Nothing or "" is sent as DBNull.Value, while "12"
            ' is sent unchanged. A string of spaces is not treated as empty.
            .AddWithValue(FieldNameToParamName("Page"), IIf(Subst.Page = "", System.DBNull.Value, Subst.Page))
            .AddWithValue(FieldNameToParamName("BusinessName"), IIf(Subst.BusinessName = "", System.DBNull.Value, Subst.BusinessName))
            .AddWithValue(FieldNameToParamName("Day"), IIf(Subst.Day = "", System.DBNull.Value, Subst.Day))
            ' Month is compared with 0 rather than "", which under Option Strict means it is
            ' numeric, unlike Day and Year, which are text. A Month of 0 is stored as null.
            .AddWithValue(FieldNameToParamName("Month"), IIf(Subst.Month = 0, System.DBNull.Value, Subst.Month))
            .AddWithValue(FieldNameToParamName("Year"), IIf(Subst.Year = "", System.DBNull.Value, Subst.Year))
            .AddWithValue(FieldNameToParamName("Industry"), IIf(Subst.Industry = "", System.DBNull.Value, Subst.Industry))
            .AddWithValue(FieldNameToParamName("Remarks"), IIf(Subst.Remarks = "", System.DBNull.Value, Subst.Remarks))
            ' The ID-named fields from here to OccupationID follow the same zero-to-null rule, so
            ' a value that was never chosen is stored as null and not as 0.
            .AddWithValue(FieldNameToParamName("SurnameID"), IIf(Subst.SurnameID = 0, System.DBNull.Value, Subst.SurnameID))
            .AddWithValue(FieldNameToParamName("GivenID"), IIf(Subst.GivenID = 0, System.DBNull.Value, Subst.GivenID))
            .AddWithValue(FieldNameToParamName("CityID"), IIf(Subst.CityID = 0, System.DBNull.Value, Subst.CityID))
            .AddWithValue(FieldNameToParamName("StateID"), IIf(Subst.StateID = 0, System.DBNull.Value, Subst.StateID))
            .AddWithValue(FieldNameToParamName("StreetID"), IIf(Subst.StreetID = 0, System.DBNull.Value, Subst.StreetID))
            .AddWithValue(FieldNameToParamName("ParishID"), IIf(Subst.ParishID = 0, System.DBNull.Value, Subst.ParishID))
            .AddWithValue(FieldNameToParamName("CountryID"), IIf(Subst.CountryID = 0, System.DBNull.Value, Subst.CountryID))
            .AddWithValue(FieldNameToParamName("CountyID"), IIf(Subst.CountyID = 0, System.DBNull.Value, Subst.CountyID))
            .AddWithValue(FieldNameToParamName("DistrictID"), IIf(Subst.DistrictID = 0, System.DBNull.Value, Subst.DistrictID))
            .AddWithValue(FieldNameToParamName("RoleID"), IIf(Subst.RoleID = 0, System.DBNull.Value, Subst.RoleID))
            .AddWithValue(FieldNameToParamName("OccupationID"), IIf(Subst.OccupationID = 0, System.DBNull.Value, Subst.OccupationID))
            .AddWithValue(FieldNameToParamName("LandDesc"), IIf(Subst.LandDesc = "", System.DBNull.Value, Subst.LandDesc))
            .AddWithValue(FieldNameToParamName("Section"), IIf(Subst.Section = "", System.DBNull.Value, Subst.Section))
            .AddWithValue(FieldNameToParamName("TownshipNo"), IIf(Subst.TownshipNo = "", System.DBNull.Value, Subst.TownshipNo))
            .AddWithValue(FieldNameToParamName("Range"), IIf(Subst.Range = "", System.DBNull.Value, Subst.Range))
            .AddWithValue(FieldNameToParamName("Acres"), IIf(Subst.Acres = "", System.DBNull.Value, Subst.Acres))
            .AddWithValue(FieldNameToParamName("Employed"), IIf(Subst.Employed = "", System.DBNull.Value, Subst.Employed))
            .AddWithValue(FieldNameToParamName("OwnsHome"), IIf(Subst.OwnsHome = "", System.DBNull.Value, Subst.OwnsHome))
            .AddWithValue(FieldNameToParamName("RentsHome"), IIf(Subst.RentsHome = "", System.DBNull.Value, Subst.RentsHome))
            .AddWithValue(FieldNameToParamName("Boards"), IIf(Subst.Boards = "", System.DBNull.Value, Subst.Boards))
            .AddWithValue(FieldNameToParamName("WardNo"), IIf(Subst.WardNo = "", System.DBNull.Value, Subst.WardNo))
            .AddWithValue(FieldNameToParamName("PostalCode"), IIf(Subst.PostalCode = "", System.DBNull.Value, Subst.PostalCode))
            ' PlaceNameID sits among text fields but keeps the 0 test because it is numeric.
            ' Changing a field's type means changing its comparison here, since Option Strict
            ' rejects comparing a number with a string.
            .AddWithValue(FieldNameToParamName("PlaceNameID"), IIf(Subst.PlaceNameID = 0, System.DBNull.Value, Subst.PlaceNameID))
            .AddWithValue(FieldNameToParamName("PhoneNumber"), IIf(Subst.PhoneNumber = "", System.DBNull.Value, Subst.PhoneNumber))
            .AddWithValue(FieldNameToParamName("BirthYear"), IIf(Subst.BirthYear = "", System.DBNull.Value, Subst.BirthYear))
            .AddWithValue(FieldNameToParamName("Sex"), IIf(Subst.Sex = "", System.DBNull.Value, Subst.Sex))
            .AddWithValue(FieldNameToParamName("Age"), IIf(Subst.Age = "", System.DBNull.Value, Subst.Age))
            .AddWithValue(FieldNameToParamName("OnBallotNo"), IIf(Subst.OnBallotNo = "", System.DBNull.Value, Subst.OnBallotNo))
            .AddWithValue(FieldNameToParamName("PollTax"), IIf(Subst.PollTax = "", System.DBNull.Value, Subst.PollTax))
            .AddWithValue(FieldNameToParamName("Qualification"), IIf(Subst.Qualification = "", System.DBNull.Value, Subst.Qualification))
            .AddWithValue(FieldNameToParamName("LineNo"), IIf(Subst.LineNo = "", System.DBNull.Value, Subst.LineNo))
            .AddWithValue(FieldNameToParamName("Desc"), IIf(Subst.Desc = "", System.DBNull.Value, Subst.Desc))
            .AddWithValue(FieldNameToParamName("LotNo"), IIf(Subst.LotNo = "", System.DBNull.Value, Subst.LotNo))
            .AddWithValue(FieldNameToParamName("BlockNo"), IIf(Subst.BlockNo = "", System.DBNull.Value, Subst.BlockNo))
            .AddWithValue(FieldNameToParamName("LotSize"), IIf(Subst.LotSize = "", System.DBNull.Value, Subst.LotSize))
            .AddWithValue(FieldNameToParamName("RangeNo"), IIf(Subst.RangeNo = "", System.DBNull.Value, Subst.RangeNo))
            .AddWithValue(FieldNameToParamName("SectionNo"), IIf(Subst.SectionNo = "", System.DBNull.Value, Subst.SectionNo))
            ' The property and tax amounts are passed as strings. No parsing or range check
            ' happens here, so whatever text the object holds is what the parameter carries.
            .AddWithValue(FieldNameToParamName("PropRealCash"), IIf(Subst.PropRealCash = "", System.DBNull.Value, Subst.PropRealCash))
            .AddWithValue(FieldNameToParamName("PropPersCash"), IIf(Subst.PropPersCash = "", System.DBNull.Value, Subst.PropPersCash))
            .AddWithValue(FieldNameToParamName("PropReal"), IIf(Subst.PropReal = "", System.DBNull.Value, Subst.PropReal))
            .AddWithValue(FieldNameToParamName("PropPers"), IIf(Subst.PropPers = "", System.DBNull.Value, Subst.PropPers))
            .AddWithValue(FieldNameToParamName("TaxGen"), IIf(Subst.TaxGen = "", System.DBNull.Value, Subst.TaxGen))
            .AddWithValue(FieldNameToParamName("TaxHigh"), IIf(Subst.TaxHigh = "", System.DBNull.Value, Subst.TaxHigh))
            .AddWithValue(FieldNameToParamName("TaxElec"), IIf(Subst.TaxElec = "", System.DBNull.Value, Subst.TaxElec))
            .AddWithValue(FieldNameToParamName("TaxOther1"), IIf(Subst.TaxOther1 = "", System.DBNull.Value, Subst.TaxOther1))
            .AddWithValue(FieldNameToParamName("TaxOther2"), IIf(Subst.TaxOther2 = "", System.DBNull.Value, Subst.TaxOther2))
            .AddWithValue(FieldNameToParamName("TaxOther3"), IIf(Subst.TaxOther3 = "", System.DBNull.Value, Subst.TaxOther3))
            .AddWithValue(FieldNameToParamName("TaxTotal"), IIf(Subst.TaxTotal = "", System.DBNull.Value, Subst.TaxTotal))
            ' TownlandID, and ImmedLessorsID below, are the only numeric fields in this later
            ' block, so they are the only ones tested against 0.
            .AddWithValue(FieldNameToParamName("TownlandID"), IIf(Subst.TownlandID = 0, System.DBNull.Value, Subst.TownlandID))
            .AddWithValue(FieldNameToParamName("MapNo"), IIf(Subst.MapNo = "", System.DBNull.Value, Subst.MapNo))
            .AddWithValue(FieldNameToParamName("MapRef"), IIf(Subst.MapRef = "", System.DBNull.Value, Subst.MapRef))
            .AddWithValue(FieldNameToParamName("ImmedLessorsID"), IIf(Subst.ImmedLessorsID = 0, System.DBNull.Value, Subst.ImmedLessorsID))
            .AddWithValue(FieldNameToParamName("ContA"), IIf(Subst.ContA = "", System.DBNull.Value, Subst.ContA))
            .AddWithValue(FieldNameToParamName("ContR"), IIf(Subst.ContR = "", System.DBNull.Value, Subst.ContR))
            .AddWithValue(FieldNameToParamName("ContP"), IIf(Subst.ContP = "", System.DBNull.Value, Subst.ContP))
            .AddWithValue(FieldNameToParamName("LandJ"), IIf(Subst.LandJ = "", System.DBNull.Value, Subst.LandJ))
            .AddWithValue(FieldNameToParamName("LandS"), IIf(Subst.LandS = "", System.DBNull.Value, Subst.LandS))
            .AddWithValue(FieldNameToParamName("LandD"), IIf(Subst.LandD = "", System.DBNull.Value, Subst.LandD))
            .AddWithValue(FieldNameToParamName("BuildJ"), IIf(Subst.BuildJ = "", System.DBNull.Value, Subst.BuildJ))
            .AddWithValue(FieldNameToParamName("BuildS"), IIf(Subst.BuildS = "", System.DBNull.Value, Subst.BuildS))
            .AddWithValue(FieldNameToParamName("BuildD"), IIf(Subst.BuildD = "", System.DBNull.Value, Subst.BuildD))
            .AddWithValue(FieldNameToParamName("RailJ"), IIf(Subst.RailJ = "", System.DBNull.Value, Subst.RailJ))
            .AddWithValue(FieldNameToParamName("RailS"), IIf(Subst.RailS = "", System.DBNull.Value, Subst.RailS))
            .AddWithValue(FieldNameToParamName("RailD"), IIf(Subst.RailD = "", System.DBNull.Value, Subst.RailD))
            .AddWithValue(FieldNameToParamName("TotalJ"), IIf(Subst.TotalJ = "", System.DBNull.Value, Subst.TotalJ))
            .AddWithValue(FieldNameToParamName("TotalS"), IIf(Subst.TotalS = "", System.DBNull.Value, Subst.TotalS))
            .AddWithValue(FieldNameToParamName("TotalD"), IIf(Subst.TotalD = "", System.DBNull.Value, Subst.TotalD))
            .AddWithValue(FieldNameToParamName("TitheAcreS"), IIf(Subst.TitheAcreS = "", System.DBNull.Value, Subst.TitheAcreS))
            .AddWithValue(FieldNameToParamName("TitheAcreD"), IIf(Subst.TitheAcreD = "", System.DBNull.Value, Subst.TitheAcreD))
            .AddWithValue(FieldNameToParamName("TitheAnnJ"), IIf(Subst.TitheAnnJ = "", System.DBNull.Value, Subst.TitheAnnJ))
            .AddWithValue(FieldNameToParamName("TitheAnnS"), IIf(Subst.TitheAnnS = "", System.DBNull.Value, Subst.TitheAnnS))
            .AddWithValue(FieldNameToParamName("TitheAnnD"), IIf(Subst.TitheAnnD = "", System.DBNull.Value, Subst.TitheAnnD))
            ' Extra1 to Extra5 close the data block. A new field's call must go at the position
            ' the command text expects, before UpdateDate, for both insert and update.
            .AddWithValue(FieldNameToParamName("Extra1"), IIf(Subst.Extra1 = "", System.DBNull.Value, Subst.Extra1))
            .AddWithValue(FieldNameToParamName("Extra2"), IIf(Subst.Extra2 = "", System.DBNull.Value, Subst.Extra2))
            .AddWithValue(FieldNameToParamName("Extra3"), IIf(Subst.Extra3 = "", System.DBNull.Value, Subst.Extra3))
            .AddWithValue(FieldNameToParamName("Extra4"), IIf(Subst.Extra4 = "", System.DBNull.Value, Subst.Extra4))
            .AddWithValue(FieldNameToParamName("Extra5"), IIf(Subst.Extra5 = "", System.DBNull.Value, Subst.Extra5))
            ' UpdateDate and UpdatedBy skip the null mapping and are passed exactly as held. An
            ' empty UpdatedBy is therefore sent as an empty string, not as null, and AddWithValue
            ' infers each parameter's type from its value.
            .AddWithValue(FieldNameToParamName("UpdateDate"), Subst.UpdateDate)
            .AddWithValue(FieldNameToParamName("UpdatedBy"), Subst.UpdatedBy)

            ' On update the ID is appended after every other value because it feeds the where
            ' clause. An ID of 0 becomes null here, and in standard SQL an equality test against
            ' null matches no rows.
            If Actiontype = enmActionTypes.atUpdate Then
                'where clause
                .AddWithValue(FieldNameToParamName("ID"), IIf(Subst.ID = 0, System.DBNull.Value, Subst.ID))
            End If

        End With

    End Sub


End Class
