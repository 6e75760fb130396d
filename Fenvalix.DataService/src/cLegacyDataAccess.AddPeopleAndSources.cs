/*
 * Writes people, marriages, repositories, sources, source types, surnames and source details into
 * a Legacy Access database over the shared OleDb connection conMain, building each INSERT as
 * concatenated SQL text. After each insert the new row's key is read with LegacyIdentityGet, so
 * that call must follow the insert before any other statement runs on the connection. Several
 * methods pick their column lists from mDBVersion or mDBMajorVersion, so older files get fewer
 * columns. Progress and failures go out as ImportExportLogMessage through the DevExpress
 * Messenger, tagged Word or file export from mbDocumentExportInProgress, and most failures are
 * rethrown. AddMRRec drives the marriage path, calling the source detail, media and link helpers
 * once the family row exists.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using DevExpress.Mvvm;
using DevExpress.XtraPrinting;
using Fenvalix.AccessSupport;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {
        #region Interface methods

        /// <summary>
        /// Adds a secondary marriage record and event for non-head-of-household marriage
        /// </summary>
        /// <param name="idirHusb"></param>
        /// <param name="idirWife"></param>
        /// <param name="docevent"></param>
        /// <param name="id"></param>
        /// <param name="AddAlt"></param>
        /// <returns></returns>
        long AddMRRec(long idirHusb, long idirWife, long idsr, ref DocumentEventModel docevent, ref long id,
                        bool AddAlt = false)
        {
            // Finds or creates the tblMR family row for a husband and wife and returns its key
            // idmr in every branch. With no existing row it inserts one, then attaches the event's
            // media, the husband's source detail and witness links. With an existing row and
            // AddAlt set, it adds an alternate marriage event instead. An existing row with AddAlt
            // false or no docevent comes back untouched. id is cleared here, may be set by
            // GetMarriageEvent, and a new insert replaces it with the tblMR identity.
            id = 0;

            string sqlstr;
            // Only -1 from GetMarriageEvent means no family exists; any other value is taken as an
            // existing tblMR key.
            long idmr = GetMarriageEvent(idirHusb, idirWife, ref id);
            long idime = 0;

            // A new family takes its key from GetNextMDIR, and that key is written into the IDMR
            // column of the insert below.
            if (idmr == -1)
            {
                // no record found; add it
                idmr = GetNextMDIR();

                // These defaults stay in the row when a partner ID is zero or negative and
                // getIRdetails is skipped: blank names, order 0 and birth sort value -99999999.
                string husbsurname = "";
                string wifesurname = "";
                string husbgivenname = "";
                string wifegivenname = "";
                int husborder = 0;
                int wiforder = 0;
                int husbbirthsd = -99999999;
                int wifebirthsd = -99999999;
                var now = DateTime.Now;
                string husbvnr = "?";
                int husbpref = 1;
                int wifepref = 1;
                // A partner gets the PrefMar flag 1 only when the ID is positive and no marriage
                // rows exist yet, counting rows in both the husband and wife roles. The order
                // column receives that count. Example: a man already in two rows as husband and
                // one as wife gets order 3 and flag 0, while someone with no rows gets order 0 and
                // flag 1.
                if (idirHusb <= 0)
                {
                    husbpref = 0;
                }
                else
                {
                    husborder = GetMRCount(idirHusb, "Husb");
                    husborder += GetMRCount(idirHusb, "Wife");
                    if (husborder > 0) husbpref = 0;
                }

                if (idirWife <= 0)
                {
                    wifepref = 0;
                }
                else
                {
                    wiforder = GetMRCount(idirWife, "Wife");
                    wiforder += GetMRCount(idirWife, "Husb");
                    if (wiforder > 0) wifepref = 0;
                }

                // The Added/Updated stamps use the date as a yyyymmdd integer (month 3, day 4 add
                // 304 to year × 10000) and the time as zero-padded HH:mm, so 9:05 becomes "09:05".
                var nNow = now.Year * 10000 + now.Month * 100 + now.Day;
                var tnNow = now.Hour.ToString("D2") + ":" + now.Minute.ToString("D2");

                long idhe = 0;
                long idlr = 0;
                // getIRdetails fills the surname, given name and birth sort value from the
                // person's data. It is called only for positive IDs, so a missing partner keeps
                // the defaults above.
                if (idirHusb > 0)
                {
                    getIRdetails(idirHusb, ref husbsurname, ref husbgivenname, ref husbbirthsd, ref husbvnr,
                                 ref idhe, ref idlr);
                }

                if (idirWife > 0)
                {
                    getIRdetails(idirWife, ref wifesurname, ref wifegivenname, ref wifebirthsd, ref husbvnr,
                                 ref idhe, ref idlr);
                }

                // Each text value goes through TextUtils.QuoteDoubler because the INSERT below
                // wraps it in double-quoted literals.
                husbsurname = TextUtils.QuoteDoubler(TextUtils.ObjectToString(husbsurname));
                husbgivenname = TextUtils.QuoteDoubler(TextUtils.ObjectToString(husbgivenname));
                wifesurname = TextUtils.QuoteDoubler(TextUtils.ObjectToString(wifesurname));
                wifegivenname = TextUtils.QuoteDoubler(TextUtils.ObjectToString(wifegivenname));

                // MarD stays empty unless docevent has an EventDate, and IDLRMar stays 1 unless
                // AddLocation returns a non-zero location key.
                string sDate = "";
                long idlrDB = 1;

                if (husborder > 0) husbpref = 0;

                if (wiforder > 0) wifepref = 0;

                if (docevent != null)
                {
                    // EventDate is only tested for being non-empty; the value stored in MarD is
                    // the EventStoredDate form.
                    if (!string.IsNullOrEmpty(docevent.EventDate))
                    {
                        sDate = TextUtils.QuoteDoubler(TextUtils.ObjectToString(docevent.EventStoredDate));
                        string SortDate = docevent.EventSortDate.ToString();
                    }

                    idlrDB = AddLocation(docevent.EventLocation,0); // empty locations skipped in AddLocation()
                    // A zero from AddLocation falls back to location key 1, the same value used
                    // when there is no docevent at all.
                    if (idlrDB == 0)
                    {
                        idlrDB = 1;
                    }
                }

                const int iMarNameRule = 1;

                // From database version 766 the MarriedNameRule column exists and receives
                // iMarNameRule. Older files get the same insert without that column. Both forms
                // write the same stamp into Added and Updated.
                sqlstr = mDBVersion >= 766 ? "INSERT INTO tblMR(IDMR, IDIRHusb, HusbOrder, HusbSurname, HusbGivenName, HusbBirthSD, HusbPrefMar," +
                           "IDIRWife, WifeOrder, WifeSurname, WifeGivenName, WifeBirthSD, WifePrefMar, MarD, IDLRMar, Added, AddedTime, Updated, UpdatedTime, MarriedNameRule) " +
                           "VALUES(" +
                           idmr.ToString() + "," + idirHusb.ToString() + "," + TextUtils.ObjectToString(husborder) + ",\"" + husbsurname + "\",\"" + husbgivenname +
                           "\"," + husbbirthsd.ToString() + "," + husbpref.ToString() + "," +
                           idirWife.ToString() + "," + wiforder.ToString() + ",\"" + wifesurname + "\",\"" + wifegivenname + "\"," +
                           TextUtils.ObjectToString(wifebirthsd) + "," + wifepref.ToString() + ",\"" + sDate + "\"," + TextUtils.ObjectToString(idlrDB) + "," +
                           TextUtils.ObjectToString(nNow) + ",\"" + tnNow + "\"," + TextUtils.ObjectToString(nNow) + ",\"" + tnNow + "\"," + TextUtils.ObjectToString(iMarNameRule) + " )"
                         : "INSERT INTO tblMR(IDMR, IDIRHusb, HusbOrder, HusbSurname, HusbGivenName, HusbBirthSD, HusbPrefMar," +
                           "IDIRWife, WifeOrder, WifeSurname, WifeGivenName, WifeBirthSD, WifePrefMar, MarD, IDLRMar, Added, AddedTime, Updated, UpdatedTime) " +
                           "VALUES(" +
                           idmr.ToString() + "," + idirHusb.ToString() + "," + TextUtils.ObjectToString(husborder) + ",\"" + husbsurname + "\",\"" + husbgivenname +
                           "\"," + husbbirthsd.ToString() + "," + husbpref.ToString() + "," +
                           idirWife.ToString() + "," + wiforder.ToString() + ",\"" + wifesurname + "\",\"" + wifegivenname + "\"," +
                           TextUtils.ObjectToString(wifebirthsd) + "," + wifepref.ToString() + ",\"" + sDate + "\"," + TextUtils.ObjectToString(idlrDB) + "," +
                           TextUtils.ObjectToString(nNow) + ",\"" + tnNow + "\"," + TextUtils.ObjectToString(nNow) + ",\"" + tnNow + "\" )";

                OleDbCommand odcmdcom = new OleDbCommand(sqlstr, conMain);

                try
                {
                    odcmdcom.ExecuteNonQuery();
                    // The identity is read straight after the insert and becomes id, which the
                    // witness link records below reference.
                    id = LegacyIdentityGet();

                    // remove indiv if it is on the list for deletion
                    // its info should have been arleady obtained above
                    ClearMDirDeleteList(idmr);

                    // Everything after the insert shares one try block. A failure in media, source
                    // detail or link handling lands in the catch below and is reported with the
                    // tblMR SQL, even though the family row was already written.
                    Messenger.Default.Send(new ImportExportLogMessage
                                                        {
                                                            Priority = ELogPriority.Information,
                                                            Description =
                                                                string.Format("New marriage record (family) established ({0}), Husb: {1}  Wife: {2}.", idmr, idirHusb, idirWife),
                                                            TechInfo = "",
                                                            exception = null,
                                                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                                                        });

                    // Without event data only the bare family row is created, because the media
                    // and person loops need docevent.
                    if (docevent == null)
                        return idmr;

                    // The type value 20 is set on docevent before media and links are added, and
                    // the same value is passed when the media are attached to idmr.
                    docevent.EventTypeID = 20;

                    // media before source detail
                    if (docevent.IncMedia)
                    {
                        // Only media marked Include are added. A log line is written only when
                        // AddFileToLegacy reports an addition and a document export is running;
                        // otherwise the addition is silent.
                        foreach (var m in docevent.Media)
                        {
                            if (!m.Include)
                                continue;

                            if (AddFileToLegacy(m.FilePath, idmr, 20, m))
                                if (mbDocumentExportInProgress)
                                {
                                    // The compare is case-sensitive, so only a file name of
                                    // exactly "<URL>" takes the second branch. For files, FilePath
                                    // on the media model itself gains a trailing backslash so the
                                    // logged path joins cleanly: C:\Pics plus a.jpg logs
                                    // C:\Pics\a.jpg.
                                    if (string.Compare(m.FileName, "<URL>", false) != 0)
                                    {
                                        if (!(m.FilePath.EndsWith("\\")))
                                        {
                                            m.FilePath = m.FilePath + "\\";
                                        }
                                        Messenger.Default.Send(new ImportExportLogMessage
                                                                           {
                                                                               Priority = ELogPriority.Information,
                                                                               Description =
                                                                                   string.Format("Marriage media added: {0}",
                                                                                                 (m.FilePath + m.FileName)),
                                                                               TechInfo = "",
                                                                               exception = null,
                                                                               TransferMode = mbDocumentExportInProgress
                                                                                                  ? EDataTransferType
                                                                                                        .WordExport
                                                                                                  : EDataTransferType
                                                                                                        .FileExport
                                                                           });
                                    }
                                    else
                                    {
                                        // URL entries log FilePath alone, without FileName.
                                        Messenger.Default.Send(new ImportExportLogMessage
                                                                           {
                                                                               Priority = ELogPriority.Information,
                                                                               Description =
                                                                                   string.Format("Marriage media added: {0}",
                                                                                                 (m.FilePath)),
                                                                               TechInfo = "",
                                                                               exception = null,
                                                                               TransferMode = mbDocumentExportInProgress
                                                                                                  ? EDataTransferType
                                                                                                        .WordExport
                                                                                                  : EDataTransferType
                                                                                                        .FileExport
                                                                           });
                                    }
                                }
                        }
                    }

                    // Each event person is checked twice. The person mapped to the husband's IDIR
                    // supplies the family's source detail, and any included, non-primary, mapped
                    // person becomes a witness link.
                    foreach (var ep in docevent.EventPersons)
                    {
                        // is this a partner to the marriage, has a source detail and is the husband
                        if (mtransPersIDtoIDIR.ContainsKey(ep.FenvalixPersonID) &&
                            mtransPersIDtoIDIR[ep.FenvalixPersonID] == idirHusb)
                        {
                            // The source detail is tied to idmr with type value 20.
                            // AddSourceDetail writes nothing when idsr is not positive or such a
                            // detail already exists.
                            AddSourceDetail(idsr, idmr, 20, ep);
                        }

                        // 20240809 only 2005/8 format or higher due to link types
                        // 20240809 not a primary (i.e. husb or wife)
                        if (mDBMajorVersion >= 8 && ep.Include && !(ep.Primary) && mtransPersIDtoIDIR.ContainsKey(ep.FenvalixPersonID))
                        {
                            // Witness links take id, the tblMR identity, rather than idmr,
                            // together with the witness's IDIR and IDERTYPE_MARR_WITNESS.
                            long idir = mtransPersIDtoIDIR[ep.FenvalixPersonID];
                            AddEventLinkRecord(docevent, IDERTYPE_MARR_WITNESS, ep, id, idir, IDTYPE_INDIV);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // NeedsRestoration is flagged and the exception is rethrown, so any failure in
                    // this block stops the caller's import.
                    Messenger.Default.Send(new ImportExportLogMessage
                        {
                            Priority = ELogPriority.Error,
                            Description = string.Format("Error adding marriage record.  SQL String: {0}",sqlstr),
                            TechInfo = string.Format("Error adding marriage record.  SQL String: {0}",sqlstr),
                            NeedsRestoration = true,
                            exception = ex,
                            TransferMode = this.mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                        });

                    throw ex;
                }
            }
            else if (docevent != null && AddAlt)
            {
                try
                {
                    // docevent carries the name "Alt. Marriage" into AddAltMarriage. In this
                    // branch the returned key idime, not idmr, owns the media, source detail and
                    // links.
                    docevent.EventTypeName = "Alt. Marriage";
                    idime = AddAltMarriage(idmr, docevent, id);
                    // After the alternate event exists, EventTypeID becomes IDERTYPE_MARR_WITNESS,
                    // and the media below are attached to idime under IDERTYPE_INDIV_EVENTS.
                    docevent.EventTypeID = IDERTYPE_MARR_WITNESS;
                    if (docevent.IncMedia)
                    {
                        foreach (var m in docevent.Media)
                        {
                            if (!m.Include)
                                continue;

                            if (AddFileToLegacy(m.FilePath, idime, IDERTYPE_INDIV_EVENTS, m))
                                if (mbDocumentExportInProgress)
                                {
                                    if (string.Compare(m.FileName, "<URL>", false) != 0)
                                    {
                                        if (!(m.FilePath.EndsWith("\\")))
                                        {
                                            m.FilePath = m.FilePath + "\\";
                                        }
                                        Messenger.Default.Send(new ImportExportLogMessage
                                            {
                                                Priority = ELogPriority.Information,
                                                Description =
                                                    string.Format("Marriage media added: {0}", (m.FilePath + m.FileName)),
                                                TechInfo = "",
                                                exception = null,
                                                    TransferMode =
                                                        this.mbDocumentExportInProgress
                                                                 ? EDataTransferType.WordExport
                                                                 : EDataTransferType.FileExport
                                            });
                                    }
                                    else
                                    {
                                        // In this branch URL entries log FilePath joined with
                                        // FileName, unlike the new-family branch.
                                        Messenger.Default.Send(new ImportExportLogMessage
                                            {
                                                Priority = ELogPriority.Information,
                                                Description =
                                                    string.Format("Marriage media added: {0}", (m.FilePath + m.FileName)),
                                                TechInfo = "",
                                                exception = null,
                                                TransferMode =
                                                    this.mbDocumentExportInProgress
                                                     ? EDataTransferType.WordExport
                                                     : EDataTransferType.FileExport
                                            });
                                    }
                                }
                        }
                    }

                    // These are the same two checks as in the new-family path. The source detail
                    // uses type 31 on idime. Witness links use type 20 on idime and also skip
                    // persons whose mapped IDIR is 0.
                    foreach (var ep in docevent.EventPersons)
                    {
                        // is this a partner to the marriage, has a source detail and is the husband
                        if (mtransPersIDtoIDIR.ContainsKey(ep.FenvalixPersonID) &&
                            mtransPersIDtoIDIR[ep.FenvalixPersonID] == idirHusb)
                        {
                            AddSourceDetail(idsr, idime, 31, ep);
                        }
                        if (mDBMajorVersion >= 8 && ep.Include && !ep.Primary && mtransPersIDtoIDIR.ContainsKey(ep.FenvalixPersonID) && mtransPersIDtoIDIR[ep.FenvalixPersonID] != 0)
                        {
                            long idir = mtransPersIDtoIDIR[ep.FenvalixPersonID];
                            AddEventLinkRecord(docevent, 20, ep, idime, idir, IDTYPE_INDIV);
                        }
                    }
                }
                catch (Exception exception)
                {
                    // Failures here are logged without SQL text, flagged NeedsRestoration and
                    // rethrown.
                    Messenger.Default.Send(new ImportExportLogMessage
                        {
                            Priority = ELogPriority.Error,
                            Description = string.Format("Error adding marriage record.  "),
                            TechInfo = string.Format("Error adding marriage record. "),
                            NeedsRestoration = true,
                            exception = exception,
                            TransferMode = this.mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                        });
                    throw exception;
                }
            }
            // idmr is returned whichever branch ran, so callers get the family key even when only
            // an alternate marriage was added.
            return idmr;
        }

        /// <summary>
        /// For database major version 8 and above, turns an absolute media path into a token path.
        /// It tests folder prefixes, ignoring case, in a fixed order: family file folder, default
        /// media folder, My Documents, My Pictures, Desktop. The first match wins, so a default
        /// media folder inside the family file folder yields the family token. Example: with the
        /// family file in C:\Fam, C:\Fam\pics\a.jpg becomes [Family File Folder]\pics\a.jpg. Empty
        /// names, unmatched paths and older databases come back unchanged.
        /// </summary>
        private string AddMyDocsToken(string sName)
        {
            string retStr;
            if (mDBMajorVersion >= 8)
            {
                //2012 XP support changes were made.
                //This is the easiest way to map token usage.

                if (sName.Length > 0)
                {
                    //add ending backslash if missing
                    mMyDocsFolder = EndingBackSlash(mMyDocsFolder);
                    // A leading [MyDocsLFTPath] token is expanded to the My Documents folder plus
                    // mLFTFolder, so the path can be matched against the real folders below.
                    if (sName.ToLower().StartsWith("[mydocslftpath]"))
                    {
                        sName = sName.Replace("[MyDocsLFTPath]", mMyDocsFolder + mLFTFolder);
                    }

                    string mypath;
                    int len;
                    // The directory of FilePath, with a trailing backslash, is the family file
                    // folder. Substring(len) keeps only the part below it, and the len > 0 test
                    // skips a folder that resolves to an empty string.
                    mypath = base.EndingBackSlash(System.IO.Path.GetDirectoryName(FilePath));
                    len = mypath.Length;
                    if ((len > 0) && (sName.ToLower().StartsWith(mypath.ToLower())))
                    {
                        retStr = ("[Family File Folder]" + "\\" + sName.Substring(len));
                        return retStr;
                    } //Family File Folder

                    // The default media folder setting may itself hold the [MyDocsLFTPath] token,
                    // so it is expanded the same way before the comparison.
                    mypath = EndingBackSlash(mDefaultMediaFolder);
                    if (mypath.ToLower().StartsWith("[mydocslftpath]"))
                    {
                        mypath = mypath.Replace("[MyDocsLFTPath]", mMyDocsFolder + mLFTFolder);
                    }
                    len = mypath.Length;
                    if ((len > 0) && (sName.ToLower().StartsWith(mypath.ToLower())))
                    {
                        retStr = ("[Default Media Folder]" + "\\" + sName.Substring(len));
                        return retStr;
                    } //Default Media Folder

                    // mMyDocsFolder already has its trailing backslash from the start of this
                    // block, so the remainder starts after the separator.
                    len = mMyDocsFolder.Length;
                    if ((len > 0) && (sName.ToLower().StartsWith(mMyDocsFolder.ToLower())))
                    {
                        retStr = ("[My Documents]" + "\\" + sName.Substring(len));
                        return retStr;
                    } //My Docs folder

                    // My Pictures and Desktop are resolved through Environment.GetFolderPath on
                    // every call rather than taken from stored settings.
                    mypath = EndingBackSlash(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures));
                    len = mypath.Length;
                    if ((len > 0) && (sName.ToLower().StartsWith(mypath.ToLower())))
                    {
                        retStr = ("[My Pictures]" + "\\" + sName.Substring(len));
                        return retStr;
                    } //My Pict folder

                    mypath = EndingBackSlash(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory));
                    len = mypath.Length;
                    if ((len > 0) && (sName.ToLower().StartsWith(mypath.ToLower())))
                    {
                        retStr = ("[Desktop]" + "\\" + sName.Substring(len));
                        return retStr;
                    } //Desktop folder
                }

                retStr = sName;
            }
            else
            {
                retStr = sName;
            }

            return retStr;
        }

        /// <summary>
        /// Inserts a person into tblIR, then the surname into tblNR if it is new, the name into
        /// tblNX and, when present, the FamilySearch ID into tblFS. Each failure is logged and
        /// rethrown, stopping the later steps. IDIR is assigned first, so the tblNX and tblFS rows
        /// written below use the same value.
        /// </summary>
        private long AddPersonToLegacy(CPerson Person)
        {
            // A person can be added from Select Person dropdown or when doing media
            //   In the future, adding a search could be added to locate a person on or not 
            //   week of association to a family
            Person.IDIR = GetNextIDIR();
            string sqlstr = TextUtils.ObjectToString(GetLegacyPersonSQLString(Person));
            // FSID is captured here for the optional tblFS row at the end.
            string sr = TextUtils.ObjectToString(Person.FSID);

            // tblIR (Individual Records Table)
            OleDbCommand odcmdcom = new OleDbCommand(sqlstr, conMain);
            try
            {
                odcmdcom.ExecuteNonQuery();
                // UniqueID is the tblIR identity read right after the insert. It is also the value
                // this method returns, not IDIR.
                Person.UniqueID = TextUtils.ObjectToString(LegacyIdentityGet());

                // remove indiv if it is on the list for deletion
                // its info should have been arleady obtained above
                ClearIDirDeleteList(Person.IDIR);

                // get back the auto ID key
                sqlstr = "SELECT * FROM tblIR WHERE tblIR.[ID] = " + Person.UniqueID;
                // Re-reading the row by its ID sets LinkedID from the stored IDIR column. If no
                // row comes back, LinkedID keeps its previous value.
                OleDbDataAdapter myAdapter = new OleDbDataAdapter(sqlstr, conMain);
                DataTable odtIR = new DataTable();
                myAdapter.Fill(odtIR);

                if (odtIR.Rows.Count > 0)
                {
                    DataRow dr = odtIR.Rows[0];
                    Person.LinkedID = dr["IDIR"].ToString();
                }
            }
            catch (Exception ex)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                    {
                        Priority = ELogPriority.Error,
                        Description =
                            string.Format("Error adding person to Legacy.   {0} {1}", Person.Given, Person.Surname),
                        TechInfo = string.Format("SQL String: {0}", sqlstr),
                        exception = ex,
                        TransferMode = this.mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                    });
                // A failed tblIR insert ends the method, so no name or FamilySearch rows are
                // written for that person.
                throw ex;
            }

            // tblNR (Names Reference Table)
            long IDNRDB = 0;

            try
            {
                // AddSurnameNR reuses an existing tblNR key for the surname or inserts a new one.
                // That key links the tblNX row below.
                IDNRDB = AddSurnameNR(Person.Surname);
            }
            catch (Exception ex)
            {
                LogUtil.Log("Failed to add surname to tblNR", ELogPriority.Error);
                LogUtil.LogException(ex);
                throw ex;
            }

            // tblNX (Names Table)
            string srchtag = "";
            // GetSoundex gives the SoundsLike value for the surname. The name row is written with
            // Order 0, an empty UserRef and SrchTag 0.
            string surnamesoundex = MCommon.GetSoundex(Person.Surname, ref srchtag);
            try
            {                
                sqlstr = "INSERT INTO tblNX(IDNR,IDIR,[Order],Prefix,Title,Surname,GivenName,SoundsLike,UserRef,SrchTag) VALUES(" +
                         IDNRDB.ToString() + "," + Person.IDIR.ToString() + ",0,\"" + TextUtils.QuoteDoubler(TextUtils.ObjectToString(Person.Prefix)) + "\",\"" +
                         TextUtils.QuoteDoubler(TextUtils.ObjectToString(Person.Suffix)) + "\",\"" + TextUtils.QuoteDoubler(TextUtils.ObjectToString(Person.Surname)) + "\",\"" +
                         TextUtils.QuoteDoubler(TextUtils.ObjectToString(Person.Given)) +
                         "\", \"" + surnamesoundex + "\",\"\",0)";
                // The command object from the tblIR insert is reused by swapping its CommandText.
                odcmdcom.CommandText = sqlstr;
                odcmdcom.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                    {
                        Priority = ELogPriority.Error,
                        Description =
                            string.Format("Error adding person to Legacy.   {0} {1}", Person.Given, Person.Surname),
                        TechInfo = string.Format("SQL String: {0}", sqlstr),
                        exception = ex,
                        TransferMode = this.mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                    });
                throw ex;
            }

            // tblFS (FamilySearch Table)
            try
            {
                // The tblFS row is written only when the person has a non-empty FSID and the
                // database version is at least 779.
                if (!string.IsNullOrEmpty(sr) && (mDBVersion >= 779))
                {
                    sqlstr = "INSERT INTO tblFS(IDIR,[FSID]) VALUES(" + Person.IDIR + ",\"" + TextUtils.QuoteDoubler(sr) + "\")";
                    odcmdcom.CommandText = sqlstr;
                    odcmdcom.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                LogUtil.Log("Failed to add FSFTID to tblFS", ELogPriority.Error);
                LogUtil.LogException(ex);
                throw ex;
            }

            // ObjectToLong turns the UniqueID string back into the numeric tblIR identity.
            return TextUtils.ObjectToLong(Person.UniqueID);
        }

        /// <summary>
        /// Returns the repository key for Repos. When GetRepositoryByName finds a row with the same
        /// AddrName and IDAR above zero, that row is reused; otherwise a new row is inserted. An
        /// empty name goes straight to AddRepositoryToLegacy, which writes nothing for a blank name
        /// and returns 0. Repos.IDAR is set only on the named path.
        /// </summary>
        private long AddReposToLegacy(CRepository Repos)
        {
            long retID;
            if (string.IsNullOrEmpty(Repos.AddrName))
            {
                retID = AddRepositoryToLegacy(Repos);
            }
            else
            {
                CRepository retrepos = GetRepositoryByName(Repos.AddrName);
                retID = retrepos.IDAR > 0 ? retrepos.IDAR : AddRepositoryToLegacy(Repos);
                Repos.IDAR = retID;
            }

            return retID;
        }

        /// <summary>
        /// Inserts a repository whose AddrName is not blank and returns the new identity, also
        /// stored in IDAR and ExtID. Empty or whitespace-only names return 0 with no insert and
        /// IDAR untouched.
        /// </summary>
        private long AddRepositoryToLegacy(CRepository repos)
        {
            long retID;
            // Only called from AddSourceToLegacy and AddReposToLegacy
            if (!string.IsNullOrWhiteSpace(repos.AddrName))
            {
                // IDAR is zeroed before GetLegacyReposSQLString builds the statement;
                // UpdateRepositoryInLegacy calls the same builder with IDAR above zero.
                repos.IDAR = 0;

                string sqlstr = GetLegacyReposSQLString(repos);
                OleDbCommand odcmdcom = new OleDbCommand(sqlstr, conMain);
                try
                {
                    odcmdcom.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Messenger.Default.Send(new ImportExportLogMessage
                        {
                            Priority = ELogPriority.Error,
                            Description = string.Format("Error adding repository to Legacy.   {0} ", repos.AddrName),
                            TechInfo = string.Format("SQL String: {0}", sqlstr),
                            exception = ex,
                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                        });
                    throw ex;
                }
                // This is reached only after a successful insert, because a failure rethrows
                // above.
                repos.IDAR = LegacyIdentityGet();
                repos.ExtID = repos.IDAR; // will become up-to-date ExtID when returned to caller
                retID = repos.IDAR;
            }
            else
            {
                retID = 0;
            }

            return retID;
        }

        /// <summary>
        /// Rewrites a repository row through the same SQL builder, but only when the trimmed name
        /// is non-empty and IDAR is positive; otherwise it does nothing. Failures are logged and
        /// rethrown.
        /// </summary>
        private void UpdateRepositoryInLegacy(CRepository repos)
        {
            // Only called from dataLegacy
            if (!string.IsNullOrEmpty(repos.AddrName.Trim()) && (repos.IDAR > 0))
            {
                string sqlstr = GetLegacyReposSQLString(repos);
                OleDbCommand odcmdcom = new OleDbCommand(sqlstr, conMain);
                try
                {
                    odcmdcom.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Messenger.Default.Send(new ImportExportLogMessage
                        {
                            Priority = ELogPriority.Error,
                            Description = string.Format("Error updating repository in Legacy.   {0} ", repos.AddrName),
                            TechInfo = string.Format("SQL String: {0}", sqlstr),
                            exception = ex,
                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                        });
                    throw ex;
                }
            }
        }
                
        /// <summary>
        /// Adds one tblSX source detail linking source idsr to record idime under SXType and
        /// returns its identity. It returns 0 without writing when idsr is not positive, when a
        /// detail for this source, record and type already exists, or when IncSrcDetail is off. A
        /// failed insert is logged and returns 0 instead of throwing.
        /// </summary>
        private long AddSourceDetail(long idsr, long idime, byte SXType, EventPersonModel eperson)
        {
            long retID;
            if (idsr <= 0)
            {
            // called from methods other than file import, so idsr could be NULL
                retID = 0;
            }
            else
            {
                // The new detail's Order is GetDetailCount for the record and type, so a record
                // that already has two such details gives the new one Order 2.
                if (GetSrcDetailCount(idsr, idime, SXType) <= 0)
                {
                    // avoid duplicates
                    long SXOrder = GetDetailCount(idime, SXType);
                    string srctypestr = "";
                    // srctypestr only labels log messages: type 10 reads as Alt Name, type 0 as
                    // Unspecified, and other types get no label.
                    if (SXType == 10)
                    {
                        srctypestr = "(Alt Name) ";
                    }
                    else if (SXType == 0)
                    {
                        srctypestr = "(Unspecified) ";
                    }

                    if (!eperson.SrcDetail.IncSrcDetail)
                    {
                        retID = 0;
                    }
                    else
                    {
                        string sqlstr;
                        long retval = 0;
                        // DBNull values become empty strings. The detail passes through
                        // LimitStringLength with 255 before quote doubling.
                        string srcdetail = TextUtils.ObjectToString(
                            Convert.IsDBNull(eperson.SrcDetail.SourceDetail) ? "" : eperson.SrcDetail.SourceDetail);

                        srcdetail = LimitStringLength(srcdetail, 255);
                        srcdetail = TextUtils.QuoteDoubler(srcdetail);

                        string srcdetailnote = "";
                        // The comment is copied only when IncSrcComment is set, and the filing
                        // reference only when IncFilingRef is set (limited to 50). Otherwise both
                        // are inserted as empty strings.
                        if (eperson.SrcDetail.IncSrcComment)
                        {
                            srcdetailnote = TextUtils.ObjectToString(Convert.IsDBNull(eperson.SrcDetail.SourceDetailComment)
                                                                         ? ""
                                                                         : eperson.SrcDetail.SourceDetailComment);
                            srcdetailnote = TextUtils.QuoteDoubler(srcdetailnote);
                        }

                        string filingref = "";
                        if (eperson.IncFilingRef)
                        {
                            filingref = TextUtils.ObjectToString(Convert.IsDBNull(eperson.FilingRef) ? "" : eperson.FilingRef);
                            filingref = LimitStringLength(filingref, 50);
                            filingref = TextUtils.QuoteDoubler(filingref);
                        }

                        // The full citation starts from GetFullCitation, which takes eperson by
                        // ref. The marker " ~%7." is appended when detail text exists, and " ~%8."
                        // when a detail comment exists, whether or not IncSrcComment is set.
                        var citation = new System.Text.StringBuilder(GetFullCitation(idsr, ref eperson));
                        if (!string.IsNullOrEmpty(eperson.SrcDetail.SourceDetailText))
                        {
                            citation.Append(" ~%7.");
                        }
                        if (!string.IsNullOrEmpty(eperson.SrcDetail.SourceDetailComment))
                        {
                            citation.Append(" ~%8.");
                        }
                        
                        string fullCitation = TextUtils.QuoteDoubler(citation.ToString());

                        // FullCitation is written only from database version 871; older files get
                        // the same insert without that column.
                        sqlstr = mDBVersion >= 871 ? "INSERT INTO tblSX(IDSR, IDIME, [Type], SrcDetail, SrcDetNote, FilingRef, [Order], FullCitation) VALUES(" +
                                               idsr.ToString() + "," + idime.ToString() + "," + SXType.ToString() + ",\"" + srcdetail + "\",\"" + srcdetailnote +
                                               "\",\"" + filingref + "\"," + SXOrder.ToString() + ",\"" + fullCitation + "\")"
                                 : "INSERT INTO tblSX(IDSR, IDIME, [Type], SrcDetail, SrcDetNote, FilingRef, [Order]) VALUES(" +
                                               idsr.ToString() + "," + idime.ToString() + "," + SXType.ToString() + ",\"" + srcdetail + "\",\"" + srcdetailnote +
                                               "\",\"" + filingref + "\"," + SXOrder.ToString() + ")";
                        OleDbCommand odcmdcom = new OleDbCommand(sqlstr, conMain);
                        try
                        {
                            odcmdcom.ExecuteNonQuery();
                            retval = LegacyIdentityGet();
                            Messenger.Default.Send(new ImportExportLogMessage
                            {
                                Priority = ELogPriority.Information,
                                Description = string.Format("Added {1}source detail.  IDSX: {0}", retval, srctypestr),
                                TechInfo = "",
                                exception = null,
                                TransferMode = mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                            });
                        }
                        catch (Exception ex)
                        {
                            Messenger.Default.Send(new ImportExportLogMessage
                                {
                                    Priority = ELogPriority.Error,
                                    Description = string.Format("Error adding {0} source detail. ",srctypestr),
                                    TechInfo = string.Format("SQL String: {0}", sqlstr),
                                    exception = ex,
                                    TransferMode = this.mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                                });
                            retval = 0;
                        }

                        // source detail media
                        {
                            // Included source detail media are attached after the insert attempt,
                            // with retval as the owner key and type value 41.
                            if (eperson.SrcDetail.IncSrcMedia)
                            {
                                foreach (var media in eperson.SrcDetail.SourceDetailMedia)
                                {
                                    if (!media.Include)
                                        continue;

                                    if (AddFileToLegacy(media.FilePath, retval, 41, media))
                                    {
                                        Messenger.Default.Send(new ImportExportLogMessage
                                            {
                                                Priority = ELogPriority.Information,
                                                Description =
                                                    string.Format("Added {2}source detail media: {0}\\{1}", media.FilePath, media.FileName,srctypestr),
                                                TechInfo = "",
                                                exception = null,
                                                TransferMode = this.mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                                            });
                                    }
                                    // file already present, no message
                                }
                            }
                        }

                        retID = retval;
                    }
                }
                else
                {
                    retID = 0;
                }
            }

            return retID;
        }

        /// <summary>
        /// Inserts a source built by GetLegacySrcSQLString with false as the second argument and
        /// stores the new identity in Source.ExternalID. On failure the error is logged with the
        /// SQL and rethrown, and ExternalID is left unchanged.
        /// </summary>
        private void AddSourceToLegacy(ref CSource Source)
        {
            string sqlstr = TextUtils.ObjectToString(GetLegacySrcSQLString(Source, false));
            OleDbCommand odcmdcom = new OleDbCommand(sqlstr, conMain);
            {
                try
                {
                    odcmdcom.ExecuteNonQuery();
                    Source.ExternalID = LegacyIdentityGet();
                }
                catch (Exception ex)
                {
                    Messenger.Default.Send(new ImportExportLogMessage
                        {
                            Priority = ELogPriority.Error,
                            Description = string.Format("Error adding source to Legacy.  {0}", Source.SourceLabel),
                            TechInfo = string.Format("SQL String: {0}", sqlstr),
                            exception = ex,
                            TransferMode =
                                mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                        });
                    throw ex;
                }
            }        
        }

        /// <summary>
        /// Inserts a source type name and returns its identity; null or empty input returns 0
        /// without writing. The name is trimmed and capped at 30 characters, so a 35-character type
        /// keeps its first 30. No existing-type lookup happens here, so each non-empty call adds a
        /// row, including a whitespace-only name that trims to an empty string.
        /// </summary>
        private long AddSourceType(string sType)
        {
            long retVal;
            if (!string.IsNullOrEmpty(sType))
            {
                sType = sType.Trim();
                if (sType.Length > 30)
                {
                    sType = sType.Substring(0, 30);
                }
                {
                    string sqlstr = "INSERT INTO tblST(SrcType) VALUES(\"" + TextUtils.QuoteDoubler(sType) + "\" )";
                    OleDbCommand odcmdcom = new OleDbCommand(sqlstr, conMain);
                    try
                    {
                        odcmdcom.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        Messenger.Default.Send(new ImportExportLogMessage
                            {
                                Priority = ELogPriority.Error,
                                Description = string.Format("Error adding Source type: {0}", sType),
                                TechInfo = string.Format("AddSourceType, SQL String: {0}", sqlstr),
                                exception = ex,
                                TransferMode = mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                            });
                        throw ex;
                    }
                    Messenger.Default.Send(new ImportExportLogMessage
                        {
                            Priority = ELogPriority.Information,
                            Description =  string.Format("Source type added: {0}", sType),
                            TechInfo = "",
                            exception = null,
                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                        });
                    retVal = LegacyIdentityGet(); //returns the key of what was inserted last

                }
            }
            else
            {
                retVal = 0;
            }

            return retVal;
        }

        /// <summary>
        /// Returns the tblNR key for a surname. When GetSurnameID returns 0, it inserts a row with
        /// used 1 and Tag1 0; otherwise it reuses the existing key. Insert failures are logged with
        /// the SQL and rethrown.
        /// </summary>
        private long AddSurnameNR(string surname)
        {
            // Used ONLY by AddPersonToLegacy
            // We'll use IDNR here rather than iDir from existing person in Legacy
            long retID;
            long IDNRDB = 0;

            IDNRDB = GetSurnameID(surname);
            string sqlstr = "";
            try
            {
                if (IDNRDB == 0)
                {
                    sqlstr = "INSERT INTO tblNR(Surname,used,Tag1) VALUES(\"" + TextUtils.QuoteDoubler(TextUtils.ObjectToString(surname)) + "\",1,0)";
                    OleDbCommand odcmdcom = new OleDbCommand(sqlstr, conMain);
                    odcmdcom.ExecuteNonQuery();
                    IDNRDB = LegacyIdentityGet();
                }
                retID = IDNRDB;
            }

            catch (Exception ex)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                    {
                        Priority = ELogPriority.Error,
                        Description = string.Format("Error adding surname: {0}",surname),
                        TechInfo = string.Format("Error adding surname.  SQL String: {0}",sqlstr),
                        exception = ex,
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                    });
                throw ex;
            }

            return retID;
        }
        /// <summary>
        /// Loads every tblLR location (IDLR and Location) into a new table named tblLR in
        /// dsDataSet, creating the DataSet on first use. IDLR becomes the primary key, so rows can
        /// be found by location key with Rows.Find.
        /// </summary>
        private void AddTblLRtoDS()
        {
            try
            {
                string sqlstr;
                if (dsDataSet == null)
                {
                    dsDataSet = new DataSet();
                }
                int i = 0;
                sqlstr = "SELECT IDLR, Location FROM tblLR";
                OleDbCommand odcmdcom = conMain.CreateCommand();
                odcmdcom.CommandText = sqlstr;
                OleDbDataAdapter myDataAdapter = new OleDbDataAdapter(odcmdcom);
                dsDataSet.Tables.Add(new DataTable());
                // The table just added is the last in the collection, so its index is Count - 1.
                i = dsDataSet.Tables.Count - 1;
                myDataAdapter.Fill(dsDataSet.Tables[i]);
                dsDataSet.Tables[i].TableName = "tblLR";
                DataColumn[] keys = {dsDataSet.Tables[i].Columns["IDLR"]};
                dsDataSet.Tables[i].PrimaryKey = keys;
            }
            catch(OleDbException ex)
            {
                // Both catch blocks send the same error message and rethrow; this one handles
                // OleDbException apart from other exceptions.
                Messenger.Default.Send(new ImportExportLogMessage
                    {
                        Priority = ELogPriority.Error,
                        Description = "Error reading Legacy location.",
                        TechInfo = "",
                        exception = ex,
                        TransferMode =
                            this.mbDocumentExportInProgress
                                ? EDataTransferType.WordExport
                                : EDataTransferType.FileExport
                    });
                throw ex;
            }
            catch (Exception ex)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                    {
                        Priority = ELogPriority.Error,
                        Description = "Error reading Legacy location.",
                        TechInfo = "",
                        exception = ex,
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.WordExport : EDataTransferType.FileExport
                    });
                throw ex;
            }  
        }
        #endregion
    }
}
