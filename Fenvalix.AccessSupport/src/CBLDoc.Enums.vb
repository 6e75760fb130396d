' Declares two enumerations nested in the partial class CBLDoc: one gives each kind of document
' record a fixed numeric type code, and the other picks which parameter group a people file link
' document update uses.
Imports Fenvalix.Common
Imports Fenvalix.Forms
Imports DevExpress.Mvvm.DataAnnotations

Partial Public Class CBLDoc

    ''' <summary>
    ''' Every member has an explicit, unique number, and declaration order does not follow those
    ''' numbers. For example, dtUK1911Census = 139 sits among the UK censuses numbered 22 to 28.
    ''' [Enum].GetValues returns the members in numeric order, not in the order written here. The
    ''' numbers 4, 5, 94, 114 to 119, 133 and 134 are unused, and 141 is the highest. A new member
    ''' needs a number that no existing member uses.
    ''' </summary>
    Public Enum v3DocTypeEnum                                       'Doc Type
        ''' <summary>
        ''' Zero is the default value of any unassigned variable or field of this enum type, so an
        ''' uninitialised document type reads as dtNothing.
        ''' </summary>
        dtNothing = 0                                                   'No type chosen
        dtBuilding = 1
        dtDocument = 2
        dtDirectory = 6
        dtIrishValuation = 7
        dtTaxRecord = 8
        dtIrishTithe = 9
        dtVotersList = 10
        dtGenericDocument = 11
        dtBirthRecord = 12
        dtCorrespondence = 13
        dtDeathRecord = 14
        dtDeed = 15
        dtFuneralRecord = 16
        dtMarriageRecord = 17
        dtNaturalization = 18
        dtPassengerListEarly = 19
        dtPassengerListLater = 20
        dtSSDI = 21
        dtUK1841Census = 22
        dtUK1851Census = 23
        dtUK1861Census = 24
        dtUK1871Census = 25
        dtUK1881Census = 26
        dtUK1891Census = 27
        dtUK1901Census = 28
        ''' <summary>
        ''' This member is numbered 139, far from the other UK censuses, so code that tests a
        ''' numeric range such as 22 to 28 for UK censuses will not include 1911.
        ''' </summary>
        dtUK1911Census = 139
        dtFR1831Census = 29
        dtFR1836Census = 30
        dtFR1841Census = 31
        dtFR1846Census = 32
        dtFR1851Census = 33
        dtFR1856Census = 34
        dtFR1861Census = 35
        dtFR1866Census = 36
        dtFR1872Census = 37
        dtFR1876Census = 38
        dtFR1881Census = 39
        dtFR1886Census = 40
        dtFR1891Census = 41
        dtFR1896Census = 42
        dtFR1901Census = 43
        dtGR1819Census = 44
        dtIR1901Census = 45
        dtIR1911Census = 46
        dtNRW1801Census = 47
        dtNRW1865Census = 48
        dtNRW1875Census = 49
        dtNRW1900Census = 50
        dtCAN1836Census = 51
        dtCAN1851Census = 52
        dtCAN1861Census = 53
        dtCAN1871Census = 54
        dtCAN1881Census = 55
        dtCAN1891Census = 56
        dtCAN1901Census = 57
        dtCAN1906Census = 68
        dtCAN1911Census = 126
        dtCAN1916Census = 138
        ''' <summary>
        ''' The NL-suffixed 1921 member (58) and the plain 1921 member (141) are separate codes, so
        ''' code matching one does not match the other.
        ''' </summary>
        dtCAN1921CensusNL = 58 'could use merge results option
        dtCAN1921Census = 141 'could use merge results option
        dtCAN1935CensusNL = 59
        dtCAN1945CensusNL = 60
        dtCAN1861AgCensus = 66
        dtCAN1871AgCensus = 61
        dtCAN1871BldgCensus = 62
        dtCAN1871MortCensus = 65
        dtCAN1871ManCensus = 67
        dtCAN1871IndustrialCensus = 64
        dtCAN1901BldgCensus = 63
        dtUS1790Census = 69
        dtUS1800Census = 70
        dtUS1810Census = 105
        dtUS1820Census = 71
        dtUS1830Census = 72
        dtUS1840Census = 73
        dtUS1850Census = 74
        dtUS1850AgCensus = 93
        dtUS1850ManCensus = 75
        dtUS1850MortCensus = 76
        dtUS1860AgCensus = 77
        dtUS1860Census = 78
        dtUS1860ManCensus = 106
        dtUS1860MortCensus = 107
        dtUS1870AgCensus = 79
        dtUS1870Census = 80
        dtUS1870ManCensus = 81
        dtUS1870MortCensus = 82
        dtUS1880AgCensus = 83
        dtUS1880DDDCensus = 84
        dtUS1880Census = 85
        dtUS1880ManCensus1 = 86
        dtUS1880ManCensus2 = 112
        dtUS1880MortCensus = 87
        dtUS1885Census = 108
        dtUS1885ManCensus1 = 109
        dtUS1885ManCensus2 = 113
        dtUS1885MortCensus = 110
        dtUS1885AgCensus = 111
        dtUS1890Census = 88
        dtUS1900Census = 89
        dtUS1910Census = 90
        dtUS1920Census = 91
        dtUS1930Census = 92
        dtUS1940Census = 140
        ''' <summary>
        ''' dtAllCensuses (3) and its HeadOfHousehold (103) and EveryMember (104) variants are
        ''' separate codes from every single-year census member.
        ''' </summary>
        dtAllCensuses = 3
        dtAllCensusesHeadOfHousehold = 103
        dtAllCensusesEveryMember = 104
        dtSourcesBook = 95
        dtSourcesCertificate = 96
        dtSourcesDocument = 97
        dtSourcesImage = 98
        dtSourcesJournal = 99
        dtSourcesNewspaper = 100
        dtSourcesRegister = 101
        dtSourcesWebsite = 102
        dtDirReligious = 120
        dtDirSchool = 121
        dtDirPopulation = 122
        dtDirFarm = 123
        dtDirBusPopulation = 124
        dtDirBusFarm = 125
        dtPhoto = 127
        dtPhotoBus = 128
        dtMap = 129
        dtMapBus = 130
        dtBuildingPeople = 131  'search a Building, then People
        dtBuildingBusiness = 132 'rarely used--search b/g, then business
        dtResearch = 135
        dtResearchPeople = 136 'search records, then people
        dtResearchBusiness = 137 'search records, then business
    End Enum

    ''' <summary>
    ''' Which of the two parameter groups of a people file link document DocumentsDetailParametersFill
    ''' adds: the first for qryPeopleFileLinkDocumentUpdate1, the second for ...Update2.
    ''' </summary>
    Public Enum enmLinkDocumentsType
        ''' <summary>
        ''' Numbering starts at 1, so this enum's default value of 0 matches neither member.
        ''' </summary>
        ldtPFLDocuments_All = 1
        ldtPFLDocuments_All_2 = 2
    End Enum

End Class
