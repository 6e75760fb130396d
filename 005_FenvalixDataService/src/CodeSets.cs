// Other names under which the data service's files read the info type and role codes of
// Fenvalix.Common.Constants. Each member is defined as the existing constant it stands for
// (matched by name and by the literal codes the callers' comments give).
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    /// <summary>Info type codes of a document's common and detail records (DocContentDir).</summary>
    public static class InfoType
    {
        public const long Accomplishment = Constants.SUBJ_DOC_ACCOMPLISHMENT_INFOTYPECODE;
        public const long Acres = Constants.SUBJ_DOC_ACRES_INFOTYPECODE;
        public const long ActivitiesDesc = Constants.SUBJ_DOC_ACTIVITIES_DESC_INFOTYPECODE;
        public const long AdmissionDate = Constants.SUBJ_DOC_ADMISSIONDATE_INFOTYPECODE;
        public const long Age = Constants.SUBJ_DOC_AGE_INFOTYPECODE;
        public const long Age5 = Constants.SUBJ_DOC_AGERND5_INFOTYPECODE;
        public const long AgeAtDeath = Constants.SUBJ_DOC_AGEDEATH_INFOTYPECODE;
        public const long AgeMonths = Constants.SUBJ_DOC_AGEMONTHS_INFOTYPECODE;
        public const long AgeNxt = Constants.SUBJ_DOC_AGENEXT_INFOTYPECODE;
        public const long AgeYears = Constants.SUBJ_DOC_AGEYEAR_INFOTYPECODE;
        public const long ArrivalDate = Constants.DOC_ARRIVAL_DATE_INFOTYPECODE;
        public const long ArrivalPort = Constants.DOC_ARRIVALPORT_INFOTYPECODE;
        public const long BirthDate = Constants.SUBJ_DOC_BIRTHDAY_INFOTYPECODE;        // fills BirthDay (DocContentDir)
        public const long BirthDateFull = Constants.SUBJ_DOC_BIRTHDATE_INFOTYPECODE;   // fills BirthDate
        public const long Birth_Month = Constants.SUBJ_DOC_BIRTHMONTH_INFOTYPECODE;
        public const long Birth_Year = Constants.SUBJ_DOC_BIRTHYEAR_INFOTYPECODE;
        public const long BirthLocation = Constants.SUBJ_DOC_BPLACE_GENERAL_INFOTYPECODE;   // 50922524714147297L
        public const long BornLocationName = Constants.SUBJ_DOC_BPLACECANADA_INFOTYPECODE;  // 50922524721094436L
        public const long BornInFrance = Constants.SUBJ_DOC_BORNINFRANCE_INFOTYPECODE;
        public const long BurialAddress = Constants.SUBJ_DOC_BURIALADDRESS_INFOTYPECODE;
        public const long BurialDate = Constants.SUBJ_DOC_BURIALDATE_INFOTYPECODE;
        public const long BurialLocation = Constants.SUBJ_DOC_NAMEBURIALPLACE_INFOTYPECODE;
        public const long BurialNameLocation = Constants.SUBJ_DOC_NAMEBURIALPLACE_INFOTYPECODE;
        public const long CauseOfDeath = Constants.SUBJ_DOC_CAUSEDEATH_INFOTYPECODE;
        public const long CensusRelation = Constants.SUBJ_DOC_RELATION_INFOTYPECODE;
        public const long CensusRole = Constants.SUBJ_DOC_ROLE_INFOTYPECODE;
        public const long CertificateNumber = Constants.SUBJ_DOC_CERTIFICATENUM_INFOTYPECODE;
        public const long ChurchName = Constants.SUBJ_DOC_NAMECHURCH_INFOTYPECODE;
        public const long Column = Constants.SUBJ_DOC_COLUMN_INFOTYPECODE;
        public const long ContribCauseDeath = Constants.SUBJ_DOC_CONTRIBCAUSEDEATH_INFOTYPECODE;
        public const long CourtID = Constants.SUBJ_DOC_COURTID_INFOTYPECODE;
        public const long CourtName = Constants.SUBJ_DOC_NAMECOURT_INFOTYPECODE;
        public const long Cremated = Constants.SUBJ_DOC_CREMATED_INFOTYPECODE;
        public const long Day = Constants.DOC_EVENT_DAY_INFOTYPECODE;
        public const long Month = Constants.DOC_EVENT_MONTH_INFOTYPECODE;
        public const long Year = Constants.DOC_EVENT_YEAR_INFOTYPECODE;
        public const long FullDate = Constants.DOC_EVENT_DATE_INFOTYPECODE;
        public const long DeathDate = Constants.SUBJ_DOC_DEATHDATE_INFOTYPECODE;
        public const long DeathDay = Constants.SUBJ_DOC_DEATHDAY_INFOTYPECODE;
        public const long DeathMonth = Constants.SUBJ_DOC_DEATHMONTH_INFOTYPECODE;
        public const long DeathYear = Constants.SUBJ_DOC_DEATHYEAR_INFOTYPECODE;
        public const long DeathNameLocation = Constants.SUBJ_DOC_NAMEDEATHPLACE_INFOTYPECODE;
        public const long DepartureDate = Constants.DOC_DEPARTURE_DATE_INFOTYPECODE;
        public const long DeparturePort = Constants.DOC_DEPARTUREPORT_INFOTYPECODE;
        public const long DiedOnVoyage = Constants.SUBJ_DOC_DIEDVOYAGE_INFOTYPECODE;
        public const long DiedOnVoyageYN = Constants.SUBJ_DOC_DIED_ON_VOYAGEYN_INFOTYPECODE;
        public const long DischargeDate = Constants.SUBJ_DOC_DISCHARGEDATE_INFOTYPECODE;
        public const long EnlistmentDate = Constants.SUBJ_DOC_ENLISTMENTDATE_INFOTYPECODE;
        public const long FinancialAssistance = Constants.SUBJ_DOC_FINANCIAL_ASSISTANCE_INFOTYPECODE;
        public const long Folio = Constants.SUBJ_DOC_UKFOLIO_INFOTYPECODE;
        public const long FullName = Constants.SUBJ_DOC_FULLNAME_INFOTYPECODE;          // 50922524721048290L
        public const long FuneralDate = Constants.SUBJ_DOC_FUNERALDATE_INFOTYPECODE;
        public const long FuneralLocation = Constants.SUBJ_DOC_NAMEFUNERALPLACE_INFOTYPECODE;
        public const long FuneralNameLocation = Constants.SUBJ_DOC_NAMEFUNERALPLACE_INFOTYPECODE;
        public const long General1 = Constants.SUBJ_DOC_GENERAL_1_MEMO_INFOTYPECODE;
        public const long General2 = Constants.SUBJ_DOC_GENERAL_2_MEMO_INFOTYPECODE;
        public const long General3 = Constants.SUBJ_DOC_GENERAL_3_MEMO_INFOTYPECODE;
        public const long General4 = Constants.SUBJ_DOC_GENERAL_4_MEMO_INFOTYPECODE;
        public const long General5 = Constants.SUBJ_DOC_GENERAL_5_MEMO_INFOTYPECODE;
        public const long GivenActual = Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE;      // 50922524713932581L
        public const long SurnameActual = Constants.SUBJ_DOC_SURNAME_INFOTYPECODE;      // 50922524713815216L
        public const long TitleActual = Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE;
        public const long SuffixActual = Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE;
        public const long GraveNumber = Constants.SUBJ_DOC_GRAVE_NUMBER_INFOTYPECODE;
        public const long HonorsAndRecognitions = Constants.SUBJ_DOC_HONORS_REC_MEMO_INFOTYPECODE;
        public const long HouseNumber = Constants.SUBJ_DOC_HOUSENUM_INFOTYPECODE;
        public const long ImmigrationYear = Constants.SUBJ_DOC_IMMIGRATIONYEAR_INFOTYPECODE;
        public const long Industry = Constants.SUBJ_DOC_INDUSTRY_INFOTYPECODE;
        public const long LifeStatus = Constants.SUBJ_DOC_LIFESTATUS_INFOTYPECODE;      // 117831664569792518L
        public const long Line = Constants.SUBJ_DOC_LINE_INFOTYPECODE;
        public const long LocationName = Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE;
        public const long LotNumber = Constants.SUBJ_DOC_LOTNO_INFOTYPECODE;
        public const long MaritalStatus = Constants.SUBJ_DOC_MARITALSTATUS_INFOTYPECODE;
        public const long MarriageAge = Constants.SUBJ_DOC_AGEFIRSTMARRIAGE_INFOTYPECODE;
        public const long MarriageMonth = Constants.SUBJ_DOC_MARRMONTH_INFOTYPECODE;
        public const long MarriageYear = Constants.SUBJ_DOC_MARRYEAR_INFOTYPECODE;
        public const long MarriedYears = Constants.SUBJ_DOC_YEARSMARRIED_INFOTYPECODE;
        public const long MarriageNo = Constants.SUBJ_DOC_NUMBER_OF_MARRIAGES_INFOTYPECODE;
        public const long MemorialID = Constants.SUBJ_DOC_ONLINE_GRAVEID_INFOTYPECODE;
        public const long MilitaryLengthService = Constants.SUBJ_DOC_MILITARY_LENGTH_SVC_INFOTYPECODE;
        public const long MilitaryMeansOfEntry = Constants.SUBJ_DOC_MILITARY_MEANS_ENTRY_INFOTYPECODE;
        public const long MilitaryOrganization = Constants.SUBJ_DOC_MILITARY_ORGANIZATION_INFOTYPECODE;
        public const long MilitaryRank = Constants.SUBJ_DOC_MILITARY_RANK_INFOTYPECODE;
        public const long MilitarySvcBranch = Constants.SUBJ_DOC_MILITARY_SVC_BRANCH_INFOTYPECODE;
        public const long MilitarySvcNumber = Constants.SUBJ_DOC_MILITARY_SVC_NUMBER_INFOTYPECODE;
        public const long MilitaryUnit = Constants.SUBJ_DOC_MILITARY_UNIT_INFOTYPECODE;
        public const long Nationality = Constants.SUBJ_DOC_NATIONALITY_INFOTYPECODE;
        public const long Naturalization = Constants.SUBJ_DOC_NATURALIZATIONSTATUS_INFOTYPECODE;
        public const long NaturalizationYear = Constants.SUBJ_DOC_NATYEAR_INFOTYPECODE;
        public const long NextOfKin = Constants.SUBJ_DOC_NEXT_KIN_INFOTYPECODE;
        public const long NumbDaysILL = Constants.SUBJ_DOC_NUMBERDAYSILL_INFOTYPECODE;
        public const long Occupation = Constants.SUBJ_DOC_OCCUPATION_INFOTYPECODE;      // 50922524714002578L
        public const long OfficesHeld = Constants.SUBJ_DOC_OFFICE_HELD_INFOTYPECODE;
        public const long Page = Constants.SUBJ_DOC_PAGE_INFOTYPECODE;
        public const long PassagePaidBy = Constants.SUBJ_DOC_PASSAGE_PAID_BY_INFOTYPECODE;
        public const long PersonalEstate = Constants.SUBJ_DOC_PERSONALESTATE_INFOTYPECODE;
        public const long PhysDescGeneral = Constants.SUBJ_DOC_PERSCHAR_GEN_INFOTYPECODE;
        public const long PhysDescHeight = Constants.SUBJ_DOC_PERSCHAR_HGT_INFOTYPECODE;
        public const long PhysDescWeight = Constants.SUBJ_DOC_PERSCHAR_WGT_INFOTYPECODE;
        public const long PhysDescHgtFt = Constants.SUBJ_DOC_PERSCHAR_HGTFT_INFOTYPECODE;
        public const long PhysDescHgtIn = Constants.SUBJ_DOC_PERSCHAR_HGTIN_INFOTYPECODE;
        public const long PhysDescComplex = Constants.SUBJ_DOC_PERSCHAR_COMPLEX_INFOTYPECODE;
        public const long PhysDescEye = Constants.SUBJ_DOC_PERSCHAR_EYE_INFOTYPECODE;
        public const long PhysDescHair = Constants.SUBJ_DOC_PERSCHAR_HAIR_INFOTYPECODE;
        public const long PhysDescMarks = Constants.SUBJ_DOC_PERSCHAR_MARKS_INFOTYPECODE;
        public const long PlansToBeCitizen = Constants.SUBJ_DOC_PLANSTOBECITIZEN_INFOTYPECODE;
        public const long PlotSize = Constants.SUBJ_DOC_PLOT_SIZE_INFOTYPECODE;
        public const long Principal = Constants.SUBJ_DOC_PRINCIPAL_INFOTYPECODE;
        public const long PropertyDesc = Constants.SUBJ_DOC_PROPDESC_INFOTYPECODE;
        public const long PropertyName = Constants.SUBJ_DOC_PROPERTY_NAME_INFOTYPECODE;
        public const long Race = Constants.SUBJ_DOC_RACE_INFOTYPECODE;
        public const long RangeNumber = Constants.SUBJ_DOC_RANGENO_INFOTYPECODE;
        public const long RealEstate = Constants.SUBJ_DOC_REALESTATE_INFOTYPECODE;
        public const long Religion = Constants.SUBJ_DOC_RELIGION_INFOTYPECODE;
        public const long Remarks = Constants.DOC_REMARKS_GRID_INFOTYPECODE;
        public const long SSN = Constants.SUBJ_DOC_SSN_INFOTYPECODE;
        public const long ScheduleNo = Constants.SUBJ_DOC_SCHEDULE_NO_INFOTYPECODE;
        public const long SchoolGradeCompleted = Constants.SUBJ_DOC_SCHOOL_GRADE_COMPLETED_INFOTYPECODE;
        public const long SchoolName = Constants.SUBJ_DOC_NAMESCHOOL_INFOTYPECODE;
        public const long SchoolWithinYear = Constants.SUBJ_DOC_SCHOOL_WITHIN_YEAR_INFOTYPECODE;
        public const long SectionNumber = Constants.SUBJ_DOC_SECTIONNO_INFOTYPECODE;
        public const long Sex = Constants.SUBJ_DOC_SEX_INFOTYPECODE;
        public const long ShipName = Constants.DOC_SHIP_NAME_INFOTYPECODE;
        public const long ShipOwner = Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE;
        public const long Street = Constants.SUBJ_DOC_STREET_INFOTYPECODE;
        public const long StudyProgram = Constants.SUBJ_DOC_STUDY_PROGRAM_INFOTYPECODE;
        public const long TownshipNumber = Constants.SUBJ_DOC_TOWNSHIPNO_INFOTYPECODE;
        public const long UKClass = Constants.SUBJ_DOC_UKCLASS_INFOTYPECODE;
        public const long UKPiece = Constants.SUBJ_DOC_UKPIECE_INFOTYPECODE;
        public const long Veteran = Constants.SUBJ_DOC_VETERAN_INFOTYPECODE;
        public const long WhichWar = Constants.SUBJ_DOC_WAR_SERVICE_INFOTYPECODE;
        public const long WorkPosition = Constants.SUBJ_DOC_WORKPOSITION_INFOTYPECODE;
        public const long YearInSchool = Constants.SUBJ_DOC_YEAR_IN_SCHOOOL_INFOTYPECODE;
    }

    /// <summary>Role codes of detail records (DocContentDir.ProcessItemsHavingRoleCodes).</summary>
    public static class TreeRoleType
    {
        public const long BirthLocation = Constants.ROLECODE_BIRTHPLACE;
        public const long BurialLocation = Constants.ROLECODE_BURIALPLACE;
        public const long DeathLocation = Constants.ROLECODE_DEATHPLACE;
        public const long Destination = Constants.ROLECODE_DESTINATION;
        public const long FathersResidenceLoc = Constants.ROLECODE_FATHERRESIDENCE;
        public const long FuneralLocation = Constants.ROLECODE_FUNERALPLACE;
        public const long MarriageLocation = Constants.ROLECODE_MARRIAGEPLACE;
        public const long MothersResidenceLoc = Constants.ROLECODE_MOTHERRESIDENCE;
        public const long PreviousResidenceLoc = Constants.ROLECODE_PREVRESIDENCE;
        public const long ResidenceLocation = Constants.ROLECODE_RESIDENCE;
        public const long ResidenceLocationPriorTo1935 = Constants.ROLECODE_1935RESIDENCE;
        public const long BiolFather = Constants.ROLECODE_FATHER_BIOL;
        public const long BiolMother = Constants.ROLECODE_MOTHER_BIOL;
        public const long InformantName = Constants.ROLECODE_INFORMANT;
    }

    /// <summary>Relation role codes of census detail records (DocContentDir).</summary>
    public static class CensusRelationType
    {
        public const long Spouse = Constants.ROLECODE_SPOUSE;
        public const long Father = Constants.ROLECODE_FATHER;
        public const long Mother = Constants.ROLECODE_MOTHER;
    }

    /// <summary>Info type codes of a document's common fields (DataContentLib.18).</summary>
    public static class InfoTypeCodes
    {
        public const long Event_Description = Constants.DOC_DESC_INFOTYPECODE;
        public const long Event_ID = Constants.PERSFILEID_INFOTYPECODE;
        public const long Event_Type = Constants.DOC_EVENTTYPE_INFOTYPECODE;
        public const long Event_SubID = Constants.DOC_SUBEVENTID_INFOTYPECODE;
        public const long Date_DateValue = Constants.DOC_EVENT_DATE_INFOTYPECODE;
        public const long Source_Date = Constants.DOC_ACCESSDATE_INFOTYPECODE;
        public const long Source_Remarks = Constants.DOC_REMARKS_MEMO_INFOTYPECODE;
        public const long Source_Originality = Constants.DOC_ORIGINALITY_INFOTYPECODE;
        public const long Source_Self_Rating = Constants.DOC_AUTHORED_INFOTYPECODE;
        public const long Source_Online_Address = Constants.DOC_URL;
        public const long Source_UserField1 = Constants.DOC_USERFLD1_INFOTYPECODE;
        public const long Source_UserField2 = Constants.DOC_USERFLD2_INFOTYPECODE;
        public const long Source_UserRating = Constants.DOC_USER_RATING_INFOTYPECODE;
        public const long Source_Subject = Constants.MEDIA_SUBJECT_INFOTYPECODE;
        public const long Source_FilePath = Constants.MEDIA_FILEPATH_INFOTYPECODE;
        public const long Source_Informant = Constants.DOC_NAME_INFORMANT_INFOTYPECODE;
        public const long Place_PlaceSummary = Constants.DOC_PLACESUM_INFOTYPECODE;
        public const long Place_Latitude = Constants.DOC_PLACELAT_INFOTYPECODE;
        public const long Place_Longitude = Constants.DOC_PLACELONG_INFOTYPECODE;
        public const long Place_Country = Constants.PLACE_INFOTYPE_COUNTRY;
    }

    /// <summary>Info type codes of a research task's fields (DataContentLib.Tasks).</summary>
    public static class ETInfoObject
    {
        public const long NONE = 0;   // the ID of a model item not saved yet
        public const long RESEARCH_ID = Constants.RESEARCH_ID_INFOTYPECODE;
        public const long RESEARCH_TITLE = Constants.RESEARCH_TITLE_INFOTYPECODE;
        public const long RESEARCH_STATUS = Constants.RESEARCH_STATUS_INFOTYPECODE;
        public const long RESEARCH_DESCRIPTION = Constants.RESEARCH_DESC_INFOTYPECODE;
        public const long RESEARCH_COMMENTS = Constants.RESEARCH_COMMENTS_INFOTYPECODE;
        public const long RESEARCH_PRIORITY = Constants.RESEARCH_PRIORITY_INFOTYPECODE;
        public const long RESEARCH_COMPLETED = Constants.RESEARCH_COMPLETED_INFOTYPECODE;
        public const long RESEARCH_HIDDEN = Constants.RESEARCH_HIDDEN_INFOTYPECODE;
        public const long RESEARCH_RESULTS = Constants.RESEARCH_RESULTS_INFOTYPECODE;
        public const long RESEARCH_USERRATING = Constants.RESEARCH_USERRATING_INFOTYPECODE;
        public const long RESEARCH_TASK_TYPE = Constants.RESEARCH_TASKTYPE_INFOTYPECODE;
        public const long RESEARCH_RESEARCHERID = Constants.RESEARCH_RESEARCHERID_INFOTYPECODE;
        public const long RESEARCH_SEARCHPARAMETERS = Constants.RESEARCH_SEARCHPARAMS_INFOTYPECODE;
        public const long RESEARCH_STARTDATE = Constants.RESEARCH_STARTDATE_INFOTYPECODE;
        public const long RESEARCH_COMPLETIONDATE = Constants.RESEARCH_ENDDATE_INFOTYPECODE;
        public const long RESEARCH_PROJECT_INFO = Constants.RESEARCH_PROJSUM_INFOTYPECODE;
        public const long RESEARCH_OBJECTIVE_INFO = Constants.RESEARCH_OBJSUM_INFOTYPECODE;
        public const long RESEARCH_CREATEDDATE = Constants.DATE_CREATED_INFOTYPECODE;
        public const long RESEARCH_UPDATEDDATE = Constants.DATE_UPDATED_INFOTYPECODE;
        public const long RESEARCH_URL = Constants.DOC_URL;
    }

    /// <summary>Info type codes of a research objective's fields (DataContentLib.31).</summary>
    public static class EIdCode
    {
        public const long INFORMATION_OBJECTIVE_ID = Constants.RESEARCH_ID_INFOTYPECODE;
        public const long INFORMATION_TITLE = Constants.RESEARCH_TITLE_INFOTYPECODE;
        public const long INFORMATION_ALT_ID = Constants.RESEARCH_ALTID_INFOTYPECODE;
        public const long INFORMATION_STATUS_NOTE = Constants.RESEARCH_STATUS_INFOTYPECODE;
        public const long INFORMATION_OBJECTIVE = Constants.RESEARCH_OBJECTIVE_INFOTYPECODE;
        public const long INFORMATION_OBJECTIVE_COMMENTS = Constants.RESEARCH_COMMENTS_INFOTYPECODE;
        public const long INFORMATION_PRIORITY_RATING = Constants.RESEARCH_PRIORITY_INFOTYPECODE;
        public const long INFORMATION_COMPLETED = Constants.RESEARCH_COMPLETED_INFOTYPECODE;
        public const long INFORMATION_HIDDEN = Constants.RESEARCH_HIDDEN_INFOTYPECODE;
        public const long INFORMATION_KNOWN_INFORMATION = Constants.RESEARCH_KNOWN_INFOTYPECODE;
        public const long INFORMATION_THEORY = Constants.RESEARCH_THEORY_INFOTYPECODE;
        public const long INFORMATION_RESULT_INFORMATION = Constants.RESEARCH_RESULTS_INFOTYPECODE;
        public const long INFORMATION_USER_RATING = Constants.RESEARCH_USERRATING_INFOTYPECODE;
        public const long INFORMATION_PROJECT_ID = Constants.RESEARCH_PROJSUM_INFOTYPECODE;
        public const long INFORMATION_DATE_CREATED = Constants.DATE_CREATED_INFOTYPECODE;
        public const long INFORMATION_UPDATE_DATE = Constants.DATE_UPDATED_INFOTYPECODE;
        public const long INFORMATION_URL = Constants.DOC_URL;
        public const long FENVALIX_TYPE_BOOK_GROUP_ID = Constants.SOURCE_TEMPLATE_BOOK;
    }
}
