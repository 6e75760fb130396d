/*
 * Turns application records into GEDCOM and builds family view-models from an external family-tree
 * store. ExportSelectedPerson, ExportSelectedSource and ExportSelectedRepository each add a record
 * to the shared in-memory GEDFile, and FlushOutput later writes or appends that file in one step.
 * New cross-reference numbers come from per-type pairs of a base maximum and a running offset, so
 * each export call takes the next number in sequence. AddFamiliesToList goes the other way: it
 * reads parent, marriage and child rows through reader helpers and turns them into nested family
 * and member view-models. Export failures are sent as ImportExportLogMessage on the default
 * Messenger, and the method returns false instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Security.Cryptography;

using Fenvalix.DataAccess;
using Fenvalix.Common;
using Fenvalix.AccessSupport;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using DevExpress.Xpf.Grid;
using DevExpress.Mvvm;

namespace Fenvalix.DataService
{
    public partial class cGEDCOMDataAccess : cBaseDataAccess, IExtDataAccess
    {
        /// <summary>
        /// One of three parallel tables, each with 29 entries, all indexed by the same event-type
        /// number. Index 2 is "Birth" here, "BIRT" in GEDCOMEventNames and 1 in
        /// GEDCOMEventTypesGen. The first two slots hold empty names.
        /// </summary>
        private string[] LegacyEventNames = new string[] {"", "", "Birth", "Marriage", "Death", "Funeral", "Burial", "Occupation", "Religion",
                    "Residence", "Immigration", "Naturalization", "Citizenship", "Census", "Deed", "Physcial Description", "Soc. Sec. Number",
                    "School", "Land", "Baptism", "Christening", "Bar Mitzvah", "Bas Mitzvah", "Education", "Graduation", "Emigration", "Retirement",
                    "Probate", "Will"};

        /// <summary>
        /// GEDCOM-side names that line up with LegacyEventNames slot by slot. Most are standard
        /// GEDCOM tags, but a few slots ("Funeral", "Citizenship", "Deed", "School", "Land",
        /// "Physical Description") hold plain text rather than a tag.
        /// </summary>
        private string[] GEDCOMEventNames = new string[] {"<undeclared>", "<generic>", "BIRT", "MARR", "DEAT", "Funeral", "BURI", "OCCU", "RELI",
                    "RESI", "IMMI", "NATU", "Citizenship", "CENS", "Deed", "Physical Description", "SSN", "School", "Land",
                    "BAPM", "CHR", "BARM", "BASM", "EDUC", "GRAD", "EMIG", "RETI", "PROB", "WILL"};

        /// <summary>
        /// One small integer code (0 to 4) per event-type index, aligned with the two name tables
        /// above. Adding an event type means adding an entry to all three arrays at the same
        /// position.
        /// </summary>
        private int[] GEDCOMEventTypesGen = new int[] { 0, 0, 1, 3, 1, 4, 1, 2, 2, 2, 1, 1, 4, 1, 4, 4, 2,
                    4, 4, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1 };

        /// <summary>
        /// Not initialized at declaration, so it stays null until something assigns it.
        /// </summary>
        private Dictionary<string, int> dictEventTypeIndex;

        const string MODULE_NAME = "CGEDCOMDataAccess.";

        internal OleDbCommand mcomCommand = new OleDbCommand();

        protected GedcomReader gedcomReader;

        protected string sSourceName;
        protected string sSourceVers;

        public bool UseObjectReferences { get; set; }

        protected string sHeaderSOUR;
        protected string sHeaderDEST;
        protected string sHeaderCHAR;
        protected string sHeaderDATE;
        protected string sHeaderFORM;

        protected string FamHist_HeaderUsed;
        protected string[] FamHist_UsedList;

        /// <summary>
        /// Backs IncGedcom551. It is on by default, so repository exports include e-mail and web
        /// address fields unless this is turned off.
        /// </summary>
        private bool mbIncGedcom551 = true;

        /// <summary>
        /// Each record kind has a base maximum and an offset, and a new number is base plus the
        /// offset after it is incremented. For example, MaxSourXREF 120 with offset 0 gives the
        /// first exported source 121 and the second 122.
        /// </summary>
        protected long mMaxIndixref = 0;
        protected long mMaxIndixrefOffset = 0;
        protected long mMaxSOURxref = 0;
        protected long mMaxSOURxrefOffset = 0;
        protected long mMaxREPOxref = 0;
        protected long mMaxREPOxrefOffset = 0;
        protected long mMaxFAMxref = 0;
        protected long mMaxFAMxrefOffset = 0;
        protected long mMaxOBJExref = 0;
        protected long mMaxOBJExrefOffset = 0;

        /// <summary>
        /// Keyed by a numeric id with a string value. It is the reverse in shape of dictINDIxref
        /// below.
        /// </summary>
        protected Dictionary<long, string> dictINDIXREF = new Dictionary<long, string>();
        protected List<CPerson> People = new List<CPerson>();
        protected List<familyChildLink> ChildLinks = new List<familyChildLink>();
        protected List<familySpouseLink> SpouseLinks = new List<familySpouseLink>();

        protected Dictionary<string, bool> dictNewFAM = new Dictionary<string, bool>();
        protected Dictionary<string, bool> dictModifiedFAM = new Dictionary<string, bool>();

        /// <summary>
        /// Maps one string to another for object records.
        /// </summary>
        protected Dictionary<string, string> dictOBJE=new Dictionary<string, string>();

        /// <summary>
        /// String-keyed lookups to numeric cross-reference values, one dictionary per record kind
        /// (individual, repository, source, object, family).
        /// </summary>
        protected Dictionary<string, long> dictINDIxref = new Dictionary<string, long>();
        protected Dictionary<string, long> dictREPOxref = new Dictionary<string, long>();
        /// <summary>
        /// Single-letter prefix for object references, in the same style as the "S" and "R"
        /// prefixes that the export methods build inline for sources and repositories.
        /// </summary>
        protected string OBJExrefChar = "O";
        protected Dictionary<string, long> dictSOURxref = new Dictionary<string, long>();
        protected Dictionary<string, long> dictOBJExref = new Dictionary<string, long>();
        protected Dictionary<string, long> dictFAMxref = new Dictionary<string, long>();

        protected ResearchImportModel _ImportModel;

        protected cGEDHeader ExistingHeader;
        protected int? objeStructIdx;
        protected int? objeEmbeddedStructIdx;
        protected int? sourStructIdx;
        protected int? sourEmbeddedStructIdx;
        protected SOUR LastSource;

        /// <summary>
        /// Public accessors over the base and offset counters. Code outside the class can read or
        /// reset them, which changes the numbers that later export calls produce.
        /// </summary>
        public long MaxFamXREF { get { return mMaxFAMxref; } set { mMaxFAMxref = value; } }
        public long MaxFamXREFOffset { get { return mMaxFAMxrefOffset; } set { mMaxFAMxrefOffset = value; } }
        public long MaxIndiXREF { get { return mMaxIndixref; } set { mMaxIndixref = value; } }
        public long MaxIndiXREFOffset { get { return mMaxIndixrefOffset; } set { mMaxIndixrefOffset = value; } }
        public long MaxObjeXREF { get { return mMaxOBJExref; } set { mMaxOBJExref = value; } }
        public long MaxObjeXREFOffset { get { return mMaxOBJExrefOffset; } set { mMaxOBJExrefOffset = value; } }
        public long MaxRepoXREF { get { return mMaxREPOxref; } set { mMaxREPOxref = value; } }
        public long MaxRepoXREFOffset { get { return mMaxREPOxrefOffset; } set { mMaxREPOxrefOffset = value; } }
        public long MaxSourXREF { get { return mMaxSOURxref; } set { mMaxSOURxref = value; } }
        public long MaxSourXREFOffset { get { return mMaxSOURxrefOffset; } set { mMaxSOURxrefOffset = value; } }
        public string SourceName { get { return sSourceName; } }
        public string SourceVersion { get { return sSourceVers; } }
        public bool IncGedcom551 { get { return mbIncGedcom551; } set { mbIncGedcom551 = value; } }

        /// <summary>
        /// These start at -1, a value that no GEDCOM line level (0 or higher) can take.
        /// </summary>
        protected int iSourLevel = -1;
        protected int iObjeLevel = -1;
        protected int iEmbeddedSourLevel = -1;
        protected int iEmbeddedObjeLevel = -1;

        /// <summary>
        /// Every Export* call adds its record here. Nothing reaches disk until FlushOutput runs, so
        /// FlushOutput must come after the last export.
        /// </summary>
        protected cGEDFile GEDFile = new cGEDFile();

        protected List<SharedLink> Indivs = new List<SharedLink>();
        protected List<SOUR> SourceStructs = new List<SOUR>();
        protected List<OBJE> ObjectStructs = new List<OBJE>();
        protected List<SOUR> EmbdSourceStructs = new List<SOUR>();
        protected List<OBJE> EmbdObjectStructs = new List<OBJE>();

        /// <summary>
        /// Accumulating lists of source, object and note structures. They start empty for each
        /// instance.
        /// </summary>
        protected List<SOUR> AccumSourceStructs = new List<SOUR>();
        protected List<OBJE> AccumObjectStructs = new List<OBJE>();
        protected List<NoteLink> AccumNoteLinks = new List<NoteLink>();

        protected List<Fenvalix.DataService.cGEDCOMDataAccess.NOTE> NoteRecords = new List<Fenvalix.DataService.cGEDCOMDataAccess.NOTE>();

        /// <summary>
        /// Ten slots, so indexes 0 to 9 are available.
        /// </summary>
        protected string[] LastLevelName = { "", "", "", "", "", "", "", "", "", "" };

        /// <summary>
        /// Read-only map from a numeric key to a length value. Wrapping it in ReadOnlyDictionary
        /// blocks changes through this field after construction. One key maps to 0.
        /// </summary>
        private IReadOnlyDictionary<int, int> FieldLimits = new ReadOnlyDictionary<int, int> (new Dictionary<int, int>
        {
            {12, 0}, {13, 100}, {14, 255}, {15, 100}, {16, 255}, {17, 50}, 
            {21, 100}, {22, 100}, {18, 20}, 
            {101, 100}, {104, 255}, {102, 255}, {213, 255}, {220, 255}, {222, 50},
            {901, 120}, {902, 120}, {903, 120}, {904, 120}, {906, 120}, {907, 255}, {961, 255}, {963, 50},
            {301, 255}, {303, 255}, {306, 50},
            {401, 255}, {402, 50}, {403, 50}, {404, 50}, {405, 50}, {406, 50}, {407, 50}, {408, 50}, {409, 50}, {410, 255}, {411, 255},
            {501, 50}, {502, 50},
         });


        #region Constructor
        /// <summary>
        /// Passes the parent service to the base class and starts in overwrite mode, with no
        /// document export in progress.
        /// </summary>
        public cGEDCOMDataAccess(IExtDataService parentService) : base(parentService)
        {
            mbDocumentExportInProgress = false;
            InAppendMode = false;
        }
        #endregion

        /// <summary>
        /// When InAppendMode is false, the whole accumulated GEDFile is written to OutputFilePath,
        /// replacing its contents. Otherwise the records are appended to the existing GEDCOM file.
        /// The result of the chosen writer is returned unchanged.
        /// </summary>
        public override bool FlushOutput()
        {
            if (!InAppendMode)
            {
                return WriteGEDCOM(GEDFile, OutputFilePath);
            }
            return AppendToGEDCOM(GEDFile);
        }

        /// <summary>
        /// Delegates to the GEDCOM-specific file picker.
        /// </summary>
        public override string SelectFilePath()
        {
            return SelectGEDCOMFilename();
        }

        /// <summary>
        /// Three cases decide how the person is exported. With no id (empty or "0") the person goes
        /// out as new. If the external lookup finds no match (id "-1") or no LinkedID, the ids are
        /// cleared, the person is exported as new, and transferObj gets the new id. Otherwise the
        /// existing record is updated. Either way, UniqueID and LinkedID are then rebuilt from the
        /// temporary ids that ExportPerson leaves behind. The caller's CPerson is changed in place.
        /// </summary>
        public override bool ExportSelectedPerson(CPerson udtPerson, TransferObj transferObj)
        {
            // Taken once, in UTC, so whichever branch runs stamps the same UpdateDate.
            DateTime dt = System.DateTime.Now.ToUniversalTime();

            // Starts as an empty object so it is never null. The else-if branch that reads it runs
            // only when the lookup below has replaced it.
            CPerson udtExtPerson = new CPerson();
            bool bRetVal = false;
            ExportDataType = "People";
            try
            {
                // Case-sensitive comparison with "0", the value treated here as "no saved id",
                // just like an empty string.
                if (!string.IsNullOrEmpty(udtPerson.UniqueID) && string.Compare(udtPerson.UniqueID, "0", false) != 0)
                {
                    udtExtPerson = GetPersonByUniqueID(udtPerson.UniqueID);
                    // Only a non-empty Sex from the external record overwrites the local value, so
                    // an external record with no sex recorded leaves the caller's value alone.
                    if (!string.IsNullOrEmpty(udtExtPerson.Sex))
                    {
                        udtPerson.Sex = udtExtPerson.Sex;
                    }
                }

                if (string.IsNullOrEmpty(udtPerson.UniqueID) || string.Compare(udtPerson.UniqueID, "0", false) == 0)
                {
                    // A person with no id is exported as new, but transferObj is left untouched in
                    // this branch.
                    udtPerson.UpdateDate = dt;
                    ExportPerson(udtPerson, false);
                }
                else if (string.Compare(udtExtPerson.UniqueID, "-1", false) == 0 || string.IsNullOrEmpty(udtExtPerson.LinkedID))
                {
                    // Reached when the external lookup found no usable match. Both ids are blanked
                    // so ExportPerson treats the person as new. Its return value becomes
                    // transferObj.CurrentID and IsNew is set so the caller knows a record was
                    // created.
                    udtPerson.UpdateDate = dt;
                    udtPerson.UniqueID = "";
                    udtPerson.LinkedID = "";
                    transferObj.CurrentID = ExportPerson(udtPerson, false);
                    transferObj.IsNew = true;
                }
                else
                {
                    // The person already has a linked external record, so ExportPerson is called
                    // with true to update it rather than create a new one.
                    ExportPerson(udtPerson, true);
                }

                // Priority order for the final UniqueID: TempUniqueID first, then "I" plus
                // TempLinkedID, then empty. For example, no TempUniqueID and TempLinkedID "57"
                // gives UniqueID "I57" and LinkedID "57".
                if (!string.IsNullOrEmpty(udtPerson.TempUniqueID))
                {
                    udtPerson.UniqueID = udtPerson.TempUniqueID;
                }
                else
                    if (!string.IsNullOrEmpty(udtPerson.TempLinkedID))
                {
                    udtPerson.UniqueID = "I" + udtPerson.TempLinkedID;
                }
                else
                {
                    udtPerson.UniqueID = "";
                }

                // LinkedID is replaced only when a temporary linked id exists. Otherwise it keeps
                // whatever value it had, which is empty after the new-record branch.
                if (!string.IsNullOrEmpty(udtPerson.TempLinkedID))
                {
                    udtPerson.LinkedID = udtPerson.TempLinkedID;
                }

                bRetVal = true;
            }
            catch (Exception e)
            {
                // Logs an error with NeedsRestoration set. The transfer mode shows whether a
                // document export or a regular import/export was running. The exception is not
                // rethrown.
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Error,
                    Description = string.Format("Error exporting person record {0}.", udtPerson.PersonID.ToString()), TechInfo = "",
                    exception = e, NeedsRestoration = true,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.ImportExport
                });
                return false;
            }

            return bRetVal;
        }

        /// <summary>
        /// Reshapes the source's title, author, publisher and type for GEDCOM and writes these back
        /// into udtSource. It then assigns the next source number and stores it in ExternalID.
        /// Finally it builds a level-0 source record with a repository citation, media links and a
        /// note, and adds it to GEDFile.
        /// </summary>
        public override bool ExportSelectedSource(CSource udtSource, TransferObj transferObj, List<MediaRecModel> mediaRecs)
        {
            bool bRetVal = false;
            ExportDataType = "Sources";

            try
            {
                string szRef, szAuthor, szTitle, szLabel, szPublisher, szReference;
                cGedcomSourceRecord myRecord;
                long lSourceXREF;

                // The title is rewritten by FileType. A certificate gets ", person name" and then
                // ", certificate number" appended, so title "Cert", person "P" and number "42"
                // become "Cert, P, 42". Journals and newspapers put the article title first
                // ("Article, Title"). Websites put it last ("Title, Article"). Book and any other
                // type keep the title as is.
                switch (udtSource.FileType)
                {
                    case "Certificate":
                        if (!string.IsNullOrEmpty(udtSource.PersonName))
                        {
                            udtSource.SourceTitle = string.Format("{0}, {1}", udtSource.SourceTitle, udtSource.PersonName);
                        }
                        if (!string.IsNullOrEmpty(udtSource.CertificateNumber))
                        {
                            udtSource.SourceTitle = string.Format("{0}, {1}", udtSource.SourceTitle, udtSource.CertificateNumber);
                        }
                        // For certificates, the author field is filled with the name of the
                        // repository that IDAR points to.
                        udtSource.tAuthor = GetRepositoryByID(udtSource.IDAR).AddrName;
                        break;
                    case "Journal":
                        if (!string.IsNullOrEmpty(udtSource.ArticleTitle))
                        {
                            udtSource.SourceTitle = string.Format("{0}, {1}", udtSource.ArticleTitle, udtSource.SourceTitle);
                        }
                        break;
                    case "Newspaper":
                        if (!string.IsNullOrEmpty(udtSource.ArticleTitle))
                        {
                            udtSource.SourceTitle = string.Format("{0}, {1}", udtSource.ArticleTitle, udtSource.SourceTitle);
                        }
                        break;
                    case "Website":
                        if (!string.IsNullOrEmpty(udtSource.ArticleTitle))
                        {
                            udtSource.SourceTitle = string.Format("{0}, {1}", udtSource.SourceTitle, udtSource.ArticleTitle);
                        }
                        break;
                    case "Book":
                        break;
                    default:
                        break;
                }

                udtSource.tPublisher = GetPublString(udtSource);
                // A positive template code is resolved to the template's name through the current
                // data service. A code of 0 or less leaves the source type empty.
                if (udtSource.TemplateCode > 0)
                {
                    udtSource.SrcType = _parentService.GetCurrentDataService().GetSourceTemplate(udtSource.TemplateCode).SOURCETEMPLATENAME;
                }
                else
                {
                    udtSource.SrcType = "";
                }

                lSourceXREF = -1;
                // The offset is bumped before use, so with MaxSourXREF 120 and offset 4 this
                // source becomes 125 and its reference "S125". ExternalID is set on the caller's
                // object so later steps can find the number given to this source.
                MaxSourXREFOffset++;
                lSourceXREF = MaxSourXREF + MaxSourXREFOffset;
                udtSource.ExternalID = lSourceXREF;
                szRef = "S" + lSourceXREF.ToString();

                szAuthor = udtSource.tAuthor;

                szTitle = udtSource.SourceTitle;

                szLabel = udtSource.SourceLabel;

                szPublisher = udtSource.tPublisher;

                szReference = udtSource.FilingRef;

                // A log line is written only during a document export.
                if (mbDocumentExportInProgress)
                {
                    LogUtil.XLog(string.Format("Source added as: {0}", szLabel), ELogPriority.Information);
                }

                myRecord = new cGedcomSourceRecord(0, szRef, szAuthor, szTitle, szLabel, szPublisher, szReference, "");

                // The repository reference uses the same "R" plus number form that
                // ExportSelectedRepository gives repository records. An IDAR of 0 or less adds no
                // citation.
                if (udtSource.IDAR > 0)
                {
                    myRecord.AddRepositoryCitation(string.Concat("R", udtSource.IDAR), udtSource.SrcCallNum, "");
                }

                // Only media entries flagged Include are exported. An empty folder leaves just the
                // file name; otherwise folder and name are joined with a backslash, so "C:\Media"
                // and "a.jpg" give "C:\Media\a.jpg".
                if (mediaRecs != null)
                {
                    foreach (MediaRecModel record in mediaRecs)
                    {
                        if (record.Include)
                        {
                            string szExportPath = record.FilePath.Trim();
                            if (szExportPath.Length <= 0)
                            {
                                szExportPath = record.FileName.Trim();
                            }
                            else
                            {
                                szExportPath = szExportPath + "\\" + record.FileName.Trim();
                            }
                            string szTitle1 = record.Caption.Trim();
                            ExportSourceMedia(ref myRecord, szTitle1, szExportPath, record.FileRef.Trim());
                        }
                    }
                }

                // A note is added only when the trimmed note text is non-empty, and the trimmed
                // text is what gets stored.
                if (udtSource.SrcNote.Trim().Length > 0)
                {
                    myRecord.AddNote(udtSource.SrcNote.Trim(), "");
                }

                GEDFile.AddSourRecord(myRecord);

                bRetVal = true;
            }
            catch (Exception ex)
            {
                // Same error reporting as for people: logged with NeedsRestoration and false
                // returned, with no exception rethrown.
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Error,
                    Description = string.Format("Error exporting source record {0} (ExternalID: {1}).", udtSource.SourceID, udtSource.ExternalID), TechInfo = "ex.Message",
                    exception = ex, NeedsRestoration = true,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.ImportExport
                });
                return false;
            }

            return bRetVal;
        }

        /// <summary>
        /// Gives the repository the next "R" number, writes that number into udtRepos.IDAR, and
        /// adds a level-0 repository record with a level-1 address to GEDFile.
        /// </summary>
        public override bool ExportSelectedRepository(CRepository udtRepos, TransferObj transferObj, List<MediaRecModel> mediaRecs)
        {
            ExportDataType = "Repositories";
            // A base of 0 is treated as not yet set, so SetREPOXREF runs before the first
            // repository is numbered.
            if (MaxRepoXREF == 0)
            {
                SetREPOXREF();
            }
            bool bRetVal;
            try
            {
                long lRepoXREF;
                lRepoXREF = -1;
                // With base 10 and offset 0 this gives 11 and the reference "R11". The number is
                // written into udtRepos.IDAR, which changes the caller's object.
                MaxRepoXREFOffset++;
                lRepoXREF = MaxRepoXREF + MaxRepoXREFOffset;

                string szRef = "R" + lRepoXREF.ToString();
                udtRepos.IDAR = lRepoXREF;

                string szName = udtRepos.AddrName.Trim();
                string szLine1 = udtRepos.Address1.Trim();
                string szLine2 = udtRepos.Address2.Trim();
                string szState = udtRepos.State.Trim();
                string szCity = udtRepos.City.Trim();
                string szCountry = udtRepos.Country.Trim();
                string szZipCode = udtRepos.ZipCode.Trim();
                string szPhone1 = udtRepos.Phone1.Trim();
                string szPhone2 = udtRepos.Phone2.Trim();

                string szEmail = udtRepos.Email.Trim();
                string szURL = udtRepos.HomePage.Trim();

                cGedcomRepositoryRecord myRecord = new cGedcomRepositoryRecord(0, szRef, szName);
                myRecord.Address = new cGedcomAddressStructure(1, "");
                myRecord.Address.Line1 = szLine1;
                myRecord.Address.Line2 = szLine2;
                myRecord.Address.City = szCity;
                myRecord.Address.State = szState;
                myRecord.Address.Country = szCountry;
                myRecord.Address.PostalCode = szZipCode;
                myRecord.Address.Phone1 = szPhone1;
                myRecord.Address.Phone2 = szPhone2;
                // E-mail and web address are GEDCOM 5.5.1 additions, so they are set only when
                // IncGedcom551 is on.
                if (IncGedcom551)
                {
                    myRecord.Address.Email1 = szEmail;
                    myRecord.Address.Url1 = szURL; 
                }
                // The length test is on the untrimmed notes, but the trimmed text is what gets
                // stored.
                if (udtRepos.AddrNotes.Length > 0)
                {
                    myRecord.AddNote(udtRepos.AddrNotes.Trim(), "");
                }

                GEDFile.AddRepoRecord(myRecord);

                bRetVal = true;
                // Logged only during a document export, after the record has been added.
                if (mbDocumentExportInProgress)
                {
                    LogUtil.XLog(string.Format("Repository added as: {0}", udtRepos.IDAR), ELogPriority.Information);
                }
            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Error,
                    Description = string.Format("Error exporting repository record {0}.", udtRepos.IDAR), TechInfo = "",
                    exception = ex, NeedsRestoration = true,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.ImportExport
                });
                return false;
            }

            return bRetVal;
        }

        /// <summary>
        /// Reads the child rows of one marriage, looks up each child in the external store, and
        /// adds a "Child" member under the family. Rows whose person lookup fails are skipped. The
        /// reader is closed only when one was returned.
        /// </summary>
        private void AddChildrenToFamily(AssertedTargetModelVM family, long mrin)
        {
            DataTableReader myReader = (DataTableReader)GetReaderForChildren(mrin.ToString());
            if (myReader != null)
            {
                while (myReader.Read())
                {
                    long lChildIndiXREF = TextUtils.ObjectToLong(myReader["IDIR"]);

                    CPerson aPerson = new CPerson()
                    {
                        LinkedID = lChildIndiXREF.ToString()
                    };
                    if (GetExternalPersonByID(aPerson))
                    {
                        // bFirstField records whether a separator is needed before the next part.
                        // Birth 1850 and death 1910 with no marriage give "b: 1850, d: 1910". No
                        // flag is set after death because nothing follows it.
                        bool bFirstField = false;
                        StringBuilder strBldr = new StringBuilder();
                        if (aPerson.BirthYear.Length > 0)
                        {
                            strBldr.Append(string.Format("b: {0}", aPerson.BirthYear));
                            bFirstField = true;
                        }
                        if (aPerson.MarriageYear.Length > 0)
                        {
                            if (bFirstField)
                                strBldr.Append(", ");
                            strBldr.Append(string.Format("m: {0}", aPerson.MarriageYear));
                            bFirstField = true;
                        }
                        if (aPerson.DeathYear.Length > 0)
                        {
                            if (bFirstField)
                                strBldr.Append(", ");
                            strBldr.Append(string.Format("d: {0}", aPerson.DeathYear));
                        }

                        AssertedTargetModelVM person = ATMHelpers.CreateFamilyMemberATM(aPerson.PersonID.ToString(),
                            aPerson.Given,
                            aPerson.Surname,
                            aPerson.Prefix,
                            aPerson.Suffix,
                            lChildIndiXREF,
                            "",
                            strBldr.ToString(), "Child", aPerson.Sex, true);
                        family.SubGroups.Add(person);
                    }
                }
                myReader.Close();
            }
        }

        /// <summary>
        /// Fills a source citation from a source detail, but only when IDSR is positive; otherwise
        /// the citation is left untouched. The page is copied only when IncSrcDetail is set, and
        /// the date is always cleared.
        /// </summary>
        public void AddCitationDetail(long IDSR, cGedcomSourceCitation Citation, SourceDetailModel SrcDetail, string pPersonalFileID)
        {
            bool bPrivRec = false;
            string szSourceDetailComment = SrcDetail.SourceDetailComment.Trim();
            string szSourceDetailText = SrcDetail.SourceDetailText.Trim();
            string szSourceText = "";
            bool bIncSourceText = false;

            if (IDSR > 0)
            {
                {
                    if (SrcDetail.IncSrcDetail && !bPrivRec)
                    {
                        Citation.CitPage = SrcDetail.SourceDetail;
                    }
                    Citation.CitDate = "";

                    // The note text is assembled in a fixed order: personal file id, then detail
                    // text, then comment. Parts are joined with a blank line (CRLF twice), so id
                    // "PF1" and text "T" give "PF1\r\n\r\nT". Each optional part also needs its
                    // Inc flag and non-empty content.
                    if (!string.IsNullOrEmpty(pPersonalFileID.Trim()))
                    {
                        szSourceText = pPersonalFileID.Trim();
                        bIncSourceText = true;
                    }

                    if (SrcDetail.IncSrcText && szSourceDetailText.Length > 0)
                    {
                        if (szSourceText.Length <= 0)
                        {
                            szSourceText = szSourceDetailText;
                            bIncSourceText = true;
                        }
                        else
                        {
                            szSourceText = szSourceText + "\r\n\r\n" + szSourceDetailText;
                            bIncSourceText = true;
                        }
                    }

                    if (SrcDetail.IncSrcComment && szSourceDetailComment.Length > 0)
                    {
                        if (szSourceText.Length <= 0)
                        {
                            szSourceText = szSourceDetailComment;
                            bIncSourceText = true;
                        }
                        else
                        {
                            szSourceText = szSourceText + "\r\n\r\n" + szSourceDetailComment;
                            bIncSourceText = true;
                        }
                    }

                    // A note is added only when at least one part went into the text, so an
                    // all-empty detail adds no note.
                    if (bIncSourceText)
                    {
                        Citation.AddNote(szSourceText, "");
                    }

                    // Media paths here are joined with Path.Combine, and an empty folder again
                    // leaves just the file name. Only entries flagged Include are exported.
                    if (SrcDetail.IncSrcMedia)
                    {
                        foreach (MediaRecModel record in SrcDetail.SourceDetailMedia)
                        {
                            if (record.Include)
                            {
                                string szExportPath = record.FilePath.Trim();
                                if (szExportPath.Length <= 0)
                                {
                                    szExportPath = record.FileName.Trim();
                                }
                                else
                                {
                                    szExportPath = Path.Combine(szExportPath, record.FileName.Trim());
                                }
                                string szTitle = record.Caption.Trim();
                                ExportCitationMedia(Citation, szTitle, szExportPath, record.FileRef.Trim());
                            }
                        }
                    }

                }
            }
        }

        /// <summary>
        /// Builds one family view-model for every marriage that touches the given people, either as
        /// a child (parents reader) or as a spouse (marriages reader). Each family holds its
        /// parents and then its children. People without a LinkedID are skipped. The list keeps the
        /// order in which families are first seen.
        /// </summary>
        public override List<AssertedTargetModelVM> AddFamiliesToList(List<CPerson> people)
        {
            List<AssertedTargetModelVM> Families = new List<AssertedTargetModelVM>();
            long lMarriageMRIN;
            AssertedTargetModelVM family, person;
            bool bFirstField;
            StringBuilder strBldr;
            // These are declared outside the loops and reused across rows. Each row either
            // reassigns them or, for an absent spouse, uses 0, so the display code below reads
            // Husband or Wife only when the matching number is positive.
            long lHusbIndiXREF = 0;
            long lWifeIndiXREF = 0;
            string szMaleSurname = null;
            string szFemaleSurname = null;
            string szMaleFullname = null;
            string szFemaleFullname = null;
            CPerson Husband = new CPerson();
            CPerson Wife = new CPerson();
            // Marriage numbers already added, shared by both passes and all people, so a family
            // reached through several people or both roles appears once. Only the key is checked
            // here.
            Dictionary<long, long> marrIdx = new Dictionary<long, long>();
            foreach (CPerson person1 in people)
            {
                if (!string.IsNullOrEmpty(person1.LinkedID))
                {
                    DataTableReader rdrParents = (DataTableReader)GetReaderForParents(person1.LinkedID);
                    if (rdrParents != null)
                    {
                        while (rdrParents.Read())
                        {
                            lMarriageMRIN = TextUtils.ObjectToLong(rdrParents["IDMR"]);
                            if (!marrIdx.ContainsKey(lMarriageMRIN))
                            {
                                string szMaleUniqueID = "";
                                string szFemaleUniqueID = "";
                                // getMRdetails fills the spouse numbers and names through ref
                                // parameters. No family is built for this marriage when it returns
                                // false.
                                if (getMRdetails(lMarriageMRIN, ref lHusbIndiXREF, ref szMaleSurname, ref szMaleFullname, ref lWifeIndiXREF,
                                    ref szFemaleSurname, ref szFemaleFullname))
                                {
                                    if (lHusbIndiXREF > 0)
                                    {
                                        Husband = new CPerson()
                                        {
                                            LinkedID = TextUtils.ObjectToString(lHusbIndiXREF)
                                        };
                                        GetExternalPersonByID(Husband);
                                        // Display key from name parts, trimmed at the ends: empty
                                        // prefix and suffix with "Ann" and "Lee" give "Ann Lee".
                                        // An empty middle part leaves a double space.
                                        szMaleUniqueID = string.Format("{0} {1} {2} {3}", Husband.Prefix, Husband.Given, Husband.Surname, Husband.Suffix).Trim();
                                    }
                                    if (lWifeIndiXREF > 0)
                                    {
                                        Wife = new CPerson()
                                        {
                                            LinkedID = TextUtils.ObjectToString(lWifeIndiXREF)
                                        };
                                        GetExternalPersonByID(Wife);
                                        szFemaleUniqueID = string.Format("{0} {1} {2} {3}", Wife.Prefix, Wife.Given, Wife.Surname, Wife.Suffix).Trim();
                                    }
                                    family = ATMHelpers.CreateFamilyATM(szMaleUniqueID, szFemaleUniqueID, lMarriageMRIN);
                                    // Families and members built here are marked IsExisting
                                    // because they come from records already in the external
                                    // store.
                                    family.IsExisting = true;
                                    if (lHusbIndiXREF > 0)
                                    {
                                        bFirstField = false;
                                        strBldr = new StringBuilder();
                                        if (Husband.BirthYear.Length > 0)
                                        {
                                            strBldr.Append(string.Format("b: {0}", Husband.BirthYear));
                                            bFirstField = true;
                                        }
                                        if (Husband.MarriageYear.Length > 0)
                                        {
                                            if (bFirstField)
                                                strBldr.Append(", ");
                                            strBldr.Append(string.Format("m: {0}", Husband.MarriageYear));
                                            bFirstField = true;
                                        }
                                        if (Husband.DeathYear.Length > 0)
                                        {
                                            if (bFirstField)
                                                strBldr.Append(", ");
                                            strBldr.Append(string.Format("d: {0}", Husband.DeathYear));
                                        }

                                        person = ATMHelpers.CreateFamilyMemberATM(Husband.PersonID.ToString(),
                                            Husband.Given,
                                            Husband.Surname,
                                            Husband.Prefix,
                                            Husband.Suffix,
                                            lHusbIndiXREF,
                                            "",
                                            strBldr.ToString(), "Parent", Husband.Sex, true);
                                        person.IsExisting = true;
                                        family.SubGroups.Add(person);
                                    }
                                    if (lWifeIndiXREF > 0)
                                    {
                                        bFirstField = false;
                                        strBldr = new StringBuilder();
                                        if (Wife.BirthYear.Length > 0)
                                        {
                                            strBldr.Append(string.Format("b: {0}", Wife.BirthYear));
                                            bFirstField = true;
                                        }
                                        if (Wife.MarriageYear.Length > 0)
                                        {
                                            if (bFirstField)
                                                strBldr.Append(", ");
                                            strBldr.Append(string.Format("m: {0}", Wife.MarriageYear));
                                            bFirstField = true;
                                        }
                                        if (Wife.DeathYear.Length > 0)
                                        {
                                            if (bFirstField)
                                                strBldr.Append(", ");
                                            strBldr.Append(string.Format("d: {0}", Wife.DeathYear));
                                        }

                                        person = ATMHelpers.CreateFamilyMemberATM(Wife.PersonID.ToString(),
                                            Wife.Given,
                                            Wife.Surname,
                                            Wife.Prefix,
                                            Wife.Suffix,
                                            lWifeIndiXREF,
                                            "",
                                            strBldr.ToString(), "Parent", Wife.Sex, true);
                                        person.IsExisting = true;
                                        family.SubGroups.Add(person);
                                    }
                                    // Children are added after both parents, so within each family
                                    // the parents come first.
                                    AddChildrenToFamily(family, lMarriageMRIN);
                                    Families.Add(family);
                                    int Idx = Families.Count - 1;
                                    marrIdx.Add(lMarriageMRIN, Idx);
                                }
                            }
                        }
                        rdrParents.Close();
                    }
                    // Second pass over the same person: marriages where they are a spouse.
                    // Marriages already added in the parents pass are skipped through marrIdx.
                    rdrParents = (DataTableReader)GetReaderForMarriages(person1.LinkedID);
                    if (rdrParents != null)
                    {
                        while (rdrParents.Read())
                        {
                            lMarriageMRIN = TextUtils.ObjectToLong(rdrParents["IDMR"]);
                            if (!marrIdx.ContainsKey(lMarriageMRIN))
                            {
                                // Spouse ids that are missing or not numeric become 0, which the
                                // checks below treat as no spouse.
                                if (!long.TryParse(TextUtils.ObjectToString(rdrParents["IDIRHusb"]), out lHusbIndiXREF))
                                {
                                    lHusbIndiXREF = 0;
                                }
                                if (!long.TryParse(TextUtils.ObjectToString(rdrParents["IDIRWife"]), out lWifeIndiXREF))
                                {
                                    lWifeIndiXREF = 0;
                                }

                                string szMaleUniqueID = "";
                                string szFemaleUniqueID = "";
                                // A missing husband is shown with the key "Unknown" (the format
                                // plus Trim drops the empty second part). No parent member is
                                // added for him later.
                                if (lHusbIndiXREF <= 0)
                                {
                                    szMaleSurname = "Unknown";
                                    szMaleUniqueID = string.Format("{0} {1}", szMaleSurname, "").Trim();
                                }
                                else
                                {
                                    Husband = new CPerson()
                                    {
                                        LinkedID = TextUtils.ObjectToString(lHusbIndiXREF)
                                    };
                                    GetExternalPersonByID(Husband);
                                    szMaleSurname = TextUtils.ObjectToString(rdrParents["HusbSurname"]);
                                    string szHusbGiven = TextUtils.ObjectToString(rdrParents["HusbGivenName"]);
                                    // The key comes from the looked-up person, not from the
                                    // surname and given-name columns read just above.
                                    szMaleUniqueID = string.Format("{0} {1} {2} {3}", Husband.Prefix, Husband.Given, Husband.Surname, Husband.Suffix).Trim();
                                }
                                if (lWifeIndiXREF <= 0)
                                {
                                    szFemaleSurname = "Unknown";
                                    szFemaleUniqueID = string.Format("{0} {1}", szFemaleSurname, "").Trim();
                                }
                                else
                                {
                                    Wife = new CPerson()
                                    {
                                        LinkedID = TextUtils.ObjectToString(lWifeIndiXREF)
                                    };
                                    GetExternalPersonByID(Wife);
                                    szFemaleSurname = TextUtils.ObjectToString(rdrParents["WifeSurname"]);
                                    string szWifeGiven = TextUtils.ObjectToString(rdrParents["WifeGivenName"]);
                                    szFemaleUniqueID = string.Format("{0} {1} {2} {3}", Wife.Prefix, Wife.Given, Wife.Surname, Wife.Suffix).Trim();
                                }

                                // The family is created from the two display keys and the marriage
                                // number, the same way as in the parents pass.
                                family = ATMHelpers.CreateFamilyATM(szMaleUniqueID, szFemaleUniqueID, lMarriageMRIN);

                                family.IsExisting = true;
                                if (lHusbIndiXREF > 0)
                                {
                                    bFirstField = false;
                                    strBldr = new StringBuilder();
                                    if (Husband.BirthYear.Length > 0)
                                    {
                                        strBldr.Append(string.Format("b: {0}", Husband.BirthYear));
                                        bFirstField = true;
                                    }
                                    if (Husband.MarriageYear.Length > 0)
                                    {
                                        if (bFirstField)
                                            strBldr.Append(", ");
                                        strBldr.Append(string.Format("m: {0}", Husband.MarriageYear));
                                        bFirstField = true;
                                    }
                                    if (Husband.DeathYear.Length > 0)
                                    {
                                        if (bFirstField)
                                            strBldr.Append(", ");
                                        strBldr.Append(string.Format("d: {0}", Husband.DeathYear));
                                    }

                                    person = ATMHelpers.CreateFamilyMemberATM(Husband.PersonID.ToString(),
                                        Husband.Given,
                                        Husband.Surname,
                                        Husband.Prefix,
                                        Husband.Suffix,
                                        lHusbIndiXREF,
                                        "",
                                        strBldr.ToString(), "Parent", Husband.Sex, true);
                                    person.IsExisting = true;
                                    family.SubGroups.Add(person);
                                }
                                if (lWifeIndiXREF > 0)
                                {
                                    bFirstField = false;
                                    strBldr = new StringBuilder();
                                    if (Wife.BirthYear.Length > 0)
                                    {
                                        strBldr.Append(string.Format("b: {0}", Wife.BirthYear));
                                        bFirstField = true;
                                    }
                                    if (Wife.MarriageYear.Length > 0)
                                    {
                                        if (bFirstField)
                                            strBldr.Append(", ");
                                        strBldr.Append(string.Format("m: {0}", Wife.MarriageYear));
                                        bFirstField = true;
                                    }
                                    if (Wife.DeathYear.Length > 0)
                                    {
                                        if (bFirstField)
                                            strBldr.Append(", ");
                                        strBldr.Append(string.Format("d: {0}", Wife.DeathYear));
                                    }

                                    person = ATMHelpers.CreateFamilyMemberATM(Wife.PersonID.ToString(),
                                        Wife.Given,
                                        Wife.Surname,
                                        Wife.Prefix,
                                        Wife.Suffix,
                                        lWifeIndiXREF,
                                        "",
                                        strBldr.ToString(), "Parent", Wife.Sex, true);
                                    person.IsExisting = true;
                                    family.SubGroups.Add(person);
                                }
                                // As in the first pass, children come after parents, and the
                                // marriage number is recorded to block duplicates.
                                AddChildrenToFamily(family, lMarriageMRIN);
                                Families.Add(family);
                                int Idx = Families.Count - 1;
                                marrIdx.Add(lMarriageMRIN, Idx);
                            }
                        }
                        rdrParents.Close();
                    }
                }
            }
            return Families;
        }

        /// <summary>
        /// This version returns without doing anything. Because it is protected virtual, a derived
        /// class can supply the behavior.
        /// </summary>
        protected virtual void AddParentToParentlessFamilies(List<cGedcomFamRecord> FAMRecords, long IDSR)
        {
            return;
        }
    }
}
