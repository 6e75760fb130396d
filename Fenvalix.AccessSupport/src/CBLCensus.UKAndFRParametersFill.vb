' Loads census detail values from a UK or FR detail object into the parameter collection of the
' shared command held by gclsDAFenvalix, ready for an add or an update. Each method appends one
' parameter per column, with a name built by FieldNameToParamName from a field name or a PFL_
' constant. Most empty text and count values are turned into DBNull, and several empty ID values
' into 0. Flags, update dates and user fields are passed as they stand. The action type only
' decides where the ID parameter sits: first when adding, last when updating.
Imports System.Data.OleDb
Imports System.Windows.Forms

Partial Public Class CBLCensus


    '' Fill the Command parameters with passed values
    Public Sub UKCensusDetailParametersFill(ByVal Actiontype As enmActionTypes, ByVal UKCensusDetail As UKCensusDetails)
        ' Every call appends to mcomCommand.Parameters without clearing it, so any parameters
        ' already there stay ahead of these. OleDb binds parameters by position, not by name, so
        ' the order of these calls is what matches each value to its placeholder in the command
        ' text. Moving any line shifts every value after it.
        With gclsDAFenvalix.mcomCommand.Parameters
            ' On an add the ID is the first value supplied. For an action type other than atAdd or
            ' atUpdate, no ID parameter is added at all.
            If Actiontype = enmActionTypes.atAdd Then
                .AddWithValue(FieldNameToParamName("ID"), UKCensusDetail.ID)
            End If
            .AddWithValue(FieldNameToParamName("PersonID"), UKCensusDetail.PersonID)
            .AddWithValue(FieldNameToParamName("DocumentID"), UKCensusDetail.DocumentID)
            ' IIf returns an Object and evaluates both of its branches. A zero DocumentTypeID is
            ' sent as 0, so this column gets a number and never DBNull.
            .AddWithValue(FieldNameToParamName("DocumentTypeID"), IIf(UKCensusDetail.DocumentTypeID = 0, 0, UKCensusDetail.DocumentTypeID))
            ' Comparing with Nothing tests against the default of the property's type. For a
            ' String, both Nothing and "" become DBNull. For a numeric property, 0 becomes DBNull,
            ' so a Page of 0 is stored as NULL rather than 0.
            .AddWithValue(FieldNameToParamName("Page"), IIf(UKCensusDetail.Page = Nothing, System.DBNull.Value, UKCensusDetail.Page))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_ORDER), IIf(UKCensusDetail.Order = Nothing, System.DBNull.Value, UKCensusDetail.Order))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_LOCATIONID), IIf(UKCensusDetail.LocationID = 0, 0, UKCensusDetail.LocationID))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_HOUSEINH), IIf(UKCensusDetail.HouseInh = Nothing, System.DBNull.Value, UKCensusDetail.HouseInh))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_HOUSEUNINH), IIf(UKCensusDetail.HouseUnInh = Nothing, System.DBNull.Value, UKCensusDetail.HouseUnInh))
            ' A SurnameID equal to vbNullString is sent as 0 rather than DBNull, so a missing
            ' surname still gives the column a number.
            .AddWithValue(FieldNameToParamName("SurnameID"), IIf(UKCensusDetail.SurnameID = vbNullString, 0, UKCensusDetail.SurnameID))
            .AddWithValue(FieldNameToParamName("GivenID"), IIf(UKCensusDetail.GivenID = 0, 0, UKCensusDetail.GivenID))
            .AddWithValue(FieldNameToParamName("Age"), IIf(UKCensusDetail.Age = Nothing, System.DBNull.Value, UKCensusDetail.Age))
            .AddWithValue(FieldNameToParamName("Sex"), IIf(UKCensusDetail.Sex = Nothing, System.DBNull.Value, UKCensusDetail.Sex))
            .AddWithValue(FieldNameToParamName("OccupationID"), IIf(UKCensusDetail.OccupationID = 0, 0, UKCensusDetail.OccupationID))
            ' Passed straight through with no IIf, so a False or zero value is stored as that
            ' value and never as NULL. The same holds for Blind, Employer, Employee, AtHome and
            ' NeitherChk.
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_BORNINSAMECOUNTRY), UKCensusDetail.BornInSameCountry)
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_BORNPLACE), IIf(UKCensusDetail.BornPlace = Nothing, System.DBNull.Value, UKCensusDetail.BornPlace))
            .AddWithValue(FieldNameToParamName("Remarks"), IIf(UKCensusDetail.Remarks = Nothing, System.DBNull.Value, UKCensusDetail.Remarks))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_SHEDULENO), IIf(UKCensusDetail.SheduleNo = Nothing, System.DBNull.Value, UKCensusDetail.SheduleNo))
            .AddWithValue(FieldNameToParamName("Relation"), IIf(UKCensusDetail.Relation = Nothing, System.DBNull.Value, UKCensusDetail.Relation))
            .AddWithValue(FieldNameToParamName("RelationID"), IIf(UKCensusDetail.RelationID = 0, 0, UKCensusDetail.RelationID))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_CONDITION), IIf(UKCensusDetail.Condition = Nothing, System.DBNull.Value, UKCensusDetail.Condition))
            .AddWithValue(FieldNameToParamName("Blind"), UKCensusDetail.Blind)
            .AddWithValue(FieldNameToParamName("Status"), IIf(UKCensusDetail.Status = Nothing, System.DBNull.Value, UKCensusDetail.Status))
            ' A LineNo of 0 is kept as 0 rather than turned into NULL, unlike Page and Age above.
            .AddWithValue(FieldNameToParamName("LineNo"), IIf(UKCensusDetail.LineNo = 0, 0, UKCensusDetail.LineNo))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_BEINGBUILT), IIf(UKCensusDetail.BeingBuilt = Nothing, System.DBNull.Value, UKCensusDetail.BeingBuilt))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_EMPLOYER), UKCensusDetail.Employer)
            .AddWithValue(FieldNameToParamName("Employee"), UKCensusDetail.Employee)
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_ATHOME), UKCensusDetail.AtHome)
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_NEITHERCHK), UKCensusDetail.NeitherChk)
            .AddWithValue(FieldNameToParamName("Rooms"), IIf(UKCensusDetail.Rooms = Nothing, System.DBNull.Value, UKCensusDetail.Rooms))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_UNOCC), IIf(UKCensusDetail.UnOcc = Nothing, System.DBNull.Value, UKCensusDetail.UnOcc))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_UNNOTOCC), IIf(UKCensusDetail.UnNotOcc = Nothing, System.DBNull.Value, UKCensusDetail.UnNotOcc))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_EMPLOYERTXT), IIf(UKCensusDetail.EmployerTxt = Nothing, System.DBNull.Value, UKCensusDetail.EmployerTxt))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_ATHOMETXT), IIf(UKCensusDetail.AtHomeTxt = Nothing, System.DBNull.Value, UKCensusDetail.AtHomeTxt))
            .AddWithValue(FieldNameToParamName("YearsMarried"), IIf(UKCensusDetail.YearsMarried = Nothing, System.DBNull.Value, UKCensusDetail.YearsMarried))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_TOTALCHILDBORN), IIf(UKCensusDetail.TotalChildBorn = Nothing, System.DBNull.Value, UKCensusDetail.TotalChildBorn))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_TOTALSTILLALIVE), IIf(UKCensusDetail.TotalStillAlive = Nothing, System.DBNull.Value, UKCensusDetail.TotalStillAlive))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_TOTALDIED), IIf(UKCensusDetail.TotalDied = Nothing, System.DBNull.Value, UKCensusDetail.TotalDied))
            .AddWithValue(FieldNameToParamName("Industry"), IIf(UKCensusDetail.Industry = Nothing, System.DBNull.Value, UKCensusDetail.Industry))
            .AddWithValue(FieldNameToParamName("Nationality"), IIf(UKCensusDetail.Nationality = Nothing, System.DBNull.Value, UKCensusDetail.Nationality))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_NUMMALES), IIf(UKCensusDetail.NumMales = Nothing, System.DBNull.Value, UKCensusDetail.NumMales))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_NUMFEMALES), IIf(UKCensusDetail.NumFemales = Nothing, System.DBNull.Value, UKCensusDetail.NumFemales))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_TOTALPERSONS), IIf(UKCensusDetail.TotalPersons = Nothing, System.DBNull.Value, UKCensusDetail.TotalPersons))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_POSTALADDRESS), IIf(UKCensusDetail.PostalAddress = Nothing, System.DBNull.Value, UKCensusDetail.PostalAddress))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_SIGNATURE), IIf(UKCensusDetail.Signature = Nothing, System.DBNull.Value, UKCensusDetail.Signature))
            .AddWithValue(FieldNameToParamName("Language"), IIf(UKCensusDetail.Language = Nothing, System.DBNull.Value, UKCensusDetail.Language))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_AGEM), IIf(UKCensusDetail.AgeM = Nothing, System.DBNull.Value, UKCensusDetail.AgeM))
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_AGEF), IIf(UKCensusDetail.AgeF = Nothing, System.DBNull.Value, UKCensusDetail.AgeF))
            ' UpdateDate and UpdatedBy go in unchanged with no NULL mapping, so whatever the
            ' detail object holds is written, including an unset default.
            .AddWithValue(FieldNameToParamName("UpdateDate"), UKCensusDetail.UpdateDate)
            .AddWithValue(FieldNameToParamName("UpdatedBy"), UKCensusDetail.UpdatedBy)
            .AddWithValue(FieldNameToParamName(PFL_UK_CENSUS_FOLIO), IIf(UKCensusDetail.Folio = Nothing, System.DBNull.Value, UKCensusDetail.Folio))

            ' On an update the ID comes after all other values, the reverse of the add case. The
            ' same run of column parameters therefore serves both actions, with only the ID moved.
            If Actiontype = enmActionTypes.atUpdate Then
                .AddWithValue(FieldNameToParamName("ID"), UKCensusDetail.ID)
            End If
        End With
    End Sub

    '' Fill the Command parameters with passed values
    Public Sub FRCensusDetailParametersFill(ByVal Actiontype As enmActionTypes, ByVal FRCensus As FRCensusDetails)
        ' Works like the UK method: values are appended in a fixed order to the shared command's
        ' Parameters, and OleDb binds them by position. This order must therefore match the
        ' placeholders of the command text used with it.
        With gclsDAFenvalix.mcomCommand.Parameters
            If Actiontype = enmActionTypes.atAdd Then
                .AddWithValue(FieldNameToParamName("ID"), FRCensus.ID)
            End If
            .AddWithValue(FieldNameToParamName("PersonID"), FRCensus.PersonID)
            .AddWithValue(FieldNameToParamName("DocumentID"), FRCensus.DocumentID)
            ' Unlike the UK method, an empty DocumentTypeID here becomes DBNull instead of 0.
            .AddWithValue(FieldNameToParamName("DocumentTypeID"), IIf(FRCensus.DocumentTypeID = vbNullString, System.DBNull.Value, FRCensus.DocumentTypeID))
            .AddWithValue(FieldNameToParamName("Page"), IIf(FRCensus.Page = Nothing, System.DBNull.Value, FRCensus.Page))
            .AddWithValue(FieldNameToParamName("Line"), IIf(FRCensus.Line = Nothing, System.DBNull.Value, FRCensus.Line))
            .AddWithValue(FieldNameToParamName("Day"), IIf(FRCensus.Day = Nothing, System.DBNull.Value, FRCensus.Day))
            ' An empty Month is sent as 0, while a Day or Year equal to its type's default becomes
            ' DBNull. A record can therefore carry a NULL day together with a zero month.
            .AddWithValue(FieldNameToParamName("Month"), IIf(FRCensus.Month = vbNullString, 0, FRCensus.Month))
            .AddWithValue(FieldNameToParamName("Year"), IIf(FRCensus.Year = Nothing, System.DBNull.Value, FRCensus.Year))
            ' StreetID, SurnameID, OccupationID and CityID map an empty value to 0, while GivenID
            ' maps it to DBNull. A missing given name is therefore stored differently from a
            ' missing surname.
            .AddWithValue(FieldNameToParamName("StreetID"), IIf(FRCensus.StreetID = vbNullString, 0, FRCensus.StreetID))
            .AddWithValue(FieldNameToParamName("DwellingNo"), IIf(FRCensus.DwellingNo = Nothing, System.DBNull.Value, FRCensus.DwellingNo))
            .AddWithValue(FieldNameToParamName("FamilyNo"), IIf(FRCensus.FamilyNo = Nothing, System.DBNull.Value, FRCensus.FamilyNo))
            .AddWithValue(FieldNameToParamName("SurnameID"), IIf(FRCensus.SurnameID = vbNullString, 0, FRCensus.SurnameID))
            .AddWithValue(FieldNameToParamName("GivenID"), IIf(FRCensus.GivenID = vbNullString, System.DBNull.Value, FRCensus.GivenID))
            .AddWithValue(FieldNameToParamName("Age"), IIf(FRCensus.Age = Nothing, System.DBNull.Value, FRCensus.Age))
            .AddWithValue(FieldNameToParamName("MartialStatus"), IIf(FRCensus.MartialStatus = Nothing, System.DBNull.Value, FRCensus.MartialStatus))
            .AddWithValue(FieldNameToParamName("OccupationID"), IIf(FRCensus.OccupationID = vbNullString, 0, FRCensus.OccupationID))
            .AddWithValue(FieldNameToParamName("CityID"), IIf(FRCensus.CityID = vbNullString, 0, FRCensus.CityID))
            .AddWithValue(FieldNameToParamName("Remarks"), IIf(FRCensus.Remarks = Nothing, System.DBNull.Value, FRCensus.Remarks))
            ' An empty Nationality is sent as 0, whereas the UK method sends an empty Nationality
            ' as DBNull.
            .AddWithValue(FieldNameToParamName("Nationality"), IIf(FRCensus.Nationality = vbNullString, 0, FRCensus.Nationality))
            .AddWithValue(FieldNameToParamName("ReligionID"), IIf(FRCensus.ReligionID = vbNullString, 0, FRCensus.ReligionID))
            .AddWithValue(FieldNameToParamName("Disability"), IIf(FRCensus.Disability = Nothing, System.DBNull.Value, FRCensus.Disability))
            .AddWithValue(FieldNameToParamName("BirthPlace"), IIf(FRCensus.BirthPlace = Nothing, System.DBNull.Value, FRCensus.BirthPlace))
            .AddWithValue(FieldNameToParamName("Relationship"), IIf(FRCensus.Relationship = Nothing, System.DBNull.Value, FRCensus.Relationship))
            ' A RelationID of 0 is kept as 0 rather than turned into NULL.
            .AddWithValue(FieldNameToParamName("RelationID"), IIf(FRCensus.RelationID = 0, 0, FRCensus.RelationID))
            .AddWithValue(FieldNameToParamName("EmplType"), IIf(FRCensus.EmplType = Nothing, System.DBNull.Value, FRCensus.EmplType))
            .AddWithValue(FieldNameToParamName("UpdateDate"), FRCensus.UpdateDate)
            .AddWithValue(FieldNameToParamName("UpdatedBy"), FRCensus.UpdatedBy)

            ' Sex is added after UpdatedBy rather than next to Age as in the UK method. Because
            ' binding is positional, its placeholder must also come after UpdatedBy in the command
            ' text.
            .AddWithValue(FieldNameToParamName("Sex"), IIf(FRCensus.Sex = Nothing, System.DBNull.Value, FRCensus.Sex))

            ' As in the UK method, an update sends the ID last and an add sends it first.
            If Actiontype = enmActionTypes.atUpdate Then
                .AddWithValue(FieldNameToParamName("ID"), FRCensus.ID)
            End If
        End With
    End Sub

End Class
