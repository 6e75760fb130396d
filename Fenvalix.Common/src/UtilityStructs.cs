/*
 * Holds plain data with no behaviour: a mutable struct that carries the fields of a source record,
 * and enums for TEScreenTypes labels, document and census types, and report parameter kinds. Most
 * of the meaning lies in explicit numbers and label strings. In v3DocTypeEnum, comments group the
 * members by region and kind, but the values within a group are not contiguous, so group
 * membership cannot be read from a numeric range.
 */
using System;
using System.Runtime.Serialization.Json;

namespace Fenvalix.Common
{
    /// <summary>
    /// A struct, so assigning it or passing it by value copies all fields, and changes to a copy do
    /// not reach the original. A default instance has every int at 0, every string null, both
    /// DateTime fields at DateTime.MinValue and DocumentTypeID at dtNothing, because that member's
    /// value is 0.
    /// </summary>
    public struct SourceDataStruct
    {
        public int SourceID;
        public int LegacyID;
        public string SourceTitle;
        /// <summary>
        /// Typed as v3DocTypeEnum, but any int can be cast into it, including numbers that no
        /// member defines.
        /// </summary>
        public v3DocTypeEnum DocumentTypeID;
        public string Year;
        public string EditionNumber;
        public string VolumeNumber;
        public string NumberOfVolumes;
        public string ReprintYear;
        public string Cost;
        public string DigitalFile;
        public string URL;
        public string SourceLabel;
        public string SourceLocation;
        public int CDPublisherID;
        public string CDCallNumber;
        public string CDItemNumber;
        public string PersonName;
        public string CertificateNumber;
        public string Location;
        public string ArticleTitle;
        public int AuthorID;
        public int PublMonth;
        public string PublDay;
        public string ItemNumber;
        public string FileNumber;
        public string CollectionNumber;
        public string FileOrCollectionName;
        /// <summary>
        /// DateTime is not nullable, so an unset download date is DateTime.MinValue rather than
        /// null, and a check for a missing date must compare against that value.
        /// </summary>
        public DateTime DownloadDate;
        public int CityID;
        public int StateID;
        public int CountryID;
        public int PublisherID;
        public string FileType;
        /// <summary>
        /// An array is a reference, so copying the struct copies only the reference, and both
        /// copies then share and can change the same thumbnail bytes.
        /// </summary>
        public Byte[] Thumbnail;
        public DateTime UpdateDate;
        public string UpdatedBy;
        public string BulkCapture;
        public string SrcNote;
        public string SrcMPub;
        public string SrcRollNum;
        public int IDST;
        public int IDAR;
        public int IDLR;
        public string FilingRef;
        public string SrcCallNum;
        public string CreditLine;
        public int ItemTypeID;
        public int MediaTypeID;
        public string CDPublYear;

        /// <summary>
        /// The Legacy-prefixed fields are set independently of the unprefixed fields with similar
        /// names, such as SrcNote and LegacySrcNote. Nothing in the struct keeps a pair in step, so
        /// each must be assigned on its own.
        /// </summary>
        public int LegacyIDSR;
        public string LegacySrcName;
        public string LegacySrcTitle;
        public string LegacySrcAuthor;
        public string LegacySrcPubl;
        public string LegacySrcText;
        public string LegacySrcNote;
        public int LegacySrcTag;
        public string LegacySrcMPub;
        public string LegacySrcRollNum;
        public int LegacySrcExclude;
        public int LegacyIDST;
        public int LegacyUsed;
        public int LegacypSrcNote;
        public int LegacyfSrcNote;
        public int LegacytSrcNote;
        public int LegacypSrcText;
        public int LegacyfSrcText;
        public int LegacytSrcText;
        public int LegacyIDAR;
        public int LegacyEnteredSD;
        public string LegacyEnteredD;
        public string LegacyFilingRef;
        public string LegacySrcCallNum;
        public int LegacyVerified;
        public int LegacyPublished;
        public int LegacyIDLR;
        public int LegacyqsTag;


        public string LegacySrcOverride;
        public string LegacySrcSubsequent;
        public string LegacySrcBibliography;
        public string LegacySrcType;
        public string tAuthor;
        public string tRepository;
        public string tPublisher;
        /// <summary>
        /// Plain ints that are not tied to v3DocTypeEnum or to any other enum, so no type check
        /// limits their values.
        /// </summary>
        public int SourceTypeCode;
        public int InfoTypeCode;


    }
    /// <summary>
    /// Each member carries an EnumLabel text that differs from its name, for example Template has
    /// TEMPLATES. Renaming a member does not change its label, and changing a label does not rename
    /// the member.
    /// </summary>
    public enum TEScreenTypes
    {
        [EnumLabel("TEMPLATES")]
        Template,
        [EnumLabel("COMMON")]
        Common,
        [EnumLabel("DETAIL")]
        Detail,
        [EnumLabel("EVENTS")]
        Events,
        [EnumLabel("PLACES")]
        Places,
        [EnumLabel("INFOCLASS")]
        InfoClass,
        [EnumLabel("SOURCES")]
        Sources,
        /// <summary>
        /// This label differs in wording, not only in case, from the member name CiteCategories.
        /// </summary>
        [EnumLabel("SOURCE CATEGORIES")]
        CiteCategories,
        [EnumLabel("NEWS")]
        News,
    }
    /// <summary>
    /// Every value is set explicitly, and the values do not follow declaration order. Some numbers
    /// are never assigned, including 4, 5, 94, 114 to 119, 133 and 134. Casting one of those ints
    /// gives a value with no name, which Enum.IsDefined reports as false.
    /// </summary>
    public enum v3DocTypeEnum
    {
        dtNothing           = 0,
        dtBuilding          = 1,
        dtDocument          = 2,
        dtDirectory         = 6,
        dtIrishValuation    = 7,
        dtTaxRecord         = 8,
        dtIrishTithe        = 9,
        dtVotersList        = 10,
        dtGenericDocument   = 11,
        dtBirthRecord       = 12,       /* Start Vital Record Types */
        dtCorrespondence    = 13,
        dtDeathRecord       = 14,
        dtDeed              = 15,
        dtFuneralRecord     = 16,
        dtMarriageRecord    = 17,
        dtNaturalization    = 18,
        dtPassengerListEarly= 19,
        dtPassengerListLater= 20,
        dtSSDI              = 21,
        /* START CENSUS TYPES */
        dtUK1841Census      = 22,
        dtUK1851Census      = 23,
        dtUK1861Census      = 24,
        dtUK1871Census      = 25,
        dtUK1881Census      = 26,
        dtUK1891Census      = 27,
        dtUK1901Census      = 28,
        /// <summary>
        /// This member sits in the UK block, but 139 lies outside 22 to 28, so a range test of 22
        /// to 28 misses the 1911 census.
        /// </summary>
        dtUK1911Census      = 139,
        /* END CENSUS TYPES */

        /* Begin France Census Types */
        dtFR1831Census      = 29,
        dtFR1836Census      = 30,
        dtFR1841Census      = 31,
        dtFR1846Census      = 32,
        dtFR1851Census      = 33,
        dtFR1856Census      = 34,
        dtFR1861Census      = 35,
        dtFR1866Census      = 36,
        dtFR1872Census      = 37,
        dtFR1876Census      = 38,
        dtFR1881Census      = 39,
        dtFR1886Census      = 40,
        dtFR1891Census      = 41,
        dtFR1896Census      = 42,
        dtFR1901Census      = 43,
        /// <summary>
        /// Value 44 follows the French run directly, so the range 29 to 43 covers the French
        /// members only.
        /// </summary>
        dtGR1819Census      = 44,

        /* Begin Ireland Census Types */
        dtIR1901Census      = 45,
        dtIR1911Census      = 46,

        /* Begin Germany Census Types */
        dtNRW1801Census     = 47,
        dtNRW1865Census     = 48,
        dtNRW1875Census     = 49,
        dtNRW1900Census     = 50,

        /* Begin Canada Census Types */
        dtCAN1836Census     = 51,
        dtCAN1851Census     = 52,
        dtCAN1861Census     = 53,
        dtCAN1871Census     = 54,
        dtCAN1881Census     = 55,
        dtCAN1891Census     = 56,
        dtCAN1901Census     = 57,
        /// <summary>
        /// The Canada members are spread over 51 to 68 and also 126, 138 and 141, so no single
        /// range selects them all.
        /// </summary>
        dtCAN1906Census     = 68,
        dtCAN1911Census     = 126,
        dtCAN1916Census     = 138,
        dtCAN1921CensusNL   = 58,
        dtCAN1921Census     = 141,
        dtCAN1935CensusNL   = 59,
        dtCAN1945CensusNL   = 60,

        dtCAN1861AgCensus   = 66,
        dtCAN1871AgCensus   = 61,
        dtCAN1871BldgCensus = 62,
        dtCAN1871MortCensus = 65,
        dtCAN1871ManCensus  = 67,
        dtCAN1871IndustrialCensus = 64,
        dtCAN1901BldgCensus = 63,

        /* Begin US Census Types */
        dtUS1790Census      = 69,
        dtUS1800Census      = 70,
        dtUS1810Census      = 105,
        dtUS1820Census      = 71,
        dtUS1830Census      = 72,
        dtUS1840Census      = 73,
        dtUS1850Census      = 74,
        dtUS1850AgCensus    = 93,
        dtUS1850ManCensus   = 75,
        dtUS1850MortCensus  = 76,
        dtUS1860AgCensus    = 77,
        dtUS1860Census      = 78,
        dtUS1860ManCensus   = 106,
        dtUS1860MortCensus  = 107,
        dtUS1870AgCensus    = 79,
        dtUS1870Census      = 80,
        dtUS1870ManCensus   = 81,
        dtUS1870MortCensus  = 82,
        dtUS1880AgCensus    = 83,
        dtUS1880DDDCensus   = 84,
        dtUS1880Census      = 85,
        dtUS1880ManCensus1  = 86,
        dtUS1880ManCensus2  = 112,
        dtUS1880MortCensus  = 87,
        dtUS1885Census      = 108,
        dtUS1885ManCensus1  = 109,
        dtUS1885ManCensus2  = 113,
        dtUS1885MortCensus  = 110,
        dtUS1885AgCensus    = 111,
        dtUS1890Census      = 88,
        dtUS1900Census      = 89,
        dtUS1910Census      = 90,
        dtUS1920Census      = 91,
        dtUS1930Census      = 92,
        dtUS1940Census      = 140,
        /* END US CENSUSES TYPES */

        /* Synthetic cumulative types for helichon equivalency */
        dtAllCensuses       = 3,
        dtAllCensusesHeadOfHousehold = 103,
        dtAllCensusesEveryMember = 104,

        /* Synthetic source types for template source category records */
        dtSourcesBook       = 95,
        dtSourcesCertificate= 96,
        dtSourcesDocument   = 97,
        dtSourcesImage      = 98,
        dtSourcesJournal    = 99,
        dtSourcesNewspaper  = 100,
        dtSourcesRegister   = 101,
        dtSourcesWebsite    = 102,

        /* Pre-populated directory types for directory information records */
        dtDirReligious      = 120,
        dtDirSchool         = 121,
        dtDirPopulation     = 122,
        dtDirFarm           = 123,
        dtDirBusPopulation  = 124,
        dtDirBusFarm        = 125,

        dtPhoto             = 127,
        dtPhotoBus          = 128,

        dtMap               = 129,
        dtMapBus            = 130,

        /// <summary>
        /// Values 133 and 134 are skipped, so the research types start at 135.
        /// </summary>
        dtBuildingPeople    = 131,
        dtBuildingBusiness  = 132,

        dtResearch          = 135,
        dtResearchPeople    = 136,
        dtResearchBusiness  = 137
    }
    /// <summary>
    /// Values are explicit and run without gaps from 0 to 29, so reordering members keeps each
    /// number unchanged. None is 0 and is the default value.
    /// </summary>
    public enum ReportParameterTypes
    {
        None = 0,
        InfoRecSubjects = 1,
        InfoRecs = 2,
        Events = 3,
        Participants = 4,
        Families = 5,
        Members = 6,
        Media = 7,
        Links = 8,
        Sources = 9,
        Respositories = 10,
        Projects = 11,
        Objectives = 12,
        Targets = 13,
        Tasks = 14,
        ExtLinks = 15,
        SelectedRecords = 16,
        Completed = 17,
        Hidden = 18,
        ImageSize = 19,
        SubjectDetailFormat = 20,
        IncludeBlankFields = 21,
        CombinePlaceFields = 22,
        SpecialTemplateCode = 23,
        FilterMode = 24,
        PrimaryPersonOnly = 25,
        UserField1Name = 26,
        UserField2Name = 27,
        UseCachedStorage = 28,
        ShowPFID = 29
    }
}
