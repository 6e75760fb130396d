' Holds the field names of the document, source, repository and people-file-link document tables
' as string constants, along with the names of the saved queries that read and write those tables.
' It also offers two lookups that go through a caller-supplied COLEDBDataAccess. DocumentGetType
' passes a parameter list to that object's SPExecute with the by-ID document query and turns the
' first returned row into a document type. GetDocTypeName skips SPExecute and runs its own
' parameterized SELECT on the object's connection, so that connection must already be open. Both
' lookups share state only through the passed-in data access object, and both rethrow any
' exception to the caller.
Imports System.Data.OleDb

Partial Public Class CBLDoc

#Region "      Enums"


#End Region

#Region "      Constants and Variables"
    ''' <summary>
    ''' The value ends with a period, so a member name can be appended straight onto it to build a
    ''' qualified label, for example "CBLDoc." &amp; "DocumentGetType".
    ''' </summary>
    Public Const MODULE_NAME As String = "CBLDoc."


    'These modified constants should correspond to Declaration section restated here :
    Public Const DOCUMENT_MAX_ID As String = "qryDocumentsGetMaxID"

    Public Const DOCUMENT_TABLE_NAME As String = "tblDocuments"
    ''' <summary>
    ''' DocumentGetType uses this constant to build its ID parameter name, but it reads the result
    ''' columns by the literal strings "DocumentID" and "DocumentTypeID". Renaming the column means
    ''' changing both this constant and those literals.
    ''' </summary>
    Public Const DOCUMENT_COL_ID As String = "DocumentID"
    Public Const DOCUMENT_COL_PERSONAL_FILE_ID As String = "PersonalFileID"
    Public Const DOCUMENT_COL_TYPE_COUNTRY As String = "CountryType"
    ''' <summary>
    ''' The value contains '#', which Access SQL uses to delimit date literals, so any SQL text
    ''' written by hand must wrap this name in square brackets.
    ''' </summary>
    Public Const DOCUMENT_COL_ROLL As String = "Roll#"
    Public Const DOCUMENT_COL_MPUB As String = "MPub"
    ''' <summary>
    ''' Year, Month and Day share their names with Access date functions, so bracket them when they
    ''' are written into SQL text.
    ''' </summary>
    Public Const DOCUMENT_COL_YEAR As String = "Year"
    Public Const DOCUMENT_COL_MONTH As String = "Month"
    Public Const DOCUMENT_COL_DAY As String = "Day"
    Public Const DOCUMENT_COL_YEAR_PUB As String = "YearPub"
    Public Const DOCUMENT_COL_REPOS_ID As String = "RepositoryID"
    Public Const DOCUMENT_COL_STREET_ID As String = "StreetID"
    Public Const DOCUMENT_COL_CITY_ID As String = "CityID"
    Public Const DOCUMENT_COL_TOWNSHIP_ID As String = "TownshipID"
    Public Const DOCUMENT_COL_COUNTY_ID As String = "CountyID"
    Public Const DOCUMENT_COL_STATE_ID As String = "StateID"
    Public Const DOCUMENT_COL_COUNTRY_ID As String = "CountryID"
    Public Const DOCUMENT_COL_TYPE_ID As String = "TypeID"
    Public Const DOCUMENT_COL_TITLE_ID As String = "TitleID"
    Public Const DOCUMENT_COL_EVENT_ID As String = "EventID"
    ''' <summary>
    ''' This is the column that DocumentGetType returns, cast to v3DocTypeEnum, as a document's
    ''' type.
    ''' </summary>
    Public Const DOCUMENT_COL_DOC_TYPE_ID As String = "DocumentTypeID"

    ''' <summary>
    ''' Like Roll#, both Call# and #OnFormB contain '#' and need brackets in SQL text.
    ''' </summary>
    Public Const DOCUMENT_COL_CALL_NO As String = "Call#"
    Public Const DOCUMENT_COL_ED As String = "ED"
    Public Const DOCUMENT_COL_SD As String = "SD"
    Public Const DOCUMENT_COL_OS As String = "OS"
    Public Const DOCUMENT_COL_ON_FORM_B As String = "#OnFormB"
    Public Const DOCUMENT_COL_HEAD As String = "Head"
    Public Const DOCUMENT_COL_ALL As String = "All"
    ''' <summary>
    ''' Five numbered place-ID columns, Place1ID through Place5ID, exist side by side. Any code that
    ''' walks them must cover all five.
    ''' </summary>
    Public Const DOCUMENT_COL_PLACE_1 As String = "Place1ID"
    Public Const DOCUMENT_COL_PLACE_2 As String = "Place2ID"
    Public Const DOCUMENT_COL_PLACE_3 As String = "Place3ID"
    Public Const DOCUMENT_COL_PLACE_4 As String = "Place4ID"
    Public Const DOCUMENT_COL_PLACE_5 As String = "Place5ID"
    ''' <summary>
    ''' Ten free-form extra columns are numbered 1 to 10. Their names have no separator before the
    ''' number, so Extra10 is not a prefix match for Extra1.
    ''' </summary>
    Public Const DOCUMENT_COL_EXTRA_1 As String = "Extra1"
    Public Const DOCUMENT_COL_EXTRA_2 As String = "Extra2"
    Public Const DOCUMENT_COL_EXTRA_3 As String = "Extra3"
    Public Const DOCUMENT_COL_EXTRA_4 As String = "Extra4"
    Public Const DOCUMENT_COL_EXTRA_5 As String = "Extra5"
    Public Const DOCUMENT_COL_EXTRA_6 As String = "Extra6"
    Public Const DOCUMENT_COL_EXTRA_7 As String = "Extra7"
    Public Const DOCUMENT_COL_EXTRA_8 As String = "Extra8"
    Public Const DOCUMENT_COL_EXTRA_9 As String = "Extra9"
    Public Const DOCUMENT_COL_EXTRA_10 As String = "Extra10"
    Public Const DOCUMENT_COL_FHL As String = "FHL"
    Public Const DOCUMENT_COL_ITEM As String = "Item"
    Public Const DOCUMENT_COL_DESC As String = "Description"
    Public Const DOCUMENT_COL_FILE As String = "File"
    Public Const DOCUMENT_COL_FILE_TYPE As String = "FileType"

    ''' <summary>
    ''' These field names contain spaces, as do the ones from Other Buildings/Features through Time
    ''' period further down, so SQL text must bracket them, e.g. [Historic Name].
    ''' </summary>
    Public Const DOCUMENT_COL_HIST_NAME As String = "Historic Name"
    Public Const DOCUMENT_COL_OTHER_NAME As String = "Other Name"
    Public Const DOCUMENT_COL_HIST_FUNC As String = "Historic Function"
    Public Const DOCUMENT_COL_CURR_FUNC As String = "Current Function"

    Public Const DOCUMENT_COL_OWNERSHIP As String = "Ownership"
    Public Const DOCUMENT_COL_FOUNDATION As String = "Foundation"
    Public Const DOCUMENT_COL_WALLS As String = "Walls"
    Public Const DOCUMENT_COL_ROOF As String = "Roof"
    Public Const DOCUMENT_COL_OTHER As String = "Other"
    ''' <summary>
    ''' The slash in this name also requires brackets in any hand-written Access SQL.
    ''' </summary>
    Public Const DOCUMENT_COL_OTHER_FEATURES As String = "Other Buildings/Features"
    Public Const DOCUMENT_COL_HISTORY As String = "History"
    Public Const DOCUMENT_COL_MAPS As String = "Maps"
    Public Const DOCUMENT_COL_TITLE_SEARCH As String = "Title Search"
    Public Const DOCUMENT_COL_ORIGINAL_OWNER As String = "Original Owner"
    Public Const DOCUMENT_COL_HIST_SIGN As String = "Historical Significance"
    Public Const DOCUMENT_COL_SIGN_STATEMENT As String = "Significance Statement"
    Public Const DOCUMENT_COL_SEARCH_OBJECTIVE As String = "Search Objective"
    Public Const DOCUMENT_COL_TIME_PERIOD As String = "Time period"
    Public Const DOCUMENT_COL_RESULTS As String = "Results"

    ''' <summary>
    ''' The audit column names UpdateDate and UpdatedBy are the same strings as
    ''' SOURCE_COL_UPDATE_DATE, SOURCE_COL_UPDATEBY and the PFL_DOCUMENTS update columns, so the
    ''' same two names appear in every table defined here.
    ''' </summary>
    Public Const DOCUMENT_COL_UPDATE_DATE As String = "UpdateDate"
    Public Const DOCUMENT_COL_UPDATED_BY As String = "UpdatedBy"

    ''' <summary>
    ''' The DOCUMENT_SP_ values are query names passed by name to COLEDBDataAccess.SPExecute, the
    ''' way DocumentGetType does with DOCUMENT_SP_GET_BY_ID. Each one must match a saved query
    ''' exactly.
    ''' </summary>
    Public Const DOCUMENT_SP_INSERT As String = "qryDocumentsInsert"
    Public Const DOCUMENT_SP_UPDATE As String = "qryDocumentsUpdate"
    Public Const DOCUMENT_SP_DELETE As String = "qryDocumentsDeleteByID"
    ''' <summary>
    ''' GET_ALL and GET_ALL_RANGE both select by document type ID. The Range variant's extra
    ''' parameters are defined by the saved query, not here.
    ''' </summary>
    Public Const DOCUMENT_SP_GET_ALL As String = "qryDocumentsGetByDocTypeID"
    Public Const DOCUMENT_SP_GET_ALL_RANGE As String = "qryDocumentsGetByDocTypeIDRange"
    ''' <summary>
    ''' DocumentGetType calls this query with a single parameter built from DOCUMENT_COL_ID and
    ''' reads only the first row it returns.
    ''' </summary>
    Public Const DOCUMENT_SP_GET_BY_ID As String = "qryDocumentsGetByID"
    ''' <summary>
    ''' This holds the same query name as DOCUMENT_MAX_ID, so either constant reaches the same
    ''' query. Editing only one of them makes them point at different queries.
    ''' </summary>
    Public Const DOCUMENT_SP_GET_MAX_ID As String = "qryDocumentsGetMaxID"

    ''' <summary>
    ''' These detail queries work on people-file-link document records. The insert and update names
    ''' are the same strings as PFL_DOCUMENTS_INSERT and PFL_DOCUMENTS_UPDATE below, while the
    ''' delete name here is not the same as PFL_DOCUMENTS_DELETE.
    ''' </summary>
    Public Const DOCUMENT_DETAIL_SP_GET_BY_ID As String = "qryPeopleFileLinkDocumentDetailGetByDocID"
    Public Const DOCUMENT_DETAIL_SP_INSERT As String = "qryPeopleFileLinkDocumentInsert"
    Public Const DOCUMENT_DETAIL_SP_UPDATE As String = "qryPeopleFileLinkDocumentUpdate"
    Public Const DOCUMENT_DETAIL_SP_DELETE As String = "qryPeopleFileLinkFORCensusDelete"

    ''' <summary>
    ''' Eight per-country census queries, each marked by a code in its name, sit beside one
    ''' census-substitute query. Each is a separate saved query, so adding a country means adding
    ''' both a query and a constant.
    ''' </summary>
    Public Const DOCUMENT_SP_GET_ALL_CENSUS_SUBST As String = "qryDocumentsCensusSubstGetAll"
    Public Const DOCUMENT_SP_GET_UK_CENSUSES As String = "qryDocumentsGetUKCensuses"
    Public Const DOCUMENT_SP_GET_FR_CENSUSES As String = "qryDocumentsGetFRCensuses"
    Public Const DOCUMENT_SP_GET_GR_CENSUSES As String = "qryDocumentsGetGRCensuses"
    Public Const DOCUMENT_SP_GET_IR_CENSUSES As String = "qryDocumentsGetIRCensuses"
    Public Const DOCUMENT_SP_GET_NRW_CENSUSES As String = "qryDocumentsGetNRWCensuses"
    Public Const DOCUMENT_SP_GET_CAN_CENSUSES As String = "qryDocumentsGetCANCensuses"
    Public Const DOCUMENT_SP_GET_US_CENSUSES As String = "qryDocumentsGetUSCensuses"
    Public Const DOCUMENT_SP_GET_GEN_CENSUSES As String = "qryDocumentsGetGENCensuses"

    ''' <summary>
    ''' These three queries return broader lists: every image document, every census, and the
    ''' general document set.
    ''' </summary>
    Public Const DOCUMENT_SP_GET_ALL_IMAGES As String = "qryDocumentsGetImagesAll"
    Public Const DOCUMENT_SP_GET_ALL_CENSUSES As String = "qryAllCensusGet"
    Public Const DOCUMENT_SP_GET_DOCUMENTS As String = "qryDocumentsDocumentsGetAll"


    '-- Source Table Definition ---
    '------------------------------

    Public Const SOURCE_TABLE_NAME As String = "tblSource"

    ''' <summary>
    ''' The SOURCE_COL_ IDs for city, state, country and document type use the same field names as
    ''' the matching tblDocuments columns. Code that reads both tables into one row set has to tell
    ''' them apart by table.
    ''' </summary>
    Public Const SOURCE_COL_SOURCEID As String = "SourceID"
    Public Const SOURCE_COL_LEGACYID As String = "LegacyID"
    Public Const SOURCE_COL_CITYID As String = "CityID"
    Public Const SOURCE_COL_STATEID As String = "StateID"
    Public Const SOURCE_COL_COUNTRYID As String = "CountryID"
    Public Const SOURCE_COL_DOCUMENT_TYPEID As String = "DocumentTypeID"

    Public Const SOURCE_COL_UPDATE_DATE As String = "UpdateDate"
    Public Const SOURCE_COL_UPDATEBY As String = "UpdatedBy"

    ''' <summary>
    ''' This holds the same string as SOURCE_COL_LEGACYID and is the field used with the
    ''' get-by-legacy-ID source query.
    ''' </summary>
    Public Const LEGACY_COL_SOURCEID As String = "LegacyID"

    'these values shuld correspond to Declaration section
    Public Const FENVALIX_SOURCE_SP_GET_SOURCES As String = "qrySourceGetAll"
    ''' <summary>
    ''' The three source list queries differ only in name: plain, with sync, and ordered by label.
    ''' Callers pick one by constant.
    ''' </summary>
    Public Const FENVALIX_SOURCE_SP_GET_SOURCES_SYNC As String = "qrySourceGetAllwithSync"
    Public Const FENVALIX_SOURCE_SP_GET_SOURCES_LABEL As String = "qrySourceGetAllOrderLabel"
    Public Const FENVALIX_SOURCE_SP_INSERT As String = "qrySourceInsert"
    Public Const FENVALIX_SOURCE_SP_UPDATE As String = "qrySourceUpdate"
    Public Const FENVALIX_SOURCE_SP_DELETE As String = "qrySourceDeleteByID"
    Public Const FENVALIX_SOURCE_SP_GET_ALL As String = "qrySourceGetByDocTypeID"
    Public Const FENVALIX_SOURCE_SP_GET_BY_ID As String = "qrySourceGetByID"
    ''' <summary>
    ''' This fetches a source by its LegacyID value instead of by SourceID.
    ''' </summary>
    Public Const FENVALIX_SOURCE_SP_GET_BY_LEGACYID As String = "qrySourceGetByLegacyID"
    Public Const FENVALIX_SOURCE_SP_GET_MAX_ID As String = "qrySourceGetMaxID"

    'Fields that are different from tblDataSources
    Public Const SOURCE_COL_YEAR As String = "Year"
    Public Const SOURCE_COL_EDITION_NUMBER As String = "EditionNumber"
    Public Const SOURCE_COL_VOLUME_NUMBER As String = "VolumeNumber"
    Public Const SOURCE_COL_NUMBER_OFVOLUMES As String = "NumberOfVolumes"
    Public Const SOURCE_COL_REPRINT_YEAR As String = "ReprintYear"
    Public Const SOURCE_COL_COST As String = "Cost"
    Public Const SOURCE_COL_DIGITAL_FILE As String = "DigitalFile"
    Public Const SOURCE_COL_SOURCE_LABEL As String = "SourceLabel"
    Public Const SOURCE_COL_SOURCE_LOCATION As String = "SourceLocation"
    Public Const SOURCE_COL_CD_PUBLISHERID As String = "CDPublisherID"
    Public Const SOURCE_COL_CD_CALL_NUMBER As String = "CDCallNumber"
    Public Const SOURCE_COL_CD_ITEM_NUMBER As String = "CDItemNumber"
    Public Const SOURCE_COL_CD_PUBL_YEAR As String = "CDPublYear"
    Public Const SOURCE_COL_PERSON_NAME As String = "PersonName"
    Public Const SOURCE_COL_CERTIFICATE_NUMBER As String = "CertificateNumber"
    Public Const SOURCE_COL_LOCATION As String = "Location"
    Public Const SOURCE_COL_ARTICLE_TITLE As String = "ArticleTitle"
    Public Const SOURCE_COL_ARTICLE_AUTHOR As String = "ArticleAuthorID"
    Public Const SOURCE_COL_PUBL_MONTH As String = "PublMonth"
    Public Const SOURCE_COL_PUBL_DAY As String = "PublDay"
    Public Const SOURCE_COL_ITEM_NUMBER As String = "ItemNumber"
    Public Const SOURCE_COL_FILE_NUMBER As String = "FileNumber"
    Public Const SOURCE_COL_COLLECTION_NUMBER As String = "CollectionNumber"
    Public Const SOURCE_COL_FILE_OR_COLLECTION_NAME As String = "FileOrCollectionName"
    Public Const SOURCE_COL_DOWNLOAD_DATE As String = "DownloadDate"
    ''' <summary>
    ''' The Src-prefixed names and the p/f/t-prefixed copies of SrcNote and SrcText are separate
    ''' columns. Each constant must match its field name exactly, including case-sensitive lookups
    ''' in code that compares names.
    ''' </summary>
    Public Const SOURCE_COL_IDSR As String = "IDSR"
    Public Const SOURCE_COL_SRCNAME As String = "SrcName"
    Public Const SOURCE_COL_SRCTITLE As String = "SrcTitle"
    Public Const SOURCE_COL_SRCAUTHOR As String = "SrcAuthor"
    Public Const SOURCE_COL_SRCPUBL As String = "SrcPubl"
    Public Const SOURCE_COL_SRCTEXT As String = "SrcText"
    Public Const SOURCE_COL_SRCNOTE As String = "SrcNote"
    Public Const SOURCE_COL_SRCTAG As String = "SrcTag"
    Public Const SOURCE_COL_SRCMPUB As String = "SrcMPub"
    Public Const SOURCE_COL_SRCROLLNUM As String = "SrcRollNum"
    Public Const SOURCE_COL_SRCEXCLUDE As String = "SrcExclude"
    Public Const SOURCE_COL_IDST As String = "IDST"
    Public Const SOURCE_COL_USED As String = "Used"
    Public Const SOURCE_COL_PSRCNOTE As String = "pSrcNote"
    Public Const SOURCE_COL_FSRCNOTE As String = "fSrcNote"
    Public Const SOURCE_COL_TSRCNOTE As String = "tSrcNote"
    Public Const SOURCE_COL_PSRCTEXT As String = "pSrcText"
    Public Const SOURCE_COL_FSRCTEXT As String = "fSrcText"
    Public Const SOURCE_COL_TSRCTEXT As String = "tSrcText"
    ''' <summary>
    ''' This holds the same string as REPOS_COL_IDAR, so a row that joins the source and repository
    ''' tables can carry two IDAR columns.
    ''' </summary>
    Public Const SOURCE_COL_IDAR As String = "IDAR"
    Public Const SOURCE_COL_ENTEREDSD As String = "EnteredSD"
    Public Const SOURCE_COL_ENTEREDD As String = "EnteredD"
    Public Const SOURCE_COL_FILINGREF As String = "FilingRef"
    Public Const SOURCE_COL_SRCCALLNUM As String = "SrcCallNum"
    Public Const SOURCE_COL_VERIFIED As String = "Verified"
    Public Const SOURCE_COL_PUBLISHED As String = "Published"
    Public Const SOURCE_COL_IDLR As String = "IDLR"      'Link to Document type
    Public Const SOURCE_COL_BULKCAPTURE As String = "BulkCapture"
    Public Const SOURCE_COL_CREDITLINE As String = "CreditLine"
    Public Const SOURCE_COL_URL As String = "URL"
    '---tblDataRepos-----

    Public Const FENVALIX_REPOS_SP_GET_BY_ID As String = "qryReposGetByID"
    ''' <summary>
    ''' The repository queries cover get-by-ID, insert, update and delete by ID. The REPOS_COL_
    ''' names below are their field names.
    ''' </summary>
    Public Const FENVALIX_REPOS_SP_INSERT As String = "qryReposInsert"
    Public Const FENVALIX_REPOS_SP_UPDATE As String = "qryReposUpdate"
    Public Const FENVALIX_REPOS_SP_DELETE As String = "qryReposDeleteByID"

    'define Field name consts for tblDataRepos
    Public Const REPOS_COL_IDAR As String = "IDAR"
    ''' <summary>
    ''' These address and contact columns are plain field names with no special characters, so they
    ''' need no brackets in SQL.
    ''' </summary>
    Public Const REPOS_COL_AddrName As String = "AddrName"
    Public Const REPOS_COL_Address1 As String = "Address1"
    Public Const REPOS_COL_Address2 As String = "Address2"
    Public Const REPOS_COL_City As String = "City"
    Public Const REPOS_COL_State As String = "State"
    Public Const REPOS_COL_ZipCode As String = "ZipCode"
    Public Const REPOS_COL_Country As String = "Country"
    Public Const REPOS_COL_Phone1 As String = "Phone1"
    Public Const REPOS_COL_Phone2 As String = "Phone2"
    Public Const REPOS_COL_Email As String = "Email"
    Public Const REPOS_COL_HomePage As String = "HomePage"
    Public Const REPOS_COL_AddrNotes As String = "AddrNotes"

    'define Field name constants for tblPeopleFileLinkDocument 
    Public Const PFL_DOCUMENTS_COL_ID As String = "ID"
    ''' <summary>
    ''' These people-file-link document columns tie a person record to a document through PersonID
    ''' and DocumentID, with DocumentTypeID carried on the same row.
    ''' </summary>
    Public Const PFL_DOCUMENTS_COL_PERSONID As String = "PersonID"
    Public Const PFL_DOCUMENTS_COL_DOCUMENTID As String = "DocumentID"
    Public Const PFL_DOCUMENTS_COL_DOCUMENTTYPEID As String = "DocumentTypeID"
    Public Const PFL_DOCUMENTS_COL_SPOUSEID As String = "SpouseID"
    Public Const PFL_DOCUMENTS_COL_PARENTS_MOTHERID As String = "Parents_MotherID"
    Public Const PFL_DOCUMENTS_COL_PARENTSID As String = "ParentsID"
    Public Const PFL_DOCUMENTS_COL_OTHERDATE As String = "Otherdate"
    Public Const PFL_DOCUMENTS_COL_OCCUPATIONID As String = "OccupationID"
    ''' <summary>
    ''' The constant holds the bare word, so any SQL written by hand must use it as [Primary].
    ''' </summary>
    Public Const PFL_DOCUMENTS_COL_PRIMARY As String = "Primary"  'watch out, this is an Access reserved word
    Public Const PFL_DOCUMENTS_COL_ROLEID As String = "RoleID"
    Public Const PFL_DOCUMENTS_COL_PLACEID As String = "PlaceID"
    Public Const PFL_DOCUMENTS_COL_STATEID As String = "StateID"
    Public Const PFL_DOCUMENTS_COL_PARISHID As String = "ParishID"
    Public Const PFL_DOCUMENTS_COL_CITYID As String = "CityID"
    ''' <summary>
    ''' TownShipID and TwspID are two separate constants with different field names. Reading one
    ''' does not fill the other.
    ''' </summary>
    Public Const PFL_DOCUMENTS_COL_TOWNSHIPID As String = "TownShipID"
    Public Const PFL_DOCUMENTS_COL_TWSPID As String = "TwspID"
    Public Const PFL_DOCUMENTS_COL_COUNTYID As String = "CountyID"
    Public Const PFL_DOCUMENTS_COL_COUNTRYID As String = "CountryID"
    ''' <summary>
    ''' StreetNo and Street# are distinct columns. The second one contains '#' and must be bracketed
    ''' in SQL text.
    ''' </summary>
    Public Const PFL_DOCUMENTS_COL_STREETNO As String = "StreetNo"
    Public Const PFL_DOCUMENTS_COL_STREETNO2 As String = "Street#"
    Public Const PFL_DOCUMENTS_COL_STREETID As String = "StreetID"
    Public Const PFL_DOCUMENTS_COL_YEAR As String = "Year"
    Public Const PFL_DOCUMENTS_COL_MONTHID As String = "MonthID"
    Public Const PFL_DOCUMENTS_COL_DAY As String = "Day"
    Public Const PFL_DOCUMENTS_COL_AGE As String = "Age"
    Public Const PFL_DOCUMENTS_COL_SEX As String = "Sex"
    Public Const PFL_DOCUMENTS_COL_REMARKS As String = "Remarks"
    Public Const PFL_DOCUMENTS_COL_GIVENID As String = "GivenID"
    Public Const PFL_DOCUMENTS_COL_SURNAMEID As String = "SurnameID"
    Public Const PFL_DOCUMENTS_COL_PAGE As String = "Page"
    Public Const PFL_DOCUMENTS_COL_LEGITIMATE As String = "Legitimate"
    Public Const PFL_DOCUMENTS_COL_STILLBORN As String = "Stillborn"
    Public Const PFL_DOCUMENTS_COL_DEAD As String = "Dead"
    Public Const PFL_DOCUMENTS_COL_MINDUSTRY As String = "MIndustry"
    Public Const PFL_DOCUMENTS_COL_OCCUPATION_MOTHERID As String = "Occupation_MotherID"
    Public Const PFL_DOCUMENTS_COL_MAGE As String = "MAge"
    Public Const PFL_DOCUMENTS_COL_MCOLOR As String = "MColor"
    Public Const PFL_DOCUMENTS_COL_FCOLOR As String = "FColor"
    ''' <summary>
    ''' The stored names here are spelled with _MatherID, unlike Parents_MotherID and
    ''' Occupation_MotherID. Field lookups must use these strings exactly as they are.
    ''' </summary>
    Public Const PFL_DOCUMENTS_COL_STATE_MATHERID As String = "State_MatherID"
    Public Const PFL_DOCUMENTS_COL_PARISH_MATHERID As String = "Parish_MatherID"
    Public Const PFL_DOCUMENTS_COL_COUNTY_MATHERID As String = "County_MatherID"
    Public Const PFL_DOCUMENTS_COL_TOWNSHIP_MATHERID As String = "TownShip_MatherID"
    Public Const PFL_DOCUMENTS_COL_CITY_MATHERID As String = "City_MatherID"
    Public Const PFL_DOCUMENTS_COL_COUNTRY_MATHERID As String = "Country_MatherID"
    Public Const PFL_DOCUMENTS_COL_MOTHERSTREETNO As String = "MotherStreetNo"
    Public Const PFL_DOCUMENTS_COL_STREET_MATHERID As String = "Street_MatherID"
    Public Const PFL_DOCUMENTS_COL_BIRTHORDER As String = "BirthOrder"
    Public Const PFL_DOCUMENTS_COL_NOBORN As String = "Noborn"
    Public Const PFL_DOCUMENTS_COL_TIME As String = "Time"
    Public Const PFL_DOCUMENTS_COL_INDUSTRY As String = "Industry"
    Public Const PFL_DOCUMENTS_COL_PHYSADD As String = "Physadd"
    Public Const PFL_DOCUMENTS_COL_PHYSICIANID As String = "PhysicianID"
    Public Const PFL_DOCUMENTS_COL_INFORMANTADD As String = "Informantadd"
    Public Const PFL_DOCUMENTS_COL_INFORMANTID As String = "InformantID"
    Public Const PFL_DOCUMENTS_COL_MBIRTHPLACE As String = "MBirthPlace"
    Public Const PFL_DOCUMENTS_COL_FBIRTHPLACE As String = "FBirthPlace"
    Public Const PFL_DOCUMENTS_COL_LIVING As String = "Living"
    Public Const PFL_DOCUMENTS_COL_COLOR As String = "Color"
    Public Const PFL_DOCUMENTS_COL_OCCUPATION_FATHERID As String = "Occupation_FatherID"
    ''' <summary>
    ''' The father-side location and occupation columns mirror the mother-side set. Each one is a
    ''' separate field with its own constant.
    ''' </summary>
    Public Const PFL_DOCUMENTS_COL_STATE_FATHERID As String = "State_FatherID"
    Public Const PFL_DOCUMENTS_COL_PARISH_FATHERID As String = "Parish_FatherID"
    Public Const PFL_DOCUMENTS_COL_CITY_FATHERID As String = "City_FatherID"
    Public Const PFL_DOCUMENTS_COL_TOWNSHIP_FATHERID As String = "TownShip_FatherID"
    Public Const PFL_DOCUMENTS_COL_COUNTY_FATHERID As String = "County_FatherID"
    Public Const PFL_DOCUMENTS_COL_COUNTRY_FATHERID As String = "Country_FatherID"
    Public Const PFL_DOCUMENTS_COL_STREET_FATHERID As String = "Street_FatherID"
    Public Const PFL_DOCUMENTS_COL_BURIALADDRESS As String = "BurialAddress"
    Public Const PFL_DOCUMENTS_COL_CREMATED As String = "Cremated"
    Public Const PFL_DOCUMENTS_COL_INJURY As String = "Injury"
    Public Const PFL_DOCUMENTS_COL_DURATION As String = "Duration"
    Public Const PFL_DOCUMENTS_COL_CONTRIBUTORY As String = "Contributory"
    Public Const PFL_DOCUMENTS_COL_SSN As String = "SSN"
    Public Const PFL_DOCUMENTS_COL_UADDRESS As String = "Uaddress"
    Public Const PFL_DOCUMENTS_COL_UNDERTAKERID As String = "UndertakerID"
    Public Const PFL_DOCUMENTS_COL_BURIALDATE As String = "BurialDate"
    Public Const PFL_DOCUMENTS_COL_BURIALID As String = "BurialID"
    Public Const PFL_DOCUMENTS_COL_CAUSE As String = "Cause"
    Public Const PFL_DOCUMENTS_COL_BIRTHPLACE As String = "BirthPlace"
    Public Const PFL_DOCUMENTS_COL_MARITAL As String = "Marital"
    Public Const PFL_DOCUMENTS_COL_BIRTHDATE As String = "Birthdate"
    Public Const PFL_DOCUMENTS_COL_DESCRIPTION As String = "Description"
    Public Const PFL_DOCUMENTS_COL_RANGE As String = "Range"
    Public Const PFL_DOCUMENTS_COL_SECTION As String = "Section"
    Public Const PFL_DOCUMENTS_COL_TOWNSHIPNO As String = "TownshipNo"
    Public Const PFL_DOCUMENTS_COL_SIZE As String = "Size"
    Public Const PFL_DOCUMENTS_COL_COST As String = "Cost"
    Public Const PFL_DOCUMENTS_COL_AKA As String = "AKA"
    Public Const PFL_DOCUMENTS_COL_RESIDENCE As String = "Residence"
    Public Const PFL_DOCUMENTS_COL_KINID As String = "KinID"
    Public Const PFL_DOCUMENTS_COL_SHIPMENT As String = "Shipment"
    Public Const PFL_DOCUMENTS_COL_GRAVE As String = "Grave"
    Public Const PFL_DOCUMENTS_COL_LOTNO As String = "LotNo"
    Public Const PFL_DOCUMENTS_COL_FUNERAL As String = "Funeral"
    Public Const PFL_DOCUMENTS_COL_BILLADD As String = "Billadd"
    Public Const PFL_DOCUMENTS_COL_BILLPAYERID As String = "BillPayerID"
    Public Const PFL_DOCUMENTS_COL_DEATHPLACE As String = "DeathPlace"
    Public Const PFL_DOCUMENTS_COL_DEATHDATE As String = "Deathdate"
    Public Const PFL_DOCUMENTS_COL_RITE As String = "Rite"
    Public Const PFL_DOCUMENTS_COL_MARRIAGENO As String = "MarriageNo"
    Public Const PFL_DOCUMENTS_COL_PETITION As String = "Petition"
    Public Const PFL_DOCUMENTS_COL_CERTIFICATE As String = "Certificate"
    Public Const PFL_DOCUMENTS_COL_NATIONALITY As String = "NationalityID"
    Public Const PFL_DOCUMENTS_COL_WEIGHT As String = "Weight"
    Public Const PFL_DOCUMENTS_COL_HEIGHT As String = "Height"
    Public Const PFL_DOCUMENTS_COL_HAIR As String = "Hair"
    Public Const PFL_DOCUMENTS_COL_EYE As String = "Eye"
    Public Const PFL_DOCUMENTS_COL_COMPLEXION As String = "Complexion"
    Public Const PFL_DOCUMENTS_COL_MARKS As String = "Marks"
    Public Const PFL_DOCUMENTS_COL_COURTID As String = "CourtID"
    Public Const PFL_DOCUMENTS_COL_COUNTRY_2ID As String = "Country_2ID"
    Public Const PFL_DOCUMENTS_COL_M As String = "M"
    Public Const PFL_DOCUMENTS_COL_BAGGAGE As String = "Baggage"
    Public Const PFL_DOCUMENTS_COL_DIED As String = "Died"
    Public Const PFL_DOCUMENTS_COL_LINE As String = "Line"
    Public Const PFL_DOCUMENTS_COL_CABIN As String = "Cabin"
    Public Const PFL_DOCUMENTS_COL_US As String = "US"
    Public Const PFL_DOCUMENTS_COL_CITY_3ID As String = "City_3ID"
    Public Const PFL_DOCUMENTS_COL_MARK As String = "Mark"
    Public Const PFL_DOCUMENTS_COL_INCH As String = "Inch"
    Public Const PFL_DOCUMENTS_COL_CRIPPLED As String = "Crippled"
    Public Const PFL_DOCUMENTS_COL_PREVIOUSLYDEPORTED As String = "PreviouslyDeported"
    Public Const PFL_DOCUMENTS_COL_OVERTHROW As String = "Overthrow"
    Public Const PFL_DOCUMENTS_COL_CITIZEN As String = "Citizen"
    Public Const PFL_DOCUMENTS_COL_ANARCHY As String = "Anarchy"
    Public Const PFL_DOCUMENTS_COL_POLY As String = "Poly"
    Public Const PFL_DOCUMENTS_COL_PRISON As String = "Prison"
    Public Const PFL_DOCUMENTS_COL_JOINING As String = "Joining"
    Public Const PFL_DOCUMENTS_COL_CITY_2ID As String = "City_2ID"
    Public Const PFL_DOCUMENTS_COL_LANGUAGE As String = "Language"
    Public Const PFL_DOCUMENTS_COL_COMPLEX As String = "Complex"
    Public Const PFL_DOCUMENTS_COL_FH As String = "FH"
    Public Const PFL_DOCUMENTS_COL_FEET As String = "Feet"
    Public Const PFL_DOCUMENTS_COL_PASSAGE As String = "Passage"
    Public Const PFL_DOCUMENTS_COL_WRITE As String = "Write"
    Public Const PFL_DOCUMENTS_COL_READ As String = "Read"
    Public Const PFL_DOCUMENTS_COL_TICKET As String = "Ticket"
    Public Const PFL_DOCUMENTS_COL_MONEY As String = "Money"
    Public Const PFL_DOCUMENTS_COL_TAX As String = "Tax"
    Public Const PFL_DOCUMENTS_COL_HOME As String = "Home"
    Public Const PFL_DOCUMENTS_COL_HEALTH As String = "Health"
    ''' <summary>
    ''' Left, like Time and Year, is also the name of an Access built-in function, so bracket it in
    ''' hand-written SQL.
    ''' </summary>
    Public Const PFL_DOCUMENTS_COL_LEFT As String = "Left"
    Public Const PFL_DOCUMENTS_COL_DYEAR As String = "Dyear"
    Public Const PFL_DOCUMENTS_COL_MONTH_DIEDID As String = "Month_DiedID"
    Public Const PFL_DOCUMENTS_COL_DDAY As String = "Dday"
    Public Const PFL_DOCUMENTS_COL_ISSUED As String = "Issued"
    Public Const PFL_DOCUMENTS_COL_BENEFIT As String = "Benefit"
    Public Const PFL_DOCUMENTS_COL_UPDATEDATE As String = "UpdateDate"
    Public Const PFL_DOCUMENTS_COL_UPDATEBY As String = "UpdatedBy"

    ''' <summary>
    ''' Friend constants are visible only inside this assembly, unlike the Public ones above.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_TABLE_NAME As String = "tblPeopleFileLinkDocument"
    ''' <summary>
    ''' PFL_DOCUMENTS_INSERT and PFL_DOCUMENTS_UPDATE hold the same query names as
    ''' DOCUMENT_DETAIL_SP_INSERT and DOCUMENT_DETAIL_SP_UPDATE, so calls through either constant
    ''' reach the same query.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_INSERT As String = "qryPeopleFileLinkDocumentInsert"
    Friend Const PFL_DOCUMENTS_GET_BY_DOC_ID As String = "qryPeopleFileLinkDocumentGetByDocID"
    ''' <summary>
    ''' This delete query name is not the same as DOCUMENT_DETAIL_SP_DELETE. The two constants reach
    ''' different queries.
    ''' </summary>
    Friend Const PFL_DOCUMENTS_DELETE As String = "qryPeopleFileLinkDocumentDelete"
    Friend Const PFL_DOCUMENTS_UPDATE As String = "qryPeopleFileLinkDocumentUpdate"

    Friend Const PFL_BUSINESS_UPDATE As String = "qryBusinessFileLinkDetalUpdate"     ' note slight name diff from one above

    ''' <summary>
    ''' This shares the "Detal" spelling with PFL_BUSINESS_UPDATE, and it must match the saved query
    ''' name character for character.
    ''' </summary>
    Friend Const PFL_BUSINESS_GET_BY_ID As String = "qryBusinessFileLinkDetalGetByID"
#End Region


#Region "     Public Procedures"

    ''' <summary>
    ''' Looks up one document by ID and returns its type. If no row comes back, it returns
    ''' dtNothing. Otherwise the first row's DocumentTypeID is returned, with a null value becoming
    ''' 0. The daFenvalix command's parameters are reset along the way.
    ''' </summary>
    Public Function DocumentGetType(ByVal DocumentID As Integer, ByVal daFenvalix As COLEDBDataAccess) As v3DocTypeEnum

        Try
            ' coll carries the OleDbParameter objects that SPExecute receives for this call. Here
            ' there is only one.
            Dim coll = New ArrayList
            ' Parameters already on daFenvalix's shared command are cleared before this call's own
            ' list is passed to SPExecute.
            daFenvalix.mcomCommand.Parameters.Clear()
            ' The parameter name comes from MCommon.FieldNameToParamName applied to "DocumentID",
            ' and the value is the caller's DocumentID.
            Dim param = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName(DOCUMENT_COL_ID), DocumentID)
            coll.Add(param)
            ' The query is run in query mode, and only Tables(0) of the returned DataSet is read.
            Dim dsRet As DataSet = daFenvalix.SPExecute(DOCUMENT_SP_GET_BY_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, coll)
            Dim doc As New Document

            ' An empty result gives dtNothing. When several rows match, only Rows(0) is used and
            ' the rest are ignored.
            If dsRet.Tables(0).Rows.Count > 0 Then
                With dsRet.Tables(0).Rows(0)
                    ' A DBNull field becomes 0 before CInt. For example, a row whose
                    ' DocumentTypeID is null yields 0, and 0 is what the method then returns.
                    doc.DocumentTypeID = CInt(IIf(IsDBNull(.Item("DocumentTypeID")), 0, .Item("DocumentTypeID")))
                    doc.ID = CInt(IIf(IsDBNull(.Item("DocumentID")), 0, .Item("DocumentID")))
                End With
            Else
                Return v3DocTypeEnum.dtNothing
            End If

            ' The Integer is converted to v3DocTypeEnum without checking it against the enum's
            ' members. A stored value such as 57 comes back as (v3DocTypeEnum)57 even if no member
            ' has that value.
            Return doc.DocumentTypeID


        Catch ex As Exception
            ' Any failure, including one from SPExecute or CInt, is passed on to the caller
            ' unchanged in type.
            Throw ex
        End Try

    End Function


	''' <summary>
	''' Returns the DocumentType text for a type ID by reading tblDocumentType directly on
	''' daFenvalix's connection. It returns an empty string when no row matches or the field is
	''' null.
	''' </summary>
	Public Function GetDocTypeName(ByVal DocumentTypeID As Integer, ByVal daFenvalix As COLEDBDataAccess) As String
		Try
			' The command runs on daFenvalix's existing connection, which must already be open, since
			' ExecuteReader throws InvalidOperationException on a closed connection. No
			' transaction is set on this command, so it will fail if that connection has a local
			' transaction pending.
			Dim cmd As OleDbCommand = daFenvalix.Connection.CreateCommand
			' OleDb binds '?' placeholders by position, so this single placeholder takes the first
			' parameter added to cmd.
			Dim sql As String = "SELECT DocumentType FROM tblDocumentType WHERE DocumentTypeID = ?"
			cmd.CommandText = sql
			' The parameter name given here is informational only. With OleDb, what matters is
			' that exactly one parameter is added, in this position.
			cmd.Parameters.AddWithValue("DocumentTypeID", DocumentTypeID)
			Dim rd As OleDbDataReader = cmd.ExecuteReader
			Dim docTypeName As String = ""
			' Every matching row is read, and each one overwrites docTypeName, so the last row
			' wins. If IDs 3 and 3 return "Birth" and then "Census", the result is "Census".
			Do While rd.Read
				' IIf returns Object, so a null field gives "" and any other value is converted to
				' String on assignment.
				docTypeName = IIf(IsDBNull(rd.Item("DocumentType")), "", rd.Item("DocumentType"))
			Loop
			' The reader is closed before returning so that it does not stay open on the shared
			' daFenvalix connection.
			rd.Close()
			' If no row matched, this is the initial "". Otherwise it is the last row's
			' DocumentType text.
			Return docTypeName
		Catch ex As Exception
			' Errors from opening the reader or converting the value reach the caller as the same
			' exception.
			Throw ex
		End Try
	End Function

#End Region

End Class
