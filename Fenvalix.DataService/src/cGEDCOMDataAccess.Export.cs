/*
 * Turns genealogy records held by the application into a GEDCOM document, and builds the in-memory
 * tables that an export works from. ExportInformationData drives a run: it raises the in-progress
 * flag, fills the data set when needed, builds the document into GEDFile and flushes it.
 * ExportEvent and ExportFamily turn single events and families into GEDCOM structures, and the two
 * media helpers choose between OBJE references and inline links according to UseObjectReferences.
 * The methods share state: mbDocumentExportInProgress gates logging, dictINDIXREF supplies person
 * xrefs for witnesses, and dictNewFAM and dictModifiedFAM record which families were created or
 * changed.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Windows;
using DevExpress.Mvvm;

using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public partial class cGEDCOMDataAccess : cBaseDataAccess, IExtDataAccess
    {
        /// <summary>
        /// Set up local datatables needed to facilitate export of data.  This is usually called from the
        /// constructor, but is made available in the export class so that Extract Only re-export capability can be
        /// enhanced to be re-entrant.  That is the extract can be re-done.
        /// </summary>
        protected virtual void ConstructDataSet()
        {
            // Only open a connection when a reader exists, so the tables can be rebuilt with or
            // without a source file behind them.
            if (gedcomReader != null)
            {
                ConnectionOpen(gedcomReader.GetCurrentFilename());
            }

            // A fresh DataSet replaces any earlier one, so calling this again discards all rows
            // already extracted; that is what lets an extract be redone from a clean state.
            dsDataSet = new DataSet();

            // Tables are added in a fixed order and are later reached by position, so index 0 is
            // people, 1 sources, 2 repositories, 3 marriages, 4 families, 5 children, 6 source
            // links, 7 media links and 8 media. Inserting a table in the middle would shift every
            // index after it.
            dsDataSet.Tables.Add(new DataTable());
            // tblPeople is the one table here that gets no primary key, so duplicate PersonID
            // values are not rejected by the DataTable.
            dsDataSet.Tables[0].TableName = "tblPeople";
            // Type.GetType("System.Int64") resolves to typeof(long), and "System.String" to
            // typeof(string).
            dsDataSet.Tables[0].Columns.Add("PersonID", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[0].Columns.Add("LinkedID", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[0].Columns.Add("UniqueID", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("Surname", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("GivenT", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("Given", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("Prefix", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("Suffix", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("Nickname", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("Alias", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("MarriedNames", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("BirthYear", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("BirthLoc", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("MarriageYear", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("MarriageLoc", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("MarriageSpouse", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("DeathYear", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("DeathLoc", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("Sex", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("RefNo", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("AFN", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("FSID", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("UID", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("UpdtdDate", System.Type.GetType("System.String"));
            dsDataSet.Tables[0].Columns.Add("Remarks", System.Type.GetType("System.String"));

            dsDataSet.Tables.Add(new DataTable());
            dsDataSet.Tables[1].TableName = "tblSource";
            dsDataSet.Tables[1].Columns.Add("SourceID", System.Type.GetType("System.Int64"));
            // With SourceID as the primary key and no auto-increment, each row must carry its own
            // SourceID; adding a second row with the same value makes the DataTable throw a
            // ConstraintException.
            dsDataSet.Tables[1].Columns[0].AutoIncrement = false; //SourceID does not autoincrement
            dsDataSet.Tables[1].Columns.Add("ExternalID", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[1].Columns.Add("SourceTitle", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("SourceAuthor", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("SourceLabel", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("URL", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("BulkCapture", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("SrcPubl", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("SrcNote", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("FilingRef", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("SrcMPub", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("SrcRollNum", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("SrcCallNum", System.Type.GetType("System.String"));
            // This column name and "Document Type" below contain spaces, so lookups by name must
            // use that exact spelling.
            dsDataSet.Tables[1].Columns.Add("Repository Name", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("TemplateCode", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("Document Type", System.Type.GetType("System.String"));
            dsDataSet.Tables[1].Columns.Add("UseStandard", System.Type.GetType("System.Int32"));
            // IDAR holds the repository key and matches the IDAR primary key of tblRepos, the next
            // table.
            dsDataSet.Tables[1].Columns.Add("IDAR", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[1].Columns.Add("SourceName", System.Type.GetType("System.String"));
            DataColumn[] keys = new DataColumn[1];
            keys[0] = dsDataSet.Tables[1].Columns["SourceID"];
            dsDataSet.Tables[1].PrimaryKey = keys;

            dsDataSet.Tables.Add(new DataTable());
            dsDataSet.Tables[2].TableName = "tblRepos";
            // IDAR is the primary key here as well and is not auto-incremented, so repository ids
            // must be unique when rows are added.
            dsDataSet.Tables[2].Columns.Add("IDAR", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[2].Columns.Add("XREFID", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("AddrName", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("Address1", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("Address2", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("City", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("State", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("ZipCode", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("Country", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("Phone1", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("Phone2", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("Email", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("HomePage", System.Type.GetType("System.String"));
            dsDataSet.Tables[2].Columns.Add("AddrNotes", System.Type.GetType("System.String"));
            DataColumn[] keys2 = new DataColumn[1];
            keys2[0] = dsDataSet.Tables[2].Columns["IDAR"];
            dsDataSet.Tables[2].PrimaryKey = keys2;

            dsDataSet.Tables.Add(new DataTable());
            dsDataSet.Tables[3].TableName = "tblMarriages";
            dsDataSet.Tables[3].Columns.Add("MarrID", System.Type.GetType("System.Int64"));
            // Auto-increment columns keep the DataColumn defaults of seed 0 and step 1, so the
            // first marriage row gets MarrID 0, the next 1, and so on. The same holds for the key
            // columns of the tables that follow.
            dsDataSet.Tables[3].Columns[0].AutoIncrement = true;
            dsDataSet.Tables[3].Columns.Add("HusbXRef", System.Type.GetType("System.String"));
            dsDataSet.Tables[3].Columns.Add("WifeXRef", System.Type.GetType("System.String"));
            dsDataSet.Tables[3].Columns.Add("MarrDate", System.Type.GetType("System.String"));
            dsDataSet.Tables[3].Columns.Add("MarrLoc", System.Type.GetType("System.String"));
            DataColumn[] keys3 = new DataColumn[1];
            keys3[0] = dsDataSet.Tables[3].Columns["MarrID"];
            dsDataSet.Tables[3].PrimaryKey = keys3;

            dsDataSet.Tables.Add(new DataTable());
            dsDataSet.Tables[4].TableName = "tblFamilies";
            dsDataSet.Tables[4].Columns.Add("ID", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[4].Columns[0].AutoIncrement = true;
            // IDMR and the IDIR columns are stored as strings, holding the text form of family and
            // person ids and not Int64 values.
            dsDataSet.Tables[4].Columns.Add("IDMR", System.Type.GetType("System.String"));
            dsDataSet.Tables[4].Columns.Add("IDIRHusb", System.Type.GetType("System.String"));
            dsDataSet.Tables[4].Columns.Add("HusbOrder", System.Type.GetType("System.String"));
            dsDataSet.Tables[4].Columns.Add("HusbSurname", System.Type.GetType("System.String"));
            dsDataSet.Tables[4].Columns.Add("HusbGivenName", System.Type.GetType("System.String"));
            dsDataSet.Tables[4].Columns.Add("IDIRWife", System.Type.GetType("System.String"));
            dsDataSet.Tables[4].Columns.Add("WifeOrder", System.Type.GetType("System.String"));
            dsDataSet.Tables[4].Columns.Add("WifeSurname", System.Type.GetType("System.String"));
            dsDataSet.Tables[4].Columns.Add("WifeGivenName", System.Type.GetType("System.String"));
            DataColumn[] keys4 = new DataColumn[1];
            keys4[0] = dsDataSet.Tables[4].Columns["ID"];
            dsDataSet.Tables[4].PrimaryKey = keys4;

            dsDataSet.Tables.Add(new DataTable());
            dsDataSet.Tables[5].TableName = "tblChildren";
            dsDataSet.Tables[5].Columns.Add("IDCR", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[5].Columns[0].AutoIncrement = true;
            dsDataSet.Tables[5].Columns.Add("IDMR", System.Type.GetType("System.String"));
            dsDataSet.Tables[5].Columns.Add("IDIR", System.Type.GetType("System.String"));
            DataColumn[] keys5 = new DataColumn[1];
            keys5[0] = dsDataSet.Tables[5].Columns["IDCR"];
            dsDataSet.Tables[5].PrimaryKey = keys5;

            dsDataSet.Tables.Add(new DataTable());
            dsDataSet.Tables[6].TableName = "tblIndiSourceLinks";
            dsDataSet.Tables[6].Columns.Add("IDLINK", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[6].Columns[0].AutoIncrement = true;
            // INDIID and SOURID tie a person to a source, both as Int64, and TARGETDETAIL holds
            // the detail text of that link.
            dsDataSet.Tables[6].Columns.Add("INDIID", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[6].Columns.Add("SOURID", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[6].Columns.Add("OWNERNAME", System.Type.GetType("System.String"));
            dsDataSet.Tables[6].Columns.Add("TARGETDETAIL", System.Type.GetType("System.String"));
            DataColumn[] keys6 = new DataColumn[1];
            keys6[0] = dsDataSet.Tables[6].Columns["IDLINK"];
            dsDataSet.Tables[6].PrimaryKey = keys6;

            dsDataSet.Tables.Add(new DataTable());
            dsDataSet.Tables[7].TableName = "tblMediaLinks";
            dsDataSet.Tables[7].Columns.Add("IDMEDIALINK", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[7].Columns[0].AutoIncrement = true;
            // OWNERID and OWNERTYPE together name the record that owns the media, and OBJEID
            // points at the OBJEID column of tblMedia.
            dsDataSet.Tables[7].Columns.Add("OWNERID", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[7].Columns.Add("OWNERTYPE", System.Type.GetType("System.String"));
            dsDataSet.Tables[7].Columns.Add("OBJEID", System.Type.GetType("System.Int64"));
            DataColumn[] keys7 = new DataColumn[1];
            keys7[0] = dsDataSet.Tables[7].Columns["IDMEDIALINK"];
            dsDataSet.Tables[7].PrimaryKey = keys7;

            dsDataSet.Tables.Add(new DataTable());
            dsDataSet.Tables[8].TableName = "tblMedia";
            dsDataSet.Tables[8].Columns.Add("IDMEDIA", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[8].Columns[0].AutoIncrement = true;
            dsDataSet.Tables[8].Columns.Add("OBJEID", System.Type.GetType("System.Int64"));
            dsDataSet.Tables[8].Columns.Add("CAPTION", System.Type.GetType("System.String"));
            dsDataSet.Tables[8].Columns.Add("FILEPATH", System.Type.GetType("System.String"));
            dsDataSet.Tables[8].Columns.Add("DESCRIPTION", System.Type.GetType("System.String"));
            dsDataSet.Tables[8].Columns.Add("REFERENCE", System.Type.GetType("System.String"));
            dsDataSet.Tables[8].Columns.Add("FDATE", System.Type.GetType("System.String"));
            DataColumn[] keys8 = new DataColumn[1];
            keys8[0] = dsDataSet.Tables[8].Columns["IDMEDIA"];
            dsDataSet.Tables[8].PrimaryKey = keys8;
        }

        /// <summary>
        /// this converts the source date and prepares it for inclusion in a gedcom document
        /// </summary>
        public string ConvertDate(string sDate)
        {
            string sReturn;
            // When ShowMonthAllCaps is off, the text is lowercased and trimmed and then the first
            // letter of each run of letters is capitalised. For example " 12 JAN 1900" becomes "12
            // Jan 1900", and "ABT 1900" becomes "Abt 1900".
            if (!_configService.GetOptions().ShowMonthAllCaps)
            {
                StringBuilder s = new StringBuilder();
                sDate = sDate.ToLower().Trim();
                // The flag is true while inside a run of letters. Any non-letter clears it, so the
                // next letter starts a new capitalised word: "1jan" becomes "1Jan".
                bool bCapNextChar = false;
                foreach (char ch in sDate)
                {
                    char chOut = ch;
                    if (char.IsLetter(chOut))
                    {
                        //assume we have alphanum str - most numeric, but for now have to ck all
                        if (!bCapNextChar)
                        {
                            chOut = char.ToUpper(chOut);
                            bCapNextChar = true;
                        }
                    }
                    else
                    {
                        bCapNextChar = false;
                    }
                    s.Append(chOut);
                }
                sReturn = s.ToString();
            }
            else
            {
                // In all-caps mode the text is only uppercased; unlike the other branch it is not
                // trimmed.
                sReturn = sDate.ToUpper();
            }

            return sReturn;
        }

        public virtual string DestinationName()
        {
            string sName;
           
            // LEGACY and FENVALIX have no name of their own here and report "Unknown".
            if (this.ExtFileType == EFileInterfaceType.GEDCOM)
            {
                sName = "GEDCOM";
            }
            else if (this.ExtFileType == EFileInterfaceType.FTM)
            {
                sName = "FTM";
            }
            else if (this.ExtFileType == EFileInterfaceType.TMG)
            {
                sName = "TMG";
            }
            else
            {
                sName = "Unknown";
            }
            return sName;
        }

        protected virtual void ExportCitationMedia(cGedcomSourceCitation pCitation, string pTitle, string pFilename, string pFilingRef)
        {
            // With object references on, the citation gets only the xref of a shared OBJE record
            // from GetOBJEXREF. Otherwise the title, the path returned by the media service's
            // ProcessMediaExport and the filing reference are written inline with an empty xref.
            if (UseObjectReferences)
            {
                string sObjectID = GetOBJEXREF(pTitle, pFilename, pFilingRef).ToString();
                pCitation.AddMultimediaLink(sObjectID);
            }
            else
            {
                pCitation.AddMultimediaLink("", pTitle, _parentService.GetCurrentFenvalixDataService().MediaService().ProcessMediaExport(pFilename), pFilingRef);
            }
            return;
        }

        public override bool ExportInformationData(CSyncExport SyncExport)
        {
            // This flag makes the export methods write their progress lines to the log and picks
            // InfoDoc as the transfer mode in error messages.
            mbDocumentExportInProgress = true;
            // A SyncFileID of -1 means the sync file has not been set up, and the export is
            // refused with a logged error and a false result.
            if (SyncFileID != -1)
            {
                // In export-only mode with a file path but no data set yet, the data set is filled
                // first so that the document build has data to read.
                if (ExportOnlyMode && (!string.IsNullOrEmpty(FilePath)) && (dsDataSet == null))
                {
                    FillDTMgrDataSet();
                }
                // The built document is stored in GEDFile before FlushOutput is called;
                // FlushOutput's result becomes the method's result.
                GEDFile = BuildExportDocument(SyncExport);
                return FlushOutput();
            }
            else
            {
                LogUtil.Log(string.Format("Error exporting document, SyncFile not initialized"),
                    "", ELogPriority.Error);
                return false;
            }
        }

        protected virtual cGedcomIndividualEventStructure ExportEvent(DocumentEventModel pEvent, EventPersonModel eperson, long IDSR, string pPersonalFileID, EventPersonModel eperson2)
        {
            // nRef is always 1 here and is passed as the level or reference number of the new
            // event structure.
            int nRef = 1;
            string szType = "";
            string sDateStored;
            cGedcomIndividualEventStructure gElement = null;

            // A second person marks a couple event such as a marriage. It changes how ages,
            // witnesses, source detail and remarks are handled below.
            bool isEventCouple = (eperson2 != null);

            if (!string.IsNullOrEmpty(pEvent.EventTypeName))
            {
                try
                {
                    if (mbDocumentExportInProgress)
                    {
                        LogUtil.XLog(string.Format("Exporting Event: {0}", pEvent.EventTypeName));
                    }

                    //let's check to see if we can map this to a GEDCOM event type, otherwise we have
                    //to export it to GEDCOM as a custom event type
                    int iEvent = GetEventTypeIndex(pEvent.EventTypeName);
                    // An index of -1 means the name has no GEDCOM mapping, and the raw event type
                    // name is used as the tag instead.
                    if (iEvent != -1)
                    {
                        szType = GEDCOMEventNames[iEvent];
                    }
                    else
                    {
                        szType = pEvent.EventTypeName;
                    }

                    string szDescription = pEvent.EventDesc;

                    sDateStored = GedcomDate(pEvent.EventDate);
                    string sLocation = pEvent.EventLocation;
                    string szAddress = pEvent.EventAddr;
                    string szComments = "";
                    // AdjustDescription may move text between description, location and address,
                    // and it fills szComments, which later opens the event note.
                    AdjustDescription(iEvent, ref szDescription, ref sLocation, ref szAddress, ref szComments);

                    // The category of the mapped event decides the constructor arguments. Any
                    // category other than 1 to 4 leaves gElement null, so the method returns null
                    // from the else branch further down.
                    switch (GEDCOMEventTypes(iEvent))
                    {
                        case 1: // LDS Event data
                        case 3: //Misc data 
                            // With neither a date nor a place, "Y" is passed in the description
                            // slot, following the GEDCOM convention that Y asserts the event took
                            // place without giving details.
                            if (string.IsNullOrEmpty(sDateStored) && string.IsNullOrEmpty(sLocation))
                            {
                                gElement = new cGedcomIndividualEventStructure(nRef, szType, "", "Y", sDateStored, sLocation, szAddress);
                            }
                            else
                            {
                                gElement = new cGedcomIndividualEventStructure(nRef, szType, "", "", sDateStored, sLocation, szAddress);
                            }
                            break;
                        case 2: //Standard Event form.
                            gElement = new cGedcomIndividualEventStructure(nRef, szType, "", szDescription, sDateStored, sLocation, szAddress);
                            break;
                        case 4: // EVEN Events  
                            // Custom events use the generic EVEN tag, with the mapped or raw type
                            // name passed as the event type argument.
                            gElement = new cGedcomIndividualEventStructure(nRef, "EVEN", szType, "", sDateStored, sLocation, szAddress);
                            break;
                    }

                    if (gElement != null)
                    {
                        // Single-person events store one trimmed age. Couple events skip this and
                        // store both ages only when the tag is MARR.
                        if ((!string.IsNullOrEmpty(eperson.Age)) && !isEventCouple)
                        {
                            gElement.EventDetail.EventAge = eperson.Age.Trim();
                        }

                        if ((isEventCouple) && (string.Compare(gElement.EventTag, "MARR", true) == 0))
                        {
                            // Ages are added in person order, first eperson and then eperson2, and
                            // are not trimmed; other couple events get no ages.
                            gElement.EventDetail.EventPersonAges.Add(eperson.Age);
                            gElement.EventDetail.EventPersonAges.Add(eperson2.Age);
                        }

                        if (pEvent.Shareable)
                        {
                            // Witness export applies only to LEGACY and FENVALIX targets.
                            if ((this.ExtFileType == EFileInterfaceType.Legacy) | (this.ExtFileType == EFileInterfaceType.Fenvalix))
                            {
                                long lPersonID;
                                long lPersonID2;

                                lPersonID = eperson.FenvalixPersonID;
                                // When there is no second person, 0 is used as its id, so a
                                // participant with id 0 is also treated as a principal and
                                // skipped.
                                lPersonID2 = (eperson2 != null) ? eperson2.FenvalixPersonID : 0;
                                foreach (EventPersonModel epPerson in pEvent.EventPersons)
                                {
                                    // Witnesses are every participant other than the principals
                                    // who already has an INDI xref in dictINDIXREF. People not yet
                                    // given an xref are silently left out.
                                    if ((epPerson.FenvalixPersonID != lPersonID) & (epPerson.FenvalixPersonID != lPersonID2) && dictINDIXREF.ContainsKey(epPerson.FenvalixPersonID))
                                    {
                                        string sPersonID = dictINDIXREF[epPerson.FenvalixPersonID];
                                        if (mbDocumentExportInProgress)
                                        {
                                            LogUtil.XLog(string.Format("Exporting Witness: ID={0}, Role={1}", sPersonID, epPerson.Role));
                                        }
                                        gElement.EventDetail.AddWitness(sPersonID, epPerson.Role, epPerson.IncRemarks, epPerson.Remarks);
                                    }
                                }
                            }
                        }

                        // Handle SourceCitation details
                        string sFilingRef = "";

                        bool isSrcDetail = false;

                        // An IDSR of 0 or less means the event has no source, and no citation is
                        // added. Otherwise the citation points at the xref "S" followed by the id,
                        // for example S42.
                        if (IDSR > 0)
                        {// handle Source detail if not non-existent

                            int sourceCitationIndex = gElement.EventDetail.AddSourceCitation("S" + TextUtils.ObjectToString(IDSR));

                            if (isEventCouple)
                            {
                                //the couple case
                                if ((eperson.SrcDetail.IncSrcDetail) | (eperson2.SrcDetail.IncSrcDetail))
                                {
                                    isSrcDetail = true;
                                    if ((eperson.IncFilingRef) | (eperson2.IncFilingRef))
                                    {
                                        sFilingRef = pPersonalFileID;
                                    }
                                }
                            }
                            else
                            {
                                // single event case
                                if (eperson.SrcDetail.IncSrcDetail)
                                {
                                    isSrcDetail = true;
                                    if (eperson.IncFilingRef)
                                    {
                                        sFilingRef = pPersonalFileID;
                                    }
                                }
                            }

                            // The citation is read into a local, filled by AddCitationDetail and
                            // stored back at the same index.
                            var citationDetail = gElement.EventDetail.SourceCitation[sourceCitationIndex];

                            if (isSrcDetail)
                            {
                                // The detail always comes from the first person's SrcDetail, even
                                // when only the second person asked for it in a couple event.
                                AddCitationDetail(IDSR, citationDetail, eperson.SrcDetail, sFilingRef);
                            }

                            gElement.EventDetail.SourceCitation[sourceCitationIndex] = citationDetail;
                        }

                        // Get Media for the infodoc event.  Note pEvent.IncMedia has to be true.
                        if (pEvent.IncMedia)
                        {
                            foreach (MediaRecModel pEventMedia in pEvent.Media)
                            {
                                // Media are exported only when both the event's IncMedia and the
                                // item's Include flag are set.
                                if (pEventMedia.Include)
                                {
                                    string sFilePath = pEventMedia.FilePath.Trim();
                                    // The folder and file name are joined with a backslash when
                                    // the folder is non-empty, so "C:\Pics" and "a.jpg" give
                                    // "C:\Pics\a.jpg", while an empty folder gives just "a.jpg".
                                    sFilePath = (sFilePath.Length > 0 ? sFilePath + "\\" : "") + pEventMedia.FileName.Trim();
                                    string sCaption = pEventMedia.Caption.Trim();
                                    ExportEventMedia(gElement.EventDetail, sCaption, sFilePath, pEventMedia.FileRef.Trim());
                                }
                            }
                        }

                        // Let's collect all the Available notation and incorporate it as Valid Notation

                        string szEventNote = "";

                        // The note is assembled in a fixed order, each part joined by CRLF:
                        // comments from AdjustDescription, tooltip, description, cause of death,
                        // then the remarks of the first and second person.
                        if (string.Compare(szComments, "", false) != 0)
                        {
                            szEventNote = szComments;
                        }

                        // The tooltip is added only when there is a non-empty description as well.
                        if (pEvent.ToolTip.Trim().Length > 0 && szDescription.Trim().Length > 0)
                        {
                            szEventNote = (szEventNote.Length > 0 ? szEventNote + "\r\n" : "") + pEvent.ToolTip.Trim();
                        }

                        // Only for events that were not mapped to description field
                        if (GEDCOMEventTypes(iEvent) != 2 && szDescription.Trim().Length > 0)
                        {
                            szEventNote = (szEventNote.Length > 0 ? szEventNote + "\r\n" : "") + szDescription.Trim();
                        }

                        // The iEvent check must come first, because GEDCOMEventNames cannot be
                        // indexed with -1. The cause is added only for a mapped DEAT event whose
                        // primary person has cause inclusion on, and it is also stored in
                        // EventCause.
                        if (iEvent != -1 && eperson.Primary && pEvent.IncCause && string.Compare(GEDCOMEventNames[iEvent], "DEAT", false) == 0 &&
                            (pEvent.EventCause.Trim().Length > 0))
                        {
                            szEventNote = (szEventNote.Length > 0 ? szEventNote + "\r\n" : "") + pEvent.EventCause.Trim();
                            gElement.EventDetail.EventCause = pEvent.EventCause.Trim();
                        }

                        if (eperson.IncRemarks && eperson.Remarks.Trim().Length > 0)
                        {
                            szEventNote = (szEventNote.Length > 0 ? szEventNote + "\r\n" : "") + eperson.Remarks.Trim();
                        }

                        if (isEventCouple && eperson2.IncRemarks && eperson2.Remarks.Trim().Length > 0)
                        {
                            szEventNote = (szEventNote.Length > 0 ? szEventNote + "\r\n" : "") + eperson2.Remarks.Trim();
                        }

                        // An empty note adds nothing; for example, with only remarks "Buried at
                        // sea" the note is that single line.
                        if (szEventNote.Length > 0)
                        {
                            gElement.EventDetail.AddNote(szEventNote.ToString(), "");
                        }
                    }
                    else
                    {
                        return gElement;
                    }
                }
                catch (Exception exc)
                {
                    // A failure is reported through the messenger and not rethrown. Whatever
                    // gElement held at that point, null or partly filled, is still returned.
                    Messenger.Default.Send(new ImportExportLogMessage()
                    {
                        Description = string.Format("Export of {0} event failed.", pEvent.EventTypeName),
                        Priority = ELogPriority.Error,
                        exception = exc,
                        TechInfo = "",
                        NeedsRestoration = false,
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.InfoDoc : EDataTransferType.DataSync
                    });
                }
                return gElement;
            }
            else
            {
                // A blank event name yields null; it is logged only while a document export is in
                // progress.
                if (mbDocumentExportInProgress)
                {
                    Messenger.Default.Send(new ImportExportLogMessage()
                    {
                        Description = "Export of event failed because event name was blank.",
                        Priority = ELogPriority.Error,
                        TechInfo = string.Format("Event Type ID: {0}", pEvent.EventTypeID),
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.InfoDoc : EDataTransferType.DataSync
                    });
                }
                return gElement;
            }
        }

        protected virtual void ExportEventMedia(cGedcomEventDetail pEventDetail, string pTitle, string pFilename, string pFilingRef)
        {
            // Same choice as ExportCitationMedia, but the link is attached to the event detail and
            // not to a citation.
            if (UseObjectReferences)
            {
                string sObjectID = GetOBJEXREF(pTitle, pFilename, pFilingRef).ToString();
                pEventDetail.AddMultimediaLink(sObjectID);
            }
            else
            {
                string filePathName = _parentService.GetCurrentFenvalixDataService().MediaService().ProcessMediaExport(pFilename);

                pEventDetail.AddMultimediaLink("", pTitle, filePathName, pFilingRef);
            }
        }

        protected virtual cGedcomFamRecord ExportFamily(Family family, CSyncExport SyncExport)
        {
            string szIDMR;
            string szMemberXref;
            Fenvalix.Common.FamilyMember Husband = null;
            Fenvalix.Common.FamilyMember Wife = null;
            bool needSelectParent = false;
            string szIDIRHusb = "";
            string szHusbOrder = "HUSB";
            string szIDIRWife = "";
            string szWifeOrder = "WIFE";
            List<string> szIDIRChildren = new List<string>();
            bool isModified = false;
            string sexHusband = "";
            string sexWife = "";

            LogUtil.XLog(string.Format("Exporting Family: MRIN: {0}   {1}", family.MRIN, family.FamilyName));

            // A non-zero MRIN means the family already exists and keeps its own id. It is marked
            // as modified, once, as soon as one member is found who is not an existing family
            // member.
            if (family.MRIN != 0)
            {
                szIDMR = TextUtils.ObjectToString(family.MRIN);
                foreach (Fenvalix.Common.FamilyMember mbr in family)
                {
                    if (!mbr.ExistingFamMember)
                    {
                        isModified = true;
                        dictModifiedFAM.Add(szIDMR, true);
                        if (mbDocumentExportInProgress)
                        {
                            LogUtil.XLog(string.Format("   Modified Family -- F{0}", szIDMR));
                        }
                        break;
                    }
                }
                if (isModified == false && mbDocumentExportInProgress)
                {
                    LogUtil.XLog(string.Format("   Existing Family -- F{0}", szIDMR));
                }
            }
            else
            {
                // MRIN 0 means a new family: it takes the next free FAM xref and is recorded in
                // dictNewFAM.
                szIDMR = TextUtils.ObjectToString(GetNextFAMXREF());
                dictNewFAM.Add(szIDMR, true);
                if (mbDocumentExportInProgress)
                {
                    LogUtil.XLog(string.Format("   Created New Family -- F{0}", szIDMR));
                }
            }

            //Look up the family parents or relations
            foreach (Fenvalix.Common.FamilyMember p in family)
            {
                // The first member with position "Parent" becomes Husband and the next becomes
                // Wife. A third parent would overwrite Wife, since only that slot is set once
                // Husband is taken.
                if (0 == string.Compare(p.FamilyPsn, "Parent", false))
                {
                    if (Husband != null)
                    {
                        Wife = p;
                        sexWife = p.Sex;
                    }
                    else
                    {
                        Husband = p;
                        sexHusband = p.Sex;
                    }

                    // Any parent whose sex is neither M nor F, such as "?", flags the family for a
                    // parent choice.
                    if ((string.Compare(p.Sex, "M", false) != 0) && (string.Compare(p.Sex, "F", false) != 0))
                    {
                        needSelectParent = true;
                    }
                }
            }

            //If the family has two parents of unknown sex, need to find out which is which
            if (needSelectParent)
            {
                // Only "?" triggers a prompt. When both parents are "?", a modal dialog asks the
                // user which one is the father and both sexes are set from the answer.
                if (0 == string.Compare(sexHusband, "?", false) && 0 == string.Compare(sexWife, "?", false))
                {

                    var husbandWifeView = new HusbandWifeView() { Owner = System.Windows.Application.Current.MainWindow };
                    husbandWifeView.ShowModal(SyncExport, family, Husband.FenvalixID, Wife.FenvalixID);

                    if (husbandWifeView.IsFather(Husband.FenvalixID))
                    {
                        sexHusband = "M";
                        sexWife = "F";
                    }
                    else
                    {
                        sexHusband = "F";
                        sexWife = "M";
                    }
                    // The dialog is closed and detached from the main window once the answer has
                    // been read.
                    husbandWifeView.Close();
                    husbandWifeView.Owner = null;
                }
                else if (0 == string.Compare(sexHusband, "?", false) && (Wife != null))
                {
                    var husbandWifeView = new HusbandWifeView() { Owner = System.Windows.Application.Current.MainWindow };
                    husbandWifeView.ShowModal(SyncExport, family, Husband.FenvalixID, Wife.FenvalixID);
                    sexHusband = husbandWifeView.IsFather(Husband.FenvalixID) ? "M" : "F";
                    husbandWifeView.Close();
                    husbandWifeView.Owner = null;
                }
            }

            if (Husband != null)
            {
                szMemberXref = GetFamilyMemberXref(Husband);
                // SetFamilySpouse receives both the husband and wife slots by reference, and the
                // sex to place the member by. The wife order tag is passed by value, so it cannot
                // be changed by this call.
                SetFamilySpouse(sexHusband, szMemberXref, ref szIDIRHusb, ref szHusbOrder, ref szIDIRWife, szWifeOrder);
            }

            if (Wife != null)
            {
                szMemberXref = GetFamilyMemberXref(Wife);
                SetFamilySpouse(sexWife, szMemberXref, ref szIDIRHusb, ref szHusbOrder, ref szIDIRWife, szWifeOrder);
            }

            foreach (Fenvalix.Common.FamilyMember mbr in family)
            {
                // Only members who are neither parents nor existing family members are listed as
                // children, so for an existing family only newly added children are written.
                if (!mbr.ExistingFamMember && 0 != string.Compare(mbr.FamilyPsn, "Parent", false))
                {
                    szIDIRChildren.Add(GetFamilyMemberXref(mbr));
                }
            }

            // A family left with both spouse slots empty is still exported, with a warning in the
            // log.
            if (string.IsNullOrEmpty(szIDIRHusb) && string.IsNullOrEmpty(szIDIRWife) && mbDocumentExportInProgress)
            {
                LogUtil.XLog(string.Format("---Warning--- Exporting family with no parents : {0}", szIDMR));
            }

            //Put the family together in a cGedcomFamRecord
            cGedcomFamRecord fam = new cGedcomFamRecord(szIDMR, szIDIRHusb, "", szIDIRWife, "", szIDIRChildren.Count.ToString());
            fam.SpouseTag_1 = szHusbOrder;
            fam.SpouseTag_2 = szWifeOrder;

            foreach (string child in szIDIRChildren)
            {
                fam.AddChild(child);
            }
            return fam;
        }

        public override long ExportPerson(CPerson udtPerson, bool update = true)
        {
            long lINDIXREF = 0;
            cGedcomIndividualRecord indiRecord;

            // Delegates to the overload with zero ids, no second argument and "0" as the text id.
            // GEDFile must already hold a document, as ExportInformationData sets it, before the
            // record can be added.
            indiRecord = ExportPerson(udtPerson, 0, null, TextUtils.ObjectToString(0));
            GEDFile.AddIndiRecord(indiRecord);
            return lINDIXREF;
        }


        /// <summary>
        /// Format a date value for storage in a GEDCOM.
        /// </summary>
        protected virtual string GedcomDate(string dateText)
        {

            // Null or empty text is returned unchanged. Other text is parsed by DateField with the
            // configuration and dialog services and returned in its stored format.
            if (!string.IsNullOrEmpty(dateText))
            {
                var date = new DateField(dateText, _configService, _dialogService, true);

                return date.StoredFormat;
            }
            else
            { return dateText; }
        }
    }
}
