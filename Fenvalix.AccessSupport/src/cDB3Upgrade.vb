' Declares the state of cDB3Upgrade: an OleDb connection, a mode string, an integer counter, a
' legacy source ID, the user's database version value, three outcome flags, and a long run of
' Friend string fields named for queries. The declaration holds no methods and no initializers, so
' every field starts at its type's default value. The Friend fields can be read and written by any
' code in the same assembly, not only by the class.
Imports Fenvalix.Common
Imports System.Data.OleDb

Partial Public Class cDB3Upgrade
    ''' <summary>
    ''' Starts at 0, since Integer fields default to zero until assigned.
    ''' </summary>
    Private mintIncrement As Integer
    ''' <summary>
    ''' Holds Nothing until assigned; an OleDbConnection must also be opened before commands can run
    ''' on it.
    ''' </summary>
    Private mconFenvalix As OleDbConnection
    ''' <summary>
    ''' A String field that defaults to Nothing, not to an empty string, so a comparison or member
    ''' call on it before assignment must allow for Nothing.
    ''' </summary>
    Private mstrMode As String

    ''' <summary>
    ''' Starts at 0 like the other Integer field.
    ''' </summary>
    Private mintLegacySourceLastID As Integer

    ''' <summary>
    ''' Holds a value of type modVersionInfo.eFenvalixVersion, which starts at that type's default
    ''' until assigned.
    ''' </summary>
    Private mUserFenvalixDbVersion As modVersionInfo.eFenvalixVersion

    ''' <summary>
    ''' All three flags start False and are separate fields, so nothing in this declaration stops
    ''' more than one of them from being True at once.
    ''' </summary>
    Private ErrorFlag As Boolean
    Private WarningFlag As Boolean
    Private SuccessfulFlag As Boolean
    ''' <summary>
    ''' Each of these strings defaults to Nothing; code that reads one before it is assigned gets
    ''' Nothing rather than text.
    ''' </summary>
    Friend qryBaseBusinessResearchTab As String
    Friend qryAllCensusGet As String
    Friend qryBasePersonDocumentTab As String
    Friend qryBasePersonCensusSubstTab As String
    Friend qryReportPersonUnion As String
    Friend qryPeopleFileLinkFRCensusUpdate As String
    Friend qryPeopleFileLinkCANCensusUpdate_A2 As String
    Friend qryReportDoc As String
    Friend qryReportSubst As String
    Friend qryReportImageAll As String
    Friend qryReportSources As String
    Friend qryBaseBusinessImageTab As String
    Friend qryReportPeople As String
    Friend qryReportBusiness As String
    Friend qryBaseBusinessCensusTab As String
    Friend qryReportBusinessUnion As String
    Friend qryReportCensus As String
    ''' <summary>
    ''' The census report fields keep one field per country and year, so handling another census
    ''' year means declaring another field here.
    ''' </summary>
    Friend qryReportCensusCAN1851 As String
    Friend qryReportCensusCAN1861 As String
    Friend qryReportCensusCAN1871 As String
    Friend qryReportCensusCAN1881 As String
    Friend qryReportCensusCAN1891 As String
    Friend qryReportCensusCAN1901 As String
    Friend qryReportCensusCAN1906 As String
    Friend qryReportCensusCAN1911 As String
    Friend qryReportCensusCAN1921 As String
    Friend qryReportCensusCAN1921NL As String
    Friend qryReportCensusCAN1935 As String
    Friend qryReportCensusCAN1945 As String
    Friend qryReportCensusCAN1871MORT As String
    Friend qryReportCensusCANNonPop As String
    Friend qryReportCensusUK1841 As String
    Friend qryReportCensusUK1851 As String
    Friend qryReportCensusUK1861 As String
    Friend qryReportCensusUK1871 As String
    Friend qryReportCensusUK1881 As String
    Friend qryReportCensusUK1891 As String
    Friend qryReportCensusUK1901 As String
    Friend qryReportCensusGER1819 As String
    Friend qryReportCensusIR1901 As String
    Friend qryReportCensusIR1911 As String
    Friend qryReportCensusNRW As String
    Friend qryReportBuildingAll As String
    Friend qryReportBuildingPeople As String
    Friend qryReportBuildingBusiness As String
    Friend qryReportBuildingNoLinks As String
    Friend qryReportSubstDirFarmBusiness As String
    Friend qryReportSubstDirFarmPeople As String
    Friend qryReportSubstDirPopBusiness As String
    Friend qryReportSubstDirPopPeople As String
    Friend qryReportSubstDirRel As String
    Friend qryReportSubstDirSch As String
    Friend qryReportSubstTax As String
    Friend qryReportSubstTithe As String
    Friend qryReportSubstVal As String
    Friend qryReportSubstVoting As String
    Friend qryReportSubstBus As String
    Friend qryReportCensusUS1850Mort As String
    Friend qryReportCensusUS1860Mort As String
    Friend qryReportCensusUS1870Mort As String
    Friend qryReportCensusUS1880Mort As String
    Friend qryReportCensusUS1885Mort As String
    Friend qryReportCensusUS1850AG As String
    Friend qryReportCensusUS1880AG As String
    Friend qryReportCensusUS1850Man As String
    Friend qryReportCensusUS1880Man12 As String
    Friend qryReportCensusUS1880Man3456 As String
    Friend qryReportCensusUS1880ManRest As String
    Friend qryReportCensusUS1880DDD As String
    Friend qryReportCensusFR As String
    Friend qryReportDocBirth As String
    Friend qryReportDocBurial As String
    Friend qryReportDocDeath As String
    Friend qryReportDocMarriage As String
    Friend qryReportDocRest As String
    Friend qryReportDocGeneric As String
    Friend qryReportDocGenericBus As String
    Friend qryReportDocRestBus As String
    Friend qryReportImageMapBusiness As String
    Friend qryReportImageMapPeople As String
    Friend qryReportResearchBusiness As String
    Friend qryReportResearchPeople As String
    Friend qryResearchGetAll As String
    Friend qryReportCensusCAN1916 As String
    Friend qryReportCensusUK1911 As String
    Friend qryReportCensusUS1940 As String
    ''' <summary>
    ''' Unlike the report fields above, these names mark update and get queries for particular
    ''' census groups.
    ''' </summary>
    Friend qryPeopleFileLinkCANCensusUpdate_2 As String
    Friend qryPeopleFileLinkCANCensusUpdate_3 As String
    Friend qryPeopleFileLinkUKCensusUpdate As String
    Friend qryPeopleFileLinkUSCensusUpdate_C As String
    Friend qryDocumentsGetUSCensuses As String
    Friend qryDocumentsGetUKCensuses As String
    Friend qryDocumentsGetCANCensuses As String
    Friend qryReportCensusGENEM As String
    Friend qryReportCensusGENHH As String
    Friend qryBaseBusinessCensusTabPeople As String
    Friend qryDocumentsUpdate As String
    Friend qryDocumentsGetGENCensuses As String
    ''' <summary>
    ''' Declared Friend like the others, so it defaults to Nothing and is visible across the
    ''' assembly.
    ''' </summary>
    Friend qryDocRegUpdate As String

End Class
