/*
 * Copies one source record from an external file into the current database and returns the local
 * ID it ends up with. A per-ID transfer table, _sourceTransfers, remembers which external sources
 * were already saved, so repeated requests return the stored ID instead of writing again. Fenvalix
 * 2 files are handled as SOURCE rows whose foreign keys are remapped through the repository,
 * media, list value and researcher transfers. Other file types are read as an external source
 * object whose values are poured into the fields of a source view model built for its template.
 * Newly created records get a sync link to the external ID, and any exception ends with a logged,
 * non-critical message and a null result.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Devart.Data.SQLite;
using Dapper;


namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {
        #region Transfer Sources

        /// <summary>
        /// Returns the local source ID for external source ID, or null when the source is invalid,
        /// was not saved, or an exception occurs. When existingID has a value, that local record is
        /// updated; otherwise a new one is created. rules is read only outside the Fenvalix 2
        /// branch, where it decides whether the repository is carried over.
        /// </summary>
        private long? XferInSources(long ID, long? existingID, TransferRules rules)
        {
            bool flag1 = false;
            try
            {
                // The dictionary indexer throws if ID has no entry, which lands in the catch block
                // and yields null, so the ID must already be registered in XferDict.
                TransferObj currentItem = _sourceTransfers.XferDict[ID];
                // A null entry makes the lifted comparison false, so only an entry with a positive
                // CurrentID that was marked saved returns early.
                if (currentItem?.CurrentID > 0 && currentItem.WasSaved)
                {
                    return currentItem.CurrentID;
                }

                // Fenvalix 2 files carry SOURCE rows that are copied directly; every other file type
                // goes through the external source object and its template fields.
                if ((_fileType == EFileInterfaceType.Fenvalix2File) && _fenvalix2DataService != null)
                {
                    SOURCE row = _fenvalix2DataService.GetFenvalixEntity<SOURCE>(ID);
                    // A missing or zero template code is rejected: the user sees an error, nothing
                    // is written and the result is null.
                    if (row == null || row.SOURCETEMPLATECODE == null || (row.SOURCETEMPLATECODE == 0))
                    {
                        LogUtil.Log("XFerInSource: Missing source or source type", ELogPriority.Warning);
                        _dialogService.ShowErrorMessage(
                            "A source is missing a source type designation in the external file.",
                            "Error Reading External Source");
                        return null;
                    }

                    if (row.REPOSITORYID != null && row.REPOSITORYID > 0)
                    {
                        long extRepositoryID = (long)row.REPOSITORYID;
                        // GetCurrentID gives -1 for a repository not yet transferred; in that case
                        // the repository is transferred now and its new local ID is used.
                        row.REPOSITORYID = _repositoryTransfers.GetCurrentID(extRepositoryID);
                        if (row.REPOSITORYID == -1)
                            row.REPOSITORYID = XferInRepositories(extRepositoryID, null);
                    }
                    if (row.DISPLAYONEDIT != null && (row.DISPLAYONEDIT > 0))
                        row.DISPLAYONEDIT = XferInMedia((long) row.DISPLAYONEDIT, null);
                    if (row.PUBLISHERID != null && (row.PUBLISHERID > 0))
                        row.PUBLISHERID = XferInListValue((long) row.PUBLISHERID, 0);
                    if (row.SOURCEAUTHORID != null && (row.SOURCEAUTHORID > 0))
                        row.SOURCEAUTHORID = XferInListValue((long) row.SOURCEAUTHORID, 0);
                    if (row.MEDIATYPEID != null && (row.MEDIATYPEID > 0))
                        row.MEDIATYPEID = XferInListValue((long) row.MEDIATYPEID, 0);
                    if (row.WEBSITEOWNERID != null && (row.WEBSITEOWNERID > 0))
                        row.WEBSITEOWNERID = XferInListValue((long) row.WEBSITEOWNERID, 0);
                    // Researcher IDs are checked only for null, so a zero value is still passed to
                    // XferInResearcher.
                    if (row.UPDATEDBYID != null)
                        row.UPDATEDBYID = XferInResearcher((long) row.UPDATEDBYID);
                    if (row.CREATEDBYID != null)
                        row.CREATEDBYID = XferInResearcher((long) row.CREATEDBYID);
                    if (existingID.HasValue)
                    {
                        // The row is written under the caller's local ID, so no sync link is added
                        // on this path.
                        row.SOURCEID = existingID;
                        _dataService.UpdateFenvalixEntity(row);
                    }
                    else
                    {
                        // Zero marks "not added", so the check after this block fails unless
                        // AddFenvalixEntity returns a positive ID.
                        existingID = 0;
                        if (row.SOURCEID > 0)
                        {
                            // SOURCEID is cleared so the add assigns a new local key. Example: ID
                            // 57 with a positive SOURCEID, AddFenvalixEntity returns 812, a sync
                            // link ties 812 to the text "57", and the method returns 812. A null
                            // or zero SOURCEID skips the add and the method returns null.
                            row.SOURCEID = null;
                            existingID = _dataService.AddFenvalixEntity(row);
                            if (existingID != null)
                                _sourceTransfers.UpdateID(ID, AddNewExtSyncLink((long) existingID, ESyncType.Source,
                                    ID.ToString(), ID.ToString(), "", "", "", ""));
                        }
                    }

                    // Success needs a positive local ID; on the update path that is the caller's
                    // existingID, so updating with zero or a negative ID reports failure.
                    flag1 = row != null && existingID > 0;
                }
                else
                {
                    // The external store is queried with the ID as text, and the template code it
                    // carries selects the field layout of the view model.
                    CSource currentObj = _ExtDBAccess.GetSourceBySrcID(ID.ToString());
                    // When existingID is null, -1 is passed as the source ID.
                    SOURCEVM fenvalixSource =
                        _dataService.GetSource(existingID ?? -1, currentObj.TemplateCode, EEditorContext.Transfer);
                    if (fenvalixSource != null)
                    {
                        long loc = existingID ?? -1;
                        foreach (SOURCEFIELDCONTENTVM s in fenvalixSource.SourceContentRecs)
                        {
                            var fieldID = s.FIELDID;
                            // Without an existing record every field is written with field ID -1
                            // instead of its stored FIELDID. Example: existingID null gives loc -1
                            // for all fields, while existingID 812 keeps each FIELDID.
                            if (loc < 0) fieldID = -1;
                            long infoTypeCode = s.INFOTYPECODE;
                            // All values go into the first record of SourceContent; it is dynamic,
                            // so member mismatches surface only at run time.
                            dynamic newitem = fenvalixSource.SourceContent.Records[0];
                            // Info type codes not listed here leave their field untouched.
                            switch (infoTypeCode)
                            {
                                case Constants.SOURCE_TITLE_INFOTYPECODE: // Source Title
                                    _dataService.AddValueToSourceContentData(fieldID, currentObj.SourceTitle,
                                        Constants.SOURCE_TITLE_INFOTYPECODE, fenvalixSource.SourceContentRecs, newitem);
                                    break;
                                case Constants.SOURCE_LABEL_INFOTYPECODE: // Source Label
                                    _dataService.AddValueToSourceContentData(fieldID, currentObj.SourceLabel,
                                        Constants.SOURCE_LABEL_INFOTYPECODE, fenvalixSource.SourceContentRecs, newitem);
                                    break;
                                case Constants.SOURCE_ARTICLETITLE_INFOTYPECODE: // Article Title
                                    _dataService.AddValueToSourceContentData(fieldID, currentObj.ArticleTitle,
                                        Constants.SOURCE_ARTICLETITLE_INFOTYPECODE, fenvalixSource.SourceContentRecs, newitem);
                                    break;
                                case Constants.SOURCE_AUTHORID_INFOTYPECODE: // Author
                                    _dataService.AddValueToSourceContentData(fieldID, currentObj.tAuthor,
                                        Constants.SOURCE_AUTHORID_INFOTYPECODE, fenvalixSource.SourceContentRecs, newitem);
                                    break;
                                case Constants.SOURCE_PUBLISHERID_INFOTYPECODE: // Publisher
                                    _dataService.AddValueToSourceContentData(fieldID, currentObj.tPublisher,
                                        Constants.SOURCE_PUBLISHERID_INFOTYPECODE, fenvalixSource.SourceContentRecs, newitem);
                                    break;
                                case Constants.SOURCE_SOURCELOCATION_INFOTYPECODE: // File As
                                    _dataService.AddValueToSourceContentData(fieldID, currentObj.FilingRef,
                                        Constants.SOURCE_SOURCELOCATION_INFOTYPECODE, fenvalixSource.SourceContentRecs, newitem);
                                    break;
                                case Constants.SOURCE_SRCCALLNUM_INFOTYPECODE: // Source Call Num
                                    _dataService.AddValueToSourceContentData(fieldID, currentObj.SrcCallNum,
                                        Constants.SOURCE_SRCCALLNUM_INFOTYPECODE, fenvalixSource.SourceContentRecs, newitem);
                                    break;
                                case Constants.SOURCE_SRCURL_INFOTYPECODE: // URL
                                    _dataService.AddValueToSourceContentData(fieldID, currentObj.URL, Constants.SOURCE_SRCURL_INFOTYPECODE,
                                        fenvalixSource.SourceContentRecs, newitem);
                                    break;
                                case Constants.SOURCE_QUICKCAPTUREURL_INFOTYPECODE: // QuickURL
                                    // The quick capture field is filled from the same URL as the
                                    // regular URL field.
                                    _dataService.AddValueToSourceContentData(fieldID, currentObj.URL,
                                        Constants.SOURCE_QUICKCAPTUREURL_INFOTYPECODE, fenvalixSource.SourceContentRecs, newitem);
                                    break;
                                case Constants.SOURCE_BULKCAPTURE_INFOTYPECODE: // AlwaysCapture
                                    _dataService.AddValueToSourceContentData(fieldID, currentObj.BulkCapture,
                                        Constants.SOURCE_BULKCAPTURE_INFOTYPECODE, fenvalixSource.SourceContentRecs, newitem);
                                    break;
                                case Constants.SOURCE_SRCNOTE_INFOTYPECODE: // SrcNote
                                    _dataService.AddValueToSourceContentData(fieldID, currentObj.SrcNote,
                                        Constants.SOURCE_SRCNOTE_INFOTYPECODE, fenvalixSource.SourceContentRecs, newitem);
                                    break;
                            }
                        }

                        // The repository is carried over only when the external source names one
                        // and the rules ask for repositories; otherwise REPOSITORYID is set to
                        // null.
                        if (!String.IsNullOrEmpty(currentObj.tRepository) && rules.AlwaysIncludeReposForSources)
                        {
                            // As in the Fenvalix 2 branch, -1 from GetCurrentID triggers a
                            // transfer of the repository identified by IDAR.
                            fenvalixSource.REPOSITORYID = _repositoryTransfers.GetCurrentID(currentObj.IDAR);
                            if (fenvalixSource.REPOSITORYID == -1)
                                fenvalixSource.REPOSITORYID = XferInRepositories(currentObj.IDAR, null);
                            fenvalixSource.Repository = _dataService.GetRepositoryVM(fenvalixSource.REPOSITORYID);
                        }
                        else
                        {
                            fenvalixSource.REPOSITORYID = null;
                        }

                        fenvalixSource.URL = currentObj.URL;
                        fenvalixSource.QUICKURL = currentObj.URL;
                        fenvalixSource.BULKCAPTURE = currentObj.BulkCapture;
                        fenvalixSource.REMARKS = currentObj.SrcNote;
                        // Both researcher fields are set to the current researcher rather than
                        // taken from the external file.
                        fenvalixSource.UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                        fenvalixSource.CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID;
                        // A null existingID fails this lifted comparison and goes to the create
                        // path.
                        if (existingID > 0)
                            _dataService.SaveSourceModel(fenvalixSource, EEditorContext.Source);
                        else
                        {
                            // As in the Fenvalix 2 branch, zero stands for "not saved" until
                            // SaveSourceModel assigns a positive SOURCEID.
                            existingID = 0;
                            // A non-positive external ID is not saved, leaving existingID at 0 and
                            // the result null.
                            if (ID > 0)
                            {
                                _dataService.SaveSourceModel(fenvalixSource, EEditorContext.Source);
                                // SOURCEID is read back after the save as the new local ID; if it
                                // is not positive, no sync link is added.
                                existingID = fenvalixSource.SOURCEID;
                                if (existingID > 0)
                                    _sourceTransfers.UpdateID(ID, AddNewExtSyncLink((long) existingID, ESyncType.Source,
                                        ID.ToString(), ID.ToString(), "", "", "", ""));
                            }
                        }
                    }

                    // Success is judged by the view model's SOURCEID, while the value returned is
                    // existingID.
                    flag1 = fenvalixSource != null && fenvalixSource.SOURCEID > 0;
                }

                // Recording the outcome on the transfer entry lets a later call for the same ID
                // return at the top once its CurrentID is positive.
                currentItem.WasSaved = flag1;
                return flag1 ? existingID : null;
            }
            catch (Exception e)
            {
                // Any failure, including a missing XferDict entry, is logged and shown as
                // non-critical, and the null result tells the caller the source was not
                // transferred.
                LogUtil.LogException(e);
                _dialogService.ShowNonCriticalExceptionMessage(
                    "An error occurred while transferring Source records.",
                    "Click Continue to restore original database.", e.Message);
                return null;
            }
        }
        #endregion
    }
}
