/*
 * Reads and builds the in-memory GEDCOM DataSet (dsDataSet) behind a data access class: it finds
 * repositories, sources, media and source links by id or name and turns their rows into model
 * objects. GetIDFromXREF gives each GEDCOM xref a numeric id, using one dictionary and one running
 * counter per record type, so a repeated xref keeps its first id. ProcessFAM uses those ids to
 * write family, child and marriage rows, then links the SOUR and OBJE structures held in shared
 * collections to the family's spouses and children. ProcessFamiliesBeforeExport trims a family
 * list in place before export and fills SpouseLinks and ChildLinks from the families that are
 * left.
 */
using Fenvalix.Common;
using Devart.Data.SQLite;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows;

namespace Fenvalix.DataService
{

    public partial class cGEDCOMDataAccess : cBaseDataAccess, IExtDataAccess
    {
        #region methods
        /// <summary>
        /// Finds the tblRepos row whose AddrName exactly matches aName and copies its columns into
        /// a new CRepository. The lookup runs only when the DataSet has more than three tables. An
        /// error is sent as an import/export log message instead of being thrown. A null or empty
        /// name returns a repository whose IDAR was set to 0.
        /// </summary>
        public override CRepository GetRepositoryByName(string aName)
        {
            CRepository aRepos = new CRepository();
            CRepository retRepos = new CRepository();
            // Single quotes are doubled for the DataTable filter syntax, so O'Brien becomes
            // AddrName = 'O''Brien'; a null name becomes an empty string here and is handled by
            // the empty-name branch below.
            string sRow = String.Format(@"AddrName = '{0}'", (aName ?? "").Replace("'", "''"));
            // Sort expression for Select: when several rows share the same name, rele[0] is the
            // one with the lowest IDAR.
            string sFind = @"IDAR";
            retRepos.IDAR = 0;

            if (!String.IsNullOrEmpty(aName))
            {
                try
                {
                    if (dsDataSet != null && dsDataSet.Tables.Count > 3)
                    {
                        DataRow[] rele = dsDataSet.Tables["tblRepos"].Select(sRow, sFind);
                        if (rele != null && rele.Length > 0)
                        {
                            DataRow aRow = rele[0];
                            retRepos.IDAR = TextUtils.ObjectToLong(aRow["IDAR"]);
                            retRepos.AddrName = TextUtils.ObjectToString(aRow["AddrName"]);
                            retRepos.Address1 = TextUtils.ObjectToString(aRow["Address1"]);
                            retRepos.Address2 = TextUtils.ObjectToString(aRow["Address2"]);
                            retRepos.City = TextUtils.ObjectToString(aRow["City"]);
                            retRepos.State = TextUtils.ObjectToString(aRow["State"]);
                            retRepos.ZipCode = TextUtils.ObjectToString(aRow["ZipCode"]);
                            retRepos.Country = TextUtils.ObjectToString(aRow["Country"]);
                            retRepos.Phone1 = TextUtils.ObjectToString(aRow["Phone1"]);
                            retRepos.Phone2 = TextUtils.ObjectToString(aRow["Phone2"]);
                            retRepos.Email = TextUtils.ObjectToString(aRow["Email"]);
                            retRepos.HomePage = TextUtils.ObjectToString(aRow["HomePage"]);
                            retRepos.AddrNotes = TextUtils.ObjectToString(aRow["AddrNotes"]);

                            aRepos = retRepos;
                            return aRepos;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // TransferMode is Export while mbDocumentExportInProgress is set and Import
                    // otherwise, so the message is filed under the current transfer.
                    Messenger.Default.Send(new ImportExportLogMessage { Priority = ELogPriority.Error, Description = string.Format("Error checking repository ({0}) in external file.", aName), TechInfo = "", exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
                }
            }
            else
            { aRepos = retRepos; }
            // Reached when the name matched nothing, when the table guard failed or after a logged
            // error; the object returned here is the one built on the first line, not retRepos.
            return aRepos;
        }

        /// <summary>
        /// Returns the media attached to one owner by inner-joining tblMediaLinks to tblMedia on
        /// OBJEID and keeping the links whose OWNERID and OWNERTYPE match. Owner types other than
        /// marriage, repository and individual return an empty list without reading the DataSet.
        /// </summary>
        public override IEnumerable<MediaRecModel> GetMediaLinks(long extID, EMediaOwnerType attachType)
        {
            string idType;
            List<MediaRecModel> retList = new List<MediaRecModel>();

            // The owner type is stored in OWNERTYPE as one letter: S for a marriage, R for a
            // repository and U for an individual; ProcessFAM writes the same letters.
            switch (attachType)
            {

                case EMediaOwnerType.cMediaMarriage:
                    idType = @"S";
                    break;
                case EMediaOwnerType.REPOSITORY:
                    idType = @"R";
                    break;
                case EMediaOwnerType.cMediaIndividual:
                    idType = @"U";
                    break;

                default:
                    return retList;
            }
            var links = dsDataSet.Tables["tblMediaLinks"];
            var medias = dsDataSet.Tables["tblMedia"];
            var query = from k in links.AsEnumerable()
                        join m in medias.AsEnumerable()
                        on k.Field<long>("OBJEID") equals m.Field<long>("OBJEID")
                        where (k.Field<long>("OWNERID") == extID) && (k.Field<string>("OWNERTYPE") == idType)
                        select new MediaRecModel
                        {
                            // ExternalID holds the media object's OBJEID, not an id for the link
                            // row; the file name, date and event name are not taken from the
                            // tables and stay empty.
                            ExternalID = k.Field<long>("OBJEID"),
                            Caption = m.Field<string>("CAPTION"),
                            FilePath = m.Field<string>("FILEPATH"),
                            Description = m.Field<string>("DESCRIPTION"),
                            FileName = "",
                            FDate = "",
                            EventName = ""
                        };
            if (query != null)
                retList = query.ToList();
            return retList;
        }

        /// <summary>
        /// Only origdate is used: DateField parses it and its StoredFormat is both written to
        /// formatedDate and returned. sortdate, sizeLimit and bUseColon are left untouched.
        /// </summary>
        public override string GetStoredDate(string origdate, ref int sortdate, ref string formatedDate, int sizeLimit = 999, bool bUseColon = true)
        {
            DateField aField = new DateField(origdate, _configService, _dialogService, true);
            formatedDate = aField.StoredFormat;
            return formatedDate;
        }
        public override string GetDisplayDate(object dateDBField)
        {
            // The field is returned as text with no date parsing or reformatting.
            return TextUtils.ObjectToString(dateDBField);
        }

        /// <summary>
        /// Lists the sources whose IDAR equals repositoryID and picks each display name by
        /// srcTitleMode, falling back to the other column when the preferred one is empty. For
        /// example, in SourceTitle mode a row with an empty title and the label "Census" is listed
        /// as "Census". ReposID is always the argument passed in.
        /// </summary>
        public override List<ExtSourceModel> GetListSourcesFromRepositoryID(long repositoryID, ESourceTitlingMode srcTitleMode)
        {
            string titleStr = string.Empty;
            List<ExtSourceModel> retList = new List<ExtSourceModel>();
            if (dsDataSet != null && dsDataSet.Tables.Count > 0)
            {
                foreach (DataRow aRow in dsDataSet.Tables["tblSource"].Select(String.Format("IDAR = {0}", repositoryID.ToString())))
                {
                    // DBNull is mapped to "" before conversion, so the empty checks below treat a
                    // null column the same as an empty one.
                    string sourceLabel = TextUtils.ObjectToString(Convert.IsDBNull(aRow["SourceLabel"]) ? "" : aRow["SourceLabel"]);
                    string sourceTitle = TextUtils.ObjectToString(Convert.IsDBNull(aRow["SourceTitle"]) ? "" : aRow["SourceTitle"]);

                    if (srcTitleMode == ESourceTitlingMode.SourceTitle)
                    {
                        titleStr = sourceTitle;
                        if (string.IsNullOrEmpty(titleStr))
                            { titleStr = sourceLabel; }
                    }
                    else
                    {
                        titleStr = sourceLabel;
                        if (string.IsNullOrEmpty(titleStr))
                            { titleStr = sourceTitle; }
                    }
                    retList.Add(new ExtSourceModel
                    {
                        SourceID = TextUtils.ObjectToLong(Convert.IsDBNull(aRow["SourceID"]) ? 0 : aRow["SourceID"]),
                        ReposID = repositoryID,
                        SourceName = titleStr,
                    });
                }
            }
            return retList;
        }

        /// <summary>
        /// True only when the DataSet has tables and at least one tblSource row has this SourceID;
        /// an unloaded DataSet counts as not found.
        /// </summary>
        protected bool SourceExists(long sourceID)
        {
            if (dsDataSet != null && dsDataSet.Tables.Count > 0)
            {
                DataRow[] rele = dsDataSet.Tables[@"tblSource"].Select(string.Format("SourceID = {0}", sourceID.ToString()));
                if (rele == null || rele.Length == 0)
                    return false;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Same test as SourceExists but on tblRepos.IDAR, so it returns false whenever no DataSet
        /// is loaded.
        /// </summary>
        protected bool RepositoryExists(long reposID)
        {
            if (dsDataSet != null && dsDataSet.Tables.Count > 0)
            {
                DataRow[] rele = dsDataSet.Tables[@"tblRepos"].Select(string.Format("IDAR = {0}", reposID.ToString()));
                if (rele == null || rele.Length == 0)
                    return false;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Lists every individual linked to a source in tblIndiSourceLinks; LinkID holds the
        /// INDIID, and TargetDetail keeps the detail stored on that link. An individual linked more
        /// than once appears once per link.
        /// </summary>
        public override List<TLinkModel> GetListSubjectIDsFromSourceID(long sourceID)
        {
            var query = from s in dsDataSet.Tables["tblIndiSourceLinks"].AsEnumerable()
                        where s.Field<long>("SOURID") == sourceID
                        select new TLinkModel
                        {
                            LinkID = s.Field<long>("INDIID"),
                            TargetDetail = s.Field<string>("TARGETDETAIL")
                        };
            List<TLinkModel> retList;
            if (query == null)
                retList = new List<TLinkModel>();
            else
                retList = query.ToList();
            return retList;
        }

        /// <summary>
        /// Joins the subject's links to tblSource, so a link whose SOURID has no source row is
        /// dropped. SourceName always comes from the SourceName column, and srcTitleMode is not
        /// used. SourceDetail comes from the link, so one source cited twice gives two entries with
        /// their own details.
        /// </summary>
        public override List<ExtSourceModel> GetListSourceIDsFromSubjectID(long subjectID, ESourceTitlingMode srcTitleMode)
        {
            var links = dsDataSet.Tables["tblIndiSourceLinks"];
            var sources = dsDataSet.Tables["tblSource"];
            var query = from k in links.AsEnumerable()
                        join s in sources.AsEnumerable()
                        on k.Field<long>("SOURID") equals s.Field<long>("SourceID")
                        where k.Field<long>("INDIID") == subjectID
                        select new ExtSourceModel
                        {
                            SourceID = k.Field<long>("SOURID"),
                            SourceName = s.Field<string>("SourceName"),
                            ReposID = s.Field<long>("IDAR"),
                            SourceDetail = k.Field<string>("TARGETDETAIL")
                        };
            List<ExtSourceModel> retList;
            if (query == null)
                retList = new List<ExtSourceModel>();
            else
                retList = query.ToList();
            return retList;
        }

        public override string TestStringLength(string str, int exportFieldType, string label)
        { return string.Empty; }
        /// <summary>
        /// Copies the four marriage summary columns from the subject row into the person; a null
        /// row leaves the person unchanged.
        /// </summary>
        protected override void ProcessMarriagesByID(CPerson person, DataRow subject)
        {
            if (subject != null)
            {
                person.MarriageYear = TextUtils.ObjectToString(subject["MarriageYear"]);
                person.MarriageLoc = TextUtils.ObjectToString(subject["MarriageLoc"]);
                person.MarriageSpouse = TextUtils.ObjectToString(subject["MarriageSpouse"]);
                person.MarriedNames = TextUtils.ObjectToString(subject["MarriedNames"]);
            }
        }
        /// <summary>
        /// Gets the person's export xref from GetINDIXREF and records PersonID to xref in
        /// dictINDIXREF, a dictionary separate from dictINDIxref in GetIDFromXREF. A PersonID
        /// already present keeps its first xref. The person is appended to People on every call,
        /// even if already present, and the return value is always null.
        /// </summary>
        private object IncludePerson(CPerson p)
        {
            long newXref = TextUtils.ObjectToLong(GetINDIXREF(p.LinkedID, p.PersonID, p));
            // Add the indi to the dictionary to we can use records that reference it
            //    with our xrefs back to this file's.
            if (dictINDIXREF.Count == 0 | !dictINDIXREF.ContainsKey(p.PersonID))
                dictINDIXREF.Add(p.PersonID, newXref.ToString());

            People.Add(p);

            return null;
        }

        /// <summary>
        /// Does nothing for this file type.
        /// </summary>
        public override void MergeDatabase() { }



        /// <summary>
        /// Opens the file through a connection string when it exists. When it does not exist but
        /// has a .ged extension (any letter case), an empty cGEDFile is written there, and the
        /// result is whatever WriteGEDCOM returns; no connection is opened on that path. Any other
        /// path shows an error dialog and returns false.
        /// </summary>
        public override bool Open(string filepath)
        {
            bool bRetVal;
            if (File.Exists(filepath))
            {
                FilePath = filepath;
                ExtFileType = EFileInterfaceType.cFileTypeGEDCOM;
                bRetVal = ConnectionOpen(ConnectionString(FilePath));
            }
            else if (!String.IsNullOrEmpty(filepath) && String.Compare(Path.GetExtension(filepath), ".ged", true) == 0)
            {
                // Create a new GEDCOM file, and start over.
                var newFile = new cGEDFile();
                bRetVal = WriteGEDCOM(newFile, filepath);
                // FilePath and ExtFileType are set even when WriteGEDCOM reports failure.
                FilePath = filepath;
                ExtFileType = EFileInterfaceType.cFileTypeGEDCOM;

            }
            else
            {
                _dialogService.ShowErrorMessage(string.Format("{0}\r\nDoes not exist.", filepath), "Data File Error");
                bRetVal = false;
            }

            return bRetVal;
        }

        /// <summary>
        /// Builds "Surname, GivenT" from the first tblPeople row whose LinkedID equals the xref,
        /// for example "Smith, John"; it returns "" when no row matches.
        /// </summary>
        protected virtual string GetPersonName(string xref)
        {
            string s = "";
            DataRow[] r = dsDataSet.Tables["tblPeople"].Select("LinkedID = '" + (xref ?? "").Replace("'", "''") + "'");
            if (r.Length > 0)
            {
                s = r[0]["Surname"].ToString() + ", " + r[0]["GivenT"].ToString();
            }
            return s;
        }

        protected virtual long GetIDFromXREF(string xref, string recType)
        {

            long fenvalixID = -1;

            // See if it is already there to return it, INDI
            if (recType == "I")
            {
                if (dictINDIxref.ContainsKey(xref))
                {
                    fenvalixID = dictINDIxref[xref];
                    return fenvalixID;
                }
            }
            else if (recType == "R")
            {
                if (dictREPOxref.ContainsKey(xref))
                {
                    fenvalixID = dictREPOxref[xref];
                    return fenvalixID;
                }
            }
            else if (recType == "S")
            {
                if (dictSOURxref.ContainsKey(xref))
                {
                    fenvalixID = dictSOURxref[xref];
                    return fenvalixID;
                }
            }
            else if (recType == "O" || recType == "M")
            {
                if (dictOBJExref.ContainsKey(xref))
                {
                    fenvalixID = dictOBJExref[xref];
                    return fenvalixID;
                }
            }
            else if (recType == "F")
            {
                if (dictFAMxref.ContainsKey(xref))
                {
                    fenvalixID = dictFAMxref[xref];
                    return fenvalixID;
                }
            }

            // Just return it if it is blank
            if (!String.IsNullOrEmpty(xref) && !xref.StartsWith("-"))
            {
                switch (recType)
                {
                    case "I":
                        mMaxIndixref++;
                        fenvalixID = mMaxIndixref;
                        break;
                    case "R":
                        mMaxREPOxref++;
                        fenvalixID = mMaxREPOxref;
                        break;
                    case "S":
                        mMaxSOURxref++;
                        fenvalixID = mMaxSOURxref;
                        break;
                    case "O":
                    case "M":
                        mMaxOBJExref++;
                        fenvalixID = mMaxOBJExref;
                        break;
                    case "F":
                        mMaxFAMxref++;
                        fenvalixID = mMaxFAMxref;
                        break;
                }
            }

            // A -1 result is not stored, so a later call with the same xref is worked out again
            // from scratch, and no counter moves.
            if (fenvalixID == -1)
                return -1;



            // Place it in our dictionary
            // INDI
            switch (recType)
            {
                case "I":
                    dictINDIxref.Add(xref, fenvalixID);
                    return fenvalixID;
                case "R":
                    dictREPOxref.Add(xref, fenvalixID);
                    return fenvalixID;
                case "S":
                    dictSOURxref.Add(xref, fenvalixID);
                    return fenvalixID;
                case "O":
                case "M":
                    dictOBJExref.Add(xref, fenvalixID);
                    return fenvalixID;
                case "F":
                    dictFAMxref.Add(xref, fenvalixID);
                    return fenvalixID;
            }

            return fenvalixID;
        }



        /// <summary>
        /// Writes a tblFamilies row for the family, one tblChildren row for each child xref and a
        /// tblMarriages row when both spouses are present. It then links every source and media
        /// structure in the shared collections to this family's people. Spouse ids missing in the
        /// import are stored as "" in the family row, and the family id comes from GetIDFromXREF
        /// with type F.
        /// </summary>
        protected virtual void ProcessFAM(FAM fam)
        {
            DataRow row = dsDataSet.Tables["tblFamilies"].NewRow();

            // A null xref becomes "" so the dictionary lookup gets a key and the blank rule
            // returns -1.
            long famxref = GetIDFromXREF(String.IsNullOrEmpty(fam.XREF) ? "" : fam.XREF, "F");
            long husbxref = GetIDFromXREF(String.IsNullOrEmpty(fam.HUSBXREF) ? "" : fam.HUSBXREF, "I");
            long wifexref = GetIDFromXREF(String.IsNullOrEmpty(fam.WIFEXREF) ? "" : fam.WIFEXREF, "I");
            string husbktemp = husbxref == -1 ? "" : husbxref.ToString();
            string wifektemp = wifexref == -1 ? "" : wifexref.ToString();

            row["IDMR"] = famxref.ToString();
            row["IDIRHusb"] = husbktemp;
            row["HusbOrder"] = 0;
            row["IDIRWife"] = wifektemp;
            row["WifeOrder"] = 0;

            dsDataSet.Tables[@"tblFamilies"].Rows.Add(row);

            if (fam.CHILXREF != null)
            {
                foreach (string s in fam.CHILXREF)
                {
                    row = dsDataSet.Tables["tblChildren"].NewRow();
                    row["IDMR"] = famxref.ToString();
                    // A blank child xref is written as the text "-1", because GetIDFromXREF
                    // returns -1 and the value is not filtered.
                    row["IDIR"] = GetIDFromXREF(s, "I").ToString();
                    dsDataSet.Tables[@"tblChildren"].Rows.Add(row);
                }
            }

            // The marriage row is written only when both spouses resolved; a missing date or place
            // is stored as "".
            if (!String.IsNullOrEmpty(husbktemp) && !String.IsNullOrEmpty(wifektemp))
            {
                row = dsDataSet.Tables["tblMarriages"].NewRow();
                row["HusbXRef"] = husbktemp;
                row["WifeXRef"] = wifektemp;
                row["MarrDate"] = String.IsNullOrEmpty(fam.MARRDATE) ? "" : fam.MARRDATE;
                row["MarrLoc"] = String.IsNullOrEmpty(fam.MARRLOC) ? "" : fam.MARRLOC;
                dsDataSet.Tables["tblMarriages"].Rows.Add(row);
            }
            // ProcessLinks runs after the family and child rows are added and before the source
            // links below.
            ProcessLinks();

            #region Sources
            /*
                For linking to the correct location, individuals are checked first.
                SOURs that occur before indi in the import file would have a
                        a parent name SOUR though.  Have to check a second time
                        for those links.
            */

            foreach (SOUR aSOUR in SourceStructs)
            {
                // Inline family source structure
                // just create it and move on
                if (String.Compare(aSOUR.ParentName, "FAM", true) == 0)
                {
                    if (!String.IsNullOrEmpty(husbktemp))
                        AddLinkToDataset(husbktemp, aSOUR);

                    if (!String.IsNullOrEmpty(wifektemp))
                        AddLinkToDataset(wifektemp, aSOUR);

                    if (fam.CHILXREF != null)
                    {
                        foreach (string s in fam.CHILXREF)
                            AddLinkToDataset(s, aSOUR);
                    }
                }
                else // a stand-alone SOUR, check to see if it links to something in this record
                {
                    // For stand-alone sources the spouses are passed as raw xrefs, and the
                    // individuals gathered in Indivs are linked when their SOURXREF matches the
                    // source's ParentName, compared without regard to case.
                    if (!String.IsNullOrEmpty(fam.HUSBXREF))
                        AddLinkToDataset(fam.HUSBXREF, aSOUR);

                    if (!String.IsNullOrEmpty(fam.WIFEXREF))
                        AddLinkToDataset(fam.WIFEXREF, aSOUR);

                    // check the indivs we found to see if any SOURxrefs match
                    // our SOUR, only indis here can appear in an external file for sour
                    foreach (SharedLink link in Indivs)
                    {
                        if (String.Compare(link.SOURXREF, aSOUR.ParentName, true) == 0)
                        {
                            AddLinkToDataset(link.INDIXREF, aSOUR);
                        }
                    }
                }
            }

            // Embedded sources are linked to the raw husband, wife and child xrefs with no check
            // of ParentName.
            foreach (SOUR aSOUR in EmbdSourceStructs)
            {
                // Inline family source structure
                // just create it and move on

                if (!String.IsNullOrEmpty(fam.HUSBXREF))
                    AddLinkToDataset(fam.HUSBXREF, aSOUR);

                if (!String.IsNullOrEmpty(fam.WIFEXREF))
                    AddLinkToDataset(fam.WIFEXREF, aSOUR);

                if (fam.CHILXREF != null)
                {
                    foreach (string s in fam.CHILXREF)
                        AddLinkToDataset(s, aSOUR);
                }


            }

            #endregion
            #region Media
            foreach (OBJE anOBJE in EmbdObjectStructs)
            {
                long eventLinkID;

                // A leading letter is dropped before parsing, so a ParentID of "F12" and one of
                // "12" both give 12; anything still not numeric is skipped. The link is stored
                // with owner type S, the marriage code read by GetMediaLinks.
                if (Int64.TryParse(Char.IsLetter(anOBJE.ParentID, 0) ? anOBJE.ParentID.Substring(1) : anOBJE.ParentID, out eventLinkID))
                    AddMediaLinkToDataset(eventLinkID, @"S", anOBJE.XREF);

            }

            foreach (OBJE anOBJE in ObjectStructs)
            {
                long husbn;

                // The raw GEDCOM xref is parsed directly, so only purely numeric xrefs produce a
                // link: "25" links to individual 25, while "I25" fails and is skipped. TryParse
                // returns false for null, so a missing spouse adds nothing.
                if (Int64.TryParse(fam.HUSBXREF, out husbn))
                    AddMediaLinkToDataset(husbn, @"U", anOBJE.XREF);

                long wifen;

                if (Int64.TryParse(fam.WIFEXREF, out wifen))
                    AddMediaLinkToDataset(wifen, @"U", anOBJE.XREF);

                if (fam.CHILXREF != null)
                {
                    foreach (string s in fam.CHILXREF)
                    {
                        long childn;

                        if (Int64.TryParse(s, out childn))
                            AddMediaLinkToDataset(childn, @"U", anOBJE.XREF);
                    }

                }

                // check the indivs we found to see if any SOURxrefs match
                foreach (SharedLink link in Indivs)
                {
                    long indiLinkID;
                    // An individual gets the media link only when its SOURXREF matches the
                    // object's ParentName and its INDIXREF is numeric.
                    if (String.Compare(link.SOURXREF, anOBJE.ParentName, true) == 0 && Int64.TryParse(link.INDIXREF, out indiLinkID))
                    {
                        AddMediaLinkToDataset(indiLinkID, @"U", anOBJE.XREF);
                    }
                }
            }
            #endregion

        }

        /// <summary>
        /// Filters the family list in place before export and logs each decision. New families are
        /// kept. Existing families with no events and no entry in dictModifiedFAM are removed.
        /// Other families are kept; spouses not yet in the export dictionary are force-included,
        /// and children missing from the dictionary are dropped. The families that remain then fill
        /// SpouseLinks and ChildLinks.
        /// </summary>
        protected virtual void ProcessFamiliesBeforeExport(ref List<cGedcomFamRecord> Families, ref CSyncExport SyncExport)
        {
            CPerson X;
            int i = 0;

            LogUtil.XLog(string.Format($"---Processing Families Before Export---"), ELogPriority.Information);

            if (Families.Count > 0)
            {
                // The family xref counter is set up on first use, and only when there are families
                // to process.
                if (MaxFamXREF == 0) SetFAMXREF();

                // The index moves on only when a family is kept; after RemoveAt the next family
                // shifts into slot i. For example, with families A, B and C where B is removed, i
                // goes 0, 1, 1 and then 2. The earlier Count check makes sure Families[0] exists
                // on the first pass.
                do
                {
                    if (dictNewFAM.ContainsKey(Families[i].XREF))
                    {
                        LogUtil.XLog(string.Format($"New Family will be exported - {Families[i].XREF}"), ELogPriority.Information);
                        LogUtil.XLog(string.Format($"   Spouse 1 - {Families[i].SpouseTag_1}: {Families[i].SpouseID_1}"), ELogPriority.Information);
                        LogUtil.XLog(string.Format($"   Spouse 2 - {Families[i].SpouseTag_2}: {Families[i].SpouseID_2}"), ELogPriority.Information);

                        i++;
                    }
                    else if (Families[i].Events.Count == 0 && !dictModifiedFAM.ContainsKey(Families[i].XREF))
                    {
                        LogUtil.XLog(string.Format($"Removing family from list - {Families[i].XREF}"), ELogPriority.Information);
                        LogUtil.XLog(string.Format($"   Spouse 1 - {Families[i].SpouseTag_1}: {Families[i].SpouseID_1}"), ELogPriority.Information);
                        LogUtil.XLog(string.Format($"   Spouse 2 - {Families[i].SpouseTag_2}: {Families[i].SpouseID_2}"), ELogPriority.Information);

                        Families.RemoveAt(i);
                    }
                    else
                    {
                        LogUtil.XLog(string.Format($"Existing family with modifications will be exported - {Families[i].XREF}"), ELogPriority.Information);
                        LogUtil.XLog(string.Format($"   Spouse 1 - {Families[i].SpouseTag_1}: {Families[i].SpouseID_1}"), ELogPriority.Information);
                        LogUtil.XLog(string.Format($"   Spouse 2 - {Families[i].SpouseTag_2}: {Families[i].SpouseID_2}"), ELogPriority.Information);

                        //Check to see if the person has been already included in the person list for export
                        long fenvalixID = GetIndiFenvalixIDFromDict(Families[i].SpouseID_1);
                        // A result of 0 from GetIndiFenvalixIDFromDict is treated as the spouse
                        // not being in the export yet, so that person is forced in.
                        if (fenvalixID == 0)
                        {
                            X = ForceIncludePerson(fenvalixID, ref SyncExport);
                            LogUtil.XLog(string.Format($"   Forced inclusion of person (Spouse #1) in GEDCOM FAM: {Families[i].XREF}  FenvalixID: {X.PersonID.ToString()}"), ELogPriority.Information);
                        }

                        fenvalixID = GetIndiFenvalixIDFromDict(Families[i].SpouseID_2);
                        if (fenvalixID == 0)
                        {
                            X = ForceIncludePerson(fenvalixID, ref SyncExport);
                            LogUtil.XLog(string.Format($"   Forced inclusion of person (Spouse #2) in GEDCOM FAM: {Families[i].XREF}  FenvalixID: {X.PersonID.ToString()}"), ELogPriority.Information);
                        }


                        // ToList takes a copy, so removing a child from ChildIDs during the loop
                        // does not break the enumeration.
                        foreach (string ID in Families[i].ChildIDs.ToList())
                        {
                            if (GetIndiFenvalixIDFromDict(ID) == 0)
                            {
                                Families[i].ChildIDs.Remove(ID);
                                LogUtil.XLog(string.Format($"   Removed child from GEDCOM FAM (not in document): {Families[i].XREF}  FenvalixID: {ID}"), ELogPriority.Information);
                            }
                        }
                        i++;
                    }
                } while (i < Families.Count);
                // Runs only after filtering, so removed families and dropped children make no
                // links; an empty spouse id adds no spouse link.
                foreach (cGedcomFamRecord F in Families)
                {
                    if (!String.IsNullOrEmpty(F.SpouseID_1))
                    {
                        SpouseLinks.Add(new familySpouseLink(F.XREF, F.SpouseID_1));
                        LogUtil.XLog(string.Format($"Adding link FAM: {F.XREF}  Spouse 1: {F.SpouseID_1}"), ELogPriority.Information);
                    }
                    if (!String.IsNullOrEmpty(F.SpouseID_2))
                    {
                        SpouseLinks.Add(new familySpouseLink(F.XREF, F.SpouseID_2));
                        LogUtil.XLog(string.Format($"Adding link FAM: {F.XREF}  Spouse 2: {F.SpouseID_2}"), ELogPriority.Information);
                    }
                    foreach (string ID in F.ChildIDs)
                    {
                        ChildLinks.Add(new familyChildLink(F.XREF, ID));
                        LogUtil.XLog(string.Format($"Adding link FAM: {F.XREF}  Child: {ID}"), ELogPriority.Information);
                    }
                }
            }
            else
            {
                LogUtil.XLog(string.Format($"   No family records"), ELogPriority.Information);
            }

            LogUtil.XLog(string.Format($"---Finished Processing Families Before Export---"), ELogPriority.Information); ;

        }
        #endregion methods
    }
}
