/*
 * Manages role lookups and the single "current source" that the data service holds between calls.
 * Roles are read from the data layer and copied into model objects, with the numeric STANDARD flag
 * turned into a bool. SaveRoles then replays the wrapper's removed, added and modified items.
 * CurrentSourceVM is the shared state: the create and load methods clear it and then replace it,
 * CurrentSourceIsChanged inspects it down to each content row, and SaveCurrentSource writes it
 * inside one transaction steered by the SaveFenvalixDBTransaction field. GetSource builds a SOURCE
 * model, either from defaults for a new record or copied from the stored one, and picks the
 * info-record column list by template code.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using System.Windows.Controls;

using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using Fenvalix.AccessSupport;
using System.Linq.Expressions;
using DevExpress.Mvvm;
using DataColumn = System.Data.DataColumn;
using ROLELOOKUP = Fenvalix.Models.ROLELOOKUP;
using SOURCE = Fenvalix.Models.SOURCE;
using REPOSITORY = Fenvalix.Models.REPOSITORY;
using SOURCEFIELDCONTENT = Fenvalix.Models.SOURCEFIELDCONTENT;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// Returns the code of the role matching this description and infotype, inserting a new
        /// role first when none exists and the description is non-empty. A code of 0 and any
        /// exception both come back as null.
        /// </summary>
        public long? SaveRole(string roleDesc, long infotypecode, bool bStandard)
        {
            // The argument is overwritten here, so a role inserted by this method is stored with
            // STANDARD false whatever the caller passed.
            bStandard = false;
            try
            {
                var role = DataSvc.GetDataAccess().GetRoleByDescCodes(roleDesc, infotypecode);
                long? newRoleCode =null;
                if (role == null && !string.IsNullOrEmpty(roleDesc))
                {
                    ROLELOOKUP newRole = new ROLELOOKUP()
                    {
                        ROLEDESCRIPTOR = roleDesc,
                        INFOTYPECODE = infotypecode,
                        STANDARD = bStandard,
                        UPDATEDDATE = (DateTime.Now).ToUniversalTime()
                    };
                    // InsertRole supplies the new code; if it returns 0, the check below turns
                    // that into null.
                    newRoleCode = InsertRole(newRole);
                }
                else 
                {
                    newRoleCode = role.ROLECODE;
                }
                if (newRoleCode == 0) newRoleCode = null;
                return newRoleCode;
            }
            catch (Exception ex)
            {
                // Every failure is logged and reported in a dialog, and the caller gets null
                // exactly as for a zero code.
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("Role description could not be added to the database", "Contact Fenvalix support.", ex.Message, true, null);
                return null;
            }
        }
        // Roles are returned in order of RoleDescriptor, or limited to just roles for one infotype
        public RolesModelVM GetRolesModel(long infotypecode=0)
        {
            List<ROLELOOKUP> rloList = new List<ROLELOOKUP>();
            // The default infotypecode of 0 means all roles, sorted by ROLEDESCRIPTOR. Any other
            // value uses GetRoleByInfoCode, and those rows keep the order that call returns.
            if (infotypecode == 0)
            {
                foreach (DataAccess.ROLELOOKUP rl in DataSvc.GetDataAccess().GetAllRecords<DataAccess.ROLELOOKUP>().OrderBy(item => item.ROLEDESCRIPTOR))
                {
                    // A null ID becomes 0. STANDARD is stored as a number and only 1 maps to true,
                    // so 0 or 2 both give false.
                    ROLELOOKUP rolelookup = new ROLELOOKUP()
                    {
                        ID = rl.ID ?? 0,
                        ROLECODE = rl.ROLECODE,
                        ROLEDESCRIPTOR = rl.ROLEDESCRIPTOR,
                        INFOTYPECODE = rl.INFOTYPECODE,
                        STANDARD = (rl.STANDARD == 1),
                        UPDATEDDATE = rl.UPDATEDDATE
                    };
                    rloList.Add(rolelookup);
                }
            }
            else
            {
                foreach (DataAccess.ROLELOOKUP rl in DataSvc.GetDataAccess().GetRoleByInfoCode(infotypecode))
                {
                    ROLELOOKUP rolelookup = new ROLELOOKUP()
                    {
                        ID = rl.ID ?? 0,
                        ROLECODE = rl.ROLECODE,
                        ROLEDESCRIPTOR = rl.ROLEDESCRIPTOR,
                        INFOTYPECODE = rl.INFOTYPECODE,
                        STANDARD = (rl.STANDARD == 1),
                        UPDATEDDATE = rl.UPDATEDDATE
                    };
                    rloList.Add(rolelookup);
                }
            }
            return new RolesModelVM ( new RolesModel() { Roles = rloList } );
        }
        /// <summary>
        /// Process all the changes made to the collection  
        /// </summary>
        /// <param name="RolesModel"></param>
        public void SaveRoles(RolesModelVM RolesModel)
        {
            // Deletions run first, then additions, then modifications; added and modified items
            // both go through SaveRoleModel, which chooses how to write each one.
            if (RolesModel.Roles.IsChanged)
            {
                foreach (ROLELOOKUPVM item in RolesModel.Roles.RemovedItems)
                {
                    DeleteRole(item.Model.ROLECODE);
                }
                foreach (ROLELOOKUPVM item in RolesModel.Roles.AddedItems)
                {
                    SaveRoleModel(item);
                }
                foreach (ROLELOOKUPVM item in RolesModel.Roles.ModifiedItems)
                {
                    SaveRoleModel(item);
                }
            }
            // Accepting changes runs even when IsChanged was false, marking the wrapper's current
            // state as the saved baseline.
            RolesModel.AcceptChanges();
        }
        /// <summary>
        /// Drops the shared current source, so GetCurrentSource returns null until a source is set,
        /// created or loaded again.
        /// </summary>
        public void ClearCurrentSource()
        {
            CurrentSourceVM = null;
        }
        /// <summary>
        /// True when the source itself, its media links, its content record collection or any
        /// single content row reports a change; false when there is no current source. Rows are
        /// dynamic, so each IsChanged is resolved at run time, and once changed is true the ||
        /// skips reading further rows.
        /// </summary>
        public bool CurrentSourceIsChanged()
        {
            bool changed = false;
            if (CurrentSourceVM != null)
            {
                changed = CurrentSourceVM.IsChanged || CurrentSourceVM.SourceMediaLinks.IsChanged;
                if (CurrentSourceVM.SourceContent != null)
                {
                    changed = changed || CurrentSourceVM.SourceContent.Records.IsChanged;
                    if (CurrentSourceVM.SourceContent.Records.Count > 0)
                    {
                        foreach (dynamic row in CurrentSourceVM.SourceContent.Records)
                        {
                            changed = changed || row.IsChanged;
                        }
                    }
                }
            }
            return changed;
        }

        public SOURCEVM GetCurrentSource()
        {
            return CurrentSourceVM;
        }
        /// <summary>
        /// Set CurrentSource
        /// </summary>
        /// <param name="newSourceVM"></param>
        public void SetCurrentSource(SOURCEVM newSourceVM)
        {
            CurrentSourceVM = newSourceVM;
        }
        /// <summary>
        /// Creates a new CurrentSource for the given source template.
        /// </summary>
        /// <param name="sourceTemplateCode"></param>
        /// <returns>The new CurrentSource, or null when no source template was given</returns>
        public SOURCEVM CreateNewCurrentSource(long? sourceTemplateCode)
        {
            DynDataSet outSourceContent = null;
            // Clearing first means a missing template code leaves CurrentSourceVM null, which is
            // the null return the summary describes.
            ClearCurrentSource();
            // A null code compares false under lifted comparison, so null, 0 and negative codes
            // all take the logging branch.
            if (sourceTemplateCode > 0)
            {
                // CreateNewSourceModel hands back the content data set through its out parameter;
                // it is attached only after the model is wrapped.
                CurrentSourceVM = new SOURCEVM(CreateNewSourceModel(sourceTemplateCode, out outSourceContent));
                CurrentSourceVM.SourceContent = outSourceContent;
                // Default columns come from the planning search-results template group, the same
                // lookup LoadCurrentSource uses.
                CurrentSourceVM.DefaultColumns = this.GetDataAccess().GetTemplateGroupByCode(Constants.PLANNING_SEARCHRESULTS_LIST).DEFAULTCOLUMNS;
            }
            else
            {
                LogUtil.Log("DataService.CreateNewSource:  No source type was specified.", ELogPriority.Information);
            }
            return CurrentSourceVM;
        }

        /// <summary>
        /// Posts a status message, clears the current source and, only when the database is ready,
        /// rebuilds it from LoadSourceModel with its content and default columns. When the database
        /// is not ready it logs the database path and returns null.
        /// </summary>
        public SOURCEVM LoadCurrentSource(long sourceID)
        {
            Messenger.Default.Send(new UserMessage() { Message = "Loading Source Model" });

            DynDataSet outSourceContent = null;
            ClearCurrentSource();
            if (DataSvc.FenvalixDBReady())
            {
                CurrentSourceVM = new SOURCEVM(LoadSourceModel(sourceID, out outSourceContent));
                CurrentSourceVM.SourceContent = outSourceContent;
                CurrentSourceVM.DefaultColumns = this.GetDataAccess().GetTemplateGroupByCode(Constants.PLANNING_SEARCHRESULTS_LIST).DEFAULTCOLUMNS;
            }
            else
            {
                LogUtil.Log("DataService.LoadCurrentSource: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Information);
            }
            return CurrentSourceVM;
        }
        /// <summary>
        /// Saves the current source in one transaction and returns true only when that transaction
        /// is committed. The SaveFenvalixDBTransaction field starts as true, and its value after
        /// relinking and after SaveSourceModel picks the outcome. True commits, false rolls back
        /// with a dialog, and null shows an abort message. Any exception rolls back an open
        /// transaction, resets the field to null, shows an error and returns false.
        /// </summary>
        public bool SaveCurrentSource(long? MergeSrcSourceID = null)
        {
            bool bRetVal = false;
            // Tracks whether the catch block still has a transaction to roll back; each branch
            // that calls CloseTransaction clears it.
            bool bTransactionOpen = false;
            try
            {
                if (CurrentSourceVM != null)
                {
                    SaveFenvalixDBTransaction = true;
                    DataSvc.GetDataAccess().BeginTransaction();
                    bTransactionOpen = true;
                    // Audit fields change only when something was edited. A SOURCEID of 0 or less
                    // marks a new record (GetSource uses -1 for new sources), so the created
                    // fields are set as well.
                    if (CurrentSourceIsChanged())
                    {
                        CurrentSourceVM.UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
                        CurrentSourceVM.UPDATEDDATE = (DateTime.Now).ToUniversalTime();
                        if (CurrentSourceVM.SOURCEID <= 0)
                        {   // Considered a new Source
                            CurrentSourceVM.CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
                            CurrentSourceVM.CREATEDDATE = (DateTime.Now).ToUniversalTime();
                        }
                    }
                    Messenger.Default.Send(new UserMessage() { Message = "Saving Source..." });
                    // Update any links to any merged sources
                    if (MergeSrcSourceID != null)
                    {
                        // The relink result replaces the flag. If it returns false, false ?? true
                        // is false, so the model save below is skipped and the rollback branch
                        // runs.
                        SaveFenvalixDBTransaction = DataSvc.RelinkSourceLinks((long)MergeSrcSourceID, CurrentSourceVM.SOURCEID);
                    }
                    // SaveFenvalixDBTransaction has three states: true commits, false rolls back,
                    // and null means the save was aborted; only true or null let the model save
                    // run.
                    if (SaveFenvalixDBTransaction ?? true)
                    {
                        SaveSourceModel(CurrentSourceVM);
                    }
                    // Worked cases: a flag of true commits and sets bRetVal; a flag of false
                    // closes the transaction with false and tells the user that changes were
                    // restored; a flag of null only reports the abort and logs it.
                    if (SaveFenvalixDBTransaction == null)
                    {
                        Messenger.Default.Send(new UserMessage() { Message = "" });
                        DataSvc.DialogService().ShowInfoMessage("The subject data was not saved.", "Source Save Failure");
                        LogUtil.Log("DataService: Source Save apparently aborted.", ELogPriority.Information);
                    }
                    else if (SaveFenvalixDBTransaction ?? true)
                    {
                        Messenger.Default.Send(new UserMessage() { Message = "Source Saved" });
                        DataSvc.GetDataAccess().CloseTransaction(true);
                        bTransactionOpen = false;
                        LogUtil.Log("DataService: Source Save Committed", ELogPriority.Information);
                        bRetVal = true;
                    }
                    else
                    {
                        Messenger.Default.Send(new UserMessage() { Message = "" });
                        DataSvc.GetDataAccess().CloseTransaction(false);
                        bTransactionOpen = false;
                        DataSvc.DialogService().ShowInfoMessage("The source was not saved, and any items changed in the database were restored.", "Source Save Failure");
                        LogUtil.Log("DataService: Source Save Rolled back.", ELogPriority.Information);
                    }
                    // Resetting to null means the next save starts from a known state rather than
                    // this call's result.
                    SaveFenvalixDBTransaction = null;
                }
                else
                {
                    Messenger.Default.Send(new UserMessage() { Message = "" });
                    LogUtil.Log("DataService.SaveCurrentSource: CurrentSource was null.", ELogPriority.Information);
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                if (bTransactionOpen)
                {
                    DataSvc.GetDataAccess().CloseTransaction(false);
                }
                SaveFenvalixDBTransaction = null;
                Messenger.Default.Send(new UserMessage() { Message = "" });
                DataSvc.DialogService().ShowExceptionMessage("Unable to save source to the database.", "Contact Fenvalix support.", ex.Message, true, null);
            }
            return bRetVal;
        }
        #region SOURCE_Methods
        /// <summary>
        /// Builds a SOURCE model for the given id. A null or non-positive template code falls back
        /// to the template view model's DEFAULTCITETEMPLATE, then to SOURCE_TEMPLATE_REGISTER. A
        /// null or non-positive id gives a new source with SOURCEID -1 and repository 0. Otherwise
        /// the stored record's fields, repository, info records and media links are copied in.
        /// Last, the template code selects which info-record list supplies CustomDocColumns.
        /// </summary>
        private SOURCE GetSource(long? sourceId, long? srcTemplateCode = null)
        {
            SOURCE retval;
            if (srcTemplateCode == null || srcTemplateCode <= 0)
                srcTemplateCode = _TemplateLib.GetTemplateVM().DEFAULTCITETEMPLATE;
            if (srcTemplateCode == null) srcTemplateCode = Constants.SOURCE_TEMPLATE_REGISTER;
            retval = new SOURCE()
            {
                ALTERNATEID = "",
                SOURCELABEL = "",
                SOURCETITLE = "",
                ARTICLETITLE = "",
                COLLECTIONNAME = "",
                SOURCEAUTHORID = null,
                WEBSITEOWNERID = null,
                PUBLISHERID = null,
                SOURCETEMPLATECODE = srcTemplateCode,
                // create an empty repo
                REPOSITORYID = 0,
                URL = "",
                QUICKURL = "",
                BULKCAPTURE = "",
                DETAILOVERRIDE = "",
                REMARKS = "",
                DISPLAYONEDIT = null,
                ACCESSDATE = null,
                USERRATING = 0,
                MEDIATYPEID = null,
                SOURCELOCATION = string.Empty,
                CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                CREATEDDATE = (DateTime.Now).ToUniversalTime(),
                UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                UPDATEDDATE = (DateTime.Now).ToUniversalTime(),
                SourceContentRecs = new List<SOURCEFIELDCONTENT>(),
                SourceMediaLinks = new List<MediaLinkModel>(),
                Tasks = new List<TaskPanelRecord>(),
                InfoRecs = new List<SourceInfoRecListModel>()
            };
            // New sources are marked with -1, the value SaveCurrentSource treats as "not yet
            // stored".
            if (sourceId == null || sourceId <= 0)
            {
                retval.SOURCEID = -1;
                retval.Repository = GetRepository(0);
            }
            else
            {
                // sourceId is known to be non-null and positive here, so the -1 fallback cannot
                // apply.
                retval.SOURCEID = sourceId ?? -1;
                try
                {
                    // If the record is not found, the defaults above stay in place but SOURCEID
                    // keeps the requested id; only an exception sets it back to -1.
                    DataAccess.SOURCE source = DataSvc.GetDataAccess().GetRecord<DataAccess.SOURCE>((long)sourceId);
                    if (source != null)
                    {
                        REPOSITORY repository = GetRepository(source.REPOSITORYID);
                        retval.Repository = repository;
                        retval.ALTERNATEID = source.ALTERNATEID;
                        retval.SOURCELABEL = source.SOURCELABEL;
                        retval.SOURCETITLE = source.SOURCETITLE;
                        retval.ARTICLETITLE = source.ARTICLETITLE;
                        retval.COLLECTIONNAME = source.COLLECTIONNAME;
                        retval.WEBSITEOWNERID = source.WEBSITEOWNERID;
                        retval.SOURCEAUTHORID = source.SOURCEAUTHORID;
                        retval.PUBLISHERID = source.PUBLISHERID;
                        retval.SOURCETEMPLATECODE = source.SOURCETEMPLATECODE;
                        retval.REPOSITORYID = source.REPOSITORYID;
                        retval.URL = source.URL;
                        retval.QUICKURL = source.QUICKURL;
                        retval.BULKCAPTURE = source.BULKCAPTURE;
                        // DETAILOVERRIDE and SOURCELOCATION are turned from null into empty
                        // strings; the other text fields are copied as stored and may be null.
                        retval.DETAILOVERRIDE = source.DETAILOVERRIDE ?? string.Empty;
                        retval.REMARKS = source.REMARKS;
                        retval.DISPLAYONEDIT = source.DISPLAYONEDIT;
                        retval.ACCESSDATE = source.ACCESSDATE;
                        retval.USERRATING = source.USERRATING;
                        retval.MEDIATYPEID = source.MEDIATYPEID;
                        retval.SOURCELOCATION = source.SOURCELOCATION ?? string.Empty;
                        retval.CREATEDBYID = source.CREATEDBYID;
                        retval.CREATEDDATE = source.CREATEDDATE;
                        retval.UPDATEDBYID = source.UPDATEDBYID;
                        retval.UPDATEDDATE = source.UPDATEDDATE;
                        retval.InfoRecs = DataSvc.GetDataAccess().GetInfoRecListForSourceID(retval.SOURCEID);
                    }
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Selected Source citation is missing from the database", "Contact Fenvalix support.", ex.Message, true, null);
                    retval.SOURCEID = -1;
                }
                // Ensure the researcher has the fields of the template selected for Source.
                srcTemplateCode = retval.SOURCETEMPLATECODE;
                // The field set is reset only when this source's template differs from the one
                // _TemplateLib currently holds. After a failed load, the default template chosen
                // above is used.
                if (srcTemplateCode != _TemplateLib.SourceTemplateCode())
                {
                    _TemplateLib.ResetSourceFieldSet(srcTemplateCode);
                }
                FillMediaLinks(retval);
                // DISPLAYONEDIT holds a media id, and the first link whose media matches is
                // flagged. For example, a stored value of 42 with no linked media 42 is cleared to
                // null, so the model never points at a missing link.
                long? iDisplayOnEdit = retval.DISPLAYONEDIT;
                Boolean bFound = false;
                if (iDisplayOnEdit != null)
                {
                    foreach(MediaLinkModel ml in retval.SourceMediaLinks)
                    {
                        if (ml != null && ml.Media != null)
                        {
                            if (ml.Media.MEDIAID == iDisplayOnEdit)
                            {
                                ml.DisplayOnEdit = true;
                                bFound = true;
                                break;
                            }
                        }
                    }
                    if(!bFound)  iDisplayOnEdit = null;
                }
                retval.DISPLAYONEDIT = iDisplayOnEdit;
            }
            long lTemplateFieldID = 0;
            // Each known template code maps to its own info-record list field; any other code,
            // including the fallback register path for unknown templates, uses
            // SOURCE_INFORECS_LIST.
            switch(retval.SOURCETEMPLATECODE)
            {
                case Constants.SOURCE_TEMPLATE_BOOK:
                    lTemplateFieldID = Constants.SOURCE_BOOK_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_CERTIFICATE:
                    lTemplateFieldID = Constants.SOURCE_CERT_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_COMMUNICATIONS:
                    lTemplateFieldID = Constants.SOURCE_COMMS_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_DOCUMENT:
                    lTemplateFieldID = Constants.SOURCE_DOC_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_IMAGE:
                    lTemplateFieldID = Constants.SOURCE_IMAGE_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_JOURNAL:
                    lTemplateFieldID = Constants.SOURCE_JOURNAL_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_NEWSPAPER:
                    lTemplateFieldID = Constants.SOURCE_NEWS_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_REGISTER:
                    lTemplateFieldID = Constants.SOURCE_REG_INFORECS_LIST;
                    break;
                case Constants.SOURCE_TEMPLATE_WEBSITE:
                    lTemplateFieldID = Constants.SOURCE_WEBSITE_INFORECS_LIST;
                    break;
                default:
                    lTemplateFieldID = Constants.SOURCE_INFORECS_LIST; // MEDIATYPE
                    break;
            }
            // srcTemplateCode is the resolved fallback for new sources or the loaded code
            // otherwise; when it is not positive, CustomDocColumns is left unset.
            if (srcTemplateCode > 0)
            {
                // Get list of available columns in the templategroup
                retval.CustomDocColumns = DataSvc.GetCustomColumns(lTemplateFieldID);
            }
            return retval;
        }
        #endregion
    }
}
