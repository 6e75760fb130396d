Imports Fenvalix.Common.MCommon

Partial Public Class CBLCensus


#Region " US Census functions "

    ''' <summary>
    ''' Appends one parameter per USCensusDetail column to the shared command, for either an insert
    ''' or an update. The OLE DB provider binds parameters by position, not by name, so the order of
    ''' the calls below must match the order of the placeholders in the command text. The names from
    ''' FieldNameToParamName only label the parameters.
    ''' </summary>
    Public Sub USCensusDetailParametersFill_B(ByVal Actiontype As enmActionTypes, ByVal USCensus As USCensusDetails)
        'This sub adds parameters values based on the specified fields for addition to database
        'for the USCensusDetail table
        Dim CurrentParameterCollection As OleDb.OleDbParameterCollection

        ' Parameters are only appended here, never cleared, so the collection must be empty on
        ' entry. A parameter left over from an earlier command shifts every position after it, and
        ' each value then lands in the wrong column.
        CurrentParameterCollection = gclsDAFenvalix.mcomCommand.Parameters

        ' On add, ID is the first value, so the insert text must take ID as its first placeholder.
        ' On update it is added at the very end of this sub instead.
        If Actiontype = enmActionTypes.atAdd Then
            ' ID goes in as given, with no null mapping, so the caller must assign it before an
            ' add.
            CurrentParameterCollection.AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
        End If

        ' PersonID and DocumentID also go in as given, so an unset key is written as it stands
        ' rather than as null.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("PersonID"), USCensus.PersonID)
        ' On add, DocumentID fills the third placeholder, after ID and PersonID. On update, with
        ' no leading ID, it fills the second. Every later value likewise sits one slot earlier on
        ' update than on add.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("DocumentID"), USCensus.DocumentID)
        ' Lookup keys such as this one are written as 0 when unset, not null, so the column always
        ' holds a number.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_BUSINESSLINKEDID), IIf(USCensus.BusinessLinkedID = Nothing, 0, USCensus.BusinessLinkedID))
        ' A VB comparison with Nothing matches the type's default value. For a string field, both
        ' Nothing and an empty string map to DBNull. For a numeric field, a real 0 also maps to
        ' DBNull, so a recorded zero and a blank are stored the same way. IIf evaluates both
        ' branches and returns Object, so the provider sees only the runtime type of the value
        ' chosen.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Page"), IIf(USCensus.Page = Nothing, System.DBNull.Value, USCensus.Page))
        ' Line follows the same rule as Page above. A value of 0 or Nothing is sent as DBNull, and
        ' any other value goes in unchanged as the branch IIf picks.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Line"), IIf(USCensus.Line = Nothing, System.DBNull.Value, USCensus.Line))
        ' Day is value 7 on add and 6 on update. Like Page and Line, it becomes null rather than 0
        ' when unset.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Day"), IIf(USCensus.Day = Nothing, System.DBNull.Value, USCensus.Day))
        ' Month is treated as a lookup and takes 0 when unset, while Day and Year on either side
        ' of it take null.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Month"), IIf(USCensus.Month = Nothing, 0, USCensus.Month))
        ' A Year of 0 is stored as null, so code reading the column cannot tell a zero year from a
        ' missing one.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Year"), IIf(USCensus.Year = Nothing, System.DBNull.Value, USCensus.Year))
        ' The literal 0 in IIf is an Integer, and AddWithValue infers the parameter type from the
        ' value it receives. An unset StreetID is therefore sent typed as Integer, whatever the
        ' field's own type.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("StreetID"), IIf(USCensus.StreetID = Nothing, 0, USCensus.StreetID))
        ' This parameter takes its name from a constant outside the US census set. Only its
        ' position, value 11 on add, decides which placeholder it fills.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_CAN_CENSUS_ESTABLISHMENT_ID), IIf(USCensus.EstablishmentID = Nothing, 0, USCensus.EstablishmentID))
        ' Unlike USCensusDetailParametersFill, this sub sends no DwellingNo, and FamilyNo follows
        ' EstablishmentID directly. Command text written for one fill sub does not line up with
        ' the other.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("FamilyNo"), IIf(USCensus.FamilyNo = Nothing, System.DBNull.Value, USCensus.FamilyNo))
        ' SurnameID shares the lookup rule of StreetID and EstablishmentID, so an unset key is
        ' written as 0.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("SurnameID"), IIf(USCensus.SurnameID = Nothing, 0, USCensus.SurnameID))
        ' GivenID, unlike SurnameID just above, takes null when unset rather than 0.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("GivenID"), IIf(USCensus.GivenID = Nothing, System.DBNull.Value, USCensus.GivenID))
        ' An Age of 0 is stored as null. Ages, further down at value 80 on add, is a separate
        ' parameter with its own placeholder.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Age"), IIf(USCensus.Age = Nothing, System.DBNull.Value, USCensus.Age))
        ' MartialStatus keeps the null-when-unset rule and is value 16 on add.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("MartialStatus"), IIf(USCensus.MartialStatus = Nothing, System.DBNull.Value, USCensus.MartialStatus))
        ' OccupationID and CityID are lookups written as 0 when unset, at values 17 and 18 on add.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("OccupationID"), IIf(USCensus.OccupationID = Nothing, 0, USCensus.OccupationID))
        ' CityID is the last lookup key among the common fields. Remarks through EmplType follow,
        ' then UpdateDate and UpdatedBy.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("CityID"), IIf(USCensus.CityID = Nothing, 0, USCensus.CityID))
        ' If Remarks is text, Nothing and an empty string both compare equal to Nothing, so a
        ' blank remark is stored as null.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Remarks"), IIf(USCensus.Remarks = Nothing, System.DBNull.Value, USCensus.Remarks))
        ' Nationality, Disability, BirthPlace, Relationship and EmplType follow the same
        ' null-when-unset rule as Remarks.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Nationality"), IIf(USCensus.Nationality = Nothing, System.DBNull.Value, USCensus.Nationality))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Disability"), IIf(USCensus.Disability = Nothing, System.DBNull.Value, USCensus.Disability))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("BirthPlace"), IIf(USCensus.BirthPlace = Nothing, System.DBNull.Value, USCensus.BirthPlace))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Relationship"), IIf(USCensus.Relationship = Nothing, System.DBNull.Value, USCensus.Relationship))
        ' EmplType is value 24 on add, and UpdateDate and UpdatedBy follow at 25 and 26.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("EmplType"), IIf(USCensus.EmplType = Nothing, System.DBNull.Value, USCensus.EmplType))
        ' UpdateDate and UpdatedBy are passed as given with no default applied, so the caller must
        ' fill them before this sub runs.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("UpdateDate"), USCensus.UpdateDate)
        ' UpdatedBy closes the common fields as value 26 on add and 25 on update. The schedule
        ' values from the next line start at 27 on add and 26 on update.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("UpdatedBy"), USCensus.UpdatedBy)
        ' The livestock, produce and other schedule columns from here on follow the same rule: an
        ' unset value becomes null. For numeric fields, a recorded 0 is therefore stored as null
        ' too.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LIVESTOCK_HORSES), IIf(USCensus.LiveStock_Horses = Nothing, System.DBNull.Value, USCensus.LiveStock_Horses))
        ' LiveStock_Asses and the counts after it mirror LiveStock_Horses, so a count of 0 is
        ' stored as null.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LIVESTOCK_ASSES), IIf(USCensus.LiveStock_Asses = Nothing, System.DBNull.Value, USCensus.LiveStock_Asses))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LIVESTOCK_MILCH), IIf(USCensus.LiveStock_Milch = Nothing, System.DBNull.Value, USCensus.LiveStock_Milch))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LIVESTOCK_OXES), IIf(USCensus.LiveStock_Oxes = Nothing, System.DBNull.Value, USCensus.LiveStock_Oxes))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LIVESTOCK_CATTLE), IIf(USCensus.LiveStock_Cattle = Nothing, System.DBNull.Value, USCensus.LiveStock_Cattle))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LIVESTOCK_SHEEP), IIf(USCensus.LiveStock_Sheep = Nothing, System.DBNull.Value, USCensus.LiveStock_Sheep))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LIVESTOCK_SWINE), IIf(USCensus.LiveStock_Swine = Nothing, System.DBNull.Value, USCensus.LiveStock_Swine))
        ' LiveStock_Value closes the eight livestock values, which run from value 27 to 34 on add.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LIVESTOCK_VALUE), IIf(USCensus.LiveStock_Value = Nothing, System.DBNull.Value, USCensus.LiveStock_Value))
        ' The produce block starts here and runs for 33 parameters, from Produce_Wheat to
        ' Produce_Grass, values 35 to 67 on add.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_WHEAT), IIf(USCensus.Produce_Wheat = Nothing, System.DBNull.Value, USCensus.Produce_Wheat))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_RYE), IIf(USCensus.Produce_Rye = Nothing, System.DBNull.Value, USCensus.Produce_Rye))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_INDIANCORN), IIf(USCensus.Produce_IndianCorn = Nothing, System.DBNull.Value, USCensus.Produce_IndianCorn))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_OATS), IIf(USCensus.Produce_Oats = Nothing, System.DBNull.Value, USCensus.Produce_Oats))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_RICE), IIf(USCensus.Produce_Rice = Nothing, System.DBNull.Value, USCensus.Produce_Rice))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_TOBACCO), IIf(USCensus.Produce_Tobacco = Nothing, System.DBNull.Value, USCensus.Produce_Tobacco))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_GINNED), IIf(USCensus.Produce_Ginned = Nothing, System.DBNull.Value, USCensus.Produce_Ginned))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_WOOL), IIf(USCensus.Produce_Wool = Nothing, System.DBNull.Value, USCensus.Produce_Wool))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_PEAS), IIf(USCensus.Produce_Peas = Nothing, System.DBNull.Value, USCensus.Produce_Peas))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_IRISH), IIf(USCensus.Produce_Irish = Nothing, System.DBNull.Value, USCensus.Produce_Irish))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_SWEET), IIf(USCensus.Produce_Sweet = Nothing, System.DBNull.Value, USCensus.Produce_Sweet))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_BARLEY), IIf(USCensus.Produce_Barley = Nothing, System.DBNull.Value, USCensus.Produce_Barley))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_BUCK), IIf(USCensus.Produce_Buck = Nothing, System.DBNull.Value, USCensus.Produce_Buck))
        ' Produce_Value sits in the middle of the produce block, at value 48 on add, not at its
        ' end. Any produce field added here must be placed to match its own placeholder in the
        ' command text.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_VALUE), IIf(USCensus.Produce_Value = Nothing, System.DBNull.Value, USCensus.Produce_Value))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_WINE), IIf(USCensus.Produce_Wine = Nothing, System.DBNull.Value, USCensus.Produce_Wine))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_MARKETGRADENS), IIf(USCensus.Produce_MarketGradens = Nothing, System.DBNull.Value, USCensus.Produce_MarketGradens))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_BUTTER), IIf(USCensus.Produce_Butter = Nothing, System.DBNull.Value, USCensus.Produce_Butter))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_CHEESE), IIf(USCensus.Produce_Cheese = Nothing, System.DBNull.Value, USCensus.Produce_Cheese))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_HAY), IIf(USCensus.Produce_Hay = Nothing, System.DBNull.Value, USCensus.Produce_Hay))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_CLOVER), IIf(USCensus.Produce_Clover = Nothing, System.DBNull.Value, USCensus.Produce_Clover))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_HOPS), IIf(USCensus.Produce_Hops = Nothing, System.DBNull.Value, USCensus.Produce_Hops))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_DEW), IIf(USCensus.Produce_Dew = Nothing, System.DBNull.Value, USCensus.Produce_Dew))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_WATER), IIf(USCensus.Produce_Water = Nothing, System.DBNull.Value, USCensus.Produce_Water))
        ' Produce_Flax and Produce_Flaxseed are separate values, at 58 and 59 on add.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_FLAX), IIf(USCensus.Produce_Flax = Nothing, System.DBNull.Value, USCensus.Produce_Flax))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_FLAXSEED), IIf(USCensus.Produce_Flaxseed = Nothing, System.DBNull.Value, USCensus.Produce_Flaxseed))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_SILK), IIf(USCensus.Produce_Silk = Nothing, System.DBNull.Value, USCensus.Produce_Silk))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_MAPLE), IIf(USCensus.Produce_Maple = Nothing, System.DBNull.Value, USCensus.Produce_Maple))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_CANE), IIf(USCensus.Produce_Cane = Nothing, System.DBNull.Value, USCensus.Produce_Cane))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_MOLASSES), IIf(USCensus.Produce_Molasses = Nothing, System.DBNull.Value, USCensus.Produce_Molasses))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_BESSWAX), IIf(USCensus.Produce_Besswax = Nothing, System.DBNull.Value, USCensus.Produce_Besswax))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_MANUFACTURES), IIf(USCensus.Produce_Manufactures = Nothing, System.DBNull.Value, USCensus.Produce_Manufactures))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_ANIMALS), IIf(USCensus.Produce_Animals = Nothing, System.DBNull.Value, USCensus.Produce_Animals))
        ' Produce_Grass is the last produce value, at 67 on add and 66 on update.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCE_GRASS), IIf(USCensus.Produce_Grass = Nothing, System.DBNull.Value, USCensus.Produce_Grass))
        ' The four Raw_ values follow, at 68 to 71 on add. Their order is materials, kinds,
        ' values, power.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_RAW_MATERIALS), IIf(USCensus.Raw_Materials = Nothing, System.DBNull.Value, USCensus.Raw_Materials))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_RAW_KINDS), IIf(USCensus.Raw_Kinds = Nothing, System.DBNull.Value, USCensus.Raw_Kinds))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_RAW_VALUES), IIf(USCensus.Raw_Values = Nothing, System.DBNull.Value, USCensus.Raw_Values))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_RAW_POWER), IIf(USCensus.Raw_Power = Nothing, System.DBNull.Value, USCensus.Raw_Power))
        ' Avg_Male, Avg_Female, Wages_Male and Wages_Female sit at 72 to 75 on add. Each becomes
        ' null at zero, so a zero average or wage reads back as null.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_AVG_MALE), IIf(USCensus.Avg_Male = Nothing, System.DBNull.Value, USCensus.Avg_Male))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_AVG_FEMALE), IIf(USCensus.Avg_Female = Nothing, System.DBNull.Value, USCensus.Avg_Female))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WAGES_MALE), IIf(USCensus.Wages_Male = Nothing, System.DBNull.Value, USCensus.Wages_Male))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WAGES_FEMALE), IIf(USCensus.Wages_Female = Nothing, System.DBNull.Value, USCensus.Wages_Female))
        ' The Annual_ group runs quantities, kinds, values, an order unlike the Raw_ group, at 76
        ' to 78 on add.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_ANNUAL_QUANTITIES), IIf(USCensus.Annual_Quantities = Nothing, System.DBNull.Value, USCensus.Annual_Quantities))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_ANNUAL_KINDS), IIf(USCensus.Annual_Kinds = Nothing, System.DBNull.Value, USCensus.Annual_Kinds))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_ANNUAL_VALUES), IIf(USCensus.Annual_Values = Nothing, System.DBNull.Value, USCensus.Annual_Values))
        ' Capital is value 79 on add, and the per-person fields Ages through CauseOfDeath come
        ' after it.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_CAPITAL), IIf(USCensus.Capital = Nothing, System.DBNull.Value, USCensus.Capital))
        ' Ages is its own parameter, separate from Age at value 15. Both are sent on every call.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Ages"), IIf(USCensus.Ages = Nothing, System.DBNull.Value, USCensus.Ages))
        ' Sex and Color take null when unset, as they also do near the end of
        ' USCensusDetailParametersFill, though at different positions there.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Sex"), IIf(USCensus.Sex = Nothing, System.DBNull.Value, USCensus.Sex))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Color"), IIf(USCensus.Color = Nothing, System.DBNull.Value, USCensus.Color))
        ' FreeSlave maps an unset value to null, not to False, so it is not handled like the flag
        ' columns further down.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREESLAVE), IIf(USCensus.FreeSlave = Nothing, System.DBNull.Value, USCensus.FreeSlave))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("MW"), IIf(USCensus.MW = Nothing, System.DBNull.Value, USCensus.MW))
        ' CauseOfDeath is value 85 on add, the last one before MonthDeath.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("CauseOfDeath"), IIf(USCensus.CauseOfDeath = Nothing, System.DBNull.Value, USCensus.CauseOfDeath))
        ' MonthDeath and MonthMarriedID take 0 when unset, while MonthBornID takes null. Code
        ' reading these columns has to allow for both forms of "no month".
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MONTHDEATH), IIf(USCensus.MonthDeath = Nothing, 0, USCensus.MonthDeath))
        ' The land and farm values from here through Farm, at 87 to 92 on add, are null when
        ' unset.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_ACRESIMPROVED), IIf(USCensus.AcresOfLandImproved = Nothing, System.DBNull.Value, USCensus.AcresOfLandImproved))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_ACRESUNIMROVED), IIf(USCensus.AcresOfLandUnimproved = Nothing, System.DBNull.Value, USCensus.AcresOfLandUnimproved))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_CASHVALUE), IIf(USCensus.CashValue = Nothing, System.DBNull.Value, USCensus.CashValue))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_VALUEIMPLEMENTS), IIf(USCensus.ValueImplements = Nothing, System.DBNull.Value, USCensus.ValueImplements))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WOODLAND), IIf(USCensus.WoodLand = Nothing, System.DBNull.Value, USCensus.WoodLand))
        ' Farm takes a literal name while its neighbours use constants. The mix has no effect,
        ' since position alone decides the binding.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Farm"), IIf(USCensus.Farm = Nothing, System.DBNull.Value, USCensus.Farm))
        ' Wages here is a parameter of its own, separate from Wages_Male, Wages_Female and
        ' WagesPaid. Each has its own placeholder.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Wages"), IIf(USCensus.Wages = Nothing, System.DBNull.Value, USCensus.Wages))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FORESTPRODUCTS), IIf(USCensus.ForestProducts = Nothing, System.DBNull.Value, USCensus.ForestProducts))
        ' Animals is value 95 on add and is a different parameter from Produce_Animals at value
        ' 66.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_ANIMALS), IIf(USCensus.Animals = Nothing, System.DBNull.Value, USCensus.Animals))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_ESTIMATEDVALUE), IIf(USCensus.EstimatedValue = Nothing, System.DBNull.Value, USCensus.EstimatedValue))
        ' RealEstate and PersonalEstate also appear in USCensusDetailParametersFill, but here they
        ' sit at 97 and 98 on add.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("RealEstate"), IIf(USCensus.RealEstate = Nothing, System.DBNull.Value, USCensus.RealEstate))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PERSONALESTATE), IIf(USCensus.PersonalEstate = Nothing, System.DBNull.Value, USCensus.PersonalEstate))
        ' FatherBorn and MotherBorn take null when unset, while FatherBornB and MotherBornB near
        ' the end take False. The two pairs are separate parameters.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FATHERBORN), IIf(USCensus.FatherBorn = Nothing, System.DBNull.Value, USCensus.FatherBorn))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MOTHERBORN), IIf(USCensus.MotherBorn = Nothing, System.DBNull.Value, USCensus.MotherBorn))
        ' MonthBornID is value 101 on add, and MonthMarriedID follows at 102.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MONTHBORNID), IIf(USCensus.MonthBornID = Nothing, System.DBNull.Value, USCensus.MonthBornID))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MONTHMARRIEDID), IIf(USCensus.MonthMarriedID = Nothing, 0, USCensus.MonthMarriedID))
        ' Flags take False when unset, so School, Read, Write, Males21, MalesNoVote, FatherBornB
        ' and MotherBornB never receive null.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("School"), IIf(USCensus.School = Nothing, False, USCensus.School))
        ' Read and Write are separate flags here, where USCensusDetailParametersFill sends a
        ' single ReadWrite flag instead.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Read"), IIf(USCensus.Read = Nothing, False, USCensus.Read))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Write"), IIf(USCensus.Write = Nothing, False, USCensus.Write))
        ' Status sits among the flags but takes null, not False, when unset.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Status"), IIf(USCensus.Status = Nothing, System.DBNull.Value, USCensus.Status))
        ' Males21 and MalesNoVote are flags at 107 and 108 on add, so neither ever receives null.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALES21), IIf(USCensus.Males21 = Nothing, False, USCensus.Males21))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESNOVOTE), IIf(USCensus.MalesNoVote = Nothing, False, USCensus.MalesNoVote))
        ' Dw takes its name from a constant and Fam from a literal. Both bind only by position, at
        ' 109 and 110 on add.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_DW), IIf(USCensus.Dw = Nothing, System.DBNull.Value, USCensus.Dw))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Fam"), IIf(USCensus.Fam = Nothing, System.DBNull.Value, USCensus.Fam))
        ' Motive_Kind and Motive_Horsepower, then the machine names and counts, all become null
        ' when unset, at 111 to 114 on add.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MOTIVE_KIND), IIf(USCensus.Motive_Kind = Nothing, System.DBNull.Value, USCensus.Motive_Kind))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MOTIVE_HORSEPOWER), IIf(USCensus.Motive_Horsepower = Nothing, System.DBNull.Value, USCensus.Motive_Horsepower))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MASHINESNAME), IIf(USCensus.MashinesName = Nothing, System.DBNull.Value, USCensus.MashinesName))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MASHINESOF), IIf(USCensus.MashinesOf = Nothing, System.DBNull.Value, USCensus.MashinesOf))
        ' Male, Female and Children are null at zero, at 115 to 117 on add.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALE), IIf(USCensus.Male = Nothing, System.DBNull.Value, USCensus.Male))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALE), IIf(USCensus.Female = Nothing, System.DBNull.Value, USCensus.Female))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Children"), IIf(USCensus.Children = Nothing, System.DBNull.Value, USCensus.Children))
        ' WagesPaid comes first, then MonthOparation, which takes null when unset, unlike
        ' MonthDeath and MonthMarriedID, which take 0.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WAGESPAID), IIf(USCensus.WagesPaid = Nothing, System.DBNull.Value, USCensus.WagesPaid))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MONTHOPARATION), IIf(USCensus.MonthOparation = Nothing, System.DBNull.Value, USCensus.MonthOparation))
        ' The three Materials_ values, at 120 to 122 on add, come before the three Production_
        ' values at 123 to 125.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MATERIALS_KINDS), IIf(USCensus.Materials_Kinds = Nothing, System.DBNull.Value, USCensus.Materials_Kinds))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MATERIALS_QUANTITIES), IIf(USCensus.Materials_Quantities = Nothing, System.DBNull.Value, USCensus.Materials_Quantities))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MATERIALS_VALUE), IIf(USCensus.Materials_Value = Nothing, System.DBNull.Value, USCensus.Materials_Value))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCTION_KINDS), IIf(USCensus.Production_Kinds = Nothing, System.DBNull.Value, USCensus.Production_Kinds))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCTION_QUANTITIES), IIf(USCensus.Production_Quantities = Nothing, System.DBNull.Value, USCensus.Production_Quantities))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRODUCTION_VALUES), IIf(USCensus.Production_Values = Nothing, System.DBNull.Value, USCensus.Production_Values))
        ' FatherBornB and MotherBornB return to the flag rule and are sent as False when unset.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FATHERBORNB), IIf(USCensus.FatherBornB = Nothing, False, USCensus.FatherBornB))
        CurrentParameterCollection.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MOTHERBORNB), IIf(USCensus.MotherBornB = Nothing, False, USCensus.MotherBornB))
        ' Company is the final value on add, for 128 parameters in all. On update it is value 127
        ' and ID follows as 128.
        CurrentParameterCollection.AddWithValue(FieldNameToParamName("Company"), IIf(USCensus.Company = Nothing, System.DBNull.Value, USCensus.Company))
        ' On update, ID is added last, so it binds to the final placeholder, and the update text
        ' must end with its ID placeholder. Moving this call makes every value bind one slot off
        ' and changes which row the ID matches.
        If Actiontype = enmActionTypes.atUpdate Then
            ' Only atAdd and atUpdate add ID. For any other action type, the collection ends after
            ' Company with 127 parameters and no ID.
            CurrentParameterCollection.AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
        End If


        ' This drops only the local reference; the parameters stay on the command until the caller
        ' runs or clears it.
        CurrentParameterCollection = Nothing
    End Sub

#End Region



End Class
