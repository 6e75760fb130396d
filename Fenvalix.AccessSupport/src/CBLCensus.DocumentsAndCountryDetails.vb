' Declares the record layouts nested in CBLCensus that carry one person's entry from a document or
' census page: a wide general document record, per-country census records, a large US record with
' a separate variant, and a record holding only name keys. The code here is layout only, with no
' logic, so there is no call order to keep and no shared state. Each record mixes Integer keys,
' free text kept as String and Boolean flags, and most end with UpdateDate and UpdatedBy. Because
' all are structures, assigning one or passing it ByVal copies every field, so a change to the
' copy never reaches the original. Option Strict On makes every move between a String field and an
' Integer field need an explicit conversion such as CInt or CStr.
Option Explicit On
Option Infer Off
Option Strict On

Imports Fenvalix.Common
Imports System.Data.OleDb
Imports System.ComponentModel

Partial Public Class CBLCensus

    ''' <summary>
    ''' A wide value-type record in which fields declared with Dim are Public, as VB makes them
    ''' inside a Structure. Blank lines group it into Integer keys, Booleans and Strings. A New
    ''' DocumentsDetails starts with every Integer at 0, every Boolean False, every String Nothing
    ''' and UpdateDate at Date.MinValue. Copying is complete: after Dim b As DocumentsDetails = a
    ''' and b.Page = "3", a.Page keeps its old value, because Strings are immutable and the other
    ''' fields are plain values.
    ''' </summary>
    Public Structure DocumentsDetails
        ''' <summary>
        ''' An unset key reads 0, and the structure alone cannot tell a key never set apart from one
        ''' set to 0.
        ''' </summary>
        Dim ID As Integer
        Dim PersonID As Integer
        Dim DocumentID As Integer
        Dim DocumentTypeID As Integer
        ''' <summary>
        ''' Held as String, so any text fits, including blanks and non-numeric values. Code that
        ''' needs a number must convert it, and CInt throws on empty or non-numeric text.
        ''' </summary>
        Dim Page As String
        Dim BusinessName As String
        ''' <summary>
        ''' The date is split across three fields of differing types. For a day of 5, month 3 and
        ''' year 1880, the values are Day "5", MonthID 3 and Year "1880". Rebuilding a Date means
        ''' calling CInt on Day and Year, because Option Strict forbids implicit String-to-Integer
        ''' conversion.
        ''' </summary>
        Dim Day As String
        Dim MonthID As Integer
        Dim Year As String
        Dim Industry As String
        Dim Remarks As String
        ''' <summary>
        ''' SurnameID and GivenID sit beside the Surname and GivenName text fields, and nothing ties
        ''' them together. Setting one leaves the other unchanged, so code that fills either pair
        ''' must keep both consistent.
        ''' </summary>
        Dim SurnameID As Integer
        Dim GivenID As Integer
        Dim Surname As String
        Dim GivenName As String
        Dim CityID As Integer
        Dim CountryID As Integer
        Dim CountyID As Integer
        Dim OccupationID As Integer
        Dim ParishID As Integer
        Dim StateID As Integer
        Dim StreetID As Integer
        ''' <summary>
        ''' This _FatherID set repeats the key names of the person's own place and occupation fields
        ''' above. Each is an independent Integer that also defaults to 0.
        ''' </summary>
        Dim City_FatherID As Integer
        Dim State_FatherID As Integer
        Dim Street_FatherID As Integer
        Dim Parish_FatherID As Integer
        Dim Country_FatherID As Integer
        Dim County_FatherID As Integer
        Dim DistrictID As Integer
        Dim RoleID As Integer
        Dim Occupation_FatherID As Integer
        ''' <summary>
        ''' Land and tax amounts such as Acres and TaxTotal are Strings, so a total is not derived
        ''' from its parts here. Adding two of them with + joins text: "3" + "4" gives "34", not 7,
        ''' unless each is converted first.
        ''' </summary>
        Dim LandDesc As String
        Dim Section As String
        Dim TownshipNo As String
        Dim Range As String
        Dim Acres As String
        Dim Employed As String
        Dim OwnsHome As String
        Dim RentsHome As String
        Dim Boards As String
        Dim WardNo As String
        Dim PostalCode As String
        Dim PlaceNameID As Integer
        Dim PhoneNumber As String
        Dim BirthYear As String
        Dim Sex As String
        Dim Age As String
        Dim OnBallotNo As String
        Dim PollTax As String
        Dim Qualification As String
        ''' <summary>
        ''' LineNo is a String here, though UKCensusDetails declares a LineNo As Integer. Copying
        ''' between the two records needs an explicit conversion.
        ''' </summary>
        Dim LineNo As String
        Dim Desc As String
        Dim LotNo As String
        Dim BlockNo As String
        Dim LotSize As String
        Dim RangeNo As String
        Dim SectionNo As String
        Dim PropRealCash As String
        Dim PropPersCash As String
        Dim PropReal As String
        Dim PropPers As String
        Dim TaxGen As String
        Dim TaxHigh As String
        Dim TaxElec As String
        Dim TaxOther1 As String
        Dim TaxOther2 As String
        Dim TaxOther3 As String
        Dim TaxTotal As String
        Dim TownlandID As Integer
        Dim MapNo As String
        Dim MapRef As String
        Dim ImmedLessorsID As Integer
        Dim ContA As String
        Dim ContR As String
        Dim ContP As String
        Dim LandJ As String
        Dim LandS As String
        Dim LandD As String
        Dim BuildJ As String
        Dim BuildS As String
        Dim BuildD As String
        Dim RailJ As String
        Dim RailS As String
        Dim RailD As String
        Dim TotalJ As String
        Dim TotalS As String
        Dim TotalD As String
        Dim TitheAcreS As String
        Dim TitheAcreD As String
        Dim TitheAnnJ As String
        Dim TitheAnnS As String
        Dim TitheAnnD As String
        Dim Extra1 As String
        Dim Extra2 As String
        Dim Extra3 As String
        Dim Extra4 As String
        Dim Extra5 As String
        ''' <summary>
        ''' Date is the VB alias of System.DateTime. Left unset, UpdateDate holds Date.MinValue,
        ''' midnight of 1 January year 1, rather than Nothing.
        ''' </summary>
        Dim UpdateDate As Date
        Dim UpdatedBy As String

        ''' <summary>
        ''' A second block of keys is spelled _MatherID and used as the names stand. These fields
        ''' are separate from the _FatherID block, so setting City_FatherID never touches
        ''' City_MatherID.
        ''' </summary>
        Dim ParentsID As Integer
        Dim InformantID As Integer
        Dim Occupation_MotherID As Integer
        Dim Parents_MotherID As Integer
        Dim City_MatherID As Integer
        Dim Country_MatherID As Integer
        Dim County_MatherID As Integer
        Dim Parish_MatherID As Integer
        Dim State_MatherID As Integer
        Dim Street_MatherID As Integer
        Dim TownShip_MatherID As Integer
        Dim PhysicianID As Integer
        Dim PlaceID As Integer
        Dim TownShip_FatherID As Integer
        Dim TownShipID As Integer

        ''' <summary>
        ''' A Boolean flag cannot hold an unknown state: unset and False are the same value, 0 bytes
        ''' of difference.
        ''' </summary>
        Dim Legitimate As Boolean
        Dim Primary As Boolean

        ''' <summary>
        ''' Counts and details such as Noborn, Living and Stillborn are kept as text, so no relation
        ''' between them is enforced by this record.
        ''' </summary>
        Dim BirthOrder As String
        Dim Color As String
        Dim Dead As String
        Dim FBirthPlace As String
        Dim FColor As String
        Dim Informantadd As String
        Dim Living As String
        Dim MAge As String
        Dim MBirthPlace As String
        Dim MColor As String
        Dim MIndustry As String
        Dim MotherStreetNo As String
        Dim Noborn As String
        Dim Physadd As String
        Dim Stillborn As String
        Dim StreetNo As String
        Dim Time As String

        ''' <summary>
        ''' More Integer keys, all defaulting to 0. Month_DiedID is a second month key, independent
        ''' of MonthID above.
        ''' </summary>
        Dim BillPayerID As Integer
        Dim BurialID As Integer
        Dim City_2ID As Integer
        Dim City_3ID As Integer
        Dim Country_2ID As Integer
        Dim CourtID As Integer
        Dim Month_DiedID As Integer
        Dim KinID As Integer
        Dim SpouseID As Integer
        Dim UndertakerID As Integer

        ''' <summary>
        ''' Each flag in this group is an independent Boolean defaulting to False. Nothing stops
        ''' several from being True at once.
        ''' </summary>
        Dim Anarchy As Boolean
        Dim Citizen As Boolean
        Dim Cremated As Boolean
        Dim FH As Boolean
        Dim Home As Boolean
        Dim Overthrow As Boolean
        Dim Poly As Boolean
        Dim Prison As Boolean
        Dim Read As Boolean
        Dim Shipment As Boolean
        Dim Ticket As Boolean
        Dim US As Boolean
        Dim Write As Boolean
        Dim PreviouslyDeported As Boolean

        ''' <summary>
        ''' Birthdate, Deathdate, BurialDate and Otherdate are free text, not Date. They are not
        ''' checked or parsed by the record, and unlike UpdateDate they start as Nothing.
        ''' </summary>
        Dim AKA As String
        Dim Baggage As String
        Dim benefit As String
        Dim Billadd As String
        Dim Birthdate As String
        Dim BirthPlace As String
        Dim BurialAddress As String
        Dim BurialDate As String
        Dim Cabin As String
        Dim Cause As String
        Dim Certificate As String
        Dim complex As String
        Dim Complexion As String
        Dim Contributory As String
        Dim Cost As String
        Dim crippled As String
        ''' <summary>
        ''' dday and dyear are Strings separate from Day and Year, and VB identifiers are
        ''' case-insensitive, so they could not be renamed to differ from those only by case.
        ''' </summary>
        Dim dday As String
        Dim Deathdate As String
        Dim DeathPlace As String
        Dim Description As String
        Dim Died As String
        Dim Duration As String
        Dim dyear As String
        Dim Eye As String
        Dim Feet As String
        Dim Funeral As String
        Dim Grave As String
        Dim Hair As String
        Dim Health As String
        ''' <summary>
        ''' Height, Feet, Inch and Weight are separate Strings, and no field is computed from the
        ''' others.
        ''' </summary>
        Dim Height As String
        Dim Inch As String
        Dim Injury As String
        Dim issued As String
        Dim Joining As String
        Dim Language As String
        Dim Left As String
        Dim Line As String
        Dim M As String
        Dim Marital As String
        Dim Mark As String
        Dim MarriageNo As String
        Dim Money As String
        Dim Nationality As String
        Dim Otherdate As String
        Dim Passage As String
        Dim Petition As String
        Dim Residence As String
        Dim Rite As String
        Dim Size As String
        ''' <summary>
        ''' Like every String here, SSN is Nothing until set, so code reading it must handle Nothing
        ''' as well as empty text.
        ''' </summary>
        Dim SSN As String
        Dim Tax As String
        Dim Uaddress As String
        Dim Weight As String

    End Structure

    ''' <summary>
    ''' Holds every field of FRCensusDetails under the same name and type, including Nationality As
    ''' Integer, and adds many more. VB has no conversion between distinct structures, so moving an
    ''' FRCensusDetails into this record means assigning field by field. The added fields are left
    ''' at their defaults.
    ''' </summary>
    Public Structure FORCensusDetails
        Dim ID As Integer
        Dim PersonID As Integer
        Dim DocumentID As Integer
        Dim DocumentTypeID As Integer
        Dim Page As String
        Dim Line As String
        Dim Day As String
        ''' <summary>
        ''' Month is an Integer, while Day and Year stay Strings, as in the other census records.
        ''' </summary>
        Dim Month As Integer
        Dim Year As String
        Dim StreetID As Integer
        Dim DwellingNo As String
        Dim FamilyNo As String
        Dim SurnameID As Integer
        Dim GivenID As Integer
        Dim Surname As String
        Dim GivenName As String
        Dim Age As String
        ''' <summary>
        ''' MartialStatus is used as spelled, and the same spelling recurs in FRCensusDetails and
        ''' USCensusDetails, so code that copies between them can match names directly.
        ''' </summary>
        Dim MartialStatus As String
        Dim OccupationID As Integer
        Dim CityID As Integer
        Dim Remarks As String
        ''' <summary>
        ''' Nationality here is an Integer, and a separate NationalityID Integer also exists. The
        ''' two are independent, so one can be set while the other stays 0.
        ''' </summary>
        Dim Nationality As Integer
        Dim ReligionID As Integer
        Dim Disability As String
        Dim BirthPlace As String
        ''' <summary>
        ''' Relationship, Relation and RelationID are three separate fields, two text and one key,
        ''' and none is derived from another.
        ''' </summary>
        Dim Relationship As String
        Dim RelationID As Integer
        Dim EmplType As String
        Dim UpdateDate As Date
        Dim UpdatedBy As String
        ''' <summary>
        ''' CountryType is a plain Integer with no enumeration attached, so any value is accepted.
        ''' </summary>
        Dim CountryType As Integer
        Dim Sex As String
        Dim RealEstate As String
        Dim DateBirth As String
        Dim Relation As String
        Dim Marriage As String
        Dim IrishLanguage As String
        Dim Infirmities As String
        Dim YearsMarried As String
        Dim ChildrenBorn As String
        Dim ChildrenLiving As String
        Dim HouseNumber As String
        ''' <summary>
        ''' Livestock and crop quantities are Strings, so a count such as "12" must be converted
        ''' before arithmetic, and + between two of them concatenates.
        ''' </summary>
        Dim Horse As String
        Dim Cattle As String
        Dim Sheep As String
        Dim Pig As String
        Dim Oats As String
        Dim Potatoes As String
        Dim LivingStatus As String
        Dim Residence As String
        Dim Rye As String
        Dim Barley As String
        ''' <summary>
        ''' Outbuilding and Outbuildings are distinct fields, and writing one does not change the
        ''' other.
        ''' </summary>
        Dim Outbuilding As String
        Dim Outbuildings As String
        Dim Type As String
        Dim PersonsNumber As String
        Dim PersonsPresent As String
        Dim PersonsResiding As String
        Dim Poultry As String
        Dim Beehive As String
        Dim KitchenGarden As String
        Dim Orchard As String
        Dim Citizenship As String
        ''' <summary>
        ''' Read and Write default to False, so an unanswered entry looks the same as a recorded
        ''' "no".
        ''' </summary>
        Dim Read As Boolean
        Dim Write As Boolean
        ''' <summary>
        ''' MaidenNameID and ParishID are further keys that default to 0, like the other ID fields.
        ''' </summary>
        Dim MaidenNameID As Integer
        Dim ParishID As Integer
        Dim NationalityID As Integer
        Dim HouseInhabited As String
        Dim PlaceName As String
        Dim Matrikul As String
        Dim MentallyIll As String
        Dim TotalPeople As String
        Dim Goats As String
        Dim Reindeer As String
        Dim Wheat As String
        Dim Mixture As String
        Dim Peas As String
        Dim Floor As String
        Dim BeforeAge As String
        Dim OwnerName As String
        Dim Foals As String
        Dim Oxes As String
        Dim Cows As String
        Dim Calves As String
        Dim OatsAnimal As String
        Dim Vetch As String
        Dim Grass As String
        Dim Roots As String
        Dim AbsentResidence As String
    End Structure

    ''' <summary>
    ''' The smallest per-country census record. Each of its fields also appears, with the same name
    ''' and type, in FORCensusDetails, which makes field-by-field copying from this record into that
    ''' one direct.
    ''' </summary>
    Public Structure FRCensusDetails
        Dim ID As Integer
        Dim PersonID As Integer
        Dim DocumentID As Integer
        Dim DocumentTypeID As Integer
        Dim Page As String
        Dim Line As String
        Dim Day As String
        Dim Month As Integer
        Dim Year As String
        Dim StreetID As Integer
        Dim DwellingNo As String
        Dim FamilyNo As String
        Dim SurnameID As Integer
        Dim GivenID As Integer
        Dim Surname As String
        Dim GivenName As String
        Dim Age As String
        Dim Sex As String
        Dim MartialStatus As String
        Dim OccupationID As Integer
        Dim CityID As Integer
        Dim Remarks As String
        ''' <summary>
        ''' Nationality is an Integer here but a String in USCensusDetails and UKCensusDetails.
        ''' Copying across those records needs CStr one way and a checked CInt the other way.
        ''' </summary>
        Dim Nationality As Integer
        Dim ReligionID As Integer
        Dim Disability As String
        Dim BirthPlace As String
        Dim Relationship As String
        Dim RelationID As Integer
        Dim EmplType As String
        Dim UpdateDate As Date
        Dim UpdatedBy As String
    End Structure

    ''' <summary>
    ''' Carries only Integer keys and no name text, so reading an actual name requires resolving
    ''' SurnameID and GivenID elsewhere. DetailID and ID are separate fields, and a new instance has
    ''' all seven at 0.
    ''' </summary>
    Public Structure PersonaNames
        Dim ID As Integer
        Dim PersonID As Integer
        Dim DocumentID As Integer
        Dim DocumentTypeID As Integer
        Dim SurnameID As Integer
        Dim GivenID As Integer
        Dim DetailID As Integer
    End Structure

    ''' <summary>
    ''' Uses a single LocationID instead of the StreetID and CityID pair of the other census
    ''' records. It also adds LineNo As Integer, Folio, and household fields, and declares
    ''' UpdateDate As DateTime, which is the same type as Date elsewhere.
    ''' </summary>
    Public Structure UKCensusDetails
        Dim ID As Integer
        Dim PersonID As Integer
        Dim DocumentID As Integer
        Dim DocumentTypeID As Integer
        Dim Page As String
        Dim Order As String
        Dim LocationID As Integer
        Dim HouseInh As String
        Dim HouseUnInh As String
        Dim SurnameID As Integer
        Dim GivenID As Integer
        Dim Surname As String
        Dim GivenName As String
        Dim Age As String
        Dim Sex As String
        Dim OccupationID As Integer
        ''' <summary>
        ''' BornInSameCountry is a Boolean kept beside the BornPlace text. The record does not keep
        ''' them consistent, so a True flag with any BornPlace is accepted.
        ''' </summary>
        Dim BornInSameCountry As Boolean
        Dim BornPlace As String
        Dim Remarks As String
        ''' <summary>
        ''' SheduleNo is used as spelled; it is a String like Page, so values such as "12a" fit.
        ''' </summary>
        Dim SheduleNo As String
        Dim Relation As String
        Dim RelationID As Integer
        Dim Condition As String
        ''' <summary>
        ''' Blind defaults to False, like every Boolean in the record.
        ''' </summary>
        Dim Blind As Boolean
        Dim Status As String
        Dim LineNo As Integer
        Dim BeingBuilt As String
        ''' <summary>
        ''' Employer, Employee, AtHome and NeitherChk are four independent Booleans. Nothing makes
        ''' them exclusive, so more than one can be True, and all four False is the default.
        ''' </summary>
        Dim Employer As Boolean
        Dim Employee As Boolean
        Dim AtHome As Boolean
        Dim NeitherChk As Boolean
        Dim Rooms As String
        Dim UnOcc As String
        Dim UnNotOcc As String
        ''' <summary>
        ''' EmployerTxt and AtHomeTxt are text fields separate from the Employer and AtHome flags,
        ''' and setting a flag does not fill the matching text.
        ''' </summary>
        Dim EmployerTxt As String
        Dim AtHomeTxt As String
        Dim YearsMarried As String
        Dim TotalChildBorn As String
        Dim TotalStillAlive As String
        Dim TotalDied As String
        Dim Industry As String
        Dim Nationality As String
        ''' <summary>
        ''' NumMales, NumFemales and TotalPersons are independent Strings. With "2", "3" and "6",
        ''' the record still holds all three as given, because TotalPersons is never computed from
        ''' the other two.
        ''' </summary>
        Dim NumMales As String
        Dim NumFemales As String
        Dim TotalPersons As String
        Dim PostalAddress As String
        Dim Signature As String
        Dim Language As String
        ''' <summary>
        ''' AgeM and AgeF are Strings kept beside Age, and each can be set or left Nothing on its
        ''' own.
        ''' </summary>
        Dim AgeM As String
        Dim AgeF As String
        Dim UpdateDate As DateTime
        Dim UpdatedBy As String
        Dim Folio As String
    End Structure

    ''' <summary>
    ''' The largest record: copying one or passing it ByVal duplicates every field, one reference
    ''' for each String and one value for each Integer or Boolean. Passing it ByRef avoids the copy
    ''' and lets the callee's changes reach the caller. A new instance starts with all Strings
    ''' Nothing, all Integers 0 and all Booleans False.
    ''' </summary>
    Public Structure USCensusDetails
        Dim ID As Integer
        Dim PersonID As Integer
        ''' <summary>
        ''' BusinessLinkedID is an extra Integer key, not present in the per-country records, and it
        ''' defaults to 0.
        ''' </summary>
        Dim BusinessLinkedID As Integer
        Dim DocumentID As Integer
        Dim DocumentTypeID As Integer
        Dim Page As String
        Dim Line As String
        Dim Day As String
        Dim Month As Integer
        Dim Year As String
        Dim StreetID As Integer
        Dim DwellingNo As String
        Dim FamilyNo As String
        Dim SurnameID As Integer
        Dim GivenID As Integer
        Dim Surname As String
        Dim GivenName As String
        Dim Company As String
        Dim Age As String
        Dim MartialStatus As String
        Dim OccupationID As Integer
        Dim CityID As Integer
        Dim Remarks As String
        ''' <summary>
        ''' Nationality is a String here, unlike the Integer field of the same name in
        ''' FORCensusDetails and FRCensusDetails.
        ''' </summary>
        Dim Nationality As String
        Dim ReligionID As Integer
        Dim Disability As String
        Dim BirthPlace As String
        Dim Relationship As String
        Dim RelationID As Integer
        Dim EmplType As String
        Dim UpdateDate As Date
        Dim UpdatedBy As String

        ''' <summary>
        ''' From here on, many fields are head counts by group and age range, all stored as Strings.
        ''' Adding them with + joins text, and CInt throws on empty or non-numeric entries, so
        ''' totals must convert each part first.
        ''' </summary>
        Dim Males16andOver As String
        Dim MalesUnder16 As String
        Dim Females As String
        Dim AllOther As String
        Dim Slaves As String

        Dim Males_Under10 As String
        Dim Males_Under1016 As String
        Dim Males_Under1626 As String
        Dim Males_Under2645 As String
        Dim Males_Over45 As String
        Dim Females_Under10 As String
        Dim Females_Under1016 As String
        Dim Females_Under1626 As String
        Dim Females_Under2645 As String
        Dim Females_Over45 As String

        Dim MaleSlaves_Under14 As String
        Dim MaleSlaves_1426 As String
        Dim MaleSlaves_2645 As String
        Dim MaleSlaves_Over45 As String
        Dim FreeColoredMales_Under14 As String
        Dim FreeColoredMales_1426 As String
        Dim FreeColoredMales_2645 As String
        Dim FreeColoredMales_Over45 As String

        Dim FemaleSlaves_Under14 As String
        Dim FemaleSlaves_1426 As String
        Dim FemaleSlaves_2645 As String
        Dim FemaleSlaves_Over45 As String
        Dim FreeColoredFemales_Under14 As String
        Dim FreeColoredFemales_1426 As String
        Dim FreeColoredFemales_2645 As String
        Dim FreeColoredFemales_Over45 As String

        ''' <summary>
        ''' This FreeWhiteMales_ range set is distinct from the second FreeWhiteMales_ set that
        ''' begins at FreeWhiteMales_Under5. Filling one set leaves the other set at Nothing.
        ''' </summary>
        Dim FreeWhiteMales_Under10 As String
        Dim FreeWhiteMales_1016 As String
        Dim FreeWhiteMales_1618 As String
        Dim FreeWhiteMales_1626 As String
        Dim FreeWhiteMales_2645 As String
        Dim FreeWhiteMales_Over45 As String

        Dim FreeWhiteFemales_Under10 As String
        Dim FreeWhiteFemales_1016 As String
        Dim FreeWhiteFemales_1626 As String
        Dim FreeWhiteFemales_2645 As String
        Dim FreeWhiteFemales_Over45 As String
        Dim ForeignersNotNaturalized As String
        Dim Agriculture As String
        Dim Commerce As String
        Dim Manufactures As String
        Dim Dw As String
        Dim Fam As String
        Dim RealEstate As String
        ''' <summary>
        ''' School and Married are Booleans, while Status and Sex nearby are text, so only the
        ''' Booleans have a fixed default of False.
        ''' </summary>
        Dim School As Boolean
        Dim ReadWrite As Boolean 'Both
        Dim Status As String
        Dim Married As Boolean
        Dim Sex As String
        Dim Color As String
        ''' <summary>
        ''' A second set of range fields under the FreeWhiteMales_ prefix. Each is independent of
        ''' the first set, and names are used as they stand.
        ''' </summary>
        Dim FreeWhiteMales_Under5 As String
        Dim FreeWhiteMales_5102 As String
        Dim FreeWhiteMales_1015 As String
        Dim FreeWhiteMales_1520 As String
        Dim FreeWhiteMales_2030 As String
        Dim FreeWhiteMales_3040 As String
        Dim FreeWhiteMales_4050 As String
        Dim FreeWhiteMales_5060 As String
        Dim FreeWhiteMales_6070 As String
        Dim FreeWhiteMales_7080 As String
        Dim FreeWhiteMales_8090 As String
        Dim FreeWhiteMales_90100 As String
        Dim FreeWhiteMales_100 As String

        Dim FreeWhiteFemales_Under5 As String
        Dim FreeWhiteFemales_5102 As String
        Dim FreeWhiteFemales_1015 As String
        Dim FreeWhiteFemales_1520 As String
        Dim FreeWhiteFemales_2030 As String
        Dim FreeWhiteFemales_3040 As String
        Dim FreeWhiteFemales_4050 As String
        Dim FreeWhiteFemales_5060 As String
        Dim FreeWhiteFemales_6070 As String
        Dim FreeWhiteFemales_7080 As String
        Dim FreeWhiteFemales_8090 As String
        Dim FreeWhiteFemales_90100 As String
        Dim FreeWhiteFemales_100 As String

        ''' <summary>
        ''' Range fields for slaves and free colored persons follow in parallel groups of six, each
        ''' a separate String with no total derived from them.
        ''' </summary>
        Dim MaleSlaves_Under10 As String
        Dim MaleSlaves_1024 As String
        Dim MaleSlaves_2436 As String
        Dim MaleSlaves_3655 As String
        Dim MaleSlaves_55100 As String
        Dim MaleSlaves_100P As String

        Dim FemaleSlaves_Under10 As String
        Dim FemaleSlaves_1024 As String
        Dim FemaleSlaves_2436 As String
        Dim FemaleSlaves_3655 As String
        Dim FemaleSlaves_55100 As String
        Dim FemaleSlaves_100P As String

        Dim FreeColoredMales_Under10 As String
        Dim FreeColoredMales_1024 As String
        Dim FreeColoredMales_2436 As String
        Dim FreeColoredMales_3655 As String
        Dim FreeColoredMales_55100 As String
        Dim FreeColoredMales_100P As String

        Dim FreeColoredFemales_Under10 As String
        Dim FreeColoredFemales_1024 As String
        Dim FreeColoredFemales_2436 As String
        Dim FreeColoredFemales_3655 As String
        Dim FreeColoredFemales_55100 As String
        Dim FreeColoredFemales_100P As String
        ''' <summary>
        ''' The WhitePerson_ fields and the later WhitePersons_ fields are separate members despite
        ''' the near-identical prefix, so a value written to one is not visible through the other.
        ''' </summary>
        Dim WhitePerson_Under14 As String
        Dim WhitePerson_1425 As String
        Dim WhitePerson25 As String
        Dim WhitePerson_Blind As String
        Dim WhitePerson_Aliens As String
        Dim Slaves_Under14 As String
        Dim Slaves_Under1425 As String
        Dim Slaves_Under25 As String
        Dim Slaves_Blind As String
        ''' <summary>
        ''' Total is a String set on its own, not a sum of the range fields above.
        ''' </summary>
        Dim Total As String
        Dim Mining As String
        Dim Agricultural As String
        Dim Manufactured As String
        Dim OceanNavigation As String
        Dim OtherNavigation As String
        Dim Engineers As String
        Dim PensionersName As String
        Dim Ages As String
        Dim WhitePersons_Under14 As String
        Dim WhitePersons_1425 As String
        Dim WhitePersons_25 As String
        Dim WhitePersons_Blind As String
        Dim WhitePersons_Insanepublic As String
        Dim WhitePersons_Insaneprivate As String
        Dim WhitePersons_Deafdumb As String
        Dim ColoredPersons_Blind As String
        Dim ColoredPersons_Insanepublic As String
        Dim ColoredPersons_Insaneprivate As String
        Dim Schools_Colleges As String
        Dim Schools_Students As String
        Dim Schools_Academies As String
        Dim Schools_Scholars As String
        Dim Schools_PrimarySchool As String
        Dim Schools_NumberSchool As String
        Dim Schools_NumberOver20 As String
        ''' <summary>
        ''' LiveStock_ and Produce_ fields hold quantities and values as text, and LiveStock_Value
        ''' and Produce_Value are not derived from the item fields.
        ''' </summary>
        Dim LiveStock_Horses As String
        Dim LiveStock_Asses As String
        Dim LiveStock_Milch As String
        Dim LiveStock_Oxes As String
        Dim LiveStock_Cattle As String
        Dim LiveStock_Sheep As String
        Dim LiveStock_Swine As String
        Dim LiveStock_Value As String
        Dim Produce_Wheat As String
        Dim Produce_Rye As String
        Dim Produce_IndianCorn As String
        Dim Produce_Oats As String
        Dim Produce_Rice As String
        Dim Produce_Tobacco As String
        Dim Produce_Ginned As String
        Dim Produce_Wool As String
        Dim Produce_Peas As String
        Dim Produce_Irish As String
        Dim Produce_Sweet As String
        Dim Produce_Barley As String
        Dim Produce_Buck As String
        Dim Produce_Value As String
        Dim Produce_Wine As String
        Dim Produce_MarketGradens As String
        Dim Produce_Butter As String
        Dim Produce_Cheese As String
        Dim Produce_Hay As String
        Dim Produce_Clover As String
        Dim Produce_Grass As String
        Dim Produce_Hops As String
        Dim Produce_Dew As String
        Dim Produce_Water As String
        Dim Produce_Flax As String
        Dim Produce_Flaxseed As String
        Dim Produce_Silk As String
        Dim Produce_Maple As String
        Dim Produce_Cane As String
        Dim Produce_Molasses As String
        Dim Produce_Besswax As String
        Dim Produce_Manufactures As String
        Dim Produce_Animals As String
        Dim Raw_Materials As String
        Dim Raw_Kinds As String
        Dim Raw_Values As String
        Dim Raw_Power As String
        Dim Avg_Male As String
        Dim Avg_Female As String
        Dim Wages_Male As String
        Dim Wages_Female As String
        Dim Annual_Quantities As String
        Dim Annual_Kinds As String
        Dim Annual_Values As String
        Dim Capital As String
        Dim FreeSlave As String
        Dim MW As String
        Dim CauseOfDeath As String
        ''' <summary>
        ''' Month-like keys in this record are all Integers: MonthDeath, MonthBornID, MonthMarriedID
        ''' and BirthMonth, each independent and defaulting to 0.
        ''' </summary>
        Dim MonthDeath As Integer
        Dim AcresOfLandImproved As String
        Dim AcresOfLandUnimproved As String
        Dim CashValue As String
        Dim ValueImplements As String
        Dim WoodLand As String
        Dim Farm As String
        Dim Wages As String
        Dim ForestProducts As String
        Dim Animals As String
        Dim EstimatedValue As String
        Dim PersonalEstate As String
        ''' <summary>
        ''' FatherBorn and MotherBorn are text, while FatherBornB and MotherBornB further down are
        ''' separate Booleans. Setting one form leaves the other unchanged.
        ''' </summary>
        Dim FatherBorn As String
        Dim MotherBorn As String
        Dim MonthBornID As Integer
        Dim MonthMarriedID As Integer

        ''' <summary>
        ''' Read, Write and the ReadWrite flag above are three separate Booleans, and none is
        ''' computed from the others.
        ''' </summary>
        Dim Read As Boolean
        Dim Write As Boolean
        Dim Males21 As Boolean
        Dim MalesNoVote As Boolean

        Dim Motive_Kind As String
        Dim Motive_Horsepower As String

        ''' <summary>
        ''' Names such as MashinesName and MonthOparation are used as spelled; code that refers to
        ''' them must match the spelling exactly.
        ''' </summary>
        Dim MashinesName As String
        Dim MashinesOf As String
        Dim Male As String
        Dim Female As String
        Dim Children As String
        Dim WagesPaid As String
        Dim MonthOparation As String

        Dim Materials_Kinds As String
        Dim Materials_Quantities As String
        Dim Materials_Value As String
        Dim Production_Kinds As String
        Dim Production_Quantities As String
        Dim Production_Values As String
        Dim FatherBornB As Boolean
        Dim MotherBornB As Boolean

        Dim Widow As String
        Dim Rank As String
        Dim CompanyT As String
        Dim Regiment As String
        Dim Enlisment As String
        Dim Discharge As String
        Dim Length As String
        ''' <summary>
        ''' Disabilty is a different field from Disability declared earlier, and DisailityChk, a
        ''' Boolean, is a third. Each holds its own value.
        ''' </summary>
        Dim Disabilty As String
        ''' <summary>
        ''' Relatinship is likewise distinct from Relationship, and writing one never updates the
        ''' other.
        ''' </summary>
        Dim Relatinship As String
        Dim BirthMonth As Integer
        Dim Years As String
        Dim Wd As String
        Dim YearsMarried As String
        Dim ChildrenBorn As String
        Dim FatherPlace As String
        Dim MotherPlace As String
        Dim YearImmigranted As String
        Dim YearUS As String
        Dim Naturalization As String
        Dim NumMonths As String
        Dim Schools As String
        ''' <summary>
        ''' English, OutWork and FarmB default to False, so code cannot tell an unanswered question
        ''' from a "no".
        ''' </summary>
        Dim English As Boolean
        Dim ORS As String
        Dim MF As String
        Dim FH As String
        Dim Houses As String
        Dim Monthes As String
        Dim Nat As String
        Dim Language As String
        Dim OutWork As Boolean
        Dim Weeks As String
        Dim Veteran As String
        Dim Blind As Boolean
        Dim Deaf As Boolean
        Dim Industry As String
        Dim OA As String
        Dim FM As String
        Dim MotherTongue As String
        Dim FatherTongue As String
        Dim Value1 As String
        Dim Radio As String
        Dim FarmB As Boolean
        Dim War As String
        Dim Work As Boolean
        Dim House As String
        Dim Shedule As String
        Dim VeteranB As Boolean
        ''' <summary>
        ''' PageN and LineN are separate Strings from Page and Line at the top of the record.
        ''' </summary>
        Dim PageN As String
        Dim LineN As String

        'Medical 
        Dim SelfSupporting As String
        ''' <summary>
        ''' The medical fields that follow, such as TotalTime and DurationAttack, are free text with
        ''' no unit or range enforced.
        ''' </summary>
        Dim IllnessOccured As String
        Dim TotalTime As String
        Dim YearDischarge As String
        Dim PayPatient As String
        Dim FormDisease As String
        Dim DurationAttack As String
        Dim TotalAttack As String
        Dim AgeFirstAttack As String
        Dim LocakedCell As String
        Dim RequireRestaran As String

        ''' <summary>
        ''' The Idiots_ flags are independent Booleans, so any combination, including all three
        ''' True, can be stored.
        ''' </summary>
        Dim Idiots_Epileptic As Boolean
        Dim Idiots_Suicidal As Boolean
        Dim Idiots_Homicidal As Boolean
        Dim CauseOfIdiocy As String
        Dim SizeHead As String

        ''' <summary>
        ''' These condition flags are independent of the Blind and Deaf fields declared earlier.
        ''' Blindc, Rigth and Lefts are used as they stand and are separate from similarly named
        ''' members.
        ''' </summary>
        Dim Insane As Boolean
        Dim Blindc As Boolean
        Dim Epileptic As Boolean
        Dim Paralyzed As Boolean
        Dim Rigth As Boolean
        Dim Lefts As Boolean
        Dim SemiMute As Boolean
        Dim SemiDeaf As Boolean
        Dim DeafInsane As Boolean
        Dim DeafIdiotic As Boolean
        Dim DeafBlind As Boolean
        Dim BlindForm As String
        Dim BlindCause As String
        Dim BlindDeafMute As Boolean
        Dim BlindTotallyBlind As Boolean
        ''' <summary>
        ''' chlBlindSemi is used as named; it is one more independent Boolean defaulting to False.
        ''' </summary>
        Dim chlBlindSemi As Boolean
        Dim BlindInsane As Boolean
        Dim BlindIdiotic As Boolean


        ''' <summary>
        ''' The Homeless_ group mixes text and Boolean fields, so only Homeless_Blind, Homeless_Deaf
        ''' and Homeless_Idiot have a fixed default of False.
        ''' </summary>
        Dim Homeless_Father As String
        Dim Homeless_Mother As String
        Dim Homeless_Abandoned As String
        Dim Homeless_Parents As String
        Dim Homeless_Born As String
        Dim Homeless_YearAdmitted As String
        Dim Homeless_Illegimate As String
        Dim Homeless_Separated As String
        Dim Homeless_EverArested As String
        Dim Homeless_Convicted As String
        Dim Homeless_Respectable As String
        Dim Homeless_Rescued As String
        Dim Homeless_Blind As Boolean
        Dim Homeless_Deaf As Boolean
        Dim Homeless_Idiot As Boolean

        ''' <summary>
        ''' In the Prison_ group, the Awaiting and Serving flags are independent Booleans, and more
        ''' than one may be True. Prison_Date, Prison_Days and Prison_Years are text.
        ''' </summary>
        Dim Prison_US As String
        Dim Prison_Awaiting As Boolean
        Dim Prison_Serving As Boolean
        Dim Prison_ServingFine As Boolean
        Dim Prison_AwaitingExecution As Boolean
        Dim Prison_AwaitingRemoval As Boolean
        Dim Prison_Held As Boolean
        Dim Prison_Imprisoned As Boolean
        Dim Prison_ImprisonedInsarity As Boolean
        Dim Prison_Date As String
        Dim Prison_Alleged As String
        Dim Prison_Fine As String
        Dim Prison_Days As String
        Dim Prison_Years As String
        Dim Prison_Prisoner As String
        Dim Prison_Inside As String
        Dim Prison_Labor As String

        ''' <summary>
        ''' Pauper_Cost and its three source flags are independent Booleans, so nothing ensures that
        ''' a True Pauper_Cost has any source flag set.
        ''' </summary>
        Dim Pauper_Cost As Boolean
        Dim Pauper_CostCountry As Boolean
        Dim Pauper_CostState As Boolean
        Dim Pauper_CostInstitution As Boolean
        Dim Pauper_AbleBodied As String
        Dim Pauper_Habitually As String
        Dim Pauper_Epileptic As String
        Dim Pauper_Convicted As String
        Dim Pauper_Disability As String
        Dim Pauper_Born As String
        Dim Pauper_DateAdmitted As String
        Dim Pauper_Husband As String
        Dim Pauper_Wife As String
        Dim Pauper_Mother As String
        Dim Pauper_Fother As String
        Dim Pauper_Sons As String
        Dim Pauper_Dauther As String
        Dim Pauper_Brothers As String
        Dim Pauper_Sisters As String
        Dim Pauper_Blind As Boolean
        Dim Pauper_Insane As Boolean
        Dim Pauper_Idiotic As Boolean
        Dim Pauper_Deaf As Boolean

        Dim MarriedWithinYear As String
        Dim Sick As String
        ''' <summary>
        ''' DisailityChk is a Boolean separate from the Disability and Disabilty text fields.
        ''' </summary>
        Dim DisailityChk As Boolean
        Dim Cause As String
        Dim Resident As String
        Dim PhysicianID As Integer
        Dim PlaceID As Integer
        ''' <summary>
        ''' Town1ID and Town2ID, County1ID and County2ID, and State1ID and State2ID are pairs of
        ''' independent keys, each defaulting to 0.
        ''' </summary>
        Dim Town1ID As Integer
        Dim Town2ID As Integer
        Dim County1ID As Integer
        Dim County2ID As Integer
        Dim State1ID As Integer
        Dim State2ID As Integer
        ''' <summary>
        ''' FarmB2 is a Boolean separate from FarmB and from the Farm text field.
        ''' </summary>
        Dim FarmB2 As Boolean
        Dim WPA As Boolean
        Dim Job As Boolean
        Dim EmplStatus As String
        Dim Hours As String
        Dim WeeksWorked As String
        Dim UnearnedIncome As String
        Dim ChildVetB As Boolean
        Dim SSB As Boolean
        Dim DeductIns As Boolean
        Dim TypeDeduct As String
        ''' <summary>
        ''' UsualOccID is a key alongside the UsualIndustry and UsualOA text, and it is not tied to
        ''' OccupationID.
        ''' </summary>
        Dim UsualOccID As Integer
        Dim UsualIndustry As String
        Dim UsualOA As String

        ''' <summary>
        ''' The record ends with MultipleMarriage, SheetNo and EstablishmentID, so a field-by-field
        ''' copy must run through to EstablishmentID to be complete.
        ''' </summary>
        Dim MultipleMarriage As Boolean
        Dim SheetNo As String
        Dim EstablishmentID As Integer
    End Structure

    ''' <summary>
    ''' A separate US record whose name ends in _E. It shares identity fields with USCensusDetails
    ''' but names them differently: MonthID instead of Month, and LineNo instead of Line. Code
    ''' moving data between the two must map those names. It declares UpdateDate As DateTime, the
    ''' same type as Date.
    ''' </summary>
    Public Structure USCensusDetails_E
        Dim ID As Integer
        Dim PersonID As Integer
        Dim DocumentID As Integer
        Dim DocumentTypeID As Integer
        Dim BusinessLinkedID As Integer
        Dim Page As String
        Dim Day As String
        Dim MonthID As Integer
        Dim Year As String
        Dim LineNo As String
        Dim SurnameID As Integer
        Dim GivenID As Integer
        Dim Surname As String
        Dim GivenName As String
        Dim Company As String
        ''' <summary>
        ''' Owner, RentsMoney and RentsShares are independent Booleans, and nothing prevents several
        ''' from being True together.
        ''' </summary>
        Dim Owner As Boolean
        Dim Remarks As String
        Dim RentsMoney As Boolean
        Dim RentsShares As Boolean
        ''' <summary>
        ''' Farm quantities and values here are Strings, so arithmetic across Tilled, OtherImproved
        ''' and the other land fields needs explicit conversion first.
        ''' </summary>
        Dim Tilled As String
        Dim OtherImproved As String
        Dim WoodLand As String
        Dim OtherUnImproved As String
        Dim Farm As String
        Dim Implement As String
        Dim LiveStock As String
        Dim Fences As String
        Dim Fertilizers As String
        Dim Wages As String
        Dim WeeksHired As String
        Dim EstValue As String
        Dim Mown As String
        Dim NotMown As String
        Dim Hay As String
        Dim CloverSeed As String
        Dim GrassSeed As String
        Dim Horses As String
        Dim Mules As String
        Dim WorkOxes As String
        Dim MilchCows As String
        Dim OtherCattle As String
        Dim CalvesDrop As String
        Dim CalvesPurch As String
        Dim Sold As String
        Dim Slaught As String
        Dim Died As String
        Dim Milk As String
        Dim Butter As String
        Dim Cheese As String
        Dim OnHand As String
        Dim LambsDrop As String
        Dim SheepPurch As String
        Dim SoldSheep As String
        Dim SlaughtSheep As String
        Dim KilledBuDogs As String
        Dim DiedDisease As String
        Dim DiedWeather As String
        Dim Fleeces As String
        Dim Weight As String
        Dim Swine As String
        Dim BarnYard As String
        Dim Other As String
        Dim Eggs As String
        ''' <summary>
        ''' Crop fields come in pairs with Acr and Bush, Lbs or Ton suffixes. Each half is a
        ''' separate String, and no yield is computed from the pair.
        ''' </summary>
        Dim BarleyAcr As String
        Dim BarleyBush As String
        Dim BuckWheatAcr As String
        Dim BuckWheatBush As String
        Dim IndianCornAcr As String
        Dim IndianCornBush As String
        Dim OatsAcr As String
        Dim OatsBush As String
        Dim RyeAcr As String
        Dim RyeBush As String
        Dim WheatAcr As String
        Dim WheatBush As String
        Dim Peas As String
        Dim Beans As String
        Dim FlaxAcr As String
        Dim Seed As String
        Dim Straw As String
        Dim Fiber As String
        Dim HempAcr As String
        Dim HempTon As String
        Dim SorghumAcr As String
        Dim SorghumSugar As String
        Dim SorghumMol As String
        Dim MapleSugar As String
        Dim MapleMol As String
        Dim BroomAcr As String
        Dim BroomLbs As String
        Dim HopsAcr As String
        Dim HopsLbs As String
        Dim IrishPotAcr As String
        Dim IrishPotBush As String
        Dim SweetPotAcr As String
        Dim SweetPotBush As String
        Dim TobaccoAcr As String
        Dim TobaccoLbs As String
        Dim AppleAcr As String
        Dim AppleTrees As String
        Dim AppleBush As String
        Dim PeachAcr As String
        Dim PeachTrees As String
        Dim PeachBush As String
        Dim ValueOrchProds As String
        Dim NurseriesAcr As String
        Dim NurseriesValue As String
        Dim VineyardsAcr As String
        Dim VineyardsGrapes As String
        Dim VineyardsWine As String
        Dim ValueProduce As String
        Dim BeesHoney As String
        Dim BeesWax As String
        Dim WoodCut As String
        Dim ForestProdValue As String

        ''' <summary>
        ''' BusinessID is a second business key beside BusinessLinkedID. Both default to 0 and are
        ''' set independently.
        ''' </summary>
        Dim BusinessID As Integer


        Dim Capital As String
        Dim Employed As String
        Dim Male As String
        Dim Female As String
        Dim Children As String
        Dim MayNov As String
        Dim NovMay As String
        Dim Mechanic As String
        Dim SkilledLabor As String
        Dim Laborer As String

        ''' <summary>
        ''' TotalWages is text and is not derived from the time fields that follow; Time34, Time12
        ''' and Time14 are used as named.
        ''' </summary>
        Dim TotalWages As String
        Dim FullTime As String
        Dim Time34 As String
        Dim Time12 As String
        Dim Time14 As String
        Dim Idle As String

        Dim ValueMaterial As String
        Dim ValueProduct As String

        ''' <summary>
        ''' The water and steam power fields are free text, so HorsePowerWater and HorsePowerSteam
        ''' are not combined or checked against each other.
        ''' </summary>
        Dim RiverStream As String
        Dim HeightFall As String
        Dim WheelsNo As String
        Dim Kind As String
        Dim Breadth As String
        Dim Revolutions As String
        Dim HorsePowerWater As String

        Dim BoilersNo As String
        Dim EnginesNo As String
        Dim HorsePowerSteam As String
        Dim SewingMach As String
        Dim PeggingMach As String
        Dim ScrewingMach As String

        Dim SidesSoleLeather As String
        Dim SidesUpperLeather As String
        Dim OtherLeather As String
        Dim ValueMachinesMat As String
        ''' <summary>
        ''' Totals such as TotalValueMachinesMat and TotalValueProducts are set as given rather than
        ''' summed. For example, parts of "10" and "5" do not make this field read "15" unless code
        ''' writes it.
        ''' </summary>
        Dim TotalValueMachinesMat As String

        Dim BootsPair As String
        Dim BootsValue As String
        Dim ShoesPair As String
        Dim ShoesValue As String
        Dim AllOtherProducts As String
        Dim TotalValueProducts As String

        Dim BarkHemlock As String
        Dim SourcesHemlock As String
        Dim BarkOak As String
        Dim SourcesOak As String
        Dim Hides As String
        Dim SkinsTanningMat As String
        Dim TotalValueTanningMat As String

        Dim SidesLeatherTanningProd As String
        Dim SkinsTanningProd As String
        Dim TotalValueTanningProd As String
        Dim SidesLeatherCurringMat As String
        Dim SkinsCurringMat As String
        Dim GallonsOil As String
        Dim TotalValueCurringMat As String
        Dim SidesLeatherCurringProd As String
        Dim SkinsCurringProd As String
        Dim TotalValueCurringProd As String

        Dim Gangs As String
        Dim SawsInGang As String
        Dim CircularSaws As String
        Dim MuleySaws As String
        Dim BandSaws As String
        Dim ValueOfLogs As String
        Dim ValueMillSuppliers As String
        Dim TotalValueLumberMat As String

        Dim Lumber As String
        Dim Laths As String
        Dim Shingles As String
        Dim Staves As String
        Dim Headings As String
        Dim Bobbin As String
        Dim TotalValueLumberProd As String
        Dim TotalValueOtherLumberProd As String
        ''' <summary>
        ''' Remanufacture is a Boolean and TotalValueRemanufacture is a separate String, so a False
        ''' flag with a value, or the reverse, can be stored.
        ''' </summary>
        Dim Remanufacture As Boolean
        Dim TotalValueRemanufacture As String

        Dim Hands As String
        Dim Region As String
        ''' <summary>
        ''' DoOwnLogging and ShipInOwnVessel default to False, like every other Boolean in the
        ''' record.
        ''' </summary>
        Dim DoOwnLogging As Boolean
        Dim ProportionLogs As String
        Dim ShipInOwnVessel As Boolean

        Dim CordsWood As String
        Dim ValueOtherBrickMat As String
        Dim TotalValueBrickMat As String

        Dim CommonBrick As String
        Dim FireBrick As String
        Dim PressedBrick As String
        Dim ValueTile As String
        Dim ValueDrainPipe As String
        Dim TotalValueOtherBrickProd As String
        Dim TotalValueBrickProd As String

        ''' <summary>
        ''' Slaughter counts, weights and values are independent Strings, and ValueSlaught is not
        ''' derived from the per-animal values.
        ''' </summary>
        Dim BeevesSlaught As String
        Dim WeightBeeves As String
        Dim ValueBeeves As String
        Dim SheepSlaught As String
        Dim WeightSheep As String
        Dim ValueSheep As String
        Dim HogsSlaught As String
        Dim WeightHogs As String
        Dim ValueHogs As String
        Dim ValueSlaught As String
        Dim ValueOtherSlaughtMat As String
        Dim TotalValueSlaughtMat As String

        Dim FreshBeefLbs As String
        Dim CannedBeefLbs As String
        Dim CuredBeefLbs As String
        Dim FreshMuttonLbs As String
        Dim FreshPorkLbs As String
        Dim SaltedPorkLbs As String
        Dim BaconHam As String
        Dim LardLbs As String
        Dim ValueOtherSlaughtProd As String
        Dim TotalValueSlaughtProd As String

        ''' <summary>
        ''' The salt fields hold counts, capacities and values as text, each set on its own.
        ''' </summary>
        Dim Blocks As String
        Dim BoilersSalt As String
        Dim CapacityBoilers As String
        Dim Kettles As String
        Dim CapacityKettles As String
        Dim Pans As String
        Dim CapacityPans As String
        Dim TonsCoal As String
        Dim ValueCoal As String
        Dim CordsWoodSalt As String
        Dim ValueWood As String
        Dim ValueOtherSaltMat As String
        Dim TotalValueSaltMat As String

        Dim Vats As String
        Dim AggrArea As String
        Dim TotalValueSolarMat As String
        Dim BushelsSalt As String
        Dim ValueSalt As String


        ''' <summary>
        ''' Left unset, UpdateDate holds DateTime.MinValue, and UpdatedBy holds Nothing.
        ''' </summary>
        Dim UpdateDate As DateTime
        Dim UpdatedBy As String
    End Structure


End Class
