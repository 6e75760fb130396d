' Copies every field of an ALLCensusDetails record into the parameter collection of the shared
' command held by gclsDAFenvalix, so that the command can insert or update one census row. The
' single method appends one parameter per column in a fixed order. Empty or default values become
' DBNull.Value, except for a handful of ID-style columns that fall back to 0 instead. The action
' type only decides where the ID parameter sits: first when adding, last when updating, and absent
' for any other action. The method appends to a collection it neither owns nor clears, so the
' caller must prepare the command and its parameter list before calling it, and must execute the
' command afterwards.
Imports System.Data.OleDb
Imports Fenvalix.Common
Imports Fenvalix.Common.MCommon


Partial Public Class CBLCensus

#Region "ALL Census Details"
    ''' <summary>
    ''' With an OleDb command, parameters bind to "?" placeholders by the order they were added, not
    ''' by name. The sequence of AddWithValue calls below is therefore the contract with the command
    ''' text, and inserting, removing or reordering one call shifts every later value into the wrong
    ''' column.
    ''' </summary>
    Public Sub ALLCensusDetailParametersFill(ByVal Actiontype As enmActionTypes, ByVal ALLCensus As ALLCensusDetails)
        ' Every call in this block appends to the same shared collection and nothing here clears
        ' it, so parameters left from an earlier use of the command would stay ahead of these and
        ' push every position along by one.
        With gclsDAFenvalix.mcomCommand.Parameters

            ' For an add, ID is the very first value, so the insert's placeholder list must start
            ' with ID. The ID comes from the record as given and is not generated here.
            If Actiontype = enmActionTypes.atAdd Then
                .AddWithValue(FieldNameToParamName("ID"), ALLCensus.ID)
            End If
            ' PersonID and DocumentID have no empty-value check, so whatever the record holds, set
            ' or not, is sent unchanged instead of being turned into DBNull.
            .AddWithValue(FieldNameToParamName("PersonID"), ALLCensus.PersonID)
            .AddWithValue(FieldNameToParamName("DocumentID"), ALLCensus.DocumentID)

            ' IIf evaluates both branches and returns Object. The test X = Nothing is true for a
            ' value type's default (0 for a number) and, under VB string comparison, for both a
            ' null string and "". Example: a DocumentTypeID of 0 is sent as DBNull.Value, while 7
            ' is sent as 7.
            .AddWithValue(FieldNameToParamName("DocumentTypeID"), IIf(ALLCensus.DocumentTypeID = Nothing, DBNull.Value, ALLCensus.DocumentTypeID))

            ' The same rule covers Page, Line and Day, so a genuine value of 0 cannot be stored. A
            ' Line of 0 reaches the column as null, exactly like a Line that was never filled in.
            .AddWithValue(FieldNameToParamName("Page"), IIf(ALLCensus.Page = Nothing, DBNull.Value, ALLCensus.Page))
            .AddWithValue(FieldNameToParamName("Line"), IIf(ALLCensus.Line = Nothing, DBNull.Value, ALLCensus.Line))
            .AddWithValue(FieldNameToParamName("Day"), IIf(ALLCensus.Day = Nothing, DBNull.Value, ALLCensus.Day))

            ' Month breaks the pattern: an empty or default Month becomes the integer 0 rather
            ' than DBNull. If Month is numeric, both branches give the same result, since its
            ' default already is 0. The mapping only changes anything when an empty string or
            ' Nothing has to become 0.
            .AddWithValue(FieldNameToParamName("Month"), IIf(ALLCensus.Month = Nothing, 0, ALLCensus.Month))
            .AddWithValue(FieldNameToParamName("Year"), IIf(ALLCensus.Year = Nothing, DBNull.Value, ALLCensus.Year))

            ' StreetID, SurnameID, OccupationID, CityID, Nationality, ReligionID, RelationID,
            ' BirthMonth and Month above use this 0 fallback, while every other checked field uses
            ' DBNull. Moving a field from one group to the other changes what its column receives
            ' when the value is unset.
            .AddWithValue(FieldNameToParamName("StreetID"), IIf(ALLCensus.StreetID = Nothing, 0, ALLCensus.StreetID))
            .AddWithValue(FieldNameToParamName("DwellingNo"), IIf(ALLCensus.DwellingNo = Nothing, DBNull.Value, ALLCensus.DwellingNo))
            .AddWithValue(FieldNameToParamName("FamilyNo"), IIf(ALLCensus.FamilyNo = Nothing, DBNull.Value, ALLCensus.FamilyNo))

            .AddWithValue(FieldNameToParamName("SurnameID"), IIf(ALLCensus.SurnameID = Nothing, 0, ALLCensus.SurnameID))
            ' GivenID falls back to DBNull, unlike SurnameID on the line above, so a record with
            ' neither set sends null here but 0 for the surname.
            .AddWithValue(FieldNameToParamName("GivenID"), IIf(ALLCensus.GivenID = Nothing, DBNull.Value, ALLCensus.GivenID))
            .AddWithValue(FieldNameToParamName("Age"), IIf(ALLCensus.Age = Nothing, DBNull.Value, ALLCensus.Age))
            .AddWithValue(FieldNameToParamName("MartialStatus"), IIf(ALLCensus.MartialStatus = Nothing, DBNull.Value, ALLCensus.MartialStatus))
            .AddWithValue(FieldNameToParamName("OccupationID"), IIf(ALLCensus.OccupationID = Nothing, 0, ALLCensus.OccupationID))
            .AddWithValue(FieldNameToParamName("CityID"), IIf(ALLCensus.CityID = Nothing, 0, ALLCensus.CityID))
            ' Because "" compares equal to Nothing, an empty Remarks string is stored as null,
            ' never as an empty string. The same holds for the other text-like fields that use the
            ' DBNull fallback.
            .AddWithValue(FieldNameToParamName("Remarks"), IIf(ALLCensus.Remarks = Nothing, DBNull.Value, ALLCensus.Remarks))
            .AddWithValue(FieldNameToParamName("Nationality"), IIf(ALLCensus.Nationality = Nothing, 0, ALLCensus.Nationality))
            .AddWithValue(FieldNameToParamName("ReligionID"), IIf(ALLCensus.ReligionID = Nothing, 0, ALLCensus.ReligionID))
            ' If a field here is Boolean, False equals Nothing, so False would be sent as DBNull
            ' rather than as false. Only True would reach the column as a value.
            .AddWithValue(FieldNameToParamName("Disability"), IIf(ALLCensus.Disability = Nothing, DBNull.Value, ALLCensus.Disability))
            .AddWithValue(FieldNameToParamName("BirthPlace"), IIf(ALLCensus.BirthPlace = Nothing, DBNull.Value, ALLCensus.BirthPlace))
            .AddWithValue(FieldNameToParamName("Relationship"), IIf(ALLCensus.Relationship = Nothing, DBNull.Value, ALLCensus.Relationship))
            .AddWithValue(FieldNameToParamName("RelationID"), IIf(ALLCensus.RelationID = Nothing, 0, ALLCensus.RelationID))
            .AddWithValue(FieldNameToParamName("EmplType"), IIf(ALLCensus.EmplType = Nothing, DBNull.Value, ALLCensus.EmplType))
            ' UpdateDate and UpdatedBy go through unchanged with no fallback, so these two always
            ' carry exactly what the caller put in the record, including a default date if none
            ' was set.
            .AddWithValue(FieldNameToParamName("UpdateDate"), ALLCensus.UpdateDate)
            .AddWithValue(FieldNameToParamName("UpdatedBy"), ALLCensus.UpdatedBy)

            ' From here to AgeAtDeath_1860 each count, acreage, crop and value field follows one
            ' rule: a zero or empty value becomes DBNull. Example: Males_Under14 = 0 and an unset
            ' Males_Under14 both reach the column as null, while 2 reaches it as 2.
            .AddWithValue(FieldNameToParamName("DwellingHouse"), IIf(ALLCensus.DwellingHouse = Nothing, DBNull.Value, ALLCensus.DwellingHouse))
            .AddWithValue(FieldNameToParamName("Males_Under14"), IIf(ALLCensus.Males_Under14 = Nothing, DBNull.Value, ALLCensus.Males_Under14))
            .AddWithValue(FieldNameToParamName("Males_14to60"), IIf(ALLCensus.Males_14to60 = Nothing, DBNull.Value, ALLCensus.Males_14to60))
            .AddWithValue(FieldNameToParamName("Males_Over60"), IIf(ALLCensus.Males_Over60 = Nothing, DBNull.Value, ALLCensus.Males_Over60))
            .AddWithValue(FieldNameToParamName("Females_Under14"), IIf(ALLCensus.Females_Under14 = Nothing, DBNull.Value, ALLCensus.Females_Under14))
            .AddWithValue(FieldNameToParamName("Females_14to60"), IIf(ALLCensus.Females_14to60 = Nothing, DBNull.Value, ALLCensus.Females_14to60))
            .AddWithValue(FieldNameToParamName("Females_Over60"), IIf(ALLCensus.Females_Over60 = Nothing, DBNull.Value, ALLCensus.Females_Over60))
            .AddWithValue(FieldNameToParamName("Servants"), IIf(ALLCensus.Servants = Nothing, DBNull.Value, ALLCensus.Servants))
            .AddWithValue(FieldNameToParamName("FishingBoats_Under15"), IIf(ALLCensus.FishingBoats_Under15 = Nothing, DBNull.Value, ALLCensus.FishingBoats_Under15))
            .AddWithValue(FieldNameToParamName("FishingBoats_15to30"), IIf(ALLCensus.FishingBoats_15to30 = Nothing, DBNull.Value, ALLCensus.FishingBoats_15to30))
            .AddWithValue(FieldNameToParamName("Acres_Over30"), IIf(ALLCensus.Acres_Over30 = Nothing, DBNull.Value, ALLCensus.Acres_Over30))
            .AddWithValue(FieldNameToParamName("Acres_UnderPossession"), IIf(ALLCensus.Acres_UnderPossession = Nothing, DBNull.Value, ALLCensus.Acres_UnderPossession))
            .AddWithValue(FieldNameToParamName("Acres_UnderCultivation"), IIf(ALLCensus.Acres_UnderCultivation = Nothing, DBNull.Value, ALLCensus.Acres_UnderCultivation))
            .AddWithValue(FieldNameToParamName("Acres_UnderBushels"), IIf(ALLCensus.Acres_UnderBushels = Nothing, DBNull.Value, ALLCensus.Acres_UnderBushels))
            .AddWithValue(FieldNameToParamName("Acres_UnderTons"), IIf(ALLCensus.Acres_UnderTons = Nothing, DBNull.Value, ALLCensus.Acres_UnderTons))
            ' Livestock counts follow the same rule, so a farm recorded with no horses and a farm
            ' whose horse count was never entered look identical once stored.
            .AddWithValue(FieldNameToParamName("Horses"), IIf(ALLCensus.Horses = Nothing, DBNull.Value, ALLCensus.Horses))
            .AddWithValue(FieldNameToParamName("MeatCattle"), IIf(ALLCensus.MeatCattle = Nothing, DBNull.Value, ALLCensus.MeatCattle))
            .AddWithValue(FieldNameToParamName("Hogs"), IIf(ALLCensus.Hogs = Nothing, DBNull.Value, ALLCensus.Hogs))
            .AddWithValue(FieldNameToParamName("Sheep"), IIf(ALLCensus.Sheep = Nothing, DBNull.Value, ALLCensus.Sheep))
            .AddWithValue(FieldNameToParamName("Protestant"), IIf(ALLCensus.Protestant = Nothing, DBNull.Value, ALLCensus.Protestant))
            .AddWithValue(FieldNameToParamName("RC"), IIf(ALLCensus.RC = Nothing, DBNull.Value, ALLCensus.RC))
            .AddWithValue(FieldNameToParamName("Sex"), IIf(ALLCensus.Sex = Nothing, DBNull.Value, ALLCensus.Sex))
            .AddWithValue(FieldNameToParamName("MS"), IIf(ALLCensus.MS = Nothing, DBNull.Value, ALLCensus.MS))
            .AddWithValue(FieldNameToParamName("BirthMonth"), IIf(ALLCensus.BirthMonth = Nothing, 0, ALLCensus.BirthMonth))
            ' An AgeAtDeath_1851 of 0 is sent as null, so an age of zero cannot be told apart from
            ' a missing age after saving.
            .AddWithValue(FieldNameToParamName("AgeAtDeath_1851"), IIf(ALLCensus.AgeAtDeath_1851 = Nothing, DBNull.Value, ALLCensus.AgeAtDeath_1851))
            .AddWithValue(FieldNameToParamName("CauseOfDeath"), IIf(ALLCensus.CauseOfDeath = Nothing, DBNull.Value, ALLCensus.CauseOfDeath))
            .AddWithValue(FieldNameToParamName("Range"), IIf(ALLCensus.Range = Nothing, DBNull.Value, ALLCensus.Range))
            .AddWithValue(FieldNameToParamName("Lot"), IIf(ALLCensus.Lot = Nothing, DBNull.Value, ALLCensus.Lot))
            .AddWithValue(FieldNameToParamName("Acres_Total"), IIf(ALLCensus.Acres_Total = Nothing, DBNull.Value, ALLCensus.Acres_Total))
            .AddWithValue(FieldNameToParamName("Acres_UnderTotal"), IIf(ALLCensus.Acres_UnderTotal = Nothing, DBNull.Value, ALLCensus.Acres_UnderTotal))
            .AddWithValue(FieldNameToParamName("Acres_UnderCrops"), IIf(ALLCensus.Acres_UnderCrops = Nothing, DBNull.Value, ALLCensus.Acres_UnderCrops))
            .AddWithValue(FieldNameToParamName("Acres_UnderPasture"), IIf(ALLCensus.Acres_UnderPasture = Nothing, DBNull.Value, ALLCensus.Acres_UnderPasture))
            .AddWithValue(FieldNameToParamName("Acres_UnderOrchards"), IIf(ALLCensus.Acres_UnderOrchards = Nothing, DBNull.Value, ALLCensus.Acres_UnderOrchards))
            .AddWithValue(FieldNameToParamName("Acres_Wood"), IIf(ALLCensus.Acres_Wood = Nothing, DBNull.Value, ALLCensus.Acres_Wood))
            .AddWithValue(FieldNameToParamName("Acres_CashValueFarm"), IIf(ALLCensus.Acres_CashValueFarm = Nothing, DBNull.Value, ALLCensus.Acres_CashValueFarm))
            .AddWithValue(FieldNameToParamName("Acres_CashValueFarmImplements"), IIf(ALLCensus.Acres_CashValueFarmImplements = Nothing, DBNull.Value, ALLCensus.Acres_CashValueFarmImplements))
            .AddWithValue(FieldNameToParamName("Fall_Acres"), IIf(ALLCensus.Fall_Acres = Nothing, DBNull.Value, ALLCensus.Fall_Acres))
            ' Spellings such as Bushles here, and Concesion and Mineral_Cooper further down, are
            ' used as they stand for both the parameter name passed to FieldNameToParamName and
            ' the record member read.
            .AddWithValue(FieldNameToParamName("Fall_Bushles"), IIf(ALLCensus.Fall_Bushles = Nothing, DBNull.Value, ALLCensus.Fall_Bushles))
            .AddWithValue(FieldNameToParamName("Spring_Acres"), IIf(ALLCensus.Spring_Acres = Nothing, DBNull.Value, ALLCensus.Spring_Acres))
            .AddWithValue(FieldNameToParamName("Spring_Bushles"), IIf(ALLCensus.Spring_Bushles = Nothing, DBNull.Value, ALLCensus.Spring_Bushles))
            .AddWithValue(FieldNameToParamName("Barley_Acres"), IIf(ALLCensus.Barley_Acres = Nothing, DBNull.Value, ALLCensus.Barley_Acres))
            .AddWithValue(FieldNameToParamName("Barley_Bushles"), IIf(ALLCensus.Barley_Bushles = Nothing, DBNull.Value, ALLCensus.Barley_Bushles))
            .AddWithValue(FieldNameToParamName("Rye_Acres"), IIf(ALLCensus.Rye_Acres = Nothing, DBNull.Value, ALLCensus.Rye_Acres))
            .AddWithValue(FieldNameToParamName("Rye_Bushles"), IIf(ALLCensus.Rye_Bushles = Nothing, DBNull.Value, ALLCensus.Rye_Bushles))
            .AddWithValue(FieldNameToParamName("Peas_Acres"), IIf(ALLCensus.Peas_Acres = Nothing, DBNull.Value, ALLCensus.Peas_Acres))
            .AddWithValue(FieldNameToParamName("Peas_Bushles"), IIf(ALLCensus.Peas_Bushles = Nothing, DBNull.Value, ALLCensus.Peas_Bushles))
            .AddWithValue(FieldNameToParamName("Oats_Acres"), IIf(ALLCensus.Oats_Acres = Nothing, DBNull.Value, ALLCensus.Oats_Acres))
            .AddWithValue(FieldNameToParamName("Oats_Bushles"), IIf(ALLCensus.Oats_Bushles = Nothing, DBNull.Value, ALLCensus.Oats_Bushles))
            .AddWithValue(FieldNameToParamName("Buck_Acres"), IIf(ALLCensus.Buck_Acres = Nothing, DBNull.Value, ALLCensus.Buck_Acres))
            .AddWithValue(FieldNameToParamName("Buck_Bushles"), IIf(ALLCensus.Buck_Bushles = Nothing, DBNull.Value, ALLCensus.Buck_Bushles))
            ' Each crop adds an acres value followed by a bushels value. Keeping each pair
            ' together and in this order matters, because a positional command expects the two
            ' columns in the same sequence.
            .AddWithValue(FieldNameToParamName("IndianCorn_Acres"), IIf(ALLCensus.IndianCorn_Acres = Nothing, DBNull.Value, ALLCensus.IndianCorn_Acres))
            .AddWithValue(FieldNameToParamName("IndianCorn_Bushles"), IIf(ALLCensus.IndianCorn_Bushles = Nothing, DBNull.Value, ALLCensus.IndianCorn_Bushles))
            .AddWithValue(FieldNameToParamName("Potatoes_Acres"), IIf(ALLCensus.Potatoes_Acres = Nothing, DBNull.Value, ALLCensus.Potatoes_Acres))
            .AddWithValue(FieldNameToParamName("Potatoes_Bushles"), IIf(ALLCensus.Potatoes_Bushles = Nothing, DBNull.Value, ALLCensus.Potatoes_Bushles))
            .AddWithValue(FieldNameToParamName("Turnips_Acres"), IIf(ALLCensus.Turnips_Acres = Nothing, DBNull.Value, ALLCensus.Turnips_Acres))
            .AddWithValue(FieldNameToParamName("Turnips_Bushles"), IIf(ALLCensus.Turnips_Bushles = Nothing, DBNull.Value, ALLCensus.Turnips_Bushles))
            .AddWithValue(FieldNameToParamName("Mangel_Acres"), IIf(ALLCensus.Mangel_Acres = Nothing, DBNull.Value, ALLCensus.Mangel_Acres))
            .AddWithValue(FieldNameToParamName("Mangel_Bushles"), IIf(ALLCensus.Mangel_Bushles = Nothing, DBNull.Value, ALLCensus.Mangel_Bushles))
            ' CarrotsBushels and BeansBushels have no acres partner, so each contributes one
            ' parameter instead of a pair. Adding an acreage value for either means adding a
            ' parameter at the matching position in the command as well.
            .AddWithValue(FieldNameToParamName("CarrotsBushels"), IIf(ALLCensus.CarrotsBushels = Nothing, DBNull.Value, ALLCensus.CarrotsBushels))
            .AddWithValue(FieldNameToParamName("BeansBushels"), IIf(ALLCensus.BeansBushels = Nothing, DBNull.Value, ALLCensus.BeansBushels))
            .AddWithValue(FieldNameToParamName("Hops"), IIf(ALLCensus.Hops = Nothing, DBNull.Value, ALLCensus.Hops))
            .AddWithValue(FieldNameToParamName("Hay"), IIf(ALLCensus.Hay = Nothing, DBNull.Value, ALLCensus.Hay))
            .AddWithValue(FieldNameToParamName("CloverSeed"), IIf(ALLCensus.CloverSeed = Nothing, DBNull.Value, ALLCensus.CloverSeed))
            .AddWithValue(FieldNameToParamName("Flax"), IIf(ALLCensus.Flax = Nothing, DBNull.Value, ALLCensus.Flax))
            .AddWithValue(FieldNameToParamName("Wool"), IIf(ALLCensus.Wool = Nothing, DBNull.Value, ALLCensus.Wool))
            .AddWithValue(FieldNameToParamName("MapleSugar"), IIf(ALLCensus.MapleSugar = Nothing, DBNull.Value, ALLCensus.MapleSugar))
            .AddWithValue(FieldNameToParamName("CiderGal"), IIf(ALLCensus.CiderGal = Nothing, DBNull.Value, ALLCensus.CiderGal))
            .AddWithValue(FieldNameToParamName("FulledCloth"), IIf(ALLCensus.FulledCloth = Nothing, DBNull.Value, ALLCensus.FulledCloth))
            .AddWithValue(FieldNameToParamName("LinenYards"), IIf(ALLCensus.LinenYards = Nothing, DBNull.Value, ALLCensus.LinenYards))
            .AddWithValue(FieldNameToParamName("FlannelYards"), IIf(ALLCensus.FlannelYards = Nothing, DBNull.Value, ALLCensus.FlannelYards))
            ' Each IIf reads its property twice, once in the test and once in the false branch.
            ' Plain property reads only cost a repeat read, but a property with side effects would
            ' run them twice per call.
            .AddWithValue(FieldNameToParamName("BullsOxen"), IIf(ALLCensus.BullsOxen = Nothing, DBNull.Value, ALLCensus.BullsOxen))
            .AddWithValue(FieldNameToParamName("Steers"), IIf(ALLCensus.Steers = Nothing, DBNull.Value, ALLCensus.Steers))
            .AddWithValue(FieldNameToParamName("MilchCows"), IIf(ALLCensus.MilchCows = Nothing, DBNull.Value, ALLCensus.MilchCows))
            .AddWithValue(FieldNameToParamName("Value"), IIf(ALLCensus.Value = Nothing, DBNull.Value, ALLCensus.Value))
            .AddWithValue(FieldNameToParamName("Colts"), IIf(ALLCensus.Colts = Nothing, DBNull.Value, ALLCensus.Colts))
            .AddWithValue(FieldNameToParamName("Pigs"), IIf(ALLCensus.Pigs = Nothing, DBNull.Value, ALLCensus.Pigs))
            .AddWithValue(FieldNameToParamName("ValueLiveStock"), IIf(ALLCensus.ValueLiveStock = Nothing, DBNull.Value, ALLCensus.ValueLiveStock))
            .AddWithValue(FieldNameToParamName("Butter"), IIf(ALLCensus.Butter = Nothing, DBNull.Value, ALLCensus.Butter))
            .AddWithValue(FieldNameToParamName("Cheese"), IIf(ALLCensus.Cheese = Nothing, DBNull.Value, ALLCensus.Cheese))
            .AddWithValue(FieldNameToParamName("Beef"), IIf(ALLCensus.Beef = Nothing, DBNull.Value, ALLCensus.Beef))
            .AddWithValue(FieldNameToParamName("Pork"), IIf(ALLCensus.Pork = Nothing, DBNull.Value, ALLCensus.Pork))
            .AddWithValue(FieldNameToParamName("Fish_Dried"), IIf(ALLCensus.Fish_Dried = Nothing, DBNull.Value, ALLCensus.Fish_Dried))
            .AddWithValue(FieldNameToParamName("Fish_Salted"), IIf(ALLCensus.Fish_Salted = Nothing, DBNull.Value, ALLCensus.Fish_Salted))
            .AddWithValue(FieldNameToParamName("Fish_Fresh"), IIf(ALLCensus.Fish_Fresh = Nothing, DBNull.Value, ALLCensus.Fish_Fresh))
            ' Minerals_Value1, Mineral_Value, Minerals_Value2 and Minerals_Value3 are four
            ' separate parameters with similar names. Only their position in this list decides
            ' which column each one fills.
            .AddWithValue(FieldNameToParamName("Minerals_Kept"), IIf(ALLCensus.Minerals_Kept = Nothing, DBNull.Value, ALLCensus.Minerals_Kept))
            .AddWithValue(FieldNameToParamName("Minerals_Value1"), IIf(ALLCensus.Minerals_Value1 = Nothing, DBNull.Value, ALLCensus.Minerals_Value1))
            .AddWithValue(FieldNameToParamName("Mineral_Cooper"), IIf(ALLCensus.Mineral_Cooper = Nothing, DBNull.Value, ALLCensus.Mineral_Cooper))
            .AddWithValue(FieldNameToParamName("Mineral_Value"), IIf(ALLCensus.Mineral_Value = Nothing, DBNull.Value, ALLCensus.Mineral_Value))
            .AddWithValue(FieldNameToParamName("Mineral_Iron"), IIf(ALLCensus.Mineral_Iron = Nothing, DBNull.Value, ALLCensus.Mineral_Iron))
            .AddWithValue(FieldNameToParamName("Minerals_Value2"), IIf(ALLCensus.Minerals_Value2 = Nothing, DBNull.Value, ALLCensus.Minerals_Value2))
            .AddWithValue(FieldNameToParamName("Minerals_Value3"), IIf(ALLCensus.Minerals_Value3 = Nothing, DBNull.Value, ALLCensus.Minerals_Value3))
            .AddWithValue(FieldNameToParamName("ProduceOrchards"), IIf(ALLCensus.ProduceOrchards = Nothing, DBNull.Value, ALLCensus.ProduceOrchards))
            .AddWithValue(FieldNameToParamName("Concesion"), IIf(ALLCensus.Concesion = Nothing, DBNull.Value, ALLCensus.Concesion))
            .AddWithValue(FieldNameToParamName("LotOfPart"), IIf(ALLCensus.LotOfPart = Nothing, DBNull.Value, ALLCensus.LotOfPart))
            ' AgeAtDeath_1860 is the last data value. For an add it closes the list; for an update
            ' the ID follows it.
            .AddWithValue(FieldNameToParamName("AgeAtDeath_1860"), IIf(ALLCensus.AgeAtDeath_1860 = Nothing, DBNull.Value, ALLCensus.AgeAtDeath_1860))

            ' For an update, ID is appended after every data value, so the command's key
            ' placeholder, such as a condition on ID, must come after all the column placeholders.
            ' Any action type other than add or update adds no ID at all, leaving one parameter
            ' fewer than either of those forms.
            If Actiontype = enmActionTypes.atUpdate Then
                .AddWithValue(FieldNameToParamName("ID"), ALLCensus.ID)
            End If
        End With

    End Sub
#End Region

End Class
