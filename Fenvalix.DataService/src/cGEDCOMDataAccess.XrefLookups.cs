/*
 * Turns parsed GEDCOM elements into SOUR and OBJE working structures, and resolves cross-reference
 * identifiers between GEDCOM records and the application's person, family, source, object and
 * repository records. HandleSourOrObje uses the shared level and index fields to pick the active
 * structure, then hands each element to CaptureSourceElement or CaptureOBJEElement. When either of
 * those reports a nested tag, HandleSourOrObje opens an embedded structure in the other list so
 * the following elements land there. The lookup methods read the cached dsDataSet tables, and
 * several fill it first when it is absent, copying matching rows into caller objects or detached
 * readers. The Next/Create XREF methods hand out identifiers from shared maximum and offset
 * counters, so their call order decides the numbers produced.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows;
using System.Text.RegularExpressions;
using System.Diagnostics.CodeAnalysis;
using Fenvalix.Models;
using DevExpress.Mvvm;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public partial class cGEDCOMDataAccess : cBaseDataAccess, IExtDataAccess
    {

        #region - Capture Element

        /// <summary>
        /// Returns the numeric part of a cross-reference after every occurrence of indicatorChar is
        /// removed. For example, "I12" with indicator "I" gives 12, and "X7Y" with "I" gives null
        /// because the remainder does not parse. Empty or null input returns null. indicatorChar
        /// must be non-empty and non-null, because string.Replace rejects an empty or null old
        /// value.
        /// </summary>
        public long? GetXrefID(string iStr, string indicatorChar)
        {
            if (string.IsNullOrEmpty(iStr)) return null;
            {
                long val;
                if (long.TryParse(iStr.Replace(indicatorChar, string.Empty), out val))
                    return val;
                else
                    return null;
            }
        }

        // Used in the GEDCOM Processing loop to capture SOUR and OBJE element data
        // The capture process is typically initiated from another structure, such as a PERSON, FAMILY, EVENT
        //  or from an interior level with the same structures.
        // This function determins which policy is appropriate from the current actively collected 
        // structure (SOUR or OBJE) and then dispatches to the Capture routines (for Source and for OBJE)
        public void HandleSourOrObje(string ElName, string ElAttr, int CurrentLevel)
        {
            // used to capture the data spread throughout the embedded Source or OBJE structures that are embedded within
            //   indiividual, family, or event records

            // We will be capturing at a deeper level than the normal Source or OBJE structure at Level 1 for explicit structures
            if (this.iEmbeddedObjeLevel > -1 | this.iEmbeddedSourLevel > -1)
            {
                // Embedded mode: the structure with the deeper level receives the element. For
                // example, iEmbeddedObjeLevel 3 against iEmbeddedSourLevel -1 picks OBJE, and
                // equal levels fall through to the source branch.
                if (this.iEmbeddedObjeLevel > this.iEmbeddedSourLevel)
                {
                    // Capture OBJE
                    if (objeEmbeddedStructIdx != null)
                    {
                        // The stored index selects the embedded object opened most recently; when
                        // the index is null the element is dropped.
                        OBJE CurEmbdOBJE = this.EmbdObjectStructs[(int)objeEmbeddedStructIdx];
                        CaptureOBJEElement(CurEmbdOBJE, ElName, ElAttr, CurrentLevel);
                    }
                }
                else
                {
                    if (sourEmbeddedStructIdx != null)
                    {
                        // then Capture Source
                        SOUR CurEmbdSOUR = this.EmbdSourceStructs[(int)sourEmbeddedStructIdx];
                        CaptureSourceElement(CurEmbdSOUR, ElName, ElAttr, CurrentLevel);
                    }
                }
            }
            else
            {	// else at some explicit structure, but not yet in an interior SOUR or OBJE structure 
                // Test for start of OBJE or SOUR now.
                if ((iObjeLevel > iSourLevel))
                {
                    // Explicit record mode: the current top-level OBJE or SOUR record from
                    // ObjectStructs or SourceStructs receives the element.
                    if (objeStructIdx != null)
                    {
                        OBJE CurOBJE = this.ObjectStructs[(int)objeStructIdx];
                        if (string.IsNullOrEmpty(CurOBJE.XREF))
                        {
                            // don't have an XREF so initialize something
                            string nextObjeRef = (this.ObjectStructs.Count * -1).ToString();
                            CurOBJE.XREF = this.OBJExrefChar + nextObjeRef;
                            long tempXrefID;
                            if (long.TryParse(nextObjeRef, out tempXrefID))
                                CurOBJE.XrefID = tempXrefID;
                        }
                        
                        // True means CaptureOBJEElement met a SOUR tag, so a new embedded source
                        // is opened one level deeper to catch the lines that follow.
                        if (CaptureOBJEElement(CurOBJE, ElName, ElAttr, CurrentLevel))
                        {
                            // We have re-launched the possibility of an embedded source string
                            // ensure that we are incrementing at the proper structure level:
                            iEmbeddedSourLevel = CurrentLevel + 1;
                            // And look for the link:
                            string sourXrefID = gedcomReader.GetAttribute("idref");
                            // Without an idref attribute, the embedded source gets the next
                            // negative placeholder. For example, with two embedded sources already
                            // stored it gets "-3".
                            if (string.IsNullOrEmpty(sourXrefID))
                                sourXrefID = ((this.EmbdSourceStructs.Count + 1) * -1).ToString();

                            // kick start the next source structure before returning -- otherwise we lose source info!
                            sourEmbeddedStructIdx = this.EmbdSourceStructs.Count;
                            // ParentName records the tag name held for the current level, tying
                            // the embedded source to its enclosing structure.
                            SOUR CurEmbdSOUR = new SOUR() { XREF = sourXrefID, ParentName = LastLevelName[CurrentLevel] };
                            this.EmbdSourceStructs.Add(CurEmbdSOUR);
                        }
                    }              
                }
                else
                {
                    if (sourStructIdx != null)
                    {
                        SOUR CurSOUR = this.SourceStructs[(int)sourStructIdx];
                        if (string.IsNullOrEmpty(CurSOUR.XREF))
                        {
                            // don't have an XREF so initialize something
                            CurSOUR.XREF = (this.SourceStructs.Count * -1).ToString();
                        }
                        if (CaptureSourceElement(CurSOUR, ElName, ElAttr, CurrentLevel))
                        {
                            // We have re-launched the possibility of an embedded object string
                            // ensure that we are incrementing at the proper structure level:
                            iEmbeddedObjeLevel = CurrentLevel + 1;
                            // And look for the link:
                            string sourXrefID = gedcomReader.GetAttribute("idref") ?? string.Empty;
                            // A leading letter on the idref becomes the shared OBJExrefChar
                            // prefix, which then applies to every object XREF built afterwards,
                            // including the placeholder in the object branch above.
                            if (!string.IsNullOrEmpty(sourXrefID))
                                if ((char.IsLetter(char.Parse(sourXrefID.Substring(0, 1)))))
                                    OBJExrefChar = sourXrefID.Substring(0, 1);

                            // The prefix is stripped so the rest can be parsed. For example, idref
                            // "M12" sets the prefix to "M" and leaves "12", giving XrefID 12 and
                            // XREF "M12".
                            sourXrefID = sourXrefID.Replace(OBJExrefChar, string.Empty);
                            long xrefVal = 0;
                            string nextXrefStr = "";
                            // With no idref, the placeholder is minus (count + 1). For example,
                            // four existing embedded objects give -5, and the XREF becomes prefix
                            // + "-5".
                            if (string.IsNullOrEmpty(sourXrefID))
                                xrefVal = (this.EmbdObjectStructs.Count + 1) * -1;
                            else
                            if (!long.TryParse(sourXrefID, out xrefVal))
                            {
                                // A non-numeric remainder is reported as a warning, and parsing
                                // continues. TryParse has left xrefVal at 0, so the object is
                                // stored as prefix + "0".
                                Messenger.Default.Send(new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = "Error reading GEDCOM.  Invalid object reference.", TechInfo = string.Format("OBJE Record; objID: {0}", sourXrefID),
                                                                    exception = new Exception(), TransferMode = EDataTransferType.eGEDCOM });
                            }
                            nextXrefStr = OBJExrefChar + xrefVal.ToString();

                            // kick start the next OBJE structure before returning -- otherwise we lose information!
                            objeEmbeddedStructIdx = this.EmbdObjectStructs.Count;
                            // ParentID links the embedded object back to the enclosing source by
                            // that source's XREF.
                            var iCurEmbdOBJE = new OBJE() { XREF = nextXrefStr, XrefID = xrefVal, ParentName = LastLevelName[CurrentLevel], ParentID = CurSOUR.XREF };
                            this.EmbdObjectStructs.Add(iCurEmbdOBJE);
                        }
                    }
                }
            }
        }

        // called from main processing loop
        //   - returns true when a new structure starts so that we can make sure that we don't lose the one elment
        public bool CaptureSourceElement(cGEDCOMDataAccess.SOUR CurSOUR, string ElName, string ElAttr, int CurrentLevel)
        {
            // Each recognised text tag stores its value and sets exactly one of the T/A/B/N/P
            // flags. The flag decides which field a following CONT or CONC extends; T is TITL, A
            // is AUTH, B is ABBR, N is NOTE and P is PAGE.
            switch (ElName)
            {
                case "TITL":
                    CurSOUR.TITL = ElAttr;
                    CurSOUR.TFlag = true;
                    CurSOUR.BFlag = false;
                    CurSOUR.AFlag = false;
                    CurSOUR.NFlag = false;
                    CurSOUR.PFlag = false;
                    break;
                case "AUTH":
                    CurSOUR.AUTH = ElAttr;
                    CurSOUR.TFlag = false;
                    CurSOUR.BFlag = false;
                    CurSOUR.AFlag = true;
                    CurSOUR.NFlag = false;
                    CurSOUR.PFlag = false;
                    break;
                case "ABBR":
                    CurSOUR.ABBR = ElAttr;
                    CurSOUR.TFlag = false;
                    CurSOUR.BFlag = true;
                    CurSOUR.AFlag = false;
                    CurSOUR.NFlag = false;
                    CurSOUR.PFlag = false;
                    break;
                // REPO clears only the note and page flags, so a CONT after REPO still extends
                // TITL, AUTH or ABBR if one of those flags remains set.
                case "REPO":
                    CurSOUR.REPOXREF = ElAttr;
                    CurSOUR.NFlag = false;
                    CurSOUR.PFlag = false;
                    break;
                case "NOTE":
                    // A NOTE that carries an idref is recorded as a link with owner type "S" for
                    // later resolution, and it leaves the flags unchanged. An inline NOTE stores
                    // its text instead and becomes the field that continuations extend.
                    string NoteID = this.gedcomReader.GetAttribute("idref");
                    if (!string.IsNullOrEmpty(NoteID))
                    {
                        NoteLink NewNoteLink = new NoteLink { NoteID = NoteID, OwnerID = CurSOUR.XREF, OwnerType = "S" };
                        this.AccumNoteLinks.Add(NewNoteLink);
                    }
                    else
                    {
                        CurSOUR.NOTE = ElAttr;
                        CurSOUR.NFlag = true;
                        CurSOUR.TFlag = false;
                        CurSOUR.BFlag = false;
                        CurSOUR.AFlag = false;
                        CurSOUR.PFlag = false;
                    }
                    break;
                // CONT appends a line break plus the value to the flagged field. The flags are
                // checked in the order T, A, B, N, P, and the first set flag wins.
                case "CONT":
                    if (CurSOUR.TFlag)
                        CurSOUR.TITL = CurSOUR.TITL + System.Environment.NewLine + ElAttr;
                    else
                    {
                        if (CurSOUR.AFlag)
                            CurSOUR.AUTH = CurSOUR.AUTH + System.Environment.NewLine + ElAttr;
                        else
                        {
                            if (CurSOUR.BFlag)
                                CurSOUR.ABBR = CurSOUR.ABBR + System.Environment.NewLine + ElAttr;
                            else
                            {
                                if (CurSOUR.NFlag)
                                    CurSOUR.NOTE = CurSOUR.NOTE + System.Environment.NewLine + ElAttr;
                                else if (CurSOUR.PFlag)
                                    CurSOUR.TargetPage = CurSOUR.TargetPage + System.Environment.NewLine + ElAttr;
                            }
                        }
                    }
                    break;
                // CONC appends the value with no separator. For example, TITL "Parish register"
                // followed by CONC " of births" gives "Parish register of births".
                case "CONC":
                    if (CurSOUR.TFlag)
                        CurSOUR.TITL = CurSOUR.TITL + ElAttr;
                    else
                    {
                        if (CurSOUR.AFlag)
                            CurSOUR.AUTH = CurSOUR.AUTH + ElAttr;
                        else
                        {
                            if (CurSOUR.BFlag)
                                CurSOUR.ABBR = CurSOUR.ABBR + ElAttr;
                            else
                            {
                                if (CurSOUR.NFlag)
                                    CurSOUR.NOTE = CurSOUR.NOTE + ElAttr;
                                else if (CurSOUR.PFlag)
                                    CurSOUR.TargetPage = CurSOUR.TargetPage + ElAttr;
                            }
                        }
                    }
                    break;
                // OBJE returns before the bulk step below, so the caller can open an embedded
                // object structure for the lines that follow.
                case "OBJE":
                    CurSOUR.NFlag = false;
                    CurSOUR.PFlag = false;
                    // We will capture this list to keep the embedded objects together
                    return true;
                case "PAGE":
                    CurSOUR.TargetPage = ElAttr;
                    CurSOUR.PFlag = true;
                    CurSOUR.TFlag = false;
                    CurSOUR.BFlag = false;
                    CurSOUR.AFlag = false;
                    CurSOUR.NFlag = false;
                    break;
                // An unrecognised tag at level 0 ends the record and clears every flag. At deeper
                // levels the flags stay as they are, so later CONT/CONC lines keep extending the
                // last recognised field.
                default:
                    if (CurrentLevel == 0)
                    {
                        CurSOUR.AFlag = false;
                        CurSOUR.BFlag = false;
                        CurSOUR.TFlag = false;
                        CurSOUR.NFlag = false;
                        CurSOUR.PFlag = false;
                    }
                    break;
            }
            // When no field flag is set, leftover data is gathered into BULK as "TAG: value"
            // lines. This includes an idref-linked NOTE, which arrives here as "NOTE: value".
            if (!(CurSOUR.NFlag | CurSOUR.AFlag | CurSOUR.BFlag | CurSOUR.TFlag | CurSOUR.PFlag))
                switch (ElName)
                {
                    // These tags already stored their value in a dedicated field and are kept out
                    // of BULK.
                    case "REPO":
                    case "ABBR":
                    case "TITL":
                    case "AUTH":
                        break;
                    case "CONC":
                        CurSOUR.BULK = CurSOUR.BULK + ElAttr;
                        break;
                    case "CONT":
                        // CONT lines in BULK start a new line indented by five spaces so they read
                        // as a continuation of the previous tag.
                        CurSOUR.BULK = CurSOUR.BULK + System.Environment.NewLine + "     " + ElAttr;
                        break;
                    default:
                        // The first bulk entry has no leading line break, and later entries are
                        // separated by Environment.NewLine.
                        if (CurSOUR.BULK == string.Empty)
                        {
                            CurSOUR.BULK = ElName + ": " + ElAttr;
                        }
                        else
                        {
                            CurSOUR.BULK = CurSOUR.BULK + System.Environment.NewLine + ElName + ": " + ElAttr;
                        }
                        break;
                }

            // False tells HandleSourOrObje that no nested structure has started.
            return false;

        }

        /// <summary>
        /// Only NOTE text can be continued for objects. TITL, FILE and FORM clear the note flag, so
        /// later CONT/CONC lines are ignored until another NOTE appears. SOUR returns true so the
        /// caller opens an embedded source, and an unrecognised tag at level 0 clears the flag.
        /// </summary>
        public bool CaptureOBJEElement(cGEDCOMDataAccess.OBJE CurOBJE, string ElName, string ElAttr, int CurrentLevel)
        {
            switch (ElName)
            {
                case "TITL":
                    CurOBJE.TITL = ElAttr;
                    CurOBJE.NFlag = false;
                    break;
                case "FILE":
                    CurOBJE.FILE = ElAttr;
                    CurOBJE.NFlag = false;
                    break;
                case "FORM":
                    CurOBJE.FORM = ElAttr;
                    CurOBJE.NFlag = false;
                    break;
                case "NOTE":
                    CurOBJE.NOTE = ElAttr;
                    CurOBJE.NFlag = true;
                    break;
                case "CONT":
                    if (CurOBJE.NFlag) CurOBJE.NOTE = CurOBJE.NOTE + System.Environment.NewLine + ElAttr;
                    break;
                case "CONC":
                    if (CurOBJE.NFlag) CurOBJE.NOTE = CurOBJE.NOTE + ElAttr;
                    break;
                case "SOUR":
                    CurOBJE.NFlag = false;
                    // We will capture this list to keep the embedded objects together
                    return true;
                default:
                    if (CurrentLevel == 0)
                    {
                        CurOBJE.NFlag = false;
                    }
                    break;
            }

            return false;
        }

        #endregion

        #region -- overrides / IDataAccess Imple. -------------

        /// <summary>
        /// Copies one people-table row into the person. IDIR is derived from LinkedID, and DBNull
        /// in the AFN, RefNo, FSID, UID and Remarks columns becomes an empty string.
        /// </summary>
        protected override void FillPersonStruct(CPerson person, System.Data.DataRow pRow)
        {
            string[] multiValueDelim = new string[] { " | " };
            person.UniqueID = TextUtils.ObjectToString(pRow["UniqueID"]);
            person.LinkedID = TextUtils.ObjectToString(pRow["LinkedID"]);
            person.IDIR = TextUtils.ObjectToLong(person.LinkedID);
            person.Given = TextUtils.ObjectToString(pRow["Given"]);
            person.Prefix = TextUtils.ObjectToString(pRow["Prefix"]);
            person.Suffix = TextUtils.ObjectToString(pRow["Suffix"]);
            person.Surname = TextUtils.ObjectToString(pRow["Surname"]);
            person.NickName = TextUtils.ObjectToString(pRow["Nickname"]);
            person.BirthYear = this.ConvertDate(TextUtils.ObjectToString(pRow["BirthYear"]));
            person.BirthLoc = TextUtils.ObjectToString(pRow["BirthLoc"]);
            person.DeathYear = this.ConvertDate(TextUtils.ObjectToString(pRow["DeathYear"]));
            person.DeathLoc = TextUtils.ObjectToString(pRow["DeathLoc"]);
            person.AFN = TextUtils.ObjectToString(System.Convert.IsDBNull(pRow["AFN"]) ? "" : pRow["AFN"]);
            person.RefNo = TextUtils.ObjectToString(System.Convert.IsDBNull(pRow["RefNo"]) ? "" : pRow["RefNo"]);
            person.FSID = TextUtils.ObjectToString(System.Convert.IsDBNull(pRow["FSID"]) ? "" : pRow["FSID"]);
            person.UID = TextUtils.ObjectToString(System.Convert.IsDBNull(pRow["UID"]) ? "" : pRow["UID"]);
            person.Remarks = TextUtils.ObjectToString(System.Convert.IsDBNull(pRow["Remarks"]) ? "" : pRow["Remarks"]);
            person.Sex = TextUtils.ObjectToString(pRow["Sex"]);
            string sYear = TextUtils.ObjectToString(pRow["MarriageYear"]);
            // MarriageYear may hold several dates joined by " | ". Each piece is converted on its
            // own and the pieces are rejoined. For example, "1850 | 1862" becomes
            // ConvertDate("1850") + " | " + ConvertDate("1862"), and a stray "|" piece is skipped.
            string[] sYears = sYear.Split(multiValueDelim, StringSplitOptions.None);
            sYear = string.Empty;
            foreach (string s in sYears)
                if (string.Compare(s, "|", false) != 0)
                    sYear = !string.IsNullOrEmpty(sYear) ? sYear + " | " + this.ConvertDate(s) : this.ConvertDate(s);
            person.MarriageYear = sYear;
            person.MarriedNames = TextUtils.ObjectToString(pRow["MarriedNames"]);
        }
        /// <summary>
        /// Searches the export list linearly for the first person with the given ID and marks that
        /// person included. With no match, a new empty CPerson is returned and IncludePerson is not
        /// called.
        /// </summary>
        private CPerson ForceIncludePerson(long FenvalixID, ref CSyncExport syncExport)
        {
            CPerson retPerson = new CPerson();
            for (int i = 0; i <= (syncExport.People.Count - 1); i++)
            {
                if (syncExport.People[i].PersonID == FenvalixID)
                {
                    retPerson = syncExport.People[i];
                    this.IncludePerson(retPerson);
                    break;
                }
            }
            return retPerson;
        }
        public virtual int GEDCOMEventTypes(int iEvtType)
        {
            // -1 maps straight to 4. Any other value is used as an index into GEDCOMEventTypesGen,
            // so it must be within that table's range.
            if (iEvtType == -1) return 4;
            return GEDCOMEventTypesGen[iEvtType];
        }
        public override string GetDBVersion()
        {
            return "";
        }
        /// <summary>
        /// Retrieves the index of the event type in the legacy event list (from it's canonical name)
        /// </summary>
        /// <param name="pName">The canonical name (e.g. Census, Burial)</param>
        /// <returns>Integer representing index of the event-type or -1</returns>
        public int GetEventTypeIndex(String pName)
        {
            // The name-to-index dictionary is built once, on the first call, from
            // LegacyEventNames. For a duplicate name the first index is kept.
            int iUbound = LegacyEventNames.GetUpperBound(0);
            // first time, build the index
            if (this.dictEventTypeIndex == null)
            {
                this.dictEventTypeIndex = new Dictionary<string, int>();
                for (int i = 0; i <= iUbound; i++)
                    if (!dictEventTypeIndex.ContainsKey(LegacyEventNames[i])) dictEventTypeIndex.Add(LegacyEventNames[i], i);
            }

            // An unknown name, or a name differing only in case under the dictionary's default
            // comparer, returns -1.
            if (dictEventTypeIndex.ContainsKey(pName))
                return dictEventTypeIndex[pName];
            else
                return -1;
        }
        public override bool GetExternalPersonByID(CPerson person)
        {
            // The dataset is filled on first use, so later lookups read the cached tables instead
            // of reopening the file.
            if (this.dsDataSet is null)
                FillDTMgrDataSet();
            // cached the dataset here so that we don't need to re-read it... --- speeds things up by the time required to open the gedcom file
            // This is important because in Gedcom I cached the XML file the first time I read a uniqueID so that it was quick to read the rest.
            //   However, because we are going to be doing this for external files, we should cache all of them in a similar format so that we can just reference datasets instead of taking
            //   the time to repeatedly reopn them.

            CPerson tmpPerson = string.IsNullOrEmpty(person.UniqueID) ? this.GetPersonByLinkedID(person.LinkedID) : this.GetPersonByUniqueID(person.UniqueID);
            // Every listed field is overwritten from the looked-up person, including the UniqueID
            // and LinkedID used for the lookup.
            person.Given = tmpPerson.Given;
            person.Surname = tmpPerson.Surname;
            person.BirthYear = tmpPerson.BirthYear;
            person.DeathYear = tmpPerson.DeathYear;
            person.MarriageYear = tmpPerson.MarriageYear;
            person.MarriedNames = tmpPerson.MarriedNames;
            person.MarriageLoc = tmpPerson.MarriageLoc;
            person.MarriageSpouse = tmpPerson.MarriageSpouse;
            person.BirthLoc = tmpPerson.BirthLoc;
            person.DeathLoc = tmpPerson.DeathLoc;
            person.Sex = tmpPerson.Sex;
            person.Prefix = tmpPerson.Prefix;
            person.Suffix = tmpPerson.Suffix;
            person.NickName = tmpPerson.NickName;
            person.LinkedID = tmpPerson.LinkedID;
            person.UniqueID = tmpPerson.UniqueID;
            person.UserField1 = tmpPerson.UserField1;
            person.UserField2 = tmpPerson.UserField2;
            person.AFN = tmpPerson.AFN; ;
            person.RefNo = tmpPerson.RefNo;
            person.FSID = tmpPerson.FSID;
            person.UID = tmpPerson.UID;
            // Inclusion follows whether the lookup produced a UniqueID, and the return value
            // reports the same flag.
            person.Include = !string.IsNullOrEmpty(person.UniqueID);
            person.Remarks = tmpPerson.Remarks;
            // UpdateDate holds only the UTC calendar date, and UpdatedBy comes from the current
            // researcher, so a current researcher must be available.
            DateTime utc = DateTime.Now.ToUniversalTime();
            person.UpdateDate = utc.Date;
            person.UpdatedBy = _parentService.GetCurrentDataService().GetCurrentResearcher().RESEARCHERID.ToString();

            return person.Include;
        }
        public override bool GetExternalRepositoryByName(CRepository repos)
        {
            if (this.dsDataSet == null)
                this.FillDTMgrDataSet();
            CRepository tmpRepository;
            string AddrName = repos.AddrName;
            // The lookup is by name only when ExtID is 0 or negative and a name is given;
            // otherwise it is by ID. With ExtID 0 and an empty name, GetRepositoryByID(0) returns
            // a repository with IDAR 0, so the method reports false.
            tmpRepository = (repos.ExtID <= 0 && !string.IsNullOrEmpty(AddrName) ? this.GetRepositoryByName(AddrName) : this.GetRepositoryByID(repos.ExtID));

            repos.IDAR = tmpRepository.IDAR;
            repos.AddrName = tmpRepository.AddrName;
            repos.Address1 = tmpRepository.Address1;
            repos.Address2 = tmpRepository.Address2;
            repos.City = tmpRepository.City;
            repos.State = tmpRepository.State;
            repos.ZipCode = tmpRepository.ZipCode;
            repos.Country = tmpRepository.Country;
            repos.Phone1 = tmpRepository.Phone1;
            repos.Phone2 = tmpRepository.Phone2;
            repos.Email = tmpRepository.Email;
            repos.HomePage = tmpRepository.HomePage;
            repos.AddrNotes = tmpRepository.AddrNotes;

            return repos.IDAR > 0;
        }
        public override bool GetExternalSourceByID(CSource source)
        {
            if (this.dsDataSet == null)
                this.FillDTMgrDataSet();

            // get it as a string always...
            bool retVal;
            // External IDs below 1 report false and leave the source untouched. Otherwise the
            // fields are copied and success means a positive SourceID.
            if (source.ExternalID >= 1)
            {
                CSource tmpSource = this.GetSourceBySrcID(source.ExternalID.ToString());
                source.SourceID = tmpSource.SourceID;
                source.SourceTitle = tmpSource.SourceTitle;
                source.SourceLabel = tmpSource.SourceLabel;
                source.URL = tmpSource.URL;
                source.BulkCapture = tmpSource.BulkCapture;
                source.IDAR = tmpSource.IDAR;
                source.tAuthor = tmpSource.tAuthor;
                source.tRepository = tmpSource.tRepository;
                source.tPublisher = tmpSource.tPublisher;
                source.SourceTitle = source.SourceTitle;
                source.SrcNote = tmpSource.SrcNote;
                retVal = source.SourceID > 0;
            }
            else
                retVal = false;
            return retVal;
        }
        #endregion -- overrides / IDataAccess Imple. -------------

        private string GetFamilyMemberXref(FamilyMember pFMember)
        {
            string retVal;
            // A positive RIN is used directly. Otherwise the person's XREF comes from the
            // dictionary. Failing that, a "CLZ" + FenvalixID placeholder is used, e.g. "CLZ42".
            if (pFMember.RIN <= 0)
            {
                // The dictionary lookup runs twice, and the -1 "not found" result is mapped to "".
                // A stored value of 0 still counts as found.
                retVal = this.GetIndiXrefFromDict(pFMember.FenvalixID) >= 0 ? this.GetIndiXrefFromDict(pFMember.FenvalixID).ToString() : "";
                if (retVal == "")
                {
                    retVal = "CLZ" + pFMember.FenvalixID.ToString();
                    // The placeholder is logged only while a document export is running.
                    if (this.mbDocumentExportInProgress)
                        LogUtil.XLog(string.Format("---Warning--- Exporting family member as {0}", retVal), ELogPriority.Information);
                }
            }
            else
                retVal = TextUtils.ObjectToString(pFMember.RIN);

            return retVal;
        }
        public long GetIndiFenvalixIDFromDict(string pXREF)
        {
            long retVal = -1;
            // Values are not unique keys, so every entry is scanned. If several IDs share the
            // XREF, the last one enumerated is returned; -1 means none.
            if (this.dictINDIXREF.ContainsValue(pXREF))
            {
                foreach (long i in this.dictINDIXREF.Keys)
                    if (string.Compare(this.dictINDIXREF[i], pXREF, false) == 0)
                        retVal = i;
            }
            return retVal;
        }

        public virtual string GetINDIUID(CPerson udtPerson)
        {
            // TempUniqueID is cleared as a side effect before the subject's UID list is formatted.
            udtPerson.TempUniqueID = "";
            return UIDUtils.GetFormattedGUIDs(udtPerson.SubjectUIDList, false);
        }
        public virtual object GetINDIXREF(string LinkedID, long FenvalixID, CPerson Person)
        {
            string retVal;
            // if appending a gedcom, and the LinkedID exists in the destination, we will pick up the USID here. Then must remember to set the flag to duplicate in the merge definition
            // This will not reset the USID if exists properly, since appendMode sets LinkedID to existing value in destination
            if (this.InAppendMode || this.ExportOnlyMode)
            {
                // In append or export-only mode, an existing LinkedID is reused, and otherwise a
                // new number is allocated. The choice is also stored on Person.TempLinkedID so
                // later steps can see the assigned XREF.
                if (string.IsNullOrEmpty(LinkedID))
                    retVal = this.GetNextINDIXREF().ToString();
                else
                    retVal = LinkedID;

                if (Person != null) Person.TempLinkedID = retVal;
            }
            else
                if (!string.IsNullOrEmpty(LinkedID))
                    retVal = LinkedID;
                else
                    retVal = this.GetNextINDIXREF().ToString();

            return retVal;
        }
        public long GetIndiXrefFromDict(long pFenvalixID)
        {
            long tmpVal;
            // Returns -1 when the ID is absent or its stored XREF is not purely numeric.
            if (this.dictINDIXREF.ContainsKey(pFenvalixID) && long.TryParse(this.dictINDIXREF[pFenvalixID], out tmpVal))
                return tmpVal;
            else
                return -1;
        }
        protected object GetNextOBJEXREF()
        {
            // The offset is raised before it is added. For example, with MaxObjeXREF 10 and offset
            // 0 the call returns 11 and leaves the offset at 1. CreateNextOBJEXREF also raises
            // MaxObjeXREF, which shifts this base.
            this.MaxObjeXREFOffset = (this.MaxObjeXREFOffset + 1);
            return (this.MaxObjeXREF + this.MaxObjeXREFOffset);
        }
        protected virtual object GetOBJEXREF(string pTitle, string pFilename, string pFilingRef)
        {
            string retVal;
            // Objects are deduplicated by trimmed, upper-cased file name and title, as in
            // "~PHOTO.JPG~WEDDING~". Both arguments must be non-null because Trim is called on
            // them.
            string filech = "~" + pFilename.Trim().ToUpper() + "~" + pTitle.Trim().ToUpper() + "~";
            if (!this.dictOBJE.ContainsKey(filech))
            {
                // Only the first sighting allocates an XREF, stores it under the key and writes a
                // multimedia record, using the media path returned by the export step. Repeats
                // return the stored XREF without adding a record.
                retVal = this.GetNextOBJEXREF().ToString();
                this.dictOBJE.Add(filech, retVal);
                var s = this._parentService.GetCurrentFenvalixDataService().MediaService().ProcessMediaExport(pFilename);
                var m = new cGedcomMultimediaRecord(0, retVal, s, "", pTitle, pFilingRef);
                this.GEDFile.AddObjeRecord(m);
            }
            else
                retVal = this.dictOBJE[filech];

            return retVal;
        }
        private bool getMRdetails(long mrin, ref long idirHusb, ref string snameHusb, ref string gnameHusb, ref long idirWife, ref string snameWife, ref string gnameWife)
        {
            bool mrinLinked = false;
            System.Data.DataTable dtPeople = this.dsDataSet.Tables["tblPeople"];

            // Returns false and leaves every ref argument unchanged when no family row has this
            // MRIN. If several rows match, the last one supplies the values.
            System.Data.DataRow[] drMRs = this.dsDataSet.Tables["tblFamilies"].Select("IDMR = '" + mrin.ToString() + "'");
            foreach (System.Data.DataRow drMR1 in drMRs)
            {
                mrinLinked = true;

                if (!string.IsNullOrEmpty(drMR1["IDIRHusb"].ToString()))
                {
                    // An ID that does not parse becomes 0. If no person row has that LinkedID, the
                    // name arguments keep whatever the caller passed in.
                    idirHusb = TextUtils.StringToInt(drMR1["IDIRHusb"].ToString()).GetValueOrDefault();
                    System.Data.DataRow[] drPeople = dtPeople.Select("LinkedID = " + idirHusb);
                    foreach (System.Data.DataRow drPerson in drPeople)
                    {
                        snameHusb = drPerson["Surname"].ToString();
                        gnameHusb = drPerson["Given"].ToString();
                    }
                }
                else
                {
                    // A family with no husband ID reports ID 0, surname "unknown" and an empty
                    // given name; the wife branch below does the same.
                    idirHusb = 0;
                    snameHusb = "unknown";
                    gnameHusb = "";
                }

                if (!string.IsNullOrEmpty(drMR1["IDIRWife"].ToString()))
                {
                    idirWife = TextUtils.StringToInt(drMR1["IDIRWife"].ToString()).GetValueOrDefault();
                    System.Data.DataRow[] drPeople = dtPeople.Select("LinkedID = " + idirWife);
                    foreach (System.Data.DataRow drPerson in drPeople)
                    {
                        snameWife = drPerson["Surname"].ToString();
                        gnameWife = drPerson["Given"].ToString();
                    }
                }
                else
                {
                    idirWife = 0;
                    snameWife = "unknown";
                    gnameWife = "";
                }
            }
            return mrinLinked;
        }

        protected virtual object GetNextFAMXREF()
        {
            // A zero maximum triggers SetFAMXREF before the first allocation. Each call returns
            // maximum + offset + 1 and then raises the offset. For example, a maximum of 50 with
            // offset 2 returns 53 and leaves the offset at 3.
            if (this.MaxFamXREF == 0) this.SetFAMXREF();
            long retVal = this.MaxFamXREF + this.MaxFamXREFOffset + 1;
            this.MaxFamXREFOffset = this.MaxFamXREFOffset + 1;
            return retVal;
        }

        protected virtual object GetNextINDIXREF()
        {
            // Same scheme as GetNextFAMXREF, using the individual counters.
            if (this.MaxIndiXREF == 0) this.SetINDIXREF();
            long retVal = this.MaxIndiXREF + this.MaxIndiXREFOffset + 1;
            this.MaxIndiXREFOffset = this.MaxIndiXREFOffset + 1;
            return retVal;
        }

        /// <summary>
        /// Calculates the next Xref available in this GEDCOM document.  Assigns to SOUR-level XREF fields only.
        /// </summary>
        /// <returns></returns>
        protected long CreateNextSOURXREF()
        {
            // Unlike the family and individual allocators, this raises MaxSourXREF itself rather
            // than an offset. For example, a maximum of 20 returns 21 and stores 21.
            if (this.MaxSourXREF == 0) this.SetSOURXREF();
            long retVal = this.MaxSourXREF + 1;
            MaxSourXREF++;
            return retVal;
        }

        protected long CreateNextOBJEXREF()
        {
            // Raising MaxObjeXREF also moves the base that GetNextOBJEXREF adds its offset to, so
            // mixing the two allocators shifts both sequences.
            long retVal = this.MaxObjeXREF + 1;
            this.MaxObjeXREF += 1;
            return retVal;
        }
        /// <summary>
        /// Copies each tblChildren row for the family into a table with the same schema, and the
        /// reader runs over that detached copy. An empty MRIN returns null, which the caller must
        /// handle.
        /// </summary>
        public IDataReader GetReaderForChildren(string mrin)
        {
            IDataReader retVal;
            if (!string.IsNullOrEmpty(mrin))
            {
                var dtRecords = this.dsDataSet.Tables["tblChildren"].Clone();
                var strFilter = "IDMR = '" + mrin + "'";
                var drChildren = this.dsDataSet.Tables["tblChildren"].Select(strFilter);
                foreach (var drChild in drChildren)
                {
                    var newRow = dtRecords.NewRow();
                    newRow["IDCR"] = drChild["IDCR"];
                    newRow["IDMR"] = TextUtils.ObjectToString(drChild["IDMR"]);
                    newRow["IDIR"] = TextUtils.ObjectToString(drChild["IDIR"]);
                    dtRecords.Rows.Add(newRow);
                }
                retVal = dtRecords.CreateDataReader();
            }
            else
                retVal = null;
            return retVal;
        }
        public IDataReader GetReaderForMarriages(string idir) // @INDI
        {
            IDataReader retVal;
            string LastName = null;
            string GivenName = null;
            if (!string.IsNullOrEmpty(idir))
            {
                var dtPeople = this.dsDataSet.Tables["tblPeople"];
                var dtRecords = this.dsDataSet.Tables["tblFamilies"].Clone();
                // Selects every family where the person is husband or wife and copies it into a
                // family-schema table. Spouse names are added from tblPeople, where the last
                // matching person row supplies the surname and given name.
                var strFilter = "IDIRHusb = '" + idir + "' or IDIRWife = '" + idir + "'";
                var drfamilies = this.dsDataSet.Tables["tblFamilies"].Select(strFilter);

                foreach (var drfamily in drfamilies)
                {
                    var newRow = dtRecords.NewRow();
                    newRow["ID"] = drfamily["ID"];
                    newRow["IDMR"] = TextUtils.ObjectToString(drfamily["IDMR"]);
                    newRow["IDIRHusb"] = TextUtils.ObjectToString(drfamily["IDIRHusb"]);
                    newRow["HusbOrder"] = drfamily["HusbOrder"];
                    var strHusb = drfamily["IDIRHusb"].ToString();
                    // A missing husband ID leaves both name columns empty; the wife block below
                    // does the same.
                    if (string.IsNullOrEmpty(strHusb))
                    {
                        LastName = "";
                        GivenName = "";
                    }
                    else
                    {
                        var drPeople = dtPeople.Select("LinkedID = " + strHusb);
                        foreach (var drPerson in drPeople)
                        {
                            LastName = drPerson["Surname"].ToString();
                            GivenName = drPerson["Given"].ToString();
                        }
                    }
                    newRow["HusbSurname"] = LastName;
                    newRow["HusbGivenName"] = GivenName;
                    newRow["IDIRWife"] = TextUtils.ObjectToString(drfamily["IDIRWife"]);
                    newRow["WifeOrder"] = drfamily["WifeOrder"];
                    strHusb = drfamily["IDIRWife"].ToString();
                    if (string.IsNullOrEmpty(strHusb))
                    {
                        LastName = "";
                        GivenName = "";
                    }
                    else
                    {
                        var drPeople = dtPeople.Select("LinkedID = " + strHusb);
                        foreach (var drPerson in drPeople)
                        {
                            LastName = drPerson["Surname"].ToString();
                            GivenName = drPerson["Given"].ToString();
                        }
                    }
                    newRow["WifeSurname"] = LastName;
                    newRow["WifeGivenName"] = GivenName;
                    dtRecords.Rows.Add(newRow);
                }

                retVal = dtRecords.CreateDataReader();
            }
            else
                retVal = null;
            return retVal;
        }
        /// <summary>
        /// Each tblChildren row where this person appears as the child names a family in which the
        /// person is a child, which gives the parent families through IDMR. An empty ID returns
        /// null.
        /// </summary>
        public IDataReader GetReaderForParents(string idir)
        {
            IDataReader retVal;
            if (!string.IsNullOrEmpty(idir))
            {
                var dtRecords = this.dsDataSet.Tables["tblChildren"].Clone();
                var strFilter = "IDIR = '" + idir + "'";
                var drfamilies = this.dsDataSet.Tables["tblChildren"].Select(strFilter);
                foreach (var drFamily in drfamilies)
                {
                    var newRow = dtRecords.NewRow();
                    newRow["IDCR"] = drFamily["IDCR"];
                    newRow["IDMR"] = TextUtils.ObjectToString(drFamily["IDMR"]);
                    newRow["IDIR"] = TextUtils.ObjectToString(drFamily["IDIR"]);
                    dtRecords.Rows.Add(newRow);
                }
                retVal = dtRecords.CreateDataReader();
            }
            else
                retVal = null;
            return retVal;
        }
        public override CRepository GetRepositoryByID(long IDAR)
        {
            // The result starts with IDAR 0, which callers read as "not found". IDs below 1, a
            // missing repository row and any failure all return it.
            var retRepo = new CRepository() { IDAR = 0 };
            if (IDAR >= 1)
            {
                try
                {
                    if (this.dsDataSet is null)
                        this.FillDTMgrDataSet();
                    if (this.dsDataSet != null)
                    {
                        // The repository table is read only when the dataset holds more than three
                        // tables; otherwise the empty result is returned.
                        if ((this.dsDataSet.Tables.Count > 3))
                        {
                            var drRepos = this.dsDataSet.Tables["tblRepos"].Select("IDAR = " + TextUtils.ObjectToString(IDAR));
                            if (drRepos != null && drRepos.Length > 0)
                            {
                                // Only the first matching row is used.
                                var dr = drRepos[0];
                                retRepo.IDAR = TextUtils.ObjectToLong(dr["IDAR"]);
                                retRepo.AddrName = TextUtils.ObjectToString(dr["AddrName"]);
                                retRepo.Address1 = TextUtils.ObjectToString(dr["Address1"]);
                                retRepo.Address2 = TextUtils.ObjectToString(dr["Address2"]);
                                retRepo.City = TextUtils.ObjectToString(dr["City"]);
                                retRepo.State = TextUtils.ObjectToString(dr["State"]);
                                retRepo.ZipCode = TextUtils.ObjectToString(dr["ZipCode"]);
                                retRepo.Country = TextUtils.ObjectToString(dr["Country"]);
                                retRepo.Phone1 = TextUtils.ObjectToString(dr["Phone1"]);
                                retRepo.Phone2 = TextUtils.ObjectToString(dr["Phone2"]);
                                retRepo.Email = TextUtils.ObjectToString(dr["Email"]);
                                retRepo.HomePage = TextUtils.ObjectToString(dr["HomePage"]);
                                retRepo.AddrNotes = TextUtils.ObjectToString(dr["AddrNotes"]);
                            }
                            return retRepo;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Failures are logged as warnings instead of thrown, and the log is tagged
                    // Export or Import according to whether a document export is running.
                    Messenger.Default.Send(new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = string.Format("Error getting repository ({0}) from GEDCOM.", IDAR), TechInfo = "", exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
                }
            }
            return retRepo;
        }

    }
}
