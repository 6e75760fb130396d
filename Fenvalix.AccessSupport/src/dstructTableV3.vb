' tblMedia
Public Structure v3Media
    ''' <summary>
    ''' v3Media mixes Integer keys with String date parts. As a Structure it is copied whole on
    ''' assignment, and a fresh one has every Integer at 0 and every String at Nothing.
    ''' </summary>
    Public PhotoFileID As Integer
    Public PhotoFile As String
    Public PhotoID As Integer
    Public DocumentTypeID As Integer
    ''' <summary>
    ''' Month, Day and Year are strings here, so nothing checks their range. v3DocumentCommon keeps
    ''' Month as an Integer instead, so a month moved between the two needs a conversion.
    ''' </summary>
    Public Month As String
    Public RepositoryID As Integer
    Public SourceID As Integer
    Public EventID As Integer               ' added for Google Earth App
    Public SubjectID As Integer
    Public EventType As String
    Public Subject As String
    Public Day As String
    Public Year As String
    Public Description As String
    Public File As String
    Public Size As String
    Public OriginalChk As Boolean
    Public CopyChk As Boolean
    Public NegChk As Boolean
    Public DigitizedChk As Boolean
    Public SlideChk As Boolean
    Public FileType As String
    Public MediaType As Integer             '1:image, 2:pdf, 3:sound, 4:video, 5:other
    ''' <summary>
    ''' Byte() is a reference type, so copying a v3Media copies only the array reference and both
    ''' copies then share the same bytes. ThumbnailHeight and ThumbnailWidth sit beside it as plain
    ''' Integers.
    ''' </summary>
    Public Thumbnail As Byte()
    Public ThumbnailHeight As Integer
    Public ThumbnailWidth As Integer
    ''' <summary>
    ''' Every table structure in this file except RecordField ends with UpdateDate and UpdatedBy. An
    ''' UpdateDate that is never set holds Date.MinValue, the default for Date.
    ''' </summary>
    Public UpdateDate As Date
    Public UpdatedBy As String
End Structure


Public Structure v3BldgHistory
    ''' <summary>
    ''' BuildingID is a String here but a Long in v3Building, so joining a history to its building
    ''' needs a conversion between the two types.
    ''' </summary>
    Public BuildingID As String
    Public File As String
    Public FileType As String
    Public CurrentFunction As String
    Public HistoricFunction As String
    Public Ownership As String
    Public Foundation As String
    Public Walls As String
    Public Description As String
    Public OtherBuildingFeatures As String
    Public Roof As String
    Public Other As String
    Public History As String
    Public Maps As String
    Public TitleSearch As String
    Public OriginalOwner As String          '/historical owner and likely builder
    Public HistoricalSignificance As String
    Public SignificanceStatement As String
    Public UpdateDate As Date
    Public UpdatedBy As String
End Structure
Public Structure v3Building
    ''' <summary>
    ''' Building, business and person keys are Long, while media, link and document IDs are Integer,
    ''' so a value moving between them goes through a widening or narrowing conversion.
    ''' </summary>
    Public BuildingID As Long
    Public SourceID As Long                           ' foreign key relation to Source table ID
    Public AlternateBuildingID As String
    Public BuildingName As String
    Public StreetNumber As String
    Public StreetName As String
    Public FormerStreetName As String
    Public City As String
    Public Township As String
    Public County As String
    Public State As String
    Public Country As String
    Public Location As String
    Public Style As String
    Public DateBuilt As String
    Public DateDestroyed As String
    Public Remarks As String
    Public UpdateDate As Date
    Public UpdatedBy As String
    ''' <summary>
    ''' The history is nested by value, so each v3Building carries its own copy of v3BldgHistory and
    ''' changing one building's history never changes another's.
    ''' </summary>
    Public BldgHistory As v3BldgHistory
End Structure

Public Structure v3Business
    Public BusinessID As Long
    Public AlternateBusinessID As String
    Public BusinessName As String
    Public OwnerName As String
    Public DateOpened As String
    Public DateClosed As String
    Public Remarks As String
    Public UpdateDate As Date
    Public UpdatedBy As String
End Structure

Public Structure v3Person
    Public PersonID As Long
    Public AlternatePersonID As String
    Public Surname As String
    Public Given As String
    Public Prefix As String
    Public Suffix As String
    Public MarriedNames As String
    Public AltSurnames As String
    ''' <summary>
    ''' The year fields are strings, with separate Sort fields kept beside them for birth, marriage
    ''' and death. Nothing in the structure keeps a year and its Sort field in step.
    ''' </summary>
    Public BirthYear As String
    Public MarriageYear As String
    Public DeathYear As String
    Public SortBirth As String
    Public SortMarriage As String
    Public SortDeath As String
    Public Remarks As String
    Public UpdateDate As Date
    Public UpdatedBy As String
End Structure

Public Structure v3DocPhotoLink
    ''' <summary>
    ''' RefID and PhotoFileID are both Integer and RefType is a plain Integer with no enum, so
    ''' nothing in this structure ties a RefType value to a kind of record.
    ''' </summary>
    Public RefID As Integer
    Public PhotoFileID As Integer
    Public RefType As Integer
    Public Description As String
    Public UpdateDate As Date
    Public UpdatedBy As String
End Structure

' structure to store one set of commonly used fields in Document subclasses
Public Structure v3DocumentCommon
    Public ID As Integer
    Public PersonalFileID As String
    Public Roll As String
    Public MPub As String
    Public Year As String
    Public Month As Integer
    Public Day As String
    Public YearPub As String
    Public RepositoryID As Integer
    Public StreetID As Integer
    Public CityID As Integer
    Public TownshipID As Integer
    Public CountyID As Integer
    Public StateID As Integer
    Public CountryID As Integer
    Public TypeID As Integer
    Public TitleID As Integer
    Public EventID As Integer
    ''' <summary>
    ''' Although typed as an Enum, this field accepts any value of the enum's underlying type, so a
    ''' number that matches no member is stored without error.
    ''' </summary>
    Public DocumentTypeID As Fenvalix.Common.v3DocTypeEnum
    Public CallNo As String
    Public ED As String
    Public SD As String
    Public OS As String
    Public OnFormB As String
    Public Head As Boolean
    Public All As Boolean
    ''' <summary>
    ''' Place1ID to Place5ID and Extra1 to Extra10 are fixed, numbered slots, so adding a sixth
    ''' place or an eleventh extra means declaring a new field.
    ''' </summary>
    Public Place1ID As Integer
    Public Place2ID As Integer
    Public Place3ID As Integer
    Public Place4ID As Integer
    Public Place5ID As Integer
    Public Extra1 As String
    Public Extra2 As String
    Public Extra3 As String
    Public Extra4 As String
    Public Extra5 As String
    Public Extra6 As String
    Public Extra7 As String
    Public Extra8 As String
    Public Extra9 As String
    Public Extra10 As String
    Public FHL As String
    Public Item As String
    Public Description As String
    Public File As String
    Public FileType As String
    Public HistoricName As String               ' requires tblBuilding relation
    Public OtherName As String                  ' requires tblBuilding relation
    Public HistoricFunction As String           ' requires tblBuilding relation
    Public CurrentFunction As String            ' requires tblBuilding relation
    Public Ownership As String                 ' requires tblBuilding relation
    Public Foundation As String                 ' requires tblBuilding relation
    Public Walls As String                      ' requires tblBuilding relation
    Public Roof As String                       ' requires tblBuilding relation
    Public Other As String                      ' requires tblBuilding relation
    ''' <summary>
    ''' This field is named OtherBuildingsFeatures while v3BldgHistory uses OtherBuildingFeatures,
    ''' so code that maps the two structures by field name has to pair these two by hand.
    ''' </summary>
    Public OtherBuildingsFeatures As String     ' requires tblBuilding relation
    Public History As String                    ' requires tblBuilding relation
    Public Maps As String                       ' requires tblBuilding relation
    Public TitleSearch As String                ' requires tblBuilding relation
    Public OriginalOwner As String              ' requires tblBuilding relation
    Public HistoricalSignificance As String     ' requires tblBuilding relation
    Public SignificanceStatement As String      ' requires tblBuilding relation
    Public SearchObjective As String
    Public TimePeriod As String
    Public Results As String
    Public ParishID As Integer
    Public ParishSubID As Integer
    Public FarmID As Integer
    Public DistrictID As Integer
    Public VillageID As Integer
    Public Thumbnail As Byte()
    Public ShipName As String
    Public DepPort As String
    Public ArPort As String
    Public UpdateDate As Date
    Public UpdatedBy As String
    Public RegDID As Integer            ' added for v3.46 Deed of Landlord.Lessee
    Public RegDNo As String             ' added for v3.46 Deed of Landlord.Lessee
    Public SubRDID As Integer           ' added for v3.46 Deed of Landlord.Lessee
    Public SubRDNo As String            ' added for v3.46 Deed of Landlord.Lessee
    Public ED2 As String                ' added for v3.46 Deed of Landlord.Lessee
End Structure

' data types from MSDN https://msdn.microsoft.com/en-us/library/office/aa225103(SQL.80).aspx
Public Enum v3FieldType
    ''' <summary>
    ''' The values are explicit, 0 to 4, so reordering the members does not change what a stored
    ''' number means. indextype is kept as a separate member from integertype.
    ''' </summary>
    stringtype = 0      'text 
    integertype = 1     'int
    booltype = 2        'bit
    datetype = 3        'datetime
    indextype = 4       ' the primary index (counter)
End Enum
''' <summary>
''' RecordField carries one value of any type, boxed in Object, with a separate type tag. Nothing
''' here checks that value matches type, and a new RecordField has value set to Nothing.
''' </summary>
Public Structure RecordField
    Public fieldName As String
    Public type As v3FieldType
    Public value As Object
End Structure
