/*
 * Adapts the shared GEDCOM data access layer to a target that only imports GEDCOM files containing
 * people. Selected repository and source exports are refused with an information message unless
 * export-only mode is on and at least one person has already been exported. The CSyncExport entry
 * points are refused when the export holds no people. Families with neither spouse get a
 * placeholder individual as spouse 1, and GetIDFromXREF maps cross-reference strings to numeric
 * IDs using per-type caches and maxima.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using Devart.Data.SQLite;
using System.ComponentModel.Design;
using DevExpress.Mvvm;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public class cFTMDataAccess : cGEDCOMDataAccess
    {
        #region constructor
        public cFTMDataAccess(IExtDataService parentService) : base(parentService)
        {
        }
        #endregion constructor

        #region Export Functions
        /// <summary>
        /// Refuses when export-only mode is off or when no people have been exported yet. For
        /// example, ExportOnlyMode true with PeopleExportedCount 0 shows the message and returns
        /// false. Only ExportOnlyMode true with a count of 1 or more reaches the base export.
        /// </summary>
        public override bool ExportSelectedRepository(CRepository udtRepos, TransferObj transferObj, List<MediaRecModel> mediaRecs)
        {
            if (!ExportOnlyMode || PeopleExportedCount == 0)
            {
                _dialogService.ShowInfoMessage("Family Tree Maker only imports GEDCOM files containing people." + Environment.NewLine + "Export people first or consider exporting an information record instead which includes people and sources/repositories."
                                             , "Export Repository");
                return false;
            }
            else
            {
                return base.ExportSelectedRepository(udtRepos, transferObj, mediaRecs);
            }
        }

        /// <summary>
        /// Same gate as ExportSelectedRepository, differing only in the message title.
        /// </summary>
        public override bool ExportSelectedSource(CSource udtSource, TransferObj transferObj, List<MediaRecModel> mediaRecs)
        {
            if (!ExportOnlyMode || PeopleExportedCount == 0)
            {
                _dialogService.ShowInfoMessage("Family Tree Maker only imports GEDCOM files containing people." + Environment.NewLine + "Export people first or consider exporting an information record instead which includes people and sources/repositories."
                                             , "Export Sources");
                return false;
            }
            else
            {
                return base.ExportSelectedSource(udtSource, transferObj, mediaRecs);
            }
        }

        /// <summary>
        /// Gives each family that has neither spouse a placeholder individual. It allocates a
        /// cross-reference through GetINDIXREF with an empty linked ID, links the placeholder back
        /// to the family as a spouse, adds it to GEDFile and stores its reference in SpouseID_1.
        /// Families with at least one spouse are left as they are. Example: a family F4 with both
        /// spouse IDs empty ends with SpouseID_1 set to the new reference, and GEDFile gains an
        /// individual pointing to F4.
        /// </summary>
        protected override void AddParentToParentlessFamilies(List<cGedcomFamRecord> FAMRecords, Int64 IDSR)
        {
            string nP_XREF = "";
            for (int familyCounter = 0; familyCounter < FAMRecords.Count; familyCounter++)
            {
                if (string.IsNullOrEmpty(FAMRecords[familyCounter].SpouseID_1) && string.IsNullOrEmpty(FAMRecords[familyCounter].SpouseID_2))
                {
                    if (mbDocumentExportInProgress)
                    {
                        LogUtil.Log(string.Format("Exporting family with no parents, XREF={0}", FAMRecords[familyCounter].XREF));
                    }

                    CPerson emptyPerson = new CPerson();
                    nP_XREF = this.GetINDIXREF("", 0, emptyPerson).ToString();

                    // The placeholder is created with ID 0 and an empty third argument; only its
                    // cross-reference and its family link are filled in.
                    cGedcomIndividualRecord dummyParent = new cGedcomIndividualRecord(0, nP_XREF, "");
                    dummyParent.Spouses.Add(new cGedcomSpouseToFamilyLink(FAMRecords[familyCounter].XREF));

                    GEDFile.AddIndiRecord(dummyParent);

                    if (mbDocumentExportInProgress)
                    {
                        LogUtil.Log(string.Format("  Added dummy person for spouse #1, XREF={0}", nP_XREF));
                    }
                    FAMRecords[familyCounter].SpouseID_1 = nP_XREF;

                    if (mbDocumentExportInProgress)
                    {
                        LogUtil.Log(string.Format("  Added dummy person for spouse #1, XREF={0}", nP_XREF));
                    }
                }
            }
        }

        /// <summary>
        /// The in-progress flag is set before the people check, so it stays set even when the
        /// export is refused for having no people.
        /// </summary>
        public override bool ExportInformationData(CSyncExport SyncExport)
        {
            mbDocumentExportInProgress = true;
            if (SyncExport.People.Count == 0)
            {
                _dialogService.ShowInfoMessage("Exports to Family Tree Maker must contain people.", "Export Information Record");
                return false;
            }
            else
            {
                return base.ExportInformationData(SyncExport);
            }
        }

        /// <summary>
        /// Shows an information message and returns 0 instead of an ID when the export holds no
        /// people.
        /// </summary>
        public override long ExportRepository(CSyncExport SyncExport, ref cGedcomRepositoryRecord REPOS)
        {
            if (SyncExport.People.Count == 0)
            {
                _dialogService.ShowInfoMessage("Exports to Family Tree Maker must contain people.", "Export Repository");
                return 0;
            }
            else
            {
                return base.ExportRepository(SyncExport, ref REPOS);
            }
        }

        /// <summary>
        /// Same people check as ExportRepository, also returning 0 when the export is refused.
        /// </summary>
        public override long ExportSource(CSyncExport SyncExport, ref cGedcomSourceRecord SOUR)
        {
            if (SyncExport.People.Count == 0)
            {
                _dialogService.ShowInfoMessage("Exports to Family Tree Maker must contain people.", "Export Source");
                return 0;
            }
            else
            {
                return base.ExportSource(SyncExport, ref SOUR);
            }
        }

        #endregion
        #region Parse user's FTM data

        /// <summary>
        /// Uses the same algorithm as cFHDataAccess.GetIDFromXREF: a cached lookup per record type,
        /// with O and M sharing the media cache, then parsing the digits after one leading letter,
        /// or allocating the maximum plus one when they do not parse.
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

                if (char.IsLetter(xref, 0) && (xref.Length > 1))
                {
                    xrefKey = xrefKey.Substring(1);
                }

                if (xrefKey.StartsWith("-"))
                {
                    xrefKey.Remove(0, 1);
                }

                // Example: "S9" with mMaxSOURxref at 4 yields 9 and raises the maximum to 9. "@S@"
                // cannot be parsed, so the else branch gives it 5 when the maximum is 4.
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

            // Empty or minus-prefixed cross-references that are not already cached return -1 here
            // and are never added to a dictionary.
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

            // Caches the new mapping so a repeated lookup for this string takes the early return
            // at the top. The key is new because that lookup missed.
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
        #endregion

        #region Open / Create 
        /// <summary>
        /// Records the path and EFileInterfaceType.FTMClz only when the base open succeeds, so a
        /// failed open leaves the previous values unchanged.
        /// </summary>
        public override bool Open(string afilepath)
        {
            bool success = base.Open(afilepath);
            if (success)
            {
                FilePath = afilepath;
                ExtFileType = EFileInterfaceType.FTMClz;
            }
            return success;
        }
        #endregion
    }
}
