/*
 * Adapts the shared GEDCOM data access layer to an external project file that is replaced as a
 * whole on export. The export entry points set IncGedcom551 and, where needed, load the data set
 * first. Media links are attached to individuals, citations, events and sources as OBJE
 * cross-references from GetOBJEXREF. FillDTMgrDataSet reads the header's list of used
 * cross-references to raise the per-type maxima, and GetIDFromXREF maps cross-reference strings to
 * numeric IDs, allocating new numbers above those maxima. WriteGEDCOM then swaps the rewritten
 * file in and keeps a backup, unless the original changed during the export.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Dynamic;
using Devart.Data.SQLite;
using DevExpress.Mvvm;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public class cFHDataAccess : cGEDCOMDataAccess
    {
        private const string MODULE_NAME = "CFamilyHistorianDataAccess.";

        #region constructor
        public cFHDataAccess(IExtDataService parentService) : base(parentService)
        {
        }
        #endregion constructor

        #region Export Functions

        /// <summary>
        /// Loads the data set on first use, so the header's used-reference list has been read and
        /// the counters raised before any cross-reference is issued. It then sets IncGedcom551 and
        /// marks a document export as in progress; WriteGEDCOM later reads that flag to tag its log
        /// messages as Export rather than eRepository.
        /// </summary>
        public override bool ExportInformationData(CSyncExport SyncExport)
        {
            if (dsDataSet == null)
                FillDTMgrDataSet();

            IncGedcom551 = true;

            mbDocumentExportInProgress = true;
            return base.ExportInformationData(SyncExport);
        }

        /// <summary>
        /// Each media helper gets an OBJE cross-reference for the title, file name and filing
        /// reference from GetOBJEXREF and links it to the record passed in. The four variants in
        /// this class differ only in which record type receives the link.
        /// </summary>
        protected override void ExportPersonMedia(ref cGedcomIndividualRecord pINDI, string pTitle, string pFilename, string pFilingRef)
        {
            string strOBJEXREF = GetOBJEXREF(pTitle, pFilename, pFilingRef).ToString();
            pINDI.AddMultimediaLink(strOBJEXREF);
        }

        protected override void ExportCitationMedia(cGedcomSourceCitation pCitation, string pTitle, string pFilename, string pFilingRef)
        {
            string strOBJEXREF = GetOBJEXREF(pTitle, pFilename, pFilingRef).ToString();
            pCitation.AddMultimediaLink(strOBJEXREF);
        }

        protected override void ExportEventMedia(cGedcomEventDetail pEventDetail, string pTitle, string pFilename, string pFilingRef)
        {
            string strOBJEXREF = GetOBJEXREF(pTitle, pFilename, pFilingRef).ToString();
            pEventDetail.AddMultimediaLink(strOBJEXREF);
        }

        /// <summary>
        /// Sets IncGedcom551 before delegating, as the other export entry points do, so a family
        /// exported on its own also has that flag set.
        /// </summary>
        protected override cGedcomFamRecord ExportFamily(Family family, CSyncExport SyncExport)
        {
            IncGedcom551 = true;
            return base.ExportFamily(family, SyncExport);
        }


        public override long ExportRepository(CSyncExport SyncExport)
        {
            IncGedcom551 = true;
            return base.ExportRepository(SyncExport);
        }

        /// <summary>
        /// Same preparation as ExportInformationData, so a source-only export also starts with the
        /// data set loaded and the counters raised, but without setting the document-export flag.
        /// </summary>
        public override long ExportSource(CSyncExport SyncExport, ref cGedcomSourceRecord SOUR)
        {
            if (dsDataSet == null)
                FillDTMgrDataSet();

            IncGedcom551 = true;

            return base.ExportSource(SyncExport, ref SOUR);
        }

        protected override void ExportSourceMedia(ref cGedcomSourceRecord pSource, string pTitle, string pFilename, string pFilingRef)
        {
            string strOBJEXREF = GetOBJEXREF(pTitle, pFilename, pFilingRef).ToString();
            pSource.AddMultimediaLink(strOBJEXREF);
        }
        #endregion Export Functions

        #region Open / Create 
        /// <summary>
        /// Reports the version held in sSourceVers, which describes the opened file rather than a
        /// database.
        /// </summary>
        public override string GetDBVersion()
        {
            return sSourceVers;
        }

        /// <summary>
        /// Clears the person's temporary unique ID first, then builds the result only from the
        /// person's SubjectUIDList through UIDUtils.
        /// </summary>
        public override string GetINDIUID(CPerson udtPerson)
        {
            udtPerson.TempUniqueID = "";
            return UIDUtils.GetFormattedGUIDs(udtPerson.SubjectUIDList, true);
        }
        /// <summary>
        /// Reuses the linked ID when one is present and otherwise allocates the next individual
        /// cross-reference, so a person who already has a link keeps the same reference across
        /// exports. When a person is given, the chosen value is also stored on it as TempLinkedID;
        /// FenvalixID is only written to the log.
        /// </summary>
        public override object GetINDIXREF(string LinkedID, long FenvalixID, Fenvalix.Common.CPerson Person)
        {
            string retval;

            //*** Avoid Overlapping XREFS ***
            retval = string.IsNullOrEmpty(LinkedID) ? GetNextINDIXREF().ToString() : LinkedID;
            if (Person != null)
                Person.TempLinkedID = retval;

            LogUtil.Log(string.Format("GetINDIXREF: LinkedID: {0}  INFDIXREF: {1}   FenvalixID: {2}  Person: {3}"
                                    , LinkedID, retval, FenvalixID, Person?.Given));

            return retval;
        }

        /// <summary>
        /// Clears any cursor override so the message box can be used, and asks the user to save the
        /// project before it is read. Only after a successful base open does it record the path and
        /// file type, which WriteGEDCOM uses when it replaces the file.
        /// </summary>
        public override bool Open(string afilepath)
        {
            string sFileName = System.IO.Path.GetFileNameWithoutExtension(afilepath);
            System.Windows.Input.Mouse.OverrideCursor = null;
            _dialogService.ShowInfoMessage(string.Format("Please save the Family Historian project, if open. \r\n({0})", sFileName)
                                          , "Document Export");

            bool success = base.Open(afilepath);
            if (success)
            {
                FilePath = afilepath;
                ExtFileType = EFileInterfaceType.FamHistClz;
            }
            return success;
        }
        /// <summary>
        /// After the base load, splits the comma-separated header list of used cross-references and
        /// raises each per-type maximum to the highest number found. Example: "I1, I7, F3, S12"
        /// leaves mMaxIndixref at least 7, mMaxFAMxref at least 3 and mMaxSOURxref at least 12, so
        /// GetIDFromXREF's next new individual number would be 8. Entries whose letter is not I, F,
        /// S, R or O are ignored, as are entries whose remainder does not parse as an int.
        /// </summary>
        public override bool FillDTMgrDataSet()
        {
            bool retval = base.FillDTMgrDataSet();
            if (!string.IsNullOrEmpty(FamHist_HeaderUsed))
            {
                FamHist_UsedList = FamHist_HeaderUsed.Split(',');
                if (FamHist_UsedList != null)
                {
                    //Based on existing xrefs, set all the records up with the appropriate xref for consistent exports
                    foreach (string SubSetIdx in FamHist_UsedList)
                    {
                        string recType = SubSetIdx.Trim().Substring(0, 1); //get first character of xref, which tells us what the record is

                        int key = 0; // This is the number portion of the list from the header
                        if (int.TryParse(SubSetIdx.Trim().Substring(1), out key)) // The number after the "I" or "F", etc.
                        {
                            switch (recType)
                            {
                                case "I":
                                    if (key > mMaxIndixref)
                                        mMaxIndixref = key;
                                    break;
                                case "F":
                                    if (key > mMaxFAMxref)
                                        mMaxFAMxref = key;
                                    break;
                                case "S":
                                    if (key > mMaxSOURxref)
                                        mMaxSOURxref = key;
                                    break;
                                case "R":
                                    if (key > mMaxREPOxref)
                                        mMaxREPOxref = key;
                                    break;
                                case "O":
                                    if (key > mMaxOBJExref)
                                        mMaxOBJExref = key;
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }
            }
            return retval;
        }
        #endregion Open / Create 

        #region Helper Functions
        /// <summary>
        /// Returns the cached ID when this cross-reference string was already seen for the record
        /// type; O and M share the media dictionary. Otherwise it parses the number that follows a
        /// leading letter and raises the type's maximum to it, or allocates the maximum plus one
        /// when no number parses. The new mapping is then cached, so later calls with the same
        /// string get the same ID.
        /// </summary>
        protected override Int64 GetIDFromXREF(String xref, String recType)
        {
            Int64 retval = -1;
            switch (recType)
            {
                case "I":

                    if (dictINDIxref.ContainsKey(xref))
                    {
                        retval = dictINDIxref[xref];
                        return retval;
                    }
                    break;

                case "R":

                    if (dictREPOxref.ContainsKey(xref))
                    {
                        retval = dictREPOxref[xref];
                        return retval;
                    }
                    break;

                case "S":

                    if (dictSOURxref.ContainsKey(xref))
                    {
                        retval = dictSOURxref[xref];
                        return retval;
                    }
                    break;

                case "O":
                case "M":

                    if (dictOBJExref.ContainsKey(xref))
                    {
                        retval = dictOBJExref[xref];
                        return retval;
                    }

                    break;

                case "F":

                    if (dictFAMxref.ContainsKey(xref))
                    {
                        retval = dictFAMxref[xref];
                        return retval;
                    }
                    break;
            }

            //We have not seen this item before (not in dictionary)
            //Lets deal with the xref
            if (!string.IsNullOrEmpty(xref) && !xref.StartsWith("-"))
            {
                //Create a variable to strip off the any text and work with just the xref #
                string xrefKey = xref;

                if (xrefKey.StartsWith("REPO")) //FS only
                {
                    xrefKey.Replace("REPO", "");
                }

                // Drops exactly one leading letter: "I23" becomes "23" and "F5" becomes "5". A
                // lone letter such as "I" is left unchanged and fails the parse below.
                if (char.IsLetter(xref, 0) && (xref.Length > 1))
                {
                    xrefKey = xrefKey.Substring(1);
                }

                if (xrefKey.StartsWith("-"))
                {
                    xrefKey.Remove(0, 1);
                }

                // Example: "I23" parses to 23 and raises mMaxIndixref to 23 if it was lower, so
                // numbers generated later start above it. "@X@" does not begin with a letter,
                // fails to parse, and instead takes mMaxIndixref + 1.
                if (Int64.TryParse(xrefKey, out retval))
                {
                    switch (recType)
                    {
                        case "I":

                            if (retval > mMaxIndixref)
                                mMaxIndixref = retval;
                            break;

                        case "R":

                            if (retval > mMaxREPOxref)
                                mMaxREPOxref = retval;
                            break;

                        case "S":

                            if (retval > mMaxSOURxref)
                                mMaxSOURxref = retval;
                            break;

                        case "O":
                        case "M":

                            if (retval > mMaxOBJExref)
                                mMaxOBJExref = retval;

                            break;

                        case "F":

                            if (retval > mMaxFAMxref)
                                mMaxFAMxref = retval;
                            break;
                    }
                }
                else
                {
                    // Allocation pre-increments the maximum, so a generated ID never equals a
                    // number that was already parsed or read from the header for that type.
                    switch (recType)
                    {
                        case "I":

                            mMaxIndixref += 1;
                            retval = mMaxIndixref;
                            break;

                        case "R":

                            mMaxREPOxref += 1;
                            retval = mMaxREPOxref;
                            break;

                        case "S":

                            mMaxSOURxref += 1;
                            retval = mMaxSOURxref;
                            break;

                        case "O":
                        case "M":

                            mMaxOBJExref += 1;
                            retval = mMaxOBJExref;
                            break;

                        case "F":

                            mMaxFAMxref += 1;
                            retval = mMaxFAMxref;
                            break;
                    }
                }
            }

            // Empty or minus-prefixed cross-references that are not already cached skip the block
            // above and return -1 here without being cached.
            if (retval == -1)
            {
                if (string.IsNullOrEmpty(xref))
                {
                    return -1;
                }
                else
                {
                    return -1;
                }
            }

            // Add is reached only for strings that the lookup at the top did not find in the same
            // type's dictionary, so the key is new for that dictionary.
            switch (recType)
            {
                case "I":

                    dictINDIxref.Add(xref, retval);
                    return retval;

                case "R":

                    dictREPOxref.Add(xref, retval);
                    return retval;

                case "S":

                    dictSOURxref.Add(xref, retval);
                    return retval;

                case "O":
                case "M":

                    dictOBJExref.Add(xref, retval);
                    return retval;

                case "F":

                    dictFAMxref.Add(xref, retval);
                    return retval;
            }
            return retval;
        }

        /// <summary>
        /// Appends the export to a temporary GEDCOM file and compares the project file's timestamp
        /// from before and after. A changed timestamp means the file was saved meanwhile, so the
        /// export is abandoned with a warning and the temporary file is not moved in. Otherwise the
        /// connection is closed, any older backup is deleted, the original is renamed to
        /// "&lt;name&gt;-FenvalixBackup.ged" beside it, and the temporary file takes the original
        /// path. Any exception is logged as an error and the method returns false.
        /// </summary>
        public override bool WriteGEDCOM(cGEDFile GEDFile, string createFilePath = "")
        {
            bool retval = false;
            string loginMsg = "Your Family Historian Project has not been modified by Fenvalix.";

            //FamHist-242 Handle cases where the File is replaced while export is still in progress
            string timeStampOrigin = GetFileTimestamp(FilePath);

            try
            {
                string getGedTempPath;
                DoAppendToGEDCOM(GEDFile, out getGedTempPath);

                //Check existing file for changes
                string timeStampNow = GetFileTimestamp(FilePath);

                //Family Historian is still running (need to back out)
                if (timeStampOrigin != timeStampNow)
                {
                    // The TransferMode in this and the later messages is Export only after
                    // ExportInformationData has set mbDocumentExportInProgress; other paths report
                    // eRepository.
                    Messenger.Default.Send(new ImportExportLogMessage()
                    {
                        Priority = ELogPriority.Warning,
                        Description = "Your original project file was modified by Family Historian, which cancels this export operation.",
                        TechInfo = "",
                        exception = null,
                        fileStatusMsg = loginMsg
                        , TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.eRepository
                    });
                    return retval;
                }
                else // Finish up on good export attempt
                {
                    this.Close();               //Disconnect the other file completely before modifying it
                    string gedBackup = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(FilePath),
                                                                System.IO.Path.GetFileNameWithoutExtension(FilePath) + "-FenvalixBackup.ged");
                    // File.Move does not overwrite an existing destination, so the previous backup
                    // has to be removed before the rename.
                    if (System.IO.File.Exists(gedBackup))
                    {
                        System.IO.File.Delete(gedBackup);
                    }

                    // The original is moved aside before the temporary file takes its name, so if
                    // the second move throws, the original content still exists under the backup
                    // name.
                    System.IO.File.Move(FilePath, gedBackup);

                    string restoreMsg = string.Format("Your original file has been saved as {0}", gedBackup);
                    System.IO.File.Move(getGedTempPath, FilePath);

                    loginMsg = $"{System.IO.Path.GetFileName(FilePath)} has been updated.";
                    Messenger.Default.Send(new ImportExportLogMessage()
                      {
                        Priority = ELogPriority.Warning,
                        Description = loginMsg + Environment.NewLine + restoreMsg,
                        TechInfo = "",
                        exception = null,
                        fileStatusMsg = "",
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.eRepository
                      });

                    retval = true;
                }
            }
            catch (Exception ex)
            {
                Messenger.Default.Send(new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Error,
                    Description = "Error writing gedfile.  Your original project file has not been modified.",
                    TechInfo = "",
                    exception = ex,
                    fileStatusMsg = loginMsg,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.eRepository
                }); 
            }
            return retval;
        }
        #endregion Helper Functions
    }
}
