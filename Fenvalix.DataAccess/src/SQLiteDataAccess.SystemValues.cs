/*
 * Reads and writes application settings stored as FIELD/VALUE rows in the SYSTEM table, and builds
 * lists of the distinct sex values found in subject rows and document content. Each getter reads
 * text through GetSystemValue (or GetMasterSystemValue for the master connection) and then parses
 * it. Missing, unparsable or non-positive values fall back to null, None or an empty string, and
 * unparsable numbers are logged. Setters pass text straight to SetSystemValue. SetMediaPath also
 * rewrites stored MEDIA file paths the first time a media folder is chosen, and GetDBVersion
 * retries its read when an exception is thrown.
 */
using Fenvalix.Common;
using Dapper;
using Fenvalix.Models;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ComponentModel.DataAnnotations.Schema;
using System.Windows;



namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns one item per distinct non-null SEX value. ID comes from the bare SUBJECTID
        /// column in a grouped query, so SQLite takes it from one row of each group rather than a
        /// chosen one.
        /// </summary>
        public List<IndexedNameListItem> GetSubjectsSexList()
        {
            string slct = "SELECT s.SUBJECTID as SubjId, s.SEX as Sex FROM " +
            "SUBJECT s WHERE s.SEX IS NOT NULL GROUP BY s.SEX ORDER BY s.SEX;";

            // Dapper's untyped Query yields dynamic rows, so t.SubjId and t.Sex resolve only
            // because they match the SQL aliases.
            List<IndexedNameListItem> lst2 = _ClzConnection.Query(slct).Select(t => new IndexedNameListItem
            {
                ID = t.SubjId,
                Name = t.Sex
            }).ToList();

            return lst2;
        }    

        /// <summary>
        /// Merges sex values stored as document detail content with those on SUBJECT rows into one
        /// list with usage counts, then drops blank entries.
        /// </summary>
        public IEnumerable<ListItemContentModel> GetSexContentList()
        {
            // The lookup must return a record, since its code, labels and priority are copied onto
            // every item built below.
            INFORMATIONTYPE InfoType = GetInformationTypeByCode(Constants.SUBJ_DOC_SEX_INFOTYPECODE);

            // The LEFT JOIN keeps content rows that have no document link, and those count 0.
            // Grouping by VALUE gives one row per distinct text, and DOCUMENTID comes from one row
            // of that group.
            string slct = "SELECT dd.CONTENTID as VALUEID, dd.VALUE as VALUE, sdl.DOCUMENTID AS DOCUMENTID, " +
            "IFNULL(COUNT(sdl.SUBJECTDOCUMENTID),0) as UseCount FROM DOCUMENTDETAILSCONTENT dd " +
            "LEFT JOIN SUBJECTDOCUMENTLINK sdl ON sdl.SUBJECTDOCUMENTID = dd.SUBJECTDOCUMENTID " +
            "WHERE dd.INFOTYPECODE = @IType GROUP BY VALUE ORDER By VALUE;";

            // Items from both queries get LookupID -99 and table type DOCUMENTDETAILSCONTENT.
            // Content items are parented to a document (INFO_REC).
            List<ListItemContentModel> lst =  _ClzConnection.Query(slct, new { IType = InfoType.INFOTYPECODE.ToString() }).Select(t => new ListItemContentModel
            {
                LookupID = -99,
                Text = t.VALUE,
                ParentID = t.DOCUMENTID,
                ParentType = EUsageTableType.INFO_REC,
                InfoTypeCode = InfoType.INFOTYPECODE,
                InfoTypeLabel = InfoType.LABEL,
                ReportingLabel = InfoType.REPORTINGLABEL,
                ReportingPriority = InfoType.REPORTINGPRIORITY,
                IsLookupTableType = false,
                TableType = EContentListTable.DOCUMENTDETAILSCONTENT,
                UseCount = t.UseCount
            }).ToList();
            if(lst == null)
            {
                lst = new List<ListItemContentModel>();
            }
            // Snapshot of the content texts. The merge loop uses it to decide whether a subject
            // value is new or already present.
            List<string> lstValues = new List<string>();
            foreach (ListItemContentModel lmodel in lst)
            {
                lstValues.Add(lmodel.Text);
            }

            // Counts subjects per non-null sex value. Each group also yields one SUBJECTID, used
            // as ParentID with parent type SUBJECT.
            string slct2 = "SELECT s.SUBJECTID as SubjId, s.SEX as Sex, COUNT(*) as UseCount FROM SUBJECT s WHERE " + 
            " s.SEX IS NOT NULL GROUP BY s.SEX ORDER BY s.SEX;";

            List<ListItemContentModel> lst2 = _ClzConnection.Query(slct2).Select(t => new ListItemContentModel
            {
                LookupID = -99,
                Text = t.Sex,
                ParentID = t.SubjId,
                ParentType = EUsageTableType.SUBJECT,
                InfoTypeCode = InfoType.INFOTYPECODE,
                InfoTypeLabel = InfoType.LABEL,
                ReportingLabel = InfoType.REPORTINGLABEL,
                ReportingPriority = InfoType.REPORTINGPRIORITY,
                IsLookupTableType = false,
                TableType = EContentListTable.DOCUMENTDETAILSCONTENT,
                UseCount = t.UseCount
            }).ToList();
            // New values are appended with their subject count. A value already present does not
            // take that count: its content item's UseCount rises by one. For example, content "F"
            // with UseCount 3 and 10 subjects with sex "F" give a single "F" item with UseCount 4.
            if (lst2 != null && lst2.Count > 0)
            {
                foreach (ListItemContentModel lmodel2 in lst2)
                {
                    if (lstValues.Contains(lmodel2.Text) == false)
                    {
                        lst.Add(lmodel2);
                        continue;
                    }
                    else
                    {
                        foreach (ListItemContentModel lmodel in lst)
                        {
                            // String.Compare is case-sensitive here, so "f" and "F" count as
                            // different values, just as in the Contains check above.
                            if(String.Compare(lmodel.Text,lmodel2.Text) == 0)
                            {
                                // UseCount is nullable, and a null count stays null instead of
                                // becoming 1.
                                lmodel.UseCount = (lmodel.UseCount == null) ? null : lmodel.UseCount + 1;
                                break;
                            }
                        }
                        continue;
                    }
                }
            }
            //Remove all empty items
            for (int i = lst.Count - 1; i >= 0; i--)
            {
                // The loop runs backwards so that RemoveAt does not shift items the loop has not
                // visited yet. Blank texts are removed only after the merge, so they were matched
                // and counted first.
                if(string.IsNullOrEmpty(lst[i].Text))
                {
                    lst.RemoveAt(i);
                }
            }

            return lst;
        }

        #region SYSTEM Setting
        /// <summary>
        /// Returns "" both when the connection is not open and when no row has this FIELD, so
        /// callers cannot tell the two apart.
        /// </summary>
        public string GetSystemValue(string fieldstr)
        {
            if (_ClzConnection.State == System.Data.ConnectionState.Open)
            {
                // The anonymous object acts as a WHERE filter on FIELD. If several rows match,
                // only the first one returned is used.
                SYSTEM sv = _ClzConnection.GetList<SYSTEM>(new
                {
                    FIELD = fieldstr
                }).FirstOrDefault();
                if (sv != null)
                {
                    return sv.VALUE.ToString();
                }
                else
                {
                    return "";
                }
            }
            else
            {
                return "";
            }
        }


        /// <summary>
        /// Same lookup as GetSystemValue but against the master database connection, with the same
        /// empty-string results.
        /// </summary>
        public string GetMasterSystemValue(string fieldstr)
        {
            if (_MasterConnection.State == System.Data.ConnectionState.Open)
            {
                SYSTEM sv = _MasterConnection.GetList<SYSTEM>(new
                {
                    FIELD = fieldstr
                }).FirstOrDefault();
                if (sv != null)
                {
                    return sv.VALUE.ToString();
                }
                else
                {
                    return "";
                }
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Makes up to five attempts, pausing one second after each exception. After the fifth
        /// failure it logs, sleeps, leaves the loop and returns -1 instead of throwing. A value
        /// that does not parse returns -1 at once, without retrying.
        /// </summary>
        public int GetDBVersion(Boolean useMaster = false)
        {
            int retryCnt = 0;

            while (retryCnt < 5)
            {
                try
                {
                    string dbVersion = "";
                    if (useMaster == true)
                    {
                        dbVersion = GetMasterSystemValue("DB_VERSION");
                    }
                    else
                    {
                        dbVersion = GetSystemValue("DB_VERSION");
                    }
                    // The stored text "0A" is read as version 0. Any other non-numeric text is
                    // logged and gives -1.
                    if (dbVersion == "0A")
                    {
                        dbVersion = "0";
                    }
                    if (int.TryParse(dbVersion, out int dbNbr))
                    {
                        return dbNbr;
                    }
                    else
                    {
                        LogUtil.Log("Invalid database version number: ", dbVersion, ELogPriority.Error);
                        return -1;
                    }
                }
                catch (Exception ex)
                {
                    retryCnt++;
                    if (retryCnt <= 5)
                    {
                        LogUtil.Log(string.Format("DBVersion check Exception Type: {0}", ex.GetType().ToString()), ELogPriority.Information);
                        // Passes retryCnt - 1, so the first failure is logged with 0.
                        LogUtil.Log(ex.Message, (retryCnt - 1), ELogPriority.Error);
                        System.Threading.Thread.Sleep(1000);
                    }
                    else
                    {
                        LogUtil.LogException(ex);
                        throw ex;
                    }
                }
            }

            return -1;
        }

        /// <summary>
        /// A stored folder that no longer exists is returned as "", so callers never receive a path
        /// that cannot be opened.
        /// </summary>
        public string GetMediaPath()
        {
            string sv = GetSystemValue("MEDIA_ROOT_PATH");
            if (!String.IsNullOrEmpty(sv))
            {
                if (Directory.Exists(sv) == false)
                {
                    sv = "";
                }
            }
            return sv;
        }

        /// <summary>
        /// Reads the old value before storing the new one, because that old value decides whether
        /// this is the first time a media folder is set. A path that does not exist triggers a
        /// warning and is stored as "".
        /// </summary>
        public void SetMediaPath(string path)
        {
            //Round up all the file paths - initially move files that contain "...\" to new path
            string oldpath = GetSystemValue("MEDIA_ROOT_PATH");
            //Check if path is valid...
            if (!String.IsNullOrEmpty(path))
            {
                if (Directory.Exists(path) == false)
                {
                    _DialogService.ShowWarningMessage("File path '" + path + "'" + Environment.NewLine +
                        "does not exist.", "Invalid File Path", null);
                    path = "";
                }
            }
            SetSystemValue("MEDIA_ROOT_PATH", path);
            // Path rewriting runs only on the first change from empty to non-empty. Later changes
            // store the new folder but leave MEDIA records untouched.
            if (String.IsNullOrEmpty(oldpath) && !String.IsNullOrEmpty(path))
            {
                //First time seting the Media folder location
                //If new path is equal to the default location - no files will need to be moved
                //If new path is not the default folder, then all Media links should contain "..." so there 
                //should be no fiels located in the "old location" (default). If files are located in the old location
                //they will not be linked. Link to "new location" instead.
                string oldlocation = Path.GetDirectoryName(_DbPath).TrimEnd(Path.DirectorySeparatorChar) +
                    Path.DirectorySeparatorChar.ToString() + "Media";

                IEnumerable<MEDIA> medialst = GetAllRecords<MEDIA>();
                bool newlocationdiff;
                // The comparison ignores case, so D:\PICS and D:\Pics count as the same folder as
                // the default.
                if (String.Compare(path, oldlocation, true) != 0)
                    newlocationdiff = true;
                else
                    newlocationdiff = false;

                foreach (MEDIA md in medialst)
                {
                    String tmpPath = String.Empty;
                    String tmpOldPath = String.Empty;

                    // Only paths that begin with "..." are relative. The three characters are
                    // stripped and the rest is joined to the new folder. Other paths are left as
                    // they are.
                    if (md.FILEPATH.StartsWith(@"..."))
                    {
                        tmpPath = TextUtils.BuildFilePath(path, md.FILEPATH.Substring(3));
                        // If the file is missing under the new folder and that folder differs from
                        // the default, the default location is tried. The record is still
                        // rewritten to the new folder when neither file exists.
                        if ((File.Exists(tmpPath) == false) && (newlocationdiff == true))
                        {
                            //New location does not have data, but old location is different and may contain data
                            tmpOldPath = TextUtils.BuildFilePath(oldlocation, md.FILEPATH.Substring(3));
                            if (File.Exists(tmpOldPath) == true)
                            {
                                //Point to the old location instead
                                tmpPath = tmpOldPath;
                            }
                        }
                        md.FILEPATH = tmpPath;
                        UpdateRecord<MEDIA>(md);
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern as GetMediaPath: a remembered folder that has since disappeared comes back
        /// as "".
        /// </summary>
        public string GetGedcomExportPath()
        {
            string sv = GetSystemValue("LAST_GEDCOM_EXPORT_PATH");
            if (!String.IsNullOrEmpty(sv))
            {
                if (Directory.Exists(sv) == false)
                {
                    sv = "";
                }
            }
            return sv;
        }

        /// <summary>
        /// Stores the given text unchecked, so an empty or missing folder is saved and then blanked
        /// by the getter when read.
        /// </summary>
        public void SetGedcomExportPath(string path)
        {
            string oldpath = GetSystemValue("LAST_GEDCOM_EXPORT_PATH");
            SetSystemValue("LAST_GEDCOM_EXPORT_PATH", path);
        }

        public string GetExcelExportPath()
        {
            string sv = GetSystemValue("LAST_EXCEL_EXPORT_PATH");
            if (!String.IsNullOrEmpty(sv))
            {
                if (Directory.Exists(sv) == false)
                {
                    sv = "";
                }
            }
            return sv;
        }

        public void SetExcelExportPath(string path)
        {
            string oldpath = GetSystemValue("LAST_EXCEL_EXPORT_PATH");
            SetSystemValue("LAST_EXCEL_EXPORT_PATH", path);
        }

        public string GetJpgExportPath()
        {
            string sv = GetSystemValue("LAST_JPG_EXPORT_PATH");
            if (!String.IsNullOrEmpty(sv))
            {
                if (Directory.Exists(sv) == false)
                {
                    sv = "";
                }
            }
            return sv;
        }

        public void SetJpgExportPath(string path)
        {
            string oldpath = GetSystemValue("LAST_JPG_EXPORT_PATH");
            SetSystemValue("LAST_JPG_EXPORT_PATH", path);
        }

        /// <summary>
        /// Returns null for unset, unparsable or non-positive values, so any positive ID can be
        /// used directly. Only unparsable text is logged.
        /// </summary>
        public long? GetPrimaryExternalID()
        {
            string sv = GetSystemValue("PRIMARY_EXTERNAL_ID");
            if (string.IsNullOrEmpty(sv))
            {
                return null;
            }
            if (long.TryParse(sv, out long primExtFileID))
            {
                if (primExtFileID <= 0)
                {
                    return null;
                }
                else
                {
                    return primExtFileID;
                }
            }
            else
            {
                LogUtil.Log("Invalid Primary External file ID number: ", sv, ELogPriority.Error);
                return null;
            }
        }

        /// <summary>
        /// Same parsing rules as GetPrimaryExternalID, applied to the LAST_EXTERNAL_ID field.
        /// </summary>
        public long? GetLastTransferExternalID()
        {
            string sv = GetSystemValue("LAST_EXTERNAL_ID");
            if (string.IsNullOrEmpty(sv))
            {
                return null;
            }
            if (long.TryParse(sv, out long primExtFileID))
            {
                if (primExtFileID <= 0)
                {
                    return null;
                }
                else
                {
                    return primExtFileID;
                }
            }
            else
            {
                LogUtil.Log("Invalid External file ID number for last transfer: ", sv, ELogPriority.Error);
                return null;
            }
        }

        /// <summary>
        /// Missing, invalid or non-positive values fall back to None. Positive numbers are
        /// cast with no range check, so an unknown number gives an enum value with no name.
        /// </summary>
        public EAltIDHandling GetImportAltID()
        {
            string sv = GetSystemValue("IMPORT_ALTID");
            if (string.IsNullOrEmpty(sv))
            {
                return EAltIDHandling.None;
            }
            if (long.TryParse(sv, out long intValue))
            {
                if (intValue <= 0)
                {
                    return EAltIDHandling.None;
                }
                else
                {
                    return (EAltIDHandling)intValue;
                }
            }
            else
            {
                LogUtil.Log("Invalid Import AltID value: ", sv, ELogPriority.Error);
                return EAltIDHandling.None;
            }
        }

        /// <summary>
        /// Same rules as GetImportAltID: an unknown positive number casts to an enum value with no
        /// name.
        /// </summary>
        public EAltIDHandling GetExportAltID()
        {
            string sv = GetSystemValue("EXPORT_ALTID");
            if (string.IsNullOrEmpty(sv))
            {
                return EAltIDHandling.None;
            }
            if (long.TryParse(sv, out long intValue))
            {
                if (intValue <= 0)
                {
                    return EAltIDHandling.None;
                }
                else
                {
                    return (EAltIDHandling)intValue;
                }
            }
            else
            {
                LogUtil.Log("Invalid External file ID number for last transfer: ", sv, ELogPriority.Error);
                return EAltIDHandling.None;
            }
        }

        /// <summary>
        /// Null means the setting was never stored. Only "true" in any letter case gives true, so
        /// text such as "1" or "yes" gives false.
        /// </summary>
        public bool? GetExportUIDs()
        {
            string sv = GetSystemValue("EXPORT_UID");
            if (string.IsNullOrEmpty(sv))
            {
                return null;
            }
            if (string.Compare(sv, "true", true) == 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Null for unset, unparsable or non-positive values. Only the unparsable case is logged.
        /// </summary>
        public long? GetLastInfoRecID()
        {
            string sv = GetSystemValue("LAST_INFO_REC_ID");
            if (string.IsNullOrEmpty(sv))
            {
                return null;
            }
            if (long.TryParse(sv, out long lastInfoRecID))
            {
                if (lastInfoRecID <= 0)
                {
                    return null;
                }
                else
                {
                    return lastInfoRecID;
                }
            }
            else
            {
                LogUtil.Log("Invalid Last Info Record ID number: ", sv, ELogPriority.Error);
                return null;
            }
        }

        /// <summary>
        /// An unset field gives a new, empty Favorites object. Otherwise the stored text is
        /// deserialized.
        /// </summary>
        public Favorites GetFavorites()
        {
            string sv = GetSystemValue("FAVORITES");
            if (string.IsNullOrEmpty(sv))
            {
                return new Favorites();
            }
            return (Favorites)Serializer.Deserialize<Favorites>(sv);
        }

        /// <summary>
        /// Expects the yyyy-MM-dd text written by SetDBDate and reads the digits at positions 0–3,
        /// 5–6 and 8–9. Text shorter than 10 characters shows an error, is logged and yields a
        /// fixed fallback date. Non-digits at those positions make int.Parse throw.
        /// </summary>
        public DateTime GetDBDate()
        {
            string sv = GetSystemValue("DB_DATE");
            if (sv.Length < 10)
            {
                _DialogService.ShowErrorMessage("Invalid database date found.", "Update Failure", null);
                LogUtil.Log("Invalid database date found: ", sv, ELogPriority.Error);
                return new DateTime(2000, 1, 1);
            }
            int nYear = int.Parse(sv.Substring(0, 4));
            int nMonth = int.Parse(sv.Substring(5, 2));
            int nDay = int.Parse(sv.Substring(8, 2));
            return new DateTime(nYear, nMonth, nDay);
        }

        public void SetDBDate(DateTime dateTime)
        {
            // Written in the exact layout that GetDBDate slices apart, so the two must change
            // together.
            string modDate = dateTime.ToString("yyyy-MM-dd");
            LogUtil.Log("Database version dated as " + modDate, ELogPriority.Information);
            SetSystemValue("DB_DATE", modDate);
        }

        /// <summary>
        /// Stores the text as given. GetPrimaryExternalID later turns empty, unparsable or
        /// non-positive text into null.
        /// </summary>
        public void SetPrimaryExternalID(string lastID)
        {
            SetSystemValue("PRIMARY_EXTERNAL_ID", lastID);
        }

        public void SetLastTransferExternalID(string extID)
        {
            SetSystemValue("LAST_EXTERNAL_ID", extID);
        }

        public void SetImportAltID(EAltIDHandling importAltID)
        {
            // Stored as the enum's integer text, which GetImportAltID parses back. A value of zero
            // or less reads back as None.
            SetSystemValue("IMPORT_ALTID", ((int)importAltID).ToString());
        }

        #endregion
    }
}
