/*
 * Fills the source, repository and subject grid lists and builds source and subject lists for
 * reports, all read through _SQLiteDataAccess. Each Refresh method clears its shared grid
 * property, rebuilds it only when FenvalixDBReady() holds, and then raises ListDataUpdated so
 * listeners can re-read the list through getters such as GetRepositoryGridList and
 * GetSubjGridList. Refresh methods sort SQLite errors by error code into a user dialog; any other
 * exception gets its own message. A primary file ID above zero is passed to the data access layer
 * as an extra filter. Subjects linked to a document can be enriched with an age text, a role and a
 * built display column.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Security.Cryptography;


namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {

        #region SQLite

        #region Source functions
        /// <summary>
        /// Rebuilds SourceGridListItems for one source template code, or for every source when the
        /// code is null or Constants.ALL_SOURCES. Each path, success or failure, ends by raising
        /// ListDataUpdated exactly once. On failure, listeners find SourceGridListItems null.
        /// </summary>
        public void RefreshSourceList(long? sourceTemplateCode, EListControlTypes currentListType, long? primaryFileID)
        {
            // The list is cleared first. If the database is not ready, or a query throws,
            // listeners still get the event and see null rather than the previous list.
            SourceGridListItems = null;
            try
            {
                if (FenvalixDBReady())
                {
                    // A null code is checked before the cast, because casting a null long? to long
                    // would throw.
                    if (sourceTemplateCode != null && (long)sourceTemplateCode != Constants.ALL_SOURCES)
                    {
                        // Assume any "standard" builtin source types are less than some extremely high number
                        // 96511117867637844 is a Global/All SourceType, We do not customize this code "code number"; if Sources tagged with this code are read
                        // by ICL, they are ignored, nay unsed, it is just an override number allowing Fenvalix to be able to see all sources.
                        if(primaryFileID==null || primaryFileID <= 0)
                            SourceGridListItems = new ObservableCollection<SourceListItemModel>(_SQLiteDataAccess.GetSourceListModels((long)sourceTemplateCode).ToList());
                        else   // Pulling out only records not involved in hierarchical with selected primary file 
                            SourceGridListItems = new ObservableCollection<SourceListItemModel>(_SQLiteDataAccess.GetSourceListModels((long)sourceTemplateCode, (long)primaryFileID).ToList()); 
                    }
                    else
                    {
                        // In the all-sources branch, the first row returned is dropped before the
                        // list is shown. If the query returns no rows, RemoveAt(0) throws
                        // ArgumentOutOfRangeException, and the general catch below handles it.
                        if (primaryFileID == null || primaryFileID <= 0)
                        {
                            List<SourceListItemModel> tmp = _SQLiteDataAccess.GetSourceListModels(null).ToList();
                            tmp.RemoveAt(0);
                            SourceGridListItems = new ObservableCollection<SourceListItemModel>(tmp);
                        }
                        else
                        {
                            List<SourceListItemModel> tmp = _SQLiteDataAccess.GetSourceListModels(null, (long)primaryFileID).ToList();
                            tmp.RemoveAt(0);
                            SourceGridListItems = new ObservableCollection<SourceListItemModel>(tmp);
                        }
                    }
                }
            }
            catch (Devart.Data.SQLite.SQLiteException se)
            {
                // The error code is logged as well so the log shows which SQLite condition
                // occurred. The switch below only decides what the user is told.
                LogUtil.LogException(se, se.ErrorCode.ToString());

                // Recursive, Busy, Locked and ReadOnly share one "file is blocked" message. MisUse
                // is only logged, with no dialog. Every other code gets the generic retrieval
                // message.
                switch (se.ErrorCode)
                {
                    case Devart.Data.SQLite.SQLiteErrorCode.Recursive:
                    case Devart.Data.SQLite.SQLiteErrorCode.Busy:
                    case Devart.Data.SQLite.SQLiteErrorCode.Locked:
                    case Devart.Data.SQLite.SQLiteErrorCode.ReadOnly:
                        _dialogService.ShowExceptionMessage("Something is preventing Fenvalix from reading the database file.", "Try again, restart Fenvalix or restart your computer. Send report to Fenvalix report.", se.Message);
                        break;
                    case Devart.Data.SQLite.SQLiteErrorCode.MisUse:
                        break;
                    default:
                        _dialogService.ShowExceptionMessage("Unable to retrieve Source records from the database", "Contact Fenvalix support.", se.Message);
                        break;
                }
                // The list is cleared again here, so a partially built state is never left behind
                // before listeners are told.
                SourceGridListItems = null;
                ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.SourceManagement, UpdatedListType = currentListType, TemplateCode = -1, TemplateGroupCode = sourceTemplateCode.GetValueOrDefault() });
                return;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _dialogService.ShowExceptionMessage("Selected Source Type is missing from the database", "Contact Fenvalix support.  Database may be corrupt.", e.Message);
                SourceGridListItems = null;
                ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.SourceManagement, UpdatedListType = currentListType, TemplateCode = -1, TemplateGroupCode = sourceTemplateCode.GetValueOrDefault() });
                return;
            }
            // This is the success path, reached also when FenvalixDBReady() is false. In that case
            // listeners read a null list. TemplateGroupCode carries the template code, or 0 when
            // it was null.
            ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.SourceManagement, UpdatedListType = currentListType, TemplateCode = -1, TemplateGroupCode = sourceTemplateCode.GetValueOrDefault() });
        }
        #endregion // Source functions

        #region Repository functions

        /// <summary>
        /// Returns the cached list as set by the last RefreshRepositoryGridList call. It is null
        /// before the first refresh and after any failed one.
        /// </summary>
        public ObservableCollection<ReposListItemModel> GetRepositoryGridList()
        {
            return RepositoryListItems;
        }
        /// <summary>
        /// Rebuilds RepositoryListItems with the same clear, load, notify pattern and error
        /// handling as RefreshSourceList. The event always carries TemplateGroupCode 0, because
        /// repositories have no template grouping.
        /// </summary>
        public void RefreshRepositoryGridList(EListControlTypes currentListType)
        {
            RepositoryListItems = null;
            try
            {
                if (FenvalixDBReady())
                {
                    // drop the dummy record, thats never supposed to be called into the list for xreferences when building Subj/Doc relationships...
                    List<ReposListItemModel> tmp = _SQLiteDataAccess.GetRepositoryListModels().ToList();
                    // The first row is always removed. An empty result makes RemoveAt(0) throw,
                    // which lands in the general catch and shows the repository error dialog.
                    tmp.RemoveAt(0);
                    RepositoryListItems = new ObservableCollection<ReposListItemModel>(tmp);
                }
            }
            catch (Devart.Data.SQLite.SQLiteException se)
            {
                LogUtil.LogException(se, se.ErrorCode.ToString());

                switch (se.ErrorCode)
                {
                    case Devart.Data.SQLite.SQLiteErrorCode.Recursive:
                    case Devart.Data.SQLite.SQLiteErrorCode.Busy:
                    case Devart.Data.SQLite.SQLiteErrorCode.Locked:
                    case Devart.Data.SQLite.SQLiteErrorCode.ReadOnly:
                        _dialogService.ShowExceptionMessage("Something is preventing Fenvalix from reading the database file.", "Try again, restart Fenvalix or restart your computer. Send report to Fenvalix report.", se.Message);
                        break;
                    case Devart.Data.SQLite.SQLiteErrorCode.MisUse:
                        break;
                    default:
                        _dialogService.ShowExceptionMessage("Error retrieving the list of repositories.", "Contact Fenvalix support.", se.Message);
                        break;
                }
                RepositoryListItems = null;
                ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.RepositoryManagement, UpdatedListType = currentListType, TemplateCode = -1, TemplateGroupCode = 0 });
                return;
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _dialogService.ShowExceptionMessage("Error retrieving the list of repositories.", "Contact Fenvalix support. ", e.Message);
                RepositoryListItems = null;
                ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.RepositoryManagement, UpdatedListType = currentListType, TemplateCode = -1, TemplateGroupCode = 0 });
                return;
            }
            ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.RepositoryManagement, UpdatedListType = currentListType, TemplateCode = -1, TemplateGroupCode = 0 });
        }
        #endregion // Repository functions

        /// <summary>
        /// Builds a source list for reports without touching SourceGridListItems and without
        /// raising events. Exceptions from the data access call are not caught here, so they pass
        /// to the caller. The template code is passed through unchanged, including null or
        /// Constants.ALL_SOURCES.
        /// </summary>
        public ObservableCollection<SourceListItemModel> GetReportSourceListItems(long? sourceTemplateCode, bool sortByName)
        {
            ObservableCollection<SourceListItemModel> SourceListItems = null;

            IEnumerable<SourceListItemModel> reportSourceRecords = _SQLiteDataAccess.GetSourceListModels(sourceTemplateCode);
            List<SourceListItemModel> ReportSourceList = new List<SourceListItemModel>();
            List<SourceListItemModel> ReportSourceList2 = null;

            if (reportSourceRecords != null)
            {
                ReportSourceList = reportSourceRecords.ToList();

                // Unlike the grid refresh, the first row is dropped here only when one exists, so
                // an empty result just yields an empty collection.
                if (ReportSourceList.Count > 0)
                    ReportSourceList.RemoveAt(0);

                // The sort happens after the drop, so the dropped row is the first one from the
                // query, not the first by label. Example: rows [A, C, B] become [C, B], then [B,
                // C] after sorting by SOURCELABEL.
                if (sortByName == true)
                    ReportSourceList2 = ReportSourceList.OrderBy(s => s.SOURCELABEL).ToList();
            }

            // If the query returned null, ReportSourceList2 stays null. The null check here
            // therefore sends that case to the empty ReportSourceList, even when sorting was
            // requested.
            if (sortByName == true && reportSourceRecords != null)
                SourceListItems = new ObservableCollection<SourceListItemModel>(ReportSourceList2);
            else
                SourceListItems = new ObservableCollection<SourceListItemModel>(ReportSourceList);

            
            return SourceListItems;
        }
        #region Subj/Doc functions
        /// <summary>
        /// Returns the cached subject grid list set by RefreshSubjectsList. It is not reloaded on
        /// access.
        /// </summary>
        public ObservableCollection<SubjListItemModel> GetSubjGridList()
        {
            return SubjGridListItems;
        }

        /// <summary>
        /// Reads link rows that match both the subject ID in column SUBJECTID and the document ID
        /// in column DOCUMENTID. A null result becomes an empty list, so callers never need a null
        /// check.
        /// </summary>
        public List<SUBJECTDOCUMENTLINK> GetSubjDocLinkList(long subjectID, long documentID)
        {
            IEnumerable<SUBJECTDOCUMENTLINK> subjDocLinkRecords = _SQLiteDataAccess.GetFilteredRecords<SUBJECTDOCUMENTLINK>(subjectID, "SUBJECTID", documentID, "DOCUMENTID");
            if (subjDocLinkRecords != null)
                return subjDocLinkRecords.ToList();
            else
                return new List<SUBJECTDOCUMENTLINK>();
        }
       
        /// <summary>
        /// Returns the first subject model for the ID, or null when the query returns null or no
        /// rows.
        /// </summary>
        public SubjListItemModel GetSubjListItem(long subjectID)
        {
            IEnumerable<SubjListItemModel> subjListItemItems = _SQLiteDataAccess.GetSubjectListModelsByID(subjectID);

            if (subjListItemItems != null)
            {
                List<SubjListItemModel> tmpSLI = subjListItemItems.ToList();

                if (tmpSLI != null && tmpSLI.Count > 0)
                {
                    return tmpSLI[0];
                }
            }
            return null;
        }

        /// <summary>
        /// Loads subjects for one subject type, or with no type filter when subjectType is null,
        /// and returns them without storing them. On success it raises no event and leaves
        /// SubjGridListItems untouched, so the caller must do both. If the database is not ready,
        /// the empty collection created first is returned.
        /// </summary>
        public ObservableCollection<SubjListItemModel> BuildSubjectsList(int? subjectType, EListControlTypes currentListType, long? primaryLinkfileID)
        {
            ObservableCollection<SubjListItemModel> SubjListItems = new ObservableCollection<SubjListItemModel>();
            try
            {
                if (FenvalixDBReady())
                {
                    if (subjectType != null)
                    {
                        // A missing or non-positive primary file ID means no file filter. Only IDs
                        // above zero use the two-argument overload.
                        if (primaryLinkfileID == null || primaryLinkfileID <= 0)
                        {
                            SubjListItems = new ObservableCollection<SubjListItemModel>(_SQLiteDataAccess.GetSubjectListModels((int)subjectType).ToList());
                        }
                        else
                        {
                            SubjListItems = new ObservableCollection<SubjListItemModel>(_SQLiteDataAccess.GetSubjectListModels((int)subjectType, (long)primaryLinkfileID).ToList());
                        }
                    }
                    else
                    {
                        // With no subject type, the null and file ID overloads are passed straight
                        // to the collection constructor without ToList.
                        if (primaryLinkfileID == null || primaryLinkfileID <= 0)
                        {
                            SubjListItems = new ObservableCollection<SubjListItemModel>(_SQLiteDataAccess.GetSubjectListModels(null));
                        }
                        else
                        {
                            SubjListItems = new ObservableCollection<SubjListItemModel>(_SQLiteDataAccess.GetSubjectListModels((long)primaryLinkfileID));
                        }
                    }
                }
            }
            catch (Devart.Data.SQLite.SQLiteException se)
            {
                LogUtil.LogException(se, se.ErrorCode.ToString());

                switch (se.ErrorCode)
                {
                    case Devart.Data.SQLite.SQLiteErrorCode.Recursive:
                    case Devart.Data.SQLite.SQLiteErrorCode.Busy:
                    case Devart.Data.SQLite.SQLiteErrorCode.Locked:
                    case Devart.Data.SQLite.SQLiteErrorCode.ReadOnly:
                        _dialogService.ShowExceptionMessage("Something is preventing Fenvalix from reading the database file.", "Try again, restart Fenvalix or restart your computer. Send report to Fenvalix report.", se.Message);
                        break;
                    case Devart.Data.SQLite.SQLiteErrorCode.MisUse:
                        break;
                    default:
                        _dialogService.ShowExceptionMessage("Unable to retrieve Subject records from the database", "Contact Fenvalix support.", se.Message);
                        break;
                }
                // On error this method itself clears SubjGridListItems and raises ListDataUpdated.
                // When called from RefreshSubjectsList, the caller then stores the returned empty
                // collection and raises the event a second time.
                SubjGridListItems = null;
                ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.SubjectManagement, UpdatedListType = currentListType, TemplateCode = -1, TemplateGroupCode = subjectType.GetValueOrDefault() });
                return new ObservableCollection<SubjListItemModel>();
            }
            catch (Exception e)
            {
                LogUtil.LogException(e);
                _dialogService.ShowExceptionMessage("Selected Subject Type is missing from the database", "Contact Fenvalix support.  Database may be corrupt.", e.Message);
                SubjGridListItems = null;
                ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.SubjectManagement, UpdatedListType = currentListType, TemplateCode = -1, TemplateGroupCode = subjectType.GetValueOrDefault() });
                return new ObservableCollection<SubjListItemModel>();
            }
            // Also reached when FenvalixDBReady() is false, returning an empty, non-null
            // collection.
            return SubjListItems;
        }


        /// <summary>
        /// Gets a filtered list of subjects links to the passed document
        /// </summary>
        /// <param name="document">document item</param>
        /// <returns></returns>
        public IEnumerable<SubjListItemModel> GetSubjectListByDocument(BaseListItemModel document, long? primaryFileID, bool addSupplementalData = false)
        {
            // The document and the optional primary file ID are handed to the data access layer.
            // When addSupplementalData is false, this result is returned as is.
            IEnumerable<SubjListItemModel> tmpSubjects = _SQLiteDataAccess.GetSubjectListByDocument(document, primaryFileID);

            // Each subject's AGE is filled by the first source that yields a non-empty value:
            // exact age, rounded age, "age next", then years and months. After that the role is
            // looked up if missing, and COLUMN2 is built from the results.
            if (addSupplementalData)
            {
                foreach (SubjListItemModel subjectItem in tmpSubjects)
                {
                    // Exact age comes first. Every later fallback runs only while AGE is still
                    // null or empty.
                    subjectItem.AGE = _SQLiteDataAccess.GetDetailContentItem(Constants.SUBJ_DOC_AGE_INFOTYPECODE, subjectItem.SUBJECTDOCUMENTID);

                    if (String.IsNullOrEmpty(subjectItem.AGE))
                    {
                        // A rounded age above 15 becomes a five-year range. For example, "40"
                        // becomes "40-44", while "15" and "10" stay as read. Non-numeric text is
                        // kept unchanged.
                        subjectItem.AGE = _SQLiteDataAccess.GetDetailContentItem(Constants.SUBJ_DOC_AGERND5_INFOTYPECODE, subjectItem.SUBJECTDOCUMENTID);
                        if (!String.IsNullOrEmpty(subjectItem.AGE) && int.TryParse(subjectItem.AGE.Trim(), out int iAge))
                        {
                            if(iAge > 15)//--> AGE GROUPS INTO RANGES
                                subjectItem.AGE = String.Format("{0}-{1}", iAge.ToString(), (iAge + 4).ToString());
                        }
                    }

                    if (String.IsNullOrEmpty(subjectItem.AGE))
                    {
                        // The "age next" value is reduced by one. For example, "36" becomes "35",
                        // and "1" becomes "0" and is then replaced by "< 1". Non-numeric text is
                        // kept as read.
                        subjectItem.AGE = _SQLiteDataAccess.GetDetailContentItem(Constants.SUBJ_DOC_AGENEXT_INFOTYPECODE, subjectItem.SUBJECTDOCUMENTID);
                        if (!String.IsNullOrEmpty(subjectItem.AGE) && int.TryParse(subjectItem.AGE.Trim(), out int iAge))
                        {
                            subjectItem.AGE = (iAge - 1).ToString();
                            if (iAge == 1)//1-->< 1 ... Lets do a fuzzy less than one if age is 0 sent from old system, this indicates less than one based upon manual Age Distance translation
                                subjectItem.AGE = "< 1";
                        }
                    }

                    if (String.IsNullOrEmpty(subjectItem.AGE))
                    {
                        // Years and months are read separately and combined. For example, 5 and 3
                        // give "5y 3m", years alone give "5", and months alone give "3m". With
                        // neither, AGE stays empty.
                        string ageYears = _SQLiteDataAccess.GetDetailContentItem(Constants.SUBJ_DOC_AGEYEAR_INFOTYPECODE, subjectItem.SUBJECTDOCUMENTID);
                        string ageMonths = _SQLiteDataAccess.GetDetailContentItem(Constants.SUBJ_DOC_AGEMONTHS_INFOTYPECODE, subjectItem.SUBJECTDOCUMENTID);
                        if (!String.IsNullOrEmpty(ageYears) && !String.IsNullOrEmpty(ageMonths))
                            subjectItem.AGE = ageYears + "y " + ageMonths + "m";
                        else if (!String.IsNullOrEmpty(ageYears))
                            subjectItem.AGE = ageYears;
                        else if (!String.IsNullOrEmpty(ageMonths))
                            subjectItem.AGE = ageMonths + "m";
                    }

                    // An existing ROLEDESC is kept. Otherwise the relation-to-informant detail is
                    // parsed as a role code and mapped to its descriptor. A missing or non-numeric
                    // detail leaves ROLEDESC empty.
                    if (String.IsNullOrEmpty(subjectItem.ROLEDESC))
                    {
                        string roleString = _SQLiteDataAccess.GetDetailContentItem(Constants.SUBJ_DOC_RELATIONTOINFORMANT_INFOTYPECODE, subjectItem.SUBJECTDOCUMENTID);
                        if (!string.IsNullOrEmpty(roleString))
                            if (long.TryParse(roleString, out long roleValue))
                                subjectItem.ROLEDESC = _SQLiteDataAccess.GetRoleByCode(roleValue).ROLEDESCRIPTOR;
                    }

                   

                    // SUBJECTTYPE 1 builds COLUMN2 from the four name parts plus the role and age
                    // found above. Every other type uses only the first name part and the entity
                    // type.
                    if (subjectItem.SUBJECTTYPE == 1)
                    {

                        subjectItem.COLUMN2 = StringBuilderHelpers.BuildActualNameStr(subjectItem.ACTUALNAME1, subjectItem.ACTUALNAME2, subjectItem.ACTUALNAME3, subjectItem.ACTUALNAME4,
                                                                                      subjectItem.ROLEDESC, subjectItem.AGE);
                    }
                    else
                    {
                        subjectItem.COLUMN2 = StringBuilderHelpers.BuildNonPersonActualNameStr(subjectItem.ACTUALNAME1, subjectItem.ENTITYTYPE);
                    }
                }
            }
            return tmpSubjects;
        }

        /// <summary>
        /// Rebuilds the subject grid through BuildSubjectsList, filtered by the current primary
        /// external ID. It then stores the result and notifies listeners, steps that
        /// BuildSubjectsList leaves to its caller on success.
        /// </summary>
        public void RefreshSubjectsList(int? subjectType, EListControlTypes currentListType)
        {
            SubjGridListItems = BuildSubjectsList(subjectType, currentListType, GetPrimaryExternalID());// Refresh search results...
            // TemplateGroupCode carries the subject type, or 0 when it is null.
            ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.SubjectManagement, UpdatedListType = currentListType, TemplateCode = -1, TemplateGroupCode = subjectType.GetValueOrDefault() });  // -1 says this data only affects the currently displayed types...
            return;
        }

        /// <summary>
        /// Builds a subject list for reports with trimmed names and an "ID - full name"
        /// DISPLAYNAME. Any exception is logged and suppressed, and the collection built so far is
        /// returned.
        /// </summary>
        public ObservableCollection<SubjListItemModel> GetReportSubjectListItems(long? subjectType)
        {
            ObservableCollection<SubjListItemModel> tmpSubjListItems = new ObservableCollection<SubjListItemModel>();
            try
            {
                // The collection is assigned before the loop. If an item fails partway, for
                // example because a name part is null so Trim throws, earlier items are already
                // updated and the rest stay as loaded.
                tmpSubjListItems = new ObservableCollection<SubjListItemModel>(_SQLiteDataAccess.GetSubjectListModels(subjectType).ToList());
                foreach (SubjListItemModel item in tmpSubjListItems)
                {
                    //BUG: 1703 Sometimes there is a zero - length name value in up to two of the four possible Subject Names fields.If this is present,
                    item.Name1 = item.Name1.Trim();
                    // All four name parts are trimmed before the full name is built, so a name
                    // made only of spaces is treated like an empty part. For example, SUBJECTID 42
                    // gives a DISPLAYNAME of "42 - " followed by the built full name.
                    item.Name2 = item.Name2.Trim();
                    item.Name3 = item.Name3.Trim();
                    item.Name4 = item.Name4.Trim();
                    //DISPLAY NAME MUST BE THE SAME AS FULLNAME
                    item.DISPLAYNAME = string.Format("{0} - {1}", item.SUBJECTID.ToString(), TextUtils.BuildFullName(item.Name1, item.Name2, item.Name3, item.Name4, (ESubjectType)item.SUBJECTTYPE));
                }
            }
            catch (Exception e)
            {
                // No dialog is shown here. The failure is recorded only in the log, and the caller
                // receives a possibly empty list.
                LogUtil.Log("DataService.SubjectLists - Suppressed SubjectList exception", ELogPriority.Error);
                LogUtil.LogException(e);
            }
            return tmpSubjListItems;
        }
        #endregion // Subj/Doc functions
        #endregion // SQLite
    }
}
