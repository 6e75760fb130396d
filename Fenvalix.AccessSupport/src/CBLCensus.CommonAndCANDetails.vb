' Defines record shapes that each carry one census or document entry as plain public fields,
' nested inside the partial class CBLCensus, so callers name them as CBLCensus.CommonCensusDetails
' and so on. Each type is a Structure with no constructor, property or method, so any checking,
' conversion or saving of its values is done by the code that fills and reads it. Because they are
' value types, a declared variable already holds a record with every field at its default: zero
' for Integer and UInt32, False for Boolean, Nothing for String and ArrayList, and Date.MinValue
' for Date. Assigning one record to another copies every field, but ArrayList fields copy only the
' reference, so both records then share the same list objects. Most counts, ages, days and years
' are typed String, while keys and month fields are typed Integer, so an empty value looks
' different in each kind.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Math
Imports Fenvalix.Common


Partial Public Class CBLCensus


#Region "Structs"

    ''' <summary>
    ''' Holds one person's line on a census page, with residence, death and birth details. Page,
    ''' Line, Day and Year are strings while Month is an Integer, so a record whose date was never
    ''' set shows Month = 0 but Day and Year = Nothing. Code that formats or tests a date must
    ''' handle both forms of "not set".
    ''' </summary>
    Public Structure CommonCensusDetails
        Public ID As Integer
        Public PersonID As Integer
        Public DocumentID As Integer
        Public DocumentTypeID As Integer
        Public Page As String
        Public Line As String
        ''' <summary>
        ''' Day is text, not a number, so a blank entry and an unset one (Nothing) are different
        ''' values. String.IsNullOrEmpty covers both when code needs to know whether a day was
        ''' recorded.
        ''' </summary>
        Public Day As String
        Public Month As Integer
        Public Year As String
        Public StreetID As Integer
        Public DwellingNo As String
        Public FamilyNo As String
        ''' <summary>
        ''' SurnameID and GivenID sit beside three other name forms: Surname/GivenName and
        ''' ActualSurname/ActualGiven. The structure does nothing to keep them in step, so whoever
        ''' changes one form must also update the others it relies on.
        ''' </summary>
        Public SurnameID As Integer
        Public GivenID As Integer
        Public Surname As String
        Public GivenName As String
        Public ActualSurname As String
        Public ActualGiven As String
        ''' <summary>
        ''' Age is text, so comparing or sorting ages as strings goes by character and not by value.
        ''' For example, "9" compares greater than "10" because '9' follows '1'. Convert to a number
        ''' before comparing, and note that CInt("") throws InvalidCastException.
        ''' </summary>
        Public Age As String
        Public Sex As String
        ''' <summary>
        ''' MaritalStatus is a free String. Other structures in this class use MaritalStatus, M_S,
        ''' MS or MartialStatus for their own status fields, so code that copies between record
        ''' types must map each name by hand.
        ''' </summary>
        Public MaritalStatus As String
        Public OccupationID As Integer
        Public CityID As Integer
        Public Remarks As String
        Public NationalityID As Integer
        Public ReligionID As Integer
        Public Disability As String
        Public BirthPlace As String
        ''' <summary>
        ''' Relationship (text) and RelationID (Integer) are independent fields. A record can carry
        ''' one without the other, and RelationID reads 0 whenever it was not assigned.
        ''' </summary>
        Public Relationship As String
        Public RelationID As Integer
        Public SourceDetail As String
        Public Role As String
        ''' <summary>
        ''' RoleIsRelation defaults to False, so a record built without setting it reads as the
        ''' non-relation case, whatever Role holds.
        ''' </summary>
        Public RoleIsRelation As Boolean
        Public FatherBirthPlace As String
        Public MotherBirthPlace As String
        Public AgeAtDeath As String
        Public CauseOfDeath As String
        Public DeathMonth As Integer
        ''' <summary>
        ''' DeathLocList and DeathLocTypes are untyped ArrayLists, so their items come back as
        ''' Object and need a cast. Nothing here keeps the two lists the same length. Both start as
        ''' Nothing in a new record, so calling Add before assigning a New ArrayList throws
        ''' NullReferenceException.
        ''' </summary>
        Public DeathLocList As ArrayList
        Public DeathLocTypes As ArrayList
        Public BirthMonth As Integer
        ''' <summary>
        ''' ResidenceDate is a Date, which cannot hold a null reference. An unset value equals
        ''' Date.MinValue, which is also what "= Nothing" tests for a Date. "Is Nothing" does not
        ''' compile for this type.
        ''' </summary>
        Public ResidenceDate As Date
        Public ResidenceLocList As ArrayList
        Public ResidenceLocTypes As ArrayList
        Public ResidenceStreet As String
        ''' <summary>
        ''' This second residence group mirrors the first, field for field, with its own lists.
        ''' Assigning ResidenceLocList to ResidenceLocList2 makes both names point at one list
        ''' rather than making a duplicate.
        ''' </summary>
        Public ResidenceDate2 As Date
        Public ResidenceLocList2 As ArrayList
        Public ResidenceLocTypes2 As ArrayList
        Public ResidenceStreet2 As String
        Public ImmigrationYear As String
        Public Naturalization As String
        Public BirthYear As String
        Public BirthDay As String
        ''' <summary>
        ''' Occupation (text) and OccupationID (Integer) are stored separately, and the record does
        ''' not derive either from the other.
        ''' </summary>
        Public Occupation As String
        Public RealEstate As String
        Public PersonalEstate As String
        Public MarriedYears As String
        Public ChildrenBorn As String
        Public ChildrenLiving As String
        Public MarriageAge As String
        ''' <summary>
        ''' Own is a plain Boolean, so False means both "recorded as not owning" and "never set".
        ''' The type has no third state for unknown.
        ''' </summary>
        Public Own As Boolean
    End Structure

    ''' <summary>
    ''' A smaller record that reuses many field names from CommonCensusDetails and adds Description,
    ''' YearInSchool, PlaceNameID and ParishID. The compiler treats the two structures as unrelated,
    ''' so data moves between them only field by field.
    ''' </summary>
    Public Structure CommonSubstDetails
        Public ID As Integer
        Public PersonID As Integer
        Public DocumentID As Integer
        Public DocumentTypeID As Integer
        Public Page As String
        Public Day As String
        Public Month As Integer
        Public Year As String
        Public StreetID As Integer
        Public DwellingNo As String
        Public SurnameID As Integer
        Public GivenID As Integer
        Public ActualSurname As String
        Public ActualGiven As String
        Public Age As String
        Public Sex As String
        Public OccupationID As Integer
        Public CityID As Integer
        Public Remarks As String
        Public SourceDetail As String
        Public Role As String
        Public RoleIsRelation As Boolean
        Public ResidenceDate As Date
        Public ResidenceLocList As ArrayList
        Public ResidenceLocTypes As ArrayList
        Public ResidenceStreet As String
        Public BirthYear As String
        Public Description As String
        Public YearInSchool As String
        Public PlaceNameID As Integer
        Public ParishID As Integer
        ''' <summary>
        ''' StateID is UInt32 here, but Integer in the other structures of this class. Copying
        ''' between them needs an explicit conversion: converting a negative Integer to UInt32
        ''' throws OverflowException, and so does converting a UInt32 above Integer.MaxValue back to
        ''' Integer.
        ''' </summary>
        Public StateID As UInt32
    End Structure


    ''' <summary>
    ''' Record for non-census documents. It holds separate groups of location keys for the subject,
    ''' the father and the mother, plus many free-text fields. Its month field is MonthID, not
    ''' Month, and it has both a LineNo and a Line string, so code must read the same one it writes.
    ''' </summary>
    Public Structure CommonDocumentsDetails
        Public ID As Integer
        Public PersonID As Integer
        Public DocumentID As Integer
        Public DocumentTypeID As Integer
        Public Page As String
        Public LineNo As String
        Public Day As String
        Public MonthID As Integer
        Public Year As String
        Public BirthYear As String
        Public Sex As String
        Public Age As String
        Public Desc As String
        Public Remarks As String
        Public SurnameID As Integer
        Public GivenID As Integer
        Public PlaceNameID As Integer
        Public StreetID As Integer
        Public TownshipID As Integer
        Public CityID As Integer
        Public ParishID As Integer
        Public CountyID As Integer
        Public StateID As Integer
        Public CountryID As Integer
        Public OccupationID As Integer
        Public RoleID As Integer

        ''' <summary>
        ''' Parents_FatherID and Parents_MotherID are Integer keys. A value of 0 is what an
        ''' unassigned record holds, so 0 cannot be told apart from "no parent recorded" without
        ''' other information.
        ''' </summary>
        Public Parents_FatherID As Integer
        Public Parents_MotherID As Integer

        ''' <summary>
        ''' The parent birthplaces, and the mother's age and colour, are free text held next to the
        ''' Integer keys below. The record does not check that they agree with those keys.
        ''' </summary>
        Public FBirthPlace As String
        Public MBirthPlace As String
        Public MAge As String
        Public MColor As String

        ''' <summary>
        ''' There is one occupation key for each parent, separate from the subject's OccupationID
        ''' above. Each reads 0 until assigned.
        ''' </summary>
        Public Occupation_FatherID As Integer
        Public Occupation_MotherID As Integer

        ''' <summary>
        ''' The father's location keys run Street, Township, Parish, City, County, State, Country.
        ''' The mother's group below puts City before Parish and adds MotherStreetNo, and the father
        ''' has no street-number field, so the two groups cannot be copied one-to-one by position.
        ''' </summary>
        Public Street_FatherID As Integer
        Public Township_FatherID As Integer
        Public Parish_FatherID As Integer
        Public City_FatherID As Integer
        Public County_FatherID As Integer
        Public State_FatherID As Integer
        Public Country_FatherID As Integer
        ''' <summary>
        ''' MotherStreetNo is text, like the subject's StreetNo further down, so house numbers with
        ''' letters or ranges can be stored as written.
        ''' </summary>
        Public MotherStreetNo As String
        Public Street_MotherID As Integer
        Public Township_MotherID As Integer
        Public City_MotherID As Integer
        Public Parish_MotherID As Integer
        Public County_MotherID As Integer
        Public State_MotherID As Integer
        Public Country_MotherID As Integer
        Public PlaceID As Integer
        ''' <summary>
        ''' Primary is False by default, so a record counts as non-primary unless code sets it
        ''' explicitly.
        ''' </summary>
        Public Primary As Boolean
        ''' <summary>
        ''' Dead, Noborn, Physadd and Stillborn are strings rather than Booleans. Any test of
        ''' whether one is set depends on the exact text stored, and Nothing and "" are both
        ''' possible "empty" values.
        ''' </summary>
        Public Dead As String
        Public Noborn As String
        Public Physadd As String
        Public Stillborn As String
        Public StreetNo As String
        Public Time As String
        ''' <summary>
        ''' These Integer keys all default to 0 in a fresh record. City_2ID, City_3ID and
        ''' Country_2ID give extra slots beside CityID and CountryID above, and nothing here orders
        ''' or links them.
        ''' </summary>
        Public BillPayerID As Integer
        Public BurialID As Integer
        Public City_2ID As Integer
        Public City_3ID As Integer
        Public Country_2ID As Integer
        Public CourtID As Integer
        Public Month_DiedID As Integer
        Public KinID As Integer
        Public SpouseID As Integer
        Public AKA As String
        Public Baggage As String
        Public benefit As String
        Public Billadd As String
        ''' <summary>
        ''' Birthdate, BurialDate, Deathdate and the other date-like fields are stored as text, not
        ''' Date, so partial or unusual forms can be kept as written. Sorting them as strings
        ''' follows character order, not calendar order.
        ''' </summary>
        Public Birthdate As String
        Public BirthPlace As String
        Public BurialAddress As String
        Public BurialDate As String
        Public Cabin As String
        ''' <summary>
        ''' Cause, Certificate, Cost and the other fields that follow are all free text.
        ''' Numeric-looking values such as Cost or Weight must be parsed before any arithmetic, and
        ''' parsing fails on blank or non-numeric entries.
        ''' </summary>
        Public Cause As String
        Public Certificate As String
        Public complex As String
        Public Complexion As String
        Public Contributory As String
        Public Cost As String
        Public crippled As String
        Public dday As String
        Public Deathdate As String
        Public DeathPlace As String
        Public Description As String
        Public Died As String
        Public Duration As String
        Public dyear As String
        Public Funeral As String
        Public Injury As String
        Public issued As String
        Public Joining As String

        Public Language As String
        Public Left As String
        Public Line As String
        Public M As String
        Public Marital As String
        Public MarriageNo As String
        Public Nationality As String
        Public Otherdate As String
        Public Passage As String
        Public Petition As String
        Public Residence As String
        Public SSN As String
        Public Uaddress As String
        Public Weight As String

    End Structure

    ''' <summary>
    ''' Record for a person or business entry on a directory, voter or valuation list. It keeps text
    ''' names (Surname, GivenName, Company, BusinessName) alongside Integer keys. The commented
    ''' field groups below are typed String apart from a few keys, so their values keep whatever
    ''' text was entered.
    ''' </summary>
    Public Structure CensusSubstDetails
        Public ID As Integer
        Public PersonID As Integer
        Public DocumentID As Integer
        Public DocumentTypeID As Integer
        Public Page As String
        Public BusinessName As String
        Public Day As String
        Public Month As Integer
        Public Year As String
        Public Industry As String
        Public Remarks As String
        Public SurnameID As Integer
        Public GivenID As Integer
        Public Surname As String
        Public GivenName As String
        Public Company As String
        ''' <summary>
        ''' Each location key defaults to 0. Several can be set on one record, and nothing here
        ''' makes them agree with one another.
        ''' </summary>
        Public CityID As Integer
        Public StateID As Integer
        Public StreetID As Integer
        Public ParishID As Integer
        Public CountryID As Integer
        Public CountyID As Integer
        Public DistrictID As Integer
        Public RoleID As Integer
        Public OccupationID As Integer

        'Column fields for DBUK
        Public LandDesc As String       'C2. Description of lands and tenure (free, leasehold, tithe)
        Public Section As String        '(l) Section
        Public TownshipNo As String     '(v) Township in Concession number
        Public Range As String          '(l) Range or Properties
        Public Acres As String          'Acres/Roods
        Public Employed As String       'F1.
        Public OwnsHome As String       'F2.
        Public RentsHome As String      'F2.
        Public Boards As String         'F3. Boards, lodges or is house servant
        ''' <summary>
        ''' WardNo and PhoneNumber are free text, so leading zeros or separators are kept exactly as
        ''' entered.
        ''' </summary>
        Public WardNo As String
        Public PostalCode As String     '(i) Initial postal delivery PO box number
        Public PlaceNameID As Integer   '(j) Section or district of Main/Sub post of, delivery office
        Public PhoneNumber As String
        Public BirthYear As String      '(p) Year of birth
        Public Sex As String            '(r) Sex (M or F)
        Public Age As String            '(s) Age
        Public OnBallotNo As String
        Public PollTax As String        '(w) Poll or head tax paid at time of enumeration
        Public Qualification As String  'Qualification to vote
        Public LineNo As String         'Lower right corner line number (for stitching)
        Public Desc As String           'For attaching whatever text seemed general enough

        'Column fields for DBUS
        Public LotNo As String                               'Lot No. of Tenement  
        Public BlockNo As String                             'Block No.
        Public LotSize As String                             'Size of Lot
        Public RangeNo As String                             'Range
        Public SectionNo As String                           'Section No.
        Public PropRealCash As String                        'Value of Property - Cash - Real
        Public PropPersCash As String                        'Value of Property - Cash - Personal
        Public PropReal As String                            'Tax on Electorate (payable only) - Real Property
        Public PropPers As String                            'Tax on Electorate (payable only) - Personal Property
        Public TaxGen As String                              'Tax Rate (payable only) among members of - "General" House of Assembly
        Public TaxHigh As String                             'Tax Rate (payable only) among members of - "Higher" House of Assembly
        Public TaxElec As String                             'Tax Rate (payable only) among members of - "Electoral" Boards
        Public TaxOther1 As String                           'Tax Rate (payable only) among members of - Local Board 1
        Public TaxOther2 As String                           'Tax Rate (payable only) among members of - Local Board 2
        Public TaxOther3 As String                           'Tax Rate (payable only) among members of - Local Board 3
        Public TaxTotal As String                            'Total
        ''' <summary>
        ''' TownlandID is one of the few Integer fields in this String block. It reads 0 until set,
        ''' while its String neighbours read Nothing.
        ''' </summary>
        Public TownlandID As Integer                         'Civil Parish or Townland, Etc.
        Public MapNo As String                               'Number on Ordnance Survey Map
        Public MapRef As String                              'Reference to: a, Particular in Field Book; b, Valuation Office Revision; c, Ordnance Survey Memoirs
        Public ImmedLessorsID As Integer                     'Immediate Lessor's Name
        ''' <summary>
        ''' ContA, ContR and ContP are three separate strings under one shared caption. Any total
        ''' across them has to be parsed and summed by the code that uses them.
        ''' </summary>
        Public ContA As String                               'Tenancy and Annual Rent
        Public ContR As String                               'Tenancy and Annual Rent
        Public ContP As String                               'Tenancy and Annual Rent
        ''' <summary>
        ''' Land, Build, Rail and Total each come as a J, S and D triple. The tithe per-acre pair
        ''' has only S and D, while the tithe annual group has all three, so loops over the suffixes
        ''' must allow for the missing TitheAcreJ.
        ''' </summary>
        Public LandJ As String                               'Annual Valuation (Household) Land - Judicial
        Public LandS As String                               'Annual Valuation (Household) Land - Sworn
        Public LandD As String                               'Annual Valuation (Household) Land - Domain
        Public BuildJ As String                              'Annual Valuation (Household) Buildings, Etc. - Judicial
        Public BuildS As String                              'Annual Valuation (Household) Buildings, Etc. - Sworn
        Public BuildD As String                              'Annual Valuation (Household) Buildings, Etc. - Domain
        Public RailJ As String                               'Annual Valuation (Household) Railway - Judicial
        Public RailS As String                               'Annual Valuation (Household) Railway - Sworn
        Public RailD As String                               'Annual Valuation (Household) Railway - Domain
        Public TotalJ As String                              'Total - Judicial
        Public TotalS As String                              'Total - Sworn
        Public TotalD As String                              'Total - Domain
        Public TitheAcreS As String                          'Tithe Rent-Charge - Per Acre - Sworn
        Public TitheAcreD As String                          'Tithe Rent-Charge - Per Acre - Domain
        Public TitheAnnJ As String                           'Tithe Rent-Charge - Annual - Judicial
        Public TitheAnnS As String                           'Tithe Rent-Charge - Annual - Sworn
        Public TitheAnnD As String                           'Tithe Rent-Charge - Annual - Domain
        ''' <summary>
        ''' Extra1 to Extra5 are untyped overflow text slots. Nothing in the record says what each
        ''' one holds, so their meaning depends entirely on the code that fills them.
        ''' </summary>
        Public Extra1 As String
        Public Extra2 As String
        Public Extra3 As String
        Public Extra4 As String
        Public Extra5 As String
        ''' <summary>
        ''' UpdateDate reads Date.MinValue and UpdatedBy reads Nothing until assigned, so a record
        ''' never stamped can be spotted by those defaults.
        ''' </summary>
        Public UpdateDate As Date
        Public UpdatedBy As String

    End Structure

    ''' <summary>
    ''' Record for one line of a Canadian-style census entry, covering household counts,
    ''' agriculture, literacy, employment and health columns. Counts are kept as strings, while the
    ''' tick-box style answers are Booleans.
    ''' </summary>
    Public Structure CANCensusDetails
        Public ID As Integer
        Public PersonID As Integer
        Public DocumentID As Integer
        Public DocumentTypeID As Integer
        Public Page As String
        Public Day As String
        Public MonthID As Integer
        Public Year As String
        Public LineNo As String
        Public SurnameID As Integer
        Public GivenID As Integer
        Public Surname As String
        Public GivenName As String
        Public OccupationID As Integer
        Public DwellingNo As String
        ''' <summary>
        ''' The age-band and boat-size counts are strings, so an empty cell stays empty instead of
        ''' becoming 0. Totals need each value parsed, and a blank value must be skipped or treated
        ''' as zero before adding. For example, "2" + "3" on strings gives "23", not 5.
        ''' </summary>
        Public MalesUnder14 As String
        Public Males14_60 As String
        Public Males_Over60 As String
        Public FemalesUnder14 As String
        Public Females14_60 As String
        Public Females_Over60 As String
        Public Servants As String
        Public FishBoatsUnder15 As String
        Public FishBoats15_30 As String
        Public FishBoatsOver30 As String
        Public AcresUnderPoss As String
        Public AcresUnderCult As String
        Public Potato As String
        Public Hay As String
        Public Horses As String
        Public Cattle As String
        Public Hogs As String
        Public Sheep As String
        Public Cows As String
        Public Pigs As String
        Public ValueCattle As String
        ''' <summary>
        ''' ReligionProtestant and ReligionRC are text columns, separate from the Integer ReligionID
        ''' below, and nothing here keeps them in step.
        ''' </summary>
        Public ReligionProtestant As String
        Public ReligionRC As String
        Public Remarks As String
        Public ReligionID As Integer
        Public BirthPlace As String
        Public Residence As String
        Public Age As String
        Public Sex As String
        Public M_S As String
        Public Colored As String
        Public Indians As String
        Public ResMember As String
        Public ResNotMember As String
        Public MemberAbsent As String
        ''' <summary>
        ''' Deaf and Blind are strings here, while DeafChk and BlindChk further down are Booleans.
        ''' Both forms can be set on one record, so code must choose which one it reads.
        ''' </summary>
        Public Deaf As String
        Public Blind As String
        Public Lunatics As String
        Public School As String
        ''' <summary>
        ''' Birth1851 and BornIn1860 are strings, separate from the Integer BirthMonth and BirthID
        ''' fields. Each is stored and read on its own.
        ''' </summary>
        Public Birth1851 As String
        Public BirthMonth As Integer
        Public AgeAtDeath As String
        Public CauseOfDeath As String
        Public KindOfResidence As String
        Public Stories As String
        Public Families As String
        Public Vacant As String
        Public Building As String
        Public Shops As String
        Public PublicBuilding As String
        Public PlacesWorship As String
        Public Mills As String
        Public Employees As String
        ''' <summary>
        ''' MarriedInYear is a Boolean, while Married12MonthID below is an Integer key. They are
        ''' independent, so one can be set while the other keeps its default.
        ''' </summary>
        Public MarriedInYear As Boolean
        ''' <summary>
        ''' CannotRead is text, separate from the Boolean UnableRead, UnableWrite, Read and Write
        ''' fields and the Read_Write string. None of these values is worked out from another.
        ''' </summary>
        Public CannotRead As String
        Public BornIn1860 As String
        Public CarriagePleasure As String
        Public CarriagePleasureValue As String
        Public CarriageHire As String
        Public CarriageHireValue As String
        Public QuantityLand As String
        Public BusinessName As String
        Public Capital As String
        Public RawQty As String
        Public RawKinds As String
        Public RawValue As String
        Public RawMotive As String
        Public EmpM As String
        Public EmpF As String
        Public CostMale As String
        Public CostFemale As String
        Public AnnProductQty As String
        Public AnnProductKinds As String
        Public AnnProductValue As String
        Public Vessels As String
        Public Shanties As String
        Public Constraction As String
        Public Uninhabited As String
        Public Inhabited As String
        Public BirthID As Integer
        Public OriginID As Integer
        Public MaritalStatus As String
        ''' <summary>
        ''' UnableRead/UnableWrite and Read/Write are four separate Booleans. Nothing here stops
        ''' Read and UnableRead from both being True, and all four default to False.
        ''' </summary>
        Public UnableRead As Boolean
        Public UnableWrite As Boolean
        Public DeafChk As Boolean
        Public BlindChk As Boolean
        Public Unsound As Boolean
        Public Relation As String
        Public RelationID As Integer
        Public French As Boolean
        Public FatherBirthPlace As String
        Public MotherBirthPlace As String
        ''' <summary>
        ''' Employer, WageChk, Unemployed, OwnMeans, EmployeeChk and OwnAcc are separate Booleans,
        ''' so more than one can be True at the same time, and an unset record has all of them
        ''' False.
        ''' </summary>
        Public Employer As Boolean
        Public WageChk As Boolean
        Public Unemployed As Boolean
        Public Read As Boolean
        Public Write As Boolean
        ''' <summary>
        ''' YearImmi and YearNat are text. A numeric check such as "years since immigration" must
        ''' parse them first and cope with blanks.
        ''' </summary>
        Public YearImmi As String
        Public YearNat As String
        Public Origin As String
        Public NationalityID As Integer
        Public OwnMeans As Boolean
        Public EmployeeChk As Boolean
        Public OwnAcc As Boolean
        Public WorkingAtTrade As String
        Public MonthsFactory As String
        Public MonthsHome As String
        Public MonthsOther As String
        Public Earnigs As String
        Public Extra As String
        Public MosAtSchool As String
        Public English As Boolean
        Public MotherTongue As String
        Public Infirmities As String
        Public PostAddress As String
        ''' <summary>
        ''' Section, Township, Range and Meridian are separate strings, stored as written. The
        ''' record does not combine them into one land description.
        ''' </summary>
        Public Section As String
        Public Township As String
        Public Range As String
        Public Meridian As String
        Public Nationality As String
        Public Micinac As Boolean
        Public Industry As String
        Public OtherWork As String
        ''' <summary>
        ''' StreetID is an Integer key, while HouseNo is text, so house numbers such as ranges or
        ''' letter suffixes can be stored.
        ''' </summary>
        Public StreetID As Integer
        Public HouseNo As String
        Public O_R As String
        Public Amount As String
        Public Rooms As String
        ''' <summary>
        ''' Radio and the tuberculosis flags below are plain Booleans, so False means both "answered
        ''' no" and "not recorded".
        ''' </summary>
        Public Radio As Boolean
        Public Read_Write As String
        Public MonthsSchool As String
        Public ClassWorker As String
        Public TotalEarnings As String
        Public Kind As String
        Public Residence1935 As String
        Public Race As String
        Public YearsResident As String
        Public YearsSchool As String
        Public AgeSchool As String
        Public SchoolChk As Boolean
        Public TB5Years As Boolean
        Public TBNow As Boolean
        Public ChestXray As Boolean
        Public Occupation1935ID As Integer
        Public WeeksUnemployed As String
        Public Wage As String
        Public Per As String
        Public DeathMonthID As Integer
        Public Married12MonthID As Integer
        Public MilSvc As String
        Public WhereEmployed As String
        ''' <summary>
        ''' UpdateDate is declared DateTime, which in Visual Basic is the same type as Date used in
        ''' the other structures, so the values can be assigned across without conversion.
        ''' </summary>
        Public UpdateDate As DateTime
        Public UpdatedBy As String
    End Structure


    ''' <summary>
    ''' Record for a schedule-style entry (agriculture, real estate, institutions, forestry,
    ''' shipping, fisheries, minerals, establishments). Almost every value is a String column, with
    ''' a few Integer keys. RefPage and RefLineNo sit beside Page and LineNo, so one record can hold
    ''' two page-and-line pairs.
    ''' </summary>
    Public Structure CANCensusDetails_A
        Public ID As Integer
        Public PersonID As Integer
        Public DocumentID As Integer
        Public DocumentTypeID As Integer
        Public BusinessID As Integer
        Public Company As String
        Public Page As String
        Public LineNo As String
        Public RefPage As String
        Public RefLineNo As String
        Public Remarks As String
        Public SurnameID As Integer
        Public GivenID As Integer
        Public Surname As String
        Public GivenName As String
        Public Day As String
        Public MonthID As Integer
        Public Year As String
        ''' <summary>
        ''' Value1 to Value5 are generic text slots. Nothing in the structure ties each one to a
        ''' particular column, so their meaning depends on the code that fills them.
        ''' </summary>
        Public Value1 As String
        Public Value2 As String
        Public Value3 As String
        Public Value4 As String
        Public Value5 As String
        Public Concession As String
        Public Lot As String
        Public AcresTotal As String
        Public AcresUnderCult As String
        Public AcresUnderCrops As String
        Public AcresUnderPasture As String
        Public AcresOrchards As String
        Public AcresWood As String
        Public AcresOccupied As String
        Public AcresImproved As String
        Public AcresSalt As String
        Public CashFarm As String
        Public CashFarmImp As String
        ''' <summary>
        ''' Crops mostly come as an Acres string and a Bush string. A few crops have only a bushel
        ''' or pound field, so any code that loops over crop pairs must allow for the missing half.
        ''' </summary>
        Public FallWheatAcres As String
        Public FallWheatBush As String
        Public SpringWheatAcres As String
        Public SpringWheatBush As String
        Public BarleyAcres As String
        Public BarleyBush As String
        Public RyeAcres As String
        Public ReyBush As String
        Public PeasAcres As String
        Public PeasBush As String
        Public OatsAcres As String
        Public OatsBush As String
        Public Corn As String
        Public BuckWheatAcres As String
        Public BuckWheatBush As String
        Public IndianCornAcres As String
        Public IndianCornBush As String
        Public PotatoesAcres As String
        Public PotatoesBush As String
        Public TurnipsAcres As String
        Public TurnipsBush As String
        Public MangelAcres As String
        Public MangelBush As String
        Public CarrotsBush As String
        Public BeansBush As String
        Public HopsLbs As String
        Public HayTons As String
        Public HayAcres As String
        Public CloverSeedBush As String
        Public FlaxLbs As String
        Public FlaxHemp As String
        Public Tobacco As String
        Public Grapes As String
        Public Apples As String
        Public Pears As String
        Public WoolLbs As String
        Public MapleSugarLbs As String
        Public CiderGal As String
        Public FulledClothYards As String
        Public LinenYards As String
        Public FlannelYards As String
        ''' <summary>
        ''' Livestock counts are text like the other columns. The separate Killed fields below are
        ''' also strings and are not subtracted from, or checked against, these counts.
        ''' </summary>
        Public Bulls As String
        Public Steers As String
        Public Cows As String
        Public Horses As String
        Public Colts As String
        Public Oxen As String
        Public Cattle As String
        Public Sheep As String
        Public Pigs As String
        Public Hives As String
        Public Swine As String
        Public SwineKilled As String
        Public SheepKilled As String
        Public CattleKilled As String
        Public ButterLbs As String
        Public CheeseLbs As String
        Public Honey As String
        Public BeaversSkin As String
        Public MuskRats As String
        Public Minks As String
        Public Otters As String
        Public Seals As String
        Public Martins As String
        Public Foxes As String
        Public Bears As String
        Public Moose As String
        Public Other As String
        Public BeefBar As String
        Public PorkBar As String
        Public FishDried As String
        Public FishSalted As String
        Public FishFresh As String
        Public Carriage As String
        Public CopperOreTons As String
        Public IronOreTons As String
        Public ProduceOrchads As String
        Public Owner As String
        Public Buildings As String
        Public Families As String
        Public Rooms As String
        Public Inmates As String
        ''' <summary>
        ''' The RealEstate group and the RealEstateOth group list the same seven columns in the same
        ''' order. This lets code that handles one group be reused for the other by swapping the
        ''' field prefix.
        ''' </summary>
        Public RealEstateTotalAcres As String
        Public RealEstateTown As String
        Public RealEstateHouses As String
        Public RealEstateWarehouses As String
        Public RealEstateBarns As String
        Public RealEstateSilos As String
        Public RealEstateMan As String
        Public RealEstateOthTotalAcres As String
        Public RealEstateOthTown As String
        Public RealEstateOthHouses As String
        Public RealEstateOthWarehouses As String
        Public RealEstateOthBarns As String
        Public RealEstateOthSilos As String
        Public RealEstateOthMan As String
        Public VehiclesCarriages As String
        Public VehiclesCars As String
        Public VehiclesPleasureBoats As String
        Public VehiclesPloughs As String
        Public VehiclesRaspers As String
        Public VehiclesHorseRakes As String
        Public VehiclesTrashMach As String
        Public VehiclesFanMills As String
        Public HousesConstruction As String
        Public HousesVacant As String
        Public HousesInhabited As String
        Public PlaceOfHabitation As String
        ''' <summary>
        ''' ChurchReligionID and SunSchoolReligionID are Integer keys that default to 0, while the
        ''' counts beside them are text.
        ''' </summary>
        Public ChurchReligionID As Integer
        Public ChurchCom As String
        Public ChurchSeats As String
        Public SunSchoolReligionID As Integer
        Public SunSchoolOffices As String
        Public SunSchoolScholars As String
        Public PubSchoolRooms As String
        Public PubSchoolTeachers As String
        Public PubSchoolScholars As String
        ''' <summary>
        ''' The public-school date is split into a Day string, a MonthID Integer and a Year string.
        ''' Rebuilding a date needs all three, and a missing month shows as 0 rather than Nothing.
        ''' </summary>
        Public PubSchoolDay As String
        Public PubSchoolMonthID As Integer
        Public PubSchoolYear As String
        Public Reason As String
        Public PineWhite As String
        Public PineRed As String
        Public Oak As String
        Public Tamarac As String
        Public Birch As String
        Public Elm As String
        Public WalnutBlack As String
        Public WalnutOther As String
        Public Hickory As String
        Public PineLogs As String
        Public SpruceLogs As String
        Public Spars As String
        Public Staves As String
        Public LathWood As String
        Public TanBark As String
        Public Finewood As String
        Public SteamShares As String
        Public SteamOwn As String
        Public SailShares As String
        Public SailOwn As String
        Public BargeShares As String
        Public BargeOwn As String
        Public FishVesselAmt As String
        Public FishVesselMen As String
        Public FishBoatsAmt As String
        Public FishBoatsMen As String
        Public Shoremen As String
        Public Nets As String
        Public Weir As String
        Public Cod As String
        Public Haddock As String
        Public Sounds As String
        Public Herrings As String
        Public GasPareaux As String
        Public Mackerel As String
        Public Sardines As String
        Public Halibut As String
        Public Salmon As String
        Public Shad As String
        Public Eels As String
        Public WhiteFish As String
        Public Trout As String
        Public OtherFish As String
        Public Roes As String
        Public Oysters As String
        Public CodLiverOil As String
        Public OtherFishOil As String
        Public Gold As String
        Public Silver As String
        Public Perites As String
        Public ManganeseOre As String
        Public LeadOre As String
        Public Coal As String
        Public Peat As String
        Public Plumbago As String
        Public Gypsum As String
        Public Phosphate As String
        Public Mica As String
        Public CrudePetroleum As String
        Public Salt As String
        Public GrainedMarble As String
        Public BuildingStore As String
        Public RoofingSlate As String
        ''' <summary>
        ''' KindEstab is an Integer among String neighbours, so an unset establishment kind reads 0,
        ''' not Nothing.
        ''' </summary>
        Public KindEstab As Integer
        Public FixedCapital As String
        Public FloatCapital As String
        Public MonthOperation As String
        Public MaleOver16 As String
        Public FemaleOver16 As String
        Public BoysUnder16 As String
        Public GirlsUnder16 As String
        Public YearlyWages As String
        Public MovingPowerKind As String
        Public MovingPowerForce As String
        Public RawKind As String
        Public RawQty As String
        Public ProductsKind As String
        Public ProductsQty As String
        Public OtherTimber As String
        ''' <summary>
        ''' UpdateDate and UpdatedBy follow the same pattern as in the other structures: they hold
        ''' Date.MinValue and Nothing until assigned.
        ''' </summary>
        Public UpdateDate As DateTime
        Public UpdatedBy As String
    End Structure

    ''' <summary>
    ''' A single wide record that gathers, under commented headings, fields from many census and
    ''' schedule layouts. Only the fields relevant to a given entry would be filled, and every other
    ''' field keeps its type's default. Many fields here match fields in the other structures under
    ''' different names, so moving data in or out means mapping each field explicitly.
    ''' </summary>
    Public Structure ALLCensusDetails

        Public ID As Integer
        'Common Fields
        Public PersonID As Integer
        Public DocumentID As Integer
        Public DocumentTypeID As Integer
        Public Page As String
        Public Line As String
        Public Day As String
        Public Month As Integer
        Public Year As String

        'Enumeration Fields
        Public StreetID As Integer
        Public DwellingNo As String
        Public FamilyNo As String
        'Person Fields
        Public SurnameID As Integer
        Public GivenID As Integer
        Public Surname As String
        Public GivenName As String
        Public Age As String
        ''' <summary>
        ''' MartialStatus is the status field in this record. Code copying from
        ''' CommonCensusDetails.MaritalStatus must assign it under this name.
        ''' </summary>
        Public MartialStatus As String
        Public OccupationID As Integer
        Public CityID As Integer
        Public Remarks As String
        ''' <summary>
        ''' Nationality is an Integer here, whereas CANCensusDetails has a String Nationality and an
        ''' Integer NationalityID. Copying the String into this field needs a conversion, and
        ''' non-numeric text then throws InvalidCastException.
        ''' </summary>
        Public Nationality As Integer
        Public ReligionID As Integer
        Public Disability As String
        Public BirthPlace As String
        Public Relationship As String
        Public RelationID As Integer
        Public EmplType As String
        Public UpdateDate As DateTime
        Public UpdatedBy As String

        'Farm Fields
        Public DwellingHouse As String
        ''' <summary>
        ''' These household counts use underscore names (Males_Under14 and so on) for the same bands
        ''' that CANCensusDetails names MalesUnder14 and so on. All are text, so an empty cell stays
        ''' distinct from "0".
        ''' </summary>
        Public Males_Under14 As String
        Public Males_14to60 As String
        Public Males_Over60 As String
        Public Females_Under14 As String
        Public Females_14to60 As String
        Public Females_Over60 As String
        Public Servants As String
        Public FishingBoats_Under15 As String
        Public FishingBoats_15to30 As String
        Public Acres_Over30 As String
        Public Acres_UnderPossession As String
        Public Acres_UnderCultivation As String
        Public Acres_UnderBushels As String
        Public Acres_UnderTons As String
        Public Horses As String
        Public MeatCattle As String
        Public Hogs As String
        Public Sheep As String
        Public Protestant As String
        Public RC As String
        Public Sex As String
        Public MS As String
        ''' <summary>
        ''' BirthMonth is an Integer, unlike the String date parts in this record, so an unset birth
        ''' month reads 0.
        ''' </summary>
        Public BirthMonth As Integer
        Public AgeAtDeath_1851 As String
        Public CauseOfDeath As String

        'Headrights Land Fields
        Public Range As String
        Public Lot As String
        Public Acres_Total As String
        Public Acres_UnderTotal As String
        Public Acres_UnderCrops As String
        Public Acres_UnderPasture As String
        Public Acres_UnderOrchards As String
        Public Acres_Wood As String
        Public Acres_CashValueFarm As String
        Public Acres_CashValueFarmImplements As String
        ''' <summary>
        ''' The crop fields come in _Acres and _Bushles pairs, with a few single fields after them.
        ''' As elsewhere, totals require parsing each string.
        ''' </summary>
        Public Fall_Acres As String
        Public Fall_Bushles As String
        Public Spring_Acres As String
        Public Spring_Bushles As String
        Public Barley_Acres As String
        Public Barley_Bushles As String
        Public Rye_Acres As String
        Public Rye_Bushles As String
        Public Peas_Acres As String
        Public Peas_Bushles As String
        Public Oats_Acres As String
        Public Oats_Bushles As String
        Public Buck_Acres As String
        Public Buck_Bushles As String
        Public IndianCorn_Acres As String
        Public IndianCorn_Bushles As String
        Public Potatoes_Acres As String
        Public Potatoes_Bushles As String
        Public Turnips_Acres As String
        Public Turnips_Bushles As String
        Public Mangel_Acres As String
        Public Mangel_Bushles As String
        Public CarrotsBushels As String
        Public BeansBushels As String
        Public Hops As String
        Public Hay As String
        Public CloverSeed As String
        Public Flax As String
        Public Wool As String
        Public MapleSugar As String
        Public CiderGal As String
        Public FulledCloth As String
        Public LinenYards As String
        Public FlannelYards As String
        Public BullsOxen As String
        Public Steers As String
        Public MilchCows As String
        Public Value As String
        Public Colts As String
        Public Pigs As String
        Public ValueLiveStock As String
        Public Butter As String
        Public Cheese As String
        Public Beef As String
        Public Pork As String
        Public Fish_Dried As String
        Public Fish_Salted As String
        Public Fish_Fresh As String
        ''' <summary>
        ''' The mineral fields pair a quantity string with one or more value strings. The numbered
        ''' Value fields are separate slots, and the record does not link them to particular
        ''' minerals.
        ''' </summary>
        Public Minerals_Kept As String
        Public Minerals_Value1 As String
        Public Mineral_Cooper As String
        Public Mineral_Value As String
        Public Mineral_Iron As String
        Public Minerals_Value2 As String
        Public Minerals_Value3 As String
        Public ProduceOrchards As String

        'Cattle Licenses Fields
        Public Concesion As String
        Public LotOfPart As String
        Public AgeAtDeath_1860 As String

        'Payment For Slave Losses Fields
        Public PrePage As String
        Public PreLine As String

        ''' <summary>
        ''' The Occupied_, Field_, Plant_ and Stock_ groups cover much the same columns as
        ''' CANCensusDetails_A under different names. Copying between the two records must map each
        ''' field by name rather than by position.
        ''' </summary>
        Public Occupied_Range As String
        Public Occupied_Lot As String
        Public Occupied_Owner As String
        Public Occupied_Acres As String
        Public Occupied_AcresImproved As String
        Public Occupied_AcresPasture As String
        Public Occupied_AcresSalt As String
        Public Occupied_AcresGardens As String
        Public Field_Acres As String
        Public Field_Spring As String
        Public Field_Fall As String
        Public Field_Barley As String
        Public Field_Oats As String
        Public Field_Rye As String
        Public Field_Peas As String
        Public Field_Beans As String
        Public Field_Buck As String
        Public Field_Corn As String
        Public Field_PotatoesAcres As String
        Public Field_PotatoesBushles As String
        Public Field_Turnips As String
        Public Field_Mangel As String
        Public Field_Carrots As String
        Public Field_Acres2 As String
        Public Field_Tons As String
        Public Field_Grass As String
        Public Field_Flax As String
        Public Field_OtherFlax As String
        Public Plant_Hops As String
        Public Plant_Tobacco As String
        Public Plant_Grapes As String
        Public Plant_Apples As String
        Public Plant_Pears As String
        Public Plant_Maple As String
        Public Stock_HorsesOver3 As String
        Public Stock_Colts As String
        Public Stock_Working As String
        Public Stock_Milch As String
        Public Stock_Cattle As String
        Public Stock_Sheep As String
        Public Stock_Swine As String
        Public Stock_Hives As String
        Public Stock_CattleKilled As String
        Public Stock_SheepKilled As String
        Public Stock_SwineKilled As String
        Public Stock_Butter As String
        Public Stock_Cheese As String
        Public Stock_Honey As String
        Public Stock_Wool As String
        Public Stock_Cloth As String
        Public Stock_Linen As String
        Public Stock_Skins As String
        Public Stock_Musk As String
        Public Stock_Minsk As String
        Public Stock_Otters As String
        Public Stock_Seals As String
        Public Stock_Foxes As String
        Public Stock_Bears As String
        Public Stock_Moose As String
        Public Stock_Furs As String
        Public Stock_Martins As String

        ''' <summary>
        ''' RS_ real-estate strings: a shorter set than the REOwned_ and REOtherwise_ groups further
        ''' down, which add Stores, Silos and Manufacturing columns.
        ''' </summary>
        Public RS_Total As String
        Public RS_Town As String
        Public RS_Dwelling As String
        Public RS_Warehouse As String
        Public RS_Barns As String

        ''' <summary>
        ''' INS_ID is an Integer key, while Houses_InstitutionID below is a String. These are two
        ''' separate fields of different types, and neither is filled from the other.
        ''' </summary>
        Public INS_ID As Integer
        Public INS_Buildings As String
        Public INS_Inmates As String

        Public VH_Carriage As String
        Public VH_Cars As String
        Public VH_Pleasure As String
        Public VH_Cultivators As String
        Public VH_Raspers As String
        Public VH_Horse As String
        Public VH_Trashing As String
        Public VH_Fanning As String

        'FarmerCensusDetails fields
        Public MW As String
        ''' <summary>
        ''' Married, School, Deaf, Blind and Mind are Booleans here. In CANCensusDetails, Deaf and
        ''' Blind are strings, so copying from that record needs an explicit rule for turning text
        ''' into True or False.
        ''' </summary>
        Public Married As Boolean
        Public School As Boolean
        Public Deaf As Boolean
        Public Blind As Boolean
        Public Mind As Boolean

        Public EhtnicOrigin As String   'Ethnic Origin
        Public House As String
        Public Farm As String
        Public FixedCapital As String
        Public FloatingCapital As String

        'Employees fields
        Public Employed_MonthOperation As String
        Public Employed_MaleOver16 As String
        Public Employed_FemaleOver16 As String
        Public Employed_BoysUnder16 As String
        Public Employed_GirlsUnder16 As String
        Public Employed_Payed As String

        Public MovingPower_Kind As String
        Public MovingPower_Force As String
        Public Raw_Kind As String
        Public Raw_Quantities As String
        Public Raw_Value As String
        Public Products_Kind As String
        Public Products_Quantities As String
        Public Products_Value As String

        ''' <summary>
        ''' BornLast12Month, DeathMonth and MarriedMonth are Integers and read 0 when unset, unlike
        ''' the String date parts elsewhere in this record.
        ''' </summary>
        Public BornLast12Month As Integer
        Public DeathMonth As Integer
        Public MarriedMonth As Integer

        Public Vessels As String
        Public Construction As String

        Public Inhabited As String
        Public Uninhabited As String
        Public Families As String

        ''' <summary>
        ''' Parent birthplaces are text, and FrenchCanadian is a Boolean that defaults to False
        ''' whether or not it was recorded.
        ''' </summary>
        Public Father_PlaceBorn As String
        Public Mother_PlaceBorn As String
        Public FrenchCanadian As Boolean


        'Forest Products
        Public Forest_White As String
        Public Forest_Red As String
        Public Forest_Square As String
        Public Forest_Sided As String
        Public Forest_Birch As String
        Public Forest_Elm As String
        Public Forest_Black As String
        Public Forest_Other As String
        Public Forest_Hickory As String
        Public Forest_OtherSquare As String
        Public Forest_Pine As String
        Public Forest_Spruce As String
        Public Forest_Sparce As String
        Public Forest_Staves As String
        Public Forest_Lath As String
        Public Forest_Tanbark As String
        Public Forest_Finewood As String


        ''' <summary>
        ''' The shipping and fishing fields mirror the Steam/Sail/Barge, vessel, boat and fish
        ''' columns of CANCensusDetails_A under a Shipping_ prefix. All are text.
        ''' </summary>
        Public Shipping_SteamShares As String
        Public Shipping_SteamTonnage As String
        Public Shipping_SailingShares As String
        Public Shipping_SailingTonnage As String
        Public Shipping_BargesShares As String
        Public Shipping_BargesTonnage As String
        Public Shipping_VesselsNum As String
        Public Shipping_VesselsMen As String
        Public Shipping_BoatsMen As String
        Public Shipping_BoatsNum As String
        Public Shipping_Shoremen As String
        Public Shipping_Nets As String
        Public Shipping_Weir As String
        Public Shipping_Cod As String
        Public Shipping_Haddock As String
        Public Shipping_Sounds As String
        Public Shipping_Herrings As String
        Public Shipping_Gas As String
        Public Shipping_Mackerel As String
        Public Shipping_Sardines As String
        Public Shipping_Halibut As String
        Public Shipping_Salmon As String
        Public Shipping_Shad As String
        Public Shipping_Eels As String
        Public Shipping_WhiteFish As String
        Public Shipping_Trout As String
        Public Shipping_OtherFishes As String
        Public Shipping_Roes As String
        Public Shipping_Oysters As String
        Public Shipping_CodLiverOil As String
        Public Shipping_FishOil As String
        Public Mineral_Gold As String
        Public Mineral_Silver As String
        Public Mineral_Petries As String
        Public Mineral_Manganese As String
        Public Mineral_Lead As String
        Public Mineral_Coal As String
        Public Mineral_Peat As String
        Public Mineral_Plumbango As String
        Public Mineral_Gypsum As String
        Public Mineral_Phoshpate As String
        Public Mineral_Mica As String
        Public Mineral_Crude As String
        Public Mineral_Salt As String
        Public Mineral_Grained As String
        Public Mineral_Building As String
        Public Mineral_Roofing As String
        Public Habilitation As String
        'INSTITUTION:
        Public Houses_InConstruction As String
        ''' <summary>
        ''' The Houses_ fields are all strings, including Houses_InstitutionID, so this ID may hold
        ''' text that is not numeric.
        ''' </summary>
        Public Houses_Vacant As String
        Public Houses_Inhabited As String
        Public Houses_InstitutionID As String
        Public Houses_Buildings As String
        Public Houses_Families As String
        Public Houses_Rooms As String
        Public Houses_Inmates As String
        ''' <summary>
        ''' REOwned_ and REOtherwise_ list the same seven columns in the same order, so one routine
        ''' can serve both groups by switching the prefix.
        ''' </summary>
        Public REOwned_Total As String
        Public REOwned_Town As String
        Public REOwned_Dwelling As String
        Public REOwned_Stores As String
        Public REOwned_Barns As String
        Public REOwned_Silos As String
        Public REOwned_Manifacturing As String
        Public REOtherwise_Total As String
        Public REOtherwise_Town As String
        Public REOtherwise_Dwelling As String
        Public REOtherwise_Stores As String
        Public REOtherwise_Barns As String
        Public REOtherwise_Silos As String
        Public REOtherwise_Manufacturing As String
        ''' <summary>
        ''' Church_ReligionID and SundaySchool_ReligionID are Integer keys that default to 0, while
        ''' their counts are text.
        ''' </summary>
        Public Church_ReligionID As Integer
        Public Church_Communicants As String
        Public Church_Capacity As String
        Public SundaySchool_ReligionID As Integer
        Public SundaySchool_Officers As String
        Public SundaySchool_Scholars As String
        Public PublicSchool_Rooms As String
        Public PublicSchool_Teachers As String
        Public PublicSchool_Scholars As String
        Public PublicSchool_Day As String
        ''' <summary>
        ''' The school date is split across a Day string, a MonthID Integer and a Year string, the
        ''' same split used by the Enumerated_ fields below.
        ''' </summary>
        Public PublicSchool_MonthID As Integer
        Public PublicSchool_Year As String
        Public Reason As String

        'CATTLE LICENCES:
        Public Enumerated_Day As String
        Public Enumerated_MonthID As Integer
        Public Enumerated_Year As String


        'AgentsSlaveholders:
        Public Color As String
        ''' <summary>
        ''' DW, SM and Fam are stored as text, and the structure places no limits on what they hold.
        ''' </summary>
        Public DW As String
        Public SM As String
        Public Fam As String


        Public YearImmigranted As String
        Public YearNat As String
        Public Origin As String


        'If Working, How Employed
        Public OwnMeans As Boolean
        ''' <summary>
        ''' The four employment-type Booleans are independent, so several can be True together, and
        ''' all read False in a fresh record.
        ''' </summary>
        Public Employers As Boolean
        Public Employee As Boolean
        Public OwnAccount As Boolean

        Public WorkingTrade As String
        Public MonthFactory As String
        Public MonthHome As String
        Public MonthOther As String
        Public Earnings As String
        Public ExtraEarnings As String

        'Literacy Fields
        Public Read As Boolean
        Public Write As Boolean
        Public English As Boolean
        Public French As Boolean
        Public MotherTongue As String
        Public Infirmities As String

        Public PostOffice As String
        ''' <summary>
        ''' Cows and Cattle here are text, in addition to the MilchCows and Stock_Cattle fields
        ''' above. The record keeps each value on its own.
        ''' </summary>
        Public Cows As String
        Public Cattle As String

        'Location of the Real Estate
        Public Section As String
        Public Township As String
        Public Meridian As String

        Public Status As String
        Public BirthYear As String
        Public Industry As String
        Public OtherWork As String

        ''' <summary>
        ''' MicianIndian and Radio are Booleans, and ReadWrite is a String, so literacy can be
        ''' recorded both as these flags and as text.
        ''' </summary>
        Public MicianIndian As Boolean
        Public Radio As Boolean
        Public ClassWorkers As String
        Public ReadWrite As String
        Public TotalEarnings As String
        ''' <summary>
        ''' Ammount and Rooms are free text, so any arithmetic on them needs parsing first.
        ''' </summary>
        Public Ammount As String
        Public Rooms As String

        Public Kind As String
        Public Residence1935 As String
        Public Race As String
        Public YearResidence As String

        'EDUCATION:
        Public YearSchool As String
        ''' <summary>
        ''' AgeLeftSchool and YearSchool are text, while IfSchool is a Boolean, so attendance can be
        ''' recorded as a flag without any age or year.
        ''' </summary>
        Public AgeLeftSchool As String
        Public IfSchool As Boolean
        Public MonthSchool As String

        'TB:
        Public TbLast5Years As Boolean
        Public TBNow As Boolean
        Public ChestXRay As Boolean


        'WEEKS UNEMPLOYED:
        Public WeeksUnemployer As String
        ''' <summary>
        ''' Wages and Per are separate strings. Working out a yearly figure needs both parsed,
        ''' together with the unit that Per holds.
        ''' </summary>
        Public Wages As String
        Public Per As String

        ''' <summary>
        ''' Occupationin1935ID is an Integer key that reads 0 when unset, the same as the other ID
        ''' fields in this structure.
        ''' </summary>
        Public Occupationin1935ID As Integer

    End Structure


#End Region


End Class
