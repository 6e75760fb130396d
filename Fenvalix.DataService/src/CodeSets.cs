// Other names under which the data service's files read the info type and role codes of
// Fenvalix.Common.Constants. Each member is defined as the existing constant it stands for
// (matched by name and by the literal codes the callers' comments give).
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    /// <summary>Info type codes of a document's common and detail records (DocContentDir).</summary>
    public static partial class InfoType
    {
        /// <summary>
        /// Every member is a const, so its value is copied into each compiled caller. When a
        /// Constants value changes, callers see the new number only after they are rebuilt. Classes
        /// further down are defined from members of this class, so one edit here moves them too.
        /// </summary>
        public const long Accomplishment = Constants.SUBJ_DOC_ACCOMPLISHMENT_INFOTYPECODE;
        public const long Acres = Constants.SUBJ_DOC_ACRES_INFOTYPECODE;
        public const long ActivitiesDesc = Constants.SUBJ_DOC_ACTIVITIES_DESC_INFOTYPECODE;
        public const long AdmissionDate = Constants.SUBJ_DOC_ADMISSIONDATE_INFOTYPECODE;
        /// <summary>
        /// PERSONDETAILREFVIEW.AGE_RECORD is defined as this member, so the two names always
        /// compare equal.
        /// </summary>
        public const long Age = Constants.SUBJ_DOC_AGE_INFOTYPECODE;
        /// <summary>
        /// PERSONDETAILREFVIEW.AGEROUNDEDDOWN is defined from this member, and AgeNxt below backs
        /// AGEATNEXTBIRTHDAY.
        /// </summary>
        public const long Age5 = Constants.SUBJ_DOC_AGERND5_INFOTYPECODE;
        /// <summary>
        /// EINFOTYPES.AgeAtDeath is defined from this member and follows any change made here.
        /// </summary>
        public const long AgeAtDeath = Constants.SUBJ_DOC_AGEDEATH_INFOTYPECODE;
        /// <summary>
        /// PERSONDETAILREFVIEW.DIR_AGEMONTHS and DIR_AGEYEARS are defined from this member and from
        /// AgeYears.
        /// </summary>
        public const long AgeMonths = Constants.SUBJ_DOC_AGEMONTHS_INFOTYPECODE;
        public const long AgeNxt = Constants.SUBJ_DOC_AGENEXT_INFOTYPECODE;
        public const long AgeYears = Constants.SUBJ_DOC_AGEYEAR_INFOTYPECODE;
        public const long ArrivalDate = Constants.DOC_ARRIVAL_DATE_INFOTYPECODE;
        /// <summary>
        /// ETemplateCommonInfoType.ARRIVAL_PT takes this value, and DEPARTURE_PT takes
        /// DeparturePort below.
        /// </summary>
        public const long ArrivalPort = Constants.DOC_ARRIVALPORT_INFOTYPECODE;
        /// <summary>
        /// The names cross over here. EINFOTYPES.BirthDay is defined from this member, while
        /// EINFOTYPES.BirthDate and TemplateLibStatic.BIRTHDATEInfoTypeCode hold the constant
        /// behind BirthDateFull.
        /// </summary>
        public const long BirthDate = Constants.SUBJ_DOC_BIRTHDAY_INFOTYPECODE;        // fills BirthDay (DocContentDir)
        public const long BirthDateFull = Constants.SUBJ_DOC_BIRTHDATE_INFOTYPECODE;   // fills BirthDate
        /// <summary>
        /// EINFOTYPES.BirthMonth and BirthYear are defined from this member and from Birth_Year.
        /// </summary>
        public const long Birth_Month = Constants.SUBJ_DOC_BIRTHMONTH_INFOTYPECODE;
        public const long Birth_Year = Constants.SUBJ_DOC_BIRTHYEAR_INFOTYPECODE;
        public const long BirthLocation = Constants.SUBJ_DOC_BPLACE_GENERAL_INFOTYPECODE;   // 50922524714147297L
        public const long BornLocationName = Constants.SUBJ_DOC_BPLACECANADA_INFOTYPECODE;  // 50922524721094436L
        public const long BornInFrance = Constants.SUBJ_DOC_BORNINFRANCE_INFOTYPECODE;
        /// <summary>
        /// EDocumentDetailContentType.Address is defined as this member, so "Address" in that class
        /// means this burial address code.
        /// </summary>
        public const long BurialAddress = Constants.SUBJ_DOC_BURIALADDRESS_INFOTYPECODE;
        public const long BurialDate = Constants.SUBJ_DOC_BURIALDATE_INFOTYPECODE;
        /// <summary>
        /// EINFOTYPES.BurialPlaceName is defined from this member.
        /// </summary>
        public const long BurialLocation = Constants.SUBJ_DOC_NAMEBURIALPLACE_INFOTYPECODE;
        /// <summary>
        /// Uses the same constant as BurialLocation above, so a comparison with either name gives
        /// the same answer. The two also cannot both be case labels in one switch, because
        /// duplicate case values do not compile.
        /// </summary>
        public const long BurialNameLocation = Constants.SUBJ_DOC_NAMEBURIALPLACE_INFOTYPECODE;
        /// <summary>
        /// ECauseOfDeath.Primary_Cause and EINFOTYPES.CauseOfDeath both resolve to this value.
        /// ContribCauseDeath below backs their contributing-cause counterparts.
        /// </summary>
        public const long CauseOfDeath = Constants.SUBJ_DOC_CAUSEDEATH_INFOTYPECODE;
        /// <summary>
        /// TemplateLibStatic.PERSONANCESTRALINFOTYPECODE and EDocumentFieldCode.RELTOHH name this
        /// constant directly, and EDocumentDetailContentType.Relationship reaches it through this
        /// member, so all four compare equal.
        /// </summary>
        public const long CensusRelation = Constants.SUBJ_DOC_RELATION_INFOTYPECODE;
        /// <summary>
        /// Likewise TemplateLibStatic.ROLEINFOTYPECODE, EDocumentFieldCode.INDVROLE and
        /// EDocumentDetailContentType.IndividualRole all equal this role info type.
        /// </summary>
        public const long CensusRole = Constants.SUBJ_DOC_ROLE_INFOTYPECODE;
        public const long CertificateNumber = Constants.SUBJ_DOC_CERTIFICATENUM_INFOTYPECODE;
        /// <summary>
        /// InfoTypeCodes.Event_VenueName1ID uses this same constant, so the church name and the
        /// first venue name are one code. RELIGIONINFOTYPES.CHURCHNAME is also defined from this
        /// member.
        /// </summary>
        public const long ChurchName = Constants.SUBJ_DOC_NAMECHURCH_INFOTYPECODE;
        /// <summary>
        /// TemplateLibStatic.DOCCOLPGEINFOTYPECODE and PERSONDETAILREFVIEW.COLUMNNUM_RECORD resolve
        /// to this value.
        /// </summary>
        public const long Column = Constants.SUBJ_DOC_COLUMN_INFOTYPECODE;
        public const long ContribCauseDeath = Constants.SUBJ_DOC_CONTRIBCAUSEDEATH_INFOTYPECODE;
        public const long CourtID = Constants.SUBJ_DOC_COURTID_INFOTYPECODE;
        /// <summary>
        /// EInformationType.CreditCourtName and ETemplateDetailType.CourtName share this constant.
        /// </summary>
        public const long CourtName = Constants.SUBJ_DOC_NAMECOURT_INFOTYPECODE;
        public const long Cremated = Constants.SUBJ_DOC_CREMATED_INFOTYPECODE;
        /// <summary>
        /// Day, Month and Year are Constants values. InfoTypeCodes.Date_Day, Date_Month and
        /// Date_Year are -3, -2 and -1, so the two sets of date-part names are not interchangeable.
        /// </summary>
        public const long Day = Constants.DOC_EVENT_DAY_INFOTYPECODE;
        public const long Month = Constants.DOC_EVENT_MONTH_INFOTYPECODE;
        public const long Year = Constants.DOC_EVENT_YEAR_INFOTYPECODE;
        /// <summary>
        /// InfoTypeCodes.Date_DateValue and TemplateLibStatic.EVENTDATEInfoTypeCode name the same
        /// constant, so all three compare equal.
        /// </summary>
        public const long FullDate = Constants.DOC_EVENT_DATE_INFOTYPECODE;
        /// <summary>
        /// EINFOTYPES.DeathDate and ETemplateDetailType.DeathDate come from this member, and
        /// TemplateLibStatic.DEATHDATEInfoTypeCode uses the same constant directly.
        /// </summary>
        public const long DeathDate = Constants.SUBJ_DOC_DEATHDATE_INFOTYPECODE;
        public const long DeathDay = Constants.SUBJ_DOC_DEATHDAY_INFOTYPECODE;
        public const long DeathMonth = Constants.SUBJ_DOC_DEATHMONTH_INFOTYPECODE;
        public const long DeathYear = Constants.SUBJ_DOC_DEATHYEAR_INFOTYPECODE;
        /// <summary>
        /// EINFOTYPES.DeathPlaceName is defined from this member. The death place role code used
        /// for place summaries is a separate value, EINFOTYPES.DeathPlaceGeneral.
        /// </summary>
        public const long DeathNameLocation = Constants.SUBJ_DOC_NAMEDEATHPLACE_INFOTYPECODE;
        public const long DepartureDate = Constants.DOC_DEPARTURE_DATE_INFOTYPECODE;
        public const long DeparturePort = Constants.DOC_DEPARTUREPORT_INFOTYPECODE;
        /// <summary>
        /// DiedOnVoyage and DiedOnVoyageYN use different constants.
        /// ETemplateDetailType.DiedOnVoyage is defined from the YN member, not from this one,
        /// despite the matching name.
        /// </summary>
        public const long DiedOnVoyage = Constants.SUBJ_DOC_DIEDVOYAGE_INFOTYPECODE;
        public const long DiedOnVoyageYN = Constants.SUBJ_DOC_DIED_ON_VOYAGEYN_INFOTYPECODE;
        public const long DischargeDate = Constants.SUBJ_DOC_DISCHARGEDATE_INFOTYPECODE;
        public const long EnlistmentDate = Constants.SUBJ_DOC_ENLISTMENTDATE_INFOTYPECODE;
        public const long FinancialAssistance = Constants.SUBJ_DOC_FINANCIAL_ASSISTANCE_INFOTYPECODE;
        /// <summary>
        /// EInformationType.FolioNumber uses the same constant, so Folio and FolioNumber compare
        /// equal.
        /// </summary>
        public const long Folio = Constants.SUBJ_DOC_UKFOLIO_INFOTYPECODE;
        /// <summary>
        /// EDocumentInfoType.FullName uses this same constant.
        /// </summary>
        public const long FullName = Constants.SUBJ_DOC_FULLNAME_INFOTYPECODE;          // 50922524721048290L
        public const long FuneralDate = Constants.SUBJ_DOC_FUNERALDATE_INFOTYPECODE;
        public const long FuneralLocation = Constants.SUBJ_DOC_NAMEFUNERALPLACE_INFOTYPECODE;
        /// <summary>
        /// Uses the same constant as FuneralLocation above, and EINFOTYPES.FuneralPlaceName takes
        /// FuneralLocation, so all three names are equal and no two of them can share a switch.
        /// </summary>
        public const long FuneralNameLocation = Constants.SUBJ_DOC_NAMEFUNERALPLACE_INFOTYPECODE;
        public const long General1 = Constants.SUBJ_DOC_GENERAL_1_MEMO_INFOTYPECODE;
        public const long General2 = Constants.SUBJ_DOC_GENERAL_2_MEMO_INFOTYPECODE;
        public const long General3 = Constants.SUBJ_DOC_GENERAL_3_MEMO_INFOTYPECODE;
        public const long General4 = Constants.SUBJ_DOC_GENERAL_4_MEMO_INFOTYPECODE;
        public const long General5 = Constants.SUBJ_DOC_GENERAL_5_MEMO_INFOTYPECODE;
        /// <summary>
        /// GivenActual, SurnameActual, TitleActual and SuffixActual share their constants with
        /// EDocumentInfoType.FirstName, LastName, Prefix and Suffix.
        /// PERSONDETAILREFVIEW.GIVEN_RECORD and SURNAME_RECORD come from the first two.
        /// </summary>
        public const long GivenActual = Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE;      // 50922524713932581L
        public const long SurnameActual = Constants.SUBJ_DOC_SURNAME_INFOTYPECODE;      // 50922524713815216L
        /// <summary>
        /// TitleActual is built from the prefix-name constant.
        /// PERSONDETAILREFLOOKUP.PREFIXDETAILINFOTYPE is defined from it, and SUFFIXDETAILINFOTYPE
        /// from SuffixActual.
        /// </summary>
        public const long TitleActual = Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE;
        public const long SuffixActual = Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE;
        public const long GraveNumber = Constants.SUBJ_DOC_GRAVE_NUMBER_INFOTYPECODE;
        public const long HonorsAndRecognitions = Constants.SUBJ_DOC_HONORS_REC_MEMO_INFOTYPECODE;
        /// <summary>
        /// PLACESINFOTYPES.HOUSENUM is defined from this member, and STREET from Street below.
        /// </summary>
        public const long HouseNumber = Constants.SUBJ_DOC_HOUSENUM_INFOTYPECODE;
        /// <summary>
        /// EDocumentDetailContentType.ImmigrationYear comes from here.
        /// </summary>
        public const long ImmigrationYear = Constants.SUBJ_DOC_IMMIGRATIONYEAR_INFOTYPECODE;
        public const long Industry = Constants.SUBJ_DOC_INDUSTRY_INFOTYPECODE;
        public const long LifeStatus = Constants.SUBJ_DOC_LIFESTATUS_INFOTYPECODE;      // 117831664569792518L
        /// <summary>
        /// TemplateLibStatic.ATSLINEINFOTYPECODE and PERSONDETAILREFVIEW.LINENUM_RECORD resolve to
        /// this value.
        /// </summary>
        public const long Line = Constants.SUBJ_DOC_LINE_INFOTYPECODE;
        /// <summary>
        /// EDocumentDetailContentType.PlaceName is defined from this member.
        /// </summary>
        public const long LocationName = Constants.SUBJ_DOC_NAME_PLACE_INFOTYPECODE;
        /// <summary>
        /// EInformationType.LotNumber shares this constant. RangeNumber, SectionNumber and
        /// TownshipNumber below likewise share theirs with the EInformationType members of the same
        /// names.
        /// </summary>
        public const long LotNumber = Constants.SUBJ_DOC_LOTNO_INFOTYPECODE;
        /// <summary>
        /// PERSONDETAILREFVIEW.MARITALSTATUS_RECORD is defined from here.
        /// </summary>
        public const long MaritalStatus = Constants.SUBJ_DOC_MARITALSTATUS_INFOTYPECODE;
        public const long MarriageAge = Constants.SUBJ_DOC_AGEFIRSTMARRIAGE_INFOTYPECODE;
        public const long MarriageMonth = Constants.SUBJ_DOC_MARRMONTH_INFOTYPECODE;
        public const long MarriageYear = Constants.SUBJ_DOC_MARRYEAR_INFOTYPECODE;
        public const long MarriedYears = Constants.SUBJ_DOC_YEARSMARRIED_INFOTYPECODE;
        public const long MarriageNo = Constants.SUBJ_DOC_NUMBER_OF_MARRIAGES_INFOTYPECODE;
        /// <summary>
        /// EInformationType.IdionlineMemorialId uses the same constant as MemorialID.
        /// </summary>
        public const long MemorialID = Constants.SUBJ_DOC_ONLINE_GRAVEID_INFOTYPECODE;
        public const long MilitaryLengthService = Constants.SUBJ_DOC_MILITARY_LENGTH_SVC_INFOTYPECODE;
        /// <summary>
        /// ETemplateDetailType.OptionValue is defined from this member, so that general-sounding
        /// name carries the military means-of-entry code.
        /// </summary>
        public const long MilitaryMeansOfEntry = Constants.SUBJ_DOC_MILITARY_MEANS_ENTRY_INFOTYPECODE;
        public const long MilitaryOrganization = Constants.SUBJ_DOC_MILITARY_ORGANIZATION_INFOTYPECODE;
        public const long MilitaryRank = Constants.SUBJ_DOC_MILITARY_RANK_INFOTYPECODE;
        /// <summary>
        /// ETemplateDetailType.MilitarySvcBranch comes from here.
        /// </summary>
        public const long MilitarySvcBranch = Constants.SUBJ_DOC_MILITARY_SVC_BRANCH_INFOTYPECODE;
        public const long MilitarySvcNumber = Constants.SUBJ_DOC_MILITARY_SVC_NUMBER_INFOTYPECODE;
        public const long MilitaryUnit = Constants.SUBJ_DOC_MILITARY_UNIT_INFOTYPECODE;
        public const long Nationality = Constants.SUBJ_DOC_NATIONALITY_INFOTYPECODE;
        public const long Naturalization = Constants.SUBJ_DOC_NATURALIZATIONSTATUS_INFOTYPECODE;
        public const long NaturalizationYear = Constants.SUBJ_DOC_NATYEAR_INFOTYPECODE;
        public const long NextOfKin = Constants.SUBJ_DOC_NEXT_KIN_INFOTYPECODE;
        public const long NumbDaysILL = Constants.SUBJ_DOC_NUMBERDAYSILL_INFOTYPECODE;
        /// <summary>
        /// EDocumentDetailContentType.Occupation is defined from this member.
        /// </summary>
        public const long Occupation = Constants.SUBJ_DOC_OCCUPATION_INFOTYPECODE;      // 50922524714002578L
        public const long OfficesHeld = Constants.SUBJ_DOC_OFFICE_HELD_INFOTYPECODE;
        /// <summary>
        /// TemplateLibStatic.ATSPAGEINFOTYPECODE and PERSONDETAILREFVIEW.RECORDPAGE_RECORD resolve
        /// to this value.
        /// </summary>
        public const long Page = Constants.SUBJ_DOC_PAGE_INFOTYPECODE;
        public const long PassagePaidBy = Constants.SUBJ_DOC_PASSAGE_PAID_BY_INFOTYPECODE;
        public const long PersonalEstate = Constants.SUBJ_DOC_PERSONALESTATE_INFOTYPECODE;
        /// <summary>
        /// PHYSDESCTYPECODE.APPAREL is defined from this general member. The other PHYSDESCTYPECODE
        /// members map one to one onto the PhysDesc members that follow.
        /// </summary>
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
        /// <summary>
        /// An info type code, also reachable as TemplateLibStatic.NAMEUNIQUEInfoTypeCode. It uses a
        /// different constant from the principal role code behind ERoles.Principal.
        /// </summary>
        public const long Principal = Constants.SUBJ_DOC_PRINCIPAL_INFOTYPECODE;
        /// <summary>
        /// All three ETemplateGroupType members are defined from this one member, so USBLM,
        /// USHomestead and USPatentRights always compare equal.
        /// </summary>
        public const long PropertyDesc = Constants.SUBJ_DOC_PROPDESC_INFOTYPECODE;
        public const long PropertyName = Constants.SUBJ_DOC_PROPERTY_NAME_INFOTYPECODE;
        public const long Race = Constants.SUBJ_DOC_RACE_INFOTYPECODE;
        public const long RangeNumber = Constants.SUBJ_DOC_RANGENO_INFOTYPECODE;
        public const long RealEstate = Constants.SUBJ_DOC_REALESTATE_INFOTYPECODE;
        public const long Religion = Constants.SUBJ_DOC_RELIGION_INFOTYPECODE;
        /// <summary>
        /// Built from the grid remarks constant, while InfoTypeCodes.Source_Remarks uses the memo
        /// remarks constant. EDocumentDetailContentType.PersonRemarks and EvdPersonRemarks both
        /// point here.
        /// </summary>
        public const long Remarks = Constants.DOC_REMARKS_GRID_INFOTYPECODE;
        public const long SSN = Constants.SUBJ_DOC_SSN_INFOTYPECODE;
        /// <summary>
        /// EInformationType.ScheduleNumber shares this constant.
        /// </summary>
        public const long ScheduleNo = Constants.SUBJ_DOC_SCHEDULE_NO_INFOTYPECODE;
        public const long SchoolGradeCompleted = Constants.SUBJ_DOC_SCHOOL_GRADE_COMPLETED_INFOTYPECODE;
        public const long SchoolName = Constants.SUBJ_DOC_NAMESCHOOL_INFOTYPECODE;
        public const long SchoolWithinYear = Constants.SUBJ_DOC_SCHOOL_WITHIN_YEAR_INFOTYPECODE;
        public const long SectionNumber = Constants.SUBJ_DOC_SECTIONNO_INFOTYPECODE;
        /// <summary>
        /// The same sex code is also reached through EInformationType.Sex, EDocumentInfoType.Sex
        /// and PERSONDETAILREFVIEW.GENDER_RECORD.
        /// </summary>
        public const long Sex = Constants.SUBJ_DOC_SEX_INFOTYPECODE;
        /// <summary>
        /// EInformationType.VesselName uses this constant, and ETemplateCommonInfoType.SHIPNAME is
        /// defined from this member.
        /// </summary>
        public const long ShipName = Constants.DOC_SHIP_NAME_INFOTYPECODE;
        public const long ShipOwner = Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE;
        /// <summary>
        /// PLACESINFOTYPES.STREET, WILLPLACEINFOTYPES.RESSTREET and EInformationInfoType.CI_STREET
        /// all resolve to this street code.
        /// </summary>
        public const long Street = Constants.SUBJ_DOC_STREET_INFOTYPECODE;
        public const long StudyProgram = Constants.SUBJ_DOC_STUDY_PROGRAM_INFOTYPECODE;
        public const long TownshipNumber = Constants.SUBJ_DOC_TOWNSHIPNO_INFOTYPECODE;
        public const long UKClass = Constants.SUBJ_DOC_UKCLASS_INFOTYPECODE;
        public const long UKPiece = Constants.SUBJ_DOC_UKPIECE_INFOTYPECODE;
        /// <summary>
        /// ETemplateDetailType.YesNoValue is defined from this member.
        /// </summary>
        public const long Veteran = Constants.SUBJ_DOC_VETERAN_INFOTYPECODE;
        /// <summary>
        /// ETemplateDetailType.WhichWar comes from here.
        /// </summary>
        public const long WhichWar = Constants.SUBJ_DOC_WAR_SERVICE_INFOTYPECODE;
        public const long WorkPosition = Constants.SUBJ_DOC_WORKPOSITION_INFOTYPECODE;
        public const long YearInSchool = Constants.SUBJ_DOC_YEAR_IN_SCHOOOL_INFOTYPECODE;
    }

    /// <summary>Role codes of detail records (DocContentDir.ProcessItemsHavingRoleCodes).</summary>
    public static class TreeRoleType
    {
        /// <summary>
        /// These are role codes, not info types. TreeRoleType.BirthLocation uses the birthplace
        /// role constant, while InfoType.BirthLocation is an info type, so one member name stands
        /// for two kinds of code in the two classes.
        /// </summary>
        public const long BirthLocation = Constants.ROLECODE_BIRTHPLACE;
        /// <summary>
        /// BurialLocation splits the same way: here it is the burial place role, and in InfoType it
        /// is the burial place name info type.
        /// </summary>
        public const long BurialLocation = Constants.ROLECODE_BURIALPLACE;
        public const long DeathLocation = Constants.ROLECODE_DEATHPLACE;
        /// <summary>
        /// ETemplateInfoType.EmigrationPortDestn uses this same destination role constant.
        /// </summary>
        public const long Destination = Constants.ROLECODE_DESTINATION;
        public const long FathersResidenceLoc = Constants.ROLECODE_FATHERRESIDENCE;
        public const long FuneralLocation = Constants.ROLECODE_FUNERALPLACE;
        public const long MarriageLocation = Constants.ROLECODE_MARRIAGEPLACE;
        public const long MothersResidenceLoc = Constants.ROLECODE_MOTHERRESIDENCE;
        /// <summary>
        /// EDocumentAssertionType.Original_Address is this same previous-residence role.
        /// </summary>
        public const long PreviousResidenceLoc = Constants.ROLECODE_PREVRESIDENCE;
        /// <summary>
        /// EINFOTYPES.Residence, PLACETYPE.RESIDENCE and EDocumentAssertionType.Resident_of all
        /// name this residence role constant.
        /// </summary>
        public const long ResidenceLocation = Constants.ROLECODE_RESIDENCE;
        /// <summary>
        /// EDocumentAssertionType.Resided_in uses this same constant.
        /// </summary>
        public const long ResidenceLocationPriorTo1935 = Constants.ROLECODE_1935RESIDENCE;
        /// <summary>
        /// BiolFather and BiolMother use the biological parent role constants. These are separate
        /// constants from CensusRelationType.Father and Mother below.
        /// </summary>
        public const long BiolFather = Constants.ROLECODE_FATHER_BIOL;
        public const long BiolMother = Constants.ROLECODE_MOTHER_BIOL;
        /// <summary>
        /// A role code. InfoTypeCodes.Source_Informant is an informant info type built from a
        /// different constant.
        /// </summary>
        public const long InformantName = Constants.ROLECODE_INFORMANT;
    }

    /// <summary>Relation role codes of census detail records (DocContentDir).</summary>
    public static class CensusRelationType
    {
        public const long Spouse = Constants.ROLECODE_SPOUSE;
        public const long Father = Constants.ROLECODE_FATHER;
        public const long Mother = Constants.ROLECODE_MOTHER;
    }

    /// <summary>Info type codes of a document's common fields (DataContentLib.CommonContent).</summary>
    public static partial class InfoTypeCodes
    {
        public const long Event_Description = Constants.DOC_DESC_INFOTYPECODE;
        /// <summary>
        /// Built from PERSFILEID_INFOTYPECODE despite the Event_ prefix, so it matches whatever
        /// that person-file code marks.
        /// </summary>
        public const long Event_ID = Constants.PERSFILEID_INFOTYPECODE;
        public const long Event_Type = Constants.DOC_EVENTTYPE_INFOTYPECODE;
        public const long Event_SubID = Constants.DOC_SUBEVENTID_INFOTYPECODE;
        /// <summary>
        /// Same value as InfoType.FullDate and TemplateLibStatic.EVENTDATEInfoTypeCode. Date_Year,
        /// Date_Month and Date_Day, declared later, are negative and unrelated to it.
        /// </summary>
        public const long Date_DateValue = Constants.DOC_EVENT_DATE_INFOTYPECODE;
        public const long Source_Date = Constants.DOC_ACCESSDATE_INFOTYPECODE;
        /// <summary>
        /// Uses the memo remarks constant, which differs from the grid remarks constant behind
        /// InfoType.Remarks.
        /// </summary>
        public const long Source_Remarks = Constants.DOC_REMARKS_MEMO_INFOTYPECODE;
        public const long Source_Originality = Constants.DOC_ORIGINALITY_INFOTYPECODE;
        public const long Source_Self_Rating = Constants.DOC_AUTHORED_INFOTYPECODE;
        /// <summary>
        /// The same URL constant backs ETInfoObject.RESEARCH_URL and EIdCode.INFORMATION_URL, so
        /// source, task and objective URLs share one code.
        /// </summary>
        public const long Source_Online_Address = Constants.DOC_URL;
        public const long Source_UserField1 = Constants.DOC_USERFLD1_INFOTYPECODE;
        public const long Source_UserField2 = Constants.DOC_USERFLD2_INFOTYPECODE;
        public const long Source_UserRating = Constants.DOC_USER_RATING_INFOTYPECODE;
        /// <summary>
        /// Source_Subject2, declared later, is -5 and has no link to this value.
        /// </summary>
        public const long Source_Subject = Constants.MEDIA_SUBJECT_INFOTYPECODE;
        public const long Source_FilePath = Constants.MEDIA_FILEPATH_INFOTYPECODE;
        public const long Source_Informant = Constants.DOC_NAME_INFORMANT_INFOTYPECODE;
        public const long Place_PlaceSummary = Constants.DOC_PLACESUM_INFOTYPECODE;
        public const long Place_Latitude = Constants.DOC_PLACELAT_INFOTYPECODE;
        public const long Place_Longitude = Constants.DOC_PLACELONG_INFOTYPECODE;
        /// <summary>
        /// EPlacePartField.Country and ESystemPlacePart.Country use this same place country
        /// constant.
        /// </summary>
        public const long Place_Country = Constants.PLACE_INFOTYPE_COUNTRY;
        public const long Event_VenueName1ID = Constants.SUBJ_DOC_NAMECHURCH_INFOTYPECODE;      // 50922524721152629L = Venue1 (SQLiteDataAccess.FieldUpgrades)
        public const long Event_VenueName2ID = Constants.SUBJ_DOC_NAMEBURIALPLACE_INFOTYPECODE;  // 50922524714527011L = Venue2
    }

    /// <summary>Info type codes of a research task's fields (DataContentLib.Tasks).</summary>
    public static class ETInfoObject
    {
        public const long NONE = 0;   // the ID of a model item not saved yet
        /// <summary>
        /// EIdCode.INFORMATION_ALT_ID has this value, so RESEARCH_ID equals the objective
        /// alternate-id code, not INFORMATION_OBJECTIVE_ID.
        /// </summary>
        public const long RESEARCH_ID = Constants.RESEARCH_ALTID_INFOTYPECODE;    // shows the task's ALTERNATEID
        /// <summary>
        /// Equals EIdCode.INFORMATION_OBJECTIVE_ID. Member names and constants are swapped between
        /// the two ID members, so match them by constant, not by name.
        /// </summary>
        public const long RESEARCH_TASKID = Constants.RESEARCH_ID_INFOTYPECODE;  // shows its TASKID
        /// <summary>
        /// Apart from RESEARCH_DESCRIPTION, the members from here to RESEARCH_USERRATING share
        /// their constants with EIdCode's INFORMATION_TITLE, STATUS_NOTE, OBJECTIVE_COMMENTS,
        /// PRIORITY_RATING, COMPLETED, HIDDEN, RESULT_INFORMATION and USER_RATING.
        /// </summary>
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
        /// <summary>
        /// Built from the end-date constant. No other class in this file uses that constant.
        /// </summary>
        public const long RESEARCH_COMPLETIONDATE = Constants.RESEARCH_ENDDATE_INFOTYPECODE;
        /// <summary>
        /// Equals EIdCode.INFORMATION_PROJECT_ID, since both come from the project summary
        /// constant.
        /// </summary>
        public const long RESEARCH_PROJECT_INFO = Constants.RESEARCH_PROJSUM_INFOTYPECODE;
        /// <summary>
        /// Built from the objective summary constant, which differs from the objective constant
        /// behind EIdCode.INFORMATION_OBJECTIVE.
        /// </summary>
        public const long RESEARCH_OBJECTIVE_INFO = Constants.RESEARCH_OBJSUM_INFOTYPECODE;
        /// <summary>
        /// The created and updated date constants are shared with EIdCode.INFORMATION_DATE_CREATED
        /// and INFORMATION_UPDATE_DATE.
        /// </summary>
        public const long RESEARCH_CREATEDDATE = Constants.DATE_CREATED_INFOTYPECODE;
        public const long RESEARCH_UPDATEDDATE = Constants.DATE_UPDATED_INFOTYPECODE;
        public const long RESEARCH_URL = Constants.DOC_URL;
    }

    /// <summary>Info type codes of a research objective's fields (DataContentLib.ObjectivesAndTasks).</summary>
    public static class EIdCode
    {
        public const long INFORMATION_OBJECTIVE_ID = Constants.RESEARCH_ID_INFOTYPECODE;
        public const long INFORMATION_TITLE = Constants.RESEARCH_TITLE_INFOTYPECODE;
        public const long INFORMATION_ALT_ID = Constants.RESEARCH_ALTID_INFOTYPECODE;
        public const long INFORMATION_STATUS_NOTE = Constants.RESEARCH_STATUS_INFOTYPECODE;
        /// <summary>
        /// No other member in this file uses the objective constant; ETInfoObject has only the
        /// objective summary.
        /// </summary>
        public const long INFORMATION_OBJECTIVE = Constants.RESEARCH_OBJECTIVE_INFOTYPECODE;
        public const long INFORMATION_OBJECTIVE_COMMENTS = Constants.RESEARCH_COMMENTS_INFOTYPECODE;
        public const long INFORMATION_PRIORITY_RATING = Constants.RESEARCH_PRIORITY_INFOTYPECODE;
        public const long INFORMATION_COMPLETED = Constants.RESEARCH_COMPLETED_INFOTYPECODE;
        public const long INFORMATION_HIDDEN = Constants.RESEARCH_HIDDEN_INFOTYPECODE;
        public const long INFORMATION_KNOWN_INFORMATION = Constants.RESEARCH_KNOWN_INFOTYPECODE;
        public const long INFORMATION_THEORY = Constants.RESEARCH_THEORY_INFOTYPECODE;
        public const long INFORMATION_RESULT_INFORMATION = Constants.RESEARCH_RESULTS_INFOTYPECODE;
        public const long INFORMATION_USER_RATING = Constants.RESEARCH_USERRATING_INFOTYPECODE;
        /// <summary>
        /// Despite the _ID suffix this is the project summary constant, the same value as
        /// ETInfoObject.RESEARCH_PROJECT_INFO.
        /// </summary>
        public const long INFORMATION_PROJECT_ID = Constants.RESEARCH_PROJSUM_INFOTYPECODE;
        public const long INFORMATION_DATE_CREATED = Constants.DATE_CREATED_INFOTYPECODE;
        public const long INFORMATION_UPDATE_DATE = Constants.DATE_UPDATED_INFOTYPECODE;
        public const long INFORMATION_URL = Constants.DOC_URL;
        /// <summary>
        /// Unlike the members above, these two hold a source template code and a template group
        /// code rather than info types, so comparing them with info type values mixes kinds of
        /// code.
        /// </summary>
        public const long FENVALIX_TYPE_BOOK_GROUP_ID = Constants.SOURCE_TEMPLATE_BOOK;
        public const long FENVALIX_DOCUMENT_GROUP_ID = Constants.DOCUMENT_OVERVIEW_GROUP;   // DocumentGroup
    }

    // The info types below are read by GetDetailStringValue at the DocContentDir index kept for
    // the same info type, so each stands for the InfoType member that fills that index.
    public static class ECauseOfDeath
    {
        /// <summary>
        /// Contributing_Cause follows InfoType.ContribCauseDeath, which
        /// EINFOTYPES.ContribCauseDeath also uses.
        /// </summary>
        public const long Contributing_Cause = InfoType.ContribCauseDeath;
        public const long Primary_Cause = InfoType.CauseOfDeath;
    }

    /// <summary>
    /// Every member is built from an InfoType member and changes with it. EvdPersonRemarks and
    /// PersonRemarks are both InfoType.Remarks, so they cannot be told apart or used as two case
    /// labels in one switch.
    /// </summary>
    public static class EDocumentDetailContentType
    {
        public const long EvdPersonRemarks = InfoType.Remarks;
        public const long ImmigrationYear = InfoType.ImmigrationYear;
        public const long IndividualRole = InfoType.CensusRole;
        public const long Industry = InfoType.Industry;
        public const long NaturalizationStatus = InfoType.Naturalization;
        public const long NaturalizationYear = InfoType.NaturalizationYear;
        public const long Occupation = InfoType.Occupation;
        public const long Address = InfoType.BurialAddress;
        public const long PersonRemarks = InfoType.Remarks;
        public const long PlaceName = InfoType.LocationName;
        public const long Relationship = InfoType.CensusRelation;
    }

    public static partial class EINFOTYPES
    {
        // Passed as the role code of BuildDocSubjPlaceSummary, which picks the place list by role.
        public const long BirthPlaceGeneral = Constants.ROLECODE_BIRTHPLACE;
        /// <summary>
        /// Like BirthPlaceGeneral, these three and Residence are role codes, while the members from
        /// AgeAtDeath onward are info types, so this class mixes two kinds of code.
        /// </summary>
        public const long DeathPlaceGeneral = Constants.ROLECODE_DEATHPLACE;
        public const long FuneralPlaceGeneral = Constants.ROLECODE_FUNERALPLACE;
        public const long Residence = Constants.ROLECODE_RESIDENCE;
        public const long AgeAtDeath = InfoType.AgeAtDeath;
        /// <summary>
        /// BirthDate is built from InfoType.BirthDateFull and BirthDay from InfoType.BirthDate, so
        /// these two names are crossed relative to InfoType's.
        /// </summary>
        public const long BirthDate = InfoType.BirthDateFull;
        public const long BirthDay = InfoType.BirthDate;
        public const long BirthMonth = InfoType.Birth_Month;
        public const long BirthYear = InfoType.Birth_Year;
        public const long BurialDate = InfoType.BurialDate;
        public const long BurialPlaceName = InfoType.BurialLocation;
        public const long CauseOfDeath = InfoType.CauseOfDeath;
        public const long ContribCauseDeath = InfoType.ContribCauseDeath;
        public const long DeathDate = InfoType.DeathDate;
        public const long DeathDay = InfoType.DeathDay;
        public const long DeathMonth = InfoType.DeathMonth;
        public const long DeathPlaceName = InfoType.DeathNameLocation;
        public const long DeathYear = InfoType.DeathYear;
        public const long FuneralDate = InfoType.FuneralDate;
        /// <summary>
        /// Comes from InfoType.FuneralLocation, which has the same constant as
        /// InfoType.FuneralNameLocation.
        /// </summary>
        public const long FuneralPlaceName = InfoType.FuneralLocation;
    }

    /// <summary>
    /// Each member equals the InfoType member it names, giving four common-field codes shorter
    /// names.
    /// </summary>
    public static class ETemplateCommonInfoType
    {
        public const long ARRIVAL_PT = InfoType.ArrivalPort;
        public const long DEPARTURE_PT = InfoType.DeparturePort;
        public const long SCHOOL_NAME = InfoType.SchoolName;
        public const long SHIPNAME = InfoType.ShipName;
    }

    /// <summary>
    /// OptionValue and YesNoValue each resolve to one fixed InfoType member, MilitaryMeansOfEntry
    /// and Veteran, not to a general option or yes/no type.
    /// </summary>
    public static class ETemplateDetailType
    {
        public const long CourtName = InfoType.CourtName;
        public const long DeathDate = InfoType.DeathDate;
        public const long DiedOnVoyage = InfoType.DiedOnVoyageYN;
        public const long DischargeDate = InfoType.DischargeDate;
        public const long EnlistmentDate = InfoType.EnlistmentDate;
        public const long MilitarySvcBranch = InfoType.MilitarySvcBranch;
        public const long OptionValue = InfoType.MilitaryMeansOfEntry;
        public const long WhichWar = InfoType.WhichWar;
        public const long YesNoValue = InfoType.Veteran;
    }

    /// <summary>
    /// Because the three members are equal, code that branches on them cannot tell these land
    /// record groups apart.
    /// </summary>
    public static class ETemplateGroupType
    {
        public const long USBLM = InfoType.PropertyDesc;
        public const long USHomestead = InfoType.PropertyDesc;
        public const long USPatentRights = InfoType.PropertyDesc;
    }

    public static class PERSONDETAILREFLOOKUP
    {
        public const long PREFIXDETAILINFOTYPE = InfoType.TitleActual;
        public const long SUFFIXDETAILINFOTYPE = InfoType.SuffixActual;
    }

    /// <summary>
    /// Twelve person detail fields, each the same value as the InfoType member it names; for
    /// example, AGEROUNDEDDOWN is InfoType.Age5.
    /// </summary>
    public static class PERSONDETAILREFVIEW
    {
        public const long GENDER_RECORD = InfoType.Sex;
        public const long AGEATNEXTBIRTHDAY = InfoType.AgeNxt;
        public const long AGEROUNDEDDOWN = InfoType.Age5;
        public const long AGE_RECORD = InfoType.Age;
        public const long COLUMNNUM_RECORD = InfoType.Column;
        public const long DIR_AGEMONTHS = InfoType.AgeMonths;
        public const long DIR_AGEYEARS = InfoType.AgeYears;
        public const long GIVEN_RECORD = InfoType.GivenActual;
        public const long LINENUM_RECORD = InfoType.Line;
        public const long MARITALSTATUS_RECORD = InfoType.MaritalStatus;
        public const long RECORDPAGE_RECORD = InfoType.Page;
        public const long SURNAME_RECORD = InfoType.SurnameActual;
    }

    /// <summary>
    /// HEIGHT, HEIGHTFT and HEIGHTINCH come from three different InfoType members, so a height in
    /// feet does not match the whole-height code.
    /// </summary>
    public static class PHYSDESCTYPECODE
    {
        public const long APPAREL = InfoType.PhysDescGeneral;
        public const long COMPLEXION = InfoType.PhysDescComplex;
        public const long EYES = InfoType.PhysDescEye;
        public const long HAIR = InfoType.PhysDescHair;
        public const long HEIGHT = InfoType.PhysDescHeight;
        public const long HEIGHTFT = InfoType.PhysDescHgtFt;
        public const long HEIGHTINCH = InfoType.PhysDescHgtIn;
        public const long MARKS = InfoType.PhysDescMarks;
        public const long WEIGHT = InfoType.PhysDescWeight;
    }

    public static class PLACESINFOTYPES
    {
        public const long HOUSENUM = InfoType.HouseNumber;
        public const long STREET = InfoType.Street;
    }

    public static class RELIGIONINFOTYPES
    {
        public const long CHURCHNAME = InfoType.ChurchName;
        public const long RELIGION = InfoType.Religion;
    }

    public static class SSDETAILSINFOTYPES
    {
        public const long SSN = InfoType.SSN;
    }

    /// <summary>Template groups of the document tables a subject's documents are read from (as DataContentLib.FillCommonContent reads them).</summary>
    public static class EDocTableType
    {
        /// <summary>
        /// Template group codes rather than info types. EDocTableType and ECustomColTableMapping
        /// list the same kinds (Census, Directory, Civil and so on) but use different constants, so
        /// a group code is not a column set code.
        /// </summary>
        public const long Generic = Constants.GENERIC_GROUP;
        public const long Census = Constants.ALL_CENSUSES;
        public const long Civil = Constants.CIVIL_RECORDS_GROUP;
        public const long Religious = Constants.RELIGIOUS_RECS_GROUP;
        public const long Directory = Constants.DIRECTORIES_GROUP;
        public const long LandRecord = Constants.LAND_PROP_GROUP;
        public const long News = Constants.NEWSPAPERS_GROUP;
        public const long Communication = Constants.CORRESPONDENCE_GROUP;
        public const long Business = Constants.BUSINESS_RECS_GROUP;
        public const long Historical = Constants.HISTORICAL_RECS_GROUP;
        public const long Image = Constants.IMAGES_GROUP;
    }

    /// <summary>Column set codes of a subject's lists (GetCustomColumns; tasks use PLANNING_TASKS_LIST the same way).</summary>
    public static partial class ECustomColTableMapping
    {
        /// <summary>
        /// CUSTOMCOLUMNSET rows are keyed by COLUMNSETCODE, the same column GetNavTreeItems joins
        /// to template codes. A list code equal to a template code would therefore share that
        /// template's row.
        /// </summary>
        public const long CustomCensus = Constants.SUBJECT_CENSUSES_LIST;
        public const long CustomDirectory = Constants.SUBJECT_DIRECTORIES_LIST;
        public const long CustomCivil = Constants.SUBJECT_CIVIL_LIST;
        public const long CustomGeneric = Constants.SUBJECT_GENERIC_LIST;
        public const long CustomCommunication = Constants.SUBJECT_COMMUNICATIONS_LIST;
        public const long CustomReligious = Constants.SUBJECT_RELIGIOUS_LIST;
        public const long CustomLandRecords = Constants.SUBJECT_LAND_LIST;
        public const long CustomNews = Constants.SUBJECT_NEWS_LIST;
        public const long CustomBusiness = Constants.SUBJECT_BUSINESS_LIST;
        public const long CustomHistorical = Constants.SUBJECT_HISTORICAL_LIST;
        public const long CustomImage = Constants.SUBJECT_IMAGES_LIST;
        public const long CustomEvent = Constants.SUBJECT_EVENTS_LIST;
        public const long CustomFamily = Constants.SUBJECT_FAMILY_LIST;
        public const long CustomGroup = Constants.SUBJECT_GROUPS_LIST;
        /// <summary>
        /// Uses the subject tasks list constant, which differs from PLANNING_TASKS_LIST.
        /// </summary>
        public const long CustomResearchPlan = Constants.SUBJECT_TASKS_LIST;
        public const long CustomLinkedFile = Constants.SUBJECT_LINKS_LIST;
        public const long CustomOtherIndividual = Constants.SUBJECT_P_OTHER_LIST;
        public const long CustomOtherBusinessHousehold = Constants.SUBJECT_BUS_OTHER_LIST;
        public const long CustomOtherHouse = Constants.SUBJECT_BLDG_OTHER_LIST;
    }

    /// <summary>Role codes that pick a place list in BuildDocSubjPlaceSummary (the lists DocContentDir fills by role).</summary>
    public static class EDocumentAssertionType
    {
        /// <summary>
        /// Role codes, not assertion types: each member equals a TreeRoleType member. For example,
        /// Born is TreeRoleType.BirthLocation and Resided_in is ResidenceLocationPriorTo1935.
        /// </summary>
        public const long Born = Constants.ROLECODE_BIRTHPLACE;
        public const long Buried = Constants.ROLECODE_BURIALPLACE;
        public const long Died = Constants.ROLECODE_DEATHPLACE;
        public const long FuneralOf = Constants.ROLECODE_FUNERALPLACE;
        public const long Married = Constants.ROLECODE_MARRIAGEPLACE;
        /// <summary>
        /// Father and Mother are the parents' residence roles, not parent roles. The parent
        /// relation codes are in CensusRelationType and TreeRoleType.BiolFather and BiolMother.
        /// </summary>
        public const long Father = Constants.ROLECODE_FATHERRESIDENCE;
        public const long Mother = Constants.ROLECODE_MOTHERRESIDENCE;
        public const long Original_Address = Constants.ROLECODE_PREVRESIDENCE;
        public const long Resident_of = Constants.ROLECODE_RESIDENCE;
        public const long Resided_in = Constants.ROLECODE_1935RESIDENCE;
    }

    /// <summary>Standard event types and roles the document-to-event builders use (EventService.VitalEvents).</summary>
    public static partial class Data
    {
        /// <summary>
        /// Birth and Death here equal EMasterEventType.BirthEvents and DeathEvents, so either class
        /// yields the same numbers.
        /// </summary>
        public static class ETypesOfStandardEvent
        {
            public const long Birth = Constants.BIRTH_EVENTTYPE;
            public const long Death = Constants.DEATH_EVENTTYPE;
            public const long Burial = Constants.BURIAL_EVENTTYPE;
            public const long Funeral = Constants.FUNERAL_EVENTTYPE;
            public const long Will = Constants.WILL_EVENTTYPE;
        }
        /// <summary>
        /// Inside Data a bare ERoles names this nested class. Outside Data it names the top-level
        /// ERoles, which has only Principal, so Deceased and Testator need the Data prefix there.
        /// </summary>
        public static class ERoles
        {
            public const long Deceased = Constants.ROLECODE_DECEASED;
            public const long Testator = Constants.ROLECODE_TESTATOR;
        }
        public static partial class EKnownTemplates
        {
            /// <summary>
            /// These are template codes, not info types. Inscriptions_Gravestone, declared in
            /// another part of this partial class, is -1.
            /// </summary>
            public const long VitalRecord_Birth = Constants.DOC_BIRTH_TEMPLATECODE;
            public const long VitalRecord_Death = Constants.DOC_DEATH_TEMPLATECODE;
        }
    }

    /// <summary>
    /// Principal here also equals EEventRole.Principal, Special_ContentValues.Role_Principal,
    /// OCCUPATIONTYPECODE.PRINCIPAL and ECensusEventRoles.Resident, so all five compare equal.
    /// </summary>
    public static class ERoles
    {
        public const long Principal = Constants.ROLECODE_PRINCIPAL;
    }

    /// <summary>
    /// Deceased equals Data.ERoles.Deceased, so this class puts the principal and deceased roles
    /// under one name.
    /// </summary>
    public static class EEventRole
    {
        public const long Principal = Constants.ROLECODE_PRINCIPAL;
        public const long Deceased = Constants.ROLECODE_DECEASED;
    }

    public static class Special_ContentValues
    {
        public const long Role_Principal = Constants.ROLECODE_PRINCIPAL;
    }

    public static partial class EEventType
    {
        /// <summary>
        /// Event type codes. EEventType.DiedDate, in another part of this partial class, is -1
        /// rather than a Constants value.
        /// </summary>
        public const long Travel = Constants.TRAVEL_EVENTTYPE;
        public const long Naturalization = Constants.NATURALIZATION_EVENTTYPE;
        public const long Immigration = Constants.IMMIGRATION_EVENTTYPE;
        public const long MilitaryService = Constants.MILITARY_SERVICE_EVENTTYPE;
    }

    public static class EMasterEventType
    {
        public const long BirthEvents = Constants.BIRTH_EVENTTYPE;
        public const long MarriageEvents = Constants.MARRIAGE_EVENTTYPE;
        public const long DeathEvents = Constants.DEATH_EVENTTYPE;
    }

    /// <summary>Info types read with GetCommonStringForInfoType / GetDetailStringForInfoType (EventService.EventProcessing).</summary>
    public static partial class EInformationType
    {
        /// <summary>
        /// CensusEnumDistrict is a Constants value, while CensusSubRegDistrict, CensusRegDistrict,
        /// CensusRegistrarDistrict and CensusSubDistrict are -1 to -4.
        /// </summary>
        public const long CensusEnumDistrict = Constants.SUBJ_DOC_ENUMDISTR_INFOTYPECODE;
        public const long VesselName = Constants.DOC_SHIP_NAME_INFOTYPECODE;
        public const long LotNumber = Constants.SUBJ_DOC_LOTNO_INFOTYPECODE;
        public const long CreditCourtName = Constants.SUBJ_DOC_NAMECOURT_INFOTYPECODE;   // "Court Name:"
        public const long IdionlineMemorialId = Constants.SUBJ_DOC_ONLINE_GRAVEID_INFOTYPECODE;
        public const long RangeNumber = Constants.SUBJ_DOC_RANGENO_INFOTYPECODE;
        public const long TownshipNumber = Constants.SUBJ_DOC_TOWNSHIPNO_INFOTYPECODE;
        public const long SectionNumber = Constants.SUBJ_DOC_SECTIONNO_INFOTYPECODE;
        /// <summary>
        /// DwellingNumber, FamilyNumber, PetitionNo and RollNumber have no InfoType counterpart, so
        /// this class is their only name in this file.
        /// </summary>
        public const long DwellingNumber = Constants.SUBJ_DOC_DWELLINGNUM_INFOTYPECODE;
        public const long FamilyNumber = Constants.SUBJ_DOC_FAMILYNO_INFOTYPECODE;
        public const long PetitionNo = Constants.SUBJ_DOC_PETITIONNUM_INFOTYPECODE;
        public const long FolioNumber = Constants.SUBJ_DOC_UKFOLIO_INFOTYPECODE;
        public const long ScheduleNumber = Constants.SUBJ_DOC_SCHEDULE_NO_INFOTYPECODE;
        public const long RollNumber = Constants.SUBJ_DOC_ELECTORALROLLNUM_INFOTYPECODE;   // "roll (Elector) number"
        public const long Sex = Constants.SUBJ_DOC_SEX_INFOTYPECODE;
    }

    /// <summary>Subject type compared with SUBJECT.SUBJECTTYPE (EventService.VitalEvents).</summary>
    public static class ETARGETTYPES
    {
        /// <summary>
        /// Casting the enum member to long keeps this a compile-time constant. It equals
        /// EInfoEntityType.Person.
        /// </summary>
        public const long Person = (long)ESubjectType.Person;
    }

    public static class OCCUPATIONTYPECODE
    {
        public const long PRINCIPAL = Constants.ROLECODE_PRINCIPAL;
    }

    /// <summary>Event types the document-to-event builders of EventService.OccupationAndResidenceEvents make.</summary>
    public static class TARGETTYPES
    {
        /// <summary>
        /// Despite the class name these are event type codes, so they compare with event types, not
        /// with info types or roles.
        /// </summary>
        public const long CIVILOCCUPATION = Constants.OCCUPATION_EVENTTYPE;
        public const long EMPLOYMENT = Constants.EMPLOYMENT_EVENTTYPE;
        public const long PHYSDESCRIPTION = Constants.PHYSICAL_DESCRIPTION_EVENTTYPE;
        public const long SSSCARD = Constants.SSDI_EVENTTYPE;
        public const long RELIGION = Constants.RELIGION_EVENTTYPE;
        /// <summary>
        /// The residence event type. It is a different constant from PLACETYPE.RESIDENCE, which is
        /// the residence role.
        /// </summary>
        public const long RESIDENCE = Constants.RESIDENCE_EVENTTYPE;
    }

    public static class PLACETYPE
    {
        public const long RESIDENCE = Constants.ROLECODE_RESIDENCE;   // a role code of BuildDocSubjPlaceSummary
    }

    public static class WILLPLACEINFOTYPES
    {
        public const long RESSTREET = Constants.SUBJ_DOC_STREET_INFOTYPECODE;
    }

    /// <summary>
    /// ExportTypeCode of the rows of an event tree (the numbers EventService.PersonAndMediaTree builds them with).
    /// Rows of the calculated and AKA detail kinds are not built yet; they have values of their own.
    /// </summary>
    public enum ExportColumnTypes
    {
        /// <summary>
        /// The underlying type is int and no member is 0, so default(ExportColumnTypes) names no
        /// member. SubjectRole at 11 sits just below ETreeGridExportItemType.SEX at 12.
        /// </summary>
        SubjectRole = 11,
        /// <summary>
        /// Detail rows use 101 to 104, and the later groups start at 210, 220, 230, 240 and 905,
        /// leaving gaps between bands.
        /// </summary>
        DetailDate = 101,
        DetailPlaceSummary = 102,
        DetailPlaceDetail = 103,
        DetailDescription = 104,
        /// <summary>
        /// At 210, AkaNoteSet falls in the 210-214 band with SubjectPrincipal to SubjectAge, not
        /// with the AKA rows from 905 up.
        /// </summary>
        AkaNoteSet = 210,
        SubjectPrincipal = 211,
        DetailRemarks = 212,
        SubjectCause = 213,
        SubjectAge = 214,
        DetailSrcDetail = 220,
        DetailSourceNotes = 221,
        DetailFileRef = 222,
        DetailRationale = 230,
        DetailInfoRating = 231,
        DetailEvidenceAssessment = 232,
        DetailInformant = 233,
        PrimarySex = 240,
        SubjectSex = 241,
        PrimaryBirthDate = 242,
        PrimaryBirthPlace = 243,
        PrimaryBirthLocation = 244,
        /// <summary>
        /// 905 to 909 overlap the 901-906 name rows of ETreeGridExportItemType. AkaNameLocation at
        /// 906 equals NICKNAME there, so a bare ExportTypeCode of 906 does not say which tree built
        /// the row.
        /// </summary>
        AkaNote = 905,
        AkaNameLocation = 906,
        AkaNameClassification = 907,
        AkaNoteDate = 908,
        AkaNoteEvidenceAssessment = 909,
    }

    /// <summary>ExportTypeCode of the rows of a person export tree (the numbers PeopleService builds them with).</summary>
    public static class ETreeGridExportItemType
    {
        /// <summary>
        /// Plain int consts rather than an enum, so they compare with an int ExportTypeCode without
        /// casts. 12 to 23 run without gaps.
        /// </summary>
        public const int SEX = 12;
        public const int BIRTHYEAR = 13;
        public const int BIRTHLOC = 14;
        public const int DEATHYEAR = 15;
        public const int DEATHLOC = 16;
        public const int USERID = 17;
        public const int AFN = 18;
        public const int FSID = 19;
        public const int ALTERNATEID = 20;
        public const int UF1 = 21;
        public const int UF2 = 22;
        public const int CANADASCENSUS = 23;   // no row is built with it; a value of its own
        /// <summary>
        /// The name rows run from 901 to 904, then skip 905 to reach NICKNAME at 906; 905 is
        /// ExportColumnTypes.AkaNote.
        /// </summary>
        public const int PREFIX = 901;
        public const int GIVEN = 902;
        public const int SURNAME = 903;
        public const int SUFFIX = 904;
        public const int NICKNAME = 906;
        /// <summary>
        /// 950 is above every other code in both export lists.
        /// </summary>
        public const int MEDIA = 950;
    }

    /// <summary>RootsMagic file versions (cRMDataAccess; a file of unknown version counts as 7).</summary>
    public enum ERMVersion
    {
        /// <summary>
        /// No member is 0, so an uninitialised ERMVersion field is neither RM7 nor RM8.
        /// </summary>
        RM7 = 7,
        RM8 = 8,
    }

    /// <summary>RootsMagic's Sex column (an empty one reads as 2, unknown).</summary>
    public enum ERMSex
    {
        /// <summary>
        /// 2 has no member, so the unknown sex read from an empty column is an unnamed value:
        /// Enum.IsDefined returns false for it and ToString gives "2".
        /// </summary>
        Male = 0,
        Female = 1,
    }

    /// <summary>AdvancedExport: which field the alternate person id goes to (1 RefNo, 2 AFN, 3 FSID; cLegacyDataAccess.Export).</summary>
    public enum EFenvalixAdvExport
    {
        /// <summary>
        /// Numbering starts at 1, so 0, the enum's default, selects none of the three targets.
        /// </summary>
        RecnumIsAFN = 1,
        RecnumIsAncFile = 2,
        RecnumIsFamSearch = 3,
    }

    /// <summary>Place part types of a subject's ADM0-ADM5 slots (the codes DataContentLib.Subjects saves them under).</summary>
    public static class EPlacePartField
    {
        /// <summary>
        /// Country and State share their constants with ESystemPlacePart's Country and State, but
        /// City here uses the locality constant.
        /// </summary>
        public const long Country = Constants.PLACE_INFOTYPE_COUNTRY;
        public const long State = Constants.PLACE_INFOTYPE_1STADMIN;
        public const long County = Constants.PLACE_INFOTYPE_2NDADMIN;
        public const long Parish = Constants.PLACE_INFOTYPE_PARISH;
        public const long Township = Constants.PLACE_INFOTYPE_TOWNSHIP;
        public const long City = Constants.PLACE_INFOTYPE_LOCALITY;   // the ADM5 slot
    }

    /// <summary>Place part types of a repository's address (as DataContentLib.RepositoriesAndObjectives saves them).</summary>
    public static class ESystemPlacePart
    {
        /// <summary>
        /// Uses the place city constant, which differs from the locality constant behind
        /// EPlacePartField.City, so the two City members are not interchangeable.
        /// </summary>
        public const long City = Constants.PLACE_INFOTYPE_CITY;
        public const long State = Constants.PLACE_INFOTYPE_1STADMIN;
        public const long Country = Constants.PLACE_INFOTYPE_COUNTRY;
    }

    /// <summary>Name lookup table numbers of XferInName (NAME1LOOKUP ... NAME4LOOKUP, as NAMEID1 ... NAMEID4 use them).</summary>
    public enum ESubjectNameType
    {
        /// <summary>
        /// Each value is its table number; for example, Prefix = 3 selects NAME3LOOKUP through
        /// NAMEID3. No member is 0.
        /// </summary>
        Surname = 1,
        Given = 2,
        Prefix = 3,
        Suffix = 4,
    }

    /// <summary>Info types of the detail fields that DataContentLib.UnloadDetailContent treats apart.</summary>
    public static partial class TemplateLibStatic
    {
        /// <summary>
        /// ATSLINE, ATSPAGE and DOCCOLPGE equal InfoType.Line, Page and Column, and ROLE and
        /// PERSONANCESTRAL equal InfoType.CensusRole and CensusRelation, though each names its
        /// Constants value directly.
        /// </summary>
        public const long ATSLINEINFOTYPECODE = Constants.SUBJ_DOC_LINE_INFOTYPECODE;
        public const long ATSPAGEINFOTYPECODE = Constants.SUBJ_DOC_PAGE_INFOTYPECODE;
        public const long DOCCOLPGEINFOTYPECODE = Constants.SUBJ_DOC_COLUMN_INFOTYPECODE;
        public const long NAMEUNIQUEInfoTypeCode = Constants.SUBJ_DOC_PRINCIPAL_INFOTYPECODE;
        public const long ROLEINFOTYPECODE = Constants.SUBJ_DOC_ROLE_INFOTYPECODE;
        public const long PERSONANCESTRALINFOTYPECODE = Constants.SUBJ_DOC_RELATION_INFOTYPECODE;
        /// <summary>
        /// BIRTHDATE and DEATHDATE use the full-date constants, InfoType.BirthDateFull and
        /// DeathDate, and EVENTDATE is InfoType.FullDate.
        /// </summary>
        public const long BIRTHDATEInfoTypeCode = Constants.SUBJ_DOC_BIRTHDATE_INFOTYPECODE;
        public const long DEATHDATEInfoTypeCode = Constants.SUBJ_DOC_DEATHDATE_INFOTYPECODE;
        public const long EVENTDATEInfoTypeCode = Constants.DOC_EVENT_DATE_INFOTYPECODE;
    }

    /// <summary>Name info types of a document's detail fields (DataContentLib.DocumentRecords).</summary>
    public static partial class EDocumentInfoType
    {
        /// <summary>
        /// All six equal InfoType members: FullName, GivenActual, SurnameActual, TitleActual,
        /// SuffixActual and Sex.
        /// </summary>
        public const long FullName = Constants.SUBJ_DOC_FULLNAME_INFOTYPECODE;
        public const long FirstName = Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE;
        public const long LastName = Constants.SUBJ_DOC_SURNAME_INFOTYPECODE;
        public const long Prefix = Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE;
        public const long Suffix = Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE;
        public const long Sex = Constants.SUBJ_DOC_SEX_INFOTYPECODE;
    }

    public static class EInfoEntityType
    {
        public const long Person = (long)ESubjectType.Person;   // compared with SUBJECTTYPE
    }

    public static class ETemplateInfoType
    {
        public const long EmigrationPortDestn = Constants.ROLECODE_DESTINATION;   // a role code of BuildDocSubjPlaceSummary
        /// <summary>
        /// An info type, while EmigrationPortDestn above is a role code, so the two members of this
        /// class are different kinds of code.
        /// </summary>
        public const long EmigrationLastResidence = Constants.SUBJ_DOC_LAST_RESIDENCE_INFOTYPECODE;
    }

    /// <summary>Legacy's tblIR Gender column (read back as 0 M, 1 F, 2 ? in cLegacyDataAccess.ExternalLookups).</summary>
    public enum Gender
    {
        /// <summary>
        /// 0, 1 and 2 all have members, so every code read back in that range maps to a name. Any
        /// other number has no member.
        /// </summary>
        Male = 0,
        Female = 1,
        Neuter = 2,
    }

    public static class ECensusEventRoles
    {
        public const long Resident = Constants.ROLECODE_PRINCIPAL;   // the principal labelled "Resident", as EventService.OccupationAndResidenceEvents sets it
    }

    public static class IMMIGRATIONTREERECKEYWRAPPER
    {
        public const long IMMIGRANT = Constants.SUBJ_DOC_TREAT_IMMIGRANT_INFOTYPECODE;
    }

    /// <summary>Detail info types GetRoleForPerson reads: the person's role and the relation to the head of household.</summary>
    public static class EDocumentFieldCode
    {
        public const long INDVROLE = Constants.SUBJ_DOC_ROLE_INFOTYPECODE;
        public const long RELTOHH = Constants.SUBJ_DOC_RELATION_INFOTYPECODE;
    }

    /// <summary>Merge library numbers: a template conversion keeps the source document in library 1 and builds the target in 2.</summary>
    public static class ETemplateType
    {
        /// <summary>
        /// Only library 1 has a member here; the target library 2 has no name in this class.
        /// </summary>
        public const int Source = 1;
    }

    // The first commit does not hold the values of the codes below (no constant, literal or stored row
    // names them), so they are placeholders: each is distinct within its set and matches no stored data.
    // Negative, or above every real code where a caller compares with ">" or needs a byte.
    public static partial class InfoType { public const long EventLocation = -1, BirthLocationYear = -2, BirthLocationState = -3, BirthLocationCountry = -4, BirthLocationPriorTo1935 = -5, MarriageDay = -6; }
    public static partial class InfoTypeCodes { public const long Date_Year = -1, Date_Month = -2, Date_Day = -3, Source_Recipient = -4, Source_Subject2 = -5; }
    public static partial class ECustomColTableMapping { public const long CustomOtherHistEvent = -1, CustomOtherHousehold = -2; }
    public static partial class Data { public static partial class EKnownTemplates { public const long Inscriptions_Gravestone = -1; } }
    public static partial class EEventType { public const long DiedDate = -1; }
    public static partial class EInformationType { public const long CensusSubRegDistrict = -1, CensusRegDistrict = -2, CensusRegistrarDistrict = -3, CensusSubDistrict = -4, ArticlePlot = -5, ArticleContributor = -6, DescriptionS = -7, JudicialRecordDescr = -8, DeathProbDocType = -9, DeathProbDocNo = -10; }
    public static partial class EINFOTYPES { public const long DirectionsExtended = -1; }
    public static partial class TemplateLibStatic { public const long ENTRYDATEInfoTypeCode = -1, REPORTEDDATEInfoTypeCode = -2; }
    public static partial class EDocumentInfoType { public const long NickName = -1, MiddleName = -2, ReligiousName = -3, GroupName = -4; }
    /// <summary>
    /// Numbered -1 to -14 with no repeats. The same negatives recur in the other sets here
    /// (InfoType.EventLocation is also -1), so values from different sets are not comparable.
    /// </summary>
    public static class EDetailInfoTypes { public const long Connection = -1, ConnectionName = -2, Company = -3, Company_C = -4, Person = -5, Person_C = -6, Prospect = -7, Prospect_C = -8, InvoiceInfo = -9, InvoiceInfo_C = -10, SalesOrderInfo = -11, SalesOrderInfo_C = -12, GoodsDevice = -13, ResultDefRefLinks = -14; }
    /// <summary>
    /// -1 to -6, so any two members differ, though each equals a member of the neighbouring sets.
    /// </summary>
    public static class EInfoRegistered { public const long infoRegisUserProv = -1, infoRegisUserKab = -2, infoRegisUserKec = -3, infoRegisUserKel = -4, infoRegisUserAddress = -5, infoRegisUserRT = -6; }
    /// <summary>
    /// Only CI_STREET is a Constants value, equal to InfoType.Street. The two WW1 draft street
    /// members are -1 and -2.
    /// </summary>
    public static class EInformationInfoType { public const long CI_WW1DRAFT_ATSIGNING_STREET = -1, CI_WW1D_STREET = -2; public const long CI_STREET = Constants.SUBJ_DOC_STREET_INFOTYPECODE; }
    public static class TEMPLATECODE { public const long LISTHISTORY = -1, RELIGION = -2; }
    /// <summary>
    /// Counted down from int.MaxValue: 2147483647, 2147483646 and 2147483645. Each subtraction is
    /// done in int and then widened to long, and none of them overflows.
    /// </summary>
    public static class SubjectType { public const long BalanceSheet = int.MaxValue, Nobility = int.MaxValue - 1, CASenate = int.MaxValue - 2; }
    public static class ESubject { public const long KXTREATMENT = -1, CLOOZDOC = -2; }
    public static class EContentTypes { public const long ContentTable = -1, ContentPanel = -2; }
    public static class EFormatType { public const long Rtf = -1; }
    public static class EBirthDateFieldType { public const long LookupAbbrev = -1; }
    public static class SUBJTYPE { public const long SINGLE = -1; }
    public static class EGroup_Level { public const int eNavLevel1 = -1; }
    public static class FREEDMANCOMMON_XREF { public const long MOTHERSUPPRESSIONSWITCH = -1; }
    public static class ESummaryType { public const int District = -1; }
    public static class EAssertionType { public const long Finds = -1; }
    public static class DBIdSelfDefine { public const int Event = -1; }
    /// <summary>
    /// Byte consts cannot be negative, so these take the two largest byte values, 255 and 254.
    /// </summary>
    public static class EFenvalixSOType { public const byte Source = 255, Repository = 254; }   // a byte owner type (AddFileToLegacy)
    /// <summary>
    /// Twenty-eight int members, -1 down to -28, with no repeats.
    /// </summary>
    public static class ETypeRefDetail { public const int CaesareanSection = -1, Common = -2, Unclassified = -3, Consanguinity = -4, LiveBirth = -5, FetalDeath = -6, MultipleBirth = -7, IllegitimateBirth = -8, Miscarriage = -9, StillBirth = -10, DoT = -11, LegalBirthEvent = -12, Adoption = -13, MarriageIntention = -14, MarriageSettlement = -15, MarriageContract = -16, Banns = -17, Licence = -18, Trothal = -19, Wedding = -20, Divorce = -21, Coroners = -22, Burial = -23, Inquest = -24, Cremation = -25, Probate = -26, Graduation = -27, Dictionary = -28; }
}
