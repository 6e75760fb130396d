/*
 * Part of the data-access class that writes records into the legacy-format database over the
 * shared OleDb connection conMain, and builds the family tree of view-model nodes used when
 * exporting. Each insert runs a command and then calls LegacyIdentityGet to read the new row's
 * key, so that call must stay right after its insert on the same connection. Most errors are
 * reported as ImportExportLogMessage through the DevExpress Messenger instead of being thrown, and
 * mbDocumentExportInProgress decides whether a message is tagged Export or Import. The mDBVersion
 * and mDBMajorVersion fields choose the table columns and media type codes for older and newer
 * database layouts. AddMarriageEvent reads mtransPersIDtoIDIR to turn person IDs into the
 * database's person IDs.
 */
#define PROFILE_ON
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Text;
using Fenvalix.Common; 
using Fenvalix.DataService.Wrappers;

using DevExpress.Mvvm;

namespace Fenvalix.DataService
{
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {
        #region Constructors

        #endregion

        #region Events
        #endregion
        #region Properties
        #endregion

        #region Private Methods
        /// <summary>
        /// Inserts one event type name into tblET and returns the new row key, or 0 when sType is
        /// null or empty. A string of only spaces passes the empty check and is inserted as an
        /// empty name after trimming.
        /// </summary>
        private long AddEventType(string sType) {
            long retValue;
            string SQLString;

            if (!String.IsNullOrEmpty(sType)) {
                sType = sType.Trim();
                // Names are capped at 100 characters after trimming; a 130-character name keeps
                // its first 100 characters.
                if (sType.Length > 100) {
                    sType = sType.Substring(0, 100);
                }
                // The value goes in through a positional "?" placeholder, so the parameter name
                // given below is only a label.
                SQLString = "INSERT INTO tblET(EventType) VALUES(?)";
                
                OleDbCommand AddCom = new OleDbCommand(SQLString, conMain);
                AddCom.Parameters.AddWithValue("@EventType", sType);
                try {
                    AddCom.ExecuteNonQuery();
                } catch (Exception ex) {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Error, Description = String.Format("Adding event type.  {0}", sType), TechInfo = String.Format("Adding event type.  SQL String: {0}", SQLString), exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
                }
                // The informational note is sent only while a document export is running; during
                // import nothing is logged on success.
                if (mbDocumentExportInProgress) {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Information, Description = string.Format("Event Type added: {0}", sType), TechInfo = "", exception = null, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
                }
                // Reads the key generated by the insert above; it depends on that insert having
                // been the last one on conMain.
                retValue = LegacyIdentityGet();
            }
            else {
                retValue = 0;
            }
            return retValue;
        }

        /// <summary>
        /// Adds families with persons to a family group to match the Fenvalix AssertedTargetModelVM Class for export backing field.
        /// </summary>
        /// <param name="people">Persons whose parent and marriage families are added</param>
        public override List<AssertedTargetModelVM> AddFamiliesToList(List<CPerson> people)
        {
            // Walks each person's parent families and then their own marriages, building one
            // family node per marriage record, with a member node for each known spouse and the
            // children added by AddChildrenToFamily. Persons without a LinkedID add nothing, and
            // an empty input list gives an empty result.
            List<AssertedTargetModelVM> retList = new List<AssertedTargetModelVM>();

            long CurrentMR = 0;
            AssertedTargetModelVM ATM;
            bool bComma;
            StringBuilder sbDetail;

            long husbIDIR = 0;
            long wifeIDIR = 0;

            string husbSurname = null;
            string wifeSurname = null;
            string husbGivenName = null;
            string wifeGivenName = null;

            AssertedTargetModelVM FMem;
            // These two holders are reused across loop turns; they are replaced only when a
            // husband or wife ID is positive, and are read only under the same checks.
            CPerson person = new CPerson();
            CPerson tempPerson = new CPerson();

            IDataReader sqlReader;
            // Keyed by marriage record ID with the node's index in retList as value, so a family
            // reached from several persons (a child and both parents, say) is added once.
            Dictionary<long, long> dicTrackAddedFamilies = new Dictionary<long, long>();

            foreach (CPerson tempPerson1 in people)
            {
                // LinkedID is the person's ID in the database; a person with none cannot be
                // matched to parent or marriage records.
                if (!String.IsNullOrEmpty(tempPerson1.LinkedID))
                {
                    //Add parent families to the collection
                    sqlReader = GetReaderForParents(tempPerson1.LinkedID);
                    // A null reader means no query result, and that part is skipped for this
                    // person.
                    if (sqlReader != null)
                    {
                        while (sqlReader.Read())
                        {
                            // IDMR is the marriage record ID that keys both the duplicate check
                            // and the family node.
                            CurrentMR = TextUtils.ObjectToLong(sqlReader["IDMR"]);
                            if (!dicTrackAddedFamilies.ContainsKey(CurrentMR))
                            {
                                string FamilyX = "";
                                string FamilyY = "";
                                // getMRdetails fills the six ref variables for this marriage; when
                                // it returns false the family is skipped and not recorded, so a
                                // later person may try it again.
                                if (getMRdetails(CurrentMR, ref husbIDIR, ref husbSurname, ref husbGivenName, ref wifeIDIR, ref wifeSurname, ref wifeGivenName))
                                {
                                    if (husbIDIR > 0)
                                    {
                                        // Fetches full name and year data for the husband; only
                                        // LinkedID is set before the call, and UniqueID is left
                                        // empty.
                                        person = new CPerson { LinkedID = TextUtils.ObjectToString(husbIDIR), UniqueID = "" };
                                        GetExternalPersonByID(person);
                                        // The label is prefix, given, surname and suffix joined by
                                        // spaces and trimmed, so "", "John", "Smith", "" gives
                                        // "John Smith".
                                        FamilyX = string.Format("{0} {1} {2} {3}", person.Prefix, person.Given, person.Surname, person.Suffix).Trim();
                                    }
                                    if (wifeIDIR > 0)
                                    {
                                        tempPerson = new CPerson { LinkedID = TextUtils.ObjectToString(wifeIDIR), UniqueID = "" };
                                        GetExternalPersonByID(tempPerson);
                                        FamilyY = string.Format("{0} {1} {2} {3}", tempPerson.Prefix, tempPerson.Given, tempPerson.Surname, tempPerson.Suffix).Trim();
                                    }
                                    // The family node is labelled with the two spouse names; a
                                    // missing spouse leaves that label empty.
                                    ATM = ATMHelpers.CreateFamilyATM(FamilyX, FamilyY, CurrentMR);
                                    // Marks the node as already present in the database, as
                                    // opposed to one created during the export.
                                    ATM.IsExisting = true;

                                    // Builds the short years text: with BirthYear "1850", no
                                    // MarriageYear and DeathYear "1910" the result is "b: 1850, d:
                                    // 1910"; bComma makes the comma appear only between present
                                    // parts.
                                    if (husbIDIR > 0)
                                    {
                                        bComma = false;
                                        sbDetail = new StringBuilder();
                                        if (person.BirthYear.Length > 0)
                                        {
                                            sbDetail.Append(String.Format("b: {0}", person.BirthYear));
                                            bComma = true;
                                        }
                                        if (person.MarriageYear.Length > 0)
                                        {
                                            if (bComma)
                                            {
                                                sbDetail.Append(", ");
                                            }
                                            sbDetail.Append(String.Format("m: {0}", person.MarriageYear));
                                            bComma = true;
                                        }
                                        if (person.DeathYear.Length > 0)
                                        {
                                            if (bComma)
                                            {
                                                sbDetail.Append(", ");
                                            }
                                            sbDetail.Append(String.Format("d: {0}", person.DeathYear));
                                        }

                                        // Both spouses are added with the role "Parent", since in
                                        // this family they are the parents of the children added
                                        // below.
                                        FMem = ATMHelpers.CreateFamilyMemberATM(person.PersonID.ToString(), person.Given, person.Surname, person.Prefix, person.Suffix, husbIDIR, "", sbDetail.ToString(), "Parent", person.Sex, true);
                                        FMem.IsExisting = true;
                                        ATM.SubGroups.Add(FMem);
                                    }

                                    // Same years text as for the husband, built from the wife's
                                    // record held in tempPerson.
                                    if (wifeIDIR > 0)
                                    {
                                        bComma = false;
                                        sbDetail = new StringBuilder();
                                        if (tempPerson.BirthYear.Length > 0)
                                        {
                                            sbDetail.Append(String.Format("b: {0}", tempPerson.BirthYear));
                                            bComma = true;
                                        }
                                        if (tempPerson.MarriageYear.Length > 0)
                                        {
                                            if (bComma)
                                            {
                                                sbDetail.Append(", ");
                                            }
                                            sbDetail.Append(String.Format("m: {0}", tempPerson.MarriageYear));
                                            bComma = true;
                                        }
                                        if (tempPerson.DeathYear.Length > 0)
                                        {
                                            if (bComma)
                                            {
                                                sbDetail.Append(", ");
                                            }
                                            sbDetail.Append(String.Format("d: {0}", tempPerson.DeathYear));
                                        }

                                        FMem = ATMHelpers.CreateFamilyMemberATM(tempPerson.PersonID.ToString(), tempPerson.Given, tempPerson.Surname, tempPerson.Prefix, tempPerson.Suffix, wifeIDIR, "", sbDetail.ToString(), "Parent", tempPerson.Sex, true);
                                        FMem.IsExisting = true;
                                        ATM.SubGroups.Add(FMem);

                                    }
                                    // Children are added after both spouses, so each family node
                                    // lists its parents first.
                                    AddChildrenToFamily(ATM, CurrentMR);
                                    retList.Add(ATM);
                                    // The stored index is the position of the node just added, the
                                    // last entry in retList.
                                    int index = retList.Count - 1;
                                    dicTrackAddedFamilies.Add(CurrentMR, index);
                                }
                            }
                        }
                        // The reader is closed before the marriage query reuses the same variable.
                        sqlReader.Close();
                    }

                    //Add offspring families to the collection
                    sqlReader = GetReaderForMarriages(tempPerson1.LinkedID);
                    if (sqlReader != null)
                    {
                        while (sqlReader.Read())
                        {
                            // The marriage reader also carries the spouse IDs and names, so
                            // getMRdetails is not needed on this path.
                            CurrentMR = TextUtils.ObjectToLong(sqlReader["IDMR"]);
                            // Marriages already added as some person's parent family are skipped
                            // here as well.
                            if (!dicTrackAddedFamilies.ContainsKey(CurrentMR))
                            {
                                husbIDIR = TextUtils.ObjectToLong(sqlReader["IDIRHusb"]);
                                wifeIDIR = TextUtils.ObjectToLong(sqlReader["IDIRWife"]);
                                string FamilyX = "";
                                string FamilyY = "";

                                // A zero or negative spouse ID means that spouse is not recorded;
                                // the side is labelled "Unknown" and gets no member node.
                                if (husbIDIR <= 0)
                                {
                                    husbSurname = "Unknown";

                                    FamilyX = string.Format("{0} {1}", husbSurname, "").Trim();
                                }
                                else
                                {
                                    person = new CPerson { LinkedID = TextUtils.ObjectToString(husbIDIR), UniqueID = "" };
                                    GetExternalPersonByID(person);
                                    husbSurname = TextUtils.ObjectToString(sqlReader["HusbSurname"]);
                                    husbGivenName = TextUtils.ObjectToString(sqlReader["HusbGivenName"]);
                                    FamilyX = string.Format("{0} {1} {2} {3}", person.Prefix, person.Given, person.Surname, person.Suffix).Trim();
                                }

                                if (wifeIDIR <= 0)
                                {
                                    wifeSurname = "Unknown";
                                    FamilyY = string.Format("{0} {1}", wifeSurname, "").Trim();
                                }
                                else
                                {
                                    tempPerson = new CPerson { LinkedID = TextUtils.ObjectToString(wifeIDIR), UniqueID = "" };
                                    GetExternalPersonByID(tempPerson);
                                    wifeSurname = TextUtils.ObjectToString(sqlReader["WifeSurname"]);
                                    wifeGivenName = TextUtils.ObjectToString(sqlReader["WifeGivenName"]);
                                    FamilyY = string.Format("{0} {1} {2} {3}", tempPerson.Prefix, tempPerson.Given, tempPerson.Surname, tempPerson.Suffix).Trim();
                                }

                                // Unlike the parent-family path, IsExisting is not set on this
                                // family node; only its member nodes set it below.
                                ATM = ATMHelpers.CreateFamilyATM(FamilyX, FamilyY, CurrentMR);

                                // Same years text and "Parent" member node as in the parent-family
                                // path, taken from the husband's record.
                                if (husbIDIR > 0)
                                {
                                    bComma = false;
                                    sbDetail = new StringBuilder();
                                    if (person.BirthYear.Length > 0)
                                    {
                                        sbDetail.Append(String.Format("b: {0}", person.BirthYear));
                                        bComma = true;
                                    }
                                    if (person.MarriageYear.Length > 0)
                                    {
                                        if (bComma)
                                        {
                                            sbDetail.Append(", ");
                                        }
                                        sbDetail.Append(String.Format("m: {0}", person.MarriageYear));
                                        bComma = true;
                                    }
                                    if (person.DeathYear.Length > 0)
                                    {
                                        if (bComma)
                                        {
                                            sbDetail.Append(", ");
                                        }
                                        sbDetail.Append(String.Format("d: {0}", person.DeathYear));
                                    }

                                    FMem = ATMHelpers.CreateFamilyMemberATM(person.PersonID.ToString(), person.Given, person.Surname, person.Prefix, person.Suffix, husbIDIR, "", sbDetail.ToString(), "Parent", person.Sex, true);
                                    FMem.IsExisting = true;
                                    ATM.SubGroups.Add(FMem);
                                }
                                if (wifeIDIR > 0)
                                {
                                    bComma = false;
                                    sbDetail = new StringBuilder();
                                    if (tempPerson.BirthYear.Length > 0)
                                    {
                                        sbDetail.Append(String.Format("b: {0}", tempPerson.BirthYear));
                                        bComma = true;
                                    }
                                    if (tempPerson.MarriageYear.Length > 0)
                                    {
                                        if (bComma)
                                        {
                                            sbDetail.Append(", ");
                                        }
                                        sbDetail.Append(String.Format("m: {0}", tempPerson.MarriageYear));
                                        bComma = true;
                                    }
                                    if (tempPerson.DeathYear.Length > 0)
                                    {
                                        if (bComma)
                                        {
                                            sbDetail.Append(", ");
                                        }
                                        sbDetail.Append(String.Format("d: {0}", tempPerson.DeathYear));
                                    }

                                    FMem = ATMHelpers.CreateFamilyMemberATM(tempPerson.PersonID.ToString(), tempPerson.Given, tempPerson.Surname, tempPerson.Prefix, tempPerson.Suffix, wifeIDIR, "", sbDetail.ToString(), "Parent", tempPerson.Sex, true);
                                    FMem.IsExisting = true;
                                    ATM.SubGroups.Add(FMem);
                                }

                                // As above, children follow the spouses and the node is recorded
                                // so later persons do not add it again.
                                AddChildrenToFamily(ATM, CurrentMR);
                                retList.Add(ATM);
                                int index = retList.Count - 1;
                                dicTrackAddedFamilies.Add(CurrentMR, index);
                            }
                        }
                        sqlReader.Close();
                    }
                }
            }

            // Families come out in the order found: each person's parent families, then that
            // person's marriages, person by person.
            return retList;
        }

        /// <summary>
        /// Stores one file path in tblBP and returns its new key, or 0 when the insert fails.
        /// </summary>
        internal long AddFilePath(string PicPath) {

            // The path is limited to 255 characters before storing; a null path becomes a database
            // null below.
            PicPath = LimitStringLength(PicPath, 255);
            string SQLString = "INSERT INTO tblBP(PicPath) VALUES(?)";

            OleDbCommand AddCom = new OleDbCommand(SQLString, conMain);
            AddCom.Parameters.AddWithValue("@PicPath", (object)PicPath ?? DBNull.Value);
            try {
                AddCom.ExecuteNonQuery();
            } catch (Exception ex) {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Error, Description = String.Format("Adding digital file path.  {0}", PicPath), TechInfo = String.Format("Adding digital file path.  SQL String: {0}", SQLString), exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
                // Returning 0 on failure lets callers tell a failed insert from a real key.
                return 0;
            }
            return LegacyIdentityGet();
        }

        /// <summary>
        /// Links one media file to the record idir of kind idtype in tblBR and returns true when an
        /// insert was attempted. It returns false for an empty path, an unsupported image format, a
        /// path that could not be stored, a file already linked to this record, or a web link on a
        /// database older than major version 7. A failed insert is logged and still returns true.
        /// The media model is changed in place: its path and name may be rewritten for web links
        /// and its caption and filing reference are shortened.
        /// </summary>
        internal bool AddFileToLegacy(string FilePath, long idir, byte idtype, MediaRecModel media) {

            if (string.IsNullOrEmpty(FilePath)) {
                return false;
            }

            string MediaOriginalPath, MediaStoredPath;
            // The extension is taken from FilePath in upper case, so ".heic" and ".HEIC" are both
            // caught here.
            string FileType = Path.GetExtension(FilePath).ToUpper();
            if (FileType == ".AVIF" || FileType == ".HEIC") {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = string.Format("Media export skipped: {0} files not supported in Legacy -- {1}", FileType, media.FilePath), TechInfo = "", exception = null, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
                return false;
            }

            _parentService.GetCurrentFenvalixDataService().MediaService().ProcessMediaExport(media.FileName, media.FilePath);
            MediaOriginalPath = media.FileName;
            // The stored location comes from the media service; MediaOriginalPath keeps the plain
            // file name for the record.
            MediaStoredPath = _parentService.GetCurrentFenvalixDataService().MediaService().ProcessMediaExport(media.FileName, media.FilePath);
            MediaStoredPath = EndingBackSlash(MediaStoredPath);

            // When the stored location is a web address (checked case-insensitively) and the name
            // is not already "<URL>", the file name is appended to that web folder, the full
            // address becomes media.FilePath and the name becomes the "<URL>" marker, which later
            // selects the web link type.
            if (MediaStoredPath.ToLower().StartsWith("http") && string.Compare(MediaOriginalPath, "<URL>", true) != 0) {
                MediaStoredPath += MediaOriginalPath;
                media.FilePath = MediaStoredPath;
                MediaOriginalPath = "<URL>";
                media.FileName = MediaOriginalPath;
            }

            long PicOrder, PicPath;
            byte PicType;
            // Gets the tblBP key for the stored location; 0 stops the export of this file.
            PicPath = SetFilePath(MediaStoredPath);
            if (PicPath == 0) { //this means PicPath was empty or too long
                if (mbDocumentExportInProgress) {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Information, Description = string.Format("File '{0}' was not added due to path error.", MediaOriginalPath), TechInfo = "", exception = null, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
                }
                return false;
            }

            // A nonzero use count means this file is already linked to this record, and nothing is
            // inserted.
            if (GetFileUseCount(media, PicPath, idir, idtype) == 0) {
                // The number of files already linked to this record and kind becomes the new
                // order, so with three linked files the new one gets order 3.
                PicOrder = GetFileCount(idir, idtype);

                string Extension;
                // The "<URL>" marker has no extension, so it is mapped to "http" to reach the web
                // link type.
                if (media.FileName == "<URL>")
                    Extension = "http";
                else
                    Extension = Path.GetExtension(media.FileName);

                // Path.GetExtension returns ".JPG" style values; the dot is removed and the case
                // lowered below, so ".JPG" matches "jpg".
                if (!string.IsNullOrEmpty(Extension) && Extension.StartsWith("."))
                    Extension = Extension.Remove(0, 1);    //We don't want the period
                // PicType codes used below: 4 web link, 0 image, 2 video, 1 sound, 3 document.
                switch (Extension.ToLower()) {
                    case "http":
                        PicType = 4;    //web link
                        break;
                    //https://www.legacyfamilytree.com/KnowledgeBox.asp#supportedfileformats
                    case "jpg":
                    case "jpeg":
                    case "ico":
                    case "cmp":
                    case "cal":
                    case "ica":
                    case "msp":
                    case "esp":
                    case "exif":
                    case "tiff":
                    case "tif":
                    case "tga":
                    case "raw":
                    case "gif":
                    case "ras":
                    case "png":
                    case "ppm":
                    case "pgm":
                    case "pbm":
                    case "pnm":
                    case "pfm":
                    case "pct":
                    case "pcd":
                    case "pcx":
                    case "img":
                    case "psd":
                    case "psp":
                    case "bmp":
                    case "wmf":
                    case "wpg":
                    case "fxs":
                    case "dic":
                    case "dxf":
                    case "xpm":
                    case "iff":
                    case "cut":
                    case "clp":
                    case "drw":
                    case "cgm":
                    case "jbg":                     //Big Image Files
                        PicType = 0;    //image
                        break;
                    case "avi":
                    case "mpg":
                    case "vob":
                    case "mp4":
                    case "m2ts":
                    case "mov":
                    case "3gp":
                    case "mkv":
                    case "wmv":
                        PicType = 2;    //video
                        break;
                    case "wav":
                    case "aiff":
                    case "aifc":
                    case "aifr":
                    case "mid":
                    case "mp3":
                    case "wma":
                        PicType = 1;    //sound
                        break;
                    case "doc":
                    case "docx":
                    case "text":
                    case "txt":
                    case "xls":
                    case "xlsx":
                    case "ppt":
                    case "pptx":
                    case "mdb":
                    case "pdf":
                        // Document types get code 3 only when mDBVersion compares above 769;
                        // otherwise they are stored with the sound code 1.
                        if (mDBVersion.CompareTo(769) > 0) {           //legacy 8
                            PicType = 3;    //document
                        }
                        else {
                            //not supported
                            PicType = 1;
                        }
                        break;
                    // Unlisted extensions, including a file with no extension, become documents on
                    // newer databases and images on older ones.
                    default:
                        if (mDBVersion.CompareTo(769) > 0) {           //legacy 8
                            PicType = 3;
                        }
                        else {
                            //not supported
                            PicType = 0;
                        }
                        break;
                }
                var SQLString = new StringBuilder();
                var SQLParams = new List<object>();

                int IDUnknDate = 0;
                string sBlankDate = "";
                // The date kind passed to GetStoredDate is IDERTYPE_INDIV_EVENTS, or 100 from
                // major version 10 on.
                int ERtype = IDERTYPE_INDIV_EVENTS;
                if (mDBMajorVersion >= 10) {
                    ERtype = 100;
                }
                // GetStoredDate fills IDUnknDate and sBlankDate through ref from media.FDate; only
                // sBlankDate is written to the record.
                GetStoredDate(media.FDate, ref IDUnknDate, ref sBlankDate, ERtype, true);
                sBlankDate = sBlankDate.Length > IDERTYPE_INDIV_EVENTS ? sBlankDate.Substring(0, IDERTYPE_INDIV_EVENTS) : sBlankDate;
                // Caption and filing reference are shortened on the media model itself, so the
                // caller sees the shortened values.
                media.Caption = media.Caption.Length > 255 ? media.Caption.Substring(0, 255) : media.Caption;
                MediaOriginalPath = MediaOriginalPath.Length > 255 ? MediaOriginalPath.Substring(0, 255) : MediaOriginalPath;
                media.FileRef = media.FileRef.Length > 50 ? media.FileRef.Substring(0, 50) : media.FileRef;

                // From major version 7 on a web link uses the PicSoundNameURL column and other
                // types use PicSoundName; before 7 neither column nor IDBPSound exists, so the
                // statement has eleven columns.
                if (PicType == 4 && mDBMajorVersion >= 7) {
                    SQLString.Append("INSERT INTO tblBR(IDIR, IDType, PicType, PicOrder, PicName,PicSoundNameURL, IDBPPic, PicCaption, PicDate, PicDesc, FilingRef, PicPrint, IDBPSound) VALUES(");
                }
                else {
                    if (mDBMajorVersion >= 7) {
                        SQLString.Append("INSERT INTO tblBR(IDIR, IDType, PicType, PicOrder, PicName,PicSoundName, IDBPPic, PicCaption, PicDate, PicDesc, FilingRef, PicPrint, IDBPSound) VALUES(");
                    }
                    else {
                        SQLString.Append("INSERT INTO tblBR(IDIR, IDType, PicType, PicOrder, PicName, IDBPPic, PicCaption, PicDate, PicDesc, FilingRef, PicPrint) VALUES(");
                    }
                }
                // Numeric values are written straight into the SQL text, while text values go
                // through "?" placeholders collected in SQLParams.
                SQLString.Append(idir.ToString());
                SQLString.Append(", " + idtype.ToString());
                SQLString.Append(", " + PicType.ToString());
                SQLString.Append(", " + PicOrder.ToString());
                // Each branch must add to SQLParams in the same order as its "?" marks, because
                // OleDb matches placeholders by position, not by name.
                if (PicType == 4 && mDBMajorVersion >= 7) {
                    // A web link stores a fixed picture name, the address in PicSoundNameURL, the
                    // path key in IDBPPic, and 1 for PicPrint and IDBPSound.
                    SQLString.Append(",\"lw.jpg\"");
                    SQLString.Append(", ?");
                    SQLParams.Add(media.FilePath ?? "");
                    SQLString.Append(", " + PicPath.ToString());
                    SQLString.Append(", ?, ?, ?, ?");
                    SQLParams.Add(media.Caption ?? "");
                    SQLParams.Add(sBlankDate ?? "");
                    SQLParams.Add(media.Description ?? "");
                    SQLParams.Add(media.FileRef ?? "");
                    SQLString.Append(", 1, 1)");
                }
                else if (PicType == 3 && mDBMajorVersion >= 7) {
                    // Documents, videos and sounds store a fixed picture name, the file name in
                    // PicSoundName, 1 in IDBPPic and the path key in IDBPSound; only the fixed
                    // name differs between the three branches.
                    SQLString.Append(",\"lf.jpg\"");
                    SQLString.Append(", ?");
                    SQLParams.Add(media.FileName ?? "");
                    SQLString.Append(", 1");
                    SQLString.Append(", ?, ?, ?, ?");
                    SQLParams.Add(media.Caption ?? "");
                    SQLParams.Add(sBlankDate ?? "");
                    SQLParams.Add(media.Description ?? "");
                    SQLParams.Add(media.FileRef ?? "");
                    SQLString.Append(", 1, " + PicPath.ToString() + ")");
                }
                else if (PicType == 2 && mDBMajorVersion >= 7) {
                    SQLString.Append(",\"lv.jpg\"");
                    SQLString.Append(", ?");
                    SQLParams.Add(media.FileName ?? "");
                    SQLString.Append(", 1");
                    SQLString.Append(", ?, ?, ?, ?");
                    SQLParams.Add(media.Caption ?? "");
                    SQLParams.Add(sBlankDate ?? "");
                    SQLParams.Add(media.Description ?? "");
                    SQLParams.Add(media.FileRef ?? "");
                    SQLString.Append(", 1, " + PicPath.ToString() + ")");
                }
                else if (PicType == 1 && mDBMajorVersion >= 7) {
                    SQLString.Append(",\"ls.jpg\"");
                    SQLString.Append(", ?");
                    SQLParams.Add(media.FileName ?? "");
                    SQLString.Append(", 1");
                    SQLString.Append(", ?, ?, ?, ?");
                    SQLParams.Add(media.Caption ?? "");
                    SQLParams.Add(sBlankDate ?? "");
                    SQLParams.Add(media.Description ?? "");
                    SQLParams.Add(media.FileRef ?? "");
                    SQLString.Append(", 1, " + PicPath.ToString() + ")");
                }
                else if (PicType == 0 && mDBMajorVersion >= 7) {
                    // Images from major version 7 on store the original name as PicName, an empty
                    // PicSoundName, the path key in IDBPPic and 0 in IDBPSound.
                    SQLString.Append(", ?");
                    SQLParams.Add(MediaOriginalPath ?? "");
                    SQLString.Append(",\"\"");
                    SQLString.Append(", " + PicPath.ToString());
                    SQLString.Append(", ?, ?, ?, ?");
                    SQLParams.Add(media.Caption ?? "");
                    SQLParams.Add(sBlankDate ?? "");
                    SQLParams.Add(media.Description ?? "");
                    SQLParams.Add(media.FileRef ?? "");
                    SQLString.Append(", 1, 0)");
                }
                else {
                    
                    // Databases older than major version 7 get the eleven-column form for every
                    // type, with the path key in IDBPPic.
                    SQLString.Append(", ?");
                    SQLParams.Add(MediaOriginalPath ?? "");
                    SQLString.Append(", " + PicPath.ToString());
                    SQLString.Append(", ?, ?, ?, ?");
                    SQLParams.Add(media.Caption ?? "");
                    SQLParams.Add(sBlankDate ?? "");
                    SQLParams.Add(media.Description ?? "");
                    SQLParams.Add(media.FileRef ?? "");
                    SQLString.Append(", 1)");
                }

                // Only a web link can reach this check; before major version 7 there is no column
                // for its address, so the statement built above is not run.
                if (PicType >= 4 && mDBMajorVersion < 7) {

                    // The warning goes through the export log during a document export and through
                    // LogUtil otherwise.
                    if (mbDocumentExportInProgress) {
                        Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = string.Format("Media export skipped: URL not supported-- {0}", media.FilePath), TechInfo = "", exception = null, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
                    }
                    else {
                        LogUtil.Log(string.Format("Media export skipped: URL not supported-- {0}", media.FilePath), "", ELogPriority.Warning);
                    }
                    return false;
                }

                OleDbCommand AddCom = new OleDbCommand(SQLString.ToString(), conMain);
                // Names run "@p0", "@p1" and so on in list order, matching the order of the "?"
                // marks.
                for (int i = 0; i < SQLParams.Count; i++) {
                    AddCom.Parameters.AddWithValue("@p" + i.ToString(), SQLParams[i]);
                }
                try {
                    AddCom.ExecuteNonQuery();
                } catch (Exception ex) {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Error, Description = string.Format("Adding digital file.  {0}", media.FilePath), TechInfo = string.Format("Adding digital file.  SQL String: {0}", SQLString.ToString()), exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
                }
                // Reached after the insert whether or not it succeeded; a failure was logged just
                // above.
                return true;
            }
            // The file was already linked to this record.
            return false;
        }

        /// <summary>
        /// Returns the tblLR key for a place name, adding the place when GetLocationID does not
        /// find it. The result is never 0: an insert whose identity reads as 0, and any exception,
        /// both yield 1.
        /// </summary>
        private long AddLocation(string location, int used)
        {
            string SQLString = null;

            long retValue = 0;

            try
            {
                // The name is limited to 255 characters before lookup, so the lookup and the
                // insert use the same stored form.
                location = LimitStringLength(location, 255);
                retValue = GetLocationID(location);

                // The sort form is computed before the existence check, so it is also computed for
                // places that already exist.
                String sort_location = GetSortLocation(location);

                // A found key is returned as is and the used value passed in is not written.
                if (retValue == 0)
                {
                    SQLString = "INSERT INTO tblLR(Location,SortedLocation,Used) VALUES(?,?,?)";
                    OleDbCommand AddCom = new OleDbCommand(SQLString, conMain) { CommandText = SQLString };
                    AddCom.Parameters.AddWithValue("@Location", (object)location ?? DBNull.Value);
                    AddCom.Parameters.AddWithValue("@SortedLocation", (object)sort_location ?? DBNull.Value);
                    AddCom.Parameters.AddWithValue("@Used", used);
                    AddCom.ExecuteNonQuery();
                    retValue = LegacyIdentityGet();
                    // A zero identity is replaced with 1 so callers never get 0 back.
                    if (retValue == 0){
                        retValue = 1;
                    }
                }
            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Error, Description = String.Format("Adding Location:  {0}", location), TechInfo = String.Format("Adding Location.  SQL String: {0}", SQLString), exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
                // On any error the place is logged and 1 is returned instead of a real key.
                retValue = 1;
            }

            return retValue;
        }

        /// <summary>
        /// Finds the two partners of a marriage event, creates the marriage record with AddMRRec,
        /// sets it as each partner's preferred marriage and records it in SyncExport. Returns the
        /// new marriage key, or 0 with an error log when two partners cannot be found.
        /// </summary>
        private long AddMarriageEvent(ref CSyncExport SyncExport, ref DocumentEventModel mevent, long idsr)
        {
            long retValue;

            // -1 marks an empty slot; a slot is filled only from a nonzero mapped ID.
            long husbid_for_MR = -1;
            long wifeid_for_MR = -1;

            long MRIDtoUse;
            long YYMMDD = 0;

            //Get IDIRs for husband and wife in new marriage/union
            foreach (EventPersonModel emper in mevent.EventPersons)
            {
                // Only persons that are both included and primary count as partners.
                if (emper.Include && emper.Primary)
                {
                    // The sex test is case-sensitive, so only "M" and "F" match here; any other
                    // value is handled in the second pass.
                    if (string.Compare(emper.Sex, "M", false) == 0)  //husband
                    {
                        // A first male fills the husband slot and a second male fills the wife
                        // slot, so two men still form a pair; a third overwrites the wife slot.
                        if (husbid_for_MR == -1)
                        {
                            // A person whose mapped ID is 0 is passed over and leaves the slot
                            // empty.
                            if (mtransPersIDtoIDIR[emper.FenvalixPersonID] != 0)
                                husbid_for_MR = mtransPersIDtoIDIR[emper.FenvalixPersonID];
                        }
                        else
                        {
                            if (mtransPersIDtoIDIR[emper.FenvalixPersonID] != 0)
                                wifeid_for_MR = mtransPersIDtoIDIR[emper.FenvalixPersonID];
                        }
                    }
                    else if (string.Compare(emper.Sex, "F", false) == 0)  //wife
                    {
                        // Mirrors the male case: a first female fills the wife slot and a later
                        // one fills the husband slot.
                        if (wifeid_for_MR == -1)
                        {
                            if (mtransPersIDtoIDIR[emper.FenvalixPersonID] != 0)
                                wifeid_for_MR = mtransPersIDtoIDIR[emper.FenvalixPersonID];
                        }
                        else
                        {
                            if (mtransPersIDtoIDIR[emper.FenvalixPersonID] != 0)
                                husbid_for_MR = mtransPersIDtoIDIR[emper.FenvalixPersonID];
                        }
                    }
                }
            }

            //Get IDIRs for husband and wife in new marriage/union  (second pass for persons of unknown sex)
            foreach (EventPersonModel emper in mevent.EventPersons)
            {
                // Persons of other or unknown sex run after all males and females and fill
                // whatever slot is still empty, husband first.
                if (emper.Include && emper.Primary && string.Compare(emper.Sex, "M", false) != 0 && string.Compare(emper.Sex, "F", false) != 0)
                {
                    if (husbid_for_MR == -1)
                    {
                        if (mtransPersIDtoIDIR[emper.FenvalixPersonID] != 0)
                            husbid_for_MR = mtransPersIDtoIDIR[emper.FenvalixPersonID];
                    }
                    else
                    {
                        if (mtransPersIDtoIDIR[emper.FenvalixPersonID] != 0)
                            wifeid_for_MR = mtransPersIDtoIDIR[emper.FenvalixPersonID];
                    }
                }
            }

            // Both slots must be filled; a single partner, or partners whose IDs map to 0, aborts
            // the event.
            if (husbid_for_MR != -1 && wifeid_for_MR != -1)
            {
                // AddMRRec receives the event by ref and fills YYMMDD, which is not used further
                // here.
                MRIDtoUse = AddMRRec(husbid_for_MR, wifeid_for_MR, idsr, ref mevent, ref YYMMDD, true);
                // Preferred marriage updates run only for positive IDs, so other filled values
                // skip them.
                if (husbid_for_MR > 0)
                {
                    UpdateIRPrefMR(MRIDtoUse, husbid_for_MR, false);
                }
                if (wifeid_for_MR > 0)
                {
                    UpdateIRPrefMR(MRIDtoUse, wifeid_for_MR, false);
                }
                // SyncExport is updated only when a marriage key came back.
                if (MRIDtoUse > 0)
                {
                    SyncExport.UpdateMRIN(husbid_for_MR, wifeid_for_MR, MRIDtoUse);
                }
                retValue = MRIDtoUse;
            }
            else
            {
                // The message asks the user to edit the event; the method then returns 0.
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Error, Description = "Could not determine the two partners for the marriage/union." + System.Environment.NewLine + "(Need 2 primary persons, with roles: husband/wife, groom/bride, partner1/partner2, principal1/principal2)" + System.Environment.NewLine + "Edit the Marriage event in the Information Record." + System.Environment.NewLine + "Marriage event aborted.", TechInfo = "", exception = null, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
                retValue = 0;
            }

            return retValue;
        }
        #endregion


        #region Public Methods
        #endregion
    }
}
