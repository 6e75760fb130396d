' Copies the members of a FORCensusDetails record into the parameter collection of the shared
' data-access command, so that an insert or update statement can run with those values. Parameters
' are appended in a fixed order. The only difference between an add and an update is where the ID
' parameter goes: first for an add, last for an update. Most members pass a Nothing test that
' turns default values into DBNull, while a fixed subset sends 0 instead, and Read and Write use
' their own test.
Imports Fenvalix.Common
Imports System.Data.OleDb
Imports System.Data.SqlTypes

Partial Public Class CBLCensus

#Region "FOR Census"
    ''' <summary>
    ''' Only atAdd and atUpdate change the output; for any other action type the ID parameter is
    ''' left out and the remaining parameters are still appended. The method adds to the collection
    ''' without clearing it, so the caller must empty it first, or these values land after any left
    ''' from an earlier command.
    ''' </summary>
    Sub FORCensusDetailParametersFill(ByVal Actiontype As MCommon.enmActionTypes, ByVal FORCensus As FORCensusDetails)

        ' Every parameter goes onto the one command object held by MCommon.gclsDAFenvalix, so this
        ' method and the code that executes the command share that state. The order of the
        ' AddWithValue calls is the order of the collection, which decides the binding whenever
        ' the command matches parameters by position, as OleDb commands do with their ?
        ' placeholders.
        With MCommon.gclsDAFenvalix.mcomCommand.Parameters

            ' For an add the ID leads the list, ahead of PersonID; for an update it is appended at
            ' the very end of this block instead.
            If Actiontype = MCommon.enmActionTypes.atAdd Then .AddWithValue(MCommon.FieldNameToParamName("ID"), FORCensus.ID)
            ' PersonID and DocumentID are passed as they are, with no DBNull mapping, so a zero or
            ' empty value reaches the database unchanged.
            .AddWithValue(MCommon.FieldNameToParamName("PersonID"), FORCensus.PersonID)
            .AddWithValue(MCommon.FieldNameToParamName("DocumentID"), FORCensus.DocumentID)
            ' IIf evaluates both branches and returns Object, so the chosen value is boxed.
            ' Comparing with Nothing tests for the type's default: for a numeric member 0 counts
            ' as Nothing, so DocumentTypeID = 0 is sent as DBNull while DocumentTypeID = 5 is sent
            ' as 5.
            .AddWithValue(MCommon.FieldNameToParamName("DocumentTypeID"), IIf(FORCensus.DocumentTypeID = Nothing, DBNull.Value, FORCensus.DocumentTypeID))
            .AddWithValue(MCommon.FieldNameToParamName("Page"), IIf(FORCensus.Page = Nothing, DBNull.Value, FORCensus.Page))
            .AddWithValue(MCommon.FieldNameToParamName("Line"), IIf(FORCensus.Line = Nothing, DBNull.Value, FORCensus.Line))
            .AddWithValue(MCommon.FieldNameToParamName("Day"), IIf(FORCensus.Day = Nothing, DBNull.Value, FORCensus.Day))
            ' Month, unlike Day and Year, maps its default to 0 rather than DBNull, so an unset
            ' month is stored as 0 and this column never receives NULL from here.
            .AddWithValue(MCommon.FieldNameToParamName("Month"), IIf(FORCensus.Month = Nothing, 0, FORCensus.Month))
            .AddWithValue(MCommon.FieldNameToParamName("Year"), IIf(FORCensus.Year = Nothing, DBNull.Value, FORCensus.Year))
            ' StreetID follows the same 0-for-default rule, as do SurnameID, OccupationID, CityID,
            ' Nationality, ReligionID, MaidenNameID, ParishID and NationalityID further down; for
            ' these columns 0 is what an unset member becomes.
            .AddWithValue(MCommon.FieldNameToParamName("StreetID"), IIf(FORCensus.StreetID = Nothing, 0, FORCensus.StreetID))
            .AddWithValue(MCommon.FieldNameToParamName("DwellingNo"), IIf(FORCensus.DwellingNo = Nothing, DBNull.Value, FORCensus.DwellingNo))
            .AddWithValue(MCommon.FieldNameToParamName("FamilyNo"), IIf(FORCensus.FamilyNo = Nothing, DBNull.Value, FORCensus.FamilyNo))
            .AddWithValue(MCommon.FieldNameToParamName("SurnameID"), IIf(FORCensus.SurnameID = Nothing, 0, FORCensus.SurnameID))
            .AddWithValue(MCommon.FieldNameToParamName("GivenID"), IIf(FORCensus.GivenID = Nothing, DBNull.Value, FORCensus.GivenID))
            .AddWithValue(MCommon.FieldNameToParamName("Age"), IIf(FORCensus.Age = Nothing, DBNull.Value, FORCensus.Age))
            .AddWithValue(MCommon.FieldNameToParamName("MartialStatus"), IIf(FORCensus.MartialStatus = Nothing, DBNull.Value, FORCensus.MartialStatus))
            .AddWithValue(MCommon.FieldNameToParamName("OccupationID"), IIf(FORCensus.OccupationID = Nothing, 0, FORCensus.OccupationID))
            .AddWithValue(MCommon.FieldNameToParamName("CityID"), IIf(FORCensus.CityID = Nothing, 0, FORCensus.CityID))
            ' If Remarks is a String, both Nothing and "" compare equal to Nothing in Visual
            ' Basic, so a blank remark is stored as NULL rather than as an empty string.
            .AddWithValue(MCommon.FieldNameToParamName("Remarks"), IIf(FORCensus.Remarks = Nothing, DBNull.Value, FORCensus.Remarks))
            .AddWithValue(MCommon.FieldNameToParamName("Nationality"), IIf(FORCensus.Nationality = Nothing, 0, FORCensus.Nationality))
            .AddWithValue(MCommon.FieldNameToParamName("ReligionID"), IIf(FORCensus.ReligionID = Nothing, 0, FORCensus.ReligionID))
            .AddWithValue(MCommon.FieldNameToParamName("Disability"), IIf(FORCensus.Disability = Nothing, DBNull.Value, FORCensus.Disability))
            .AddWithValue(MCommon.FieldNameToParamName("BirthPlace"), IIf(FORCensus.BirthPlace = Nothing, DBNull.Value, FORCensus.BirthPlace))
            .AddWithValue(MCommon.FieldNameToParamName("Relationship"), IIf(FORCensus.Relationship = Nothing, DBNull.Value, FORCensus.Relationship))
            ' Both branches yield RelationID itself, so RelationID is sent as its own value, 0
            ' included, and never as DBNull.
            .AddWithValue(MCommon.FieldNameToParamName("RelationID"), IIf(FORCensus.RelationID = 0, 0, FORCensus.RelationID))
            .AddWithValue(MCommon.FieldNameToParamName("EmplType"), IIf(FORCensus.EmplType = Nothing, DBNull.Value, FORCensus.EmplType))
            ' UpdateDate and UpdatedBy are not tested against Nothing, so their values, defaults
            ' included, are sent directly.
            .AddWithValue(MCommon.FieldNameToParamName("UpdateDate"), FORCensus.UpdateDate)
            .AddWithValue(MCommon.FieldNameToParamName("UpdatedBy"), FORCensus.UpdatedBy)
            ' Names taken from PFL_FOR_CENSUS_ constants pass through FieldNameToParamName just
            ' like the string literals; the resulting parameter name depends on the constant's
            ' value, not on the member it carries.
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_COUNTRYTYPE), IIf(FORCensus.CountryType = Nothing, DBNull.Value, FORCensus.CountryType))
            .AddWithValue(MCommon.FieldNameToParamName("Sex"), IIf(FORCensus.Sex = Nothing, DBNull.Value, FORCensus.Sex))
            .AddWithValue(MCommon.FieldNameToParamName("RealEstate"), IIf(FORCensus.RealEstate = Nothing, DBNull.Value, FORCensus.RealEstate))
            ' If DateBirth is a Date, its Nothing value is the default date, so an unset birth
            ' date becomes DBNull instead of being stored as that earliest date.
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_BIRTHDATE), IIf(FORCensus.DateBirth = Nothing, DBNull.Value, FORCensus.DateBirth))
            .AddWithValue(MCommon.FieldNameToParamName("Relation"), IIf(FORCensus.Relation = Nothing, DBNull.Value, FORCensus.Relation))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_MARRIAGE), IIf(FORCensus.Marriage = Nothing, DBNull.Value, FORCensus.Marriage))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_IRISHLANGUAGE), IIf(FORCensus.IrishLanguage = Nothing, DBNull.Value, FORCensus.IrishLanguage))
            .AddWithValue(MCommon.FieldNameToParamName("Infirmities"), IIf(FORCensus.Infirmities = Nothing, DBNull.Value, FORCensus.Infirmities))
            .AddWithValue(MCommon.FieldNameToParamName("YearsMarried"), IIf(FORCensus.YearsMarried = Nothing, DBNull.Value, FORCensus.YearsMarried))
            .AddWithValue(MCommon.FieldNameToParamName("ChildrenBorn"), IIf(FORCensus.ChildrenBorn = Nothing, DBNull.Value, FORCensus.ChildrenBorn))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_CHILDRENLIVING), IIf(FORCensus.ChildrenLiving = Nothing, DBNull.Value, FORCensus.ChildrenLiving))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_HOUSENUMBER), IIf(FORCensus.HouseNumber = Nothing, DBNull.Value, FORCensus.HouseNumber))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_HORSE), IIf(FORCensus.Horse = Nothing, DBNull.Value, FORCensus.Horse))
            .AddWithValue(MCommon.FieldNameToParamName("Cattle"), IIf(FORCensus.Cattle = Nothing, DBNull.Value, FORCensus.Cattle))
            .AddWithValue(MCommon.FieldNameToParamName("Sheep"), IIf(FORCensus.Sheep = Nothing, DBNull.Value, FORCensus.Sheep))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_PIG), IIf(FORCensus.Pig = Nothing, DBNull.Value, FORCensus.Pig))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_OATS), IIf(FORCensus.Oats = Nothing, DBNull.Value, FORCensus.Oats))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_POTATOES), IIf(FORCensus.Potatoes = Nothing, DBNull.Value, FORCensus.Potatoes))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_LIVINGSTATUS), IIf(FORCensus.LivingStatus = Nothing, DBNull.Value, FORCensus.LivingStatus))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_RESIDENCE), IIf(FORCensus.Residence = Nothing, DBNull.Value, FORCensus.Residence))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_RYE), IIf(FORCensus.Rye = Nothing, DBNull.Value, FORCensus.Rye))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_BARLEY), IIf(FORCensus.Barley = Nothing, DBNull.Value, FORCensus.Barley))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_OUTBUILDING), IIf(FORCensus.Outbuilding = Nothing, DBNull.Value, FORCensus.Outbuilding))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_OUTBUILDINGS), IIf(FORCensus.Outbuildings = Nothing, DBNull.Value, FORCensus.Outbuildings))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_TYPE), IIf(FORCensus.Type = Nothing, DBNull.Value, FORCensus.Type))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_PERSONSNUMBER), IIf(FORCensus.PersonsNumber = Nothing, DBNull.Value, FORCensus.PersonsNumber))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_PERSONSPRESENT), IIf(FORCensus.PersonsPresent = Nothing, DBNull.Value, FORCensus.PersonsPresent))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_PERSONSRESIDING), IIf(FORCensus.PersonsResiding = Nothing, DBNull.Value, FORCensus.PersonsResiding))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_POULTRY), IIf(FORCensus.Poultry = Nothing, DBNull.Value, FORCensus.Poultry))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_BEEHIVE), IIf(FORCensus.Beehive = Nothing, DBNull.Value, FORCensus.Beehive))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_KITCHENGARDEN), IIf(FORCensus.KitchenGarden = Nothing, DBNull.Value, FORCensus.KitchenGarden))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_ORCHARD), IIf(FORCensus.Orchard = Nothing, DBNull.Value, FORCensus.Orchard))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_CITIZENSHIP), IIf(FORCensus.Citizenship = Nothing, DBNull.Value, FORCensus.Citizenship))
            ' Read does not use the default test: the check is for 1, so Read = 1 becomes DBNull
            ' while Read = 0 is sent as 0 and Read = 2 as 2. Write on the next line follows the
            ' same rule.
            .AddWithValue(MCommon.FieldNameToParamName("Read"), IIf(FORCensus.Read = 1, DBNull.Value, FORCensus.Read))
            .AddWithValue(MCommon.FieldNameToParamName("Write"), IIf(FORCensus.Write = 1, DBNull.Value, FORCensus.Write))
            .AddWithValue(MCommon.FieldNameToParamName(PFL_FOR_CENSUS_MAIDEN_NAME_ID), IIf(FORCensus.MaidenNameID = Nothing, 0, FORCensus.MaidenNameID))
            .AddWithValue(MCommon.FieldNameToParamName("ParishID"), IIf(FORCensus.ParishID = Nothing, 0, FORCensus.ParishID))
            ' From here on the names are written directly with the @ prefix instead of going
            ' through FieldNameToParamName, so they stay fixed whatever format that conversion
            ' produces.
            .AddWithValue("@NationalityID", IIf(FORCensus.NationalityID = Nothing, 0, FORCensus.NationalityID))
            .AddWithValue("@HouseInhabited", IIf(FORCensus.HouseInhabited = Nothing, DBNull.Value, FORCensus.HouseInhabited))
            .AddWithValue("@PlaceName", IIf(FORCensus.PlaceName = Nothing, DBNull.Value, FORCensus.PlaceName))
            .AddWithValue("@Matrikul", IIf(FORCensus.Matrikul = Nothing, DBNull.Value, FORCensus.Matrikul))
            .AddWithValue("@MentallyIll", IIf(FORCensus.MentallyIll = Nothing, DBNull.Value, FORCensus.MentallyIll))
            .AddWithValue("@TotalPeople", IIf(FORCensus.TotalPeople = Nothing, DBNull.Value, FORCensus.TotalPeople))
            .AddWithValue("@Goats", IIf(FORCensus.Goats = Nothing, DBNull.Value, FORCensus.Goats))
            .AddWithValue("@Reindeer", IIf(FORCensus.Reindeer = Nothing, DBNull.Value, FORCensus.Reindeer))
            .AddWithValue("@Wheat", IIf(FORCensus.Wheat = Nothing, DBNull.Value, FORCensus.Wheat))
            .AddWithValue("@Mixture", IIf(FORCensus.Mixture = Nothing, DBNull.Value, FORCensus.Mixture))
            .AddWithValue("@Peas", IIf(FORCensus.Peas = Nothing, DBNull.Value, FORCensus.Peas))
            .AddWithValue("@Floor", IIf(FORCensus.Floor = Nothing, DBNull.Value, FORCensus.Floor))
            .AddWithValue("@BeforeAge", IIf(FORCensus.BeforeAge = Nothing, DBNull.Value, FORCensus.BeforeAge))
            .AddWithValue("@OwnerName", IIf(FORCensus.OwnerName = Nothing, DBNull.Value, FORCensus.OwnerName))
            .AddWithValue("@Foals", IIf(FORCensus.Foals = Nothing, DBNull.Value, FORCensus.Foals))
            .AddWithValue("@Oxes", IIf(FORCensus.Oxes = Nothing, DBNull.Value, FORCensus.Oxes))
            .AddWithValue("@Cows", IIf(FORCensus.Cows = Nothing, DBNull.Value, FORCensus.Cows))
            .AddWithValue("@Calves", IIf(FORCensus.Calves = Nothing, DBNull.Value, FORCensus.Calves))
            .AddWithValue("@OatsAnimal", IIf(FORCensus.OatsAnimal = Nothing, DBNull.Value, FORCensus.OatsAnimal))
            .AddWithValue("@Vetch", IIf(FORCensus.Vetch = Nothing, DBNull.Value, FORCensus.Vetch))
            .AddWithValue("@Grass", IIf(FORCensus.Grass = Nothing, DBNull.Value, FORCensus.Grass))
            .AddWithValue("@Roots", IIf(FORCensus.Roots = Nothing, DBNull.Value, FORCensus.Roots))
            ' AbsentResidence is the last data parameter; a new parameter must go before the
            ' update-only ID so that the ID stays last.
            .AddWithValue("@AbsentResidence", IIf(FORCensus.AbsentResidence = Nothing, DBNull.Value, FORCensus.AbsentResidence))
            ' For an update the ID goes last, matching an update statement whose final placeholder
            ' is the ID; with positional binding, moving this line would send the ID into a data
            ' column and shift a data value into the ID's place.
            If Actiontype = MCommon.enmActionTypes.atUpdate Then .AddWithValue(MCommon.FieldNameToParamName("ID"), FORCensus.ID)
        End With
    End Sub

#End Region
End Class
