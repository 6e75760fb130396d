/*
 * Writes the in-memory GEDCOM model (cGEDFile) to disk, either as a fresh file or by merging it
 * into the GEDCOM file that FilePath names. WriteGEDCOM settles on a .ged path, prints the whole
 * model as UTF-8 without a byte order mark and reports the result through Messenger.
 * AppendToGEDCOM calls DoAppendToGEDCOM to build a timestamped merged file, then swaps it into the
 * original's place by way of a backup name. The merge reads the original line by line and keeps
 * records it does not capture exactly as read. INDI and FAM records whose XREF is at or below the
 * matching Max*XREF value are captured and compared with the model; records above those limits are
 * appended as new. SetFamilySpouse fills a family's two spouse slots according to sex.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.AccessSupport;
using System.IO;
using System.ComponentModel;
using DevExpress.Mvvm;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    /*
     * cGEDCOMDataAccess provides a mechanism for importing and exporting
     * GEDCOM (Genealogy Data Communication format) content.
     */

    public partial class cGEDCOMDataAccess : cBaseDataAccess, IExtDataAccess
    {
        #region Other Support
        /// <summary>
        /// Pairs a family ID with the ID of one child in that family; the constructor stores both
        /// strings as given, without checks.
        /// </summary>
        protected class familyChildLink
        {
            public string childID { get; set; }
            public string famID { get; set; }

            public familyChildLink(string pfamID, string pchildID)
            {
                famID = pfamID;
                childID = pchildID;
            }

        }

        /// <summary>
        /// Pairs a family ID with the ID of one spouse in that family; both strings are stored
        /// exactly as passed to the constructor.
        /// </summary>
        protected class familySpouseLink
        {
            public string famID { get; set; }
            public string spouseID { get; set; }

            public familySpouseLink(string pfamID, string pspouseID)
            {
                famID = pfamID;
                spouseID = pspouseID;
            }
        }
        #endregion

        #region Group Definitions
        /// <summary>
        /// Mutable holder for one individual's values, with most fields named after GEDCOM tags
        /// (GIVN, SURN, NICK, SEX and others). SUBJECTID defaults to -1, while every other field
        /// defaults to null or false.
        /// </summary>
        public class INDI
        {
            public string Name;
            public string GIVN;
            public string NPFX;
            public string SURN;
            public string NSFX;
            public string NICK;
            public string ALIA;
            public string SEX;
            public long SUBJECTID = -1;
            public string BIRIDATE;
            public string BIRIPLAC;
            public string DEATDATE;
            public string DEATPLAC;
            public string XREF;
            public bool BIRTFLAG;  // Used to determine whether BIRT tag appears prior to DATE and PLAC tags
            public bool DEATFLAG;
            public string REFN;
            public string AFN;
            public string FSFTID;
            public string UID;
            public string NOTE;
            public bool NFlag;  // Used to determine whether a note should be added to the individual's object
            public string EValue;
            public bool EFlag;  // Used to determine whether an event should be inserted
            public bool AcceptName; // Used to determine if AKA (alternative) name(s) should be saved
        }

        public partial class OBJE
        {
        }
                 
        #endregion

        #region Private Utilities

        /// <summary>
        /// Places pID into one of a family's two spouse slots, passed by reference. "M" prefers
        /// slot 1, "F" prefers slot 2, and any other value prefers slot 1. A slot is taken only if
        /// it is null or empty. When both slots are already filled, the person is dropped. Logging
        /// happens only while mbDocumentExportInProgress is set.
        /// </summary>
        protected virtual void SetFamilySpouse(string pSex, string pID,
                                         ref string SpouseID_1, ref string SpouseTag_1,
                                         ref string SpouseID_2, string SpouseTag_2)
        {
            // Example: with both slots empty, a male "I4" goes into SpouseID_1, and a female "I9"
            // then goes into SpouseID_2. A third person of any sex is logged and ignored.
            switch (pSex)
            {
                case "M":
                    if (string.IsNullOrEmpty(SpouseID_1))
                    {
                        SpouseID_1 = pID;
                        if (mbDocumentExportInProgress)
                            LogUtil.XLog(string.Format("Male assigned to Spouse #1  " +
                                                       "Tag: {0},  Individual ID: {1}",
                                                       SpouseTag_1, pID));
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(SpouseID_2))
                        {
                            SpouseID_2 = pID;
                            if (mbDocumentExportInProgress)
                                LogUtil.XLog(string.Format("Male assigned to Spouse #2   " +
                                                           "Tag: {0},  Individual ID: {1}",
                                                           SpouseTag_2, pID));
                        }
                        else
                        {
                            if (mbDocumentExportInProgress)
                                LogUtil.XLog(string.Format("More than 2 parents defined for " +
                                                           "family.  Individual ID: {0} ignored",
                                                           pID));
                        }
                    }
                    break;
                case "F":
                    if (string.IsNullOrEmpty(SpouseID_2))
                    {
                        SpouseID_2 = pID;
                        if (mbDocumentExportInProgress)
                            LogUtil.XLog(string.Format("Female assigned to Spouse #2  " +
                                                       "Tag: {0},  Individual ID: {1}",
                                                       SpouseTag_2, pID));
                    }
                    else 
                    {
                        if (string.IsNullOrEmpty(SpouseID_1))
                        {
                            SpouseID_1 = pID;
                            if (mbDocumentExportInProgress)
                                LogUtil.XLog(string.Format("Female assigned to Spouse #1  " +
                                                           "Tag: {0},  Individual ID: {1}",
                                                           SpouseTag_1, pID));
                        }
                        else
                        {
                            if (mbDocumentExportInProgress)
                                LogUtil.XLog(string.Format("More than 2 parents defined for " +
                                                           "family.  Individual ID: {0} ignored",
                                                           pID));
                        }
                    }
                    break;
                // This branch takes any value other than exactly "M" or "F", including "m", an
                // empty string or null, and follows the male order: slot 1 first.
                default:
                    if (string.IsNullOrEmpty(SpouseID_1))
                    {
                        SpouseID_1 = pID;
                        if (mbDocumentExportInProgress)
                            LogUtil.XLog(string.Format("Person of unknown gender assigned " +
                                                       "to Spouse #1  " +
                                                       "Tag: {0},  Individual ID: {1}",
                                                       SpouseTag_1, pID));
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(SpouseID_2))
                        {
                            SpouseID_2 = pID;
                            if (mbDocumentExportInProgress)
                                LogUtil.XLog(string.Format("Person of unknown gender assigned " +
                                                           "to Spouse #2  " +
                                                           "Tag: {0},  Individual ID: {1}",
                                                           SpouseTag_2, pID));
                        }
                        else
                        {
                            // Only this branch logs at Error priority; the male and female
                            // branches call XLog without a priority.
                            if (mbDocumentExportInProgress)
                                LogUtil.XLog(string.Format("More than 2 parents defined for " +
                                                           "family.  Individual ID: {0} ignored",
                                                           pID), ELogPriority.Error);
                        }
                    }
                    break;
            }
            // Both slots are trimmed on every call, so a slot that is null and stays unfilled
            // throws here. Callers should pass empty strings for unused slots.
            SpouseID_1 = SpouseID_1.Trim();
            SpouseID_2 = SpouseID_2.Trim();
        }


        /// <summary>
        /// This hook and the three below it are empty in this class, so calling them has no effect
        /// unless a subclass overrides them.
        /// </summary>
        protected virtual void SetFAMXREF()
        {
        }

        protected virtual void SetINDIXREF()
        {
        }

        protected virtual void SetSOURXREF()
        {
        }

        protected virtual void SetREPOXREF()
        {
        }

        #endregion

        #region  Overrides

        /// <summary>
        /// Returns an empty string; this class supplies no default media folder.
        /// </summary>
        public override string GetDefaultMediaFolder()
        {
            return string.Empty;
        }

        #endregion

        /// <summary>
        /// Writes a new GEDCOM file with all data in the Fenvalix database
        /// </summary>
        /// <returns>A flag indicating whether the write was successful.</returns>
        public virtual bool WriteGEDCOM(cGEDFile GEDFile, string createFilePath= "")
        {
            // Writes the whole model to a new file and returns true only when the file was
            // written. On success it may also set FilePath and switch export-only mode into append
            // mode.
            bool returnValue = false;
            string filepath = "";
            // If createFilePath is given, the picker is skipped. Otherwise SelectFilePath runs
            // before the try block, so any exception it throws reaches the caller instead of being
            // logged.
            if (string.IsNullOrEmpty(createFilePath))
                filepath = SelectFilePath();
            else
                filepath = createFilePath;
            try
            {
                // If the first selection gave no path, SelectGEDCOMFilename is asked next. If that
                // is also empty, the cancellation branch below runs.
                if (string.IsNullOrEmpty(filepath))
                    filepath = SelectGEDCOMFilename();
                if (!string.IsNullOrEmpty(filepath))
                {
                    string directoryName = Path.GetDirectoryName(filepath);
                    string fileNameWOExtension = Path.GetFileNameWithoutExtension(filepath);
                    string fileExtension = Path.GetExtension(filepath);
                    // The extension becomes .ged unless it already is .ged, compared
                    // case-insensitively. For example, "tree.txt" becomes "tree.ged", "tree"
                    // becomes "tree.ged", and "tree.GED" is kept.
                    if (string.IsNullOrEmpty(fileExtension) || (string.Compare(fileExtension, ".ged", true) != 0))
                    {
                        fileExtension = ".ged";
                    }
                    // A trailing separator is added before the parts are joined. A bare file name
                    // gives an empty directory, so the path stays relative to the current
                    // directory.
                    if (!string.IsNullOrEmpty(directoryName))
                    {
                        if (!directoryName.EndsWith(Path.DirectorySeparatorChar.ToString()))
                            directoryName += Path.DirectorySeparatorChar.ToString();
                    }
                    filepath = directoryName + fileNameWOExtension + fileExtension;
                    // ExportFileName is set before any I/O, so the catch block can name the file
                    // even if opening it fails.
                    ExportFileName = filepath;
                    string fileName = Path.GetFileName(filepath);
                    // Only the file name, not the full path, goes into the header record. It is
                    // set before print() so the printed header carries it.
                    GEDFile.HeaderRecord.Filename = fileName;

                    System.IO.FileStream newFileStream;
                    // Both branches open the stream the same way; FileMode.Create truncates an
                    // existing file or creates a missing one.
                    if (System.IO.File.Exists(filepath))
                        newFileStream = new FileStream(filepath, System.IO.FileMode.Create,
                                                           System.IO.FileAccess.Write,
                                                           System.IO.FileShare.Write);
                    else
                        newFileStream = new System.IO.FileStream(filepath, System.IO.FileMode.Create,
                                                              System.IO.FileAccess.Write,
                                                              System.IO.FileShare.Write);
                    // UTF8Encoding(false) writes UTF-8 without a byte order mark. print() renders
                    // the whole model into one string, which is written in a single call.
                    System.IO.StreamWriter outStreamWriter = new System.IO.StreamWriter(
                                                                     newFileStream,
                                                                     new UTF8Encoding(false));
                    outStreamWriter.Write(GEDFile.print().ToString());
                    outStreamWriter.Flush();
                    outStreamWriter.Close();
                    newFileStream.Close();
                    // Messages are tagged Manual while a document export is in progress and
                    // ExportOnly otherwise; every message in this file uses the same rule.
                    Messenger.Default.Send(new ImportExportLogMessage()
                                           {
                                               Priority = ELogPriority.Information,
                                               Description = string.Format(
                                                             "{0} has been output.",
                                                             Path.GetFileName(filepath)),
                                               TechInfo = "",
                                               exception = null,
                                               TransferMode = mbDocumentExportInProgress
                                                              ? EDataTransferType.Manual
                                                              : EDataTransferType.ExportOnly
                                           });
                    returnValue = true;
                }
                else
                {
                    // An empty ExportFileName marks that no file was written for this request.
                    ExportFileName = "";
                    Messenger.Default.Send(new ImportExportLogMessage()
                                           {
                                               Priority = ELogPriority.Information,
                                               Description = "No filename for the GEDCOM output " +
                                                             "was provided.   Export cancelled.",
                                               TechInfo = "",
                                               exception = null,
                                               TransferMode = mbDocumentExportInProgress
                                                              ? EDataTransferType.Manual
                                                              : EDataTransferType.ExportOnly
                                           });
                    returnValue = false;
                }
            }
            catch (Exception uncertainException)
            {
                // Failures are reported at Information priority with the exception attached.
                // returnValue stays false, so the FilePath and append-mode updates below are
                // skipped.
                Messenger.Default.Send(new ImportExportLogMessage()
                                       {
                                           Priority = ELogPriority.Information,
                                           Description = String.Format(
                                                         "An error occurred while writing GEDCOM " +
                                                         "output to {0}.",
                                                         Path.GetFileName(ExportFileName)),
                                           TechInfo = "",
                                           exception = uncertainException,
                                           TransferMode = mbDocumentExportInProgress
                                                          ? EDataTransferType.Manual
                                                          : EDataTransferType.ExportOnly
                                       });
            }
            // These updates run only after a successful write, so a cancelled or failed export
            // leaves FilePath and InAppendMode unchanged.
            if (returnValue == true)
            {
                // If there is no currently opened filename returned, then
                // store this file name as the "database" name.
                if (string.IsNullOrEmpty(FilePath))
                {
                    FilePath = filepath;
                }

                // If this is in ExportOnlyMode, then move the Mode into Append Mode,
                // since there is no other functionality for restoring the file
                // into append mode.
                if (ExportOnlyMode)
                {
                    InAppendMode = true;
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Returns the file's last write time in local time, formatted with the current culture's
        /// default date and time pattern.
        /// </summary>
        protected string GetFileTimestamp(string filePath)
        {
            FileInfo info = new FileInfo(filePath);
            return info.LastWriteTime.ToString();
        }

        /// <summary>
        /// Merges the model into the file at FilePath and replaces that file with the merged copy.
        /// Returns true only when every step, including the file swap, completed.
        /// </summary>
        public bool AppendToGEDCOM(cGEDFile GEDFile)
        {
            bool retValue = false;
            // msgOut keeps this default until all file moves succeed, so a failure anywhere sends
            // it as the file status.
            string msgOut = "Your GEDCOM file has not been modified by Fenvalix.";
            try
            {
                string sNewFilename;
                // DoAppendToGEDCOM only reads the original. It writes the merged text to a new
                // timestamped file in the same folder and returns that file's name.
                DoAppendToGEDCOM(GEDFile, out sNewFilename);
                // Close() runs before the original file is moved or replaced.
                Close();
                // Example: for smith.ged in folder trees, the backup is smith-FenvalixBackup.ged
                // in the same folder. A leftover backup with that name is deleted first, because
                // File.Move fails when the destination exists.
                string backupPath = Path.Combine(Path.GetDirectoryName(FilePath),
                                                 Path.GetFileNameWithoutExtension(FilePath)
                                                 + "-FenvalixBackup.ged");
                if (File.Exists(backupPath))
                    File.Delete(backupPath);
                // Swap order: the original is moved to the backup name, the merged file is moved
                // to the original name, and then the backup is deleted. If any move throws, the
                // steps already done stay in place and control goes to the catch block.
                File.Move(FilePath, backupPath);
                File.Move(sNewFilename, FilePath);
                File.Delete(backupPath);
                msgOut = string.Format("{0} has been updated.", Path.GetFileName(FilePath));
                Messenger.Default.Send(new ImportExportLogMessage()
                                       {
                                           Priority = ELogPriority.Information,
                                           Description = msgOut,
                                           TechInfo = "",
                                           exception = null,
                                           fileStatusMsg = "",
                                           TransferMode = mbDocumentExportInProgress
                                                          ? EDataTransferType.Manual
                                                          : EDataTransferType.ExportOnly
                                       });
                retValue = true;
            }
            catch (Exception uncertainException)
            {
                Messenger.Default.Send(new ImportExportLogMessage()
                                       {
                                           Priority = ELogPriority.Error,
                                           Description = "Error writing gedfile.  " +
                                                         "Your original file has not been modified.",
                                           TechInfo = "",
                                           exception = uncertainException,
                                           fileStatusMsg = msgOut,
                                           TransferMode = mbDocumentExportInProgress
                                                          ? EDataTransferType.Manual
                                                          : EDataTransferType.ExportOnly
                                       });
            }
            return retValue;
        }

        /// <summary>
        /// Builds a merged GEDCOM file and returns its name through sFilenameOut. It makes three
        /// passes. The first pass lists which model records should already exist in the file. The
        /// second pass reads the file, copying uncaptured lines and capturing INDI and FAM records.
        /// The third pass writes the copied text, then each individual and family, either unchanged
        /// or merged line by line with the model, and finally the new repositories, sources,
        /// multimedia and the trailer.
        /// </summary>
        protected void DoAppendToGEDCOM(cGEDFile GEDFile, out string sFilenameOut)
        {
            // Parallel lists: for each record kind, the Links list holds IDs and the Tags list
            // holds the exact level-0 header line expected in the file. They stay index-aligned,
            // so a header match at index i gives the ID at index i.
            List<string> listDBIndLinks = new List<string>();
            List<string> listIndTags = new List<string>();
            List<string> listDBFamLinks = new List<string>();
            List<string> listFamTags = new List<string>();
            List<string> listDBRepoLinks = new List<string>();
            List<string> listRepoTags = new List<string>();
            List<string> listDBSourLinks = new List<string>();
            List<string> listSourTags = new List<string>();
            // These dictionaries hold the captured original text of each matched record, keyed by
            // its ID, and are filled while the file is read.
            Dictionary<string, string> dictIndiRecs = new Dictionary<string, string>();
            Dictionary<string, string> dictFamRecs = new Dictionary<string, string>();
            Dictionary<string, string> dictRepoRecs = new Dictionary<string, string>();
            Dictionary<string, string> dictSourRecs = new Dictionary<string, string>();
            sFilenameOut = "";
            string FilenameIn;
            System.IO.FileStream inFileStream;
            System.IO.StreamReader inFileReader;
            System.IO.FileStream outFileStream;
            System.IO.StreamWriter outFileWriter;
            // NonTransferBuilder collects every line that is copied to the output unchanged;
            // NewCompareBuilder collects the record currently being captured.
            System.Text.StringBuilder NonTransferBuilder = new StringBuilder("");
            System.Text.StringBuilder NewCompareBuilder = new StringBuilder("");
            string ReadIn, WriteOut;
            bool isIndiRecord = false;
            bool isFamRecord = false;
            bool isRepoRecord = false;
            bool isSourRecord = false;
            string recordID = "";
            string famID = "";
            string repoID = "";
            string sourID = "";
            int i = 0;
            // This newline is used both to split captured text back into lines and to join name
            // blocks.
            string cr = Environment.NewLine;

            //  Open InFile

            FilenameIn = FilePath;
            // FilePath must name the GEDCOM file to merge into. It is opened read-only for a
            // sequential scan, and other readers may share it.
            inFileStream = new FileStream(FilenameIn, FileMode.Open,
                                              FileAccess.Read, FileShare.Read, 4096,
                                              FileOptions.SequentialScan);
            inFileReader = new System.IO.StreamReader(inFileStream);

            // An individual is expected in the file only if its XREF, with every "I" removed,
            // parses as an integer no greater than MaxIndiXREF. For example, XREF "12" with
            // MaxIndiXREF 40 gives the header "0 @I12@ INDI". XREF "55" is skipped here and later
            // appended as a new record.
            foreach (cGedcomIndividualRecord indiRecord in GEDFile.IndiRecords)
            {
                int i_XREF;
                if (int.TryParse(indiRecord.XREF.Replace("I", string.Empty), out i_XREF))
                {
                    if (i_XREF <= MaxIndiXREF)
                    {
                        listDBIndLinks.Add(indiRecord.XREF);
                        listIndTags.Add("0 @I" + indiRecord.XREF + "@ INDI");
                    }
                }
            }
            // Families get no numeric check and no limit. The stored ID has every "F" removed,
            // while the header is built from the XREF as it stands.
            foreach (cGedcomFamRecord famRecord in GEDFile.FamRecords)
            {
                listDBFamLinks.Add(famRecord.XREF.Replace("F", string.Empty));
                listFamTags.Add("0 @F" + famRecord.XREF + "@ FAM");
            }
            // Repositories and sources follow the same rule as individuals: "R" or "S" is removed,
            // and MaxRepoXREF or MaxSourXREF is the limit.
            foreach (cGedcomRepositoryRecord repoRecord in GEDFile.RepoRecords)
            {
                int i_XREF;
                if (int.TryParse(repoRecord.XREF.Replace("R", string.Empty), out i_XREF))
                {
                    if (i_XREF <= MaxRepoXREF)
                    {
                        listDBRepoLinks.Add(repoRecord.XREF);
                        listRepoTags.Add("0 @R" + repoRecord.XREF + "@ REPO");
                    }
                }
            }
            foreach (cGedcomSourceRecord sourRecord in GEDFile.SourRecords)
            {
                int i_XREF;
                if (int.TryParse(sourRecord.XREF.Replace("S", string.Empty), out i_XREF))
                {
                    if (i_XREF <= MaxSourXREF)
                    {
                        listDBSourLinks.Add(sourRecord.XREF);
                        listSourTags.Add("0 @S" + sourRecord.XREF + "@ SOUR");
                    }
                }
            }
            //  Start step through and copy all records to outfile, replacing
            //       original INDI and FAM records as they appear in the original
            //       file.   This means that if there are FAM records in the
            //       original file, the new INDI records will appear in front of them.


            while (inFileReader.EndOfStream == false)
            {
                // Each non-empty line is routed. A level-0 line closes any record being captured
                // and may start a new one. A deeper line joins the capture only while an INDI or
                // FAM record is open; otherwise it joins the copied text. Empty lines and the "0
                // TRLR" line are dropped.
                ReadIn = inFileReader.ReadLine();
                if (!string.IsNullOrEmpty(ReadIn))
                {
                    //  Retrieve a new record ID and make sure that we will be capturing the
                    //  the subsequent representation of the record.
                    if (ReadIn[0] == '0')
                    {
                        //  Store the newly represented original record in the list of representations
                        if (isIndiRecord)
                        {
                            // A captured record is stored only when the next level-0 line arrives.
                            // The file must therefore end with a level-0 line, normally 0 TRLR, or
                            // the last record is never stored.
                            dictIndiRecs.Add(recordID, NewCompareBuilder.ToString());
                            recordID = "";
                            NewCompareBuilder.Remove(0, NewCompareBuilder.Length);
                            isIndiRecord = false;
                        }
                        else if (isFamRecord)
                        {
                            dictFamRecs.Add(famID, NewCompareBuilder.ToString());
                            famID = "";
                            NewCompareBuilder.Remove(0, NewCompareBuilder.Length);
                            isFamRecord = false;
                        }
                        else if (isRepoRecord)
                        {
                            dictRepoRecs.Add(repoID, NewCompareBuilder.ToString());
                            repoID = "";
                            NewCompareBuilder.Remove(0, NewCompareBuilder.Length);
                            isRepoRecord = false;
                        }
                        else if (isSourRecord)
                        {
                            dictSourRecs.Add(sourID, NewCompareBuilder.ToString());
                            sourID = "";
                            NewCompareBuilder.Remove(0, NewCompareBuilder.Length);
                            isSourRecord = false;
                        }




                        // IndexOf must be greater than 0, so the marker has to follow the pointer,
                        // as in "0 @I5@ INDI". The line must then equal a listed header exactly,
                        // spacing included.
                        if ((ReadIn.IndexOf("@ INDI") > 0) && (listIndTags.Count > 0))
                        {
                            for (i = 0; i <= listIndTags.Count - 1; i++)
                            {
                                // A matched header is removed from both lists, so each record is
                                // captured at most once. A repeated header goes to the copied
                                // text, which also keeps dictIndiRecs.Add from getting a duplicate
                                // key.
                                if (ReadIn == listIndTags[i])
                                {
                                    NewCompareBuilder.AppendLine(ReadIn);
                                    isIndiRecord = true;
                                    recordID = listDBIndLinks[i];
                                    listDBIndLinks.Remove(listDBIndLinks[i]);
                                    listIndTags.Remove(listIndTags[i]);
                                    break;
                                }
                            }
                            // Individuals that are not listed are copied unchanged, header and
                            // body alike.
                            if (!isIndiRecord)
                                NonTransferBuilder.AppendLine(ReadIn);

                        }
                        else if ((ReadIn.IndexOf("@ FAM") > 0) && (listFamTags.Count > 0))
                        {
                            // Family headers are matched and captured the same way as individual
                            // headers.
                            for (i = 0; i <= listFamTags.Count - 1; i++)
                            {
                                if (ReadIn == listFamTags[i])
                                {
                                    NewCompareBuilder.AppendLine(ReadIn);
                                    isFamRecord = true;
                                    famID = listDBFamLinks[i];
                                    listDBFamLinks.Remove(listDBFamLinks[i]);
                                    listFamTags.Remove(listFamTags[i]);
                                    break;
                                }
                            }
                            if (!isFamRecord)
                                NonTransferBuilder.AppendLine(ReadIn);
                        }
                        else if ((ReadIn.IndexOf("@ REPO") > 0) && (listRepoTags.Count > 0))
                        {
                            for (i = 0; i <= listRepoTags.Count - 1; i++)
                            {
                                if (ReadIn == listRepoTags[i])
                                {
                                    // The header of a matched repository goes into both builders.
                                    // Body lines are captured only for INDI and FAM, so the rest
                                    // of an existing repository stays in the copied text and
                                    // dictRepoRecs receives just the header line.
                                    NewCompareBuilder.AppendLine(ReadIn);
                                    NonTransferBuilder.AppendLine(ReadIn);
                                    isRepoRecord = true;
                                    repoID = listDBRepoLinks[i];
                                    listDBRepoLinks.Remove(listDBRepoLinks[i]);
                                    listRepoTags.Remove(listRepoTags[i]);
                                    break;
                                }
                            }
                            if (!isRepoRecord)
                                NonTransferBuilder.AppendLine(ReadIn);
                        }
                        else if ((ReadIn.IndexOf("@ SOUR") > 0) && (listSourTags.Count > 0))
                        {
                            for (i = 0; i <= listSourTags.Count - 1; i++)
                            {
                                if (ReadIn == listSourTags[i])
                                {
                                    // Sources behave like repositories: the header goes into both
                                    // builders and the body is copied unchanged.
                                    NewCompareBuilder.AppendLine(ReadIn);
                                    NonTransferBuilder.AppendLine(ReadIn);
                                    isSourRecord = true;
                                    sourID = listDBSourLinks[i];
                                    listDBSourLinks.Remove(listDBSourLinks[i]);
                                    listSourTags.Remove(listSourTags[i]);
                                    break;
                                }
                            }
                            if (!isSourRecord)
                                NonTransferBuilder.AppendLine(ReadIn);
                        }
                        else if (ReadIn != "0 TRLR")
                            NonTransferBuilder.AppendLine(ReadIn);
                    }
                    else if (isIndiRecord | isFamRecord)
                    {
                        // Body lines of the INDI or FAM record being captured; lines under a
                        // captured REPO or SOUR header fall to the else branch below.
                        NewCompareBuilder.AppendLine(ReadIn);
                    }
                    else
                    {
                        NonTransferBuilder.AppendLine(ReadIn);
                    }

                }

            }
            //  Select a destination filename 
            System.Text.Encoding encoding = inFileReader.CurrentEncoding;
            // The output reuses the reader's detected encoding. That encoding is read only after
            // the whole file is consumed, so any byte order mark at the start has already been
            // examined.
            string directoryName = Path.GetDirectoryName(FilenameIn);
            string fileNameWOExtension = Path.GetFileNameWithoutExtension(FilenameIn);
            string fileExtension = "-Fenvalix";
            DateTime now = DateTime.Now;
            // The output name is the input name plus "-Fenvalix", a "yyyy-MMdd-HHmm" stamp and
            // ".ged", in the input's folder. Two merges within the same minute map to the same
            // name, and FileMode.Create overwrites the earlier file.
            sFilenameOut = Path.Combine(directoryName, fileNameWOExtension + fileExtension + now.ToString("yyyy-MMdd-HHmm") + ".ged");
            // FileMode.Create replaces an existing file with the same name.
            outFileStream = new FileStream(sFilenameOut, FileMode.Create,
                                                  FileAccess.Write, FileShare.Write);
            // Encoding names are matched in upper case. UNICODE writes UTF-16 little-endian and
            // UNICODE (BIG-ENDIAN) writes UTF-16 big-endian, each with a byte order mark. The
            // UTF-8 case and the default case both write UTF-8 with a byte order mark.
            string encodingName = encoding.EncodingName.ToUpper();
            switch (encodingName)
            {
                case "UTF-8":
                    outFileWriter = new System.IO.StreamWriter(outFileStream,
                                                               new UTF8Encoding(true));
                    break;
                case "UNICODE":
                    outFileWriter = new System.IO.StreamWriter(outFileStream,
                                                               new UnicodeEncoding(false, true));
                    break;
                case "UNICODE (BIG-ENDIAN)":
                    outFileWriter = new System.IO.StreamWriter(outFileStream,
                                                               new UnicodeEncoding(true, true));
                    break;


                default:
                    outFileWriter = new System.IO.StreamWriter(outFileStream,
                                                               new UTF8Encoding(true));
                    break;
            }

            //  Open an output data stream      
            //  Copy the previous data, except for the INDI and TRLR line
            outFileWriter.Write(NonTransferBuilder.ToString());
            // Output order after the copied text: individuals, families, new repositories, new
            // sources, new multimedia, then the trailer. The three strings below collect an open
            // NAME, OBJE or event block from the captured text, and the three flags mark which
            // block is open. They are declared once and shared across all individuals.
            string sAddon = string.Empty;
            string sAlternativeName = string.Empty;
            string sAddEvent = string.Empty;
            bool isMoreName = false;
            bool isMoreObje = false;
            bool isMoreEvent = false;

            // Running count of CHIL lines for the family currently being rewritten.
            int iNchil = 0;
            //  Step through data copying INDI info, and replacing changes with new Fenvalix info.
            
            string indiSex = string.Empty;
            // Working lists for one changed individual, reassigned from its record. Removing an
            // entry means the file already holds that item, and whatever remains at the end is
            // written as new.
            List<cGedcomPersonalNameStructure> indiNames = new List<cGedcomPersonalNameStructure>();
            List<cGedcomSpouseToFamilyLink> indiSpouses = new List<cGedcomSpouseToFamilyLink>();
            List<cGedcomChildToFamilyLink> indiParents = new List<cGedcomChildToFamilyLink>();
            List<cGEDObject> indiMultimedia = new List<cGEDObject>();

            // In this pass, new individuals above MaxIndiXREF are printed whole. Existing ones are
            // looked up in dictIndiRecs, which throws if their header was never found in the file.
            foreach (cGedcomIndividualRecord indiRecord in GEDFile.IndiRecords)
            {
                int i_XREF;
                if (int.TryParse(indiRecord.XREF.Replace("I", string.Empty), out i_XREF))
                {
                    if (i_XREF > MaxIndiXREF)
                    {
                        // A new individual has no captured text to merge with, so the full printed
                        // record is written.
                        outFileWriter.Write(indiRecord.Print().ToString());
                    }
                    else
                    {
                        string checkStr = indiRecord.Print().ToString();
                        WriteOut = dictIndiRecs[indiRecord.XREF];
                        // If the model prints exactly the captured text, the record is unchanged
                        // and is written back as read.
                        if (checkStr == WriteOut)
                        {
                            outFileWriter.Write(WriteOut);
                        }
                        else
                        {
                            #region Compare and Create New GEDCOM Record -- Individual
                             indiSex = indiRecord.Sex;
                             indiNames = indiRecord.Names;
                             indiSpouses = indiRecord.Spouses;
                             indiParents = indiRecord.Children;
                             indiMultimedia = indiRecord.Multimedia;


                            string[] transferArray;
                            int UC;

                           
                            // Splitting on each newline character turns "\r\n" into an empty entry
                            // after every line. Empty entries are never written, and they close an
                            // open block only at the last index.
                            transferArray = WriteOut.Split(cr.ToCharArray());
                            UC = transferArray.GetUpperBound(0);
                                for (i = 0; i <= UC; i++)
                                {
                                    if (transferArray[i].StartsWith("\n"))
                                        transferArray[i] = transferArray[i].Substring(1).Trim();

                                // An open NAME block takes in every line whose level digit is
                                // above 1. The first non-empty line at level 0 or 1 closes the
                                // block, and that same line then still goes through the tag checks
                                // below. Only the first character is parsed as the level, so a
                                // line starting with a non-digit throws FormatException.
                                if (isMoreName)
                                {
                                    int testInt;
                                    if (string.IsNullOrEmpty(transferArray[i]))
                                        testInt = 0;
                                    else
                                        testInt = int.Parse(transferArray[i].Substring(0, 1));
                                    if (testInt > 1)
                                    {
                                        sAddon = sAddon + cr + transferArray[i];
                                        continue;
                                    }
                                    else if ((!string.IsNullOrEmpty(transferArray[i])
                                              && (i < transferArray.Length - 1))
                                             || (i == transferArray.Length - 1))
                                    {
                                        isMoreName = false;
                                        // An exact, case-insensitive match with a model name means
                                        // the name is unchanged. It is removed from indiNames so
                                        // it is not written a second time after the loop.
                                        if (indiNames.Count > 0)
                                        {
                                            for (int j = 0; j <= indiNames.Count - 1; j++)
                                            {
                                                checkStr = indiNames[j].Print().ToString();
                                                if (string.Compare(checkStr.Trim(), sAddon.Trim(), true) == 0)
                                                {
                                                    indiNames.RemoveAt(j);
                                                    break;
                                                }
                                            }
                                        }
                                        // If a remaining model name is longer and its first line
                                        // equals the block, the file block is dropped and the
                                        // model version is written later. Example: a file block "1
                                        // NAME Ann /Lee/" against a model name printing that line
                                        // plus "2 NICK Annie" is dropped.
                                        if (indiNames.Count > 0)
                                        {
                                            for (int j = 0; j <= indiNames.Count - 1; j++)
                                            {
                                                checkStr = indiNames[j].Print().ToString();
                                                if (checkStr.Length > sAddon.Length)
                                                {
                                                    int pos = checkStr.IndexOf(cr);
                                                    if (pos > 0)
                                                    {
                                                        checkStr = checkStr.Substring(0, pos);
                                                        if (string.Compare(checkStr.Trim(), sAddon.Trim(), true) == 0)
                                                        {
                                                            sAddon = "";
                                                            break;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        // A block that matches no model name is written, so names
                                        // that exist only in the file are kept.
                                        if (!string.IsNullOrEmpty(sAddon))
                                        { outFileWriter.WriteLine(sAddon); }
                                        sAddon = "";
                                    }

                                }
                                else if (isMoreObje)
                                {
                                    //   1 OBJE
                                    //     2 NOTE Note text
                                    //     1 OBJE
                                    int testInt;
                                    // OBJE blocks are collected like names, but joined with
                                    // "\r\n". A model multimedia link whose printed text equals
                                    // the block plus a newline is removed from indiMultimedia. The
                                    // file block is written either way.
                                    if (string.IsNullOrEmpty(transferArray[i]))
                                        testInt = 0;
                                    else
                                        testInt = int.Parse(transferArray[i].Substring(0, 1));
                                    if (testInt > 1)
                                    {
                                        sAlternativeName = sAlternativeName + "\r\n" + transferArray[i];
                                        continue;
                                    }
                                    else if ((!string.IsNullOrEmpty(transferArray[i])
                                              && (i < transferArray.Length - 1))
                                             || (i == transferArray.Length - 1))
                                    {
                                        isMoreObje = false;
                                        if (indiMultimedia.Count > 0)
                                        {
                                            for (int j = 0; j <= indiMultimedia.Count - 1; j++)
                                            {
                                                cGedcomMultimediaLink multiLink =
                                                    (cGedcomMultimediaLink)indiMultimedia[j];
                                                if (string.Compare(multiLink.Print().ToString(), sAlternativeName
                                                                                                 + cr, true) == 0)
                                                {
                                                    indiMultimedia.Remove(indiMultimedia[j]);
                                                    break;
                                                }
                                            }
                                        }
                                        outFileWriter.WriteLine(sAlternativeName);
                                        sAlternativeName = "";
                                    }
                                }
                                else if (isMoreEvent)
                                {
                                    //event1
                                    //    suba
                                    //    event2
                                    int testInt;
                                    // On close, the first model event with the same six leading
                                    // characters (for example "1 BIRT") is examined. If it matches
                                    // the block exactly, or the block contains its printed text,
                                    // it is removed from indiRecord.Events. The file block is
                                    // written either way, and the remaining events are written
                                    // after the loop.
                                    if (string.IsNullOrEmpty(transferArray[i]))
                                        testInt = 0;
                                    else
                                        testInt = int.Parse(transferArray[i].Substring(0, 1));
                                    if (testInt > 1)
                                    {
                                        sAddEvent = sAddEvent + "\r\n" + transferArray[i];
                                        continue;
                                    }
                                    else if ((!string.IsNullOrEmpty(transferArray[i])
                                              && (i < transferArray.Length - 1))
                                             || (i == transferArray.Length - 1))
                                    {
                                        isMoreEvent = false;
                                        if (indiRecord.Events.Count > 0)
                                        {
                                            for (int j = 0; j < indiRecord.Events.Count; j++)
                                            {
                                                string compareStr = indiRecord.Events[j].Print().ToString();
                                                if (string.Compare(sAddEvent.Substring(0, 6), compareStr.Substring(0, 6), true) == 0)
                                                {
                                                    if ((string.Compare(compareStr.Trim(), sAddEvent.Trim(), true) == 0)
                                                        || (sAddEvent.Contains(compareStr)))
                                                    {
                                                        indiRecord.Events.RemoveAt(j);
                                                        break;
                                                    }
                                                }
                                            }
                                        }
                                        outFileWriter.WriteLine(sAddEvent);
                                        sAddEvent = "";
                                    }
                                }

                                // SEX: if the model has no sex, the file line is kept. Otherwise
                                // the model's line replaces the file line when they differ.
                                // indiSex is then cleared so the sex is not written again after
                                // the loop.
                                if (transferArray[i].StartsWith("1 SEX"))
                                {
                                    if (string.IsNullOrEmpty(indiSex))
                                    {
                                        outFileWriter.WriteLine(transferArray[i]);
                                    }
                                    else
                                    {
                                        string tempStr = indiRecord.PrintSex();
                                        if (tempStr == transferArray[i])
                                        {
                                            outFileWriter.WriteLine(transferArray[i]);
                                        }
                                        else
                                        {
                                            outFileWriter.Write(tempStr);
                                        }
                                        indiSex = "";
                                    }
                                }
                                else if (transferArray[i].StartsWith("1 NAME"))
                                {
                                    // A NAME line only opens a block; the block is written when it
                                    // closes.
                                    isMoreName = true;
                                    sAddon = transferArray[i];
                                }
                                else if (transferArray[i].StartsWith("1 FAMC"))
                                {
                                    // FAMC lines are always kept. A model child link that prints
                                    // the same line is removed from indiParents, so only links
                                    // missing from the file are appended after the loop.
                                    if (indiParents.Count == 0)
                                    {
                                        outFileWriter.WriteLine(transferArray[i]);
                                    }
                                    else
                                    {
                                        for (int j = 0; j <= indiParents.Count - 1; j++)
                                        {
                                            string tempStr =
                                                indiRecord.PrintFamChildLink(j);
                                            if (tempStr == transferArray[i])
                                            {
                                                indiParents.Remove(indiParents[j]);
                                                break;
                                            }
                                        }
                                        outFileWriter.WriteLine(transferArray[i]);
                                    }
                                }
                                else if (transferArray[i].StartsWith("1 FAMS"))
                                {
                                    // FAMS lines follow the same rule, using indiSpouses.
                                    if (indiSpouses.Count == 0)
                                    {
                                        outFileWriter.WriteLine(transferArray[i]);
                                    }
                                    else
                                    {
                                        for (int j = 0; j <= indiSpouses.Count - 1; j++)
                                        {
                                            string tempStr =
                                                indiRecord.PrintFamSpouseLink(j);
                                            if (tempStr == transferArray[i])
                                            {
                                                indiSpouses.Remove(indiSpouses[j]);
                                                break;
                                            }
                                        }
                                        outFileWriter.WriteLine(transferArray[i]);
                                    }
                                }
                                else if (transferArray[i].StartsWith("1 OBJE"))
                                {
                                    // An OBJE line opens a multimedia block, which is written when
                                    // it closes.
                                    isMoreObje = true;
                                    sAlternativeName = transferArray[i];
                                }
                                else if (transferArray[i].StartsWith("1 BIRT")
                                         || transferArray[i].StartsWith("1 MARR")
                                         || transferArray[i].StartsWith("1 BURI")
                                         || transferArray[i].StartsWith("1 OCCU")
                                         || transferArray[i].StartsWith("1 RELI")
                                         || transferArray[i].StartsWith("1 RESI")
                                         || transferArray[i].StartsWith("1 IMMI")
                                         || transferArray[i].StartsWith("1 NATU")
                                         || transferArray[i].StartsWith("1 CENS")
                                         || transferArray[i].StartsWith("1 SSN")
                                         || transferArray[i].StartsWith("1 BAPM")
                                         || transferArray[i].StartsWith("1 CHR")
                                         || transferArray[i].StartsWith("1 EVEN")
                                         || transferArray[i].StartsWith("1 DEAT"))
                                {
                                    // These are prefix tests, so a line such as "1 CHRA" also
                                    // opens an event block through the "1 CHR" test.
                                    isMoreEvent = true;
                                    sAddEvent = transferArray[i];
                                }
                                else if (!string.IsNullOrEmpty(transferArray[i]))
                                {
                                    // Any other non-empty line is copied unchanged. This includes
                                    // the level-0 header, level-1 tags not listed above, and their
                                    // subordinate lines.
                                    outFileWriter.WriteLine(transferArray[i]);
                                }


                            }
                            // After the captured lines, unmatched model data is appended: the sex
                            // if it is still set, the remaining names, the parent and spouse
                            // links, every event still in Events, and the multimedia links.
                            if (!string.IsNullOrEmpty(indiSex))
                                outFileWriter.Write(indiRecord.PrintSex());

                                if (indiNames.Count > 0)
                                {
                                    for (i = 0; i <= indiNames.Count - 1; i++)
                                    {
                                        if (indiNames[i].Print().Length > 0)
                                            outFileWriter.WriteLine(indiNames[i].Print());
                                    }
                                }
                                if (indiParents.Count > 0)
                                {
                                    for (i = 0; i <= indiParents.Count - 1; i++)
                                    {
                                        outFileWriter.WriteLine(indiRecord.PrintFamChildLink(i));
                                    }
                                }
                                if (indiSpouses.Count > 0)
                                {
                                    for (i = 0; i <= indiSpouses.Count - 1; i++)
                                    {
                                        outFileWriter.WriteLine(indiRecord.PrintFamSpouseLink(i));
                                    }
                                }
                                outFileWriter.Flush();
                                foreach (cGedcomIndividualEventStructure happening in indiRecord.Events)
                                {
                                    outFileWriter.Write(happening.Print().ToString());
                                    outFileWriter.Flush();
                                }
                                // Multimedia is written only if indiMultimedia is not empty, and
                                // the loop then writes every link in indiRecord.Multimedia.
                                if (indiMultimedia.Count > 0)
                                {
                                    foreach (cGedcomMultimediaLink mediaLink in indiRecord.Multimedia)
                                    {
                                        outFileWriter.Write(mediaLink.Print().ToString());
                                        outFileWriter.Flush();
                                    }
                                }
                            #endregion
                        }
                    }
                }
            }
            // The family XREF must itself parse as an integer, with no prefix removed. Families
            // above MaxFamXREF are new and are printed whole.
            List<string> SpouseFamIDs = new List<string>();
            foreach (cGedcomFamRecord familyRecord in GEDFile.FamRecords)
            {
                int i_XREF;
                if (int.TryParse(familyRecord.XREF, out i_XREF))
                {
                    if (i_XREF > MaxFamXREF)
                    {
                        outFileWriter.Write(familyRecord.Print().ToString());
                    }
                    else
                    {
                        string checkStr = familyRecord.Print().ToString();
                        // The captured family text is looked up by the same XREF, which throws if
                        // the family was never captured.
                        WriteOut = dictFamRecs[familyRecord.XREF];
                        if (checkStr == WriteOut)
                        {
                            outFileWriter.Write(WriteOut);
                        }
                        else
                        {
                            #region Compare and Create New GEDCOM Record -- Family
                            //     FAM Records
                            string Htemp = familyRecord.SpouseID_1;
                            // A HUSB or WIFE pointer equal to "@I" + SpouseID_1 + "@" counts as
                            // spouse 1. Any other pointer line counts as spouse 2, whatever its
                            // tag. A spouse not seen in the file is added after the loop.
                            string Wtemp = familyRecord.SpouseID_2;
                            string newStr;
                            bool isHusb;
                            bool isWife;
                            string[] transferArray;
                            isHusb = false;
                            isWife = false;
                            iNchil = 0;
                            // ChildIDs is the working list: each CHIL in the file removes its ID,
                            // and the IDs that remain are written as new CHIL lines.
                            SpouseFamIDs = familyRecord.ChildIDs;
                            transferArray = WriteOut.Split(cr.ToCharArray());
                            for (i = 0; i <= transferArray.GetUpperBound(0); i++)
                            {
                                if (transferArray[i].StartsWith("\n"))
                                    transferArray[i] = transferArray[i].Substring(1).Trim();
                                if ((transferArray[i].StartsWith("1 HUSB") | transferArray[i].StartsWith("1 WIFE")))
                                {
                                    // Substring(7) drops the tag prefix; for example, "1 HUSB
                                    // @I3@" gives "@I3@".
                                    newStr = transferArray[i].Substring(7);
                                    if (newStr == "@I" + Htemp + "@")
                                    {
                                        isHusb = true;
                                    }
                                    else
                                    {
                                        isWife = true;

                                    }
                                    outFileWriter.WriteLine(transferArray[i]);
                                }
                                else if (transferArray[i].StartsWith("1 CHIL"))
                                {
                                    // Every "@" is removed from the pointer, so "1 CHIL @I7@"
                                    // gives "I7", which is then removed from the list if it is
                                    // present.
                                    newStr = transferArray[i].Substring(7);
                                    newStr = newStr.Replace("@", "");
                                    SpouseFamIDs.Remove(newStr);
                                    iNchil = iNchil + 1;
                                    outFileWriter.WriteLine(transferArray[i]);
                                }
                                else if (transferArray[i].StartsWith("1 NCHI"))
                                {
                                    // Existing NCHI lines are parsed but not written; a recomputed
                                    // NCHI line is written after the loop.
                                    int chkInt;
                                    int.TryParse(transferArray[i].Substring(7), out chkInt);
                                }
                                else if (!string.IsNullOrEmpty(transferArray[i]))
                                {
                                    outFileWriter.WriteLine(transferArray[i]);
                                }
                            }
                            // A model spouse missing from the file is appended with the record's
                            // own tag; for example, slot 1 with tag HUSB and ID 3 gives "1 HUSB
                            // @I3@".
                            if (!isHusb && !string.IsNullOrEmpty(Htemp))
                            {
                                outFileWriter.WriteLine("1 " + familyRecord.SpouseTag_1
                                                        + " @I" + Htemp + "@");
                            }
                            if (!isWife && !string.IsNullOrEmpty(Wtemp))
                            {
                                outFileWriter.WriteLine("1 " + familyRecord.SpouseTag_2
                                                        + " @I" + Wtemp + "@");
                            }

                            if (SpouseFamIDs.Count > 0)
                            {
                                foreach (string iLabel in SpouseFamIDs)
                                {
                                    outFileWriter.WriteLine("1 CHIL @I" + iLabel + "@");
                                }
                            }

                            // Example: two CHIL lines in the file plus one new ID left in the list
                            // gives "1 NCHI 3". With no children at all, no NCHI line is written.
                            iNchil = iNchil + SpouseFamIDs.Count;
                            if (iNchil > 0)
                            {
                                outFileWriter.WriteLine("1 NCHI " + iNchil.ToString());
                            }
                            #endregion
                        }

                        outFileWriter.Flush();
                        // Family events are written for both unchanged and rewritten families.
                        // Each event is skipped if its printed text already appears in the
                        // captured record.
                        foreach (cGedcomIndividualEventStructure happening in familyRecord.Events)
                        {
                            if (WriteOut.Contains(happening.Print().ToString()))
                                continue;
                            outFileWriter.Write(happening.Print().ToString());
                            outFileWriter.Flush();
                        }
                    }
                }
            }

            //  Add any repo format records that were not initially existing
            //   within the database
            foreach (cGedcomRepositoryRecord repoRecord in GEDFile.RepoRecords)
            {
                int i_XREF;
                // Any "R" is removed before parsing. Only repositories created after
                // load are appended; existing ones are not rewritten in this step.
                if (int.TryParse(repoRecord.XREF.Replace("R", string.Empty), out i_XREF))
                {
                    if (i_XREF > MaxRepoXREF)
                    {
                        outFileWriter.Write(repoRecord.Print().ToString());
                    }
                }
            }
            //  Add any source records that were not initially existing
            //   within the database
            foreach (cGedcomSourceRecord sourRecord in GEDFile.SourRecords)
            {
                // Only sources above MaxSourXREF are appended; existing sources were already
                // copied with the unchanged text.
                int i_XREF;
                if (int.TryParse(sourRecord.XREF.Replace("S", string.Empty), out i_XREF))
                {
                    if (i_XREF > MaxSourXREF)
                    {
                        outFileWriter.Write(sourRecord.Print().ToString());
                    }
                }
            }
            //  Add any multimedia records that were not initially existing
            //   within the database
            foreach (cGedcomMultimediaRecord mediaRecord in GEDFile.ObjeRecords)
            {
                int i_XREF;
                // Multimedia XREFs are parsed with no prefix removed, and only records above
                // MaxObjeXREF are appended.
                if (int.TryParse(mediaRecord.XREF, out i_XREF))
                {
                    if (i_XREF > MaxObjeXREF)
                    {
                        outFileWriter.Write(mediaRecord.Print().ToString());
                    }
                }
            }
            // The trailer dropped while reading is written once, after every appended record.
            outFileWriter.WriteLine("0 TRLR");
            inFileReader.Close();
            inFileStream.Close();
            outFileWriter.Flush();
            outFileWriter.Close();
            outFileStream.Close();
        }
    }
}
