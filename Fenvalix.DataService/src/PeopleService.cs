/*
 * Builds the person grid that sets a document's people beside their linked records in an external
 * file, and reads the grid back for export. GetPeopleTree walks the document subjects and checks
 * each person against its stored sync link. Where the external ID or name has changed it asks the
 * user, then updates or deletes the link, and BuildPersonTree builds one root row with one child
 * row per field. AddPersonMedia hangs media subtrees under a person row. LoadExportPerson and
 * LoadExportMedia turn checked rows back into export objects, matched by ExportTypeCode. A shared
 * counter numbers the rows.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Collections.ObjectModel;
using System.Text;

namespace Fenvalix.DataService
{
    public class PeopleService : IPeopleService
    {
        /// <summary>
        /// The constructor sets these four services. The two external objects below are not
        /// injected.
        /// </summary>
        private IFenvalixDialogService _dialogService;
        private IConfigService _configService;
        private IMediaService _mediaService;
        private IDataService _dataService;
        /// <summary>
        /// GetPeopleTree sets these and every row built afterwards copies them. Rows from an
        /// AddPersonMedia call made before any GetPeopleTree call therefore carry null here.
        /// </summary>
        private IExtDataAccess _extDataAccess;
        private IExtDataService _extDataService;
    
        /// <summary>
        /// Row counter shared by all the builders. GetNextRowID pre-increments it, and
        /// GetPeopleTree resets it before each person, so row IDs restart at 1 for every person.
        /// AddPersonMedia carries on from wherever the counter was left.
        /// </summary>
        private int _RowID = 0;

        /// <summary>
        /// Root rows of the person grid. ResetPeople and GetPeopleTree assign a new collection
        /// instead of clearing the old one, so code still holding the previous instance keeps its
        /// old rows.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<TreeGridRecordVM> People { get; set; }

        /// <summary>
        /// Only stores the services. The external access and service objects arrive later through
        /// GetPeopleTree.
        /// </summary>
        public PeopleService(IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, IDataService dataService)
        {
            _dialogService = dialogService;
            _configService = configService;
            _mediaService = mediaService;
            _dataService = dataService;
        }

        public void ResetPeople()
        {
            People = new ObservableCollection<TreeGridRecordVM>();
        }

        /// <summary>
        /// Returns a fresh People collection with one root row per subject whose SUBJECTTYPE is
        /// Person; other subject types are skipped. A null subjects collection gives an empty
        /// collection, not null. Both external arguments go into fields that every later row,
        /// including AddPersonMedia rows, picks up. Besides building rows, the method changes each
        /// SUBJECTVM's include flags, link IDs and UIDs, and it may show dialogs and write to or
        /// delete from the sync table.
        /// </summary>
        public ObservableCollection<TreeGridRecordVM> GetPeopleTree(ObservableCollection<DocumentSubjectModelVM> subjects, IExtDataAccess ExtDBAccess, IExtDataService ExtDBService)
        {
            TreeGridRecordVM PersonTree;
            People = new System.Collections.ObjectModel.ObservableCollection<TreeGridRecordVM>();
            _extDataAccess = ExtDBAccess;
            _extDataService = ExtDBService;

            if (subjects == null)
                return People;

            foreach (DocumentSubjectModelVM record in subjects)
            {
                if (record.Subject.SUBJECTTYPE != (int)Common.ESubjectType.Person)
                    continue;

                // A sex value that does not start with an uppercase M or F is looked for in the
                // subject's detail records, but only while a current document exists.
                // CheckDetailsForSex overwrites SEX only when it finds an M or F value.
                if (!record.Subject.SEX.StartsWith("M") && !record.Subject.SEX.StartsWith("F"))
                {
                    if (_dataService.GetCurrentDocument() != null)
                        CheckDetailsForSex(record.Subject, record);    
                }

                // Every person starts with an empty CPerson and these default include flags, which
                // hold for people with no stored link. The linked branches below either recompute
                // the flags or reset them. Marriage and the unspecified citation start off.
                record.Subject.ExternalPerson = new Common.CPerson();
                record.Subject.IncGiven = true;
                record.Subject.IncSuffix = true;
                record.Subject.IncSurname = true;
                record.Subject.IncPrefix = true;
                record.Subject.IncNickname = true;
                record.Subject.IncSex = true;
                record.Subject.IncBirth = true;
                record.Subject.IncMarriage = false;
                record.Subject.IncDeath = true;
                record.Subject.IncCiteName = true;
                record.Subject.IncCiteUnspecified = false;
                record.Subject.IncAFN = true;
                record.Subject.IncRefNo = true;
                record.Subject.IncFSID = true;
                record.Subject.ISLIVING = true;

                // The sync file is looked up by the external file's path. When none is registered,
                // syncFileID falls back to 0 through GetValueOrDefault, and the link lookup runs
                // with that ID.
                Fenvalix.DataAccess.EXTERNALSYNCFILE syncFile = _dataService.GetDataAccess().GetSyncFileByName(ExtDBAccess.FilePath);
                long? syncFileID = syncFile?.SYNCFILEID;
                Models.EXTERNALSYNC ESync = _dataService.GetExternalLinksByIDToFile(Common.ESyncType.Person, record.Subject.SUBJECTID, syncFileID.GetValueOrDefault());
                // A stored link exists, so the subject and the CPerson both get its first sync ID
                // and match until GetExternalPersonByID runs. That call gets the CPerson with the
                // stored IDs, and its boolean result decides whether the external person counts as
                // found.
                if (ESync != null)
                {
                    record.Subject.LinkedID = ESync.SYNCID1;
                    record.Subject.ExternalPerson.LinkedID = ESync.SYNCID1;
                    record.Subject.ExternalPerson.UniqueID = ESync.SYNCUNIQUEID;
                    record.Subject.ExternalPerson.Include = ExtDBAccess.GetExternalPersonByID(record.Subject.ExternalPerson);
                    // External person found. The flags are reset, then each field with a non-empty
                    // external value has its include flag cleared, so a local value is offered
                    // only where the external record is empty. Example: external Surname "Smith"
                    // and empty Given leave IncSurname false and IncGiven true. Birth and death
                    // are cleared if either the year or the location is present. Unlike the
                    // defaults above, IncCiteName is off here.
                    if (record.Subject.ExternalPerson.Include)
                    {
                        record.Subject.IncGiven = true;
                        record.Subject.IncSuffix = true;
                        record.Subject.IncSurname = true;
                        record.Subject.IncPrefix = true;
                        record.Subject.IncNickname = true;
                        record.Subject.IncSex = true;
                        record.Subject.IncBirth = true;
                        record.Subject.IncMarriage = false;
                        record.Subject.IncDeath = true;
                        record.Subject.IncCiteName = false;
                        record.Subject.IncCiteUnspecified = false;
                        record.Subject.IncAFN = true;
                        record.Subject.IncRefNo = true;
                        record.Subject.IncFSID = true;

                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.Given))
                            record.Subject.IncGiven = false;
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.Surname))
                            record.Subject.IncSurname = false;
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.Prefix))
                            record.Subject.IncPrefix = false;
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.Suffix))
                            record.Subject.IncSuffix = false;
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.NickName))
                            record.Subject.IncNickname = false;
                        // Sex counts as present only when it is exactly "M" or "F". Any other
                        // non-empty value keeps IncSex on, so the local value is offered instead.
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.Sex))
                        {
                            if (record.Subject.ExternalPerson.Sex == "M" || record.Subject.ExternalPerson.Sex == "F")
                                record.Subject.IncSex = false;
                            else
                                record.Subject.IncSex = true;
                        }
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.BirthYear))
                            record.Subject.IncBirth = false;
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.BirthLoc))
                            record.Subject.IncBirth = false;
                        // Marriage stays off either way, because its flag was already false.
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.MarriageYear))
                            record.Subject.IncMarriage = false;
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.DeathYear))
                            record.Subject.IncDeath = false;
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.DeathLoc))
                            record.Subject.IncDeath = false;
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.RefNo))
                            record.Subject.IncRefNo = false;
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.AFN))
                            record.Subject.IncAFN = false;
                        if (!string.IsNullOrEmpty(record.Subject.ExternalPerson.FSID))
                            record.Subject.IncFSID = false;

                        // confirmed stays null when nothing changed, is true to keep and refresh
                        // the link, and false to drop it. A null answer from the Yes/No dialog is
                        // used as is, so it acts like no change.
                        string msg = "";
                        bool? confirmed = null;

                        // The IDs can differ only if GetExternalPersonByID changed
                        // ExternalPerson.LinkedID, since both were set from the same stored value
                        // just above. Names are compared case-insensitively: Name1 against the
                        // surname, Name2 against the given name.
                        if (record.Subject.LinkedID != record.Subject.ExternalPerson.LinkedID)
                        {
                            // Same names under a new ID: the user is only warned, and the change
                            // is accepted as if they had answered Yes.
                            if (string.Compare(record.Subject.Name1, record.Subject.ExternalPerson.Surname, true) == 0 && string.Compare(record.Subject.Name2, record.Subject.ExternalPerson.Given, true) == 0)
                            {
                                //names match
                                msg = $"The identification number (RIN) for {record.Subject.Name2} {record.Subject.Name1} has changed in the external file.";
                                msg += Environment.NewLine;
                                msg += $"Was: {record.Subject.LinkedID}, Now: {record.Subject.ExternalPerson.LinkedID}";
                                msg += Environment.NewLine;
                                msg += "Check the data carefully.";
                                _dialogService.ShowWarningMessage(msg, "Unexpected Data Found in External File");
                                confirmed = true;
                            }
                            else
                            {
                                // Different names under a new ID: the user decides whether the
                                // link still holds. Answering No removes the link below.
                                msg = $"The identification number/RIN ({record.Subject.LinkedID}) for {record.Subject.Name2} {record.Subject.Name1} has changed in the external file.";
                                msg += Environment.NewLine;
                                msg += $"Now: ({record.Subject.ExternalPerson.LinkedID}) {record.Subject.ExternalPerson.Given} {record.Subject.ExternalPerson.Surname}";
                                msg += Environment.NewLine;
                                msg += "Is this still the same person? (Select No to clear the link)";
                                confirmed = _dialogService.ShowYesNoMessage(msg, "Unexpected Data Found in External File");
                            }

                        }
                        else
                        {
                            // The ID is unchanged but the surname or the given name no longer
                            // matches, ignoring case, so the user decides. When both names match,
                            // no dialog appears and confirmed stays null.
                            if (string.Compare(record.Subject.Name1, record.Subject.ExternalPerson.Surname, true) != 0 || string.Compare(record.Subject.Name2, record.Subject.ExternalPerson.Given, true) != 0)
                            {
                                msg = $"The name for {record.Subject.Name2} {record.Subject.Name1} (ID/RIN: {record.Subject.LinkedID}) now differs from the external file.";
                                msg += Environment.NewLine;
                                msg += $"Now: {record.Subject.ExternalPerson.Given} {record.Subject.ExternalPerson.Surname}";
                                msg += Environment.NewLine;
                                msg += "Is this still the same person? (Select No to clear the link)";
                                confirmed = _dialogService.ShowYesNoMessage(msg, "Unexpected Data Found in External File");
                            }
                        }

                        if (confirmed != null)
                        {
                            // Yes: the sync row is rewritten with the new first sync ID. Every
                            // other stored column is copied and UPDATEDDATE is set to the current
                            // UTC time, while UPDATEDBYID keeps its old value.
                            if ((bool)confirmed == true)
                            {
                                Fenvalix.DataAccess.EXTERNALSYNC updSync = new Fenvalix.DataAccess.EXTERNALSYNC()
                                {
                                    SYNCID = ESync.SYNCID,
                                    SYNCID1 = record.Subject.ExternalPerson.LinkedID,
                                    SYNCID2 = ESync.SYNCID2,
                                    SYNCID3 = ESync.SYNCID3,
                                    SYNCID4 = ESync.SYNCID4,
                                    UIDLIST = ESync.UIDLIST,
                                    CLOOZID = ESync.CLOOZID,
                                    CLOOZRECTYPE = ESync.CLOOZRECTYPE,
                                    SYNCFILEID = ESync.SYNCFILEID,
                                    SYNCUNIQUEID = ESync.SYNCUNIQUEID,
                                    CREATEDBYID = ESync.CREATEDBYID,
                                    CREATEDDATE = ESync.CREATEDDATE,
                                    UPDATEDBYID = ESync.UPDATEDBYID,
                                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                                };
                                _dataService.UpdateFenvalixEntity(updSync);
                                record.Subject.LinkedID = record.Subject.ExternalPerson.LinkedID;
                            }
                            else
                            {
                                //delete the sync record
                                _dataService.DeleteFenvalixEntity<Fenvalix.DataAccess.EXTERNALSYNC>(ESync.SYNCID);

                                // No: the stored link row is deleted, and the subject loses its
                                // link ID and external data, so the grid shows it as unlinked. The
                                // include flags worked out above from the old external values stay
                                // as they were.
                                record.Subject.LinkedID = "";
                                record.Subject.ExternalPerson = new CPerson();
                            }

                        }

                        //try to update some things (ie UIDs)
                        if (confirmed != false)
                        {
                        // Runs for Yes and also when no dialog was needed (null). The subject
                        // takes the external link ID, IDIR, FSID, AFN, reference number and living
                        // flag, overwriting its own values. Its UID list is merged with the
                        // external UID through UIDUtils.CombineUIDLists.
                        record.Subject.LinkedID = record.Subject.ExternalPerson.LinkedID;
                        record.Subject.IDIR = record.Subject.ExternalPerson.IDIR;
                        record.Subject.FSFTID = record.Subject.ExternalPerson.FSID;

                        record.Subject.UIDLIST = UIDUtils.CombineUIDLists(record.Subject.UIDLIST, record.Subject.ExternalPerson.UID);

                        record.Subject.AFN = record.Subject.ExternalPerson.AFN;
                        record.Subject.RefNo = record.Subject.ExternalPerson.RefNo;
                        record.Subject.ISLIVING = record.Subject.ExternalPerson.IsLiving;
                        }
                    }

                    else
                    {
                        // The stored link returned no external person. The CPerson is blanked
                        // field by field, with IsLiving set back to true, and the stored sync row
                        // is deleted without asking. The subject is unlinked with IDIR 0 and
                        // default include flags.
                        record.Subject.ExternalPerson.Include = false;
                        record.Subject.ExternalPerson.LinkedID = "";
                        record.Subject.ExternalPerson.UniqueID = "";
                        record.Subject.ExternalPerson.Given = "";
                        record.Subject.ExternalPerson.Surname = "";
                        record.Subject.ExternalPerson.BirthYear = "";
                        record.Subject.ExternalPerson.BirthLoc = "";
                        record.Subject.ExternalPerson.DeathYear = "";
                        record.Subject.ExternalPerson.DeathLoc = "";
                        record.Subject.ExternalPerson.MarriageYear = "";
                        record.Subject.ExternalPerson.MarriageLoc = "";
                        record.Subject.ExternalPerson.AlternatePersonID = "";
                        record.Subject.ExternalPerson.UserField1 = "";
                        record.Subject.ExternalPerson.UserField2 = "";
                        record.Subject.ExternalPerson.AltSurnames = "";
                        record.Subject.ExternalPerson.NickName = "";
                        record.Subject.ExternalPerson.Prefix = "";
                        record.Subject.ExternalPerson.Suffix = "";
                        record.Subject.ExternalPerson.RefNo = "";
                        record.Subject.ExternalPerson.AFN = "";
                        record.Subject.ExternalPerson.FSID = "";
                        record.Subject.ExternalPerson.UID = "";
                        record.Subject.ExternalPerson.IsLiving = true;

                        _dataService.GetDataAccess().DeleteRecord<Fenvalix.DataAccess.EXTERNALSYNC>(ESync.SYNCID);

                        record.Subject.IDIR = 0;
                        record.Subject.LinkedID = "";
                        record.Subject.IncGiven = true;
                        record.Subject.IncSuffix = true;
                        record.Subject.IncSurname = true;
                        record.Subject.IncPrefix = true;
                        record.Subject.IncNickname = true;
                        record.Subject.IncSex = true;
                        record.Subject.IncBirth = true;
                        record.Subject.IncMarriage = false;
                        record.Subject.IncDeath = true;
                        record.Subject.IncCiteName = false;
                        record.Subject.IncCiteUnspecified = false;
                        record.Subject.IncAFN = true;
                        record.Subject.IncRefNo = true;
                        record.Subject.ExternalPerson.IncFSID = true;
                    }
                }

                // Numbering restarts for each person, so this person's root row gets ID 1 and its
                // sixteen field rows get 2 to 17.
                ResetRowID();
                PersonTree = BuildPersonTree(record.Subject);
                // The principal flag comes from the document link when there is one; otherwise the
                // model keeps its default.
                if (record.SUBJDOCLINK != null)
                {
                    ((PeopleGridModel)PersonTree.Model).IsPrincipal =  record.SUBJDOCLINK.ISPRINCIPALSUBJECT;
                }

                if (PersonTree != null)
                    People.Add(PersonTree);
            }

            return People;
        }

        /// <summary>
        /// Puts the external birth, marriage and death years into one short summary, skipping empty
        /// parts and placing ", " only between parts that are present. Example: BirthYear "1850",
        /// MarriageYear empty, DeathYear "1910" gives "b: 1850, d: 1910"; three empty years give an
        /// empty string. Each year is read through Length, so none of them may be null.
        /// </summary>
        public string BuildExtVitalString(CPerson ePerson)
        {
            StringBuilder strValue = new StringBuilder();
            bool isAdding = false;


            isAdding = false;

            if (ePerson.BirthYear.Length > 0)
            {
                strValue.Append($"b: {ePerson.BirthYear}");
                isAdding = true;
            }

            if (ePerson.MarriageYear.Length > 0)
            {
                if (isAdding)
                    strValue.Append(", ");

                strValue.Append($"m: {ePerson.MarriageYear}");
                isAdding = true;
            }

            if (ePerson.DeathYear.Length > 0)
            {
                if (isAdding)
                    strValue.Append(", ");

                strValue.Append($"d: {ePerson.DeathYear}");
            }

            return strValue.ToString();
        }
        /// <summary>
        /// Builds one person's root row and its sixteen field rows. Column 1 of the root holds the
        /// full name, column 2 the external summary from BuildExtVitalString, column 3 the local
        /// summary in the same b/m/d format, and column 4 the external link ID. The root takes the
        /// next row ID, which is 1 right after GetPeopleTree's reset.
        /// </summary>
        private TreeGridRecordVM BuildPersonTree(SUBJECTVM subject)
        {
            string strName = _dataService.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, ESubjectType.Person);
            StringBuilder strValue = new StringBuilder();
            StringBuilder strVitalInfo = new StringBuilder();
            bool isAdding = false;


            isAdding = false;

            // EVENT1DATE, EVENT2DATE and EVENT3DATE are read as birth, marriage and death,
            // matching the b:, m: and d: labels. Each is read through Length, so none of them may
            // be null.
            if (subject.EVENT1DATE.Length > 0)
            {
                strVitalInfo.Append($"b: {subject.EVENT1DATE}");
                isAdding = true;
            }

            if (subject.EVENT2DATE.Length > 0)
            {
                if (isAdding)
                    strVitalInfo.Append(", ");

                strVitalInfo.Append($"m: {subject.EVENT2DATE}");
                isAdding = true;
            }

            if (subject.EVENT3DATE.Length > 0)
            {
                if (isAdding)
                    strVitalInfo.Append(", ");

                strVitalInfo.Append($"d: {subject.EVENT3DATE}");
            }

            // The root's model wraps the subject itself. Child rows reuse that SourceObject, and
            // LoadExportPerson casts it back to SUBJECTVM. Column 4 falls back to an empty string
            // when there is no link ID; it is marked editable and column 2 is not.
            TreeGridRecordVM pgm = new TreeGridRecordVM(new PeopleGridModel(this, subject, GetNextRowID())
            {
                ActivePerson = true,
                Column1Text = strName,
                Column2Text = BuildExtVitalString(subject.ExternalPerson),
                Column3Text = strVitalInfo.ToString(),
                Column4Text = subject.ExternalPerson.LinkedID ?? "",
                Editable2 = false,
                Editable4 = true,
                IsChecked = true,
                Selectable = true,
                Level = 1,
                RecType = Common.ETreeRecordType.Entity,
                ExportTypeCode = 11,
                SubjectID = subject.SUBJECTID,
                TargetID = subject.SUBJECTID,
            });
            // Rows keep the external access and service objects stored by GetPeopleTree.
            pgm.ExternalDataAccess = _extDataAccess;
            pgm.ExternalDataService = _extDataService;

            //set the includes properly
            if (string.IsNullOrEmpty(subject.Name1))
                subject.IncSurname = false;

            // Together with the surname check just above, these checks only ever clear include
            // flags. A field ends up checked only if GetPeopleTree left its flag on and the local
            // value is non-empty. Example: an unlinked person with an empty Name3 gets IncPrefix
            // false, and a linked person whose external surname is set stays unchecked for surname
            // even with a local Name1. Birth and death count as present if either the date or the
            // location is filled.
            if (string.IsNullOrEmpty(subject.Name2))
                subject.IncGiven = false;

            if (string.IsNullOrEmpty(subject.Name3))
                subject.IncPrefix = false;

            if (string.IsNullOrEmpty(subject.Name4))
                subject.IncSuffix = false;

            if (string.IsNullOrEmpty(subject.NICKNAME))
                subject.IncNickname = false;

            if (string.IsNullOrEmpty(subject.EVENT1DATE) && string.IsNullOrEmpty(subject.EVENT1LOCATION))
                subject.IncBirth = false;

            if (string.IsNullOrEmpty(subject.EVENT3DATE) && string.IsNullOrEmpty(subject.EVENT3LOCATION))
                subject.IncDeath = false;

            if (string.IsNullOrEmpty(subject.RefNo))
                subject.IncRefNo = false;

            if (string.IsNullOrEmpty(subject.AFN))
                subject.IncAFN = false;

            if (string.IsNullOrEmpty(subject.SEX))
                subject.IncSex = false;

            if (string.IsNullOrEmpty(subject.FSFTID))
                subject.IncFSID = false;

            // Each field row pairs a label, the external value (column 2) and the local value
            // (column 3). The type code is what LoadExportPerson and UpdateExternalPersonData
            // switch on to map the row back to a CPerson field, so label, code and value must stay
            // together. Birth date and location share IncBirth, and death date and location share
            // IncDeath, though LoadExportPerson reads them into separate flags.
            pgm.Children.Add(BuildPersonItem("Given name(s):", subject.ExternalPerson.Given, subject.Name2, subject.IncGiven, true, true, 902, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem("Surname:", subject.ExternalPerson.Surname, subject.Name1, subject.IncSurname, true, true, 903, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem("Prefix:", subject.ExternalPerson.Prefix, subject.Name3, subject.IncPrefix, true, true, 901, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem("Suffix:", subject.ExternalPerson.Suffix, subject.Name4, subject.IncSuffix, true, true, 904, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem("Nickname:", subject.ExternalPerson.NickName, subject.NICKNAME, subject.IncNickname, true, true, 906, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem("Sex:", subject.ExternalPerson.Sex, subject.SEX, subject.IncSex, true, true, 12, 2, subject.SUBJECTID, pgm));
            // No marriage row is built, so the marriage date appears only in the root's summary
            // and IncMarriage never reaches a row.
            pgm.Children.Add(BuildPersonItem("Birth Date:", subject.ExternalPerson.BirthYear, subject.EVENT1DATE, subject.IncBirth, true, true, 13, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem("Birth Location:", subject.ExternalPerson.BirthLoc, subject.EVENT1LOCATION, subject.IncBirth, true, true, 14, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem("Death Date:", subject.ExternalPerson.DeathYear, subject.EVENT3DATE, subject.IncDeath, true, true, 15, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem("Death Location:", subject.ExternalPerson.DeathLoc, subject.EVENT3LOCATION, subject.IncDeath, true, true, 16, 2, subject.SUBJECTID, pgm));
            // Alternate ID and the two user fields have no external value: column 2 is empty, and
            // they start unchecked, unselectable and read-only. The user field labels are the
            // header texts from the current options.
            pgm.Children.Add(BuildPersonItem("Alternate ID:", "", subject.ALTERNATEID, false, false, false, 20, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem(_configService.GetOptions().UserField1Header, "", subject.ALTFIELD1, false, false, false, 21, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem(_configService.GetOptions().UserField2Header, "", subject.ALTFIELD2, false, false, false, 22, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem("User ID:", subject.ExternalPerson.RefNo, subject.RefNo, subject.IncRefNo, true, true, 17, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem("AFN:", subject.ExternalPerson.AFN, subject.AFN, subject.IncAFN, true, true, 18, 2, subject.SUBJECTID, pgm));
            pgm.Children.Add(BuildPersonItem("FSFT ID:", subject.ExternalPerson.FSID, subject.FSFTID, subject.IncFSID, true, true, 19, 2, subject.SUBJECTID, pgm));

            return pgm;
        }

        /// <summary>
        /// Scans the subject's detail records in order. The first value from a sex column that
        /// starts with an uppercase M or F is copied into SEX and the scan stops; if none
        /// qualifies, SEX stays as it was. INFODESCCODE and VALUE are turned into strings with
        /// ToString, so neither may be null.
        /// </summary>
        private void CheckDetailsForSex(SUBJECTVM person, DocumentSubjectModelVM docSubject)
        {
            foreach (var rec in docSubject.DetailContentRecs)
            {
                if (_dataService.IsSexColumn(rec.INFODESCCODE.ToString()))
                {
                    string strSEX = rec.VALUE.ToString();
                    if (strSEX.StartsWith("M") || strSEX.StartsWith("F"))
                    {
                        person.SEX = strSEX;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Creates one field row under a person root. Its model shares the parent's SourceObject,
        /// so every field row points to the same subject, and its row ID comes from the shared
        /// counter. TargetID and SubjectID become 0 when subjectID is null. Column 2 is never
        /// editable, column 3 is editable only when isDataEditable is set, and column 4 is empty.
        /// The parent link and external accessors are set before Validate runs.
        /// </summary>
        private TreeGridRecordVM BuildPersonItem(string txt1, string txt2, string txt3, bool isChecked, bool isSelectable, bool isDataEditable, int typeCode, int level, long? subjectID, TreeGridRecordVM parentgm)
        {
            TreeGridRecordVM trgm = new TreeGridRecordVM(new PeopleGridModel(this, ((PeopleGridModel)parentgm.Model).SourceObject, parentgm.RowID)
            {
                TargetID = subjectID.GetValueOrDefault(),
                SubjectID = subjectID.GetValueOrDefault(),
                RowID = GetNextRowID(),
                IsForExport = true,
                Column1Text = txt1,
                Column2Text = txt2,
                Column3Text = txt3,
                Column4Text = "",
                Editable2 = false,
                Editable3 = isDataEditable,
                IsChecked = isChecked,
                Selectable = isSelectable,
                NumPrincipals = 0,
                RecType = Common.ETreeRecordType.Entry,
                ExportTypeCode = typeCode,
                Level = level,
                MediaID = 0,
                SourceType = ETreeSourceType.None
            });
            trgm.ParentRec = parentgm;
            trgm.ExternalDataAccess = _extDataAccess;
            trgm.ExternalDataService = _extDataService;
            trgm.Validate();
            
            return trgm;
        }

        /// <summary>
        /// Adds one "Media:" row (type 950) one level below parentPGM with a count message, then
        /// one subtree per media link of the document. The date is formatted once from the
        /// document's MONTH (0 when null), DAY and YEAR in the configured month style. It is
        /// written into each link's DateTaken, which both the Date row and LoadExportMedia read
        /// later. With no links only the header row is added. defChkd sets the header's check
        /// state, which every media row copies.
        /// </summary>
        public void AddPersonMedia(TreeGridRecordVM parentPGM, DocumentDataModelVM currentDoc, bool defChkd)
        {
            ChangeTrackingCollection<MediaLinkModelVM> mediaItems = currentDoc.MediaLinks;
            string strDate = ClzDateResources.FormatSingleDate(currentDoc.MONTH.GetValueOrDefault(), Common.EDateLanguage.dlEnglish, this._configService.GetOptions().MonthNameFormat, this._configService.GetOptions().ShowMonthAllCaps, currentDoc.DAY, currentDoc.YEAR);

            string strText = $"{mediaItems.Count} item(s) is/are attached to the Information Record.";
            if (mediaItems.Count == 0)
                strText = "No items are attached to the Information Record.";

            parentPGM.Children.Add(BuildPersonItem("Media:", "", strText, defChkd, true, false, 950, parentPGM.Level + 1, parentPGM.SubjectID, parentPGM));
                                                    
            // The count is at least one after the Add above, so the last child is always the Media
            // row just built, and each media subtree attaches under it.
            if (parentPGM.Children.Count > 0)
            {
                TreeGridRecordVM mediachild = parentPGM.Children[parentPGM.Children.Count - 1];
                foreach(MediaLinkModelVM mediaItem in mediaItems)
                {
                    mediaItem.DateTaken = strDate;
                    mediachild.Children.Add(BuildMediaTree(mediaItem, mediachild, currentDoc));
                }
            }
        }
        /// <summary>
        /// Builds a row for one media file plus four detail rows: caption, date, description and
        /// filing ref. Column 1 holds the file name and column 3 its folder or URL prefix, which
        /// LoadExportMedia exports as FileName and FilePath. The caption and description are put
        /// together from the document's event type, place, subjects and descriptions, as traced
        /// below.
        /// </summary>
        private TreeGridRecordVM BuildMediaTree(MediaLinkModelVM mediaItem, TreeGridRecordVM parentPGM, DocumentDataModelVM currentDoc)
        {
            string strCaption;
            string mediaPath;
            
            // URLs longer than 260 characters are split by hand at the last "/"; "http" checked
            // after lowering also covers https. Example: a 300-character URL ending in
            // "/photo.jpg" gives caption "photo.jpg" and the rest, slash included, as the path.
            // When the slash is missing, is at index 0 or is the last character, the caption reads
            // "Invalid path" and the path is cut to its first 257 characters plus "...". All other
            // paths go through System.IO.Path.
            if (mediaItem.Media.FILEPATH.ToLower().StartsWith("http") && mediaItem.Media.FILEPATH.Length > 260)
            {
                int pos = mediaItem.Media.FILEPATH.LastIndexOf("/");
                if (mediaItem.Media.FILEPATH.Length > (pos + 1) && pos > 0)
                {
                    strCaption = mediaItem.Media.FILEPATH.Substring(pos + 1);
                    mediaPath = mediaItem.Media.FILEPATH.Substring(0, pos + 1);
                }
                else
                {
                    strCaption = "Invalid path";
                    mediaPath = mediaItem.Media.FILEPATH.Substring(0, 257) + "...";
                }
            }
            else
            {
                strCaption = System.IO.Path.GetFileName(mediaItem.Media.FILEPATH);
                mediaPath = System.IO.Path.GetDirectoryName(mediaItem.Media.FILEPATH);
            }

            // The media row wraps the MediaLinkModelVM, which LoadExportMedia casts back to read
            // DateTaken, and copies its check state from the Media header row. Only
            // ExternalDataAccess is set on it, not ExternalDataService.
            TreeGridRecordVM mediaGm = new TreeGridRecordVM(new PeopleGridModel(this, mediaItem, parentPGM.RowID) 
            {
                Column1Text = strCaption,
                Column2Text = "",
                Column3Text = mediaPath,
                SourceType = ETreeSourceType.Media,
                IsForExport = true,
                Editable2 = false,
                Editable3 = false,
                Selectable = true,
                IsChecked = parentPGM.IsChecked,
                RowID = GetNextRowID(),
                MediaID = mediaItem.Media.MEDIAID,
                ExportTypeCode = 960
            });
            mediaGm.ParentRec = parentPGM;
            mediaGm.ExternalDataAccess = _extDataAccess;

            // extraDetail is true for any of the photo, map, audio and video templates; each line
            // ORs one more comparison into the one before. A null TEMPLATECODE is compared as 0.
            bool isTemplate1 = currentDoc.TEMPLATECODE.GetValueOrDefault() == Constants.PHOTO_TEMPLATE;
            bool isTemplate2 = isTemplate1 | currentDoc.TEMPLATECODE.GetValueOrDefault() == Constants.MAP_TEMPLATE;
            bool isTemplate3 = isTemplate2 | currentDoc.TEMPLATECODE.GetValueOrDefault() == Constants.AUDIO_TEMPLATE;
            bool extraDetail = isTemplate3 | currentDoc.TEMPLATECODE.GetValueOrDefault() == Constants.VIDEO_TEMPLATE;

            _ = _dataService.GetCurrentDocument().USERFILEID;

            StringBuilder captionV = new StringBuilder();
            StringBuilder descriptionV = new StringBuilder();

            // With a real event type (non-null, positive and not NONE_EVENTTYPE) and no media
            // title, the caption becomes "EventName: place". With a title, the caption is the
            // title and that event line, plus a newline, goes into the description instead. For
            // the four media templates the place is the common content value found through
            // MEDIA_SUBJECT_INFOTYPECODE; otherwise it is PLACESUMMARY. Example: event "Burial",
            // no title, place summary "Leeds" gives the caption "Burial: Leeds".
            if (currentDoc.EVENTTYPECODE != null && currentDoc.EVENTTYPECODE > 0 && currentDoc.EVENTTYPECODE != Constants.NONE_EVENTTYPE)
            {
                if (string.IsNullOrEmpty(mediaItem.Media.TITLE))
                {
                    captionV.Append(_dataService.GetEventType((long)currentDoc.EVENTTYPECODE).EVENTTYPENAME);
                    captionV.Append(": ");
                    if (extraDetail)
                    {
                        // A missing info-desc ID becomes 0 and is looked up as "0". When no common
                        // record comes back, or its value is empty, nothing follows the ": ".
                        long placeID = currentDoc.GetContentInfoDesc(Constants.MEDIA_SUBJECT_INFOTYPECODE, false) ?? 0;
                        var commonRec = currentDoc.GetCommonContentRec(placeID.ToString());
                        if (commonRec != null)
                        {
                            string place = commonRec.VALUE;
                            if (!string.IsNullOrEmpty(place))
                                captionV.Append(place);
                        }
                    }
                    else
                    {
                        captionV.Append(currentDoc.PLACESUMMARY);
                    }
                }
                else
                {
                    if (!string.IsNullOrEmpty(mediaItem.Media.TITLE))
                        captionV.Append(mediaItem.Media.TITLE);
                    descriptionV.Append(_dataService.GetEventType((long)currentDoc.EVENTTYPECODE).EVENTTYPENAME);
                    descriptionV.Append(": ");
                    if (extraDetail)
                    {
                        long placeID = currentDoc.GetContentInfoDesc(Constants.MEDIA_SUBJECT_INFOTYPECODE, false) ?? 0;
                        var commonRec = currentDoc.GetCommonContentRec(placeID.ToString());
                        if (commonRec != null)
                        {
                            string place = commonRec.VALUE;
                            if (!string.IsNullOrEmpty(place))
                                descriptionV.Append(place);
                        }
                    }
                    else
                    {
                        descriptionV.Append(currentDoc.PLACESUMMARY);
                    }
                    descriptionV.Append(Environment.NewLine);
                }
            }
            else
            {
                // Without an event type the caption is just the title, which may be empty, and the
                // description starts with the place line and a newline.
                if (!string.IsNullOrEmpty(mediaItem.Media.TITLE))
                    captionV.Append(mediaItem.Media.TITLE);
                if (extraDetail)
                {
                    long placeID = currentDoc.GetContentInfoDesc(Constants.MEDIA_SUBJECT_INFOTYPECODE, false) ?? 0;
                    var commonRec = currentDoc.GetCommonContentRec(placeID.ToString());
                    if (commonRec != null)
                    {
                        string place = commonRec.VALUE;
                        if (!string.IsNullOrEmpty(place))
                            descriptionV.Append(place);
                    }
                }
                else
                {
                    descriptionV.Append(currentDoc.PLACESUMMARY);
                }
                descriptionV.Append(Environment.NewLine);
            }

            // Only the four media templates build the long description. It holds the place summary
            // if set, one line per document subject, the document description, and then the link's
            // own description when it differs from the document's, ignoring case.
            if (extraDetail)
            {
                // The info-desc IDs for surname, given name, prefix, suffix and age are looked up
                // once for all subjects. Each falls back to 0 when the document has none.
                long key1 = currentDoc.GetContentInfoDesc(Constants.SUBJ_DOC_SURNAME_INFOTYPECODE, true) ?? 0;
                long key2 = currentDoc.GetContentInfoDesc(Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE, true) ?? 0;
                long key3 = currentDoc.GetContentInfoDesc(Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE, true) ?? 0;
                long key4 = currentDoc.GetContentInfoDesc(Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE, true) ?? 0;
                long key5 = currentDoc.GetContentInfoDesc(Constants.SUBJ_DOC_AGE_INFOTYPECODE, true) ?? 0;

                // Under these templates the earlier place line came from the common content
                // record, so this is where PLACESUMMARY enters the description.
                if (!string.IsNullOrEmpty(currentDoc.PLACESUMMARY))
                    descriptionV.Append(currentDoc.PLACESUMMARY + Environment.NewLine);

                string fn, ln, gn, pn, sfn;

                foreach (var rec in currentDoc.DocSubjects)
                {
                    fn = "";
                    ln = "";
                    gn = "";
                    pn = "";
                    sfn = "";

                    // Values are read per subject. The four name parts go to BuildFullName in the
                    // same surname, given, prefix, suffix order that BuildPersonTree uses for
                    // Name1 to Name4, and the age value goes into sfn.
                    var drec = currentDoc.GetDetailContentRec(key1, rec);
                    if (drec != null)
                        fn = drec.VALUE;
                    drec = currentDoc.GetDetailContentRec(key2, rec);
                    if (drec != null)
                        ln = drec.VALUE;
                    drec = currentDoc.GetDetailContentRec(key3, rec);
                    if (drec != null)
                        gn = drec.VALUE;
                    drec = currentDoc.GetDetailContentRec(key4, rec);
                    if (drec != null)
                        pn = drec.VALUE;
                    drec = currentDoc.GetDetailContentRec(key5, rec);
                    if (drec != null)
                        sfn = drec.VALUE;

                    drec = currentDoc.GetDetailContentRec(key5, rec);

                    // A subject whose built name is empty adds no line. The age suffix is added
                    // only when an age value was found. Example: name "Ann Lee" with age "34" adds
                    // "Ann Lee, age: 34".
                    var subName = _dataService.BuildFullName(fn, ln, gn, pn, ESubjectType.Person);
                    if (!string.IsNullOrEmpty(subName))
                    {
                        if (!string.IsNullOrEmpty(sfn))
                            descriptionV.Append(subName + ", age: " + sfn + Environment.NewLine);
                        else
                            descriptionV.Append(subName + Environment.NewLine);
                    }
                }

                if (!string.IsNullOrEmpty(currentDoc.DESCRIPTION))
                    descriptionV.Append(currentDoc.DESCRIPTION + Environment.NewLine);

                // string.Compare ranks null below any other string. A null document description
                // with a non-empty link description therefore still adds the link description.
                if (string.Compare(currentDoc.DESCRIPTION, mediaItem.MediaLink.DESCRIPTION, true) != 0)
                {
                    descriptionV.Append(mediaItem.MediaLink.DESCRIPTION);
                }
                
            }

            // All four detail rows copy the media row's check state. Codes 961, 962 and 963 are
            // the ones LoadExportMedia reads for caption, description and filing ref. It does not
            // read the Date row (964); the exported date comes from DateTaken.
            mediaGm.Children.Add(BuildMediaItem(mediaGm, true, true, mediaGm.IsChecked, ETreeRecordType.Media, 961, EInfoControlType.Editbox, "Caption:", captionV.ToString()));
            mediaGm.Children.Add(BuildMediaItem(mediaGm, true, true, mediaGm.IsChecked, ETreeRecordType.Media, 964, EInfoControlType.Editbox, "Date:", mediaItem.DateTaken));
            mediaGm.Children.Add(BuildMediaItem(mediaGm, true, true, mediaGm.IsChecked, ETreeRecordType.Media, 962, EInfoControlType.EditMemo, "Description:", descriptionV.ToString()));
            mediaGm.Children.Add(BuildMediaItem(mediaGm, true, true, mediaGm.IsChecked, ETreeRecordType.Media, 963, EInfoControlType.Editbox, "Filing Ref:", mediaItem.Media.FILINGREF));

            return mediaGm;
        }

        /// <summary>
        /// Creates a detail row one level below a media row. It copies the media row's source
        /// object, export flag, source type, IDs, title and principal count, and takes a fresh row
        /// ID. Columns 1 and 2 are read-only, column 2 is empty, and column 3 is editable when
        /// editable3 is set.
        /// </summary>
        private TreeGridRecordVM BuildMediaItem(TreeGridRecordVM parentPGM, bool editable3, bool selectable, bool chkd, ETreeRecordType treeRecordType, int exportTypeCode, EInfoControlType ctrlType, string col1, string col3, string tip = "")
        {
            TreeGridRecordVM mediaitem = new TreeGridRecordVM(new PeopleGridModel(this, ((PeopleGridModel)parentPGM.Model).SourceObject, parentPGM.RowID)
            {
                Column1Text = col1,
                Column2Text = "",
                Column3Text = col3,
                IsForExport = parentPGM.IsForExport,
                Editable1 = false,
                Editable2 = false,
                Editable3 = editable3,
                SourceType = parentPGM.SourceType,
                TargetID = parentPGM.TargetID,
                MediaID = parentPGM.MediaID,
                SubjectID = parentPGM.SubjectID,
                Title = parentPGM.Title,
                IsChecked = chkd,
                RecType = treeRecordType,
                RowID = GetNextRowID(),
                Level = parentPGM.Level + 1,
                ExportTypeCode = exportTypeCode,
                ControlType = ctrlType,
                Selectable = selectable,
                ToolTip = tip,
                NumPrincipals = parentPGM.NumPrincipals
            });
            mediaitem.ParentRec = parentPGM;
            mediaitem.ExternalDataAccess = _extDataAccess;

            return mediaitem;
        }

        /// <summary>
        /// Refreshes only the external column (column 2) of one field row from a CPerson, picked by
        /// the row's type code. The UF1 and UF2 rows get the configured header texts, not a CPerson
        /// value. FSID, alternate ID and any other code leave the row unchanged.
        /// </summary>
        public void UpdateExternalPersonData(TreeGridRecordVM treePerson, CPerson extPerson)
        {
            switch (treePerson.ExportTypeCode)
            {
                case ETreeGridExportItemType.GIVEN:
                    treePerson.Column2Text = extPerson.Given;
                    break;
                case ETreeGridExportItemType.SURNAME:
                    treePerson.Column2Text = extPerson.Surname;
                    break;
                case ETreeGridExportItemType.PREFIX:
                    treePerson.Column2Text = extPerson.Prefix;
                    break;
                case ETreeGridExportItemType.SUFFIX:
                    treePerson.Column2Text = extPerson.Suffix;
                    break;
                case ETreeGridExportItemType.NICKNAME:
                    treePerson.Column2Text = extPerson.NickName;
                    break;
                case ETreeGridExportItemType.SEX:
                    treePerson.Column2Text = extPerson.Sex;
                    break;
                case ETreeGridExportItemType.BIRTHYEAR:
                    treePerson.Column2Text = extPerson.BirthYear;
                    break;
                case ETreeGridExportItemType.BIRTHLOC:
                    treePerson.Column2Text = extPerson.BirthLoc;
                    break;
                case ETreeGridExportItemType.DEATHYEAR:
                    treePerson.Column2Text = extPerson.DeathYear;
                    break;
                case ETreeGridExportItemType.DEATHLOC:
                    treePerson.Column2Text = extPerson.DeathLoc;
                    break;
                case ETreeGridExportItemType.USERID:
                    treePerson.Column2Text = extPerson.RefNo;
                    break;
                case ETreeGridExportItemType.AFN:
                    treePerson.Column2Text = extPerson.AFN;
                    break;
                case ETreeGridExportItemType.UF1:
                    treePerson.Column2Text = _configService.GetOptions().UserField1Header;
                    break;
                case ETreeGridExportItemType.UF2:
                    treePerson.Column2Text = _configService.GetOptions().UserField2Header;
                    break;
                case ETreeGridExportItemType.FSID:
                    break;
                case ETreeGridExportItemType.ALTERNATEID:
                    break;
                case ETreeGridExportItemType.CANADASCENSUS:
                default:
                    break;
            }
        }
        /// <summary>
        /// Turns a person root row and its children into a CPerson for export. Identity fields come
        /// from the subject's ExternalPerson. Field values come from column 3 of each child row,
        /// the local value as the user may have edited it, and include flags from each row's check
        /// state. The subject's LinkedID is first set to the external one, and a new UID may be
        /// written into its UIDLIST.
        /// </summary>
        public CPerson LoadExportPerson(TreeGridRecordVM treePerson, EAltIDHandling advancedExport)
        {
            ((SUBJECTVM)((PeopleGridModel)treePerson.Model).SourceObject).LinkedID = ((SUBJECTVM)((PeopleGridModel)treePerson.Model).SourceObject).ExternalPerson.LinkedID;

            CPerson subject = new CPerson()
            {
                PersonID = treePerson.SubjectID,
                UniqueID = ((SUBJECTVM)((PeopleGridModel)treePerson.Model).SourceObject).ExternalPerson.UniqueID,
                LinkedID = ((SUBJECTVM)((PeopleGridModel)treePerson.Model).SourceObject).ExternalPerson.LinkedID,
                IDIR = ((SUBJECTVM)((PeopleGridModel)treePerson.Model).SourceObject).ExternalPerson.IDIR,
                UID = ((SUBJECTVM)((PeopleGridModel)treePerson.Model).SourceObject).ExternalPerson.UID,
                SubjectUIDList = ((SUBJECTVM)((PeopleGridModel)treePerson.Model).SourceObject).UIDLIST?.Replace("-", ""),
                Include = treePerson.IsChecked
            };

            // When the external UID is empty and the subject has no UIDs, a new GUID with its
            // dashes removed (32 hex digits) becomes both UID and UID list. It is stored back on
            // the subject and marked UIDisNew. With UIDs present, the first ID of the
            // dash-stripped list is used. A non-empty external UID is kept as it is.
            if (string.IsNullOrEmpty(subject.UID))
            {
                if (string.IsNullOrEmpty(subject.SubjectUIDList))
                {
                    subject.UID = System.Guid.NewGuid().ToString().Replace("-", "");
                    subject.SubjectUIDList = subject.UID;
                    ((SUBJECTVM)((PeopleGridModel)treePerson.Model).SourceObject).UIDLIST = subject.UID;
                    subject.UIDisNew = true;
                }
                else
                {
                    subject.UID = UIDUtils.GetFirstID(subject.SubjectUIDList);
                }
            }

            // Rows are matched by ExportTypeCode, so their order does not matter and unknown codes
            // are ignored. Birth and death date and location get separate include flags here,
            // although the tree gives each pair the same starting check state.
            foreach (TreeGridRecordVM treerec in treePerson.Children)
            {
                switch (treerec.ExportTypeCode)
                {
                    case ETreeGridExportItemType.SURNAME:
                        subject.Surname = treerec.Column3Text;
                        subject.IncSurname = treerec.IsChecked;
                        break;
                    case ETreeGridExportItemType.GIVEN:
                        subject.Given = treerec.Column3Text;
                        subject.IncGiven = treerec.IsChecked;
                        break;
                    case ETreeGridExportItemType.PREFIX:
                        subject.Prefix = treerec.Column3Text;
                        subject.IncPrefix = treerec.IsChecked;
                        break;
                    case ETreeGridExportItemType.SUFFIX:
                        subject.Suffix = treerec.Column3Text;
                        subject.IncSuffix = treerec.IsChecked;
                        break;
                    case ETreeGridExportItemType.NICKNAME:
                        subject.NickName = treerec.Column3Text;
                        subject.IncNickname = treerec.IsChecked;
                        break;
                    case ETreeGridExportItemType.SEX:
                        subject.Sex = treerec.Column3Text;
                        subject.IncSex = treerec.IsChecked;
                        break;
                    case ETreeGridExportItemType.BIRTHYEAR:
                        subject.BirthYear = treerec.Column3Text;
                        subject.IncBirthYear = treerec.IsChecked;
                        break;
                    case ETreeGridExportItemType.BIRTHLOC:
                        subject.BirthLoc = treerec.Column3Text;
                        subject.IncBirthLoc = treerec.IsChecked;
                        break;
                    case ETreeGridExportItemType.DEATHYEAR:
                        subject.DeathYear = treerec.Column3Text;
                        subject.IncDeathYear = treerec.IsChecked;
                        break;
                    case ETreeGridExportItemType.DEATHLOC:
                        subject.DeathLoc = treerec.Column3Text;
                        subject.IncDeathLoc = treerec.IsChecked;
                        break;
                    case ETreeGridExportItemType.UF1:
                        subject.UserField1 = treerec.Column3Text;
                        subject.IncUF1 = treerec.IsChecked;
                        break;
                    case ETreeGridExportItemType.UF2:
                        subject.UserField2 = treerec.Column3Text;
                        subject.IncUF2 = treerec.IsChecked;
                        break;
                    // advancedExport sends the Alternate ID row into User ID, AFN or FSID. The row
                    // that normally fills that field is skipped entirely, so the result is the
                    // same whichever of the two rows comes first.
                    case ETreeGridExportItemType.USERID:
                        if (advancedExport != EAltIDHandling.UserID)
                        {
                            subject.RefNo = treerec.Column3Text;
                            subject.IncRefNo = treerec.IsChecked;
                        }
                        break;
                    case ETreeGridExportItemType.AFN:
                        if (advancedExport != EAltIDHandling.AFN)
                        {
                            subject.AFN = treerec.Column3Text;
                            subject.IncAFN = treerec.IsChecked;
                        }
                        break;
                    case ETreeGridExportItemType.FSID:
                        if (advancedExport != EAltIDHandling.FSID)
                        {
                            subject.FSID = treerec.Column3Text;
                            subject.IncFSID = treerec.IsChecked;
                        }
                        break;
                    // When redirected, the alternate ID is exported with its include flag forced
                    // true, whatever the row's check state; that row is built unchecked and
                    // unselectable. Otherwise the value goes to AlternatePersonID and no include
                    // flag is set.
                    case ETreeGridExportItemType.ALTERNATEID:
                        if (advancedExport == EAltIDHandling.UserID)
                        {
                            subject.RefNo = treerec.Column3Text;
                            subject.IncRefNo = true;
                        }
                        else if (advancedExport == EAltIDHandling.AFN)
                        {
                            subject.AFN = treerec.Column3Text;
                            subject.IncAFN = true;
                        }
                        else if (advancedExport == EAltIDHandling.FSID)
                        {
                            subject.FSID = treerec.Column3Text;
                            subject.IncFSID = true;
                        }
                        else
                        {
                            subject.AlternatePersonID = treerec.Column3Text;
                        }
                        break;
                    // The Media header's check state sets IncMedia. Only checked media rows
                    // beneath it are converted; unchecked ones are left out entirely rather than
                    // exported with Include false.
                    case ETreeGridExportItemType.MEDIA:
                        subject.IncMedia = treerec.IsChecked;
                        foreach (TreeGridRecordVM mediaRec in treerec.Children)
                        {
                            if (mediaRec.IsChecked)
                            {
                                subject.Media.Add(LoadExportMedia(mediaRec));
                            }
                        }
                        break;
                    case ETreeGridExportItemType.CANADASCENSUS:
                    default:
                        break;
                }
            }

            return subject;
        }

        /// <summary>
        /// Converts one media row. FileName and FilePath are the caption and folder split made in
        /// BuildMediaTree, and FDate is the DateTaken that AddPersonMedia wrote on the source link.
        /// Caption, description and filing ref come only from checked detail rows, so an unchecked
        /// row leaves its property at the default.
        /// </summary>
        private MediaRecModel LoadExportMedia(TreeGridRecordVM media)
        {
            MediaRecModel mediaRec = new MediaRecModel
            {
                Include = media.IsChecked,
                FileName = media.Column1Text,
                FilePath = media.Column3Text
            };
            mediaRec.FDate = ((MediaLinkModelVM)((PeopleGridModel)media.Model).SourceObject).DateTaken;

            foreach (TreeGridRecordVM child in media.Children)
            {
                if (child.IsChecked)
                {
                    switch(child.ExportTypeCode)
                    {
                        case 961:
                            mediaRec.Caption = child.Column3Text;
                            break;
                        case 962:
                            mediaRec.Description = child.Column3Text;
                            break;
                        case 963:
                            mediaRec.FileRef = child.Column3Text;
                            break;
                    }
                }
            }
            return mediaRec;
        }

        /// <summary>
        /// Pre-increments, so the first ID after ResetRowID is 1.
        /// </summary>
        private int GetNextRowID()
        {
            _RowID += 1;
            return _RowID;
        }

        /// <summary>
        /// GetPeopleTree calls this before building each person's tree.
        /// </summary>
        private void ResetRowID()
        {
            _RowID = 0;
        }
    
    }
}
