' Reads and edits the program's lookup lists in an Access database, one list per
' DictionaryModesEnum value: cities, countries, surnames, streets, event types and the rest. Each
' public method takes a mode and picks that list's table, column and saved-query names from the
' constants. It then hands either a parameter list or a built SQL string to gclsDAFenvalix, whose
' command object all the methods share and clear first. DictionaryDataGet returns a whole list as
' a DataSet and GetDictString turns one stored key back into its text. DictionaryDataAdd,
' DictionaryDataUpdate and DictionaryDataDelete return a record count, and they need the shared
' connection already open. A mode with no branch in Get, Add, Update or Delete does nothing there
' and yields an empty DataSet or 0.
Imports System.Data.OleDb

''' <summary>
''' Maps each lookup list in the Access database to its table, its text and key column names, and
''' the saved queries that read, insert, update and delete it. The methods below run those
''' operations for one DictionaryModesEnum value at a time, always through the shared data access
''' object gclsDAFenvalix.
''' </summary>
Public Class CBLDictionary
    Public Const MODULE_NAME As String = "CBLDictionary."

    '= tblCities
    Public Const CITIES_TABLE_NAME As String = "tblCities"
    ''' <summary>
    ''' Each lookup table below follows one pattern: a key column, a text column, and saved Access
    ''' queries named qry&lt;List&gt;GetAll, Insert, Update and DeleteByID. The methods call those
    ''' queries by these exact strings, so renaming a query in the database means changing its
    ''' constant here.
    ''' </summary>
    Public Const CITIES_COL_CITYID As String = "CityID"
    Public Const CITIES_COL_CITY As String = "City"
    Public Const CITIES_SP_GET_ALL As String = "qryCitiesGetAll"
    Public Const CITIES_SP_INSERT As String = "qryCitiesInsert"
    Public Const CITIES_SP_UPDATE As String = "qryCitiesUpdate"
    Public Const CITIES_SP_DELETE As String = "qryCitiesDeleteByID"

    '= tblCountry
    Public Const COUNTRY_TABLE_NAME As String = "tblCountry"
    Public Const COUNTRY_COL_COUNTRYID As String = "CountryID"
    Public Const COUNTRY_COL_COUNTRY As String = "Country"
    Public Const COUNTRY_SP_GET_ALL As String = "qryCountryGetAll"
    Public Const COUNTRY_SP_INSERT As String = "qryCountryInsert"
    Public Const COUNTRY_SP_UPDATE As String = "qryCountryUpdate"
    Public Const COUNTRY_SP_DELETE As String = "qryCountryDeleteByID"

    '= tblCounty
    Public Const COUNTY_TABLE_NAME As String = "tblCounty"
    Public Const COUNTY_COL_COUNTYID As String = "CountyID"
    Public Const COUNTY_COL_COUNTY As String = "County"
    Public Const COUNTY_SP_GET_ALL As String = "qryCountyGetAll"
    Public Const COUNTY_SP_INSERT As String = "qryCountyInsert"
    Public Const COUNTY_SP_UPDATE As String = "qryCountyUpdate"
    Public Const COUNTY_SP_DELETE As String = "qryCountyDeleteByID"

    '= tblGiven
    Public Const GIVEN_TABLE_NAME As String = "tblGiven"
    Public Const GIVEN_COL_GIVENID As String = "GivenID"
    ''' <summary>
    ''' The text column of tblGiven is AlternateGiven, not Given, and GetDictString's hand-written
    ''' query for dmGiven uses that same name.
    ''' </summary>
    Public Const GIVEN_COL_GIVEN As String = "AlternateGiven"
    Public Const GIVEN_SP_GET_ALL As String = "qryGivenGetAll"
    Public Const GIVEN_SP_UPDATE As String = "qryGivenUpdate"
    Public Const GIVEN_SP_DELETE As String = "qryGivenDeleteByID"
    Public Const GIVEN_SP_INSERT As String = "qryGivenInsert"

    '= tblSubject
    Public Const SUBJECT_TABLE_NAME As String = "tblSubject"
    Public Const SUBJECT_COL_SUBJECTID As String = "SubjectID"
    Public Const SUBJECT_COL_SUBJECT As String = "Subject"
    Public Const SUBJECT_SP_GET_ALL As String = "qrySubjectGetAll"
    Public Const SUBJECT_SP_UPDATE As String = "qrySubjectUpdate"
    Public Const SUBJECT_SP_DELETE As String = "qrySubjectDeleteByID"
    Public Const SUBJECT_SP_INSERT As String = "qrySubjectInsert"

    '= tblVillage
    Public Const VILLAGE_TABLE_NAME As String = "tblVillage"
    Public Const VILLAGE_COL_VILLAGEID As String = "VillageID"
    Public Const VILLAGE_COL_VILLAGE As String = "Village"
    Public Const VILLAGE_SP_GET_ALL As String = "qryVillageGetAll"
    Public Const VILLAGE_SP_UPDATE As String = "qryVillageUpdate"
    Public Const VILLAGE_SP_DELETE As String = "qryVillageDeleteByID"
    Public Const VILLAGE_SP_INSERT As String = "qryVillageInsert"

    '= tblDistrict
    Public Const DISTRICT_TABLE_NAME As String = "tblDistrict"
    Public Const DISTRICT_COL_DISTRICTID As String = "DistrictID"
    Public Const DISTRICT_COL_DISTRICT As String = "District"
    Public Const DISTRICT_SP_GET_ALL As String = "qryDistrictGetAll"
    Public Const DISTRICT_SP_UPDATE As String = "qryDistrictUpdate"
    Public Const DISTRICT_SP_DELETE As String = "qryDistrictDeleteByID"
    Public Const DISTRICT_SP_INSERT As String = "qryDistrictInsert"

    '= tblSurname
    Public Const SURNAME_TABLE_NAME As String = "tblSurname"
    Public Const SURNAME_COL_SURNAMEID As String = "SurnameID"
    Public Const SURNAME_COL_SURNAME As String = "Surname"
    Public Const SURNAME_SP_GET_ALL As String = "qrySurnameGetAll"
    Public Const SURNAME_SP_UPDATE As String = "qrySurnameUpdate"
    Public Const SURNAME_SP_DELETE As String = "qrySurnameDeleteByID"
    Public Const SURNAME_SP_INSERT As String = "qrySurnameInsert"

    '= tblOccupation
    Public Const OCCUPATION_TABLE_NAME As String = "tblOccupation"
    Public Const OCCUPATION_COL_OCCUPATIONID As String = "OccupationID"
    Public Const OCCUPATION_COL_OCCUPATION As String = "Occupation"
    Public Const OCCUPATION_SP_GET_ALL As String = "qryOccupationGetAll"
    Public Const OCCUPATION_SP_UPDATE As String = "qryOccupationUpdate"
    Public Const OCCUPATION_SP_DELETE As String = "qryOccupationDeleteByID"
    Public Const OCCUPATION_SP_INSERT As String = "qryOccupationInsert"

    '= tblReligion
    Public Const RELIGION_TABLE_NAME As String = "tblReligion"
    Public Const RELIGION_COL_RELIGIONID As String = "ReligionID"
    Public Const RELIGION_COL_RELIGION As String = "Religion"
    Public Const RELIGION_SP_GET_ALL As String = "qryReligionGetAll"
    Public Const RELIGION_SP_UPDATE As String = "qryReligionUpdate"
    Public Const RELIGION_SP_DELETE As String = "qryReligionDeleteByID"
    Public Const RELIGION_SP_INSERT As String = "qryReligionInsert"

    '= tblState
    Public Const STATE_TABLE_NAME As String = "tblState"
    Public Const STATE_COL_STATE_ID As String = "StateID"
    Public Const STATE_COL_STATE As String = "State"
    Public Const STATE_SP_GET_ALL As String = "qryStateGetAll"
    Public Const STATE_SP_INSERT As String = "qryStateInsert"
    Public Const STATE_SP_UPDATE As String = "qryStateUpdate"
    Public Const STATE_SP_DELETE As String = "qryStateDeleteByID"

    '= tblStreet
    Public Const STREET_TABLE_NAME As String = "tblStreet"
    Public Const STREET_COL_STREET_ID As String = "StreetID"
    ''' <summary>
    ''' tblStreet is the only list with more than one text column. The street add and update
    ''' branches fill these columns from NewValue(0) to NewValue(2) in the order number, name,
    ''' former name. GetDictString reads each one on its own through dmStreetNo, dmStreet and
    ''' dmFormerStreet.
    ''' </summary>
    Public Const STREET_COL_STREET_NO As String = "StreetNo"
    Public Const STREET_COL_STREET As String = "Street"
    Public Const STREET_COL_FORMER_STREET As String = "FormerStreetName"
    Public Const STREET_SP_GET_ALL As String = "qryStreetGetAll"
    Public Const STREET_SP_INSERT As String = "qryStreetInsert"
    Public Const STREET_SP_UPDATE As String = "qryStreetUpdate"
    Public Const STREET_SP_DELETE As String = "qryStreetDeleteByID"

    '= tblStreetName
    Public Const STREET_NAME_SP_GET_ALL As String = "qryStreetNameGetAll"
    ''' <summary>
    ''' The street-name queries have no table or column constants of their own. The dmStreetName
    ''' insert builds its two parameters from STREET_COL_STREET_ID and STREET_COL_STREET.
    ''' </summary>
    Public Const STREET_NAME_SP_INSERT As String = "qryStreetNameInsert"
    Public Const STREET_NAME_SP_UPDATE As String = "qryStreetNameUpdate"
    Public Const STREET_NAME_SP_DELETE As String = "qryStreetNameDeleteByID"

    '= tblTownship
    Public Const TOWNSHIP_TABLE_NAME As String = "tblTownship"
    Public Const TOWNSHIP_COL_TOWNSHIP As String = "Township"
    Public Const TOWNSHIP_COL_TOWNSHIP_ID As String = "TownshipID"
    Public Const TOWNSHIP_SP_GET_ALL As String = "qryTownshipGetAll"
    Public Const TOWNSHIP_SP_INSERT As String = "qryTownshipInsert"
    Public Const TOWNSHIP_SP_UPDATE As String = "qryTownshipUpdate"
    Public Const TOWNSHIP_SP_DELETE As String = "qryTownshipDeleteByID"

    '= tblType
    Public Const TYPE_TABLE_NAME As String = "tblType"
    Public Const TYPE_COL_TYPE As String = "Type"
    Public Const TYPE_COL_TYPE_ID As String = "TypeID"
    Public Const TYPE_SP_GET_ALL As String = "qryTypeGetAll"
    Public Const TYPE_SP_INSERT As String = "qryTypeInsert"
    Public Const TYPE_SP_UPDATE As String = "qryTypeUpdate"
    Public Const TYPE_SP_DELETE As String = "qryTypeDeleteByID"

    '= tblBusiness
    Public Const BUSINESS_TABLE_NAME As String = "tblBusiness"
    ''' <summary>
    ''' This column name contains a slash and spaces, so SQL text must put it in square brackets, as
    ''' the dmBusiness query in GetDictString does.
    ''' </summary>
    Public Const BUSINESS_COL_BUSINESS_NAME As String = "Business/Organization Name"
    Public Const BUSINESS_ID_COL_BUSINESS_ID As String = "BusinessID"
    ''' <summary>
    ''' The get, insert and update queries are named after BusinessName, while the delete query is
    ''' named after Business; each constant has to match its saved query exactly as spelled.
    ''' </summary>
    Public Const BUSINESS_SP_GET_ALL As String = "qryBusinessNameGetAll"
    Public Const BUSINESS_SP_INSERT As String = "qryBusinessNameInsert"
    Public Const BUSINESS_SP_UPDATE As String = "qryBusinessNameUpdate"
    Public Const BUSINESS_SP_DELETE As String = "qryBusinessDeleteByID"

    '= tblEstablishment
    Public Const ESTABLISHMENT_TABLE_NAME As String = "tblEstablishment"
    Public Const ESTABLISHMENT_COL_ESTABLISHMENT_NAME As String = "Establishment"
    Public Const ESTABLISHMENT_COL_ID_ESTABLISHMENT_ID As String = "EstablishmentID"
    Public Const ESTABLISHMENT_SP_GET_ALL As String = "qryEstablishmentGetAll"
    Public Const ESTABLISHMENT_SP_INSERT As String = "qryEstablishmentInsert"
    Public Const ESTABLISHMENT_SP_UPDATE As String = "qryEstablishmentUpdate"
    Public Const ESTABLISHMENT_SP_DELETE As String = "qryEstablishmentDeleteByID"

    '= tblNationality
    Public Const NATIONALITY_TABLE_NAME As String = "tblNationality"
    Public Const NATIONALITY_COL_NATIONALITY_NAME As String = "Nationality"
    Public Const NATIONALITY_COL_ID_NATIONALITY_ID As String = "NationalityID"
    Public Const NATIONALITY_SP_GET_ALL As String = "qryNationalityGetAll"
    Public Const NATIONALITY_SP_INSERT As String = "qryNationalityInsert"
    Public Const NATIONALITY_SP_UPDATE As String = "qryNationalityUpdate"
    Public Const NATIONALITY_SP_DELETE As String = "qryNationalityDeleteByID"

    '= tblParish
    Public Const PARISH_TABLE_NAME As String = "tblParish"
    Public Const PARISH_COL_PARISH_NAME As String = "Parish"
    Public Const PARISH_COL_ID_PARISH_ID As String = "ParishID"
    Public Const PARISH_SP_GET_ALL As String = "qryParishGetAll"
    Public Const PARISH_SP_INSERT As String = "qryParishInsert"
    Public Const PARISH_SP_UPDATE As String = "qryParishUpdate"
    Public Const PARISH_SP_DELETE As String = "qryParishDeleteByID"

    '= tblFarm
    Public Const FARM_TABLE_NAME As String = "tblFarm"
    Public Const FARM_COL_FARM_NAME As String = "Farm"
    Public Const FARM_COL_ID_FARM_ID As String = "FarmID"
    Public Const FARM_SP_GET_ALL As String = "qryFarmGetAll"
    Public Const FARM_SP_INSERT As String = "qryFarmInsert"
    Public Const FARM_SP_UPDATE As String = "qryFarmUpdate"
    Public Const FARM_SP_DELETE As String = "qryFarmDeleteByID"

    '= tblName
    Public Const NAME_TABLE_NAME As String = "tblName"
    Public Const NAME_COL_NAME As String = "Name"
    Public Const NAME_COL_NAME_ID As String = "NameID"
    Public Const NAME_SP_GET_ALL As String = "qryNameGetAll"
    Public Const NAME_SP_INSERT As String = "qryNameInsert"
    Public Const NAME_SP_UPDATE As String = "qryNameUpdate"
    Public Const NAME_SP_DELETE As String = "qryNameDeleteByID"

    '= tblET
    Public Const EVENT_TABLE_NAME As String = "tblET"
    Public Const EVENT_COL_EVENT As String = "EventType"
    ''' <summary>
    ''' The key column of tblET is IDET. DictionaryDataGet, DictionaryDataDelete and GetDictString
    ''' all use this name for the event list.
    ''' </summary>
    Public Const EVENT_COL_EVENT_ID As String = "IDET"
    Public Const EVENT_SP_GET_ALL As String = "qryEventGetAll"
    Public Const EVENT_SP_INSERT As String = "qryEventInsert"
    Public Const EVENT_SP_UPDATE As String = "qryEventUpdate"
    Public Const EVENT_SP_DELETE As String = "qryEventDeleteByID"

    '= tblSource
    Public Const SOURCE_TABLE_NAME As String = "tblSource"
    Public Const SOURCE_COL_SRC As String = "SourceTitle"
    ''' <summary>
    ''' This is a Shared field, not a Const, so other code can change it at run time. It starts
    ''' equal to SourceTitle, and the dmSource branch of DictionaryDataGet writes SOURCE_COL_SRC
    ''' back into it before every read.
    ''' </summary>
    Public Shared SOURCE_COL_SOURCE As String = SOURCE_COL_SRC
    Public Const SOURCE_COL_SOURCE_ID As String = "SourceID"
    Public Const SOURCE_SP_GET_ALL As String = "qrySourceGetAll"
    Public Const SOURCE_SP_INSERT As String = "qrySourceInsert"
    Public Const SOURCE_SP_UPDATE As String = "qrySourceUpdate"
    Public Const SOURCE_SP_DELETE As String = "qrySourceDeleteByID"

    '= tblLR
    Public Const LOCATION_TABLE_NAME As String = "tblLR"
    ''' <summary>
    ''' Despite the _SOURCE in its name, this constant holds the Location column of tblLR, and the
    ''' key is IDLR. The tblLR SQL in DictionaryDataAdd, DictionaryDataGet and GetDictString is
    ''' written out by hand using these same names.
    ''' </summary>
    Public Const LOCATION_COL_SOURCE As String = "Location"
    Public Const LOCATION_COL_SOURCE_ID As String = "IDLR"
    Public Const LOCATION_SP_GET_ALL As String = "qryLRGetAll"
    Public Const LOCATION_SP_INSERT As String = "qryLRInsert"
    Public Const LOCATION_SP_UPDATE As String = "qryLRUpdate"
    Public Const LOCATION_SP_DELETE As String = "qryLRDeleteByID"

    '= tblAR
    Public Const REPOSITORY_TABLE_NAME As String = "tblAR"
    ''' <summary>
    ''' Repository is not read from a stored column. DictionaryDataGet builds it from tblAR's
    ''' address name, city, state and country, then names the result Repository. tblAR has no branch
    ''' in DictionaryDataAdd, DictionaryDataDelete or GetDictString.
    ''' </summary>
    Public Const REPOSITORY_COL_SOURCE As String = "Repository"
    Public Const REPOSITORY_COL_SOURCE_ID As String = "IDAR"
    Public Const REPOSITORY_SP_GET_ALL As String = "qryARGetAll"
    Public Const REPOSITORY_SP_INSERT As String = "qryARInsert"
    Public Const REPOSITORY_SP_UPDATE As String = "qryARUpdate"
    Public Const REPOSITORY_SP_DELETE As String = "qryARDeleteByID"

    '= tblRole
    Public Const ROLE_TABLE_NAME As String = "tblRole"
    Public Const ROLE_COL_ROLE As String = "Role"
    Public Const ROLE_COL_ROLE_ID As String = "RoleID"
    Public Const ROLE_SP_GET_ALL As String = "qryRoleGetAll"
    Public Const ROLE_SP_INSERT As String = "qryRoleInsert"
    Public Const ROLE_SP_UPDATE As String = "qryRoleUpdate"
    Public Const ROLE_SP_DELETE As String = "qryRoleDeleteByID"

    '= tblRelation
    Public Const RELATION_TABLE_NAME As String = "tblRelation"
    Public Const RELATION_COL_RELATION As String = "Relation"
    Public Const RELATION_COL_RELATION_ID As String = "RelationID"
    Public Const RELATION_SP_GET_ALL As String = "qryRelationGetAll"
    Public Const RELATION_SP_INSERT As String = "qryRelationInsert"
    Public Const RELATION_SP_UPDATE As String = "qryRelationUpdate"
    Public Const RELATION_SP_DELETE As String = "qryRelationDeleteByID"

    '= tblPlace
    Public Const PLACE_TABLE_NAME As String = "tblPlace"
    Public Const PLACE_COL_Place As String = "Place"
    Public Const PLACE_COL_PLACE_ID As String = "PlaceID"
    Public Const PLACE_SP_GET_ALL As String = "qryPlaceGetAll"
    Public Const PLACE_SP_INSERT As String = "qryPlaceInsert"
    Public Const PLACE_SP_UPDATE As String = "qryPlaceUpdate"
    Public Const PLACE_SP_DELETE As String = "qryPlaceDeleteByID"

    '= tblPhysician
    Public Const PHYSICIAN_TABLE_NAME As String = "tblPhysician"
    Public Const PHYSICIAN_COL_PHYSICIAN As String = "Physician"
    Public Const PHYSICIAN_COL_PHYSICIAN_ID As String = "PhysicianID"
    Public Const PHYSICIAN_SP_GET_ALL As String = "qryPhysicianGetAll"
    Public Const PHYSICIAN_SP_INSERT As String = "qryPhysicianInsert"
    Public Const PHYSICIAN_SP_UPDATE As String = "qryPhysicianUpdate"
    Public Const PHYSICIAN_SP_DELETE As String = "qryPhysicianDeleteByID"

    '= tblInformant
    Public Const INFORMANT_TABLE_NAME As String = "tblInformant"
    Public Const INFORMANT_COL_INFORMANT As String = "Informant"
    Public Const INFORMANT_COL_INFORMANT_ID As String = "InformantID"
    Public Const INFORMANT_SP_GET_ALL As String = "qryInformantGetAll"
    Public Const INFORMANT_SP_INSERT As String = "qryInformantInsert"
    Public Const INFORMANT_SP_UPDATE As String = "qryInformantUpdate"
    Public Const INFORMANT_SP_DELETE As String = "qryInformantDeleteByID"

    '= tblTemplate
    Public Const TEMPLATE_TABLE_NAME As String = "tblTemplate"
    Public Const TEMPLATE_COL_TEMPLATE As String = "Template"
    Public Const TEMPLATE_COL_TEMPLATE_ID As String = "TemplateID"
    ''' <summary>
    ''' tblTemplate has only a get-all query, and dmTemplate is handled by DictionaryDataGet alone.
    ''' </summary>
    Public Const TEMPLATE_SP_GET_ALL As String = "qryTemplateGetAll"

    '= tblItemType
    Public Const ITEMTYPE_TABLE_NAME As String = "tblItemType"
    Public Const ITEMTYPE_COL_ITEMTYPE As String = "ItemType"
    ''' <summary>
    ''' tblItemType and tblMediaType both use a key column named plain ID. GetDictString filters
    ''' both on ID, and DictionaryDataDelete passes the literal "ID" for both.
    ''' </summary>
    Public Const ITEMTYPE_COL_ITEMTYPE_ID As String = "ID"
    Public Const ITEMTYPE_SP_GET_ALL As String = "qryItemTypeGetAll"
    Public Const ITEMTYPE_SP_INSERT As String = "qryItemTypeInsert"
    Public Const ITEMTYPE_SP_UPDATE As String = "qryItemTypeUpdate"
    Public Const ITEMTYPE_SP_DELETE As String = "qryItemTypeDeleteByID"

    '= tblMediaType
    Public Const MEDIATYPE_TABLE_NAME As String = "tblMediaType"
    Public Const MEDIATYPE_COL_MEDIATYPE As String = "MediaType"
    Public Const MEDIATYPE_COL_MEDIATYPE_ID As String = "ID"
    Public Const MEDIATYPE_SP_GET_ALL As String = "qryMediaTypeGetAll"
    Public Const MEDIATYPE_SP_INSERT As String = "qryMediaTypeInsert"
    Public Const MEDIATYPE_SP_UPDATE As String = "qryMediaTypeUpdate"
    Public Const MEDIATYPE_SP_DELETE As String = "qryMediaTypeDeleteByID"


    ''' <summary>
    ''' Selects which list a method works on. The values are written out, so a member's number does
    ''' not depend on where it sits in the list. dmSurnamePeople, dmPersonalFileNumber, dmYears,
    ''' dmPhotoFile and dmLogID are read-only views that DictionaryDataGet builds from other tables.
    ''' dmFormerStreet and dmStreetNo only pick a single tblStreet column in GetDictString.
    ''' </summary>
    Public Enum DictionaryModesEnum
        dmCities = 0
        dmCountry = 1
        dmCounty = 2
        dmEstablishment = 3
        dmFarm = 4
        dmGiven = 5
        dmName = 6
        dmNationality = 7
        dmOccupation = 8
        dmParish = 9
        dmPlace = 10
        dmRole = 11
        dmReligion = 12
        dmState = 13
        dmStreet = 14
        dmSurname = 15
        dmSurnamePeople = 16
        dmTownship = 17
        dmType = 18
        dmStreetName = 19
        dmSource = 20
        dmEvent = 21
        dmLocation = 22
        dmRepository = 23
        dmSrcAuthor = 24
        dmBusiness = 25
        dmSubject = 26
        dmVillage = 27
        dmDistrict = 28
        dmTemplate = 29
        dmLegacySourceType = 30
        dmPersonalFileNumber = 31
        dmYears = 32
        dmPhotoFile = 33
        dmLogID = 34
        dmID = 35
        dmAltID = 36
        dmItemType = 37
        dmMediaType = 38
        dmRelationship = 39
        dmFormerStreet = 40
        dmStreetNo = 41
    End Enum

    ''' <summary>
    ''' Adds one entry to the chosen list and returns the record count. Most modes send ID and
    ''' NewValue(0) to the list's insert query and return the count SPExecute gives back. The tblLR,
    ''' tblET, tblST, tblItemType and tblMediaType modes instead build an INSERT around the text and
    ''' report 1. dmStreet reads NewValue(0) to NewValue(2) and every other mode only NewValue(0). A
    ''' call with no text, or with Nothing first, throws in the quote check before any branch runs.
    ''' </summary>
    Public Function DictionaryDataAdd(ByVal DictionaryMode As DictionaryModesEnum, ByVal ID As Integer, ByVal ParamArray NewValue() As String) As Integer
        ' Stays 0 unless a branch sets it, and that 0 is what a closed connection or a mode with
        ' no branch returns.
        Dim lngRecordsAffected As Integer

        ' Built fresh on every call and filled by exactly one branch, so parameters from an
        ' earlier add never reach the next query through this list.
        Dim arlParams As New ArrayList
        Dim parParam As OleDbParameter
        Dim sDblQoute As String = """""" '= Two double quotes """"

        gclsDAFenvalix.mcomCommand.Parameters.Clear()

        If gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            ' The command belongs to gclsDAFenvalix and every call reuses it. Its parameters were
            ' cleared above before the connection check, so the clearing happens even when nothing
            ' is executed.
            Try
                '= Do the Replace only if there are double quotes within the text, but no pair of
                '= double quotes already, because a pair of double quotes is hard to tell apart
                '= from one added by a query using a concatenation. Only the modes that build SQL
                '= text do this; saved queries take the text through parameters exactly as given
                If NewValue(0).IndexOf(""""c) > -1 And NewValue(0).IndexOf(sDblQoute) < 0 And (DictionaryMode = DictionaryModesEnum.dmLocation Or DictionaryMode = DictionaryModesEnum.dmEvent Or DictionaryMode = DictionaryModesEnum.dmLegacySourceType Or DictionaryMode = DictionaryModesEnum.dmItemType Or DictionaryMode = DictionaryModesEnum.dmMediaType) Then
                    '= Replace any occurances of a double quote with (2) double quotes
                    '= This causes a database error when a double quote is in the working memory
                    NewValue(0) = NewValue(0).Replace("""", """""")
                End If
                ' NewValue(0) is trimmed for every mode, after the quote step, but the street name
                ' and former name in NewValue(1) and NewValue(2) are sent untrimmed. When the
                ' caller passes an array, a ParamArray receives that same array, so the rewritten
                ' text also lands in the caller's array. Example for dmEvent: ' Bob "B" ' has lone
                ' quotes, so it becomes ' Bob ""B"" ' and then 'Bob ""B""'.
                NewValue(0) = NewValue(0).Trim

                Select Case DictionaryMode
                    '= Custom entries for locations and events
                    Case DictionaryModesEnum.dmLocation
                        ' SqlTextLiteral first collapses the pairs the quote step just made and
                        ' then doubles every quote again, so the literal is the same whether or
                        ' not that step ran. Tracing Bob ""B"": collapsing gives Bob "B", doubling
                        ' gives Bob ""B"", and the statement reads Insert into tblLR(Location)
                        ' Values("Bob ""B"""). Access stores that as Bob "B".
                        Dim strInsert As String = "Insert into tblLR(Location) Values(" & SqlTextLiteral(NewValue(0)) & ")"
                        gclsDAFenvalix.SQLExecute(strInsert)
                        ' The result of SQLExecute is not read, so 1 is returned whenever the
                        ' statement raises no exception. The same holds for the tblET, tblST,
                        ' tblItemType and tblMediaType inserts.
                        lngRecordsAffected = 1
                    ' Same built-insert path as tblLR, writing the EventType column of tblET.
                    Case DictionaryModesEnum.dmEvent
                        Dim strInsert As String = "Insert into tblET(EventType) Values(" & SqlTextLiteral(NewValue(0)) & ")"
                        gclsDAFenvalix.SQLExecute(strInsert)
                        lngRecordsAffected = 1
                    Case DictionaryModesEnum.dmLegacySourceType
                        ' Each new source-type row gets Used and Tag1 set to 0 alongside its text.
                        ' tblST has no name constants, so the table and column names are written
                        ' here as literals.
                        Dim strInsert As String = "INSERT INTO tblST(SrcType,Used,Tag1) Values(" & SqlTextLiteral(NewValue(0)) & ",0,0)"
                        gclsDAFenvalix.SQLExecute(strInsert)
                        lngRecordsAffected = 1

                    ' From here on, each list's branch sends the key first and the text second to
                    ' its saved insert query. OleDb binds saved-query parameters by position
                    ' rather than by name, so it is this order, not the names, that has to line up
                    ' with the query.
                    Case DictionaryModesEnum.dmCities
                        parParam = New OleDbParameter(FieldNameToParamName(CITIES_COL_CITYID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(CITIES_COL_CITY), NewValue(0))
                        arlParams.Add(parParam)

                        ' The count SPExecute reports for the non-query run is passed straight
                        ' back as the function's result.
                        lngRecordsAffected = gclsDAFenvalix.SPExecute(CITIES_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmCountry
                        parParam = New OleDbParameter(FieldNameToParamName(COUNTRY_COL_COUNTRYID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(COUNTRY_COL_COUNTRY), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(COUNTRY_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmCounty
                        parParam = New OleDbParameter(FieldNameToParamName(COUNTY_COL_COUNTYID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(COUNTY_COL_COUNTY), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(COUNTY_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmEstablishment
                        parParam = New OleDbParameter(FieldNameToParamName(ESTABLISHMENT_COL_ID_ESTABLISHMENT_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(ESTABLISHMENT_COL_ESTABLISHMENT_NAME), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(ESTABLISHMENT_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmFarm
                        parParam = New OleDbParameter(FieldNameToParamName(FARM_COL_ID_FARM_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(FARM_COL_FARM_NAME), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(FARM_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmGiven
                        parParam = New OleDbParameter(FieldNameToParamName(GIVEN_COL_GIVENID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(GIVEN_COL_GIVEN), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(GIVEN_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmName
                        parParam = New OleDbParameter(FieldNameToParamName(NAME_COL_NAME_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(NAME_COL_NAME), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(NAME_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmNationality
                        parParam = New OleDbParameter(FieldNameToParamName(NATIONALITY_COL_ID_NATIONALITY_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(NATIONALITY_COL_NATIONALITY_NAME), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(NATIONALITY_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmOccupation
                        parParam = New OleDbParameter(FieldNameToParamName(OCCUPATION_COL_OCCUPATIONID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(OCCUPATION_COL_OCCUPATION), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(OCCUPATION_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmParish
                        parParam = New OleDbParameter(FieldNameToParamName(PARISH_COL_ID_PARISH_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(PARISH_COL_PARISH_NAME), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(PARISH_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmRole
                        parParam = New OleDbParameter(FieldNameToParamName(ROLE_COL_ROLE_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(ROLE_COL_ROLE), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(ROLE_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    ' Only the text is sent for tblRelation; the ID argument is not passed, so the
                    ' insert query receives a single parameter.
                    Case DictionaryModesEnum.dmRelationship
                        parParam = New OleDbParameter(FieldNameToParamName(RELATION_COL_RELATION), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(RELATION_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmPlace
                        parParam = New OleDbParameter(FieldNameToParamName(PLACE_COL_PLACE_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(PLACE_COL_Place), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(PLACE_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmReligion
                        parParam = New OleDbParameter(FieldNameToParamName(RELIGION_COL_RELIGIONID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(RELIGION_COL_RELIGION), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(RELIGION_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmState
                        parParam = New OleDbParameter(FieldNameToParamName(STATE_COL_STATE_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(STATE_COL_STATE), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(STATE_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmSubject
                        parParam = New OleDbParameter(FieldNameToParamName(SUBJECT_COL_SUBJECTID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(SUBJECT_COL_SUBJECT), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(SUBJECT_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmVillage
                        parParam = New OleDbParameter(FieldNameToParamName(VILLAGE_COL_VILLAGEID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(VILLAGE_COL_VILLAGE), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(VILLAGE_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmDistrict
                        parParam = New OleDbParameter(FieldNameToParamName(DISTRICT_COL_DISTRICTID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(DISTRICT_COL_DISTRICT), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(DISTRICT_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmSurname
                        parParam = New OleDbParameter(FieldNameToParamName(SURNAME_COL_SURNAMEID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(SURNAME_COL_SURNAME), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(SURNAME_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmTownship
                        parParam = New OleDbParameter(FieldNameToParamName(TOWNSHIP_COL_TOWNSHIP_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(TOWNSHIP_COL_TOWNSHIP), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(TOWNSHIP_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmType
                        parParam = New OleDbParameter(FieldNameToParamName(TYPE_COL_TYPE_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(TYPE_COL_TYPE), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(TYPE_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmBusiness
                        parParam = New OleDbParameter(FieldNameToParamName(BUSINESS_ID_COL_BUSINESS_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(BUSINESS_COL_BUSINESS_NAME), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(BUSINESS_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    ' Street names go through their own insert query, but the two parameters reuse
                    ' the tblStreet key and street column names.
                    Case DictionaryModesEnum.dmStreetName
                        parParam = New OleDbParameter(FieldNameToParamName(STREET_COL_STREET_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(STREET_COL_STREET), NewValue(0))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(STREET_NAME_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    ' Parameters go in the order key, street number, street, former street name,
                    ' taken from ID and NewValue(0) to NewValue(2). A NewValue shorter than three
                    ' throws an index error here.
                    Case DictionaryModesEnum.dmStreet
                        parParam = New OleDbParameter(FieldNameToParamName(STREET_COL_STREET_ID), ID)
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(STREET_COL_STREET_NO), NewValue(0))
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(STREET_COL_STREET), NewValue(1))
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(STREET_COL_FORMER_STREET), NewValue(2))
                        arlParams.Add(parParam)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(STREET_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    ' Item and media types are inserted with built SQL like tblLR and tblET, so
                    ' their text goes through the quote step and SqlTextLiteral. The ID argument
                    ' is not used for them.
                    Case DictionaryModesEnum.dmItemType
                        Dim strInsert As String = "Insert into tblItemType(ItemType) Values(" & SqlTextLiteral(NewValue(0)) & ")"
                        gclsDAFenvalix.SQLExecute(strInsert)
                        lngRecordsAffected = 1

                    Case DictionaryModesEnum.dmMediaType
                        Dim strInsert As String = "Insert into tblMediaType(MediaType) Values(" & SqlTextLiteral(NewValue(0)) & ")"
                        gclsDAFenvalix.SQLExecute(strInsert)
                        lngRecordsAffected = 1

                End Select
            Catch ex As Exception
                Throw ex
            End Try
        Else
            ' With no open connection nothing is executed; a message box is shown and the function
            ' falls through to return 0.
            MsgBox("Connection to DB is not open", MsgBoxStyle.Exclamation, "Error")
        End If
        Return lngRecordsAffected
    End Function

    ''' <summary>
    ''' Called only from the built-INSERT branches of DictionaryDataAdd, with text already trimmed
    ''' and possibly already quote-doubled. A Nothing Value throws a NullReferenceException.
    ''' </summary>
    Private Function SqlTextLiteral(ByVal Value As String) As String
        '= Wraps the text in double quotes, with every double quote inside it doubled
        Dim sQuote As String = ControlChars.Quote
        ' The order of the two Replace calls matters: collapsing pairs first keeps text the caller
        ' already doubled from being doubled twice. Example: a"b becomes "a""b", and a""b
        ' collapses to a"b and also becomes "a""b", so a pair typed in the input is stored as a
        ' single quote. Three quotes, a"""b, collapse to a""b and come out as "a""""b".
        Return sQuote & Value.Replace(sQuote & sQuote, sQuote).Replace(sQuote, sQuote & sQuote) & sQuote
    End Function

    ''' <summary>
    ''' Changes one existing entry and returns the count from SPExecute. Only tblStreet has a
    ''' branch, and NewValue must then hold the street number, street and former street name in
    ''' positions 0 to 2. Any other mode returns 0. Unlike DictionaryDataAdd, NewValue is a plain
    ''' array here, and no trimming or quote handling is done.
    ''' </summary>
    Public Function DictionaryDataUpdate(ByVal DictionaryMode As DictionaryModesEnum, ByVal ID As Integer, ByVal NewValue() As String) As Integer
        '= Returns the number of records that were affected
        Dim lngRecordsAffected As Integer

        Dim arlParams As New ArrayList
        Dim parParam As OleDbParameter

        gclsDAFenvalix.mcomCommand.Parameters.Clear()

        If gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            Try
                Select Case DictionaryMode
                    Case DictionaryModesEnum.dmStreet
                        parParam = New OleDbParameter(FieldNameToParamName(STREET_COL_STREET_NO), NewValue(0))
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(STREET_COL_STREET), NewValue(1))
                        arlParams.Add(parParam)

                        parParam = New OleDbParameter(FieldNameToParamName(STREET_COL_FORMER_STREET), NewValue(2))
                        arlParams.Add(parParam)

                        ' The key is added after the three texts, the reverse of the insert.
                        ' Because OleDb binds saved-query parameters by position, this order has
                        ' to stay in step with the parameter order of qryStreetUpdate.
                        parParam = New OleDbParameter(FieldNameToParamName(STREET_COL_STREET_ID), ID)
                        arlParams.Add(parParam)

                        ' The count SPExecute reports for the update is returned unchanged.
                        lngRecordsAffected = gclsDAFenvalix.SPExecute(STREET_SP_UPDATE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)
                End Select
            Catch ex As Exception
                Throw ex
            End Try
        Else
            MsgBox("Connection to DB is not open", MsgBoxStyle.Exclamation, "Error")
        End If
        Return lngRecordsAffected
    End Function

    ''' <summary>
    ''' Removes the entry whose key is ID through the list's DeleteByID saved query and returns the
    ''' count SPExecute reports. Each branch sends a single parameter. ID is a String here, unlike
    ''' the Integer key the other methods take, and it is handed to the parameter as that string
    ''' value.
    ''' </summary>
    Public Function DictionaryDataDelete(ByVal DictionaryMode As DictionaryModesEnum, ByVal ID As String) As Integer
        '= Returns the number of records that were affected
        Dim lngRecordsAffected As Integer

        Dim arlParams As New ArrayList

        gclsDAFenvalix.mcomCommand.Parameters.Clear()

        If gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            Try
                Select Case DictionaryMode
                    Case DictionaryModesEnum.dmLocation
                        ' Each delete names its one parameter with the raw column name, whereas
                        ' the add branches pass the names through FieldNameToParamName. tblLR rows
                        ' are added with built SQL but removed through the saved qryLRDeleteByID
                        ' query.
                        Dim parLocation As New OleDbParameter(LOCATION_COL_SOURCE_ID, ID)
                        arlParams.Add(parLocation)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(LOCATION_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmEvent
                        Dim parEvent As New OleDbParameter(EVENT_COL_EVENT_ID, ID)
                        arlParams.Add(parEvent)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(EVENT_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmCities
                        Dim parCities As New OleDbParameter(CITIES_COL_CITYID, ID)
                        arlParams.Add(parCities)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(CITIES_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmCountry
                        Dim parCountry As New OleDbParameter(COUNTRY_COL_COUNTRYID, ID)
                        arlParams.Add(parCountry)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(COUNTRY_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmCounty
                        Dim parCounty As New OleDbParameter(COUNTY_COL_COUNTYID, ID)
                        arlParams.Add(parCounty)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(COUNTY_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmEstablishment
                        Dim parEstablishment As New OleDbParameter(ESTABLISHMENT_COL_ID_ESTABLISHMENT_ID, ID)
                        arlParams.Add(parEstablishment)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(ESTABLISHMENT_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmFarm
                        Dim parFarm As New OleDbParameter(FARM_COL_ID_FARM_ID, ID)
                        arlParams.Add(parFarm)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(FARM_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmGiven
                        Dim parGiven As New OleDbParameter(GIVEN_COL_GIVENID, ID)
                        arlParams.Add(parGiven)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(GIVEN_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmName
                        Dim parName As New OleDbParameter(NAME_COL_NAME_ID, ID)
                        arlParams.Add(parName)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(NAME_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmNationality
                        Dim parNationality As New OleDbParameter(NATIONALITY_COL_ID_NATIONALITY_ID, ID)
                        arlParams.Add(parNationality)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(NATIONALITY_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmOccupation
                        Dim parOccupation As New OleDbParameter(OCCUPATION_COL_OCCUPATIONID, ID)
                        arlParams.Add(parOccupation)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(OCCUPATION_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmParish
                        Dim parParish As New OleDbParameter(PARISH_COL_ID_PARISH_ID, ID)
                        arlParams.Add(parParish)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(PARISH_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmRole
                        Dim parRole As New OleDbParameter(ROLE_COL_ROLE_ID, ID)
                        arlParams.Add(parRole)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(ROLE_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmRelationship
                        Dim parRelationship As New OleDbParameter(RELATION_COL_RELATION_ID, ID)
                        arlParams.Add(parRelationship)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(RELATION_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmPlace
                        Dim parPlace As New OleDbParameter(PLACE_COL_PLACE_ID, ID)
                        arlParams.Add(parPlace)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(PLACE_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmReligion
                        Dim parReligion As New OleDbParameter(RELIGION_COL_RELIGIONID, ID)
                        arlParams.Add(parReligion)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(RELIGION_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmState
                        Dim parState As New OleDbParameter(STATE_COL_STATE_ID, ID)
                        arlParams.Add(parState)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(STATE_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmSubject
                        Dim parSubject As New OleDbParameter(SUBJECT_COL_SUBJECTID, ID)
                        arlParams.Add(parSubject)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(SUBJECT_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmVillage
                        Dim parVillage As New OleDbParameter(VILLAGE_COL_VILLAGEID, ID)
                        arlParams.Add(parVillage)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(VILLAGE_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmDistrict
                        Dim parDistrict As New OleDbParameter(DISTRICT_COL_DISTRICTID, ID)
                        arlParams.Add(parDistrict)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(DISTRICT_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmSurname
                        Dim parSurname As New OleDbParameter(SURNAME_COL_SURNAMEID, ID)
                        arlParams.Add(parSurname)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(SURNAME_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmTownship
                        Dim parTownship As New OleDbParameter(TOWNSHIP_COL_TOWNSHIP_ID, ID)
                        arlParams.Add(parTownship)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(TOWNSHIP_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmType
                        Dim parType As New OleDbParameter(TYPE_COL_TYPE_ID, ID)
                        arlParams.Add(parType)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(TYPE_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmBusiness
                        Dim parBusiness As New OleDbParameter(BUSINESS_ID_COL_BUSINESS_ID, ID)
                        arlParams.Add(parBusiness)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(BUSINESS_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmStreet
                        Dim parStreet As New OleDbParameter(STREET_COL_STREET_ID, ID)
                        arlParams.Add(parStreet)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(STREET_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    ' The literal "ID" here equals ITEMTYPE_COL_ITEMTYPE_ID, and the media-type
                    ' branch below uses the same literal for MEDIATYPE_COL_MEDIATYPE_ID.
                    Case DictionaryModesEnum.dmItemType
                        Dim parItemType As New OleDbParameter("ID", ID)
                        arlParams.Add(parItemType)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(ITEMTYPE_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                    Case DictionaryModesEnum.dmMediaType
                        Dim parMediaType As New OleDbParameter("ID", ID)
                        arlParams.Add(parMediaType)

                        lngRecordsAffected = gclsDAFenvalix.SPExecute(MEDIATYPE_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, arlParams)

                End Select
            Catch ex As Exception
                Throw ex
            End Try
        Else
            MsgBox("Connection to DB is not open", MsgBoxStyle.Exclamation, "Error")
        End If
        Return lngRecordsAffected
    End Function

    ''' <summary>
    ''' Returns the whole list for one mode as a DataSet. Most lists come from their GetAll saved
    ''' query. tblSource, tblET, tblLR, tblAR and tblST are read with SQL written here, and their
    ''' first table is renamed to the list's table name. Saved-query results keep whatever table
    ''' name SPExecute gives them. There is no open-connection check, and any exception is thrown on
    ''' to the caller.
    ''' </summary>
    Public Function DictionaryDataGet(ByVal DictionaryMode As DictionaryModesEnum) As DataSet
        ' Starts as an empty DataSet, which is what a mode with no branch returns.
        Dim dtsItems As New DataSet '= Object DataSet
        Dim strQuery As String '= Object String

        Try
            ' Cleared for every mode, including the built-SQL ones, so no parameters left on the
            ' shared command by an earlier call go along with this query.
            gclsDAFenvalix.mcomCommand.Parameters.Clear()

            Select Case DictionaryMode
                Case DictionaryModesEnum.dmSource
                    '= Always reset the SOURCE_COL_SOURCE value, because 'RestoreLegacyNomenclature'
                    '= changes it when the LegacyNomenclature toggle button is pressed, which
                    '= caused a field not found error on the table tblSource
                    SOURCE_COL_SOURCE = SOURCE_COL_SRC
                    ' Ordered by key, unlike the other built lists, which sort by their text;
                    ' SourceLabel comes along as a third column.
                    strQuery = "Select SourceID, SourceTitle, SourceLabel From tblSource Order by SourceID"
                    dtsItems = gclsDAFenvalix.SQLExecute(strQuery)
                    ' Renaming the first table lets callers find the list under SOURCE_TABLE_NAME;
                    ' Tables(0) throws if SQLExecute returned a DataSet with no tables.
                    dtsItems.Tables(0).TableName = SOURCE_TABLE_NAME

                Case DictionaryModesEnum.dmEvent
                    strQuery = "Select IDET, EventType From tblET Order by EventType"
                    dtsItems = gclsDAFenvalix.SQLExecute(strQuery)
                    dtsItems.Tables(0).TableName = EVENT_TABLE_NAME

                Case DictionaryModesEnum.dmLocation

                    ' Sorted by the Location text rather than by the IDLR key.
                    strQuery = "SELECT tblLR.IDLR, tblLR.Location" & " FROM(tblLR)" & " ORDER BY tblLR.Location;"
                    dtsItems = gclsDAFenvalix.SQLExecute(strQuery)
                    dtsItems.Tables(0).TableName = LOCATION_TABLE_NAME

                    '=Repository is the City-State-Country along with the address name
                Case DictionaryModesEnum.dmRepository
                    ' Access's & treats a Null field as empty text, and TRIM trims only the ends,
                    ' so missing parts leave gaps inside. Example: AddrName Hall, City Oslo, a
                    ' Null State and Country Norway give Hall  Oslo    Norway, with four spaces
                    ' where State would be. The expression is repeated in ORDER BY because Access
                    ' SQL does not accept the Repository alias there.
                    strQuery = "SELECT tblAR.IDAR, TRIM([AddrName] & SPACE(2) & [City] & SPACE(2) & [State] & SPACE(2) & [Country]) AS Repository" & " FROM(tblAR)" & " ORDER BY TRIM([AddrName] & SPACE(2) & [City] & SPACE(2) & [State] & SPACE(2) & [Country]);"
                    dtsItems = gclsDAFenvalix.SQLExecute(strQuery)
                    dtsItems.Tables(0).TableName = REPOSITORY_TABLE_NAME

                Case DictionaryModesEnum.dmLegacySourceType
                    ' tblST has no constants, so its table name is written as a literal here, for
                    ' the query and for the renamed table, just as in the add branch.
                    strQuery = "SELECT IDST, SrcType FROM(tblST) ORDER BY SrcType"
                    dtsItems = gclsDAFenvalix.SQLExecute(strQuery)
                    dtsItems.Tables(0).TableName = "tblST"

                    'for dictionary manage records form
                Case DictionaryModesEnum.dmCities
                    ' The saved GetAll queries take no parameters, so Nothing is passed in place
                    ' of a parameter list.
                    dtsItems = gclsDAFenvalix.SPExecute(CITIES_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmCountry
                    dtsItems = gclsDAFenvalix.SPExecute(COUNTRY_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmCounty
                    dtsItems = gclsDAFenvalix.SPExecute(COUNTY_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmGiven
                    dtsItems = gclsDAFenvalix.SPExecute(GIVEN_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmSurname
                    dtsItems = gclsDAFenvalix.SPExecute(SURNAME_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                ' Lists each surname in tblPeople once; selecting the column twice gives a
                ' two-column result with the surname in both columns.
                Case DictionaryModesEnum.dmSurnamePeople

                    'there is no qrySurnamePeopleGetAll in access
                    dtsItems = gclsDAFenvalix.SQLExecute("SELECT DISTINCT Surname,Surname FROM tblPeople ORDER BY Surname")

                Case DictionaryModesEnum.dmSubject
                    dtsItems = gclsDAFenvalix.SPExecute(SUBJECT_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmVillage
                    dtsItems = gclsDAFenvalix.SPExecute(VILLAGE_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmDistrict
                    dtsItems = gclsDAFenvalix.SPExecute(DISTRICT_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmOccupation
                    dtsItems = gclsDAFenvalix.SPExecute(OCCUPATION_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmReligion
                    dtsItems = gclsDAFenvalix.SPExecute(RELIGION_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmState
                    dtsItems = gclsDAFenvalix.SPExecute(STATE_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmName
                    dtsItems = gclsDAFenvalix.SPExecute(NAME_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmStreet
                    dtsItems = gclsDAFenvalix.SPExecute(STREET_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmTownship
                    dtsItems = gclsDAFenvalix.SPExecute(TOWNSHIP_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmBusiness
                    dtsItems = gclsDAFenvalix.SPExecute(BUSINESS_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmStreetName
                    dtsItems = gclsDAFenvalix.SPExecute(STREET_NAME_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmEstablishment
                    dtsItems = gclsDAFenvalix.SPExecute(ESTABLISHMENT_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmNationality
                    dtsItems = gclsDAFenvalix.SPExecute(NATIONALITY_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmParish
                    dtsItems = gclsDAFenvalix.SPExecute(PARISH_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmFarm
                    dtsItems = gclsDAFenvalix.SPExecute(FARM_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmType
                    dtsItems = gclsDAFenvalix.SPExecute(TYPE_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmPlace
                    dtsItems = gclsDAFenvalix.SPExecute(PLACE_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmRole
                    dtsItems = gclsDAFenvalix.SPExecute(ROLE_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmRelationship
                    dtsItems = gclsDAFenvalix.SPExecute(RELATION_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmTemplate
                    dtsItems = gclsDAFenvalix.SPExecute(TEMPLATE_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmPersonalFileNumber
                    'here's an example of putting the whole SQL call into code.
                    dtsItems = gclsDAFenvalix.SQLExecute("Select DISTINCT PersonalFileID, PersonalFileID from tblDocuments order by PersonalFileID")

                ' Rows whose Year is Null or empty text are left out, and each remaining year
                ' fills both columns.
                Case DictionaryModesEnum.dmYears
                    dtsItems = gclsDAFenvalix.SQLExecute("Select DISTINCT Year, Year from tblDocuments WHERE Year IS NOT NULL AND Year<>""""" & " order by Year")

                Case DictionaryModesEnum.dmPhotoFile
                    ' Reads tblPhotoFiles rather than tblDocuments, and unlike dmYears and dmLogID
                    ' it applies no Null or empty filter.
                    dtsItems = gclsDAFenvalix.SQLExecute("Select DISTINCT PhotoFile, PhotoFile from tblPhotoFiles order by PhotoFile")

                Case DictionaryModesEnum.dmLogID
                    ' Like dmYears, this skips Null and empty SD values, and it also keeps only
                    ' documents whose DocumentTypeID is 135, 136 or 137.
                    dtsItems = gclsDAFenvalix.SQLExecute("Select DISTINCT [SD],[SD]  from tblDocuments WHERE [SD] IS NOT NULL AND [SD]<>""""" & " AND DocumentTypeID IN (135,136,137) order by [SD]")

                Case DictionaryModesEnum.dmItemType
                    dtsItems = gclsDAFenvalix.SPExecute(ITEMTYPE_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

                Case DictionaryModesEnum.dmMediaType
                    dtsItems = gclsDAFenvalix.SPExecute(MEDIATYPE_SP_GET_ALL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing)

            End Select
            ' Reached for every mode, including one with no branch, which returns the empty
            ' DataSet made at the top.
            Return dtsItems
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Looks up the text stored under one key in the chosen list. It returns an empty string when
    ''' id is zero or negative, or when the lookup gives Nothing or a Null. The key is formatted
    ''' into the SQL as a plain number. Example: id 12 with dmCities runs Select City From tblCities
    ''' Where CityID = 12 and returns that row's City.
    ''' </summary>
    Public Function GetDictString(ByVal id As Integer, ByVal DictionaryMode As DictionaryModesEnum) As String
        Dim sSelect As String = ""
        ' Checked before any SQL is built, so keys at or below zero never reach the database.
        If id <= 0 Then
            '= No ID passed, meaning no value in the string.  Return a blank string
            Return ""
        End If
        ' Each case names one list's text and key columns in SQL written out by hand rather than
        ' built from the constants above. A renamed column therefore has to be changed both here
        ' and in its constant.
        Select Case DictionaryMode
            Case DictionaryModesEnum.dmEvent
                sSelect = String.Format("Select EventType From tblET Where IDET = {0}", id.ToString)
            Case DictionaryModesEnum.dmLocation
                sSelect = String.Format("Select Location From tblLR Where IDLR = {0}", id.ToString)
            Case DictionaryModesEnum.dmCities
                sSelect = String.Format("Select City From tblCities Where CityID = {0}", id.ToString)
            Case DictionaryModesEnum.dmCountry
                sSelect = String.Format("Select Country From tblCountry Where CountryID = {0}", id.ToString)
            Case DictionaryModesEnum.dmCounty
                sSelect = String.Format("Select County From tblCounty Where CountyID = {0}", id.ToString)
            Case DictionaryModesEnum.dmGiven
                sSelect = String.Format("Select AlternateGiven From tblGiven Where GivenID = {0}", id.ToString)
            Case DictionaryModesEnum.dmSurname
                sSelect = String.Format("Select Surname From tblSurname Where SurnameID = {0}", id.ToString)
            Case DictionaryModesEnum.dmSubject
                sSelect = String.Format("Select Subject From tblSubject Where SubjectID = {0}", id.ToString)
            Case DictionaryModesEnum.dmVillage
                sSelect = String.Format("Select Village From tblVillage Where VillageID = {0}", id.ToString)
            Case DictionaryModesEnum.dmDistrict
                sSelect = String.Format("Select District From tblDistrict Where DistrictID = {0}", id.ToString)
            Case DictionaryModesEnum.dmOccupation
                sSelect = String.Format("Select Occupation From tblOccupation Where OccupationID = {0}", id.ToString)
            Case DictionaryModesEnum.dmReligion
                sSelect = String.Format("Select Religion From tblReligion Where ReligionID = {0}", id.ToString)
            Case DictionaryModesEnum.dmState
                sSelect = String.Format("Select State From tblState Where StateID = {0}", id.ToString)
            Case DictionaryModesEnum.dmName
                sSelect = String.Format("Select Name From tblName Where NameID = {0}", id.ToString)
            Case DictionaryModesEnum.dmStreet
                sSelect = String.Format("Select Street From tblStreet Where StreetID = {0}", id.ToString)
            ' dmFormerStreet and dmStreetNo read other columns of the same tblStreet row that
            ' dmStreet reads, so one StreetID yields any of the three parts.
            Case DictionaryModesEnum.dmFormerStreet
                sSelect = String.Format("Select FormerStreetName From tblStreet Where StreetID = {0}", id.ToString)
            Case DictionaryModesEnum.dmStreetNo
                sSelect = String.Format("Select StreetNo From tblStreet Where StreetID = {0}", id.ToString)
            Case DictionaryModesEnum.dmTownship
                sSelect = String.Format("Select Township From tblTownship Where TownshipID = {0}", id.ToString)
            Case DictionaryModesEnum.dmBusiness
                ' The column name is bracketed because it contains a slash and spaces.
                sSelect = String.Format("Select [Business/Organization Name] From tblBusiness Where BusinessID = {0}", id.ToString)
            Case DictionaryModesEnum.dmEstablishment
                sSelect = String.Format("Select Establishment From tblEstablishment Where EstablishmentID = {0}", id.ToString)
            Case DictionaryModesEnum.dmNationality
                sSelect = String.Format("Select Nationality From tblNationality Where NationalityID = {0}", id.ToString)
            Case DictionaryModesEnum.dmParish
                sSelect = String.Format("Select Parish From tblParish Where ParishID = {0}", id.ToString)
            Case DictionaryModesEnum.dmFarm
                sSelect = String.Format("Select Farm From tblFarm Where FarmID = {0}", id.ToString)
            Case DictionaryModesEnum.dmType
                sSelect = String.Format("Select Type From tblType Where TypeID = {0}", id.ToString)
            Case DictionaryModesEnum.dmPlace
                sSelect = String.Format("Select Place From tblPlace Where PlaceID = {0}", id.ToString)
            Case DictionaryModesEnum.dmRole
                sSelect = String.Format("Select Role From tblRole Where RoleID = {0}", id.ToString)
            Case DictionaryModesEnum.dmRelationship
                sSelect = String.Format("Select Relation From tblRelation Where RelationID = {0}", id.ToString)
            Case DictionaryModesEnum.dmItemType
                sSelect = String.Format("Select ItemType From tblItemType Where ID = {0}", id.ToString)
            Case DictionaryModesEnum.dmMediaType
                sSelect = String.Format("Select MediaType From tblMediaType Where ID = {0}", id.ToString)
        End Select

        Dim obj As Object
        ' SQLExecuteScalar returns a single value. A missing row and a Null field are both turned
        ' into an empty string below.
        obj = gclsDAFenvalix.SQLExecuteScalar(sSelect)
        ' Or evaluates both tests. IsDBNull on Nothing is False, so a missing row is caught by the
        ' second test.
        If IsDBNull(obj) Or obj Is Nothing Then
            ' Assigning to the function name sets the return value, and control then leaves
            ' through End Function with that empty string.
            GetDictString = ("")
        Else
            ' CStr also converts non-string values, so a numeric result still comes back as text.
            Return CStr(obj)
        End If

    End Function

End Class
