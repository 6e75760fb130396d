/*
 * Builds a lookup from kinds of document information to the positions of the records that hold
 * them. BuildContentDirectory is the entry point. It scans docData.CommonContentRecs into the
 * c-prefixed fields and then calls BuildDetailsDirectory for the subject's own detail records.
 * That pass drops records belonging to another subject type and hands role-coded records to
 * ProcessItemsHavingRoleCodes. Every other record goes through one switch on info type. Scalar
 * fields keep the last matching position and EventLocDict overwrites repeated keys, while the role
 * location dictionaries use Add, so they accept one position per info type.
 */
using System.Collections.Generic;

using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Maps each kind of information in a document to the position of the content record that holds
    /// it, so later code can read a value by position. A value of -1 means no record of that kind
    /// was seen. Dictionaries keyed by info type code do the same for place roles, where one role
    /// can span several records.
    /// </summary>
    public class DocContentDir
    {

        /// <summary>
        /// True once a relation record has been indexed. It tells readers to use Relationship
        /// rather than Role.
        /// </summary>
        public bool RoleIsRelation { get; set; }

        /// <summary>
        /// The constructor sets this to false, and no other member of this class reads or changes
        /// it.
        /// </summary>
        public bool NeedsReset { get; set; }

        #region CommonContentRecs 
        /// <summary>
        /// Only the common pass writes these fields, and that pass applies no subject type filter.
        /// So every subject built from the same docData gets the same c-prefixed values, whatever
        /// subjectType is passed in.
        /// </summary>
        public int cEventDay { get; set; } = -1;
        public int cEventMonth { get; set; } = -1;
        public int cEventYear { get; set; } = -1;
        public int cEventDate { get; set; } = -1;
        /// <summary>
        /// The travel fields (ports, dates, ship name and owner) are filled only from common
        /// records. No detail record sets them, because the detail switch has no case for these
        /// info types.
        /// </summary>
        public int cArrivalPort { get; set; } = -1;
        public int cArrivalDate { get; set; } = -1;
        public int cDeparturePort { get; set; } = -1;
        public int cDepartureDate { get; set; } = -1;
        public int cShipName { get; set; } = -1;
        public int cShipOwner { get; set; } = -1;
        /// <summary>
        /// cSchoolName, cChurchName and cCourtName have detail-side twins (SchoolName, ChurchName,
        /// CourtName) keyed by the same info type codes. The c version points into the common list
        /// and the plain version into the detail list.
        /// </summary>
        public int cSchoolName { get; set; } = -1;
        public int cChurchName { get; set; } = -1;
        public int cBurialPlaceName { get; set; } = -1;
        public int cFuneralPlaceName { get; set; } = -1;
        public int cCourtName { get; set; } = -1;
        /// <summary>
        /// cCourtID and cCertNum have no detail counterpart. A CourtID or CertificateNumber record
        /// in the detail list is not recorded in any scalar field.
        /// </summary>
        public int cCourtID { get; set; } = -1;
        public int cCertNum { get; set; } = -1;
        /// <summary>
        /// cUKClass and cUKPiece are matched only in the common pass.
        /// </summary>
        public int cUKClass { get; set; } = -1;
        public int cUKPiece { get; set; } = -1;
        /// <summary>
        /// cPlaceName and PlaceName both come from InfoType.LocationName, but from different lists.
        /// A reader must pair each one with its own list.
        /// </summary>
        public int cPlaceName { get; set; } = -1;
        /// <summary>
        /// Page, Line, Column, Remarks, Principal, Race, Sex, Folio and ScheduleNo are filled only
        /// from detail records, even though they sit in this region. Their positions index the
        /// subject's DetailContentRecs.
        /// </summary>
        public int Page { get; set; } = -1;
        public int Line { get; set; } = -1;
        public int Column { get; set; } = -1;
        public int Remarks { get; set; } = -1;
        /// <summary>
        /// Set from an InfoType.Principal record without a role code. Stays -1 when the subject has
        /// no such record.
        /// </summary>
        public int Principal { get; set; } = -1;
        public int Race { get; set; } = -1;
        public int Sex { get; set; } = -1;
        public int Folio { get; set; } = -1;
        public int ScheduleNo { get; set; } = -1;
        #endregion

        #region DetailContentRecs
        /// <summary>
        /// The Actual* name fields come only from records with no role code. A role-coded surname
        /// goes to FatherActualSurname or MotherActualSurname, or is dropped for other roles. So
        /// the subject's name is never overwritten by a relative's.
        /// </summary>
        public int ActualSurname { get; set; } = -1;
        public int ActualGiven { get; set; } = -1;
        public int ActualTitle { get; set; } = -1;
        public int ActualSuffix { get; set; } = -1;
        /// <summary>
        /// EventDay through EventDate come from the Day, Month, Year and FullDate info types in the
        /// detail list. The same codes in the common list fill cEventDay through cEventDate
        /// instead.
        /// </summary>
        public int EventDay { get; set; } = -1;
        public int EventMonth { get; set; } = -1;
        public int EventYear { get; set; } = -1;
        public int EventDate { get; set; } = -1;
        public int BirthDate { get; set; } = -1;
        public int BirthDay { get; set; } = -1;
        public int BirthMonth { get; set; } = -1;
        public int BirthYear { get; set; } = -1;
        public int BirthPlaceName { get; set; } = -1;
        /// <summary>
        /// DeathDate, DeathDay, DeathMonth and DeathYear each map to their own info type. Unlike
        /// the birth group, the names line up with the codes one to one.
        /// </summary>
        public int DeathDate { get; set; } = -1;
        public int DeathDay { get; set; } = -1;
        public int DeathMonth { get; set; } = -1;
        public int DeathYear { get; set; } = -1;
        public int DeathPlaceName { get; set; } = -1;
        /// <summary>
        /// DiedOnVoyageYN and DiedOnVoyage are filled from two separate info types. A document can
        /// set either, both or neither.
        /// </summary>
        public int DiedOnVoyageYN { get; set; } = -1;
        public int FuneralDate { get; set; } = -1;
        /// <summary>
        /// FuneralPlaceName and BurialPlaceName are set from the FuneralLocation and BurialLocation
        /// info types. A role-coded funeral or burial place goes to FuneralLocDict or BurialLocDict
        /// instead.
        /// </summary>
        public int FuneralPlaceName { get; set; } = -1;
        public int BurialDate { get; set; } = -1;
        public int BurialPlaceName { get; set; } = -1;
        public int BurialAddress { get; set; } = -1;
        /// <summary>
        /// MemorialID is set from a detail record only. The common pass has no case for it.
        /// </summary>
        public int MemorialID { get; set; } = -1;
        public int CourtName { get; set; } = -1;
        public int ChurchName { get; set; } = -1;
        /// <summary>
        /// Role comes from CensusRole and Relationship from CensusRelation. A subject with both
        /// kinds of record has both fields set, and RoleIsRelation is then true.
        /// </summary>
        public int Role { get; set; } = -1;
        public int Relationship { get; set; } = -1;
        /// <summary>
        /// Example: BirthLocation at index 3 and BirthLocationState at index 6 leave BirthPlace =
        /// 6. Only the later position survives.
        /// </summary>
        public int BirthPlace { get; set; } = -1;
        public int BornInFrance { get; set; } = -1;
        /// <summary>
        /// FatherBirthPlace and MotherBirthPlace are set only through ProcessItemsHavingRoleCodes.
        /// For example, a Father-role BirthLocation at index 5 and a Father-role BornLocationName
        /// at index 9 give FatherBirthPlace = 9.
        /// </summary>
        public int FatherBirthPlace { get; set; } = -1;
        public int MotherBirthPlace { get; set; } = -1;
        /// <summary>
        /// SpouseFullName is set only by a role-coded record whose role is
        /// CensusRelationType.Spouse and whose info type is FullName.
        /// </summary>
        public int SpouseFullName { get; set; } = -1;

        /// <summary>
        /// All Father* and Mother* fields are positions of role-coded detail records. A record with
        /// no role code never reaches them, even if its info type matches.
        /// </summary>
        public int FatherActualSurname { get; set; } = -1;
        public int FatherActualGiven { get; set; } = -1;
        public int FatherRace { get; set; } = -1;
        public int FatherOccupation { get; set; } = -1;
        public int FatherIndustry { get; set; } = -1;
        public int FatherFullName { get; set; } = -1;
        public int MotherActualSurname { get; set; } = -1;
        public int MotherActualGiven { get; set; } = -1;
        public int MotherRace { get; set; } = -1;
        public int MotherOccupation { get; set; } = -1;
        public int MotherIndustry { get; set; } = -1;
        public int MotherFullName { get; set; } = -1;
        /// <summary>
        /// The biological parent fields are filled only for FullName and LifeStatus under the
        /// BiolFather and BiolMother roles.
        /// </summary>
        public int BiolFatherFullName { get; set; } = -1;
        public int BiolFatherLifeStatus { get; set; } = -1;
        public int BiolMotherFullName { get; set; } = -1;
        public int BiolMotherLifeStatus { get; set; } = -1;
        /// <summary>
        /// InformantFullName is filled only for a FullName record under the InformantName role.
        /// </summary>
        public int InformantFullName { get; set; } = -1;
        #endregion
        #region Location-related fields
        /// <summary>
        /// Each role dictionary maps an info type code to a detail-list position for one place
        /// role. The Add calls in ProcessItemsHavingRoleCodes fill them, so each info type can
        /// appear at most once per role.
        /// </summary>
        public Dictionary<long, int> BirthLocDict { get; set; } = new Dictionary<long, int>();
        public Dictionary<long, int> BurialLocDict { get; set; } = new Dictionary<long, int>();
        public Dictionary<long, int> DestinationDict { get; set; } = new Dictionary<long, int>();
        public Dictionary<long, int> DeathLocDict { get; set; } = new Dictionary<long, int>();
        public Dictionary<long, int> FuneralLocDict { get; set; } = new Dictionary<long, int>();
        public Dictionary<long, int> MarriageLocDict { get; set; } = new Dictionary<long, int>();
        public Dictionary<long, int> ResidenceLocDict { get; set; } = new Dictionary<long, int>();
        public Dictionary<long, int> Residence1935LocDict { get; set; } = new Dictionary<long, int>();
        public Dictionary<long, int> ResidenceFatherLocDict { get; set; } = new Dictionary<long, int>();
        public Dictionary<long, int> ResidenceMotherLocDict { get; set; } = new Dictionary<long, int>();
        public Dictionary<long, int> PrevResidenceLocDict { get; set; } = new Dictionary<long, int>();
        /// <summary>
        /// EventLocDict takes only records without a role code. It is written with the indexer, so
        /// a repeated info type overwrites instead of throwing. Example: two EventLocation records
        /// at 2 and 8 leave one entry with value 8.
        /// </summary>
        public Dictionary<long, int> EventLocDict { get; set; } = new Dictionary<long, int>();

        /// <summary>
        /// HouseNum, Street and PlaceName come from records without a role code. A Street record
        /// under a residence role lands only in ResidenceLocDict, not here.
        /// </summary>
        public int HouseNum { get; set; } = -1;
        public int Street { get; set; } = -1;   
        public int PlaceName { get; set; } = -1;
        #endregion  
        #region Remaining details fields
        /// <summary>
        /// The Marriage* fields come from the subject's own detail records. No role-coded record
        /// writes them.
        /// </summary>
        public int MarriageDay { get; set; } = -1;
        public int MarriageMonth { get; set; } = -1;
        public int MarriageYear { get; set; } = -1;
        public int MaritalStatus { get; set; } = -1;
        public int MarriedYears { get; set; } = -1;
        public int MarriageAge { get; set; } = -1;
        public int MarriageNo { get; set; } = -1;

        /// <summary>
        /// Each age variant has its own info type and its own field. None is derived from another
        /// here, so a reader must choose which one to use.
        /// </summary>
        public int Age { get; set; } = -1;
        public int Age5 { get; set; } = -1;
        public int AgeNxt { get; set; } = -1;
        public int AgeYears { get; set; } = -1;
        public int AgeMonths { get; set; } = -1;
        public int AgeAtDeath { get; set; } = -1;
        public int Occupation { get; set; } = -1;
        public int WorkPosition { get; set; } = -1;
        public int Industry { get; set; } = -1;
        public int SSN { get; set; } = -1;
        public int Nationality { get; set; } = -1;

        /// <summary>
        /// Religion and the death cause fields are set from records without a role code, like the
        /// rest of this region.
        /// </summary>
        public int Religion { get; set; } = -1;
        public int CauseOfDeath { get; set; } = -1;
        public int ContribCauseDeath { get; set; } = -1;
        public int NumbDaysILL { get; set; } = -1;
        public int DiedOnVoyage { get; set; } = -1;

        public int PlansToBeCitizen { get; set; } = -1;
        public int PassagePaidBy { get; set; } = -1;
        public int ImmigrationYear { get; set; } = -1;
        public int Naturalization { get; set; } = -1;
        public int NaturalizationYear { get; set; } = -1;
        public int RealEstate { get; set; } = -1;
        public int PersonalEstate { get; set; } = -1;

        /// <summary>
        /// Height is kept three ways: PhysDescHeight, plus feet and inches in PhysDescHgtFt and
        /// PhysDescHgtIn. Each is filled from its own info type, and they are not combined here.
        /// </summary>
        public int PhysDescHeight { get; set; } = -1;
        public int PhysDescWeight { get; set; } = -1;
        public int PhysDescHgtFt { get; set; } = -1;
        public int PhysDescHgtIn { get; set; } = -1;
        public int PhysDescComplex { get; set; } = -1;
        public int PhysDescEye { get; set; } = -1;
        public int PhysDescHair { get; set; } = -1;
        public int PhysDescMarks { get; set; } = -1;
        public int PhysDescGeneral { get; set; } = -1;

        /// <summary>
        /// Each military field is set from a record with the matching info type and no role code.
        /// The last such record wins.
        /// </summary>
        public int MilitaryLengthService { get; set; } = -1;
        public int MilitaryOrganization { get; set; } = -1;
        public int MilitaryRank { get; set; } = -1;
        public int MilitarySvcNumber { get; set; } = -1;
        public int MilitarySvcBranch { get; set; } = -1;
        public int MilitaryUnit { get; set; } = -1;
        public int MilitaryMeansOfEntry { get; set; } = -1;
        public int Veteran { get; set; } = -1;
        public int WhichWar { get; set; } = -1;
        public int NextOfKin { get; set; } = -1;

        /// <summary>
        /// The plot and land fields are all scalar positions into the detail list.
        /// </summary>
        public int LotNumber { get; set; } = -1;
        public int SectionNumber { get; set; } = -1;
        public int GraveNumber { get; set; } = -1;
        public int Cremated { get; set; } = -1;
        public int PropertyName { get; set; } = -1;
        public int TownshipNumber { get; set; } = -1;
        public int RangeNumber { get; set; } = -1;
        public int Acres { get; set; } = -1;
        public int PlotSize { get; set; } = -1;
        public int PropertyDesc { get; set; } = -1;

        /// <summary>
        /// EnlistmentDate, AdmissionDate and DischargeDate are separate info types. Nothing here
        /// orders or compares them.
        /// </summary>
        public int EnlistmentDate { get; set; } = -1;
        public int AdmissionDate { get; set; } = -1;
        public int DischargeDate { get; set; } = -1;
        public int SchoolGradeCompleted { get; set; } = -1;
        public int YearInSchool { get; set; } = -1;
        public int StudyProgram { get; set; } = -1;
        public int FinancialAssistance { get; set; } = -1;
        public int OfficesHeld { get; set; } = -1;
        public int ActivitiesDesc { get; set; } = -1;
        public int SchoolWithinYear { get; set; } = -1;
        public int Accomplishment { get; set; } = -1;
        public int HonorsAndRecognitions { get; set; } = -1;
        /// <summary>
        /// SchoolName points into the detail list. cSchoolName is the common-list position for the
        /// same info type.
        /// </summary>
        public int SchoolName { get; set; } = -1;

        /// <summary>
        /// General1 through General5 are matched by their own info types and hold positions like
        /// any other field.
        /// </summary>
        public int General1 { get; set; } = -1;
        public int General2 { get; set; } = -1;
        public int General3 { get; set; } = -1;
        public int General4 { get; set; } = -1;
        public int General5 { get; set; } = -1;
        #endregion

        /// <summary>
        /// The property initializers run before this body. So every position field is already -1
        /// and every dictionary empty when NeedsReset is set.
        /// </summary>
        public DocContentDir()
        {
            // Explicit false matches the bool default, so this line leaves the field value
            // unchanged.
            NeedsReset = false;
        }

        /// <summary>
        /// Walks the subject's detail records in order and stores each record's index in the field
        /// for its info type. The stored value is the loop index into docSubj.DetailContentRecs, so
        /// it is only meaningful for that same list. When several records share an info type, the
        /// last one wins. For example, Year records at index 2 and index 7 leave EventYear = 7.
        /// docData is not read here.
        /// </summary>
        public void BuildDetailsDirectory(ESubjectType subjectType, DocumentSubjectModelVM docSubj, DocumentDataModelVM docData)
        {
            // An empty DetailContentRecs leaves every detail field at -1 and every dictionary
            // empty. A null docSubj throws NullReferenceException on this line. Stored positions
            // only stay valid while the list keeps its order.
            for (int ctr = 0; ctr < docSubj.DetailContentRecs.Count; ctr++)
            {
                DOCUMENTDETAILSCONTENTVM detconRec = docSubj.DetailContentRecs[ctr];
                // A record is skipped only when both sides name a subject type and the two differ.
                // ESubjectType.None, or a record SUBJECTTYPE of 0, matches every subject, so
                // shared records land in every subject's directory.
                if (subjectType > ESubjectType.None && detconRec.SUBJECTTYPE > 0L && subjectType != (ESubjectType)detconRec.SUBJECTTYPE)
                {
                    // A skipped record reaches neither the role handling nor EventLocDict. So
                    // another subject's relatives and places never enter this directory.
                    continue;
                }
                // Role-coded records are fully handled by ProcessItemsHavingRoleCodes. The
                // continue keeps them out of EventLocDict and out of the plain switch below, so a
                // Father's Race never overwrites the subject's Race.
                if (detconRec.ROLECODE != null && detconRec.ROLECODE > 0)
                {
                    // The cast is safe because the null test above runs first. A role code of 0 or
                    // below falls through to the plain handling, as if no role were set.
                    ProcessItemsHavingRoleCodes(ctr, detconRec.INFOTYPECODE, (long)detconRec.ROLECODE);
                    continue;
                }

                // Event location records and any record flagged as a place type both go into
                // EventLocDict, keyed by info type. A second place record with the same info type
                // replaces the earlier position. After this, the record still falls
                // through to the switch, so a place type can also set a scalar field such as
                // BirthPlace.
                if(detconRec.INFOTYPECODE == InfoType.EventLocation)
                {
                    // EventLocation records always reach this branch, whatever their ISPLACETYPE
                    // flag says.
                    EventLocDict[detconRec.INFOTYPECODE] = ctr;
                }
                else if(detconRec.ISPLACETYPE)
                {
                    // Example: a non-role record with ISPLACETYPE true and info type BirthLocation
                    // at index 4 sets EventLocDict[BirthLocation] = 4. It then still sets
                    // BirthPlace = 4 in the switch.
                    EventLocDict[detconRec.INFOTYPECODE] = ctr;
                }

                // Every case stores the loop index. Example: records [SurnameActual, GivenActual
                // with a Father role, Year] give ActualSurname = 0, FatherActualGiven = 1 and
                // EventYear = 2, while ActualGiven stays -1.
                switch (detconRec.INFOTYPECODE)
                {
                    case InfoType.Principal:
                        Principal = ctr;
                        break;

                    case InfoType.SurnameActual:
                        ActualSurname = ctr;
                        break;

                    case InfoType.GivenActual:
                        ActualGiven = ctr;
                        break;

                    case InfoType.TitleActual:
                        ActualTitle = ctr;
                        break;

                    case InfoType.SuffixActual:
                        ActualSuffix = ctr;
                        break;

                    case InfoType.Day:
                        EventDay = ctr;
                        break;

                    case InfoType.Month:
                        EventMonth = ctr;
                        break;

                    case InfoType.Year:
                        EventYear = ctr;
                        break;

                    case InfoType.FullDate:
                        EventDate = ctr;
                        break;                     

                    case InfoType.Page:
                        Page = ctr;
                        break;

                    case InfoType.Line:
                        Line = ctr;
                        break;

                    case InfoType.Column:
                        Column = ctr;
                        break;

                    case InfoType.Race:
                        Race = ctr;
                        break;

                    case InfoType.Sex:
                        Sex = ctr;
                        break;

                    case InfoType.CensusRole:
                        Role = ctr;
                        break;

                    // Seeing a relation record also sets RoleIsRelation. Nothing in this class
                    // clears the flag, so once set it stays true for the rest of the object's
                    // life.
                    case InfoType.CensusRelation:
                        // RoleIsRelation is set before Relationship, so a reader that sees the
                        // flag true can rely on Relationship holding a position from this build.
                        RoleIsRelation = true;
                        Relationship = ctr;
                        break;

                    case InfoType.Street:
                        Street = ctr;
                        break;

                    case InfoType.HouseNumber:
                        HouseNum = ctr;
                        break;

                    case InfoType.LocationName:
                        PlaceName = ctr;
                        break;

                    // In this switch, InfoType.BirthDate fills BirthDay and BirthDateFull fills
                    // BirthDate. Keep this pairing when adding readers for these fields.
                    case InfoType.BirthDateFull:
                        // Only BirthDateFull writes BirthDate, and only BirthDate writes BirthDay.
                        // A document carrying both codes sets both fields.
                        BirthDate = ctr;
                        break;

                    case InfoType.BirthDate:
                        BirthDay = ctr;
                        break;

                    case InfoType.Birth_Month:
                        BirthMonth = ctr;
                        break;

                    case InfoType.Birth_Year:
                        BirthYear = ctr;
                        break;

                    case InfoType.Age:
                        Age = ctr;
                        break;

                    case InfoType.Age5:
                        Age5 = ctr;
                        break;

                    case InfoType.AgeNxt:
                        AgeNxt = ctr;
                        break;

                    case InfoType.AgeYears:
                        AgeYears = ctr;
                        break;

                    case InfoType.AgeMonths:
                        AgeMonths = ctr;
                        break;

                    case InfoType.AgeAtDeath:
                        AgeAtDeath = ctr;
                        break;

                    // Five birth location info types all write BirthPlace, so the last of them in
                    // record order decides the value. BornLocationName is stored apart, in
                    // BirthPlaceName.
                    case InfoType.BirthLocation:
                        BirthPlace = ctr;
                        break;

                    case InfoType.BornInFrance:
                        BornInFrance = ctr;
                        break;

                    case InfoType.BirthLocationYear:
                        BirthPlace = ctr;
                        break;

                    case InfoType.BirthLocationState:
                        BirthPlace = ctr;
                        break;

                    case InfoType.BirthLocationCountry:
                        BirthPlace = ctr;
                        break;

                    case InfoType.BirthLocationPriorTo1935:
                        BirthPlace = ctr;
                        break;

                    case InfoType.BornLocationName:
                        BirthPlaceName = ctr;
                        break;

                    case InfoType.MaritalStatus:
                        MaritalStatus = ctr;
                        break;

                    case InfoType.MarriageDay:
                        MarriageDay = ctr;
                        break;

                    case InfoType.MarriageMonth:
                        MarriageMonth = ctr;
                        break;

                    case InfoType.MarriageYear:
                        MarriageYear = ctr;
                        break;

                    case InfoType.MarriedYears:
                        MarriedYears = ctr;
                        break;

                    case InfoType.MarriageAge:
                        MarriageAge = ctr;
                        break;

                    case InfoType.DeathDate:
                        DeathDate = ctr;
                        break;

                    case InfoType.DeathDay:
                        DeathDay = ctr;
                        break;

                    case InfoType.DeathMonth:
                        DeathMonth = ctr;
                        break;

                    case InfoType.DeathYear:
                        DeathYear = ctr;
                        break;

                    // The death place name is stored in DeathPlaceName. DeathLocDict is filled
                    // only from role-coded records.
                    case InfoType.DeathNameLocation:
                        // A DeathNameLocation record that also has ISPLACETYPE set lands in
                        // EventLocDict as well as in DeathPlaceName.
                        DeathPlaceName = ctr;
                        break;

                    case InfoType.DiedOnVoyageYN:
                        DiedOnVoyageYN = ctr;
                        break;

                    case InfoType.CauseOfDeath:
                        CauseOfDeath = ctr;
                        break;

                    case InfoType.ContribCauseDeath:
                        ContribCauseDeath = ctr;
                        break;

                    case InfoType.NumbDaysILL:
                        NumbDaysILL = ctr;
                        break;

                    case InfoType.DiedOnVoyage:
                        DiedOnVoyage = ctr;
                        break;

                    case InfoType.FuneralDate:
                        FuneralDate = ctr;
                        break;

                    // The funeral and burial location info types fill the detail name fields. The
                    // common-record name variants are handled in BuildContentDirectory and fill
                    // the c-prefixed fields.
                    case InfoType.FuneralLocation:
                        // A FuneralLocation record with a role code skips this case and goes to
                        // FuneralLocDict when its role is TreeRoleType.FuneralLocation.
                        FuneralPlaceName = ctr;
                        break;

                    case InfoType.BurialDate:
                        BurialDate = ctr;
                        break;

                    case InfoType.BurialLocation:
                        BurialPlaceName = ctr;
                        break;

                    case InfoType.BurialAddress:
                        BurialAddress = ctr;
                        break;

                    case InfoType.Occupation:
                        Occupation = ctr;
                        break;

                    case InfoType.WorkPosition:
                        WorkPosition = ctr;
                        break;

                    case InfoType.Industry:
                        Industry = ctr;
                        break;

                    case InfoType.SSN:
                        SSN = ctr;
                        break;

                    case InfoType.PlansToBeCitizen:
                        PlansToBeCitizen = ctr;
                        break;

                    case InfoType.CourtName:
                        CourtName = ctr;
                        break;

                    case InfoType.ChurchName:
                        ChurchName = ctr;
                        break;

                    case InfoType.ImmigrationYear:
                        ImmigrationYear = ctr;
                        break;

                    case InfoType.NaturalizationYear:
                        NaturalizationYear = ctr;
                        break;

                    case InfoType.Naturalization:
                        Naturalization = ctr;
                        break;

                    case InfoType.Religion:
                        Religion = ctr;
                        break;

                    case InfoType.Nationality:                   
                        Nationality = ctr;
                        break;

                    case InfoType.PhysDescGeneral:
                        PhysDescGeneral = ctr;
                        break;

                    case InfoType.PhysDescHeight:
                        PhysDescHeight = ctr;
                        break;

                    case InfoType.PhysDescWeight:
                        PhysDescWeight = ctr;
                        break;

                    case InfoType.PhysDescHgtFt:
                        PhysDescHgtFt = ctr;
                        break;

                    case InfoType.PhysDescHgtIn:
                        PhysDescHgtIn = ctr;
                        break;

                    case InfoType.PhysDescComplex:
                        PhysDescComplex = ctr;
                        break;

                    case InfoType.PhysDescEye:
                        PhysDescEye = ctr;
                        break;

                    case InfoType.PhysDescHair:
                        PhysDescHair = ctr;
                        break;

                    case InfoType.PhysDescMarks:
                        PhysDescMarks = ctr;
                        break;

                    case InfoType.Accomplishment:
                        Accomplishment = ctr;
                        break;

                    case InfoType.Acres:
                        Acres = ctr;
                        break;

                    case InfoType.ActivitiesDesc:
                        ActivitiesDesc = ctr;
                        break;

                    case InfoType.AdmissionDate:
                        AdmissionDate = ctr;
                        break;

                    case InfoType.EnlistmentDate:
                        EnlistmentDate = ctr;
                        break;

                    case InfoType.FinancialAssistance:
                        FinancialAssistance = ctr;
                        break;

                    case InfoType.GraveNumber:
                        GraveNumber = ctr;
                        break;

                    case InfoType.MemorialID:
                        MemorialID = ctr;
                        break;

                    case InfoType.HonorsAndRecognitions:
                        HonorsAndRecognitions = ctr;
                        break;

                    case InfoType.SchoolName:
                        SchoolName = ctr;
                        break;

                    case InfoType.MilitaryLengthService:
                        MilitaryLengthService = ctr;
                        break;

                    case InfoType.MilitaryOrganization:
                        MilitaryOrganization = ctr;
                        break;

                    case InfoType.MilitaryRank:
                        MilitaryRank = ctr;
                        break;

                    case InfoType.MilitarySvcBranch:
                        MilitarySvcBranch = ctr;
                        break;

                    case InfoType.MilitarySvcNumber:
                        MilitarySvcNumber = ctr;
                        break;

                    case InfoType.MilitaryUnit:
                        MilitaryUnit = ctr;
                        break;

                    case InfoType.MilitaryMeansOfEntry:
                        MilitaryMeansOfEntry = ctr;
                        break;

                    case InfoType.NextOfKin:
                        NextOfKin = ctr;
                        break;

                    case InfoType.MarriageNo:
                        MarriageNo = ctr;
                        break;

                    case InfoType.OfficesHeld:
                        OfficesHeld = ctr;
                        break;

                    case InfoType.PropertyDesc:
                        PropertyDesc = ctr;
                        break;

                    case InfoType.RangeNumber:
                        RangeNumber = ctr;
                        break;

                    case InfoType.SchoolGradeCompleted:
                        SchoolGradeCompleted = ctr;
                        break;

                    case InfoType.SchoolWithinYear:
                        SchoolWithinYear = ctr;
                        break;

                    case InfoType.SectionNumber:
                        SectionNumber = ctr;
                        break;

                    case InfoType.StudyProgram:
                        StudyProgram = ctr;
                        break;

                    case InfoType.TownshipNumber:
                        TownshipNumber = ctr;
                        break;

                    case InfoType.YearInSchool:
                        YearInSchool = ctr;
                        break;

                    case InfoType.LotNumber:
                        LotNumber = ctr;
                        break;

                    case InfoType.DischargeDate:
                        DischargeDate = ctr;
                        break;

                    case InfoType.RealEstate:
                        RealEstate = ctr;
                        break;

                    case InfoType.PersonalEstate:
                        PersonalEstate = ctr;
                        break;

                    case InfoType.Veteran:
                        Veteran = ctr;
                        break;

                    case InfoType.WhichWar:
                        WhichWar = ctr;
                        break;

                    case InfoType.Cremated:
                        Cremated = ctr;
                        break;

                    case InfoType.PlotSize:
                        PlotSize = ctr;
                        break;

                    case InfoType.PropertyName:
                        PropertyName = ctr;
                        break;

                    case InfoType.General1:
                        General1 = ctr;
                        break;

                    case InfoType.General2:
                        General2 = ctr;
                        break;

                    case InfoType.General3:
                        General3 = ctr;
                        break;

                    case InfoType.General4:
                        General4 = ctr;
                        break;

                    case InfoType.General5:
                        General5 = ctr;
                        break;

                    case InfoType.PassagePaidBy:
                        PassagePaidBy = ctr;
                        break;

                    case InfoType.Folio:  // census 
                        Folio = ctr;
                        break;

                    case InfoType.ScheduleNo:  // census
                        ScheduleNo = ctr;
                        break;

                    case InfoType.Remarks:
                        Remarks = ctr;
                        break;

                    // Info types not listed here record nothing. Such a record can still have
                    // entered EventLocDict above.
                    default:
                        // Unmatched info types leave every scalar field unchanged, so a later
                        // record can still set them.
                        break;
                }     
            }
        }

        /// <summary>
        /// Indexes the document-wide common records first and then the subject's detail records.
        /// Positions in the c-prefixed fields refer to docData.CommonContentRecs, not to the detail
        /// list. Calling this twice on the same instance would re-Add the same keys to the location
        /// dictionaries and throw ArgumentException, so a fresh instance is needed for each build.
        /// </summary>
        public void BuildContentDirectory(ESubjectType subjectType, DocumentSubjectModelVM docSubj, DocumentDataModelVM docData)
        {  
            // An empty CommonContentRecs leaves every c-prefixed field at -1, and the detail pass
            // still runs. A null docData throws NullReferenceException here before any field is
            // set.
            for (int ctr = 0; ctr < docData.CommonContentRecs.Count; ctr++)
            {
                // Day, Month, Year and FullDate are matched here as well as in the detail switch,
                // but they fill separate fields: cEvent* here and Event* there. The two sets point
                // into different lists.
                long infoTypeCode = docData.CommonContentRecs[ctr].INFOTYPECODE;

                // This switch has no role-code or subject-type checks, and it never touches the
                // dictionaries. Common records only ever set scalar fields.
                switch (infoTypeCode)
                {
                    case InfoType.Day:
                        cEventDay = ctr;   
                        break;

                    case InfoType.Month:
                        cEventMonth = ctr;  
                        break;

                    case InfoType.Year:
                        cEventYear = ctr; 
                        break;

                    case InfoType.FullDate:
                        cEventDate = ctr; 
                        break;

                    case InfoType.ArrivalPort:
                        cArrivalPort = ctr;
                        break;

                    case InfoType.ArrivalDate:
                        cArrivalDate = ctr;
                        break;

                    case InfoType.DeparturePort:
                        cDeparturePort = ctr;
                        break;

                    case InfoType.DepartureDate:
                        cDepartureDate = ctr;
                        break;

                    case InfoType.ShipName:
                        cShipName = ctr;
                        break;

                    case InfoType.ShipOwner:
                        cShipOwner = ctr;
                        break;

                    case InfoType.SchoolName:
                        cSchoolName = ctr;
                        break;

                    case InfoType.ChurchName:
                        cChurchName = ctr;
                        break;

                    case InfoType.CourtName:
                        cCourtName = ctr;
                        break;

                    case InfoType.CourtID:
                        cCourtID = ctr;
                        break;

                    case InfoType.CertificateNumber:
                        cCertNum = ctr;
                        break;

                    case InfoType.BurialNameLocation:
                        cBurialPlaceName = ctr;
                        break;

                    case InfoType.FuneralNameLocation:
                        cFuneralPlaceName = ctr;
                        break;

                    // LocationName fills cPlaceName from common records and PlaceName from detail
                    // records.
                    case InfoType.LocationName:
                        // If several common records carry LocationName, cPlaceName keeps the
                        // position of the last one.
                        cPlaceName = ctr;  
                        break;

                    case InfoType.UKClass:
                        cUKClass = ctr;
                        break;

                    case InfoType.UKPiece:
                        cUKPiece = ctr;
                        break;

                    default:
                        break;
                }
            }

            // The detail pass runs after the common pass. The two passes write different fields,
            // so this order changes no values, but the detail pass is where duplicate place keys
            // can throw.
            BuildDetailsDirectory(subjectType, docSubj, docData);
        }

        /// <summary>
        /// Handles detail records that carry a role code. Place roles fill the location
        /// dictionaries. Person roles (spouse, parents, biological parents, informant) fill the
        /// relative fields. Any role or info type not listed here is ignored, so its position is
        /// never recorded.
        /// </summary>
        private void ProcessItemsHavingRoleCodes(int idx, long infoTypeCode, long roleCode)
        {
            // TreeRoleType and CensusRelationType values share one switch. Since C# rejects
            // duplicate constant case labels, the role codes named here must all be distinct for
            // this to compile.
            switch (roleCode)
            {
                // ========================================== location-related
                case TreeRoleType.BirthLocation:
                    // Each place role dictionary accepts one position per info type. A second
                    // record with the same role and info type makes Add throw ArgumentException
                    // rather than overwrite, unlike EventLocDict.
                    BirthLocDict.Add(infoTypeCode, idx);   
                    break;

                case TreeRoleType.BurialLocation:
                    BurialLocDict.Add(infoTypeCode, idx);
                    break;

                case TreeRoleType.DeathLocation:
                    DeathLocDict.Add(infoTypeCode, idx);
                    break;

                case TreeRoleType.Destination:
                    DestinationDict.Add(infoTypeCode, idx);
                    break;

                case TreeRoleType.FathersResidenceLoc:
                    ResidenceFatherLocDict.Add(infoTypeCode, idx);
                    break;

                case TreeRoleType.FuneralLocation:
                    FuneralLocDict.Add(infoTypeCode, idx);
                    break;

                case TreeRoleType.MarriageLocation:
                    MarriageLocDict.Add(infoTypeCode, idx);
                    break;

                case TreeRoleType.MothersResidenceLoc:
                    ResidenceMotherLocDict.Add(infoTypeCode, idx);
                    break;

                case TreeRoleType.PreviousResidenceLoc:
                    PrevResidenceLocDict.Add(infoTypeCode, idx);
                    break;

                case TreeRoleType.ResidenceLocation:
                    ResidenceLocDict.Add(infoTypeCode, idx);
                    break;

                case TreeRoleType.ResidenceLocationPriorTo1935:
                    Residence1935LocDict.Add(infoTypeCode, idx);
                    break;

                // ========================================== people-related

                case CensusRelationType.Spouse:
                    // Only the full name is kept for a spouse. Other spouse records are dropped
                    // without being recorded.
                    if (infoTypeCode == InfoType.FullName)  // inf type 50922524721048290L
                    {
                        // Example: a Spouse-role FullName at index 11 sets SpouseFullName = 11. A
                        // Spouse-role Age record is ignored.
                        SpouseFullName = idx;
                    }
                    break;

                // The father branch keeps surname, given name, race, occupation, industry, full
                // name and birth place. Any other info type under this role is dropped.
                case CensusRelationType.Father:       
                    switch(infoTypeCode)  
                    {
                        case InfoType.SurnameActual:   // 50922524713815216L
                            FatherActualSurname = idx;
                            break;

                        case InfoType.GivenActual:   // 50922524713932581L
                            FatherActualGiven = idx;
                            break;

                        case InfoType.Race:   // 50922524714433548L
                            FatherRace = idx;
                            break;

                        case InfoType.Occupation:   // 50922524714002578L
                            FatherOccupation = idx;
                            break;

                        case InfoType.Industry:   // 50922524720299331L
                            FatherIndustry = idx;
                            break;

                        case InfoType.FullName:  // 50922524721048290L
                            FatherFullName = idx;  
                            break;

                        // Three info types all write FatherBirthPlace. Whichever of them comes
                        // last in the record list wins; the earlier positions are lost.
                        case InfoType.BirthLocation:   // 50922524714147297L
                            FatherBirthPlace = idx;    
                            break;

                        case InfoType.BornLocationName:  //   50922524721094436L
                            FatherBirthPlace = idx;
                            break;

                        // This code comes from Constants rather than InfoType. It counts as a
                        // third birth place code, so it also writes FatherBirthPlace.
                        case Constants.SUBJ_DOC_BPLACE_US_INFOTYPECODE:
                            FatherBirthPlace = idx;
                            break;

                        default:
                            break;
                    }
                    break;

                // The mother branch keeps the same info types as the father branch and writes the
                // matching Mother* fields.
                case CensusRelationType.Mother:
                    switch (infoTypeCode)
                    {
                        case InfoType.SurnameActual:   // 50922524713815216L
                            MotherActualSurname = idx;
                            break;

                        case InfoType.GivenActual:   // 50922524713932581L
                            MotherActualGiven = idx;
                            break;

                        case InfoType.Race:   // 50922524714433548L
                            MotherRace = idx;
                            break;

                        case InfoType.Occupation:   // 50922524714002578L
                            MotherOccupation = idx;
                            break;

                        case InfoType.Industry:   // 50922524720299331L
                            MotherIndustry = idx;
                            break;

                        case InfoType.FullName:  // 50922524721048290L
                            MotherFullName = idx;  
                            break;

                        // Same rule as for the father: the last of the three birth place info
                        // types in record order sets MotherBirthPlace.
                        case InfoType.BirthLocation:   // 50922524714147297L
                            MotherBirthPlace = idx;
                            break;

                        case InfoType.BornLocationName:  //   50922524721094436L
                            MotherBirthPlace = idx;
                            break;

                        // Like the father case, this shared birth place code also writes
                        // MotherBirthPlace.
                        case Constants.SUBJ_DOC_BPLACE_US_INFOTYPECODE:
                            MotherBirthPlace = idx;
                            break;

                        default:
                            break;
                    }
                    break;

                // Only the full name and the life status are kept for biological parents. Every
                // other info type under these roles is skipped.
                case TreeRoleType.BiolFather:
                    switch (infoTypeCode)
                    {
                        case InfoType.FullName:   // 50922524721048290L
                            BiolFatherFullName = idx;
                            break;

                        // LifeStatus is handled only for the two biological parent roles. For
                        // Father, Mother or Spouse it is dropped.
                        case InfoType.LifeStatus:   // 117831664569792518L
                            BiolFatherLifeStatus = idx;
                            break;

                        default:
                            break;
                    }
                    break;

                case TreeRoleType.BiolMother:
                    switch (infoTypeCode)
                    {
                        case InfoType.FullName:   // 50922524721048290L
                            BiolMotherFullName = idx;
                            break;

                        case InfoType.LifeStatus:   // 117831664569792518L
                            BiolMotherLifeStatus = idx;
                            break;

                        default:
                            break;
                    }
                    break;

                // Only the informant's full name is kept.
                case TreeRoleType.InformantName:
                    // Any other info type under the informant role is dropped.
                    switch (infoTypeCode)
                    {
                        case InfoType.FullName:   // 50922524721048290L
                            InformantFullName = idx;
                            break;

                        default:
                            break;
                    }
                    break;

                // An unlisted role code records nothing. Because the caller continues after this
                // method, such a record also misses EventLocDict and the scalar switch, so its
                // position is lost.
                default:
                    break;
            }
        }

        /// <summary>
        /// The parameter order differs from Dictionary.Add: the position comes before the info type
        /// code. The body swaps them back.
        /// </summary>
        private void AddLocItem(Dictionary<long, int> locDict, int idx, long itCode)
        {
            // Like the direct Add calls above, a key already in locDict throws ArgumentException
            // and leaves the existing position in place.
            locDict.Add(itCode, idx);
        }
    }
}
