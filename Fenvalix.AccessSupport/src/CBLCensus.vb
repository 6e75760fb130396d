Partial Public Class CBLCensus
#Region "Members"
    ''' <summary>
    ''' An Integer field, so it holds 0 until something in the class assigns it.
    ''' </summary>
    Private mintID As Integer
    ''' <summary>
    ''' Each Friend Const in this class holds the exact name of a column, table or stored query.
    ''' The quoted string is what reaches the database, so trace a column by searching for its
    ''' value, not the constant name. Several names here are spelled differently from their
    ''' values.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_ID As String = "ID"
    ''' <summary>
    ''' PersonID, DocumentID and DocumentTypeID follow ID as the first four columns of every census,
    ''' document, substitute and persona set in this class. Only the US set inserts a column,
    ''' BusinessLinkedID, before Page. SENSUS_PERSON_LINK_SET and SENSUS_BUSINESS_LINK_SET write
    ''' some of these names as literal text instead of using the constants. A rename in the database
    ''' therefore has to be made in each PFL_ set and also inside those two strings.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_PERSONID As String = "PersonID"
    Friend Const PFL_ALL_CENSUS_DOCUMENTID As String = "DocumentID"
    ''' <summary>
    ''' DocumentID and DocumentTypeID are declared side by side in every set here, and both link
    ''' lists name them together too. The pair is the one piece of key text that every set and both
    ''' link lists have in common, so changing either string affects all of them at once.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_DOCUMENTTYPEID As String = "DocumentTypeID"
    ''' <summary>
    ''' Page and Line are this set's position columns. The name of the row-position column differs
    ''' between sets. It is Line here and in the French, Ireland, Canada and US sets, Order in the
    ''' UK set (which also has LineNo), and LineNo in the document and substitute sets. Among the
    ''' grid lists, LineNo appears in the _CAN and _E ones.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_PAGE As String = "Page"
    Friend Const PFL_ALL_CENSUS_LINE As String = "Line"
    ''' <summary>
    ''' The record date is held in three separate columns, Day, Month and Year, not in one date
    ''' value. The French, Ireland, Canada, US, document and substitute sets repeat the same three
    ''' strings. The UK set declares none of them, so date handling written against these names will
    ''' find no date columns in the UK table.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_DAY As String = "Day"
    Friend Const PFL_ALL_CENSUS_MONTH As String = "Month"
    Friend Const PFL_ALL_CENSUS_YEAR As String = "Year"
    ''' <summary>
    ''' StreetID and CityID are the only place columns in this common block. The document and
    ''' substitute sets add StateID, ParishID, CountryID, CountyID, DistrictID and PlaceNameID. The
    ''' UK set has a single LocationID and neither of these two.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_STREETID As String = "StreetID"
    Friend Const PFL_ALL_CENSUS_DWELLINGNO As String = "DwellingNo"
    Friend Const PFL_ALL_CENSUS_FAMILYNO As String = "FamilyNo"
    ''' <summary>
    ''' Surname and given name are stored as SurnameID and GivenID, but the grid caption lists use
    ''' the words Surname and Given Name. A caption taken from those lists is display text, not a
    ''' column name, so it cannot be passed where one of these constants is expected.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_SURNAMEID As String = "SurnameID"
    Friend Const PFL_ALL_CENSUS_GIVENID As String = "GivenID"
    ''' <summary>
    ''' Age is a single column in this set. The UK set adds AgeF and AgeM beside its own Age, and
    ''' the US set has a separate Ages column. A lookup by the Age string alone therefore reaches
    ''' only one of the age columns in those tables.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_AGE As String = "Age"
    ''' <summary>
    ''' The column is MartialStatus. Every census set in this class uses that spelling, so a new
    ''' lookup must use it too.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MARTIALSTATUS As String = "MartialStatus"
    ''' <summary>
    ''' OccupationID is one of three occupation strings in this class. This set also has
    ''' Occupationin1935ID near the end of its list, and the US PFL_US_ block has UsualOccID. Each
    ''' is a different string that maps to its own column, so none stands in for another.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_OCCUPATIONID As String = "OccupationID"
    Friend Const PFL_ALL_CENSUS_CITYID As String = "CityID"
    Friend Const PFL_ALL_CENSUS_REMARKS As String = "Remarks"
    ''' <summary>
    ''' Nationality is repeated with the same string in the UK, French, Ireland, Canada and US sets.
    ''' The UK set declares it late in its list rather than in a common block, so comparing sets by
    ''' position would miss it.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_NATIONALITY As String = "Nationality"
    Friend Const PFL_ALL_CENSUS_RELIGIONID As String = "ReligionID"
    ''' <summary>
    ''' Disability is a general column. This set also has separate Deaf, Blind and Mind columns and
    ''' an Infirmities column. All are distinct strings, and a change to one does not carry over to
    ''' the others.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_DISABILITY As String = "Disability"
    Friend Const PFL_ALL_CENSUS_BIRTHPLACE As String = "BirthPlace"
    ''' <summary>
    ''' This set has both Relationship and RelationID. The UK set pairs Relation with RelationID,
    ''' the Ireland set carries Relationship, RelationID and Relation, and the US PFL_US_ block has
    ''' Relatinship. Matching these by a shared stem such as Relat would mix separate columns.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_RELATIONSHIP As String = "Relationship"
    Friend Const PFL_ALL_CENSUS_RELATIONID As String = "RelationID"
    ''' <summary>
    ''' EmplType is the last shared person field before UpdateDate and UpdatedBy. The same string
    ''' appears in the French, Ireland, Canada and US sets.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_EMPLTYPE As String = "EmplType"
    ''' <summary>
    ''' UpdateDate and UpdatedBy are declared with identical strings in the all-census, document,
    ''' UK, French, Ireland, Canada, substitute and US sets; the persona names set alone lacks them.
    ''' In the all-census, Ireland and Canada sets the pair sits in the middle of the list, with
    ''' more columns after it.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_UPDATEDATE As String = "UpdateDate"
    Friend Const PFL_ALL_CENSUS_UPDATEDBY As String = "UpdatedBy"
    ''' <summary>
    ''' DwellingHouse is the first column past the block this set shares with the French and Ireland
    ''' sets. Among the other sets, only the Canada set declares it again.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_DWELLINGHOUSE As String = "DwellingHouse"
    'USED BY CENSUS_1871_CAN and some columns by other Canada all census
    Friend Const PFL_ALL_CENSUS_MALES_UNDER14 As String = "Males_Under14"
    ''' <summary>
    ''' The middle age band writes to in lower case (Males_14to60, Females_14to60), and so does
    ''' FishingBoats_15to30, while the constant names use TO. The value cannot be produced by
    ''' changing the case of the constant name; copy it as written.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MALES_14TO60 As String = "Males_14to60"
    Friend Const PFL_ALL_CENSUS_MALES_OVER60 As String = "Males_Over60"
    ''' <summary>
    ''' The female bands mirror the male ones exactly, Under14, 14to60 and Over60: three columns per
    ''' sex, six in all.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FEMALES_UNDER14 As String = "Females_Under14"
    Friend Const PFL_ALL_CENSUS_FEMALES_14TO60 As String = "Females_14to60"
    Friend Const PFL_ALL_CENSUS_FEMALES_OVER60 As String = "Females_Over60"
    Friend Const PFL_ALL_CENSUS_SERVANTS As String = "Servants"
    ''' <summary>
    ''' This constant name mixes case, FISHINGBOATS_Under15, unlike the upper-case names around it.
    ''' Visual Basic identifiers are not case-sensitive, so a reference written
    ''' PFL_ALL_CENSUS_FISHINGBOATS_UNDER15 reaches the same constant. For the same reason, no
    ''' second constant that differs from it only in case could be declared in this class.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FISHINGBOATS_Under15 As String = "FishingBoats_Under15"
    Friend Const PFL_ALL_CENSUS_FISHINGBOATS_15TO30 As String = "FishingBoats_15to30"
    ''' <summary>
    ''' Acres_Over30 and the Acres_Under columns that follow use the Acres_ prefix with an
    ''' underscore. Acres_Total and Acres_UnderTotal further down belong to a different block and
    ''' are separate columns.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_ACRES_OVER30 As String = "Acres_Over30"
    Friend Const PFL_ALL_CENSUS_ACRES_UNDERPOSSESSION As String = "Acres_UnderPossession"
    Friend Const PFL_ALL_CENSUS_ACRES_UNDERCULTIVATION As String = "Acres_UnderCultivation"
    ''' <summary>
    ''' Acres_UnderBushels and Acres_UnderTons use the full Bushels spelling, while the crop columns
    ''' further down end in _Bushles. Each group keeps its own form, so a search for one spelling
    ''' will not find the other group.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_ACRES_UNDERBUSHELS As String = "Acres_UnderBushels"
    Friend Const PFL_ALL_CENSUS_ACRES_UNDERTONS As String = "Acres_UnderTons"
    ''' <summary>
    ''' Horses, MeatCattle, Hogs and Sheep are whole-word columns. The Ireland set uses a singular
    ''' Horse and Pig, this set has Stock_HorsesOver3 in the Stock_ block, and Pigs appears later in
    ''' this set. Similar animal names here point at different columns.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_HORSES As String = "Horses"
    Friend Const PFL_ALL_CENSUS_MEATCATTLE As String = "MeatCattle"
    Friend Const PFL_ALL_CENSUS_HOGS As String = "Hogs"
    Friend Const PFL_ALL_CENSUS_SHEEP As String = "Sheep"
    ''' <summary>
    ''' Protestant and RC are two separate columns declared together. ReligionID in the common
    ''' block, Church_ReligionID and SundaySchool_ReligionID are three further strings, each naming
    ''' its own column.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_PROTESTANT As String = "Protestant"
    Friend Const PFL_ALL_CENSUS_RC As String = "RC"
    ''' <summary>
    ''' Sex is declared here, after the livestock columns. The French set places it straight after
    ''' Age, and the Ireland set after CountryType. The order of Const declarations has no effect on
    ''' their values, so sets have to be compared by string, not by position.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_SEX As String = "Sex"
    Friend Const PFL_ALL_CENSUS_COLOR As String = "Color"
    Friend Const PFL_ALL_CENSUS_MS As String = "MS"
    ''' <summary>
    ''' BirthMonth is also declared under PFL_US_ with the same string. The US set additionally has
    ''' MonthBornID, which ends in ID and is a separate column.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_BIRTHMONTH As String = "BirthMonth"
    ''' <summary>
    ''' This column is AgeAtDeath_1851. Its companion further down is AgeAtDeath_1860.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_AGEATDEATH1851 As String = "AgeAtDeath_1851"
    ''' <summary>
    ''' CauseOfDeath is shared with the US set. The month of death is DeathMonth in this set but
    ''' MonthOfDeath in the US set, so no single string addresses both month columns.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_CAUSEOFDEATH As String = "CauseOfDeath"
    ''' <summary>
    ''' Range and Lot are single columns here. The document and substitute sets have Range and Lot
    ''' too, plus separate RangeNo and LotNo. The Occupied_ block below adds Occupied_Range and
    ''' Occupied_Lot as further columns.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_RANGE As String = "Range"
    Friend Const PFL_ALL_CENSUS_LOT As String = "Lot"
    ''' <summary>
    ''' Acres_Total has no counterpart in the document and substitute sets, which go straight from
    ''' Lot to Acres_UnderTotal. From here to ProduceOrchards this set names the same columns as
    ''' those two, apart from their Acres_Uder spellings and ValueLiveStock.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_ACRESTOTAL As String = "Acres_Total"
    Friend Const PFL_ALL_CENSUS_ACRESUNDERTOTAL As String = "Acres_UnderTotal"
    ''' <summary>
    ''' This table spells the column Acres_UnderCrops. The document and substitute tables spell
    ''' theirs Acres_UderCrops. Do not copy column names from one set into another without
    ''' checking.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_ACRESUNDERCROPS As String = "Acres_UnderCrops"
    Friend Const PFL_ALL_CENSUS_ACRESUNDERPASTURE As String = "Acres_UnderPasture"
    Friend Const PFL_ALL_CENSUS_ACRESUNDERORCHARDS As String = "Acres_UnderOrchards"
    Friend Const PFL_ALL_CENSUS_ACRESWOOD As String = "Acres_Wood"
    ''' <summary>
    ''' The constant name reads ACRESUNDERCASHVALUEFARM, but the value is Acres_CashValueFarm, with
    ''' no Under; the implements constant below follows the same pattern. Trace these columns by
    ''' their value, not by the constant name.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_ACRESUNDERCASHVALUEFARM As String = "Acres_CashValueFarm"
    Friend Const PFL_ALL_CENSUS_ACRESUNDERCASHVALUEFARMIMPLEMENTS As String = "Acres_CashValueFarmImplements"
    ''' <summary>
    ''' Each crop from Fall through Mangel comes as two columns, one ending _Acres and one ending
    ''' _Bushles. A crop added to this block would need both strings, and its second one would have
    ''' to use the _Bushles form to match its neighbours.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FALLACRES As String = "Fall_Acres"
    ''' <summary>
    ''' Most crop columns end in _Bushles, but CarrotsBushels and BeansBushels further down use
    ''' a different spelling and no underscore. Each string must match its column character for
    ''' character.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FALLBUSHLES As String = "Fall_Bushles"
    Friend Const PFL_ALL_CENSUS_SPRINGACRES As String = "Spring_Acres"
    Friend Const PFL_ALL_CENSUS_SPRINGBUSHLES As String = "Spring_Bushles"
    ''' <summary>
    ''' Barley is the one crop pair declared with Bushles before Acres. The document and substitute
    ''' sets list Barley_Acres first. The values are the same either way, since declaration order
    ''' has no effect.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_BARLEYBUSHLES As String = "Barley_Bushles"
    Friend Const PFL_ALL_CENSUS_BARLEYACRES As String = "Barley_Acres"
    Friend Const PFL_ALL_CENSUS_REYACRES As String = "Rye_Acres"
    ''' <summary>
    ''' The constant names use REY; the columns are Rye_Acres and Rye_Bushles.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_REYBUSHLES As String = "Rye_Bushles"
    Friend Const PFL_ALL_CENSUS_PEASACRES As String = "Peas_Acres"
    Friend Const PFL_ALL_CENSUS_PEASBUSHLES As String = "Peas_Bushles"
    Friend Const PFL_ALL_CENSUS_OATSACRES As String = "Oats_Acres"
    Friend Const PFL_ALL_CENSUS_OATSBUSHLES As String = "Oats_Bushles"
    Friend Const PFL_ALL_CENSUS_BUCKACRES As String = "Buck_Acres"
    Friend Const PFL_ALL_CENSUS_BUCKBUSHLES As String = "Buck_Bushles"
    ''' <summary>
    ''' The constant names say only INDIAN, but both values carry the full IndianCorn_ prefix.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_INDIANACRES As String = "IndianCorn_Acres"
    Friend Const PFL_ALL_CENSUS_INDIANBUSHLES As String = "IndianCorn_Bushles"
    Friend Const PFL_ALL_CENSUS_POTATOESACRES As String = "Potatoes_Acres"
    Friend Const PFL_ALL_CENSUS_POTATOESBUSHLES As String = "Potatoes_Bushles"
    ''' <summary>
    ''' The constant names are singular, TURNIP, while both values are plural, Turnips_Acres and
    ''' Turnips_Bushles.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_TURNIPACRES As String = "Turnips_Acres"
    Friend Const PFL_ALL_CENSUS_TURNIPBUSHLES As String = "Turnips_Bushles"
    Friend Const PFL_ALL_CENSUS_MANGELACRES As String = "Mangel_Acres"
    Friend Const PFL_ALL_CENSUS_MANGELBUSHLES As String = "Mangel_Bushles"
    ''' <summary>
    ''' The column is CarrotsBushels, spelled and joined differently from the _Bushles columns
    ''' around it.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_CARROTBUSHLES As String = "CarrotsBushels"
    ''' <summary>
    ''' This set has no acres column for beans or carrots, so CarrotsBushels and BeansBushels stand
    ''' alone rather than in _Acres and _Bushles pairs. The Field_ block below has its own
    ''' Field_Beans and Field_Carrots, which are separate columns.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_BEANSBUSHLES As String = "BeansBushels"
    ''' <summary>
    ''' Hops, Hay, CloverSeed and Flax are single columns with no unit suffix. The Field_ and Plant_
    ''' blocks here add Field_Flax and Plant_Hops, and the US set has Produce_Hops and Produce_Flax.
    ''' All of these are distinct strings.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_HOPS As String = "Hops"
    Friend Const PFL_ALL_CENSUS_HAY As String = "Hay"
    Friend Const PFL_ALL_CENSUS_CLOVERSEED As String = "CloverSeed"
    Friend Const PFL_ALL_CENSUS_FLAX As String = "Flax"
    Friend Const PFL_ALL_CENSUS_WOOL As String = "Wool"
    Friend Const PFL_ALL_CENSUS_MAPLESUGAR As String = "MapleSugar"
    Friend Const PFL_ALL_CENSUS_CIDERGAL As String = "CiderGal"
    Friend Const PFL_ALL_CENSUS_FULLEDCLOTH As String = "FulledCloth"
    Friend Const PFL_ALL_CENSUS_LINENYARDS As String = "LinenYards"
    Friend Const PFL_ALL_CENSUS_FLANNELYARDS As String = "FlannelYards"
    Friend Const PFL_ALL_CENSUS_BULLSOXEN As String = "BullsOxen"
    Friend Const PFL_ALL_CENSUS_STEERS As String = "Steers"
    Friend Const PFL_ALL_CENSUS_MILCHCOWS As String = "MilchCows"
    ''' <summary>
    ''' Value is a bare column name. This set also has ValueLiveStock, Mineral_Value,
    ''' Minerals_Value1 to Minerals_Value3, Raw_Value and Products_Value, and the US set has Value1.
    ''' Each is its own column, so searching for Value alone does not single one out.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_VALUE As String = "Value"
    Friend Const PFL_ALL_CENSUS_COLTS As String = "Colts"
    Friend Const PFL_ALL_CENSUS_PIGS As String = "Pigs"
    ''' <summary>
    ''' ValueLiveStock writes Stock with a capital S, as the US LiveStock_ columns do. It has no
    ''' counterpart in the document and substitute sets, whose livestock columns run from Pigs
    ''' straight to Butter.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_VALUELIVESTOCK As String = "ValueLiveStock"
    Friend Const PFL_ALL_CENSUS_BUTTER As String = "Butter"
    Friend Const PFL_ALL_CENSUS_CHEESE As String = "Cheese"
    Friend Const PFL_ALL_CENSUS_BEEF As String = "Beef"
    Friend Const PFL_ALL_CENSUS_PORK As String = "Pork"
    ''' <summary>
    ''' The three fish columns share the Fish_ prefix. The species columns in the Shipping_ block
    ''' further down are separate strings.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FISHDRIED As String = "Fish_Dried"
    Friend Const PFL_ALL_CENSUS_FISHSALTED As String = "Fish_Salted"
    Friend Const PFL_ALL_CENSUS_FISHFRESH As String = "Fish_Fresh"
    ''' <summary>
    ''' Minerals_Kept opens the mineral block this set shares with the document and substitute sets.
    ''' The longer Mineral_ list further down, from Mineral_Gold onward, is not in those two sets.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MINERALSKEPT As String = "Minerals_Kept"
    ''' <summary>
    ''' This block mixes a plural Minerals_ prefix (Minerals_Kept, Minerals_Value1,
    ''' Minerals_Value2, Minerals_Value3) with a singular Mineral_ prefix (Mineral_Cooper,
    ''' Mineral_Value, Mineral_Iron). Each string must keep the form its column has.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MINERALSVALUE1 As String = "Minerals_Value1"
    ''' <summary>
    ''' Mineral_Cooper is also named by PFL_ALL_CENSUS_MINERALCOOPER further down. Two constants
    ''' hold the same column, so editing one leaves the other pointing at the old name.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MINERALSCOOPER As String = "Mineral_Cooper"
    Friend Const PFL_ALL_CENSUS_MINERALSVALUE As String = "Mineral_Value"
    ''' <summary>
    ''' Mineral_Iron is also named by PFL_ALL_CENSUS_MINERALIRON further down. Both constants
    ''' must stay equal while they name the same column.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MINERALSIRON As String = "Mineral_Iron"
    Friend Const PFL_ALL_CENSUS_MINERALSVALUE2 As String = "Minerals_Value2"
    Friend Const PFL_ALL_CENSUS_MINERALSVALUE3 As String = "Minerals_Value3"
    ''' <summary>
    ''' ProduceOrchards is also the last column of the document and substitute sets. The run from
    ''' Lot to here is therefore the part of this set those two follow most closely.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_PRODUCEORCHARDS As String = "ProduceOrchards"
    ''' <summary>
    ''' The value is Concesion, with one s. The Canada set uses the identical string, so a lookup
    ''' spelled any other way matches neither table.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_CONCESION As String = "Concesion"
    Friend Const PFL_ALL_CENSUS_LOTOFPART As String = "LotOfPart"
    Friend Const PFL_ALL_CENSUS_AGEATDEATH1860 As String = "AgeAtDeath_1860"
    ''' <summary>
    ''' PrePage and PreLine are separate from Page and Line in the common block and hold their own
    ''' values.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_PREPAGE As String = "PrePage"
    Friend Const PFL_ALL_CENSUS_PRELINE As String = "PreLine"
    ''' <summary>
    ''' The Occupied_ block has eight columns, from Occupied_Range to Occupied_AcresGardens.
    ''' Occupied_Range and Occupied_Lot are separate from the plain Range and Lot above.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_OCCUPIED_RANGE As String = "Occupied_Range"
    Friend Const PFL_ALL_CENSUS_OCCUPIED_LOT As String = "Occupied_Lot"
    Friend Const PFL_ALL_CENSUS_OCCUPIED_OWNER As String = "Occupied_Owner"
    Friend Const PFL_ALL_CENSUS_OCCUPIED_ACRES As String = "Occupied_Acres"
    Friend Const PFL_ALL_CENSUS_OCCUPIED_ACRESIMPROVED As String = "Occupied_AcresImproved"
    ''' <summary>
    ''' The constant name puts an underscore between ACRES and PASTURE, but the value,
    ''' Occupied_AcresPasture, runs the two words together like the other Occupied_Acres columns.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_OCCUPIED_ACRES_PASTURE As String = "Occupied_AcresPasture"
    Friend Const PFL_ALL_CENSUS_OCCUPIED_ACRESSALT As String = "Occupied_AcresSalt"
    Friend Const PFL_ALL_CENSUS_OCCUPIED_ACRESGARDENS As String = "Occupied_AcresGardens"
    ''' <summary>
    ''' The Field_ block has twenty columns, and Field_Acres and Field_Acres2 are two of them. Its
    ''' crop names overlap the crop pairs above (Field_Barley beside Barley_Acres and
    ''' Barley_Bushles, for example), but no string is shared between the two groups.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FIELD_ACRES As String = "Field_Acres"
    Friend Const PFL_ALL_CENSUS_FIELD_SPRING As String = "Field_Spring"
    Friend Const PFL_ALL_CENSUS_FIELD_FALL As String = "Field_Fall"
    Friend Const PFL_ALL_CENSUS_FIELD_BARLEY As String = "Field_Barley"
    Friend Const PFL_ALL_CENSUS_FIELD_OATS As String = "Field_Oats"
    Friend Const PFL_ALL_CENSUS_FIELD_RYE As String = "Field_Rye"
    Friend Const PFL_ALL_CENSUS_FIELD_PEAS As String = "Field_Peas"
    Friend Const PFL_ALL_CENSUS_FIELD_BEANS As String = "Field_Beans"
    Friend Const PFL_ALL_CENSUS_FIELD_BUCK As String = "Field_Buck"
    Friend Const PFL_ALL_CENSUS_FIELD_CORN As String = "Field_Corn"
    ''' <summary>
    ''' Inside the Field_ block, potatoes get two columns, Field_PotatoesAcres and
    ''' Field_PotatoesBushles, with no underscore between crop and unit. The second constant name
    ''' drops the S of POTATOES, but its value keeps it.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FIELD_POTATOESACRES As String = "Field_PotatoesAcres"
    Friend Const PFL_ALL_CENSUS_FIELD_POTATOEBUSHLES As String = "Field_PotatoesBushles"
    Friend Const PFL_ALL_CENSUS_FIELD_TURNIPS As String = "Field_Turnips"
    Friend Const PFL_ALL_CENSUS_FIELD_MANGEL As String = "Field_Mangel"
    Friend Const PFL_ALL_CENSUS_FIELD_CARROTS As String = "Field_Carrots"
    Friend Const PFL_ALL_CENSUS_FIELD_ACRES2 As String = "Field_Acres2"
    Friend Const PFL_ALL_CENSUS_FIELD_TONS As String = "Field_Tons"
    Friend Const PFL_ALL_CENSUS_FIELD_GRASS As String = "Field_Grass"
    Friend Const PFL_ALL_CENSUS_FIELD_FLAX As String = "Field_Flax"
    Friend Const PFL_ALL_CENSUS_FIELD_OTHERFLAX As String = "Field_OtherFlax"
    ''' <summary>
    ''' Six Plant_ columns follow: Hops, Tobacco, Grapes, Apples, Pears and Maple, each after the
    ''' Plant_ prefix.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_PLANT_HOPS As String = "Plant_Hops"
    Friend Const PFL_ALL_CENSUS_PLANT_TOBACCO As String = "Plant_Tobacco"
    Friend Const PFL_ALL_CENSUS_PLANT_GRAPES As String = "Plant_Grapes"
    Friend Const PFL_ALL_CENSUS_PLANT_APPLES As String = "Plant_Apples"
    Friend Const PFL_ALL_CENSUS_PLANT_PEARS As String = "Plant_Pears"
    Friend Const PFL_ALL_CENSUS_PLANT_MAPLE As String = "Plant_Maple"
    ''' <summary>
    ''' The Stock_ block has twenty-seven columns, from Stock_HorsesOver3 to Stock_Martins.
    ''' Stock_Colts, Stock_Sheep, Stock_Butter, Stock_Cheese and Stock_Wool are separate from the
    ''' bare Colts, Sheep, Butter, Cheese and Wool columns above.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_STOCK_HORSESOVER3 As String = "Stock_HorsesOver3"
    Friend Const PFL_ALL_CENSUS_STOCK_COLTS As String = "Stock_Colts"
    Friend Const PFL_ALL_CENSUS_STOCK_WORKING As String = "Stock_Working"
    Friend Const PFL_ALL_CENSUS_STOCK_MILCH As String = "Stock_Milch"
    Friend Const PFL_ALL_CENSUS_STOCK_CATTLE As String = "Stock_Cattle"
    Friend Const PFL_ALL_CENSUS_STOCK_SHEEP As String = "Stock_Sheep"
    Friend Const PFL_ALL_CENSUS_STOCK_SWINE As String = "Stock_Swine"
    Friend Const PFL_ALL_CENSUS_STOCK_HIVES As String = "Stock_Hives"
    Friend Const PFL_ALL_CENSUS_STOCK_CATTLEKILLED As String = "Stock_CattleKilled"
    Friend Const PFL_ALL_CENSUS_STOCK_SHEEPKILLED As String = "Stock_SheepKilled"
    Friend Const PFL_ALL_CENSUS_STOCK_SWINEKILLED As String = "Stock_SwineKilled"
    Friend Const PFL_ALL_CENSUS_STOCK_BUTTER As String = "Stock_Butter"
    Friend Const PFL_ALL_CENSUS_STOCK_CHEESE As String = "Stock_Cheese"
    Friend Const PFL_ALL_CENSUS_STOCK_HONEY As String = "Stock_Honey"
    Friend Const PFL_ALL_CENSUS_STOCK_WOOL As String = "Stock_Wool"
    Friend Const PFL_ALL_CENSUS_STOCK_CLOTH As String = "Stock_Cloth"
    Friend Const PFL_ALL_CENSUS_STOCK_LINEN As String = "Stock_Linen"
    Friend Const PFL_ALL_CENSUS_STOCK_SKINS As String = "Stock_Skins"
    Friend Const PFL_ALL_CENSUS_STOCK_MUSK As String = "Stock_Musk"
    ''' <summary>
    ''' The value is Stock_Minsk, and the constant name carries the same letters, so a search on
    ''' either form finds this column.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_STOCK_MINSK As String = "Stock_Minsk"
    Friend Const PFL_ALL_CENSUS_STOCK_OTTERS As String = "Stock_Otters"
    Friend Const PFL_ALL_CENSUS_STOCK_SEALS As String = "Stock_Seals"
    Friend Const PFL_ALL_CENSUS_STOCK_FOXES As String = "Stock_Foxes"
    Friend Const PFL_ALL_CENSUS_STOCK_BEARS As String = "Stock_Bears"
    Friend Const PFL_ALL_CENSUS_STOCK_MOOSE As String = "Stock_Moose"
    Friend Const PFL_ALL_CENSUS_STOCK_FURS As String = "Stock_Furs"
    Friend Const PFL_ALL_CENSUS_STOCK_MARTINS As String = "Stock_Martins"
    ''' <summary>
    ''' RS_ has five columns: Total, Town, Dwelling, Warehouse and Barns. The REOwned_ and
    ''' REOtherwise_ groups further down have seven each. They use Stores where RS_ has Warehouse,
    ''' and they add Silos and a manufacturing column.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_RS_TOTAL As String = "RS_Total"
    Friend Const PFL_ALL_CENSUS_RS_TOWN As String = "RS_Town"
    Friend Const PFL_ALL_CENSUS_RS_DWELLING As String = "RS_Dwelling"
    Friend Const PFL_ALL_CENSUS_RS_WAREHOUSE As String = "RS_Warehouse"
    Friend Const PFL_ALL_CENSUS_RS_BARNS As String = "RS_Barns"
    ''' <summary>
    ''' INS_ has three columns: INS_ID, INS_Buildings and INS_Inmates. The Houses_ block later has
    ''' Houses_InstitutionID, Houses_Buildings and Houses_Inmates, which parallel them by name but
    ''' are separate columns.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_INS_ID As String = "INS_ID"
    Friend Const PFL_ALL_CENSUS_INS_BUILDINGS As String = "INS_Buildings"
    Friend Const PFL_ALL_CENSUS_INS_INMATES As String = "INS_Inmates"
    ''' <summary>
    ''' VH_ has eight columns, from VH_Carriage to VH_Flanning. Each string, including VH_Trashing
    ''' and VH_Flanning, has to be copied exactly as written.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_VH_CARRIAGE As String = "VH_Carriage"
    Friend Const PFL_ALL_CENSUS_VH_CARS As String = "VH_Cars"
    Friend Const PFL_ALL_CENSUS_VH_PLEASURE As String = "VH_Pleasure"
    Friend Const PFL_ALL_CENSUS_VH_CULTIVATORS As String = "VH_Cultivators"
    Friend Const PFL_ALL_CENSUS_VH_RASPERS As String = "VH_Raspers"
    Friend Const PFL_ALL_CENSUS_VH_HORSE As String = "VH_Horse"
    Friend Const PFL_ALL_CENSUS_VH_TRASHING As String = "VH_Trashing"
    Friend Const PFL_ALL_CENSUS_VH_FLANNING As String = "VH_Flanning"
    Friend Const PFL_ALL_CENSUS_MW As String = "MW"
    ''' <summary>
    ''' Married is a separate column from MarriedMonth further down and from MartialStatus in the
    ''' common block. The US set also declares Married with this same string.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MARRIED As String = "Married"
    Friend Const PFL_ALL_CENSUS_SCHOOL As String = "School"
    ''' <summary>
    ''' Deaf, Blind and Mind stand beside Disability and Infirmities as separate columns. The UK set
    ''' declares its own Blind, and the US PFL_US_ block repeats both Blind and Deaf.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_DEAF As String = "Deaf"
    Friend Const PFL_ALL_CENSUS_BLIND As String = "Blind"
    Friend Const PFL_ALL_CENSUS_MIND As String = "Mind"
    ''' <summary>
    ''' The column is EhtnicOrigin, spelled that way in both the constant name and the value.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_EHTNICOROGIN As String = "EhtnicOrigin"
    ''' <summary>
    ''' House is a single column, distinct from the eight Houses_ columns below. The US set declares
    ''' House with the same string and also has a separate Houses column under PFL_US_.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_HOUSE As String = "House"
    Friend Const PFL_ALL_CENSUS_FARM As String = "Farm"
    ''' <summary>
    ''' FixedCapital and FloatingCapital are two separate columns. The US set has a single Capital
    ''' column, which is a different string from both.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FIXEDCAPITAL As String = "FixedCapital"
    Friend Const PFL_ALL_CENSUS_FLOATINGCAPITAL As String = "FloatingCapital"
    ''' <summary>
    ''' The Employed_ block has six columns. Employed_MonthOperation spells Operation this way,
    ''' while the US set's column is MonthOparation. They belong to different tables, and neither
    ''' string finds the other.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_EMPLOYED_MONTHOPERATION As String = "Employed_MonthOperation"
    Friend Const PFL_ALL_CENSUS_EMPLOYED_MALEOVER16 As String = "Employed_MaleOver16"
    Friend Const PFL_ALL_CENSUS_EMPLOYED_FEMALEOVER16 As String = "Employed_FemaleOver16"
    Friend Const PFL_ALL_CENSUS_EMPLOYED_BOYSUNDER16 As String = "Employed_BoysUnder16"
    Friend Const PFL_ALL_CENSUS_EMPLOYED_GIRLSUNDER16 As String = "Employed_GirlsUnder16"
    ''' <summary>
    ''' The value is Employed_Payed, which matches the constant name letter for letter.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_EMPLOYED_PAYED As String = "Employed_Payed"
    ''' <summary>
    ''' MovingPower_ has Kind and Force. The US set uses different strings, Motive_Kind and
    ''' Motive_Horsepower, so code built from these names does not reach the US columns.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MOVINGPOWER_KIND As String = "MovingPower_Kind"
    Friend Const PFL_ALL_CENSUS_MOVINGPOWER_FORCE As String = "MovingPower_Force"
    ''' <summary>
    ''' Raw_ here has Raw_Kind, Raw_Quantities and Raw_Value. The US Raw_ columns are Raw_Materials,
    ''' Raw_Kinds, Raw_Values and Raw_Power, so only the prefix is shared between the two sets.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_RAW_KIND As String = "Raw_Kind"
    Friend Const PFL_ALL_CENSUS_RAW_QUANTITIES As String = "Raw_Quantities"
    Friend Const PFL_ALL_CENSUS_RAW_VALUE As String = "Raw_Value"
    Friend Const PFL_ALL_CENSUS_PRODUCTS_KIND As String = "Products_Kind"
    Friend Const PFL_ALL_CENSUS_PRODUCTS_QUANTITIES As String = "Products_Quantities"
    ''' <summary>
    ''' The constant name says VALUES, but the value is the singular Products_Value. The US set's
    ''' Production_Values is a different column in a different table.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_PRODUCTS_VALUES As String = "Products_Value"
    ''' <summary>
    ''' BornLast12Month, DeathMonth and MarriedMonth are declared together. Month columns are not
    ''' named one way across this class: DeathMonth and MarriedMonth here, MonthOfDeath, MonthBornID
    ''' and MonthMarriedID in the US set, and BirthMonth in both.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_BORNLAST12MONTH As String = "BornLast12Month"
    Friend Const PFL_ALL_CENSUS_DEATHMONTH As String = "DeathMonth"
    Friend Const PFL_ALL_CENSUS_MARRIEDMONTH As String = "MarriedMonth"
    ''' <summary>
    ''' Vessels is a single column. Shipping_VesselsNum and Shipping_VesselsMen further down are
    ''' separate columns.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_VESSELS As String = "Vessels"
    Friend Const PFL_ALL_CENSUS_CONSTRUCTION As String = "Construction"
    ''' <summary>
    ''' Inhabited and Uninhabited are two columns. The UK set uses HouseInh and HouseUnInh instead,
    ''' and this set's Houses_ block adds Houses_Inhabited and Houses_Vacant.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_INHABITED As String = "Inhabited"
    Friend Const PFL_ALL_CENSUS_UNINHABITED As String = "Uninhabited"
    ''' <summary>
    ''' Families is distinct from FamilyNo, Fam and Houses_Families, all of which are also columns
    ''' of this set.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FAMILIES As String = "Families"
    ''' <summary>
    ''' Father_PlaceBorn and Mother_PlaceBorn have an underscore after the parent. The US set uses
    ''' six other strings: FatherBorn, MotherBorn, FatherBornB, MotherBornB, FatherPlace and
    ''' MotherPlace.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FATHERPLACEBORN As String = "Father_PlaceBorn"
    Friend Const PFL_ALL_CENSUS_MOTHERPLACEBORN As String = "Mother_PlaceBorn"
    Friend Const PFL_ALL_CENSUS_FRENCHCANADIAN As String = "FrenchCanadian"
    ''' <summary>
    ''' The Forest_ block has seventeen columns, from Forest_White to Forest_Finewood, and every
    ''' value carries the Forest_ prefix with an underscore.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FORESTWHITE As String = "Forest_White"
    Friend Const PFL_ALL_CENSUS_FORESTRED As String = "Forest_Red"
    Friend Const PFL_ALL_CENSUS_FORESTSQUARE As String = "Forest_Square"
    Friend Const PFL_ALL_CENSUS_FORESTSIDED As String = "Forest_Sided"
    Friend Const PFL_ALL_CENSUS_FORESTBIRCH As String = "Forest_Birch"
    Friend Const PFL_ALL_CENSUS_FORESTELM As String = "Forest_Elm"
    Friend Const PFL_ALL_CENSUS_FORESTBLACK As String = "Forest_Black"
    Friend Const PFL_ALL_CENSUS_FORESTOTHER As String = "Forest_Other"
    ''' <summary>
    ''' The constant name carries an extra N; the column is Forest_Hickory.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FORESTNHICKORY As String = "Forest_Hickory"
    Friend Const PFL_ALL_CENSUS_FORESTOTHERSQUARE As String = "Forest_OtherSquare"
    Friend Const PFL_ALL_CENSUS_FORESTPINE As String = "Forest_Pine"
    Friend Const PFL_ALL_CENSUS_FORESTSPRUCE As String = "Forest_Spruce"
    ''' <summary>
    ''' Forest_Sparce and Forest_Spruce are two separate columns declared next to each other, and
    ''' each constant must keep its own string.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_FORESTSPARCE As String = "Forest_Sparce"
    Friend Const PFL_ALL_CENSUS_FORESTSTAVES As String = "Forest_Staves"
    Friend Const PFL_ALL_CENSUS_FORESTLATH As String = "Forest_Lath"
    Friend Const PFL_ALL_CENSUS_FORESTTANBARK As String = "Forest_Tanbark"
    Friend Const PFL_ALL_CENSUS_FORESTFINEWOOD As String = "Forest_Finewood"
    ''' <summary>
    ''' The Shipping_ block has thirty-one columns, from Shipping_SteamShares to Shipping_FishOil,
    ''' and every value starts with Shipping_.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_SHIPPINGSTEAMSHARES As String = "Shipping_SteamShares"
    Friend Const PFL_ALL_CENSUS_SHIPPINGSTEAMTONNAGE As String = "Shipping_SteamTonnage"
    Friend Const PFL_ALL_CENSUS_SHIPPINGSAILINGSHARES As String = "Shipping_SailingShares"
    Friend Const PFL_ALL_CENSUS_SHIPPINGSAILINGTONNAGE As String = "Shipping_SailingTonnage"
    ''' <summary>
    ''' Several constant names in this block leave out SHIPPING (BARGESHARES, BARGESTONNAGE,
    ''' VESSELSNUM, VESSELSMEN, BOATSNUM, BOATSMEN and SHOREMEN), yet every one of their values
    ''' still begins with Shipping_.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_BARGESHARES As String = "Shipping_BargesShares"
    Friend Const PFL_ALL_CENSUS_BARGESTONNAGE As String = "Shipping_BargesTonnage"
    Friend Const PFL_ALL_CENSUS_VESSELSNUM As String = "Shipping_VesselsNum"
    Friend Const PFL_ALL_CENSUS_VESSELSMEN As String = "Shipping_VesselsMen"
    Friend Const PFL_ALL_CENSUS_BOATSNUM As String = "Shipping_BoatsNum"
    Friend Const PFL_ALL_CENSUS_BOATSMEN As String = "Shipping_BoatsMen"
    Friend Const PFL_ALL_CENSUS_SHOREMEN As String = "Shipping_Shoremen"
    Friend Const PFL_ALL_CENSUS_SHIPPINGNETS As String = "Shipping_Nets"
    Friend Const PFL_ALL_CENSUS_SHIPPINGWEIR As String = "Shipping_Weir"
    Friend Const PFL_ALL_CENSUS_SHIPPINGCOD As String = "Shipping_Cod"
    Friend Const PFL_ALL_CENSUS_SHIPPINGHADDOCK As String = "Shipping_Haddock"
    Friend Const PFL_ALL_CENSUS_SHIPPINGSOUNDS As String = "Shipping_Sounds"
    Friend Const PFL_ALL_CENSUS_SHIPPINGHERRINGS As String = "Shipping_Herrings"
    Friend Const PFL_ALL_CENSUS_SHIPPINGGAS As String = "Shipping_Gas"
    Friend Const PFL_ALL_CENSUS_SHIPPINGMACKEREL As String = "Shipping_Mackerel"
    ''' <summary>
    ''' The constant name ends in SARDINED, while the value is Shipping_Sardines.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_SHIPPINGSARDINED As String = "Shipping_Sardines"
    Friend Const PFL_ALL_CENSUS_SHIPPINGHALIBUT As String = "Shipping_Halibut"
    Friend Const PFL_ALL_CENSUS_SHIPPINGSALMON As String = "Shipping_Salmon"
    Friend Const PFL_ALL_CENSUS_SHIPPINGSHAD As String = "Shipping_Shad"
    Friend Const PFL_ALL_CENSUS_SHIPPINGEELS As String = "Shipping_Eels"
    Friend Const PFL_ALL_CENSUS_SHIPPINGWHITEFISH As String = "Shipping_WhiteFish"
    Friend Const PFL_ALL_CENSUS_SHIPPINGTROUT As String = "Shipping_Trout"
    Friend Const PFL_ALL_CENSUS_SHIPPINGOTHERFISHES As String = "Shipping_OtherFishes"
    Friend Const PFL_ALL_CENSUS_SHIPPINGROES As String = "Shipping_Roes"
    Friend Const PFL_ALL_CENSUS_SHIPPINGOYSTERS As String = "Shipping_Oysters"
    Friend Const PFL_ALL_CENSUS_SHIPPINGCODLIVEROIL As String = "Shipping_CodLiverOil"
    Friend Const PFL_ALL_CENSUS_SHIPPINGFISHOIL As String = "Shipping_FishOil"
    ''' <summary>
    ''' Every value from Mineral_Gold to Mineral_Roofing uses the singular Mineral_ prefix,
    ''' including those whose constant names are written MINRAL, MINARAL or MINAREAL.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MINERALGOLD As String = "Mineral_Gold"
    Friend Const PFL_ALL_CENSUS_MINERALSILVER As String = "Mineral_Silver"
    ''' <summary>
    ''' This is the same string as PFL_ALL_CENSUS_MINERALSCOOPER. A Const is fixed at compile time
    ''' and its value is substituted wherever it is used, so either name reaches the same column.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MINERALCOOPER As String = "Mineral_Cooper"
    Friend Const PFL_ALL_CENSUS_MINERALIRON As String = "Mineral_Iron"
    Friend Const PFL_ALL_CENSUS_MINERALPETRIES As String = "Mineral_Petries"
    Friend Const PFL_ALL_CENSUS_MINERALMANGANESE As String = "Mineral_Manganese"
    Friend Const PFL_ALL_CENSUS_MINERALLEAD As String = "Mineral_Lead"
    ''' <summary>
    ''' The constant name is written MINRALCOAL, and code has to refer to it by that exact
    ''' identifier; its value is Mineral_Coal.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MINRALCOAL As String = "Mineral_Coal"
    Friend Const PFL_ALL_CENSUS_MINERALPEAT As String = "Mineral_Peat"
    ''' <summary>
    ''' The value is Mineral_Plumbango, and it has to be kept exactly as written for the column to
    ''' match.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MINERALPLUMBANGO As String = "Mineral_Plumbango"
    Friend Const PFL_ALL_CENSUS_MINARALGYPSUM As String = "Mineral_Gypsum"
    ''' <summary>
    ''' The column is stored as Mineral_Phoshpate. A query or lookup written with a different
    ''' spelling will not find it.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MINARALPHOSPHATE As String = "Mineral_Phoshpate"
    Friend Const PFL_ALL_CENSUS_MINAREALMICA As String = "Mineral_Mica"
    Friend Const PFL_ALL_CENSUS_MINARALCRUDE As String = "Mineral_Crude"
    Friend Const PFL_ALL_CENSUS_MINERALSALT As String = "Mineral_Salt"
    Friend Const PFL_ALL_CENSUS_MINERALGRAINED As String = "Mineral_Grained"
    ''' <summary>
    ''' The constant name is plural, MINERALBUILDINGS, but the value is singular, Mineral_Building.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MINERALBUILDINGS As String = "Mineral_Building"
    Friend Const PFL_ALL_CENSUS_MINERALROOFING As String = "Mineral_Roofing"
    ''' <summary>
    ''' The constant name is HABILITIATION, while its value is Habilitation.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_HABILITIATION As String = "Habilitation"
    ''' <summary>
    ''' There are eight Houses_ columns, from Houses_InConstruction to Houses_Rooms. Houses_Rooms is
    ''' separate from the plain Rooms column further down.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_HOUSES_INCONSTRUCTION As String = "Houses_InConstruction"
    Friend Const PFL_ALL_CENSUS_HOUSES_INMATES As String = "Houses_Inmates"
    Friend Const PFL_ALL_CENSUS_HOUSES_VACANT As String = "Houses_Vacant"
    Friend Const PFL_ALL_CENSUS_HOUSES_INHABITED As String = "Houses_Inhabited"
    Friend Const PFL_ALL_CENSUS_HOUSES_INSTITUTIONID As String = "Houses_InstitutionID"
    Friend Const PFL_ALL_CENSUS_HOUSES_BUILDINGS As String = "Houses_Buildings"
    Friend Const PFL_ALL_CENSUS_HOUSES_FAMILIES As String = "Houses_Families"
    Friend Const PFL_ALL_CENSUS_HOUSES_ROOMS As String = "Houses_Rooms"
    ''' <summary>
    ''' REOwned_ and REOtherwise_ use the same seven suffixes in the same order: Total, Town,
    ''' Dwelling, Stores, Barns, Silos and a manufacturing column. Apart from the prefix, only the
    ''' two manufacturing strings differ.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_REOWNED_TOTAL As String = "REOwned_Total"
    Friend Const PFL_ALL_CENSUS_REOWNED_TOWN As String = "REOwned_Town"
    Friend Const PFL_ALL_CENSUS_REOWNED_DWELLING As String = "REOwned_Dwelling"
    Friend Const PFL_ALL_CENSUS_REOWNED_STORES As String = "REOwned_Stores"
    Friend Const PFL_ALL_CENSUS_REOWNED_BARNS As String = "REOwned_Barns"
    Friend Const PFL_ALL_CENSUS_REOWNED_SILOS As String = "REOwned_Silos"
    ''' <summary>
    ''' The owned set spells this column REOwned_Manifacturing. The matching
    ''' REOtherwise_Manufacturing below is spelled differently, so the two strings cannot be
    ''' produced from one pattern.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_REOWNED_MANUFACTURING As String = "REOwned_Manifacturing"
    Friend Const PFL_ALL_CENSUS_REOTHERWISE_TOTAL As String = "REOtherwise_Total"
    Friend Const PFL_ALL_CENSUS_REOTHERWISE_TOWN As String = "REOtherwise_Town"
    Friend Const PFL_ALL_CENSUS_REOTHERWISE_DWELLING As String = "REOtherwise_Dwelling"
    Friend Const PFL_ALL_CENSUS_REOTHERWISE_STORES As String = "REOtherwise_Stores"
    Friend Const PFL_ALL_CENSUS_REOTHERWISE_BARNS As String = "REOtherwise_Barns"
    Friend Const PFL_ALL_CENSUS_REOTHERWISE_SILOS As String = "REOtherwise_Silos"
    ''' <summary>
    ''' Spelled Manufacturing, unlike REOwned_Manifacturing above. Each value matches its own
    ''' column.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_REOTHERWISE_MANUFACTURING As String = "REOtherwise_Manufacturing"
    ''' <summary>
    ''' Church_ has three columns and SundaySchool_ has three more. Church_ReligionID and
    ''' SundaySchool_ReligionID are both separate from ReligionID in the common block.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_CHURCH_RELIGIONID As String = "Church_ReligionID"
    Friend Const PFL_ALL_CENSUS_CHURCH_COMMUNICANTS As String = "Church_Communicants"
    Friend Const PFL_ALL_CENSUS_CHURCH_CAPACITY As String = "Church_Capacity"
    Friend Const PFL_ALL_CENSUS_SUNDAYSCHOOL_RELIGIONID As String = "SundaySchool_ReligionID"
    Friend Const PFL_ALL_CENSUS_SUNDAYSCHOOL_OFFICERS As String = "SundaySchool_Officers"
    Friend Const PFL_ALL_CENSUS_SUNDAYSCHOOL_SCHOLARS As String = "SundaySchool_Scholars"
    ''' <summary>
    ''' PublicSchool_ has six columns. Its date, like the Enumerated_ date below, is held as _Day,
    ''' _MonthID and _Year, with MonthID where the common block uses Month.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_PUBLICSCHOOL_ROOMS As String = "PublicSchool_Rooms"
    Friend Const PFL_ALL_CENSUS_PUBLICSCHOOL_TEACHERS As String = "PublicSchool_Teachers"
    Friend Const PFL_ALL_CENSUS_PUBLICSCHOOL_SCHOLARS As String = "PublicSchool_Scholars"
    Friend Const PFL_ALL_CENSUS_PUBLICSCHOOL_DAY As String = "PublicSchool_Day"
    Friend Const PFL_ALL_CENSUS_PUBLICSCHOOL_MONTHID As String = "PublicSchool_MonthID"
    Friend Const PFL_ALL_CENSUS_PUBLICSCHOOL_YEAR As String = "PublicSchool_Year"
    ''' <summary>
    ''' Reason is a single column, declared between the school group and the enumeration group.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_REASON As String = "Reason"
    ''' <summary>
    ''' Enumerated_Day, Enumerated_MonthID and Enumerated_Year make a second three-part date,
    ''' separate from Day, Month and Year in the common block.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_ENUMERATED_DAY As String = "Enumerated_Day"
    Friend Const PFL_ALL_CENSUS_ENUMERATED_MONTHID As String = "Enumerated_MonthID"
    Friend Const PFL_ALL_CENSUS_ENUMERATED_YEAR As String = "Enumerated_Year"
    ''' <summary>
    ''' DW and Fam are separate columns from DwellingNo and FamilyNo near the top of this list.
    ''' Both pairs exist in the table and are not the same value under two names.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_DW As String = "DW"
    Friend Const PFL_ALL_CENSUS_FAM As String = "Fam"
    ''' <summary>
    ''' The column is YearImmigranted, the same string the Canada and US sets use.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_YEARIMIGRANTED As String = "YearImmigranted"
    ''' <summary>
    ''' YearNat has no matching string in the US set, which uses YearUS, Naturalization and Nat.
    ''' YearImmigranted above is the one string of this kind shared by both sets.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_YEARNAT As String = "YearNat"
    ''' <summary>
    ''' Origin is a separate column from EhtnicOrigin above.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_ORIGIN As String = "Origin"
    ''' <summary>
    ''' OwnMeans, Employers, Employee, OwnAccount and WorkingTrade are five separate columns. The UK
    ''' set has a singular Employer and its own Employee.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_OWNMEANS As String = "OwnMeans"
    Friend Const PFL_ALL_CENSUS_EMPLOYERS As String = "Employers"
    Friend Const PFL_ALL_CENSUS_EMPLOYEE As String = "Employee"
    Friend Const PFL_ALL_CENSUS_OWNACCOUNT As String = "OwnAccount"
    Friend Const PFL_ALL_CENSUS_WORKINGTRADE As String = "WorkingTrade"
    ''' <summary>
    ''' MonthFactory, MonthHome and MonthOther join Month directly to the next word, unlike the
    ''' _MonthID columns above, which use an underscore.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MONTHFACTORY As String = "MonthFactory"
    Friend Const PFL_ALL_CENSUS_MONTHHOME As String = "MonthHome"
    Friend Const PFL_ALL_CENSUS_MONTHOTHER As String = "MonthOther"
    ''' <summary>
    ''' Earnings, ExtraEarnings and TotalEarnings further down are three separate columns.
    ''' TotalEarnings is declared under the constant name TOTALEARNING.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_EARNINGS As String = "Earnings"
    Friend Const PFL_ALL_CENSUS_EXTRAEARNINGS As String = "ExtraEarnings"
    Friend Const PFL_ALL_CENSUS_SM As String = "SM"
    ''' <summary>
    ''' Read and Write are separate from ReadWrite further down. The Ireland and US sets also
    ''' declare Read and Write with these strings, and the US set has its own ReadWrite.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_READ As String = "Read"
    Friend Const PFL_ALL_CENSUS_WRITE As String = "Write"
    ''' <summary>
    ''' English, French and MotherTongue are three columns. The US PFL_US_ block repeats English and
    ''' MotherTongue and adds FatherTongue and Language, and the UK set also has Language.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_ENGLISH As String = "English"
    Friend Const PFL_ALL_CENSUS_FRENCH As String = "French"
    Friend Const PFL_ALL_CENSUS_MOTHERTONGUE As String = "MotherTongue"
    ''' <summary>
    ''' Infirmities is declared with this same string in the Ireland set.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_INFIRMITIES As String = "Infirmities"
    Friend Const PFL_ALL_CENSUS_POSTOFFICE As String = "PostOffice"
    ''' <summary>
    ''' Cows and Cattle are separate from MilchCows, MeatCattle, Stock_Milch and Stock_Cattle, all
    ''' of which are also in this set.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_COWS As String = "Cows"
    Friend Const PFL_ALL_CENSUS_CATTLE As String = "Cattle"
    ''' <summary>
    ''' Section, Township and Meridian are three columns. The document and substitute sets use
    ''' Section, SectionNo and TownshipNo, so the Township string matches no column in those two
    ''' sets.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_SECTION As String = "Section"
    Friend Const PFL_ALL_CENSUS_TOWNSHIP As String = "Township"
    Friend Const PFL_ALL_CENSUS_MERIDIAN As String = "Meridian"
    ''' <summary>
    ''' Status is also a column in the UK and US sets, under the same string.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_STATUS As String = "Status"
    ''' <summary>
    ''' BirthYear is also declared in the document and substitute sets with this string.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_BIRTHYEAR As String = "BirthYear"
    ''' <summary>
    ''' Industry also appears in the document, substitute and UK sets and under PFL_US_. The US
    ''' block has a separate UsualIndustry column as well.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_INDUSTRY As String = "Industry"
    Friend Const PFL_ALL_CENSUS_OTHERWORK As String = "OtherWork"
    ''' <summary>
    ''' The value is MicianIndian, and it has to be kept exactly as written.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_MICIANINDIAN As String = "MicianIndian"
    Friend Const PFL_ALL_CENSUS_RADIO As String = "Radio"
    Friend Const PFL_ALL_CENSUS_CLASSWORKERS As String = "ClassWorkers"
    ''' <summary>
    ''' ReadWrite is a third column beside Read and Write. The US set declares its own ReadWrite
    ''' with this same string.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_READWRITE As String = "ReadWrite"
    Friend Const PFL_ALL_CENSUS_TOTALEARNING As String = "TotalEarnings"
    ''' <summary>
    ''' The column is Ammount, with a double m.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_AMMOUNT As String = "Ammount"
    ''' <summary>
    ''' Rooms is also a UK column with this string. Within this set it is separate from
    ''' Houses_Rooms.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_ROOMS As String = "Rooms"
    Friend Const PFL_ALL_CENSUS_KIND As String = "Kind"
    ''' <summary>
    ''' Residence1935 and Occupationin1935ID carry a year inside the string. The Ireland set's
    ''' Residence is a different column.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_RESIDENCE1935 As String = "Residence1935"
    ''' <summary>
    ''' Race is separate from Color, which is declared earlier in this set.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_RACE As String = "Race"
    Friend Const PFL_ALL_CENSUS_YEARRESIDENCE As String = "YearResidence"
    ''' <summary>
    ''' YearSchool, AgeLeftSchool, IfSchool and MonthSchool sit beside the School column above. The
    ''' US set has School and Schools under different prefixes.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_YEARSCHOOL As String = "YearSchool"
    Friend Const PFL_ALL_CENSUS_AGELEFTSCHOOL As String = "AgeLeftSchool"
    Friend Const PFL_ALL_CENSUS_IFSCHOOL As String = "IfSchool"
    Friend Const PFL_ALL_CENSUS_MONTHSCHOOL As String = "MonthSchool"
    ''' <summary>
    ''' TbLast5Years and TBNow use a different case for the B. Whether a lookup ignores case depends
    ''' on the code that performs it, so copying each string exactly avoids relying on that.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_TBLAST5YEARS As String = "TbLast5Years"
    Friend Const PFL_ALL_CENSUS_TBNOW As String = "TBNow"
    Friend Const PFL_ALL_CENSUS_CHESTXRAY As String = "ChestXRay"
    ''' <summary>
    ''' The value is WeeksUnemployer, spelled the same way as the constant name.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_WEEKSUNEMPLOYER As String = "WeeksUnemployer"
    ''' <summary>
    ''' Wages and Per are declared one after the other. The US set declares Wages twice, under
    ''' PFL_US_CENSUS_WAGES and PFL_US_WAGES, both with this same string.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_WAGES As String = "Wages"
    Friend Const PFL_ALL_CENSUS_PER As String = "Per"
    ''' <summary>
    ''' Occupationin1935ID writes in with a lower-case i. It is the last column of the run the
    ''' Canada set repeats; the Canada set then continues with further columns of its own.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_OCCUPATIONIN1935ID As String = "Occupationin1935ID"

    ''' <summary>
    ''' The all-census table has delete, update, insert and get-by-document queries here, but no
    ''' get-by-ID query constant.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_DELETE As String = "qryPeopleFileLinkAllCensusDelete"
    ''' <summary>
    ''' Update query for this table. Query names here are qryPeopleFileLink, then the set's label,
    ''' then the action, so AllCensus followed by Update gives qryPeopleFileLinkAllCensusUpdate.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_UPDATE As String = "qryPeopleFileLinkAllCensusUpdate"
    ''' <summary>
    ''' The table name is tblPeopleFileLinkAllCensus. Its query names swap tbl for qry and append
    ''' the action word, as in qryPeopleFileLinkAllCensusInsert below.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_TABLE_NAME As String = "tblPeopleFileLinkAllCensus"

    Friend Const PFL_ALL_CENSUS_INSERT As String = "qryPeopleFileLinkAllCensusInsert"
    ''' <summary>
    ''' The GetByDocID ending recurs for every table in this class, with the table label in the
    ''' middle: AllCensus here, and elsewhere UKCensus, FRCensus, FORCensus, CANCensus, USCensus,
    ''' CensusSubst and Document.
    ''' </summary>
    Friend Const PFL_ALL_CENSUS_GET_BY_DOC_ID As String = "qryPeopleFileLinkAllCensusGetByDocID"
    'Document section
    Friend Const PFL_DOCUMENTS_ID As String = "ID"
    ''' <summary>
    ''' The PFL_DOCUMENTS_ set lists the same column strings, in the same order, as the
    ''' PFL_CENSUS_SUBST_ set further down. The two sets differ only in their table and query
    ''' names.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_PersonID As String = "PersonID"
    Friend Const PFL_DOCUMENTS_DocumentID As String = "DocumentID"
    Friend Const PFL_DOCUMENTS_DocumentTypeID As String = "DocumentTypeID"
    Friend Const PFL_DOCUMENTS_Page As String = "Page"
    ''' <summary>
    ''' The first columns match the census sets (ID, PersonID, DocumentID, DocumentTypeID,
    ''' Page), but this set has BusinessName where they have Line.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_BusinessName As String = "BusinessName"
    ''' <summary>
    ''' Day, Month and Year follow BusinessName here, just as they follow Line in the census sets.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_Day As String = "Day"
    Friend Const PFL_DOCUMENTS_Month As String = "Month"
    Friend Const PFL_DOCUMENTS_Year As String = "Year"
    ''' <summary>
    ''' Industry and Remarks are declared early in this set. The all-census set has both strings as
    ''' well, but far apart in its list.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_Industry As String = "Industry"
    Friend Const PFL_DOCUMENTS_Remarks As String = "Remarks"
    Friend Const PFL_DOCUMENTS_SurnameID As String = "SurnameID"
    Friend Const PFL_DOCUMENTS_GivenID As String = "GivenID"
    Friend Const PFL_DOCUMENTS_CityID As String = "CityID"
    ''' <summary>
    ''' This set's place columns are CityID, StateID, StreetID, ParishID, CountryID, CountyID and
    ''' DistrictID, more than any census set. Of the census sets, only the Ireland set also has
    ''' ParishID.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_StateID As String = "StateID"
    Friend Const PFL_DOCUMENTS_StreetID As String = "StreetID"
    Friend Const PFL_DOCUMENTS_ParishID As String = "ParishID"
    Friend Const PFL_DOCUMENTS_CountryID As String = "CountryID"
    Friend Const PFL_DOCUMENTS_CountyID As String = "CountyID"
    Friend Const PFL_DOCUMENTS_DistrictID As String = "DistrictID"
    ''' <summary>
    ''' RoleID and OccupationID are separate columns. The census sets declare OccupationID but have
    ''' no RoleID.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_RoleID As String = "RoleID"
    Friend Const PFL_DOCUMENTS_OccupationID As String = "OccupationID"
    ''' <summary>
    ''' LandDesc, Section, TownshipNo, Range and Acres are declared together. TownshipNo ends in No,
    ''' unlike the Township column in the census sets.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_LandDesc As String = "LandDesc"
    Friend Const PFL_DOCUMENTS_Section As String = "Section"
    Friend Const PFL_DOCUMENTS_TownshipNo As String = "TownshipNo"
    Friend Const PFL_DOCUMENTS_Range As String = "Range"
    ''' <summary>
    ''' Acres is a bare column here, separate from Acres_UnderTotal and the other Acres_ columns
    ''' further down in this same set.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_Acres As String = "Acres"
    ''' <summary>
    ''' Employed, OwnsHome, RentsHome and Boards are four separate columns declared together.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_Employed As String = "Employed"
    Friend Const PFL_DOCUMENTS_OwnsHome As String = "OwnsHome"
    Friend Const PFL_DOCUMENTS_RentsHome As String = "RentsHome"
    Friend Const PFL_DOCUMENTS_Boards As String = "Boards"
    ''' <summary>
    ''' WardNo and PostalCode are declared together. PostalCode is separate from the UK set's
    ''' PostalAddress column.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_WardNo As String = "WardNo"
    Friend Const PFL_DOCUMENTS_PostalCode As String = "PostalCode"
    ''' <summary>
    ''' PlaceNameID is one more place column, alongside CityID, StateID and the others above.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_PlaceNameID As String = "PlaceNameID"
    Friend Const PFL_DOCUMENTS_PhoneNumber As String = "PhoneNumber"
    ''' <summary>
    ''' BirthYear, Sex and Age reuse strings that the census sets also declare.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_BirthYear As String = "BirthYear"
    Friend Const PFL_DOCUMENTS_Sex As String = "Sex"
    Friend Const PFL_DOCUMENTS_Age As String = "Age"
    ''' <summary>
    ''' OnBallotNo, PollTax and Qualification are three separate columns, and none of them appears
    ''' in any census set here.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_OnBallotNo As String = "OnBallotNo"
    Friend Const PFL_DOCUMENTS_PollTax As String = "PollTax"
    Friend Const PFL_DOCUMENTS_Qualification As String = "Qualification"
    ''' <summary>
    ''' LineNo is this set's line column. Unlike the census sets, it is declared far from Page.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_LineNo As String = "LineNo"
    ''' <summary>
    ''' DESC is an SQL keyword. Any SQL text built with this column name has to write it as
    ''' [Desc].
    ''' </summary>
    Friend Const PFL_DOCUMENTS_Desc As String = "Desc"
    ''' <summary>
    ''' This set declares Lot (near the end) and LotNo, Range and RangeNo, and Section and SectionNo
    ''' as separate columns, along with BlockNo and LotSize.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_LotNo As String = "LotNo"
    Friend Const PFL_DOCUMENTS_BlockNo As String = "BlockNo"
    Friend Const PFL_DOCUMENTS_LotSize As String = "LotSize"
    Friend Const PFL_DOCUMENTS_RangeNo As String = "RangeNo"
    Friend Const PFL_DOCUMENTS_SectionNo As String = "SectionNo"
    ''' <summary>
    ''' There are four property columns: PropRealCash, PropPersCash, PropReal and PropPers.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_PropRealCash As String = "PropRealCash"
    Friend Const PFL_DOCUMENTS_PropPersCash As String = "PropPersCash"
    Friend Const PFL_DOCUMENTS_PropReal As String = "PropReal"
    Friend Const PFL_DOCUMENTS_PropPers As String = "PropPers"
    ''' <summary>
    ''' There are seven Tax columns: TaxGen, TaxHigh, TaxElec, TaxOther1 to TaxOther3, and TaxTotal.
    ''' Nothing in this class relates TaxTotal to the others; each is just a column name.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_TaxGen As String = "TaxGen"
    Friend Const PFL_DOCUMENTS_TaxHigh As String = "TaxHigh"
    Friend Const PFL_DOCUMENTS_TaxElec As String = "TaxElec"
    Friend Const PFL_DOCUMENTS_TaxOther1 As String = "TaxOther1"
    Friend Const PFL_DOCUMENTS_TaxOther2 As String = "TaxOther2"
    Friend Const PFL_DOCUMENTS_TaxOther3 As String = "TaxOther3"
    Friend Const PFL_DOCUMENTS_TaxTotal As String = "TaxTotal"
    ''' <summary>
    ''' TownlandID, MapNo, MapRef and ImmedLessorsID are separate columns declared together.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_TownlandID As String = "TownlandID"
    Friend Const PFL_DOCUMENTS_MapNo As String = "MapNo"
    Friend Const PFL_DOCUMENTS_MapRef As String = "MapRef"
    Friend Const PFL_DOCUMENTS_ImmedLessorsID As String = "ImmedLessorsID"
    ''' <summary>
    ''' ContA, ContR and ContP are three columns that differ only in their last letter, so each must
    ''' be copied exactly.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_ContA As String = "ContA"
    Friend Const PFL_DOCUMENTS_ContR As String = "ContR"
    Friend Const PFL_DOCUMENTS_ContP As String = "ContP"
    ''' <summary>
    ''' Land, Build, Rail and Total each come as three columns ending in J, S and D, twelve in all.
    ''' TitheAnn below uses the same three endings, while TitheAcre has only S and D.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_LandJ As String = "LandJ"
    Friend Const PFL_DOCUMENTS_LandS As String = "LandS"
    Friend Const PFL_DOCUMENTS_LandD As String = "LandD"
    Friend Const PFL_DOCUMENTS_BuildJ As String = "BuildJ"
    Friend Const PFL_DOCUMENTS_BuildS As String = "BuildS"
    Friend Const PFL_DOCUMENTS_BuildD As String = "BuildD"
    Friend Const PFL_DOCUMENTS_RailJ As String = "RailJ"
    Friend Const PFL_DOCUMENTS_RailS As String = "RailS"
    Friend Const PFL_DOCUMENTS_RailD As String = "RailD"
    Friend Const PFL_DOCUMENTS_TotalJ As String = "TotalJ"
    Friend Const PFL_DOCUMENTS_TotalS As String = "TotalS"
    Friend Const PFL_DOCUMENTS_TotalD As String = "TotalD"
    ''' <summary>
    ''' There are five tithe columns: TitheAcreS, TitheAcreD, TitheAnnJ, TitheAnnS and TitheAnnD.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_TitheAcreS As String = "TitheAcreS"
    Friend Const PFL_DOCUMENTS_TitheAcreD As String = "TitheAcreD"
    Friend Const PFL_DOCUMENTS_TitheAnnJ As String = "TitheAnnJ"
    Friend Const PFL_DOCUMENTS_TitheAnnS As String = "TitheAnnS"
    Friend Const PFL_DOCUMENTS_TitheAnnD As String = "TitheAnnD"
    ''' <summary>
    ''' Extra1 to Extra5 are five numbered columns, and the set gives them no other names.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_Extra1 As String = "Extra1"
    Friend Const PFL_DOCUMENTS_Extra2 As String = "Extra2"
    Friend Const PFL_DOCUMENTS_Extra3 As String = "Extra3"
    Friend Const PFL_DOCUMENTS_Extra4 As String = "Extra4"
    Friend Const PFL_DOCUMENTS_Extra5 As String = "Extra5"
    Friend Const PFL_DOCUMENTS_UpdateDate As String = "UpdateDate"
    Friend Const PFL_DOCUMENTS_UpdatedBy As String = "UpdatedBy"
    ''' <summary>
    ''' Lot and Acres_UnderTotal begin the block this set shares by value with the all-census farm
    ''' columns. That set begins the same block with Lot, Acres_Total and then Acres_UnderTotal.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_Lot As String = "Lot"
    Friend Const PFL_DOCUMENTS_Acres_UnderTotal As String = "Acres_UnderTotal"
    ''' <summary>
    ''' This table spells the column Acres_UderCrops, likewise Acres_UderPasture and
    ''' Acres_UderOrchard. The census tables use Acres_UnderCrops, Acres_UnderPasture and
    ''' Acres_UnderOrchards. Each set must keep its own table's spelling.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_Acres_UderCrops As String = "Acres_UderCrops"
    Friend Const PFL_DOCUMENTS_Acres_UderPasture As String = "Acres_UderPasture"
    Friend Const PFL_DOCUMENTS_Acres_UderOrchard As String = "Acres_UderOrchard"
    ''' <summary>
    ''' From Acres_Wood down to ProduceOrchards the strings here equal the census ones. What sets
    ''' this block apart is the three Acres_Uder columns above and the absence of Acres_Total and
    ''' ValueLiveStock.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_Acres_Wood As String = "Acres_Wood"
    Friend Const PFL_DOCUMENTS_Acres_CashValueFarm As String = "Acres_CashValueFarm"
    Friend Const PFL_DOCUMENTS_Acres_CashValueFarmImplements As String = "Acres_CashValueFarmImplements"
    Friend Const PFL_DOCUMENTS_Fall_Acres As String = "Fall_Acres"
    Friend Const PFL_DOCUMENTS_Fall_Bushles As String = "Fall_Bushles"
    Friend Const PFL_DOCUMENTS_Spring_Acres As String = "Spring_Acres"
    Friend Const PFL_DOCUMENTS_Spring_Bushles As String = "Spring_Bushles"
    ''' <summary>
    ''' Barley_Acres is declared before Barley_Bushles here, the reverse of the census sets. The
    ''' strings themselves are identical.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_Barley_Acres As String = "Barley_Acres"
    Friend Const PFL_DOCUMENTS_Barley_Bushles As String = "Barley_Bushles"
    Friend Const PFL_DOCUMENTS_Rye_Acres As String = "Rye_Acres"
    Friend Const PFL_DOCUMENTS_Rye_Bushles As String = "Rye_Bushles"
    Friend Const PFL_DOCUMENTS_Peas_Acres As String = "Peas_Acres"
    Friend Const PFL_DOCUMENTS_Peas_Bushles As String = "Peas_Bushles"
    Friend Const PFL_DOCUMENTS_Oats_Acres As String = "Oats_Acres"
    Friend Const PFL_DOCUMENTS_Oats_Bushles As String = "Oats_Bushles"
    Friend Const PFL_DOCUMENTS_Buck_Acres As String = "Buck_Acres"
    Friend Const PFL_DOCUMENTS_Buck_Bushles As String = "Buck_Bushles"
    Friend Const PFL_DOCUMENTS_IndianCorn_Acres As String = "IndianCorn_Acres"
    Friend Const PFL_DOCUMENTS_IndianCorn_Bushles As String = "IndianCorn_Bushles"
    Friend Const PFL_DOCUMENTS_Potatoes_Acres As String = "Potatoes_Acres"
    Friend Const PFL_DOCUMENTS_Potatoes_Bushles As String = "Potatoes_Bushles"
    Friend Const PFL_DOCUMENTS_Turnips_Acres As String = "Turnips_Acres"
    Friend Const PFL_DOCUMENTS_Turnips_Bushles As String = "Turnips_Bushles"
    Friend Const PFL_DOCUMENTS_Mangel_Acres As String = "Mangel_Acres"
    Friend Const PFL_DOCUMENTS_Mangel_Bushles As String = "Mangel_Bushles"
    ''' <summary>
    ''' CarrotsBushels and BeansBushels keep the same form here as in the census sets.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_CarrotsBushels As String = "CarrotsBushels"
    Friend Const PFL_DOCUMENTS_BeansBushels As String = "BeansBushels"
    Friend Const PFL_DOCUMENTS_Hops As String = "Hops"
    Friend Const PFL_DOCUMENTS_Hay As String = "Hay"
    Friend Const PFL_DOCUMENTS_CloverSeed As String = "CloverSeed"
    Friend Const PFL_DOCUMENTS_Flax As String = "Flax"
    Friend Const PFL_DOCUMENTS_Wool As String = "Wool"
    Friend Const PFL_DOCUMENTS_MapleSugar As String = "MapleSugar"
    Friend Const PFL_DOCUMENTS_CiderGal As String = "CiderGal"
    Friend Const PFL_DOCUMENTS_FulledCloth As String = "FulledCloth"
    Friend Const PFL_DOCUMENTS_LinenYards As String = "LinenYards"
    Friend Const PFL_DOCUMENTS_FlannelYards As String = "FlannelYards"
    Friend Const PFL_DOCUMENTS_BullsOxen As String = "BullsOxen"
    Friend Const PFL_DOCUMENTS_Steers As String = "Steers"
    Friend Const PFL_DOCUMENTS_MilchCows As String = "MilchCows"
    Friend Const PFL_DOCUMENTS_Value As String = "Value"
    Friend Const PFL_DOCUMENTS_Colts As String = "Colts"
    Friend Const PFL_DOCUMENTS_Pigs As String = "Pigs"
    Friend Const PFL_DOCUMENTS_Butter As String = "Butter"
    Friend Const PFL_DOCUMENTS_Cheese As String = "Cheese"
    Friend Const PFL_DOCUMENTS_Beef As String = "Beef"
    Friend Const PFL_DOCUMENTS_Pork As String = "Pork"
    Friend Const PFL_DOCUMENTS_Fish_Dried As String = "Fish_Dried"
    Friend Const PFL_DOCUMENTS_Fish_Salted As String = "Fish_Salted"
    Friend Const PFL_DOCUMENTS_Fish_Fresh As String = "Fish_Fresh"
    Friend Const PFL_DOCUMENTS_Minerals_Kept As String = "Minerals_Kept"
    Friend Const PFL_DOCUMENTS_Minerals_Value1 As String = "Minerals_Value1"
    ''' <summary>
    ''' Here Mineral_Cooper and Mineral_Iron each have a single constant, whereas the all-census and
    ''' Canada sets declare each of them twice.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_Mineral_Cooper As String = "Mineral_Cooper"
    Friend Const PFL_DOCUMENTS_Mineral_Value As String = "Mineral_Value"
    Friend Const PFL_DOCUMENTS_Mineral_Iron As String = "Mineral_Iron"
    Friend Const PFL_DOCUMENTS_Minerals_Value2 As String = "Minerals_Value2"
    Friend Const PFL_DOCUMENTS_Minerals_Value3 As String = "Minerals_Value3"
    Friend Const PFL_DOCUMENTS_ProduceOrchards As String = "ProduceOrchards"
    ''' <summary>
    ''' The document table is tblPeopleFileLinkDocument, with Document in the singular, and its
    ''' queries use the same singular label.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_TABLE_NAME As String = "tblPeopleFileLinkDocument"
    ''' <summary>
    ''' Insert query for the document table. This table's query constants are this insert, two
    ''' queries whose names end in GetByDocID, a delete and an update.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_INSERT As String = "qryPeopleFileLinkDocumentInsert"
    Friend Const PFL_DOCUMENTS_GET_BY_DOC_ID As String = "qryPeopleFileLinkDocumentGetByDocID"
    ''' <summary>
    ''' This constant names qryPeopleFileLinkDocumentDetailGetByDocID. That is a different
    ''' stored query from the one PFL_DOCUMENTS_GET_BY_DOC_ID names, even though both names end
    ''' in GetByDocID.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_GET_BY_ID As String = "qryPeopleFileLinkDocumentDetailGetByDocID"
    ''' <summary>
    ''' Delete and update for the document table. With the three above, this table has five query
    ''' constants, as the UK and substitute tables do.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_DELETE As String = "qryPeopleFileLinkDocumentDelete"
    Friend Const PFL_DOCUMENTS_UPDATE As String = "qryPeopleFileLinkDocumentUpdate"

    'UK Census
    Friend Const PFL_UK_CENSUS_ID As String = "ID"
    ''' <summary>
    ''' The UK set opens with the same four columns as every other census set (ID, PersonID,
    ''' DocumentID, DocumentTypeID). The link lists further down name those same four.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_PERSONID As String = "PersonID"
    Friend Const PFL_UK_CENSUS_DOCUMENTID As String = "DocumentID"
    Friend Const PFL_UK_CENSUS_DOCUMENTTYPEID As String = "DocumentTypeID"
    ''' <summary>
    ''' Page is the UK set's only page column. Its position columns are Page, Order and LineNo.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_PAGE As String = "Page"
    ''' <summary>
    ''' ORDER is an SQL keyword. Any SQL text built with this column name has to write it as
    ''' [Order]. The UK table has this column where most other census tables have Line.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_ORDER As String = "Order"
    ''' <summary>
    ''' LocationID is the UK set's one place column; this set has no StreetID or CityID.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_LOCATIONID As String = "LocationID"
    ''' <summary>
    ''' HouseInh and HouseUnInh are a pair of columns. BeingBuilt, UnOcc and UnNotOcc further down
    ''' are further separate columns.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_HOUSEINH As String = "HouseInh"
    Friend Const PFL_UK_CENSUS_HOUSEUNINH As String = "HouseUnInh"
    Friend Const PFL_UK_CENSUS_SURNAMEID As String = "SurnameID"
    Friend Const PFL_UK_CENSUS_GIVENID As String = "GivenID"
    ''' <summary>
    ''' Age, AgeF and AgeM are three columns. AgeF and AgeM differ only in their final letter.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_AGE As String = "Age"
    Friend Const PFL_UK_CENSUS_AGEF As String = "AgeF"
    Friend Const PFL_UK_CENSUS_AGEM As String = "AgeM"
    Friend Const PFL_UK_CENSUS_SEX As String = "Sex"
    Friend Const PFL_UK_CENSUS_OCCUPATIONID As String = "OccupationID"
    ''' <summary>
    ''' BornInSameCountry and BornPlace are two columns. The other census sets use BirthPlace, which
    ''' is a different string from BornPlace.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_BORNINSAMECOUNTRY As String = "BornInSameCountry"
    Friend Const PFL_UK_CENSUS_BORNPLACE As String = "BornPlace"
    Friend Const PFL_UK_CENSUS_REMARKS As String = "Remarks"
    ''' <summary>
    ''' The column is SheduleNo, spelled that way in both the constant name and the value.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_SHEDULENO As String = "SheduleNo"
    ''' <summary>
    ''' Relation and RelationID are the UK set's relationship columns. This set has no Relationship
    ''' column.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_RELATION As String = "Relation"
    Friend Const PFL_UK_CENSUS_RELATIONID As String = "RelationID"
    ''' <summary>
    ''' Condition appears in no other set in this class.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_CONDITION As String = "Condition"
    ''' <summary>
    ''' Blind and Status also appear, with the same strings, in other census sets.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_BLIND As String = "Blind"
    Friend Const PFL_UK_CENSUS_STATUS As String = "Status"
    ''' <summary>
    ''' The UK table has a LineNo column as well as Order. The UK grid list below shows Order,
    ''' not LineNo.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_LINENO As String = "LineNo"
    Friend Const PFL_UK_CENSUS_BEINGBUILT As String = "BeingBuilt"
    ''' <summary>
    ''' Employer, Employee, AtHome and NeitherChk are four separate columns. EmployerTxt and
    ''' AtHomeTxt below are further columns, named after Employer and AtHome.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_EMPLOYER As String = "Employer"
    Friend Const PFL_UK_CENSUS_EMPLOYEE As String = "Employee"
    Friend Const PFL_UK_CENSUS_ATHOME As String = "AtHome"
    Friend Const PFL_UK_CENSUS_NEITHERCHK As String = "NeitherChk"
    ''' <summary>
    ''' Rooms here uses the same string as the all-census Rooms column.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_ROOMS As String = "Rooms"
    ''' <summary>
    ''' UnOcc and UnNotOcc differ only by the Not in the middle, and each is its own column.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_UNOCC As String = "UnOcc"
    Friend Const PFL_UK_CENSUS_UNNOTOCC As String = "UnNotOcc"
    Friend Const PFL_UK_CENSUS_EMPLOYERTXT As String = "EmployerTxt"
    Friend Const PFL_UK_CENSUS_ATHOMETXT As String = "AtHomeTxt"
    ''' <summary>
    ''' YearsMarried, TotalChildBorn, TotalStillAlive and TotalDied are four columns. YearsMarried
    ''' also appears in the Ireland set and under PFL_US_. The Ireland set's child columns are
    ''' ChildrenBorn and ChildrenLiving.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_YEARSMARRIED As String = "YearsMarried"
    Friend Const PFL_UK_CENSUS_TOTALCHILDBORN As String = "TotalChildBorn"
    Friend Const PFL_UK_CENSUS_TOTALSTILLALIVE As String = "TotalStillAlive"
    Friend Const PFL_UK_CENSUS_TOTALDIED As String = "TotalDied"
    Friend Const PFL_UK_CENSUS_INDUSTRY As String = "Industry"
    Friend Const PFL_UK_CENSUS_NATIONALITY As String = "Nationality"
    ''' <summary>
    ''' NumMales, NumFemales and TotalPersons are three count columns. The US set has its own Male,
    ''' Female and Total columns under different strings.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_NUMMALES As String = "NumMales"
    Friend Const PFL_UK_CENSUS_NUMFEMALES As String = "NumFemales"
    Friend Const PFL_UK_CENSUS_TOTALPERSONS As String = "TotalPersons"
    ''' <summary>
    ''' PostalAddress, Signature, Language and Folio are the last UK columns declared before
    ''' UpdateDate and UpdatedBy.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_POSTALADDRESS As String = "PostalAddress"
    Friend Const PFL_UK_CENSUS_SIGNATURE As String = "Signature"
    Friend Const PFL_UK_CENSUS_LANGUAGE As String = "Language"
    Friend Const PFL_UK_CENSUS_FOLIO As String = "Folio"
    Friend Const PFL_UK_CENSUS_UPDATEDATE As String = "UpdateDate"
    Friend Const PFL_UK_CENSUS_UPDATEDBY As String = "UpdatedBy"


    'Query for Census UK
    Friend Const PFL_UK_CENSUS_TABLE_NAME As String = "tblPeopleFileLinkUKCensus"
    ''' <summary>
    ''' The UK table has all five query kinds: insert, get by document, get by ID, delete and
    ''' update.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_INSERT As String = "qryPeopleFileLinkUKCensusInsert"
    ''' <summary>
    ''' The UK query names follow qryPeopleFileLinkUKCensus plus the action. GetByDocID and GetByID
    ''' are two separate queries, named by document and by ID.
    ''' </summary>
    Friend Const PFL_UK_CENSUS_GET_BY_DOC_ID As String = "qryPeopleFileLinkUKCensusGetByDocID"
    Friend Const PFL_UK_CENSUS_GET_BY_ID As String = "qryPeopleFileLinkUKCensusGetByID"
    Friend Const PFL_UK_CENSUS_DELETE As String = "qryPeopleFileLinkUKCensusDelete"
    Friend Const PFL_UK_CENSUS_UPDATE As String = "qryPeopleFileLinkUKCensusUpdate"


    'FRENCH CENSUS
    Friend Const PFL_FR_CENSUS_ID As String = "ID"
    ''' <summary>
    ''' The French set repeats the leading columns of the all-census set, plus Sex, for
    ''' tblPeopleFileLinkFRCensus.
    ''' </summary>
    Friend Const PFL_FR_CENSUS_PERSONID As String = "PersonID"
    Friend Const PFL_FR_CENSUS_DOCUMENTID As String = "DocumentID"
    Friend Const PFL_FR_CENSUS_DOCUMENTTYPEID As String = "DocumentTypeID"
    Friend Const PFL_FR_CENSUS_PAGE As String = "Page"
    Friend Const PFL_FR_CENSUS_LINE As String = "Line"
    Friend Const PFL_FR_CENSUS_DAY As String = "Day"
    Friend Const PFL_FR_CENSUS_MONTH As String = "Month"
    Friend Const PFL_FR_CENSUS_YEAR As String = "Year"
    Friend Const PFL_FR_CENSUS_STREETID As String = "StreetID"
    Friend Const PFL_FR_CENSUS_DWELLINGNO As String = "DwellingNo"
    Friend Const PFL_FR_CENSUS_FAMILYNO As String = "FamilyNo"
    Friend Const PFL_FR_CENSUS_SURNAMEID As String = "SurnameID"
    Friend Const PFL_FR_CENSUS_GIVENID As String = "GivenID"
    Friend Const PFL_FR_CENSUS_AGE As String = "Age"
    ''' <summary>
    ''' Sex is the only column the French set adds to the all-census common block. That block has 28
    ''' strings; this set has 29, with Sex between Age and MartialStatus.
    ''' </summary>
    Friend Const PFL_FR_CENSUS_SEX As String = "Sex"
    ''' <summary>
    ''' MartialStatus carries the same spelling here as in every other census set.
    ''' </summary>
    Friend Const PFL_FR_CENSUS_MARTIALSTATUS As String = "MartialStatus"
    Friend Const PFL_FR_CENSUS_OCCUPATIONID As String = "OccupationID"
    Friend Const PFL_FR_CENSUS_CITYID As String = "CityID"
    Friend Const PFL_FR_CENSUS_REMARKS As String = "Remarks"
    Friend Const PFL_FR_CENSUS_NATIONALITY As String = "Nationality"
    Friend Const PFL_FR_CENSUS_RELIGIONID As String = "ReligionID"
    Friend Const PFL_FR_CENSUS_DISABILITY As String = "Disability"
    Friend Const PFL_FR_CENSUS_BIRTHPLACE As String = "BirthPlace"
    Friend Const PFL_FR_CENSUS_RELATIONSHIP As String = "Relationship"
    Friend Const PFL_FR_CENSUS_RELATIONID As String = "RelationID"
    Friend Const PFL_FR_CENSUS_EMPLTYPE As String = "EmplType"
    Friend Const PFL_FR_CENSUS_UPDATEDATE As String = "UpdateDate"
    ''' <summary>
    ''' UpdatedBy is the last French column constant. The French set has none of the columns the
    ''' all-census set declares after UpdatedBy.
    ''' </summary>
    Friend Const PFL_FR_CENSUS_UPDATEDBY As String = "UpdatedBy"

    'FRENCH CENSUS
    'Tables
    Friend Const PFL_FR_CENSUS_TABLE_NAME As String = "tblPeopleFileLinkFRCensus"
    'Query for Census FRENCH
    Friend Const PFL_FR_CENSUS_INSERT As String = "qryPeopleFileLinkFRCensusInsert"
    ''' <summary>
    ''' The French delete and update query names are declared further down, after the FOR
    ''' queries. The complete French set is split across two places.
    ''' </summary>
    Friend Const PFL_FR_CENSUS_GET_BY_DOC_ID As String = "qryPeopleFileLinkFRCensusGetByDocID"
    ''' <summary>
    ''' The French insert and both get queries are declared here. The French delete and update
    ''' follow the Ireland queries below.
    ''' </summary>
    Friend Const PFL_FR_CENSUS_GET_BY_ID As String = "qryPeopleFileLinkFRCensusGetByID"


    'CENSUS IRLAND
    'Tables
    Friend Const PFL_FOR_CENSUS_TABLE_NAME As String = "tblPeopleFileLinkFORCensus"
    'Query for Census Irland
    Friend Const PFL_FOR_CENSUS_INSERT As String = "qryPeopleFileLinkFORCensusInsert"
    ''' <summary>
    ''' The FOR table and queries are declared here. Their column constants come much later,
    ''' under 'Census Ireland', after the grid lists.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_GET_BY_DOC_ID As String = "qryPeopleFileLinkFORCensusGetByDocID"
    ''' <summary>
    ''' FOR is the label the Ireland table and query names use: tblPeopleFileLinkFORCensus, and
    ''' qryPeopleFileLinkFORCensus followed by the action.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_GET_BY_ID As String = "qryPeopleFileLinkFORCensusGetByID"

    'Query for Census FRENCH 
    Friend Const PFL_FR_CENSUS_DELETE As String = "qryPeopleFileLinkFRCensusDelete"
    ''' <summary>
    ''' This is the FRCensus update. With the insert, two get queries and the delete, the French
    ''' table has the same five query kinds as the UK table.
    ''' </summary>
    Friend Const PFL_FR_CENSUS_UPDATE As String = "qryPeopleFileLinkFRCensusUpdate"
    'Query for Census

    Friend Const PFL_FOR_CENSUS_UPDATE As String = "qryPeopleFileLinkFORCensusUpdate"
    ''' <summary>
    ''' The Ireland delete is declared after its update, the reverse of the French pair above. Order
    ''' does not affect the values.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_DELETE As String = "qryPeopleFileLinkFORCensusDelete"


    'Queries for Canada Censuses
    Friend Const PFL_CAN_CENSUS_TABLE_NAME As String = "tblPeopleFileLinkCANCensus"
    ''' <summary>
    ''' Canada data is split across two tables: the base table and a _A table. Each has its own
    ''' insert, get and delete query.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_TABLE_NAME_A As String = "tblPeopleFileLinkCANCensus_A"
    ''' <summary>
    ''' Insert query for the base Canada table. The _A table's queries put their suffix at the very
    ''' end, after the action, as in qryPeopleFileLinkCANCensusInsert_A.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_INSERT As String = "qryPeopleFileLinkCANCensusInsert"
    Friend Const PFL_CAN_CENSUS_INSERT_A As String = "qryPeopleFileLinkCANCensusInsert_A"
    ''' <summary>
    ''' The Canada tables each have a GetByID and a GetByDocID query, four read queries in all, plus
    ''' the separate _A business query below.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_GET_BY_ID As String = "qryPeopleFileLinkCANCensusGetByID"
    Friend Const PFL_CAN_CENSUS_GET_BY_ID_A As String = "qryPeopleFileLinkCANCensusGetByID_A"
    Friend Const PFL_CAN_CENSUS_GET_BY_DOC_ID As String = "qryPeopleFileLinkCANCensusGetByDocID"
    Friend Const PFL_CAN_CENSUS_GET_BY_DOC_ID_A As String = "qryPeopleFileLinkCANCensusGetByDocID_A"
    ''' <summary>
    ''' The _A table also has a get-by-document query under the _Business suffix. It is separate
    ''' from GET_BY_DOC_ID_A.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_GET_BY_DOC_ID_A_BUS As String = "qryPeopleFileLinkCANCensusGetByDocID_A_Business"
    ''' <summary>
    ''' These four are Private, unlike the Friend constants around them. Only code inside
    ''' CBLCensus, in any of its partial files, can use them.
    ''' </summary>
    Private Const GET_SP_PFL_BY_DOCUMENT_ID As String = "qryPeopleFileLinkGetByDocumentID"
    ''' <summary>
    ''' Of these four queries, only this one shares the qryPeopleFileLink prefix with the census
    ''' queries. It ends in GetByDocumentID, spelled out, where those end in GetByDocID.
    ''' </summary>
    Private Const GET_SP_PEOPLE_PHOTO_LINK_BY_PHOTO_FILE_ID As String = "qryPeoplePhotoLinkGetByPhotoFileID"
    ''' <summary>
    ''' qryPeoplePhotoLinkGetByPhotoFileID is named by photo file rather than by document, unlike
    ''' the query above.
    ''' </summary>
    Private Const GET_SP_BUSINESS_FILE_LINK_BY_DOCUMENT_ID As String = "qryBusinessFileLinkGetByDocumentID"
    ''' <summary>
    ''' The business pair mirrors the people pair above: BusinessFileLink by document ID, and
    ''' BusinessPhotoLink by photo file ID.
    ''' </summary>
    Private Const GET_SP_BUSINESS_PHOTO_LINK_BY_PHOTO_FILE_ID As String = "qryBusinessPhotoLinkGetByPhotoFileID"

    ''' <summary>
    ''' Comma-separated list of grid column names, ten entries: PersonID, Alternate ID, Page,
    ''' Line, Surname, Given Name, Birth/Baptism Date, Marriage Date, Death/Burial Date,
    ''' Details. A comma separates entries, so no name in the list can itself contain a comma.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_VIS_SET = "PersonID,Alternate ID,Page,Line,Surname,Given Name,Birth/Baptism Date,Marriage Date,Death/Burial Date,Details"
    ''' <summary>
    ''' Same ten entries as SENSUS_PERSON_COL_VIS_SET, except Order stands where that list has
    ''' Line. This matches the UK table's Order column.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_VIS_SET_UK = "PersonID,Alternate ID,Page,Order,Surname,Given Name,Birth/Baptism Date,Marriage Date,Death/Burial Date,Details"
    ''' <summary>
    ''' Same ten entries as SENSUS_PERSON_COL_VIS_SET, except LineNo stands where that list has
    ''' Line.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_VIS_SET_CAN = "PersonID,Alternate ID,Page,LineNo,Surname,Given Name,Birth/Baptism Date,Marriage Date,Death/Burial Date,Details"
    ''' <summary>
    ''' Nine entries: the base list without Line, so Page is followed directly by Surname.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_VIS_SET_SUB = "PersonID,Alternate ID,Page,Surname,Given Name,Birth/Baptism Date,Marriage Date,Death/Burial Date,Details"
    ''' <summary>
    ''' Currently the same text as SENSUS_PERSON_COL_VIS_SET_CAN. The two are separate
    ''' constants, so editing one does not change the other.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_VIS_SET_E = "PersonID,Alternate ID,Page,LineNo,Surname,Given Name,Birth/Baptism Date,Marriage Date,Death/Burial Date,Details"
    ''' <summary>
    ''' Eight entries: the base list without Page and without Line.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_VIS_SET_F = "PersonID,Alternate ID,Surname,Given Name,Birth/Baptism Date,Marriage Date,Death/Burial Date,Details"

    ''' <summary>
    ''' Business grid list, nine entries. It has the same Alternate ID, Page, Line and Details
    ''' positions as the person list, with business fields in place of the name and date fields.
    ''' </summary>
    Friend Const SENSUS_BUSINESS_COL_VIS_SET = "BusinessID,Alternate ID,Page,Line,Business/Organization Name,Owner Name,Date Opened,Date Closed,Details"
    ''' <summary>
    ''' Same nine entries as SENSUS_BUSINESS_COL_VIS_SET, except LineNo stands where that list
    ''' has Line.
    ''' </summary>
    Friend Const SENSUS_BUSINESS_COL_VIS_SET_CAN = "BusinessID,Alternate ID,Page,LineNo,Business/Organization Name,Owner Name,Date Opened,Date Closed,Details"
    ''' <summary>
    ''' Eight entries: the business list without Line.
    ''' </summary>
    Friend Const SENSUS_BUSINESS_COL_VIS_SET_SUB = "BusinessID,Alternate ID,Page,Business/Organization Name,Owner Name,Date Opened,Date Closed,Details"
    ''' <summary>
    ''' Currently the same text as SENSUS_BUSINESS_COL_VIS_SET_CAN, but held in a separate
    ''' constant.
    ''' </summary>
    Friend Const SENSUS_BUSINESS_COL_VIS_SET_E = "BusinessID,Alternate ID,Page,LineNo,Business/Organization Name,Owner Name,Date Opened,Date Closed,Details"
    ''' <summary>
    ''' Seven entries: the business list without Page and without Line.
    ''' </summary>
    Friend Const SENSUS_BUSINESS_COL_VIS_SET_F = "BusinessID,Alternate ID,Business/Organization Name,Owner Name,Date Opened,Date Closed,Details"

    ''' <summary>
    ''' Matches SENSUS_PERSON_COL_VIS_SET position for position, with shorter captions: PersonID
    ''' becomes ID, Alternate ID becomes Alt. ID, Birth/Baptism Date becomes Birth Date. Keeping
    ''' the same count and order in both lists keeps entry n here lined up with entry n there.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_SUBST_SET = "ID,Alt. ID,Page,Line,Surname,Given Name,Birth Date,Marriage Date,Death Date,Details"
    ''' <summary>
    ''' Ten entries, lined up with SENSUS_PERSON_COL_VIS_SET_UK. Order stays Order.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_SUBST_SET_UK = "ID,Alt. ID,Page,Order,Surname,Given Name,Birth Date,Marriage Date,Death Date,Details"
    ''' <summary>
    ''' Lined up with SENSUS_PERSON_COL_VIS_SET_CAN. The entry opposite LineNo there is
    ''' captioned Line here.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_SUBST_SET_CAN = "ID,Alt. ID,Page,Line,Surname,Given Name,Birth Date,Marriage Date,Death Date,Details"
    ''' <summary>
    ''' Nine entries, lined up with SENSUS_PERSON_COL_VIS_SET_SUB.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_SUBST_SET_SUB = "ID,Alt. ID,Page,Surname,Given Name,Birth Date,Marriage Date,Death Date,Details"
    ''' <summary>
    ''' Lined up with SENSUS_PERSON_COL_VIS_SET_E. The entry opposite LineNo there is captioned
    ''' Line here.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_SUBST_SET_E = "ID,Alt. ID,Page,Line,Surname,Given Name,Birth Date,Marriage Date,Death Date,Details"
    ''' <summary>
    ''' Eight entries, lined up with SENSUS_PERSON_COL_VIS_SET_F.
    ''' </summary>
    Friend Const SENSUS_PERSON_COL_SUBST_SET_F = "ID,Alt. ID,Surname,Given Name,Birth Date,Marriage Date,Death Date,Details"

    ''' <summary>
    ''' Business captions, nine entries, lined up with SENSUS_BUSINESS_COL_VIS_SET. Only
    ''' BusinessID and Alternate ID are shortened; the other entries keep the same text.
    ''' </summary>
    Friend Const SENSUS_BUSINESS_COL_SUBST_SET = "ID,Alt. ID,Page,Line,Business/Organization Name,Owner Name,Date Opened,Date Closed,Details"
    ''' <summary>
    ''' Lined up with SENSUS_BUSINESS_COL_VIS_SET_CAN. The entry opposite LineNo there is
    ''' captioned Line here.
    ''' </summary>
    Friend Const SENSUS_BUSINESS_COL_SUBST_SET_CAN = "ID,Alt. ID,Page,Line,Business/Organization Name,Owner Name,Date Opened,Date Closed,Details"
    ''' <summary>
    ''' Eight entries, lined up with SENSUS_BUSINESS_COL_VIS_SET_SUB.
    ''' </summary>
    Friend Const SENSUS_BUSINESS_COL_SUBST_SET_SUB = "ID,Alt. ID,Page,Business/Organization Name,Owner Name,Date Opened,Date Closed,Details"
    ''' <summary>
    ''' Lined up with SENSUS_BUSINESS_COL_VIS_SET_E. The entry opposite LineNo there is
    ''' captioned Line here.
    ''' </summary>
    Friend Const SENSUS_BUSINESS_COL_SUBST_SET_E = "ID,Alt. ID,Page,Line,Business/Organization Name,Owner Name,Date Opened,Date Closed,Details"
    ''' <summary>
    ''' Seven entries, lined up with SENSUS_BUSINESS_COL_VIS_SET_F.
    ''' </summary>
    Friend Const SENSUS_BUSINESS_COL_SUBST_SET_F = "ID,Alt. ID,Business/Organization Name,Owner Name,Date Opened,Date Closed,Details"

    ''' <summary>
    ''' Four column names: the census row keys ID, DocumentID and DocumentTypeID, plus
    ''' BusinessID. The first three are the same strings every census set above declares.
    ''' </summary>
    Friend Const SENSUS_PERSON_LINK_SET = "ID,DocumentID,DocumentTypeID,BusinessID"
    ''' <summary>
    ''' Three column names: DocumentID and DocumentTypeID, plus PersonID. The person list
    ''' carries BusinessID and this list carries PersonID.
    ''' </summary>
    Friend Const SENSUS_BUSINESS_LINK_SET = "DocumentID,DocumentTypeID,PersonID"

    'Census Ireland
    Friend Const PFL_FOR_CENSUS_ID As String = "ID"
    ''' <summary>
    ''' Ireland columns for the FOR table, declared here rather than next to its table and
    ''' queries above. The leading block repeats the all-census column names.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_PERSONID As String = "PersonID"
    Friend Const PFL_FOR_CENSUS_DOCUMENTID As String = "DocumentID"
    Friend Const PFL_FOR_CENSUS_DOCUMENTTYPEID As String = "DocumentTypeID"
    Friend Const PFL_FOR_CENSUS_PAGE As String = "Page"
    Friend Const PFL_FOR_CENSUS_LINE As String = "Line"
    Friend Const PFL_FOR_CENSUS_DAY As String = "Day"
    Friend Const PFL_FOR_CENSUS_MONTH As String = "Month"
    Friend Const PFL_FOR_CENSUS_YEAR As String = "Year"
    Friend Const PFL_FOR_CENSUS_STREETID As String = "StreetID"
    Friend Const PFL_FOR_CENSUS_DWELLINGNO As String = "DwellingNo"
    Friend Const PFL_FOR_CENSUS_FAMILYNO As String = "FamilyNo"
    Friend Const PFL_FOR_CENSUS_SURNAMEID As String = "SurnameID"
    Friend Const PFL_FOR_CENSUS_GIVENID As String = "GivenID"
    Friend Const PFL_FOR_CENSUS_AGE As String = "Age"
    Friend Const PFL_FOR_CENSUS_MARTIALSTATUS As String = "MartialStatus"
    Friend Const PFL_FOR_CENSUS_OCCUPATIONID As String = "OccupationID"
    Friend Const PFL_FOR_CENSUS_CITYID As String = "CityID"
    Friend Const PFL_FOR_CENSUS_REMARKS As String = "Remarks"
    Friend Const PFL_FOR_CENSUS_NATIONALITY As String = "Nationality"
    Friend Const PFL_FOR_CENSUS_RELIGIONID As String = "ReligionID"
    Friend Const PFL_FOR_CENSUS_DISABILITY As String = "Disability"
    Friend Const PFL_FOR_CENSUS_BIRTHPLACE As String = "BirthPlace"
    Friend Const PFL_FOR_CENSUS_RELATIONSHIP As String = "Relationship"
    Friend Const PFL_FOR_CENSUS_RELATIONID As String = "RelationID"
    Friend Const PFL_FOR_CENSUS_EMPLTYPE As String = "EmplType"
    Friend Const PFL_FOR_CENSUS_UPDATEDATE As String = "UpdateDate"
    ''' <summary>
    ''' UpdatedBy closes the 28-string block that the Ireland set shares with the all-census set.
    ''' The columns declared after it start with CountryType.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_UPDATEDBY As String = "UpdatedBy"

    ''' <summary>
    ''' CountryType appears in no other census column set in this class.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_COUNTRYTYPE As String = "CountryType"

    ''' <summary>
    ''' In the Ireland set Sex is declared here, after CountryType, not inside the common block as
    ''' in the French set.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_SEX As String = "Sex"
    ''' <summary>
    ''' RealEstate uses the same string as the US RealEstate column.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_REALESTATE As String = "RealEstate"
    ''' <summary>
    ''' BirthDate is a single column. This is the only set here that declares BirthDate; the other
    ''' sets use BirthYear or BirthMonth.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_BIRTHDATE As String = "BirthDate"
    Friend Const PFL_FOR_CENSUS_RELATION As String = "Relation"
    ''' <summary>
    ''' Marriage is a separate column from YearsMarried below.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_MARRIAGE As String = "Marriage"
    Friend Const PFL_FOR_CENSUS_INFIRMITIES As String = "Infirmities"
    ''' <summary>
    ''' IrishLanguage is declared in this set only.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_IRISHLANGUAGE As String = "IrishLanguage"
    Friend Const PFL_FOR_CENSUS_YEARSMARRIED As String = "YearsMarried"
    ''' <summary>
    ''' ChildrenBorn also appears under PFL_US_ with this string; ChildrenLiving does not.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_CHILDRENBORN As String = "ChildrenBorn"
    Friend Const PFL_FOR_CENSUS_CHILDRENLIVING As String = "ChildrenLiving"
    ''' <summary>
    ''' HouseNumber is separate from DwellingNo in the common block.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_HOUSENUMBER As String = "HouseNumber"
    ''' <summary>
    ''' Horse and Pig are singular, unlike the all-census Horses and Pigs, while Cattle and Sheep
    ''' here use the same strings as that set.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_HORSE As String = "Horse"
    Friend Const PFL_FOR_CENSUS_CATTLE As String = "Cattle"
    Friend Const PFL_FOR_CENSUS_SHEEP As String = "Sheep"
    Friend Const PFL_FOR_CENSUS_PIG As String = "Pig"
    ''' <summary>
    ''' Oats, Potatoes, Rye and Barley are single columns, without the _Acres or _Bushles suffixes
    ''' the all-census set uses for these crops.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_OATS As String = "Oats"
    Friend Const PFL_FOR_CENSUS_POTATOES As String = "Potatoes"
    ''' <summary>
    ''' LivingStatus and Residence are separate columns. Residence is not the all-census
    ''' Residence1935.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_LIVINGSTATUS As String = "LivingStatus"
    Friend Const PFL_FOR_CENSUS_RESIDENCE As String = "Residence"
    Friend Const PFL_FOR_CENSUS_RYE As String = "Rye"
    Friend Const PFL_FOR_CENSUS_BARLEY As String = "Barley"
    ''' <summary>
    ''' Outbuilding and Outbuildings are two different columns, one letter apart.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_OUTBUILDING As String = "Outbuilding"
    Friend Const PFL_FOR_CENSUS_OUTBUILDINGS As String = "Outbuildings"
    Friend Const PFL_FOR_CENSUS_TYPE As String = "Type"
    ''' <summary>
    ''' PersonsNumber, PersonsPresent and PersonsResiding are three columns sharing the Persons
    ''' prefix.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_PERSONSNUMBER As String = "PersonsNumber"
    Friend Const PFL_FOR_CENSUS_PERSONSPRESENT As String = "PersonsPresent"
    Friend Const PFL_FOR_CENSUS_PERSONSRESIDING As String = "PersonsResiding"
    ''' <summary>
    ''' Poultry, Beehive, KitchenGarden and Orchard are four columns. Orchard is singular and
    ''' separate from the Acres_UnderOrchards and ProduceOrchards columns in other sets.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_POULTRY As String = "Poultry"
    Friend Const PFL_FOR_CENSUS_BEEHIVE As String = "Beehive"
    Friend Const PFL_FOR_CENSUS_KITCHENGARDEN As String = "KitchenGarden"
    Friend Const PFL_FOR_CENSUS_ORCHARD As String = "Orchard"
    ''' <summary>
    ''' Citizenship is declared in this set only.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_CITIZENSHIP As String = "Citizenship"
    ''' <summary>
    ''' Read and Write use the same strings as the all-census and US columns.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_READ As String = "Read"
    Friend Const PFL_FOR_CENSUS_WRITE As String = "Write"
    ''' <summary>
    ''' This set alone carries MaidenNameID and ParishID among the census column sets. ParishID
    ''' also appears in the document and substitute sets.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_MAIDEN_NAME_ID As String = "MaidenNameID"
    ''' <summary>
    ''' ParishID here is the same string as ParishID in the document and substitute sets.
    ''' </summary>
    Friend Const PFL_FOR_CENSUS_PARISH_ID As String = "ParishID"

    'Canada Section Fields
    Friend Const PFL_CAN_CENSUS_ID As String = "ID"
    ''' <summary>
    ''' From ID down to Occupationin1935ID, this set holds the same strings in the same order as
    ''' the PFL_ALL_CENSUS_ set. It includes the same doubled Mineral_Cooper and Mineral_Iron
    ''' entries and the same spellings.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_PERSONID As String = "PersonID"
    Friend Const PFL_CAN_CENSUS_DOCUMENTID As String = "DocumentID"
    Friend Const PFL_CAN_CENSUS_DOCUMENTTYPEID As String = "DocumentTypeID"
    Friend Const PFL_CAN_CENSUS_PAGE As String = "Page"
    Friend Const PFL_CAN_CENSUS_LINE As String = "Line"
    Friend Const PFL_CAN_CENSUS_DAY As String = "Day"
    Friend Const PFL_CAN_CENSUS_MONTH As String = "Month"
    Friend Const PFL_CAN_CENSUS_YEAR As String = "Year"
    Friend Const PFL_CAN_CENSUS_STREETID As String = "StreetID"
    Friend Const PFL_CAN_CENSUS_DWELLINGNO As String = "DwellingNo"
    Friend Const PFL_CAN_CENSUS_FAMILYNO As String = "FamilyNo"
    Friend Const PFL_CAN_CENSUS_SURNAMEID As String = "SurnameID"
    Friend Const PFL_CAN_CENSUS_GIVENID As String = "GivenID"
    Friend Const PFL_CAN_CENSUS_AGE As String = "Age"
    Friend Const PFL_CAN_CENSUS_MARTIALSTATUS As String = "MartialStatus"
    Friend Const PFL_CAN_CENSUS_OCCUPATIONID As String = "OccupationID"
    Friend Const PFL_CAN_CENSUS_CITYID As String = "CityID"
    Friend Const PFL_CAN_CENSUS_REMARKS As String = "Remarks"
    Friend Const PFL_CAN_CENSUS_NATIONALITY As String = "Nationality"
    Friend Const PFL_CAN_CENSUS_RELIGIONID As String = "ReligionID"
    Friend Const PFL_CAN_CENSUS_DISABILITY As String = "Disability"
    Friend Const PFL_CAN_CENSUS_BIRTHPLACE As String = "BirthPlace"
    Friend Const PFL_CAN_CENSUS_RELATIONSHIP As String = "Relationship"
    Friend Const PFL_CAN_CENSUS_RELATIONID As String = "RelationID"
    Friend Const PFL_CAN_CENSUS_EMPLTYPE As String = "EmplType"
    Friend Const PFL_CAN_CENSUS_UPDATEDATE As String = "UpdateDate"
    Friend Const PFL_CAN_CENSUS_UPDATEDBY As String = "UpdatedBy"
    Friend Const PFL_CAN_CENSUS_DWELLINGHOUSE As String = "DwellingHouse"
    'USED BY CENSUS_1871_CAN and some columns by other Canada all census
    Friend Const PFL_CAN_CENSUS_MALES_UNDER14 As String = "Males_Under14"
    Friend Const PFL_CAN_CENSUS_MALES_14TO60 As String = "Males_14to60"
    Friend Const PFL_CAN_CENSUS_MALES_OVER60 As String = "Males_Over60"
    Friend Const PFL_CAN_CENSUS_FEMALES_UNDER14 As String = "Females_Under14"
    Friend Const PFL_CAN_CENSUS_FEMALES_14TO60 As String = "Females_14to60"
    Friend Const PFL_CAN_CENSUS_FEMALES_OVER60 As String = "Females_Over60"
    Friend Const PFL_CAN_CENSUS_SERVANTS As String = "Servants"
    Friend Const PFL_CAN_CENSUS_FISHINGBOATS_Under15 As String = "FishingBoats_Under15"
    Friend Const PFL_CAN_CENSUS_FISHINGBOATS_15TO30 As String = "FishingBoats_15to30"
    Friend Const PFL_CAN_CENSUS_ACRES_OVER30 As String = "Acres_Over30"
    Friend Const PFL_CAN_CENSUS_ACRES_UNDERPOSSESSION As String = "Acres_UnderPossession"
    Friend Const PFL_CAN_CENSUS_ACRES_UNDERCULTIVATION As String = "Acres_UnderCultivation"
    Friend Const PFL_CAN_CENSUS_ACRES_UNDERBUSHELS As String = "Acres_UnderBushels"
    Friend Const PFL_CAN_CENSUS_ACRES_UNDERTONS As String = "Acres_UnderTons"
    Friend Const PFL_CAN_CENSUS_HORSES As String = "Horses"
    Friend Const PFL_CAN_CENSUS_MEATCATTLE As String = "MeatCattle"
    Friend Const PFL_CAN_CENSUS_HOGS As String = "Hogs"
    Friend Const PFL_CAN_CENSUS_SHEEP As String = "Sheep"
    Friend Const PFL_CAN_CENSUS_PROTESTANT As String = "Protestant"
    Friend Const PFL_CAN_CENSUS_RC As String = "RC"
    Friend Const PFL_CAN_CENSUS_SEX As String = "Sex"
    Friend Const PFL_CAN_CENSUS_COLOR As String = "Color"
    Friend Const PFL_CAN_CENSUS_MS As String = "MS"
    Friend Const PFL_CAN_CENSUS_BIRTHMONTH As String = "BirthMonth"
    ''' <summary>
    ''' AgeAtDeath_1851 here pairs with AgeAtDeath_1860 below.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_AGEATDEATH1851 As String = "AgeAtDeath_1851"
    Friend Const PFL_CAN_CENSUS_CAUSEOFDEATH As String = "CauseOfDeath"
    Friend Const PFL_CAN_CENSUS_RANGE As String = "Range"
    Friend Const PFL_CAN_CENSUS_LOT As String = "Lot"
    Friend Const PFL_CAN_CENSUS_ACRESTOTAL As String = "Acres_Total"
    Friend Const PFL_CAN_CENSUS_ACRESUNDERTOTAL As String = "Acres_UnderTotal"
    Friend Const PFL_CAN_CENSUS_ACRESUNDERCROPS As String = "Acres_UnderCrops"
    Friend Const PFL_CAN_CENSUS_ACRESUNDERPASTURE As String = "Acres_UnderPasture"
    Friend Const PFL_CAN_CENSUS_ACRESUNDERORCHARDS As String = "Acres_UnderOrchards"
    Friend Const PFL_CAN_CENSUS_ACRESWOOD As String = "Acres_Wood"
    Friend Const PFL_CAN_CENSUS_ACRESUNDERCASHVALUEFARM As String = "Acres_CashValueFarm"
    Friend Const PFL_CAN_CENSUS_ACRESUNDERCASHVALUEFARMIMPLEMENTS As String = "Acres_CashValueFarmImplements"
    Friend Const PFL_CAN_CENSUS_FALLACRES As String = "Fall_Acres"
    Friend Const PFL_CAN_CENSUS_FALLBUSHLES As String = "Fall_Bushles"
    Friend Const PFL_CAN_CENSUS_SPRINGACRES As String = "Spring_Acres"
    Friend Const PFL_CAN_CENSUS_SPRINGBUSHLES As String = "Spring_Bushles"
    ''' <summary>
    ''' As in the all-census set, Barley_Bushles is declared here before Barley_Acres.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_BARLEYBUSHLES As String = "Barley_Bushles"
    Friend Const PFL_CAN_CENSUS_BARLEYACRES As String = "Barley_Acres"
    Friend Const PFL_CAN_CENSUS_REYACRES As String = "Rye_Acres"
    Friend Const PFL_CAN_CENSUS_REYBUSHLES As String = "Rye_Bushles"
    Friend Const PFL_CAN_CENSUS_PEASACRES As String = "Peas_Acres"
    Friend Const PFL_CAN_CENSUS_PEASBUSHLES As String = "Peas_Bushles"
    Friend Const PFL_CAN_CENSUS_OATSACRES As String = "Oats_Acres"
    Friend Const PFL_CAN_CENSUS_OATSBUSHLES As String = "Oats_Bushles"
    Friend Const PFL_CAN_CENSUS_BUCKACRES As String = "Buck_Acres"
    Friend Const PFL_CAN_CENSUS_BUCKBUSHLES As String = "Buck_Bushles"
    Friend Const PFL_CAN_CENSUS_INDIANACRES As String = "IndianCorn_Acres"
    Friend Const PFL_CAN_CENSUS_INDIANBUSHLES As String = "IndianCorn_Bushles"
    Friend Const PFL_CAN_CENSUS_POTATOESACRES As String = "Potatoes_Acres"
    Friend Const PFL_CAN_CENSUS_POTATOESBUSHLES As String = "Potatoes_Bushles"
    Friend Const PFL_CAN_CENSUS_TURNIPACRES As String = "Turnips_Acres"
    Friend Const PFL_CAN_CENSUS_TURNIPBUSHLES As String = "Turnips_Bushles"
    Friend Const PFL_CAN_CENSUS_MANGELACRES As String = "Mangel_Acres"
    Friend Const PFL_CAN_CENSUS_MANGELBUSHLES As String = "Mangel_Bushles"
    Friend Const PFL_CAN_CENSUS_CARROTBUSHLES As String = "CarrotsBushels"
    Friend Const PFL_CAN_CENSUS_BEANSBUSHLES As String = "BeansBushels"
    Friend Const PFL_CAN_CENSUS_HOPS As String = "Hops"
    Friend Const PFL_CAN_CENSUS_HAY As String = "Hay"
    Friend Const PFL_CAN_CENSUS_CLOVERSEED As String = "CloverSeed"
    Friend Const PFL_CAN_CENSUS_FLAX As String = "Flax"
    Friend Const PFL_CAN_CENSUS_WOOL As String = "Wool"
    Friend Const PFL_CAN_CENSUS_MAPLESUGAR As String = "MapleSugar"
    Friend Const PFL_CAN_CENSUS_CIDERGAL As String = "CiderGal"
    Friend Const PFL_CAN_CENSUS_FULLEDCLOTH As String = "FulledCloth"
    Friend Const PFL_CAN_CENSUS_LINENYARDS As String = "LinenYards"
    Friend Const PFL_CAN_CENSUS_FLANNELYARDS As String = "FlannelYards"
    Friend Const PFL_CAN_CENSUS_BULLSOXEN As String = "BullsOxen"
    Friend Const PFL_CAN_CENSUS_STEERS As String = "Steers"
    Friend Const PFL_CAN_CENSUS_MILCHCOWS As String = "MilchCows"
    Friend Const PFL_CAN_CENSUS_VALUE As String = "Value"
    Friend Const PFL_CAN_CENSUS_COLTS As String = "Colts"
    Friend Const PFL_CAN_CENSUS_PIGS As String = "Pigs"
    Friend Const PFL_CAN_CENSUS_VALUELIVESTOCK As String = "ValueLiveStock"
    Friend Const PFL_CAN_CENSUS_BUTTER As String = "Butter"
    Friend Const PFL_CAN_CENSUS_CHEESE As String = "Cheese"
    Friend Const PFL_CAN_CENSUS_BEEF As String = "Beef"
    Friend Const PFL_CAN_CENSUS_PORK As String = "Pork"
    Friend Const PFL_CAN_CENSUS_FISHDRIED As String = "Fish_Dried"
    Friend Const PFL_CAN_CENSUS_FISHSALTED As String = "Fish_Salted"
    Friend Const PFL_CAN_CENSUS_FISHFRESH As String = "Fish_Fresh"
    Friend Const PFL_CAN_CENSUS_MINERALSKEPT As String = "Minerals_Kept"
    Friend Const PFL_CAN_CENSUS_MINERALSVALUE1 As String = "Minerals_Value1"
    ''' <summary>
    ''' Mineral_Cooper is also named by PFL_CAN_CENSUS_MINERALCOOPER further down, and
    ''' Mineral_Iron by PFL_CAN_CENSUS_MINERALIRON.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_MINERALSCOOPER As String = "Mineral_Cooper"
    Friend Const PFL_CAN_CENSUS_MINERALSVALUE As String = "Mineral_Value"
    Friend Const PFL_CAN_CENSUS_MINERALSIRON As String = "Mineral_Iron"
    Friend Const PFL_CAN_CENSUS_MINERALSVALUE2 As String = "Minerals_Value2"
    Friend Const PFL_CAN_CENSUS_MINERALSVALUE3 As String = "Minerals_Value3"
    Friend Const PFL_CAN_CENSUS_PRODUCEORCHARDS As String = "ProduceOrchards"
    ''' <summary>
    ''' Concesion, with one s, matches the all-census string exactly.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_CONCESION As String = "Concesion"
    Friend Const PFL_CAN_CENSUS_LOTOFPART As String = "LotOfPart"
    Friend Const PFL_CAN_CENSUS_AGEATDEATH1860 As String = "AgeAtDeath_1860"
    Friend Const PFL_CAN_CENSUS_PREPAGE As String = "PrePage"
    Friend Const PFL_CAN_CENSUS_PRELINE As String = "PreLine"
    Friend Const PFL_CAN_CENSUS_OCCUPIED_RANGE As String = "Occupied_Range"
    Friend Const PFL_CAN_CENSUS_OCCUPIED_LOT As String = "Occupied_Lot"
    Friend Const PFL_CAN_CENSUS_OCCUPIED_OWNER As String = "Occupied_Owner"
    Friend Const PFL_CAN_CENSUS_OCCUPIED_ACRES As String = "Occupied_Acres"
    Friend Const PFL_CAN_CENSUS_OCCUPIED_ACRESIMPROVED As String = "Occupied_AcresImproved"
    Friend Const PFL_CAN_CENSUS_OCCUPIED_ACRES_PASTURE As String = "Occupied_AcresPasture"
    Friend Const PFL_CAN_CENSUS_OCCUPIED_ACRESSALT As String = "Occupied_AcresSalt"
    Friend Const PFL_CAN_CENSUS_OCCUPIED_ACRESGARDENS As String = "Occupied_AcresGardens"
    Friend Const PFL_CAN_CENSUS_FIELD_ACRES As String = "Field_Acres"
    Friend Const PFL_CAN_CENSUS_FIELD_SPRING As String = "Field_Spring"
    Friend Const PFL_CAN_CENSUS_FIELD_FALL As String = "Field_Fall"
    Friend Const PFL_CAN_CENSUS_FIELD_BARLEY As String = "Field_Barley"
    Friend Const PFL_CAN_CENSUS_FIELD_OATS As String = "Field_Oats"
    Friend Const PFL_CAN_CENSUS_FIELD_RYE As String = "Field_Rye"
    Friend Const PFL_CAN_CENSUS_FIELD_PEAS As String = "Field_Peas"
    Friend Const PFL_CAN_CENSUS_FIELD_BEANS As String = "Field_Beans"
    Friend Const PFL_CAN_CENSUS_FIELD_BUCK As String = "Field_Buck"
    Friend Const PFL_CAN_CENSUS_FIELD_CORN As String = "Field_Corn"
    Friend Const PFL_CAN_CENSUS_FIELD_POTATOESACRES As String = "Field_PotatoesAcres"
    Friend Const PFL_CAN_CENSUS_FIELD_POTATOEBUSHLES As String = "Field_PotatoesBushles"
    Friend Const PFL_CAN_CENSUS_FIELD_TURNIPS As String = "Field_Turnips"
    Friend Const PFL_CAN_CENSUS_FIELD_MANGEL As String = "Field_Mangel"
    Friend Const PFL_CAN_CENSUS_FIELD_CARROTS As String = "Field_Carrots"
    Friend Const PFL_CAN_CENSUS_FIELD_ACRES2 As String = "Field_Acres2"
    Friend Const PFL_CAN_CENSUS_FIELD_TONS As String = "Field_Tons"
    Friend Const PFL_CAN_CENSUS_FIELD_GRASS As String = "Field_Grass"
    Friend Const PFL_CAN_CENSUS_FIELD_FLAX As String = "Field_Flax"
    Friend Const PFL_CAN_CENSUS_FIELD_OTHERFLAX As String = "Field_OtherFlax"
    Friend Const PFL_CAN_CENSUS_PLANT_HOPS As String = "Plant_Hops"
    Friend Const PFL_CAN_CENSUS_PLANT_TOBACCO As String = "Plant_Tobacco"
    Friend Const PFL_CAN_CENSUS_PLANT_GRAPES As String = "Plant_Grapes"
    Friend Const PFL_CAN_CENSUS_PLANT_APPLES As String = "Plant_Apples"
    Friend Const PFL_CAN_CENSUS_PLANT_PEARS As String = "Plant_Pears"
    Friend Const PFL_CAN_CENSUS_PLANT_MAPLE As String = "Plant_Maple"
    Friend Const PFL_CAN_CENSUS_STOCK_HORSESOVER3 As String = "Stock_HorsesOver3"
    Friend Const PFL_CAN_CENSUS_STOCK_COLTS As String = "Stock_Colts"
    Friend Const PFL_CAN_CENSUS_STOCK_WORKING As String = "Stock_Working"
    Friend Const PFL_CAN_CENSUS_STOCK_MILCH As String = "Stock_Milch"
    Friend Const PFL_CAN_CENSUS_STOCK_CATTLE As String = "Stock_Cattle"
    Friend Const PFL_CAN_CENSUS_STOCK_SHEEP As String = "Stock_Sheep"
    Friend Const PFL_CAN_CENSUS_STOCK_SWINE As String = "Stock_Swine"
    Friend Const PFL_CAN_CENSUS_STOCK_HIVES As String = "Stock_Hives"
    Friend Const PFL_CAN_CENSUS_STOCK_CATTLEKILLED As String = "Stock_CattleKilled"
    Friend Const PFL_CAN_CENSUS_STOCK_SHEEPKILLED As String = "Stock_SheepKilled"
    Friend Const PFL_CAN_CENSUS_STOCK_SWINEKILLED As String = "Stock_SwineKilled"
    Friend Const PFL_CAN_CENSUS_STOCK_BUTTER As String = "Stock_Butter"
    Friend Const PFL_CAN_CENSUS_STOCK_CHEESE As String = "Stock_Cheese"
    Friend Const PFL_CAN_CENSUS_STOCK_HONEY As String = "Stock_Honey"
    Friend Const PFL_CAN_CENSUS_STOCK_WOOL As String = "Stock_Wool"
    Friend Const PFL_CAN_CENSUS_STOCK_CLOTH As String = "Stock_Cloth"
    Friend Const PFL_CAN_CENSUS_STOCK_LINEN As String = "Stock_Linen"
    Friend Const PFL_CAN_CENSUS_STOCK_SKINS As String = "Stock_Skins"
    Friend Const PFL_CAN_CENSUS_STOCK_MUSK As String = "Stock_Musk"
    Friend Const PFL_CAN_CENSUS_STOCK_MINSK As String = "Stock_Minsk"
    Friend Const PFL_CAN_CENSUS_STOCK_OTTERS As String = "Stock_Otters"
    Friend Const PFL_CAN_CENSUS_STOCK_SEALS As String = "Stock_Seals"
    Friend Const PFL_CAN_CENSUS_STOCK_FOXES As String = "Stock_Foxes"
    Friend Const PFL_CAN_CENSUS_STOCK_BEARS As String = "Stock_Bears"
    Friend Const PFL_CAN_CENSUS_STOCK_MOOSE As String = "Stock_Moose"
    Friend Const PFL_CAN_CENSUS_STOCK_FURS As String = "Stock_Furs"
    Friend Const PFL_CAN_CENSUS_STOCK_MARTINS As String = "Stock_Martins"
    Friend Const PFL_CAN_CENSUS_RS_TOTAL As String = "RS_Total"
    Friend Const PFL_CAN_CENSUS_RS_TOWN As String = "RS_Town"
    Friend Const PFL_CAN_CENSUS_RS_DWELLING As String = "RS_Dwelling"
    Friend Const PFL_CAN_CENSUS_RS_WAREHOUSE As String = "RS_Warehouse"
    Friend Const PFL_CAN_CENSUS_RS_BARNS As String = "RS_Barns"
    Friend Const PFL_CAN_CENSUS_INS_ID As String = "INS_ID"
    Friend Const PFL_CAN_CENSUS_INS_BUILDINGS As String = "INS_Buildings"
    Friend Const PFL_CAN_CENSUS_INS_INMATES As String = "INS_Inmates"
    Friend Const PFL_CAN_CENSUS_VH_CARRIAGE As String = "VH_Carriage"
    Friend Const PFL_CAN_CENSUS_VH_CARS As String = "VH_Cars"
    Friend Const PFL_CAN_CENSUS_VH_PLEASURE As String = "VH_Pleasure"
    Friend Const PFL_CAN_CENSUS_VH_CULTIVATORS As String = "VH_Cultivators"
    Friend Const PFL_CAN_CENSUS_VH_RASPERS As String = "VH_Raspers"
    Friend Const PFL_CAN_CENSUS_VH_HORSE As String = "VH_Horse"
    Friend Const PFL_CAN_CENSUS_VH_TRASHING As String = "VH_Trashing"
    Friend Const PFL_CAN_CENSUS_VH_FLANNING As String = "VH_Flanning"
    Friend Const PFL_CAN_CENSUS_MW As String = "MW"
    Friend Const PFL_CAN_CENSUS_MARRIED As String = "Married"
    Friend Const PFL_CAN_CENSUS_SCHOOL As String = "School"
    Friend Const PFL_CAN_CENSUS_DEAF As String = "Deaf"
    Friend Const PFL_CAN_CENSUS_BLIND As String = "Blind"
    Friend Const PFL_CAN_CENSUS_MIND As String = "Mind"
    Friend Const PFL_CAN_CENSUS_EHTNICOROGIN As String = "EhtnicOrigin"
    Friend Const PFL_CAN_CENSUS_HOUSE As String = "House"
    Friend Const PFL_CAN_CENSUS_FARM As String = "Farm"
    Friend Const PFL_CAN_CENSUS_FIXEDCAPITAL As String = "FixedCapital"
    Friend Const PFL_CAN_CENSUS_FLOATINGCAPITAL As String = "FloatingCapital"
    Friend Const PFL_CAN_CENSUS_EMPLOYED_MONTHOPERATION As String = "Employed_MonthOperation"
    Friend Const PFL_CAN_CENSUS_EMPLOYED_MALEOVER16 As String = "Employed_MaleOver16"
    Friend Const PFL_CAN_CENSUS_EMPLOYED_FEMALEOVER16 As String = "Employed_FemaleOver16"
    Friend Const PFL_CAN_CENSUS_EMPLOYED_BOYSUNDER16 As String = "Employed_BoysUnder16"
    Friend Const PFL_CAN_CENSUS_EMPLOYED_GIRLSUNDER16 As String = "Employed_GirlsUnder16"
    Friend Const PFL_CAN_CENSUS_EMPLOYED_PAYED As String = "Employed_Payed"
    Friend Const PFL_CAN_CENSUS_MOVINGPOWER_KIND As String = "MovingPower_Kind"
    Friend Const PFL_CAN_CENSUS_MOVINGPOWER_FORCE As String = "MovingPower_Force"
    Friend Const PFL_CAN_CENSUS_RAW_KIND As String = "Raw_Kind"
    Friend Const PFL_CAN_CENSUS_RAW_QUANTITIES As String = "Raw_Quantities"
    Friend Const PFL_CAN_CENSUS_RAW_VALUE As String = "Raw_Value"
    Friend Const PFL_CAN_CENSUS_PRODUCTS_KIND As String = "Products_Kind"
    Friend Const PFL_CAN_CENSUS_PRODUCTS_QUANTITIES As String = "Products_Quantities"
    Friend Const PFL_CAN_CENSUS_PRODUCTS_VALUES As String = "Products_Value"
    Friend Const PFL_CAN_CENSUS_BORNLAST12MONTH As String = "BornLast12Month"
    Friend Const PFL_CAN_CENSUS_DEATHMONTH As String = "DeathMonth"
    Friend Const PFL_CAN_CENSUS_MARRIEDMONTH As String = "MarriedMonth"
    Friend Const PFL_CAN_CENSUS_VESSELS As String = "Vessels"
    Friend Const PFL_CAN_CENSUS_CONSTRUCTION As String = "Construction"
    Friend Const PFL_CAN_CENSUS_INHABITED As String = "Inhabited"
    Friend Const PFL_CAN_CENSUS_UNINHABITED As String = "Uninhabited"
    Friend Const PFL_CAN_CENSUS_FAMILIES As String = "Families"
    Friend Const PFL_CAN_CENSUS_FATHERPLACEBORN As String = "Father_PlaceBorn"
    Friend Const PFL_CAN_CENSUS_MOTHERPLACEBORN As String = "Mother_PlaceBorn"
    Friend Const PFL_CAN_CENSUS_FRENCHCANADIAN As String = "FrenchCanadian"
    Friend Const PFL_CAN_CENSUS_FORESTWHITE As String = "Forest_White"
    Friend Const PFL_CAN_CENSUS_FORESTRED As String = "Forest_Red"
    Friend Const PFL_CAN_CENSUS_FORESTSQUARE As String = "Forest_Square"
    Friend Const PFL_CAN_CENSUS_FORESTSIDED As String = "Forest_Sided"
    Friend Const PFL_CAN_CENSUS_FORESTBIRCH As String = "Forest_Birch"
    Friend Const PFL_CAN_CENSUS_FORESTELM As String = "Forest_Elm"
    Friend Const PFL_CAN_CENSUS_FORESTBLACK As String = "Forest_Black"
    Friend Const PFL_CAN_CENSUS_FORESTOTHER As String = "Forest_Other"
    Friend Const PFL_CAN_CENSUS_FORESTNHICKORY As String = "Forest_Hickory"
    Friend Const PFL_CAN_CENSUS_FORESTOTHERSQUARE As String = "Forest_OtherSquare"
    Friend Const PFL_CAN_CENSUS_FORESTPINE As String = "Forest_Pine"
    Friend Const PFL_CAN_CENSUS_FORESTSPRUCE As String = "Forest_Spruce"
    Friend Const PFL_CAN_CENSUS_FORESTSPARCE As String = "Forest_Sparce"
    Friend Const PFL_CAN_CENSUS_FORESTSTAVES As String = "Forest_Staves"
    Friend Const PFL_CAN_CENSUS_FORESTLATH As String = "Forest_Lath"
    Friend Const PFL_CAN_CENSUS_FORESTTANBARK As String = "Forest_Tanbark"
    Friend Const PFL_CAN_CENSUS_FORESTFINEWOOD As String = "Forest_Finewood"
    Friend Const PFL_CAN_CENSUS_SHIPPINGSTEAMSHARES As String = "Shipping_SteamShares"
    Friend Const PFL_CAN_CENSUS_SHIPPINGSTEAMTONNAGE As String = "Shipping_SteamTonnage"
    Friend Const PFL_CAN_CENSUS_SHIPPINGSAILINGSHARES As String = "Shipping_SailingShares"
    Friend Const PFL_CAN_CENSUS_SHIPPINGSAILINGTONNAGE As String = "Shipping_SailingTonnage"
    Friend Const PFL_CAN_CENSUS_BARGESHARES As String = "Shipping_BargesShares"
    Friend Const PFL_CAN_CENSUS_BARGESTONNAGE As String = "Shipping_BargesTonnage"
    Friend Const PFL_CAN_CENSUS_VESSELSNUM As String = "Shipping_VesselsNum"
    Friend Const PFL_CAN_CENSUS_VESSELSMEN As String = "Shipping_VesselsMen"
    Friend Const PFL_CAN_CENSUS_BOATSNUM As String = "Shipping_BoatsNum"
    Friend Const PFL_CAN_CENSUS_BOATSMEN As String = "Shipping_BoatsMen"
    Friend Const PFL_CAN_CENSUS_SHOREMEN As String = "Shipping_Shoremen"
    Friend Const PFL_CAN_CENSUS_SHIPPINGNETS As String = "Shipping_Nets"
    Friend Const PFL_CAN_CENSUS_SHIPPINGWEIR As String = "Shipping_Weir"
    Friend Const PFL_CAN_CENSUS_SHIPPINGCOD As String = "Shipping_Cod"
    Friend Const PFL_CAN_CENSUS_SHIPPINGHADDOCK As String = "Shipping_Haddock"
    Friend Const PFL_CAN_CENSUS_SHIPPINGSOUNDS As String = "Shipping_Sounds"
    Friend Const PFL_CAN_CENSUS_SHIPPINGHERRINGS As String = "Shipping_Herrings"
    Friend Const PFL_CAN_CENSUS_SHIPPINGGAS As String = "Shipping_Gas"
    Friend Const PFL_CAN_CENSUS_SHIPPINGMACKEREL As String = "Shipping_Mackerel"
    Friend Const PFL_CAN_CENSUS_SHIPPINGSARDINED As String = "Shipping_Sardines"
    Friend Const PFL_CAN_CENSUS_SHIPPINGHALIBUT As String = "Shipping_Halibut"
    Friend Const PFL_CAN_CENSUS_SHIPPINGSALMON As String = "Shipping_Salmon"
    Friend Const PFL_CAN_CENSUS_SHIPPINGSHAD As String = "Shipping_Shad"
    Friend Const PFL_CAN_CENSUS_SHIPPINGEELS As String = "Shipping_Eels"
    Friend Const PFL_CAN_CENSUS_SHIPPINGWHITEFISH As String = "Shipping_WhiteFish"
    Friend Const PFL_CAN_CENSUS_SHIPPINGTROUT As String = "Shipping_Trout"
    Friend Const PFL_CAN_CENSUS_SHIPPINGOTHERFISHES As String = "Shipping_OtherFishes"
    Friend Const PFL_CAN_CENSUS_SHIPPINGROES As String = "Shipping_Roes"
    Friend Const PFL_CAN_CENSUS_SHIPPINGOYSTERS As String = "Shipping_Oysters"
    Friend Const PFL_CAN_CENSUS_SHIPPINGCODLIVEROIL As String = "Shipping_CodLiverOil"
    Friend Const PFL_CAN_CENSUS_SHIPPINGFISHOIL As String = "Shipping_FishOil"
    Friend Const PFL_CAN_CENSUS_MINERALGOLD As String = "Mineral_Gold"
    Friend Const PFL_CAN_CENSUS_MINERALSILVER As String = "Mineral_Silver"
    Friend Const PFL_CAN_CENSUS_MINERALCOOPER As String = "Mineral_Cooper"
    Friend Const PFL_CAN_CENSUS_MINERALIRON As String = "Mineral_Iron"
    Friend Const PFL_CAN_CENSUS_MINERALPETRIES As String = "Mineral_Petries"
    Friend Const PFL_CAN_CENSUS_MINERALMANGANESE As String = "Mineral_Manganese"
    Friend Const PFL_CAN_CENSUS_MINERALLEAD As String = "Mineral_Lead"
    Friend Const PFL_CAN_CENSUS_MINRALCOAL As String = "Mineral_Coal"
    Friend Const PFL_CAN_CENSUS_MINERALPEAT As String = "Mineral_Peat"
    Friend Const PFL_CAN_CENSUS_MINERALPLUMBANGO As String = "Mineral_Plumbango"
    Friend Const PFL_CAN_CENSUS_MINARALGYPSUM As String = "Mineral_Gypsum"
    Friend Const PFL_CAN_CENSUS_MINARALPHOSPHATE As String = "Mineral_Phoshpate"
    Friend Const PFL_CAN_CENSUS_MINAREALMICA As String = "Mineral_Mica"
    Friend Const PFL_CAN_CENSUS_MINARALCRUDE As String = "Mineral_Crude"
    Friend Const PFL_CAN_CENSUS_MINERALSALT As String = "Mineral_Salt"
    Friend Const PFL_CAN_CENSUS_MINERALGRAINED As String = "Mineral_Grained"
    Friend Const PFL_CAN_CENSUS_MINERALBUILDINGS As String = "Mineral_Building"
    Friend Const PFL_CAN_CENSUS_MINERALROOFING As String = "Mineral_Roofing"
    ''' <summary>
    ''' The value is Habilitation, while the constant name is HABILITIATION, as in the all-census
    ''' set.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_HABILITIATION As String = "Habilitation"
    Friend Const PFL_CAN_CENSUS_HOUSES_INCONSTRUCTION As String = "Houses_InConstruction"
    Friend Const PFL_CAN_CENSUS_HOUSES_INMATES As String = "Houses_Inmates"
    Friend Const PFL_CAN_CENSUS_HOUSES_VACANT As String = "Houses_Vacant"
    Friend Const PFL_CAN_CENSUS_HOUSES_INHABITED As String = "Houses_Inhabited"
    Friend Const PFL_CAN_CENSUS_HOUSES_INSTITUTIONID As String = "Houses_InstitutionID"
    Friend Const PFL_CAN_CENSUS_HOUSES_BUILDINGS As String = "Houses_Buildings"
    Friend Const PFL_CAN_CENSUS_HOUSES_FAMILIES As String = "Houses_Families"
    Friend Const PFL_CAN_CENSUS_HOUSES_ROOMS As String = "Houses_Rooms"
    Friend Const PFL_CAN_CENSUS_REOWNED_TOTAL As String = "REOwned_Total"
    Friend Const PFL_CAN_CENSUS_REOWNED_TOWN As String = "REOwned_Town"
    Friend Const PFL_CAN_CENSUS_REOWNED_DWELLING As String = "REOwned_Dwelling"
    Friend Const PFL_CAN_CENSUS_REOWNED_STORES As String = "REOwned_Stores"
    Friend Const PFL_CAN_CENSUS_REOWNED_BARNS As String = "REOwned_Barns"
    Friend Const PFL_CAN_CENSUS_REOWNED_SILOS As String = "REOwned_Silos"
    ''' <summary>
    ''' Spelled REOwned_Manifacturing, unlike REOtherwise_Manufacturing below. This matches the
    ''' all-census set.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_REOWNED_MANUFACTURING As String = "REOwned_Manifacturing"
    Friend Const PFL_CAN_CENSUS_REOTHERWISE_TOTAL As String = "REOtherwise_Total"
    Friend Const PFL_CAN_CENSUS_REOTHERWISE_TOWN As String = "REOtherwise_Town"
    Friend Const PFL_CAN_CENSUS_REOTHERWISE_DWELLING As String = "REOtherwise_Dwelling"
    Friend Const PFL_CAN_CENSUS_REOTHERWISE_STORES As String = "REOtherwise_Stores"
    Friend Const PFL_CAN_CENSUS_REOTHERWISE_BARNS As String = "REOtherwise_Barns"
    Friend Const PFL_CAN_CENSUS_REOTHERWISE_SILOS As String = "REOtherwise_Silos"
    Friend Const PFL_CAN_CENSUS_REOTHERWISE_MANUFACTURING As String = "REOtherwise_Manufacturing"
    Friend Const PFL_CAN_CENSUS_CHURCH_RELIGIONID As String = "Church_ReligionID"
    Friend Const PFL_CAN_CENSUS_CHURCH_COMMUNICANTS As String = "Church_Communicants"
    Friend Const PFL_CAN_CENSUS_CHURCH_CAPACITY As String = "Church_Capacity"
    Friend Const PFL_CAN_CENSUS_SUNDAYSCHOOL_RELIGIONID As String = "SundaySchool_ReligionID"
    Friend Const PFL_CAN_CENSUS_SUNDAYSCHOOL_OFFICERS As String = "SundaySchool_Officers"
    Friend Const PFL_CAN_CENSUS_SUNDAYSCHOOL_SCHOLARS As String = "SundaySchool_Scholars"
    Friend Const PFL_CAN_CENSUS_PUBLICSCHOOL_ROOMS As String = "PublicSchool_Rooms"
    Friend Const PFL_CAN_CENSUS_PUBLICSCHOOL_TEACHERS As String = "PublicSchool_Teachers"
    Friend Const PFL_CAN_CENSUS_PUBLICSCHOOL_SCHOLARS As String = "PublicSchool_Scholars"
    Friend Const PFL_CAN_CENSUS_PUBLICSCHOOL_DAY As String = "PublicSchool_Day"
    Friend Const PFL_CAN_CENSUS_PUBLICSCHOOL_MONTHID As String = "PublicSchool_MonthID"
    Friend Const PFL_CAN_CENSUS_PUBLICSCHOOL_YEAR As String = "PublicSchool_Year"
    Friend Const PFL_CAN_CENSUS_REASON As String = "Reason"
    Friend Const PFL_CAN_CENSUS_ENUMERATED_DAY As String = "Enumerated_Day"
    Friend Const PFL_CAN_CENSUS_ENUMERATED_MONTHID As String = "Enumerated_MonthID"
    Friend Const PFL_CAN_CENSUS_ENUMERATED_YEAR As String = "Enumerated_Year"
    Friend Const PFL_CAN_CENSUS_DW As String = "DW"
    Friend Const PFL_CAN_CENSUS_FAM As String = "Fam"
    ''' <summary>
    ''' YearImmigranted is also the US string under PFL_US_YEARIMMIGRANTED, so the all-census,
    ''' Canada and US sets all carry the same text here.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_YEARIMIGRANTED As String = "YearImmigranted"
    Friend Const PFL_CAN_CENSUS_YEARNAT As String = "YearNat"
    Friend Const PFL_CAN_CENSUS_ORIGIN As String = "Origin"
    Friend Const PFL_CAN_CENSUS_OWNMEANS As String = "OwnMeans"
    Friend Const PFL_CAN_CENSUS_EMPLOYERS As String = "Employers"
    Friend Const PFL_CAN_CENSUS_EMPLOYEE As String = "Employee"
    Friend Const PFL_CAN_CENSUS_OWNACCOUNT As String = "OwnAccount"
    Friend Const PFL_CAN_CENSUS_WORKINGTRADE As String = "WorkingTrade"
    Friend Const PFL_CAN_CENSUS_MONTHFACTORY As String = "MonthFactory"
    Friend Const PFL_CAN_CENSUS_MONTHHOME As String = "MonthHome"
    Friend Const PFL_CAN_CENSUS_MONTHOTHER As String = "MonthOther"
    Friend Const PFL_CAN_CENSUS_EARNINGS As String = "Earnings"
    Friend Const PFL_CAN_CENSUS_EXTRAEARNINGS As String = "ExtraEarnings"
    Friend Const PFL_CAN_CENSUS_SM As String = "SM"
    Friend Const PFL_CAN_CENSUS_READ As String = "Read"
    Friend Const PFL_CAN_CENSUS_WRITE As String = "Write"
    Friend Const PFL_CAN_CENSUS_ENGLISH As String = "English"
    Friend Const PFL_CAN_CENSUS_FRENCH As String = "French"
    Friend Const PFL_CAN_CENSUS_MOTHERTONGUE As String = "MotherTongue"
    Friend Const PFL_CAN_CENSUS_INFIRMITIES As String = "Infirmities"
    Friend Const PFL_CAN_CENSUS_POSTOFFICE As String = "PostOffice"
    Friend Const PFL_CAN_CENSUS_COWS As String = "Cows"
    Friend Const PFL_CAN_CENSUS_CATTLE As String = "Cattle"
    Friend Const PFL_CAN_CENSUS_SECTION As String = "Section"
    Friend Const PFL_CAN_CENSUS_TOWNSHIP As String = "Township"
    Friend Const PFL_CAN_CENSUS_MERIDIAN As String = "Meridian"
    Friend Const PFL_CAN_CENSUS_STATUS As String = "Status"
    Friend Const PFL_CAN_CENSUS_BIRTHYEAR As String = "BirthYear"
    Friend Const PFL_CAN_CENSUS_INDUSTRY As String = "Industry"
    Friend Const PFL_CAN_CENSUS_OTHERWORK As String = "OtherWork"
    Friend Const PFL_CAN_CENSUS_MICIANINDIAN As String = "MicianIndian"
    Friend Const PFL_CAN_CENSUS_RADIO As String = "Radio"
    Friend Const PFL_CAN_CENSUS_CLASSWORKERS As String = "ClassWorkers"
    Friend Const PFL_CAN_CENSUS_READWRITE As String = "ReadWrite"
    Friend Const PFL_CAN_CENSUS_TOTALEARNING As String = "TotalEarnings"
    ''' <summary>
    ''' Ammount keeps its double m, as in the all-census set.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_AMMOUNT As String = "Ammount"
    Friend Const PFL_CAN_CENSUS_ROOMS As String = "Rooms"
    Friend Const PFL_CAN_CENSUS_KIND As String = "Kind"
    Friend Const PFL_CAN_CENSUS_RESIDENCE1935 As String = "Residence1935"
    Friend Const PFL_CAN_CENSUS_RACE As String = "Race"
    Friend Const PFL_CAN_CENSUS_YEARRESIDENCE As String = "YearResidence"
    Friend Const PFL_CAN_CENSUS_YEARSCHOOL As String = "YearSchool"
    Friend Const PFL_CAN_CENSUS_AGELEFTSCHOOL As String = "AgeLeftSchool"
    Friend Const PFL_CAN_CENSUS_IFSCHOOL As String = "IfSchool"
    Friend Const PFL_CAN_CENSUS_MONTHSCHOOL As String = "MonthSchool"
    Friend Const PFL_CAN_CENSUS_TBLAST5YEARS As String = "TbLast5Years"
    Friend Const PFL_CAN_CENSUS_TBNOW As String = "TBNow"
    Friend Const PFL_CAN_CENSUS_CHESTXRAY As String = "ChestXRay"
    Friend Const PFL_CAN_CENSUS_WEEKSUNEMPLOYER As String = "WeeksUnemployer"
    Friend Const PFL_CAN_CENSUS_WAGES As String = "Wages"
    Friend Const PFL_CAN_CENSUS_PER As String = "Per"
    ''' <summary>
    ''' Occupationin1935ID ends the run that matches the all-census set. Each set is its own list of
    ''' constants, so a column added to one of the two is not added to the other.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_OCCUPATIONIN1935ID As String = "Occupationin1935ID"
    ''' <summary>
    ''' These four columns extend the Canada set only. The PFL_ALL_CENSUS_ set has no constant
    ''' for MilSvc, WhereEmployed, EstablishmentID or Company.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_MILSVC As String = "MilSvc"
    Friend Const PFL_CAN_CENSUS_WHEREEMPLOYED As String = "WhereEmployed"
    ''' <summary>
    ''' EstablishmentID follows WhereEmployed. Company, declared next, uses the same string as the
    ''' US Company column.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_ESTABLISHMENT_ID As String = "EstablishmentID"
    Friend Const PFL_CAN_CENSUS_COMPANY As String = "Company"

    'Queries for Canada Squares
    Friend Const PFL_CAN_CENSUS_DELETE = "qryPeopleFileLinkCANCensusDelete"
    ''' <summary>
    ''' The Canada base and _A tables each have their own delete query.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_DELETE_A = "qryPeopleFileLinkCANCensusDelete_A"
    ''' <summary>
    ''' The base Canada table has an UPDATE query plus _1, _2 and _3 updates. Changing a
    ''' base-table column may touch any of these four query names.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_UPDATE = "qryPeopleFileLinkCANCensusUpdate"
    ''' <summary>
    ''' The numbered base-table updates add the number after an underscore, _1 to _3. The _A table's
    ''' updates use _A1 and _A2, so the two tables' update suffixes never coincide.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_UPDATE_1 = "qryPeopleFileLinkCANCensusUpdate_1"
    Friend Const PFL_CAN_CENSUS_UPDATE_2 = "qryPeopleFileLinkCANCensusUpdate_2"
    Friend Const PFL_CAN_CENSUS_UPDATE_3 = "qryPeopleFileLinkCANCensusUpdate_3"
    ''' <summary>
    ''' The _A table has no single update constant. Its updates are split between A1 and A2.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_UPDATE_A1 = "qryPeopleFileLinkCANCensusUpdate_A1"
    ''' <summary>
    ''' Together the Canada tables have fifteen query constants: two inserts, two GetByID, two
    ''' GetByDocID, one _A business query, two deletes and six updates.
    ''' </summary>
    Friend Const PFL_CAN_CENSUS_UPDATE_A2 = "qryPeopleFileLinkCANCensusUpdate_A2"


    'Census Subst
    Friend Const PFL_CENSUS_SUBST_ID As String = "ID"
    ''' <summary>
    ''' Same column strings as the PFL_DOCUMENTS_ set, including Acres_UderCrops. Only the table
    ''' and the five query names below differ.
    ''' </summary>
    Friend Const PFL_CENSUS_SUBST_PersonID As String = "PersonID"
    Friend Const PFL_CENSUS_SUBST_DocumentID As String = "DocumentID"
    Friend Const PFL_CENSUS_SUBST_DocumentTypeID As String = "DocumentTypeID"
    Friend Const PFL_CENSUS_SUBST_Page As String = "Page"
    ''' <summary>
    ''' BusinessName stands where the census sets have Line, as in the document set.
    ''' </summary>
    Friend Const PFL_CENSUS_SUBST_BusinessName As String = "BusinessName"
    Friend Const PFL_CENSUS_SUBST_Day As String = "Day"
    Friend Const PFL_CENSUS_SUBST_Month As String = "Month"
    Friend Const PFL_CENSUS_SUBST_Year As String = "Year"
    Friend Const PFL_CENSUS_SUBST_Industry As String = "Industry"
    Friend Const PFL_CENSUS_SUBST_Remarks As String = "Remarks"
    Friend Const PFL_CENSUS_SUBST_SurnameID As String = "SurnameID"
    Friend Const PFL_CENSUS_SUBST_GivenID As String = "GivenID"
    Friend Const PFL_CENSUS_SUBST_CityID As String = "CityID"
    Friend Const PFL_CENSUS_SUBST_StateID As String = "StateID"
    Friend Const PFL_CENSUS_SUBST_StreetID As String = "StreetID"
    Friend Const PFL_CENSUS_SUBST_ParishID As String = "ParishID"
    Friend Const PFL_CENSUS_SUBST_CountryID As String = "CountryID"
    Friend Const PFL_CENSUS_SUBST_CountyID As String = "CountyID"
    Friend Const PFL_CENSUS_SUBST_DistrictID As String = "DistrictID"
    Friend Const PFL_CENSUS_SUBST_RoleID As String = "RoleID"
    Friend Const PFL_CENSUS_SUBST_OccupationID As String = "OccupationID"
    Friend Const PFL_CENSUS_SUBST_LandDesc As String = "LandDesc"
    Friend Const PFL_CENSUS_SUBST_Section As String = "Section"
    Friend Const PFL_CENSUS_SUBST_TownshipNo As String = "TownshipNo"
    Friend Const PFL_CENSUS_SUBST_Range As String = "Range"
    Friend Const PFL_CENSUS_SUBST_Acres As String = "Acres"
    Friend Const PFL_CENSUS_SUBST_Employed As String = "Employed"
    Friend Const PFL_CENSUS_SUBST_OwnsHome As String = "OwnsHome"
    Friend Const PFL_CENSUS_SUBST_RentsHome As String = "RentsHome"
    Friend Const PFL_CENSUS_SUBST_Boards As String = "Boards"
    Friend Const PFL_CENSUS_SUBST_WardNo As String = "WardNo"
    Friend Const PFL_CENSUS_SUBST_PostalCode As String = "PostalCode"
    Friend Const PFL_CENSUS_SUBST_PlaceNameID As String = "PlaceNameID"
    Friend Const PFL_CENSUS_SUBST_PhoneNumber As String = "PhoneNumber"
    Friend Const PFL_CENSUS_SUBST_BirthYear As String = "BirthYear"
    Friend Const PFL_CENSUS_SUBST_Sex As String = "Sex"
    Friend Const PFL_CENSUS_SUBST_Age As String = "Age"
    Friend Const PFL_CENSUS_SUBST_OnBallotNo As String = "OnBallotNo"
    Friend Const PFL_CENSUS_SUBST_PollTax As String = "PollTax"
    Friend Const PFL_CENSUS_SUBST_Qualification As String = "Qualification"
    Friend Const PFL_CENSUS_SUBST_LineNo As String = "LineNo"
    Friend Const PFL_CENSUS_SUBST_Desc As String = "Desc"
    Friend Const PFL_CENSUS_SUBST_LotNo As String = "LotNo"
    Friend Const PFL_CENSUS_SUBST_BlockNo As String = "BlockNo"
    Friend Const PFL_CENSUS_SUBST_LotSize As String = "LotSize"
    Friend Const PFL_CENSUS_SUBST_RangeNo As String = "RangeNo"
    Friend Const PFL_CENSUS_SUBST_SectionNo As String = "SectionNo"
    Friend Const PFL_CENSUS_SUBST_PropRealCash As String = "PropRealCash"
    Friend Const PFL_CENSUS_SUBST_PropPersCash As String = "PropPersCash"
    Friend Const PFL_CENSUS_SUBST_PropReal As String = "PropReal"
    Friend Const PFL_CENSUS_SUBST_PropPers As String = "PropPers"
    Friend Const PFL_CENSUS_SUBST_TaxGen As String = "TaxGen"
    Friend Const PFL_CENSUS_SUBST_TaxHigh As String = "TaxHigh"
    Friend Const PFL_CENSUS_SUBST_TaxElec As String = "TaxElec"
    Friend Const PFL_CENSUS_SUBST_TaxOther1 As String = "TaxOther1"
    Friend Const PFL_CENSUS_SUBST_TaxOther2 As String = "TaxOther2"
    Friend Const PFL_CENSUS_SUBST_TaxOther3 As String = "TaxOther3"
    Friend Const PFL_CENSUS_SUBST_TaxTotal As String = "TaxTotal"
    Friend Const PFL_CENSUS_SUBST_TownlandID As String = "TownlandID"
    Friend Const PFL_CENSUS_SUBST_MapNo As String = "MapNo"
    Friend Const PFL_CENSUS_SUBST_MapRef As String = "MapRef"
    Friend Const PFL_CENSUS_SUBST_ImmedLessorsID As String = "ImmedLessorsID"
    Friend Const PFL_CENSUS_SUBST_ContA As String = "ContA"
    Friend Const PFL_CENSUS_SUBST_ContR As String = "ContR"
    Friend Const PFL_CENSUS_SUBST_ContP As String = "ContP"
    Friend Const PFL_CENSUS_SUBST_LandJ As String = "LandJ"
    Friend Const PFL_CENSUS_SUBST_LandS As String = "LandS"
    Friend Const PFL_CENSUS_SUBST_LandD As String = "LandD"
    Friend Const PFL_CENSUS_SUBST_BuildJ As String = "BuildJ"
    Friend Const PFL_CENSUS_SUBST_BuildS As String = "BuildS"
    Friend Const PFL_CENSUS_SUBST_BuildD As String = "BuildD"
    Friend Const PFL_CENSUS_SUBST_RailJ As String = "RailJ"
    Friend Const PFL_CENSUS_SUBST_RailS As String = "RailS"
    Friend Const PFL_CENSUS_SUBST_RailD As String = "RailD"
    Friend Const PFL_CENSUS_SUBST_TotalJ As String = "TotalJ"
    Friend Const PFL_CENSUS_SUBST_TotalS As String = "TotalS"
    Friend Const PFL_CENSUS_SUBST_TotalD As String = "TotalD"
    Friend Const PFL_CENSUS_SUBST_TitheAcreS As String = "TitheAcreS"
    Friend Const PFL_CENSUS_SUBST_TitheAcreD As String = "TitheAcreD"
    Friend Const PFL_CENSUS_SUBST_TitheAnnJ As String = "TitheAnnJ"
    Friend Const PFL_CENSUS_SUBST_TitheAnnS As String = "TitheAnnS"
    Friend Const PFL_CENSUS_SUBST_TitheAnnD As String = "TitheAnnD"
    Friend Const PFL_CENSUS_SUBST_Extra1 As String = "Extra1"
    Friend Const PFL_CENSUS_SUBST_Extra2 As String = "Extra2"
    Friend Const PFL_CENSUS_SUBST_Extra3 As String = "Extra3"
    Friend Const PFL_CENSUS_SUBST_Extra4 As String = "Extra4"
    Friend Const PFL_CENSUS_SUBST_Extra5 As String = "Extra5"
    Friend Const PFL_CENSUS_SUBST_UpdateDate As String = "UpdateDate"
    Friend Const PFL_CENSUS_SUBST_UpdatedBy As String = "UpdatedBy"
    Friend Const PFL_CENSUS_SUBST_Lot As String = "Lot"
    Friend Const PFL_CENSUS_SUBST_Acres_UnderTotal As String = "Acres_UnderTotal"
    ''' <summary>
    ''' Acres_UderCrops, Acres_UderPasture and Acres_UderOrchard are the same strings as in the
    ''' document set, not the census Acres_Under spellings.
    ''' </summary>
    Friend Const PFL_CENSUS_SUBST_Acres_UderCrops As String = "Acres_UderCrops"
    Friend Const PFL_CENSUS_SUBST_Acres_UderPasture As String = "Acres_UderPasture"
    Friend Const PFL_CENSUS_SUBST_Acres_UderOrchard As String = "Acres_UderOrchard"
    Friend Const PFL_CENSUS_SUBST_Acres_Wood As String = "Acres_Wood"
    Friend Const PFL_CENSUS_SUBST_Acres_CashValueFarm As String = "Acres_CashValueFarm"
    Friend Const PFL_CENSUS_SUBST_Acres_CashValueFarmImplements As String = "Acres_CashValueFarmImplements"
    Friend Const PFL_CENSUS_SUBST_Fall_Acres As String = "Fall_Acres"
    Friend Const PFL_CENSUS_SUBST_Fall_Bushles As String = "Fall_Bushles"
    Friend Const PFL_CENSUS_SUBST_Spring_Acres As String = "Spring_Acres"
    Friend Const PFL_CENSUS_SUBST_Spring_Bushles As String = "Spring_Bushles"
    Friend Const PFL_CENSUS_SUBST_Barley_Acres As String = "Barley_Acres"
    Friend Const PFL_CENSUS_SUBST_Barley_Bushles As String = "Barley_Bushles"
    Friend Const PFL_CENSUS_SUBST_Rye_Acres As String = "Rye_Acres"
    Friend Const PFL_CENSUS_SUBST_Rye_Bushles As String = "Rye_Bushles"
    Friend Const PFL_CENSUS_SUBST_Peas_Acres As String = "Peas_Acres"
    Friend Const PFL_CENSUS_SUBST_Peas_Bushles As String = "Peas_Bushles"
    Friend Const PFL_CENSUS_SUBST_Oats_Acres As String = "Oats_Acres"
    Friend Const PFL_CENSUS_SUBST_Oats_Bushles As String = "Oats_Bushles"
    Friend Const PFL_CENSUS_SUBST_Buck_Acres As String = "Buck_Acres"
    Friend Const PFL_CENSUS_SUBST_Buck_Bushles As String = "Buck_Bushles"
    Friend Const PFL_CENSUS_SUBST_IndianCorn_Acres As String = "IndianCorn_Acres"
    Friend Const PFL_CENSUS_SUBST_IndianCorn_Bushles As String = "IndianCorn_Bushles"
    Friend Const PFL_CENSUS_SUBST_Potatoes_Acres As String = "Potatoes_Acres"
    Friend Const PFL_CENSUS_SUBST_Potatoes_Bushles As String = "Potatoes_Bushles"
    Friend Const PFL_CENSUS_SUBST_Turnips_Acres As String = "Turnips_Acres"
    Friend Const PFL_CENSUS_SUBST_Turnips_Bushles As String = "Turnips_Bushles"
    Friend Const PFL_CENSUS_SUBST_Mangel_Acres As String = "Mangel_Acres"
    Friend Const PFL_CENSUS_SUBST_Mangel_Bushles As String = "Mangel_Bushles"
    Friend Const PFL_CENSUS_SUBST_CarrotsBushels As String = "CarrotsBushels"
    Friend Const PFL_CENSUS_SUBST_BeansBushels As String = "BeansBushels"
    Friend Const PFL_CENSUS_SUBST_Hops As String = "Hops"
    Friend Const PFL_CENSUS_SUBST_Hay As String = "Hay"
    Friend Const PFL_CENSUS_SUBST_CloverSeed As String = "CloverSeed"
    Friend Const PFL_CENSUS_SUBST_Flax As String = "Flax"
    Friend Const PFL_CENSUS_SUBST_Wool As String = "Wool"
    Friend Const PFL_CENSUS_SUBST_MapleSugar As String = "MapleSugar"
    Friend Const PFL_CENSUS_SUBST_CiderGal As String = "CiderGal"
    Friend Const PFL_CENSUS_SUBST_FulledCloth As String = "FulledCloth"
    Friend Const PFL_CENSUS_SUBST_LinenYards As String = "LinenYards"
    Friend Const PFL_CENSUS_SUBST_FlannelYards As String = "FlannelYards"
    Friend Const PFL_CENSUS_SUBST_BullsOxen As String = "BullsOxen"
    Friend Const PFL_CENSUS_SUBST_Steers As String = "Steers"
    Friend Const PFL_CENSUS_SUBST_MilchCows As String = "MilchCows"
    Friend Const PFL_CENSUS_SUBST_Value As String = "Value"
    Friend Const PFL_CENSUS_SUBST_Colts As String = "Colts"
    Friend Const PFL_CENSUS_SUBST_Pigs As String = "Pigs"
    Friend Const PFL_CENSUS_SUBST_Butter As String = "Butter"
    Friend Const PFL_CENSUS_SUBST_Cheese As String = "Cheese"
    Friend Const PFL_CENSUS_SUBST_Beef As String = "Beef"
    Friend Const PFL_CENSUS_SUBST_Pork As String = "Pork"
    Friend Const PFL_CENSUS_SUBST_Fish_Dried As String = "Fish_Dried"
    Friend Const PFL_CENSUS_SUBST_Fish_Salted As String = "Fish_Salted"
    Friend Const PFL_CENSUS_SUBST_Fish_Fresh As String = "Fish_Fresh"
    Friend Const PFL_CENSUS_SUBST_Minerals_Kept As String = "Minerals_Kept"
    Friend Const PFL_CENSUS_SUBST_Minerals_Value1 As String = "Minerals_Value1"
    Friend Const PFL_CENSUS_SUBST_Mineral_Cooper As String = "Mineral_Cooper"
    Friend Const PFL_CENSUS_SUBST_Mineral_Value As String = "Mineral_Value"
    Friend Const PFL_CENSUS_SUBST_Mineral_Iron As String = "Mineral_Iron"
    Friend Const PFL_CENSUS_SUBST_Minerals_Value2 As String = "Minerals_Value2"
    Friend Const PFL_CENSUS_SUBST_Minerals_Value3 As String = "Minerals_Value3"
    ''' <summary>
    ''' ProduceOrchards ends the substitute column list, just as it ends the document list.
    ''' </summary>
    Friend Const PFL_CENSUS_SUBST_ProduceOrchards As String = "ProduceOrchards"
    ''' <summary>
    ''' The substitute table has all five query kinds: insert, get by document, get by ID,
    ''' delete and update.
    ''' </summary>
    Friend Const PFL_CENSUS_SUBST_TABLE_NAME As String = "tblPeopleFileLinkCensusSubst"
    ''' <summary>
    ''' The substitute table's queries use the label CensusSubst: qryPeopleFileLinkCensusSubst
    ''' followed by Insert, GetByDocID, GetByID, Delete or Update.
    ''' </summary>
    Friend Const PFL_CENSUS_SUBST_INSERT As String = "qryPeopleFileLinkCensusSubstInsert"
    Friend Const PFL_CENSUS_SUBST_GET_BY_DOC_ID As String = "qryPeopleFileLinkCensusSubstGetByDocID"
    ''' <summary>
    ''' The document table's GET_BY_ID constant names a DocumentDetail query. This GET_BY_ID names
    ''' the plain GetByID query under the table's own label.
    ''' </summary>
    Friend Const PFL_CENSUS_SUBST_GET_BY_ID As String = "qryPeopleFileLinkCensusSubstGetByID"
    Friend Const PFL_CENSUS_SUBST_DELETE As String = "qryPeopleFileLinkCensusSubstDelete"
    Friend Const PFL_CENSUS_SUBST_UPDATE As String = "qryPeopleFileLinkCensusSubstUpdate"
    'US CENSUS FIELDS
    Friend Const PFL_US_CENSUS_ID As String = "ID"
    ''' <summary>
    ''' The US set has both BusinessLinkedID here and BusinessID further down. They are two
    ''' columns, not one column named twice.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PERSONID As String = "PersonID"
    Friend Const PFL_US_CENSUS_DOCUMENTID As String = "DocumentID"
    Friend Const PFL_US_CENSUS_DOCUMENTTYPEID As String = "DocumentTypeID"
    ''' <summary>
    ''' BusinessLinkedID is the only column the US set places inside the key block, between
    ''' DocumentTypeID and Page.
    ''' </summary>
    Friend Const PFL_US_CENSUS_BUSINESSLINKEDID As String = "BusinessLinkedID"
    Friend Const PFL_US_CENSUS_PAGE As String = "Page"
    Friend Const PFL_US_CENSUS_LINE As String = "Line"
    ''' <summary>
    ''' Company here and CompanyT further down are separate columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_COMPANY As String = "Company"
    ''' <summary>
    ''' With BusinessLinkedID, Company and Ages added, the US set has 31 strings from ID to
    ''' UpdatedBy, against 28 in the all-census block. Position-based comparison between the two
    ''' sets therefore fails from the fifth entry onward.
    ''' </summary>
    Friend Const PFL_US_CENSUS_DAY As String = "Day"
    Friend Const PFL_US_CENSUS_MONTH As String = "Month"
    Friend Const PFL_US_CENSUS_YEAR As String = "Year"
    Friend Const PFL_US_CENSUS_STREETID As String = "StreetID"
    ''' <summary>
    ''' The US set has DwellingNo and FamilyNo here and Dw and Fam further down, and each pair is
    ''' two separate columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_DWELLINGNO As String = "DwellingNo"
    Friend Const PFL_US_CENSUS_FAMILYNO As String = "FamilyNo"
    Friend Const PFL_US_CENSUS_SURNAMEID As String = "SurnameID"
    Friend Const PFL_US_CENSUS_GIVENID As String = "GivenID"
    Friend Const PFL_US_CENSUS_AGE As String = "Age"
    ''' <summary>
    ''' Ages and Age are separate columns. PFL_US_AGES later names the same Ages string again.
    ''' </summary>
    Friend Const PFL_US_CENSUS_AGES As String = "Ages"
    Friend Const PFL_US_CENSUS_MARTIALSTATUS As String = "MartialStatus"
    Friend Const PFL_US_CENSUS_OCCUPATIONID As String = "OccupationID"
    Friend Const PFL_US_CENSUS_CITYID As String = "CityID"
    Friend Const PFL_US_CENSUS_REMARKS As String = "Remarks"
    Friend Const PFL_US_CENSUS_NATIONALITY As String = "Nationality"
    Friend Const PFL_US_CENSUS_RELIGIONID As String = "ReligionID"
    Friend Const PFL_US_CENSUS_DISABILITY As String = "Disability"
    Friend Const PFL_US_CENSUS_BIRTHPLACE As String = "BirthPlace"
    Friend Const PFL_US_CENSUS_RELATIONSHIP As String = "Relationship"
    Friend Const PFL_US_CENSUS_RELATIONID As String = "RelationID"
    Friend Const PFL_US_CENSUS_EMPLTYPE As String = "EmplType"
    Friend Const PFL_US_CENSUS_UPDATEDATE As String = "UpdateDate"
    Friend Const PFL_US_CENSUS_UPDATEDBY As String = "UpdatedBy"
    ''' <summary>
    ''' Males16andOver writes and in lower case. MalesUnder16, Females, AllOther and Slaves complete
    ''' this group of five count columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MALES16ANDOVER As String = "Males16andOver"
    Friend Const PFL_US_CENSUS_MALESUNDER16 As String = "MalesUnder16"
    Friend Const PFL_US_CENSUS_FEMALES As String = "Females"
    Friend Const PFL_US_CENSUS_ALLOTHER As String = "AllOther"
    Friend Const PFL_US_CENSUS_SLAVES As String = "Slaves"
    ''' <summary>
    ''' There are five age bands per sex, Under10, 1016, 1626, 2645 and Over45, making ten columns
    ''' across Males_ and Females_. The band text is part of each string and is not computed from
    ''' any number here.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MALESUNDER10 As String = "Males_Under10"
    Friend Const PFL_US_CENSUS_MALES1016 As String = "Males_1016"
    Friend Const PFL_US_CENSUS_MALES1626 As String = "Males_1626"
    Friend Const PFL_US_CENSUS_MALES2645 As String = "Males_2645"
    Friend Const PFL_US_CENSUS_MALESOVER45 As String = "Males_Over45"
    Friend Const PFL_US_CENSUS_FEMALESUNDER10 As String = "Females_Under10"
    Friend Const PFL_US_CENSUS_FEMALES1016 As String = "Females_1016"
    Friend Const PFL_US_CENSUS_FEMALES1626 As String = "Females_1626"
    Friend Const PFL_US_CENSUS_FEMALES2645 As String = "Females_2645"
    Friend Const PFL_US_CENSUS_FEMALESOVER45 As String = "Females_Over45"
    ''' <summary>
    ''' The slave and free colored groups here use four bands, Under14, 1426, 2645 and Over45, not
    ''' the five bands of the Males_ and Females_ groups above.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MALESLAVES_UNDER14 As String = "MaleSlaves_Under14"
    Friend Const PFL_US_CENSUS_MALESLAVES_1426 As String = "MaleSlaves_1426"
    Friend Const PFL_US_CENSUS_MALESLAVES_2645 As String = "MaleSlaves_2645"
    Friend Const PFL_US_CENSUS_MALESLAVES_OVER45 As String = "MaleSlaves_Over45"
    ''' <summary>
    ''' FreeColoredMales_ keeps Under and Over on both end bands. The female groups below do not all
    ''' follow this pattern.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FREECOLOREDMALES_UNDER14 As String = "FreeColoredMales_Under14"
    Friend Const PFL_US_CENSUS_FREECOLOREDMALES_1426 As String = "FreeColoredMales_1426"
    Friend Const PFL_US_CENSUS_FREECOLOREDMALES_2645 As String = "FreeColoredMales_2645"
    Friend Const PFL_US_CENSUS_FREECOLOREDMALES_OVER45 As String = "FreeColoredMales_Over45"
    ''' <summary>
    ''' The column is FemaleSlaves_14, without the Under that MaleSlaves_Under14 has. Building
    ''' these names from the male pattern would miss it.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FEMALESLAVES_UNDER14 As String = "FemaleSlaves_14"
    ''' <summary>
    ''' FemaleSlaves_1426 and FemaleSlaves_2645 keep the same middle bands as the male slave
    ''' columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FEMALESLAVES_1426 As String = "FemaleSlaves_1426"
    Friend Const PFL_US_CENSUS_FEMALESLAVES_2645 As String = "FemaleSlaves_2645"
    ''' <summary>
    ''' The column is FemaleSlaves_45, without the Over that MaleSlaves_Over45 has.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FEMALESLAVES_OVER45 As String = "FemaleSlaves_45"
    ''' <summary>
    ''' The column is FreeColoredFemales_14, while the Over45 counterpart below keeps its Over.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FREECOLOREDFEMALES_UNDER14 As String = "FreeColoredFemales_14"
    ''' <summary>
    ''' The two middle bands match the male colored ones; only the first band of this group drops
    ''' Under.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FREECOLOREDFEMALES_1426 As String = "FreeColoredFemales_1426"
    Friend Const PFL_US_CENSUS_FREECOLOREDFEMALES_2645 As String = "FreeColoredFemales_2645"
    Friend Const PFL_US_CENSUS_FREECOLOREDFEMALES_OVER45 As String = "FreeColoredFemales_Over45"
    ''' <summary>
    ''' The column is FreeWhiteMales_10 and the Over45 column is FreeWhiteMales_45. Neither
    ''' carries Under or Over, unlike the colored and slave groups.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_UNDER10 As String = "FreeWhiteMales_10"
    ''' <summary>
    ''' FreeWhiteMales_ has six bands: 10, 1016, 1618, 1626, 2645 and 45. The female list below has
    ''' five.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_1016 As String = "FreeWhiteMales_1016"
    ''' <summary>
    ''' The male list has a _1618 column. The female list below has no _1618 entry and goes from
    ''' _1016 straight to _1626.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_1618 As String = "FreeWhiteMales_1618"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_1626 As String = "FreeWhiteMales_1626"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_2645 As String = "FreeWhiteMales_2645"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_OVER45 As String = "FreeWhiteMales_45"
    ''' <summary>
    ''' Same pattern as the male list: FreeWhiteFemales_10 and FreeWhiteFemales_45 carry no
    ''' Under or Over.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_UNDER10 As String = "FreeWhiteFemales_10"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_1016 As String = "FreeWhiteFemales_1016"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_1626 As String = "FreeWhiteFemales_1626"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_2645 As String = "FreeWhiteFemales_2645"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_OVER45 As String = "FreeWhiteFemales_45"
    ''' <summary>
    ''' ForeignersNotNaturalized is one column. Naturalization under PFL_US_ is separate from it.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FOREIGNERSNOTNATURALIZED As String = "ForeignersNotNaturalized"
    ''' <summary>
    ''' The constant name says AGRICULTURAL, but the value is Agriculture.
    ''' </summary>
    Friend Const PFL_US_CENSUS_AGRICULTURAL As String = "Agriculture"
    ''' <summary>
    ''' Commerce and Manufactures are declared beside Agriculture. Manufactures is separate from
    ''' Manufactured further down and from Produce_Manufactures.
    ''' </summary>
    Friend Const PFL_US_CENSUS_COMMERCE As String = "Commerce"
    Friend Const PFL_US_CENSUS_MANUFACTURES As String = "Manufactures"
    ''' <summary>
    ''' The value is Dw. The all-census and Canada sets use DW.
    ''' </summary>
    Friend Const PFL_US_CENSUS_DW As String = "Dw"
    ''' <summary>
    ''' House here uses the same string as the all-census House column.
    ''' </summary>
    Friend Const PFL_US_CENSUS_HOUSE As String = "House"
    Friend Const PFL_US_CENSUS_FAM As String = "Fam"
    ''' <summary>
    ''' RealEstate shares its string with the Ireland set.
    ''' </summary>
    Friend Const PFL_US_CENSUS_REALESTATE As String = "RealEstate"
    ''' <summary>
    ''' School, ReadWrite, Status, Married, Sex and Color reuse strings from the all-census set.
    ''' School, Sex and Color are declared again under PFL_US_.
    ''' </summary>
    Friend Const PFL_US_CENSUS_SCHOOL As String = "School"
    Friend Const PFL_US_CENSUS_READWRITE As String = "ReadWrite"
    Friend Const PFL_US_CENSUS_STATUS As String = "Status"
    Friend Const PFL_US_CENSUS_MARRIED As String = "Married"
    Friend Const PFL_US_CENSUS_SEX As String = "Sex"
    Friend Const PFL_US_CENSUS_COLOR As String = "Color"
    ''' <summary>
    ''' A second set of free white age columns with an Under5 start and a _100 end. It is
    ''' distinct from the _10 to _45 set above; both groups exist in the table.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_UNDER5 As String = "FreeWhiteMales_Under5"
    ''' <summary>
    ''' There are thirteen male bands, from FreeWhiteMales_Under5 to FreeWhiteMales_100, matched by
    ''' thirteen female bands below. Only the first band carries Under, and the last has no Over.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_5102 As String = "FreeWhiteMales_5102"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_1015 As String = "FreeWhiteMales_1015"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_1520 As String = "FreeWhiteMales_1520"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_2030 As String = "FreeWhiteMales_2030"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_3040 As String = "FreeWhiteMales_3040"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_4050 As String = "FreeWhiteMales_4050"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_5060 As String = "FreeWhiteMales_5060"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_6070 As String = "FreeWhiteMales_6070"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_7080 As String = "FreeWhiteMales_7080"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_8090 As String = "FreeWhiteMales_8090"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_90100 As String = "FreeWhiteMales_90100"
    Friend Const PFL_US_CENSUS_FREEWHITEMALES_100 As String = "FreeWhiteMales_100"

    ''' <summary>
    ''' The female list repeats each male band string exactly after the FreeWhiteFemales_ prefix,
    ''' including FreeWhiteFemales_5102.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_UNDER5 As String = "FreeWhiteFemales_Under5"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_5102 As String = "FreeWhiteFemales_5102"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_1015 As String = "FreeWhiteFemales_1015"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_1520 As String = "FreeWhiteFemales_1520"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_2030 As String = "FreeWhiteFemales_2030"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_3040 As String = "FreeWhiteFemales_3040"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_4050 As String = "FreeWhiteFemales_4050"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_5060 As String = "FreeWhiteFemales_5060"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_6070 As String = "FreeWhiteFemales_6070"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_7080 As String = "FreeWhiteFemales_7080"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_8090 As String = "FreeWhiteFemales_8090"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_90100 As String = "FreeWhiteFemales_90100"
    Friend Const PFL_US_CENSUS_FREEWHITEFEMALES_100 As String = "FreeWhiteFemales_100"

    ''' <summary>
    ''' A second set of slave and free colored age columns, ending in _100P. It is distinct from
    ''' the _14 to _45 set above.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MALESLAVES_UNDER10 As String = "MaleSlaves_Under10"
    ''' <summary>
    ''' Each of the four groups has six bands: Under10, 1024, 2436, 3655, 55100 and 100P,
    ''' twenty-four columns in all. The last band ends in P, unlike the FreeWhite _100.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MALESLAVES_1024 As String = "MaleSlaves_1024"
    Friend Const PFL_US_CENSUS_MALESLAVES_2436 As String = "MaleSlaves_2436"
    Friend Const PFL_US_CENSUS_MALESLAVES_3655 As String = "MaleSlaves_3655"
    Friend Const PFL_US_CENSUS_MALESLAVES_55100 As String = "MaleSlaves_55100"
    Friend Const PFL_US_CENSUS_MALESLAVES_100P As String = "MaleSlaves_100P"

    Friend Const PFL_US_CENSUS_FEMALESLAVES_UNDER10 As String = "FemaleSlaves_Under10"
    Friend Const PFL_US_CENSUS_FEMALESLAVES_1024 As String = "FemaleSlaves_1024"
    Friend Const PFL_US_CENSUS_FEMALESLAVES_2436 As String = "FemaleSlaves_2436"
    Friend Const PFL_US_CENSUS_FEMALESLAVES_3655 As String = "FemaleSlaves_3655"
    Friend Const PFL_US_CENSUS_FEMALESLAVES_55100 As String = "FemaleSlaves_55100"
    Friend Const PFL_US_CENSUS_FEMALESLAVES_100P As String = "FemaleSlaves_100P"

    Friend Const PFL_US_CENSUS_FREECOLOREDMALES_UNDER10 As String = "FreeColoredMales_Under10"
    Friend Const PFL_US_CENSUS_FREECOLOREDMALES_1024 As String = "FreeColoredMales_1024"
    Friend Const PFL_US_CENSUS_FREECOLOREDMALES_2436 As String = "FreeColoredMales_2436"
    Friend Const PFL_US_CENSUS_FREECOLOREDMALES_3655 As String = "FreeColoredMales_3655"
    Friend Const PFL_US_CENSUS_FREECOLOREDMALES_55100 As String = "FreeColoredMales_55100"
    Friend Const PFL_US_CENSUS_FREECOLOREDMALES_100P As String = "FreeColoredMales_100P"

    ''' <summary>
    ''' FreeColoredFemales_ closes the four six-band groups, using the same band strings as the
    ''' three groups above.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FREECOLOREDFEMALES_UNDER10 As String = "FreeColoredFemales_Under10"
    Friend Const PFL_US_CENSUS_FREECOLOREDFEMALES_1024 As String = "FreeColoredFemales_1024"
    Friend Const PFL_US_CENSUS_FREECOLOREDFEMALES_2436 As String = "FreeColoredFemales_2436"
    Friend Const PFL_US_CENSUS_FREECOLOREDFEMALES_3655 As String = "FreeColoredFemales_3655"
    Friend Const PFL_US_CENSUS_FREECOLOREDFEMALES_55100 As String = "FreeColoredFemales_55100"
    Friend Const PFL_US_CENSUS_FREECOLOREDFEMALES_100P As String = "FreeColoredFemales_100P"
    ''' <summary>
    ''' WhitePerson_, in the singular, has Under14 and 1425, then the unsuffixed WhitePerson25, then
    ''' Blind and Aliens.
    ''' </summary>
    Friend Const PFL_US_CENSUS_WHITEPERSON_UNDER14 As String = "WhitePerson_Under14"
    Friend Const PFL_US_CENSUS_WHITEPERSON_1425 As String = "WhitePerson_1425"
    ''' <summary>
    ''' WhitePerson25 has no underscore. The parallel WhitePersons_ group below uses
    ''' WhitePersons_25. Both groups exist as separate columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_WHITEPERSON25 As String = "WhitePerson25"
    Friend Const PFL_US_CENSUS_WHITEPERSON_BLIND As String = "WhitePerson_Blind"
    Friend Const PFL_US_CENSUS_WHITEPERSON_ALIENS As String = "WhitePerson_Aliens"
    ''' <summary>
    ''' Slaves_ keeps Under on both of its age columns, Slaves_Under14 and Slaves_Under1425.
    ''' </summary>
    Friend Const PFL_US_CENSUS_SLAVES_UNDER14 As String = "Slaves_Under14"
    Friend Const PFL_US_CENSUS_SLAVES_UNDER1425 As String = "Slaves_Under1425"
    ''' <summary>
    ''' The column is Slaves_Under25, and the one above is Slaves_Under1425. Both carry Under.
    ''' </summary>
    Friend Const PFL_US_CENSUS_SLAVES_UNDER25 As String = "Slaves_Under25"
    Friend Const PFL_US_CENSUS_SLAVES_BLIND As String = "Slaves_Blind"
    ''' <summary>
    ''' Total, Mining, Manufactured, OceanNavigation, OtherNavigation and Engineers are six columns
    ''' declared together.
    ''' </summary>
    Friend Const PFL_US_CENSUS_TOTAL As String = "Total"
    Friend Const PFL_US_CENSUS_MINING As String = "Mining"
    Friend Const PFL_US_CENSUS_MANUFACTURED As String = "Manufactured"
    Friend Const PFL_US_CENSUS_OCEANNAVIGATION As String = "OceanNavigation"
    Friend Const PFL_US_CENSUS_OTHERNAVIGATION As String = "OtherNavigation"
    Friend Const PFL_US_CENSUS_ENGINEERS As String = "Engineers"
    Friend Const PFL_US_CENSUS_PENSIONERSNAME As String = "PensionersName"
    ''' <summary>
    ''' WhitePersons_, in the plural, has seven columns. Insanepublic, Insaneprivate and Deafdumb
    ''' are written in lower case after their first letter.
    ''' </summary>
    Friend Const PFL_US_CENSUS_WHITEPERSONS_UNDER14 As String = "WhitePersons_Under14"
    Friend Const PFL_US_CENSUS_WHITEPERSONS_1425 As String = "WhitePersons_1425"
    Friend Const PFL_US_CENSUS_WHITEPERSONS_25 As String = "WhitePersons_25"
    Friend Const PFL_US_CENSUS_WHITEPERSONS_BLIND As String = "WhitePersons_Blind"
    Friend Const PFL_US_CENSUS_WHITEPERSONS_INSANEPUBLIC As String = "WhitePersons_Insanepublic"
    Friend Const PFL_US_CENSUS_WHITEPERSONS_INSANEPRIVATE As String = "WhitePersons_Insaneprivate"
    Friend Const PFL_US_CENSUS_WHITEPERSONS_DEAFDUMB As String = "WhitePersons_Deafdumb"
    ''' <summary>
    ''' ColoredPersons_ has three columns, with the same lower-case Insanepublic and Insaneprivate
    ''' as the WhitePersons_ group.
    ''' </summary>
    Friend Const PFL_US_CENSUS_COLOREDPERSONS_BLIND As String = "ColoredPersons_Blind"
    Friend Const PFL_US_CENSUS_COLOREDPERSONS_INSANEPUBLIC As String = "ColoredPersons_Insanepublic"
    Friend Const PFL_US_CENSUS_COLOREDPERSONS_INSANEPRIVATE As String = "ColoredPersons_Insaneprivate"
    ''' <summary>
    ''' There are seven Schools_ columns, with a plural prefix, separate from School and Schools
    ''' elsewhere in the US set.
    ''' </summary>
    Friend Const PFL_US_CENSUS_SCHOOLS_COLLEGES As String = "Schools_Colleges"
    Friend Const PFL_US_CENSUS_SCHOOLS_STUDENTS As String = "Schools_Students"
    Friend Const PFL_US_CENSUS_SCHOOLS_ACADEMIES As String = "Schools_Academies"
    Friend Const PFL_US_CENSUS_SCHOOLS_SCHOLARS As String = "Schools_Scholars"
    Friend Const PFL_US_CENSUS_SCHOOLS_PRIMARYSCHOOL As String = "Schools_PrimarySchool"
    Friend Const PFL_US_CENSUS_SCHOOLS_NUMBERSCHOOL As String = "Schools_NumberSchool"
    Friend Const PFL_US_CENSUS_SCHOOLS_NUMBEROVER20 As String = "Schools_NumberOver20"
    ''' <summary>
    ''' There are eight LiveStock_ columns, with a capital S. LiveStock_Oxes is kept as written.
    ''' </summary>
    Friend Const PFL_US_CENSUS_LIVESTOCK_HORSES As String = "LiveStock_Horses"
    Friend Const PFL_US_CENSUS_LIVESTOCK_ASSES As String = "LiveStock_Asses"
    Friend Const PFL_US_CENSUS_LIVESTOCK_MILCH As String = "LiveStock_Milch"
    Friend Const PFL_US_CENSUS_LIVESTOCK_OXES As String = "LiveStock_Oxes"
    Friend Const PFL_US_CENSUS_LIVESTOCK_CATTLE As String = "LiveStock_Cattle"
    Friend Const PFL_US_CENSUS_LIVESTOCK_SHEEP As String = "LiveStock_Sheep"
    Friend Const PFL_US_CENSUS_LIVESTOCK_SWINE As String = "LiveStock_Swine"
    Friend Const PFL_US_CENSUS_LIVESTOCK_VALUE As String = "LiveStock_Value"
    ''' <summary>
    ''' Produce_ has thirty-three columns, from Produce_Wheat to Produce_Animals, all with the
    ''' Produce_ prefix.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PRODUCE_WHEAT As String = "Produce_Wheat"
    Friend Const PFL_US_CENSUS_PRODUCE_RYE As String = "Produce_Rye"
    Friend Const PFL_US_CENSUS_PRODUCE_INDIANCORN As String = "Produce_IndianCorn"
    Friend Const PFL_US_CENSUS_PRODUCE_OATS As String = "Produce_Oats"
    Friend Const PFL_US_CENSUS_PRODUCE_RICE As String = "Produce_Rice"
    Friend Const PFL_US_CENSUS_PRODUCE_TOBACCO As String = "Produce_Tobacco"
    Friend Const PFL_US_CENSUS_PRODUCE_GINNED As String = "Produce_Ginned"
    Friend Const PFL_US_CENSUS_PRODUCE_WOOL As String = "Produce_Wool"
    Friend Const PFL_US_CENSUS_PRODUCE_PEAS As String = "Produce_Peas"
    ''' <summary>
    ''' Produce_Irish and Produce_Sweet are single-word columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PRODUCE_IRISH As String = "Produce_Irish"
    Friend Const PFL_US_CENSUS_PRODUCE_SWEET As String = "Produce_Sweet"
    Friend Const PFL_US_CENSUS_PRODUCE_BARLEY As String = "Produce_Barley"
    Friend Const PFL_US_CENSUS_PRODUCE_BUCK As String = "Produce_Buck"
    Friend Const PFL_US_CENSUS_PRODUCE_VALUE As String = "Produce_Value"
    Friend Const PFL_US_CENSUS_PRODUCE_WINE As String = "Produce_Wine"
    ''' <summary>
    ''' The column is Produce_MarketGradens.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PRODUCE_MARKETGRADENS As String = "Produce_MarketGradens"
    Friend Const PFL_US_CENSUS_PRODUCE_BUTTER As String = "Produce_Butter"
    Friend Const PFL_US_CENSUS_PRODUCE_CHEESE As String = "Produce_Cheese"
    Friend Const PFL_US_CENSUS_PRODUCE_HAY As String = "Produce_Hay"
    Friend Const PFL_US_CENSUS_PRODUCE_CLOVER As String = "Produce_Clover"
    Friend Const PFL_US_CENSUS_PRODUCE_GRASS As String = "Produce_Grass"
    Friend Const PFL_US_CENSUS_PRODUCE_HOPS As String = "Produce_Hops"
    ''' <summary>
    ''' Produce_Dew and Produce_Water are two separate columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PRODUCE_DEW As String = "Produce_Dew"
    Friend Const PFL_US_CENSUS_PRODUCE_WATER As String = "Produce_Water"
    Friend Const PFL_US_CENSUS_PRODUCE_FLAX As String = "Produce_Flax"
    Friend Const PFL_US_CENSUS_PRODUCE_FLAXSEED As String = "Produce_Flaxseed"
    Friend Const PFL_US_CENSUS_PRODUCE_SILK As String = "Produce_Silk"
    Friend Const PFL_US_CENSUS_PRODUCE_MAPLE As String = "Produce_Maple"
    Friend Const PFL_US_CENSUS_PRODUCE_CANE As String = "Produce_Cane"
    Friend Const PFL_US_CENSUS_PRODUCE_MOLASSES As String = "Produce_Molasses"
    ''' <summary>
    ''' The column is Produce_Besswax.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PRODUCE_BESSWAX As String = "Produce_Besswax"
    ''' <summary>
    ''' Produce_Manufactures and Produce_Animals close the Produce_ block.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PRODUCE_MANUFACTURES As String = "Produce_Manufactures"
    Friend Const PFL_US_CENSUS_PRODUCE_ANIMALS As String = "Produce_Animals"
    Friend Const PFL_US_CENSUS_BUSINESSID As String = "BusinessID"
    ''' <summary>
    ''' The US Raw_ columns are plural, Raw_Kinds and Raw_Values, unlike the all-census Raw_Kind and
    ''' Raw_Value.
    ''' </summary>
    Friend Const PFL_US_CENSUS_RAW_MATERIALS As String = "Raw_Materials"
    Friend Const PFL_US_CENSUS_RAW_KINDS As String = "Raw_Kinds"
    Friend Const PFL_US_CENSUS_RAW_VALUES As String = "Raw_Values"
    Friend Const PFL_US_CENSUS_RAW_POWER As String = "Raw_Power"
    ''' <summary>
    ''' Avg_ and Wages_ are each split by Male and Female, giving four columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_AVG_MALE As String = "Avg_Male"
    Friend Const PFL_US_CENSUS_AVG_FEMALE As String = "Avg_Female"
    Friend Const PFL_US_CENSUS_WAGES_MALE As String = "Wages_Male"
    Friend Const PFL_US_CENSUS_WAGES_FEMALE As String = "Wages_Female"
    ''' <summary>
    ''' Annual_ has Quantities, Kinds and Values, all in the plural.
    ''' </summary>
    Friend Const PFL_US_CENSUS_ANNUAL_QUANTITIES As String = "Annual_Quantities"
    Friend Const PFL_US_CENSUS_ANNUAL_KINDS As String = "Annual_Kinds"
    Friend Const PFL_US_CENSUS_ANNUAL_VALUES As String = "Annual_Values"
    Friend Const PFL_US_CENSUS_CAPITAL As String = "Capital"
    Friend Const PFL_US_CENSUS_FREESLAVE As String = "FreeSlave"
    Friend Const PFL_US_CENSUS_MW As String = "MW"
    Friend Const PFL_US_CENSUS_CAUSEOFDEATH As String = "CauseOfDeath"
    ''' <summary>
    ''' The constant name says MONTHDEATH, but the value is MonthOfDeath.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MONTHDEATH As String = "MonthOfDeath"
    ''' <summary>
    ''' The constant names say ACRESIMPROVED and ACRESUNIMROVED, while the values are
    ''' AcresOfLandImproved and AcresOfLandUnimproved.
    ''' </summary>
    Friend Const PFL_US_CENSUS_ACRESIMPROVED As String = "AcresOfLandImproved"
    Friend Const PFL_US_CENSUS_ACRESUNIMROVED As String = "AcresOfLandUnimproved"
    ''' <summary>
    ''' CashValue, ValueImplements and WoodLand are US strings, distinct from the all-census
    ''' Acres_CashValueFarm, Acres_CashValueFarmImplements and Acres_Wood.
    ''' </summary>
    Friend Const PFL_US_CENSUS_CASHVALUE As String = "CashValue"
    Friend Const PFL_US_CENSUS_VALUEIMPLEMENTS As String = "ValueImplements"
    Friend Const PFL_US_CENSUS_WOODLAND As String = "WoodLand"
    Friend Const PFL_US_CENSUS_FARM As String = "Farm"
    Friend Const PFL_US_CENSUS_WAGES As String = "Wages"
    ''' <summary>
    ''' ForestProducts, Animals, EstimatedValue and PersonalEstate are four single columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FORESTPRODUCTS As String = "ForestProducts"
    Friend Const PFL_US_CENSUS_ANIMALS As String = "Animals"
    Friend Const PFL_US_CENSUS_ESTIMATEDVALUE As String = "EstimatedValue"
    Friend Const PFL_US_CENSUS_PERSONALESTATE As String = "PersonalEstate"
    Friend Const PFL_US_CENSUS_FATHERBORN As String = "FatherBorn"
    Friend Const PFL_US_CENSUS_MOTHERBORN As String = "MotherBorn"
    ''' <summary>
    ''' MonthBornID and MonthMarriedID end in ID, unlike BirthMonth and MarriedMonth in the other
    ''' sets.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MONTHBORNID As String = "MonthBornID"
    Friend Const PFL_US_CENSUS_MONTHMARRIEDID As String = "MonthMarriedID"
    Friend Const PFL_US_CENSUS_READ As String = "Read"
    Friend Const PFL_US_CENSUS_WRITE As String = "Write"
    ''' <summary>
    ''' Males21 and MalesNoVote are two separate columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MALES21 As String = "Males21"
    Friend Const PFL_US_CENSUS_MALESNOVOTE As String = "MalesNoVote"
    Friend Const PFL_US_CENSUS_MOTIVE_KIND As String = "Motive_Kind"
    Friend Const PFL_US_CENSUS_MOTIVE_HORSEPOWER As String = "Motive_Horsepower"
    ''' <summary>
    ''' The columns are MashinesName and MashinesOf.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MASHINESNAME As String = "MashinesName"
    Friend Const PFL_US_CENSUS_MASHINESOF As String = "MashinesOf"
    ''' <summary>
    ''' Male, Female and Children are separate from Females near the top of this set and from the
    ''' banded Males_ and Females_ columns. Children is declared again under PFL_US_.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MALE As String = "Male"
    Friend Const PFL_US_CENSUS_FEMALE As String = "Female"
    Friend Const PFL_US_CENSUS_CHILDREN As String = "Children"
    ''' <summary>
    ''' WagesPaid is distinct from Wages and from Wages_Male and Wages_Female.
    ''' </summary>
    Friend Const PFL_US_CENSUS_WAGESPAID As String = "WagesPaid"
    ''' <summary>
    ''' The column is MonthOparation.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MONTHOPARATION As String = "MonthOparation"
    ''' <summary>
    ''' Materials_ has Kinds, Quantities and Value. Production_ has Kinds, Quantities and Values, so
    ''' the last column of the two groups differs by its final s.
    ''' </summary>
    Friend Const PFL_US_CENSUS_MATERIALS_KINDS As String = "Materials_Kinds"
    Friend Const PFL_US_CENSUS_MATERIALS_QUANTITIES As String = "Materials_Quantities"
    Friend Const PFL_US_CENSUS_MATERIALS_VALUE As String = "Materials_Value"
    Friend Const PFL_US_CENSUS_PRODUCTION_KINDS As String = "Production_Kinds"
    Friend Const PFL_US_CENSUS_PRODUCTION_QUANTITIES As String = "Production_Quantities"
    Friend Const PFL_US_CENSUS_PRODUCTION_VALUES As String = "Production_Values"
    ''' <summary>
    ''' FatherBornB and MotherBornB are separate from FatherBorn and MotherBorn above.
    ''' </summary>
    Friend Const PFL_US_CENSUS_FATHERBORNB As String = "FatherBornB"
    Friend Const PFL_US_CENSUS_MOTHERBORNB As String = "MotherBornB"
    Friend Const PFL_US_CENSUS_WIDOW As String = "Widow"
    ''' <summary>
    ''' Rank, CompanyT, Regiment, Enlisment, Discharge and Length are six columns declared together.
    ''' Enlisment is written exactly as shown.
    ''' </summary>
    Friend Const PFL_US_CENSUS_RANK As String = "Rank"
    Friend Const PFL_US_CENSUS_COMPANYT As String = "CompanyT"
    Friend Const PFL_US_CENSUS_REGIMENT As String = "Regiment"
    Friend Const PFL_US_CENSUS_ENLISMENT As String = "Enlisment"
    Friend Const PFL_US_CENSUS_DISCHARGE As String = "Discharge"
    Friend Const PFL_US_CENSUS_LENGTH As String = "Length"
    ''' <summary>
    ''' The prefix drops CENSUS_ from here down. Several values repeat columns already named
    ''' under PFL_US_CENSUS_: Ages, Read, Write, Wages, School, Farm, Children, Deaf,
    ''' Disability. Color and Sex also repeat across the two prefixes. Each such pair resolves
    ''' to one column. Relatinship is a different string from the Relationship column above.
    ''' </summary>
    Friend Const PFL_US_RELATINSHIP As String = "Relatinship"
    ''' <summary>
    ''' Color and Sex under PFL_US_ are the same strings as PFL_US_CENSUS_COLOR and
    ''' PFL_US_CENSUS_SEX, so either constant reaches the one column.
    ''' </summary>
    Friend Const PFL_US_COLOR As String = "Color"
    Friend Const PFL_US_SEX As String = "Sex"
    Friend Const PFL_US_BIRTHMONTH As String = "BirthMonth"
    ''' <summary>
    ''' Years and Ages are two columns; Ages is also PFL_US_CENSUS_AGES.
    ''' </summary>
    Friend Const PFL_US_YEARS As String = "Years"
    Friend Const PFL_US_AGES As String = "Ages"
    Friend Const PFL_US_WD As String = "Wd"
    Friend Const PFL_US_YEARSMARRIED As String = "YearsMarried"
    Friend Const PFL_US_CHILDRENBORN As String = "ChildrenBorn"
    ''' <summary>
    ''' FatherPlace and MotherPlace are separate from FatherBorn and MotherBorn and from their B
    ''' forms.
    ''' </summary>
    Friend Const PFL_US_FATHERPLACE As String = "FatherPlace"
    Friend Const PFL_US_MOTHERPLACE As String = "MotherPlace"
    Friend Const PFL_US_YEARIMMIGRANTED As String = "YearImmigranted"
    ''' <summary>
    ''' YearUS, Naturalization and NumMonths are three columns. Nat, further down, is separate from
    ''' Naturalization.
    ''' </summary>
    Friend Const PFL_US_YEARUS As String = "YearUS"
    Friend Const PFL_US_NATURALIZATION As String = "Naturalization"
    Friend Const PFL_US_NUMMONTHS As String = "NumMonths"
    ''' <summary>
    ''' Schools here and School further down are two separate columns.
    ''' </summary>
    Friend Const PFL_US_SCHOOLS As String = "Schools"
    Friend Const PFL_US_READ As String = "Read"
    Friend Const PFL_US_WRITE As String = "Write"
    Friend Const PFL_US_ENGLISH As String = "English"
    Friend Const PFL_US_ORS As String = "ORS"
    Friend Const PFL_US_MF As String = "MF"
    Friend Const PFL_US_FH As String = "FH"
    ''' <summary>
    ''' Houses is separate from the US House column and from the all-census Houses_ columns.
    ''' </summary>
    Friend Const PFL_US_HOUSES As String = "Houses"
    ''' <summary>
    ''' The value is Monthes, spelled as in the constant name. NumMonths above is a separate column.
    ''' </summary>
    Friend Const PFL_US_MONTHES As String = "Monthes"
    Friend Const PFL_US_CHILDREN As String = "Children"
    Friend Const PFL_US_NAT As String = "Nat"
    Friend Const PFL_US_LANGUAGE As String = "Language"
    ''' <summary>
    ''' OutWork, Weeks and Veteran are three columns. WeeksWorked and VeteranB further down are
    ''' separate from them.
    ''' </summary>
    Friend Const PFL_US_OUTWORK As String = "OutWork"
    Friend Const PFL_US_WEEKS As String = "Weeks"
    Friend Const PFL_US_VETERAN As String = "Veteran"
    ''' <summary>
    ''' Blind here and Blindc further down are two separate columns.
    ''' </summary>
    Friend Const PFL_US_BLIND As String = "Blind"
    Friend Const PFL_US_DEAF As String = "Deaf"
    ''' <summary>
    ''' Industry here and UsualIndustry further down are two columns.
    ''' </summary>
    Friend Const PFL_US_INDUSTRY As String = "Industry"
    Friend Const PFL_US_SCHOOL As String = "School"
    Friend Const PFL_US_OA As String = "OA"
    Friend Const PFL_US_FARM As String = "Farm"
    Friend Const PFL_US_FM As String = "FM"
    ''' <summary>
    ''' MotherTongue shares its string with the all-census set. FatherTongue is declared only in
    ''' this set.
    ''' </summary>
    Friend Const PFL_US_MOTHERTONGUE As String = "MotherTongue"
    Friend Const PFL_US_FATHERTONGUE As String = "FatherTongue"
    ''' <summary>
    ''' Value1 is a column of its own, distinct from the all-census Value.
    ''' </summary>
    Friend Const PFL_US_VALUE1 As String = "Value1"
    Friend Const PFL_US_RADIO As String = "Radio"
    ''' <summary>
    ''' FarmB is separate from Farm above.
    ''' </summary>
    Friend Const PFL_US_FARMB As String = "FarmB"
    Friend Const PFL_US_WPA As String = "WPA"
    ''' <summary>
    ''' Job, EmplStatus, Hours, WeeksWorked, Wages and UnearnedIncome are six columns declared
    ''' together.
    ''' </summary>
    Friend Const PFL_US_JOB As String = "Job"
    Friend Const PFL_US_EMPLSTATUS As String = "EmplStatus"
    Friend Const PFL_US_HOURS As String = "Hours"
    Friend Const PFL_US_WEEKSWORKED As String = "WeeksWorked"
    Friend Const PFL_US_WAGES As String = "Wages"
    Friend Const PFL_US_UNEARNEDINCOME As String = "UnearnedIncome"
    ''' <summary>
    ''' ChildVetB, DeductIns and TypeDeduct keep their mixed case exactly as written.
    ''' </summary>
    Friend Const PFL_US_CHILDVETB As String = "ChildVetB"
    Friend Const PFL_US_SSB As String = "SSB"
    Friend Const PFL_US_DEDUCTINS As String = "DeductIns"
    Friend Const PFL_US_TYPEDEDUCT As String = "TypeDeduct"
    ''' <summary>
    ''' UsualOccID, UsualIndustry and UsualOA each match by name a column declared earlier in this
    ''' set: OccupationID, Industry and OA.
    ''' </summary>
    Friend Const PFL_US_USUALOCCID As String = "UsualOccID"
    Friend Const PFL_US_USUALINDUSTRY As String = "UsualIndustry"
    Friend Const PFL_US_USUALOA As String = "UsualOA"
    ''' <summary>
    ''' MultipleMarriage, War and Work are three separate columns.
    ''' </summary>
    Friend Const PFL_US_MULTIPLEMARRIAGE As String = "MultipleMarriage"
    Friend Const PFL_US_WAR As String = "War"
    Friend Const PFL_US_WORK As String = "Work"
    ''' <summary>
    ''' Shedule here and SheduleNo in the UK set are different columns in different tables.
    ''' </summary>
    Friend Const PFL_US_SHEDULE As String = "Shedule"
    Friend Const PFL_US_VETERANB As String = "VeteranB"
    ''' <summary>
    ''' Disability under PFL_US_ is the same string as PFL_US_CENSUS_DISABILITY.
    ''' </summary>
    Friend Const PFL_US_DISABILITY As String = "Disability"
    ''' <summary>
    ''' PageN and LineN are separate columns from Page and Line at the top of the US set.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PAGEN As String = "PageN"
    Friend Const PFL_US_CENSUS_LINEN As String = "LineN"

    ''' <summary>
    ''' SelfSupporting to AgeFirstAttack are eight columns. TotalAttack, declared at the very end of
    ''' the US list, is separate from DurationAttack and AgeFirstAttack.
    ''' </summary>
    Friend Const PFL_US_CENSUS_SELFSUPPORTING As String = "SelfSupporting"
    Friend Const PFL_US_CENSUS_ILLNESSOCCURED As String = "IllnessOccured"
    Friend Const PFL_US_CENSUS_TOTALTIME As String = "TotalTime"
    Friend Const PFL_US_CENSUS_YEARDISCHARGE As String = "YearDischarge"
    Friend Const PFL_US_CENSUS_PAYPATIENT As String = "PayPatient"
    Friend Const PFL_US_CENSUS_FORMDISEASE As String = "FormDisease"
    Friend Const PFL_US_CENSUS_DURATIONATTACK As String = "DurationAttack"
    Friend Const PFL_US_CENSUS_AGEFIRSTATTACK As String = "AgeFirstAttack"
    ''' <summary>
    ''' Several columns in this block keep their own spellings: LocakedCell, RequireRestaran,
    ''' Rigth, Homeless_Illegimate, Homeless_EverArested, Prison_ImprisonedInsarity,
    ''' Pauper_Fother, Pauper_Dauther. Each string must match the table exactly.
    ''' </summary>
    Friend Const PFL_US_CENSUS_LOCAKEDCELL As String = "LocakedCell"
    Friend Const PFL_US_CENSUS_REQUIRERESTARAN As String = "RequireRestaran"
    ''' <summary>
    ''' Idiots_ has three columns: Epileptic, Suicidal and Homicidal. Pauper_Epileptic and the plain
    ''' Epileptic column are separate from them.
    ''' </summary>
    Friend Const PFL_US_CENSUS_IDIOTS_EPILEPTIC As String = "Idiots_Epileptic"
    Friend Const PFL_US_CENSUS_IDIOTS_SUICIDAL As String = "Idiots_Suicidal"
    Friend Const PFL_US_CENSUS_IDIOTS_HOMICIDAL As String = "Idiots_Homicidal"
    ''' <summary>
    ''' CauseOfIdiocy and SizeHead are single columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_CAUSEOFIDIOCY As String = "CauseOfIdiocy"
    Friend Const PFL_US_CENSUS_SIZEHEAD As String = "SizeHead"
    Friend Const PFL_US_CENSUS_INSANE As String = "Insane"
    ''' <summary>
    ''' Blindc is separate from PFL_US_BLIND; the trailing c is part of the string.
    ''' </summary>
    Friend Const PFL_US_CENSUS_BLINDC As String = "Blindc"
    Friend Const PFL_US_CENSUS_DEAF As String = "Deaf"
    Friend Const PFL_US_CENSUS_EPILEPTIC As String = "Epileptic"
    Friend Const PFL_US_CENSUS_PARALYZED As String = "Paralyzed"
    ''' <summary>
    ''' Rigth and Lefts are two columns, kept exactly as written.
    ''' </summary>
    Friend Const PFL_US_CENSUS_RIGTH As String = "Rigth"
    Friend Const PFL_US_CENSUS_LEFTS As String = "Lefts"
    ''' <summary>
    ''' SemiMute, SemiDeaf, DeafInsane, DeafIdiotic and DeafBlind are five separate columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_SEMIMUTE As String = "SemiMute"
    Friend Const PFL_US_CENSUS_SEMIDEAF As String = "SemiDeaf"
    Friend Const PFL_US_CENSUS_DEAFINSANE As String = "DeafInsane"
    Friend Const PFL_US_CENSUS_DEAFIDIOTIC As String = "DeafIdiotic"
    Friend Const PFL_US_CENSUS_DEAFBLIND As String = "DeafBlind"
    ''' <summary>
    ''' BlindForm, BlindDeafMute, BlindCause and BlindTotallyBlind are four columns. chlBlindSemi,
    ''' BlindInsane and BlindIdiotic follow them.
    ''' </summary>
    Friend Const PFL_US_CENSUS_BLINDFORM As String = "BlindForm"
    Friend Const PFL_US_CENSUS_BLINDDEAFMUTE As String = "BlindDeafMute"
    Friend Const PFL_US_CENSUS_BLINDCAUSE As String = "BlindCause"
    Friend Const PFL_US_CENSUS_BLINDTOTALLYBLIND As String = "BlindTotallyBlind"
    ''' <summary>
    ''' The column starts with a lower-case chl: chlBlindSemi.
    ''' </summary>
    Friend Const PFL_US_CENSUS_CHLBLINDSEMI As String = "chlBlindSemi"
    Friend Const PFL_US_CENSUS_BLINDINSANE As String = "BlindInsane"
    Friend Const PFL_US_CENSUS_BLINDIDIOTIC As String = "BlindIdiotic"
    ''' <summary>
    ''' There are fifteen Homeless_ columns, from Homeless_Father to Homeless_Idiot.
    ''' </summary>
    Friend Const PFL_US_CENSUS_HOMELESS_FATHER As String = "Homeless_Father"
    Friend Const PFL_US_CENSUS_HOMELESS_MOTHER As String = "Homeless_Mother"
    Friend Const PFL_US_CENSUS_HOMELESS_ABANDONED As String = "Homeless_Abandoned"
    Friend Const PFL_US_CENSUS_HOMELESS_PARENTS As String = "Homeless_Parents"
    Friend Const PFL_US_CENSUS_HOMELESS_BORN As String = "Homeless_Born"
    Friend Const PFL_US_CENSUS_HOMELESS_YEARADMITTED As String = "Homeless_YearAdmitted"
    Friend Const PFL_US_CENSUS_HOMELESS_ILLEGIMATE As String = "Homeless_Illegimate"
    Friend Const PFL_US_CENSUS_HOMELESS_SEPARATED As String = "Homeless_Separated"
    Friend Const PFL_US_CENSUS_HOMELESS_EVERARESTED As String = "Homeless_EverArested"
    Friend Const PFL_US_CENSUS_HOMELESS_CONVICTED As String = "Homeless_Convicted"
    Friend Const PFL_US_CENSUS_HOMELESS_RESPECTABLE As String = "Homeless_Respectable"
    Friend Const PFL_US_CENSUS_HOMELESS_RESCUED As String = "Homeless_Rescued"
    Friend Const PFL_US_CENSUS_HOMELESS_BLIND As String = "Homeless_Blind"
    Friend Const PFL_US_CENSUS_HOMELESS_DEAF As String = "Homeless_Deaf"
    Friend Const PFL_US_CENSUS_HOMELESS_IDIOT As String = "Homeless_Idiot"
    ''' <summary>
    ''' There are seventeen Prison_ columns, from Prison_US to Prison_Labor.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PRISON_US As String = "Prison_US"
    Friend Const PFL_US_CENSUS_PRISON_AWAITING As String = "Prison_Awaiting"
    Friend Const PFL_US_CENSUS_PRISON_SERVING As String = "Prison_Serving"
    Friend Const PFL_US_CENSUS_PRISON_SERVINGFINE As String = "Prison_ServingFine"
    Friend Const PFL_US_CENSUS_PRISON_AWAITINGEXECUTION As String = "Prison_AwaitingExecution"
    Friend Const PFL_US_CENSUS_PRISON_AWAITINGREMOVAL As String = "Prison_AwaitingRemoval"
    Friend Const PFL_US_CENSUS_PRISON_HELD As String = "Prison_Held"
    Friend Const PFL_US_CENSUS_PRISON_IMPRISONED As String = "Prison_Imprisoned"
    Friend Const PFL_US_CENSUS_PRISON_IMPRISONEDINSARITY As String = "Prison_ImprisonedInsarity"
    ''' <summary>
    ''' Prison_Date, Prison_Days and Prison_Years are three separate columns.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PRISON_DATE As String = "Prison_Date"
    Friend Const PFL_US_CENSUS_PRISON_ALLEGED As String = "Prison_Alleged"
    Friend Const PFL_US_CENSUS_PRISON_FINE As String = "Prison_Fine"
    Friend Const PFL_US_CENSUS_PRISON_DAYS As String = "Prison_Days"
    Friend Const PFL_US_CENSUS_PRISON_YEARS As String = "Prison_Years"
    Friend Const PFL_US_CENSUS_PRISON_PRISONER As String = "Prison_Prisoner"
    Friend Const PFL_US_CENSUS_PRISON_INSIDE As String = "Prison_Inside"
    Friend Const PFL_US_CENSUS_PRISON_LABOR As String = "Prison_Labor"
    ''' <summary>
    ''' There are twenty-three Pauper_ columns, from Pauper_Cost to Pauper_Deaf. Pauper_CostCountry,
    ''' Pauper_CostState and Pauper_CostInstitution are separate from Pauper_Cost.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PAUPER_COST As String = "Pauper_Cost"
    Friend Const PFL_US_CENSUS_PAUPER_COSTCOUNTRY As String = "Pauper_CostCountry"
    Friend Const PFL_US_CENSUS_PAUPER_COSTSTATE As String = "Pauper_CostState"
    Friend Const PFL_US_CENSUS_PAUPER_COSTINSTITUTION As String = "Pauper_CostInstitution"
    Friend Const PFL_US_CENSUS_PAUPER_ABLEBODIED As String = "Pauper_AbleBodied"
    Friend Const PFL_US_CENSUS_PAUPER_HABITUALLY As String = "Pauper_Habitually"
    Friend Const PFL_US_CENSUS_PAUPER_EPILEPTIC As String = "Pauper_Epileptic"
    Friend Const PFL_US_CENSUS_PAUPER_CONVICTED As String = "Pauper_Convicted"
    Friend Const PFL_US_CENSUS_PAUPER_DISABILITY As String = "Pauper_Disability"
    Friend Const PFL_US_CENSUS_PAUPER_BORN As String = "Pauper_Born"
    Friend Const PFL_US_CENSUS_PAUPER_DATEADMITTED As String = "Pauper_DateAdmitted"
    ''' <summary>
    ''' Pauper_Husband to Pauper_Sisters are eight columns declared together.
    ''' </summary>
    Friend Const PFL_US_CENSUS_PAUPER_HUSBAND As String = "Pauper_Husband"
    Friend Const PFL_US_CENSUS_PAUPER_WIFE As String = "Pauper_Wife"
    Friend Const PFL_US_CENSUS_PAUPER_MOTHER As String = "Pauper_Mother"
    Friend Const PFL_US_CENSUS_PAUPER_FOTHER As String = "Pauper_Fother"
    Friend Const PFL_US_CENSUS_PAUPER_SONS As String = "Pauper_Sons"
    Friend Const PFL_US_CENSUS_PAUPER_DAUTHER As String = "Pauper_Dauther"
    Friend Const PFL_US_CENSUS_PAUPER_BROTHERS As String = "Pauper_Brothers"
    Friend Const PFL_US_CENSUS_PAUPER_SISTERS As String = "Pauper_Sisters"
    Friend Const PFL_US_CENSUS_PAUPER_BLIND As String = "Pauper_Blind"
    Friend Const PFL_US_CENSUS_PAUPER_INSANE As String = "Pauper_Insane"
    Friend Const PFL_US_CENSUS_PAUPER_IDIOTIC As String = "Pauper_Idiotic"
    Friend Const PFL_US_CENSUS_PAUPER_DEAF As String = "Pauper_Deaf"
    ''' <summary>
    ''' TotalAttack is declared after the Pauper_ block, away from DurationAttack and
    ''' AgeFirstAttack, and it is the last US column constant.
    ''' </summary>
    Friend Const PFL_US_CENSUS_TOTALATTACK As String = "TotalAttack"


    'US QUESTIONS TABLES NAMES
    Friend Const PFL_US_CENSUS_TABLE_NAME As String = "tblPeopleFileLinkUSCensus"
    ''' <summary>
    ''' US data is split across seven tables: the base table and _A to _F. Each has its own
    ''' insert, get by document, get by ID, delete and update queries.
    ''' </summary>
    Friend Const PFL_US_CENSUS_TABLE_NAME_A As String = "tblPeopleFileLinkUSCensus_A"
    ''' <summary>
    ''' The lettered US tables add _A to _F to tblPeopleFileLinkUSCensus, so with the base table
    ''' there are seven.
    ''' </summary>
    Friend Const PFL_US_CENSUS_TABLE_NAME_B As String = "tblPeopleFileLinkUSCensus_B"
    Friend Const PFL_US_CENSUS_TABLE_NAME_C As String = "tblPeopleFileLinkUSCensus_C"
    Friend Const PFL_US_CENSUS_TABLE_NAME_D As String = "tblPeopleFileLinkUSCensus_D"
    Friend Const PFL_US_CENSUS_TABLE_NAME_E As String = "tblPeopleFileLinkUSCensus_E"
    Friend Const PFL_US_CENSUS_TABLE_NAME_F As String = "tblPeopleFileLinkUSCensus_F"

    ''' <summary>
    ''' There are seven insert queries, one per US table. Each name ends in Insert, or in Insert_
    ''' followed by the table letter.
    ''' </summary>
    Friend Const PFL_US_CENSUS_INSERT As String = "qryPeopleFileLinkUSCensusInsert"
    Friend Const PFL_US_CENSUS_INSERT_A As String = "qryPeopleFileLinkUSCensusInsert_A"
    Friend Const PFL_US_CENSUS_INSERT_B As String = "qryPeopleFileLinkUSCensusInsert_B"
    Friend Const PFL_US_CENSUS_INSERT_C As String = "qryPeopleFileLinkUSCensusInsert_C"
    Friend Const PFL_US_CENSUS_INSERT_D As String = "qryPeopleFileLinkUSCensusInsert_D"
    Friend Const PFL_US_CENSUS_INSERT_E As String = "qryPeopleFileLinkUSCensusInsert_E"
    Friend Const PFL_US_CENSUS_INSERT_F As String = "qryPeopleFileLinkUSCensusInsert_F"
    ''' <summary>
    ''' There are seven plain GetByDocID queries plus three _Business variants, ten get-by-document
    ''' constants in all.
    ''' </summary>
    Friend Const PFL_US_CENSUS_GET_BY_DOC_ID As String = "qryPeopleFileLinkUSCensusGetByDocID"
    Friend Const PFL_US_CENSUS_GET_BY_DOC_ID_A As String = "qryPeopleFileLinkUSCensusGetByDocID_A"
    Friend Const PFL_US_CENSUS_GET_BY_DOC_ID_B As String = "qryPeopleFileLinkUSCensusGetByDocID_B"
    ''' <summary>
    ''' Only the B, E and F tables have a _Business get-by-document query as well as the plain
    ''' one.
    ''' </summary>
    Friend Const PFL_US_CENSUS_GET_BY_DOC_ID_B_BUS As String = "qryPeopleFileLinkUSCensusGetByDocID_B_Business"
    Friend Const PFL_US_CENSUS_GET_BY_DOC_ID_C As String = "qryPeopleFileLinkUSCensusGetByDocID_C"
    Friend Const PFL_US_CENSUS_GET_BY_DOC_ID_D As String = "qryPeopleFileLinkUSCensusGetByDocID_D"
    Friend Const PFL_US_CENSUS_GET_BY_DOC_ID_E As String = "qryPeopleFileLinkUSCensusGetByDocID_E"
    Friend Const PFL_US_CENSUS_GET_BY_DOC_ID_E_BUS As String = "qryPeopleFileLinkUSCensusGetByDocID_E_Business"
    Friend Const PFL_US_CENSUS_GET_BY_DOC_ID_F As String = "qryPeopleFileLinkUSCensusGetByDocID_F"
    Friend Const PFL_US_CENSUS_GET_BY_DOC_ID_F_BUS As String = "qryPeopleFileLinkUSCensusGetByDocID_F_Business"

    ''' <summary>
    ''' There are seven GetByID queries, one per US table.
    ''' </summary>
    Friend Const PFL_US_CENSUS_GET_BY_ID As String = "qryPeopleFileLinkUSCensusGetByID"
    Friend Const PFL_US_CENSUS_GET_BY_ID_A As String = "qryPeopleFileLinkUSCensusGetByID_A"
    Friend Const PFL_US_CENSUS_GET_BY_ID_B As String = "qryPeopleFileLinkUSCensusGetByID_B"
    Friend Const PFL_US_CENSUS_GET_BY_ID_C As String = "qryPeopleFileLinkUSCensusGetByID_C"
    Friend Const PFL_US_CENSUS_GET_BY_ID_D As String = "qryPeopleFileLinkUSCensusGetByID_D"
    Friend Const PFL_US_CENSUS_GET_BY_ID_E As String = "qryPeopleFileLinkUSCensusGetByID_E"
    Friend Const PFL_US_CENSUS_GET_BY_ID_F As String = "qryPeopleFileLinkUSCensusGetByID_F"

    ''' <summary>
    ''' There are seven delete queries, one per US table.
    ''' </summary>
    Friend Const PFL_US_CENSUS_DELETE As String = "qryPeopleFileLinkUSCensusDelete"
    Friend Const PFL_US_CENSUS_DELETE_A As String = "qryPeopleFileLinkUSCensusDelete_A"
    Friend Const PFL_US_CENSUS_DELETE_B As String = "qryPeopleFileLinkUSCensusDelete_B"
    Friend Const PFL_US_CENSUS_DELETE_C As String = "qryPeopleFileLinkUSCensusDelete_C"
    Friend Const PFL_US_CENSUS_DELETE_D As String = "qryPeopleFileLinkUSCensusDelete_D"
    Friend Const PFL_US_CENSUS_DELETE_E As String = "qryPeopleFileLinkUSCensusDelete_E"
    Friend Const PFL_US_CENSUS_DELETE_F As String = "qryPeopleFileLinkUSCensusDelete_F"

    ''' <summary>
    ''' The base US table's update query; the _A to _D tables each have one update query too.
    ''' </summary>
    Friend Const PFL_US_CENSUS_UPDATE = "qryPeopleFileLinkUSCensusUpdate"
    ''' <summary>
    ''' With the base update, _A to _D, E1 to E3, and F1 and F2, there are ten US update query
    ''' names.
    ''' </summary>
    Friend Const PFL_US_CENSUS_UPDATE_A As String = "qryPeopleFileLinkUSCensusUpdate_A"
    Friend Const PFL_US_CENSUS_UPDATE_B As String = "qryPeopleFileLinkUSCensusUpdate_B"
    Friend Const PFL_US_CENSUS_UPDATE_C As String = "qryPeopleFileLinkUSCensusUpdate_C"
    Friend Const PFL_US_CENSUS_UPDATE_D As String = "qryPeopleFileLinkUSCensusUpdate_D"
    ''' <summary>
    ''' The _E table has no single update constant. Its update is spread over E1, E2 and E3, so
    ''' a change to an _E column may touch any of the three.
    ''' </summary>
    Friend Const PFL_US_CENSUS_UPDATE_E1 As String = "qryPeopleFileLinkUSCensusUpdate_E1"
    Friend Const PFL_US_CENSUS_UPDATE_E2 As String = "qryPeopleFileLinkUSCensusUpdate_E2"
    Friend Const PFL_US_CENSUS_UPDATE_E3 As String = "qryPeopleFileLinkUSCensusUpdate_E3"
    ''' <summary>
    ''' The _F table's update is split between F1 and F2.
    ''' </summary>
    Friend Const PFL_US_CENSUS_UPDATE_F1 As String = "qryPeopleFileLinkUSCensusUpdate_F1"
    ''' <summary>
    ''' Across the seven US tables there are 41 query constants: seven inserts, ten get-by-document,
    ''' seven get-by-ID, seven deletes and ten updates.
    ''' </summary>
    Friend Const PFL_US_CENSUS_UPDATE_F2 As String = "qryPeopleFileLinkUSCensusUpdate_F2"

    ' Persona Names fields
    Friend Const PERSONA_NAMES_ID As String = "ID"
    ''' <summary>
    ''' Persona rows tie a person and a document to a surname and given name, with DetailID as a
    ''' further key. The queries below select, delete or update by DetailID or by PersonID.
    ''' </summary>
    Friend Const PERSONA_NAMES_PERSONID As String = "PersonID"
    Friend Const PERSONA_NAMES_DOCUMENTID As String = "DocumentID"
    Friend Const PERSONA_NAMES_DOCUMENTTYPEID As String = "DocumentTypeID"
    ''' <summary>
    ''' SurnameID and GivenID are the same strings as in the census sets.
    ''' </summary>
    Friend Const PERSONA_NAMES_SURNAMEID As String = "SurnameID"
    Friend Const PERSONA_NAMES_GIVENID As String = "GivenID"
    ''' <summary>
    ''' DetailID appears in no other set here, and the BY_DETAIL query names below refer to it.
    ''' </summary>
    Friend Const PERSONA_NAMES_DETAILID As String = "DetailID"

#End Region
    ' Persona Names Queries
    Friend Const PERSONA_NAMES_BY_DETAIL As String = "qryPersonaGetByDetailID"
    Friend Const PERSONA_NAMES_BY_PERSON As String = "qryPersonaGetByPersonID"
    ''' <summary>
    ''' The insert carries no key suffix, unlike the two get queries and the two delete queries.
    ''' </summary>
    Friend Const PERSONA_NAMES_INSERT As String = "qryPersonaInsert"
    ''' <summary>
    ''' Deletes come in two forms: every persona row for one detail, or every persona row for
    ''' one person.
    ''' </summary>
    Friend Const PERSONA_NAMES_DELETE_BY_DETAIL As String = "qryPersonaDeleteByDetailID"
    ''' <summary>
    ''' Both delete names end in ID, ByDetailID and ByPersonID, matching the two get query names.
    ''' </summary>
    Friend Const PERSONA_NAMES_DELETE_BY_PERSON As String = "qryPersonaDeleteByPersonID"
    ''' <summary>
    ''' The constant name says BY_DETAIL, but the stored query is named qryPersonaUpdate.
    ''' </summary>
    Friend Const PERSONA_NAMES_UPDATE_BY_DETAIL As String = "qryPersonaUpdate"
End Class
