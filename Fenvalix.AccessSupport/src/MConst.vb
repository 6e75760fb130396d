''' <summary>
''' String constants used in various places of data processing
''' </summary>
''' <remarks></remarks>
Friend Module MConst
    '''--------------------------------- v2 constants
    Public Const WARN_CAPTION_DELETE_RECORD = "Delete Record"
    ''' <summary>
    ''' The module is Friend, so every constant in it is visible only inside this assembly, and
    ''' renaming one affects only callers in the same project.
    ''' </summary>
    Public Const WARN_CAPTION_INFORMATION As String = "Information"
    ''' <summary>
    ''' Both delete warnings put vbCrLf before the closing question, so "Continue?" appears on its
    ''' own line after the text about the consequences.
    ''' </summary>
    Public Const WARN_PERSON_DELETE As String = _
   "If you delete this person, you will delete all associated information in both Fenvalix and Legacy." & vbCrLf & _
   "Continue?"

    ''' <summary>
    ''' This text matches the person warning except for the subject word, so edit the two together
    ''' to keep their wording in step.
    ''' </summary>
    Public Const WARN_BUSINESS_DELETE As String = _
   "If you delete this business, you will delete all associated information in both Fenvalix and Legacy." & vbCrLf & _
   "Continue?"
    ''' <summary>
    ''' Each of these three prefixes ends in a colon and a space so a row count can follow it
    ''' directly, for example "Rows affected by Delete operation: 3".
    ''' </summary>
    Public Const WARN_DELETE_AFFECTED As String = "Rows affected by Delete operation: "
    Public Const WARN_ADD_AFFECTED As String = "Rows affected by Add operation: "
    Public Const WARN_UPDATE_AFFECTED As String = "Rows affected by Update operation: "

    ' constants used to set the max length of fields/strings
    ' declared here as constants to inforce consistent usage
    ' in data definition and forms/pages display code
    ' Inforce consistency in length between Data Def and Fields definition
    Public Const COL_MAX_LENGTH_1 As Integer = 1
    ''' <summary>
    ''' Each length constant is named after its own value, so a name reads as a number, and changing
    ''' a value without renaming the constant would make every use misleading.
    ''' </summary>
    Public Const COL_MAX_LENGTH_2 As Integer = 2
    Public Const COL_MAX_LENGTH_4 As Integer = 4
    Public Const COL_MAX_LENGTH_5 As Integer = 5
    Public Const COL_MAX_LENGTH_10 As Integer = 10
    Public Const COL_MAX_LENGTH_20 As Integer = 20
    Public Const COL_MAX_LENGTH_25 As Integer = 25
    Public Const COL_MAX_LENGTH_30 As Integer = 30
    Public Const COL_MAX_LENGTH_50 As Integer = 50
    Public Const COL_MAX_LENGTH_75 As Integer = 75
    Public Const COL_MAX_LENGTH_100 As Integer = 100
    Public Const COL_MAX_LENGTH_200 As Integer = 200
    Public Const COL_MAX_LENGTH_255 As Integer = 255
    Public Const COL_MAX_LENGTH_2000 As Integer = 2000
    Public Const COL_MAX_LENGTH_32767 As Integer = 32767
    Public Const COL_MAX_LENGTH_65535 As Integer = 65535

    ' Cities Table
    Public Const CITIES_TABLE_NAME As String = "tblCities"
    Public Const CITIES_COL_CITYID As String = "CityID"
    Public Const CITIES_COL_CITY As String = "City"
    Public Const CITIES_PARAM_CITYID As String = "@CityID"
    Public Const CITIES_PARAM_CITY As String = "@City"
    ''' <summary>
    ''' Each table has three query names that follow one pattern: get all, insert, and delete by ID.
    ''' Country and County below repeat the same pattern.
    ''' </summary>
    Public Const CITIES_SP_GET_ALL As String = "qryCitiesGetAll"
    Public Const CITIES_SP_INSERT As String = "qryCitiesInsert"
    Public Const CITIES_SP_DELETE As String = "qryCitiesDeleteByID"

    ' Country Table
    Public Const COUNTRY_TABLE_NAME As String = "tblCountry"
    Public Const COUNTRY_COL_COUNTRYID As String = "CountryID"
    Public Const COUNTRY_COL_COUNTRY As String = "Country"
    Public Const COUNTRY_PARAM_COUNTRYID As String = "@CountryID"
    Public Const COUNTRY_PARAM_COUNTRY As String = "@Country"
    Public Const COUNTRY_SP_GET_ALL As String = "qryCountryGetAll"
    Public Const COUNTRY_SP_INSERT As String = "qryCountryInsert"
    Public Const COUNTRY_SP_DELETE As String = "qryCountryDeleteByID"

    ' County Table
    Public Const COUNTY_TABLE_NAME As String = "tblCounty"
    Public Const COUNTY_COL_COUNTYID As String = "CountyID"
    Public Const COUNTY_COL_COUNTY As String = "County"
    Public Const COUNTY_PARAM_COUNTYID As String = "@CountyID"
    Public Const COUNTY_PARAM_COUNTY As String = "@County"
    Public Const COUNTY_SP_GET_ALL As String = "qryCountyGetAll"
    Public Const COUNTY_SP_INSERT As String = "qryCountyInsert"
    Public Const COUNTY_SP_DELETE As String = "qryCountyDeleteByID"

    ' Given Table
    Public Const GIVEN_TABLE_NAME As String = "tblGiven"
    ''' <summary>
    ''' The tables from Given through Type have only a table name and a get-all query, with no
    ''' column, parameter, insert or delete constants, so this module supports only reads of them.
    ''' </summary>
    Public Const GIVEN_SP_GET_ALL As String = "qryGivenGetAll"

    ' Occupation Table
    Public Const OCCUPATION_TABLE_NAME As String = "tblOccupation"
    Public Const OCCUPATION_SP_GET_ALL As String = "qryOccupationGetAll"

    ' Religion Table
    Public Const RELIGION_TABLE_NAME As String = "tblReligion"
    Public Const RELIGION_SP_GET_ALL As String = "qryReligionGetAll"

    ' State Table
    Public Const STATE_TABLE_NAME As String = "tblState"
    Public Const STATE_SP_GET_ALL As String = "qryStateGetAll"

    ' Street Table
    Public Const STREET_TABLE_NAME As String = "tblStreet"
    Public Const STREET_SP_GET_ALL As String = "qryStreetGetAll"

    ' Township Table
    Public Const TOWNSHIP_TABLE_NAME As String = "tblTownship"
    Public Const TOWNSHIP_SP_GET_ALL As String = "qryTownshipGetAll"

    ' Type Table
    Public Const TYPE_TABLE_NAME As String = "tblType"
    Public Const TYPE_SP_GET_ALL As String = "qryTypeGetAll"


End Module
