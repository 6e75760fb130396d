/*
 * Wraps the SQLite data-access object to turn indexed name lists, source lists and planning items
 * into collections the UI can bind to, and keeps the most-recently-used database list on disk.
 * Most list lookups first check FenvalixDBReady, then copy the data-access result into a new
 * ObservableCollection or List, logging an error when the database is not ready. The MRU methods
 * share the _MostRecentFiles collection: GetMostRecentFiles reloads it from _MRUPath, drops
 * entries whose files are gone and trims it to UserMaxMRUFiles. The update, remove, delete and
 * reset methods edit it in memory and then call SaveMRUList, which writes it back with up to five
 * attempts. The planning methods pick a data-access query by template group or report type and
 * turn SQLite error codes into user messages.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Devart.Data.SQLite;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Returns null when the data access returns null, and an empty collection when any
        /// exception is thrown. Unlike the other list methods here, it does not check
        /// FenvalixDBReady first, so a missing database surfaces as an exception that is caught
        /// below.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> ListValueList(Int64 infotypecode)
        {
            try
            {
                var lvlist = _SQLiteDataAccess.GetIndexedListValues(infotypecode);
                if (lvlist == null) return null;
                // ToList materialises the sequence once, so the returned collection is a snapshot
                // and later changes in the database do not flow into it.
                return new ObservableCollection<IndexedNameListItem>(lvlist.ToList());
            }
            catch (Exception ex)
            {
                // After logging and showing the message, control falls through to the final
                // return, so callers get an empty collection rather than null on failure.
                LogUtil.LogException(ex);
                DialogService().ShowExceptionMessage("Error while generating the list of ListValues.", "Contact Fenvalix support.", ex.Message, true);
            }

            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// A list of name parts found in either Place templates or in embedded Place input fields
        /// in other templates. Unlike PlacePartsList this list does not include all the name part
        /// fields from embedded Place fields.
        /// </summary>
        /// <param name="infotypecode"></param>
        /// <returns></returns>
        public List<string> PlacePartLookupList(Int64 infotypecode)
        {
            // Created up front so the method never returns null: a missing database or a null
            // result both yield an empty list.
            List<string> list = new List<string>();

            if (FenvalixDBReady())
            {
                // Uses the same data-access query as PlacePartsList; only the item names are kept
                // here, and the index values are dropped.
                var pplist = _SQLiteDataAccess.GetIndexedPlaceNames(infotypecode);

                if (pplist != null)
                    foreach (var item in pplist)
                    {
                        // Names are copied in the order the data access yields them, with no
                        // sorting or duplicate removal.
                        list.Add(item.Name);
                    }
            }
            else
            {
                LogUtil.Log("DataService.PlacePartsList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return list;
        }

        /// <summary>
        /// Returns null in two cases: the database is not ready, or the data access returns null.
        /// Callers must handle null as well as an empty collection.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> PlacePartsList(Int64 infotypecode)
        {
            ObservableCollection<IndexedNameListItem> list = null;

            if (FenvalixDBReady())
            {
                var pplist = _SQLiteDataAccess.GetIndexedPlaceNames(infotypecode);

                // An empty but non-null result still reaches the next line and becomes an empty
                // collection, so null means "no data source" rather than "no rows".
                if (pplist == null) return null;

                return new ObservableCollection<IndexedNameListItem>(pplist.ToList());
            }
            else
            {
                LogUtil.Log("DataService.PlacePartsList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return list;
        }

        /// <summary>
        /// Same pattern as PlacePartsList, but over document detail content for the given info type
        /// code; null when the database is not ready or the query returns null.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> DetailContentList(Int64 infotypecode)
        {
            ObservableCollection<IndexedNameListItem> list = null;

            if (FenvalixDBReady())
            {
                var detaillist = _SQLiteDataAccess.GetIndexedDocDetailContent(infotypecode);

                if (detaillist == null) return null;

                return new ObservableCollection<IndexedNameListItem>(detaillist.ToList());
            }
            else
            {
                LogUtil.Log("DataService.DetailContentList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return list;
        }

        /// <summary>
        /// Same pattern as DetailContentList, but reads document common content instead of detail
        /// content.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> CommonContentList(Int64 infotypecode)
        {
            ObservableCollection<IndexedNameListItem> list = null;

            if (FenvalixDBReady())
            {
                var detaillist = _SQLiteDataAccess.GetIndexedDocCommonContent(infotypecode);

                if (detaillist == null) return null;

                return new ObservableCollection<IndexedNameListItem>(detaillist.ToList());
            }
            else
            {
                LogUtil.Log("DataService.CommonContentList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return list;
        }

        /// <summary>
        /// Get the unique list of subject sexes in the Fenvalix dataset.
        /// </summary>
        /// <param name="IndexNameList">Existing list of name/value pairs, in this case, a list of Celllist name/value pairs. We want to return
        /// this list with any additional name value pairs added to it.</param>
        /// <returns></returns>
        public ObservableCollection<IndexedNameListItem> GetSubjectSexList(ObservableCollection<IndexedNameListItem> IndexNameList = null)
        {
            // With no collection passed in, the result holds only the database values.
            if (IndexNameList == null)
                IndexNameList = new ObservableCollection<IndexedNameListItem>();

            // Items from the caller are copied into a plain list so the database values can be
            // merged and the whole set sorted in one step.
            var unSortedList = new List<IndexedNameListItem>();
            foreach (IndexedNameListItem inli in IndexNameList)
            {
                unSortedList.Add(inli);
            }

            if (FenvalixDBReady())
            {
                List<IndexedNameListItem> list = _SQLiteDataAccess.GetSubjectsSexList();

                if (list != null && list.Count > 0)
                {
                    foreach (var item in list)
                    {
                        // A case-sensitive, culture-aware comparison decides duplicates, so "Male"
                        // and "male" would both be kept. The inner loop keeps scanning after a
                        // match; the flag only records whether any match was found.
                        bool found = false;
                        foreach (IndexedNameListItem listitem in unSortedList)
                        {
                            found |= string.Compare(item.Name, listitem.Name) == 0;
                        }

                        // Database values with a null or empty name are skipped, but items the
                        // caller passed in are kept whatever their names. Example: caller passes
                        // ["Female"], database returns ["Male", "Female", ""]; the merged list is
                        // ["Female", "Male"].
                        if (!found && !string.IsNullOrEmpty(item.Name))
                        {
                            unSortedList.Add(item);
                        }
                    }
                }

                // The caller's collection is emptied and a new sorted collection is returned in
                // its place, so callers must use the return value rather than the object they
                // passed in.
                IndexNameList.Clear();
                IndexNameList = new ObservableCollection<IndexedNameListItem>(unSortedList.OrderBy(x => x.Name).ToList());
            }
            else
            {
                // When the database is not ready, the caller's collection (or a new empty one) is
                // returned unchanged and unsorted.
                LogUtil.Log("DataService.GetSourceTemplatesList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return IndexNameList;
        }

        /// <summary>
        /// Chooses a data-access query by comparing infotypecode with five source constants. Any
        /// other code falls through to return null, as does a not-ready database or a null query
        /// result.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> SourceTitlesList(Int64 infotypecode)
        {
            ObservableCollection<IndexedNameListItem> list = null;

            if (FenvalixDBReady())
            {
                // The label code reads source names; GetSourceTitlesList below uses the same
                // query.
                if (infotypecode == Constants.SOURCE_LABEL_INFOTYPECODE)
                {
                    var detaillist = _SQLiteDataAccess.GetSourceNamesList();

                    if (detaillist == null) return null;

                    return new ObservableCollection<IndexedNameListItem>(detaillist.ToList());
                }
                else if (infotypecode == Constants.SOURCE_TITLE_INFOTYPECODE)
                {
                    var detaillist = _SQLiteDataAccess.GetSourceTitlesList();

                    if (detaillist == null) return null;

                    return new ObservableCollection<IndexedNameListItem>(detaillist.ToList());
                }
                else if (infotypecode == Constants.SOURCE_FILEORCOLLECTIONNAME_INFOTYPECODE)
                {
                    // The file-or-collection-name code maps to the source collection list.
                    var detaillist = _SQLiteDataAccess.GetSourceCollectionList();

                    if (detaillist == null) return null;

                    return new ObservableCollection<IndexedNameListItem>(detaillist.ToList());
                }
                else if (infotypecode == Constants.SOURCE_QUICKCAPTUREURL_INFOTYPECODE)
                {
                    var detaillist = _SQLiteDataAccess.GetSourceQUICKURLList();

                    if (detaillist == null) return null;

                    return new ObservableCollection<IndexedNameListItem>(detaillist.ToList());
                }
                else if (infotypecode == Constants.SOURCE_SRCURL_INFOTYPECODE)
                {
                    var detaillist = _SQLiteDataAccess.GetSourceURLList();

                    if (detaillist == null) return null;

                    return new ObservableCollection<IndexedNameListItem>(detaillist.ToList());
                }
            }
            else
            {
                LogUtil.Log("DataService.SourceContentList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return list;
        }

        /// <summary>
        /// Generic source field lookup for any info type code, with no per-code branching; returns
        /// null when the database is not ready or the query returns null.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> SourceContentList(Int64 infotypecode)
        {
            ObservableCollection<IndexedNameListItem> list = null;

            if (FenvalixDBReady())
            {
                var detaillist = _SQLiteDataAccess.GetIndexedSourceFieldContent(infotypecode);

                if (detaillist == null) return null;

                return new ObservableCollection<IndexedNameListItem>(detaillist.ToList());
            }
            else
            {
                LogUtil.Log("DataService.SourceContentList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return list;
        }

        /// <summary>
        /// Returns a List typed as IEnumerable, or null when the database is not ready or the query
        /// returns null.
        /// </summary>
        public IEnumerable<IndexedNameListItem> GetSourceTemplatesList()
        {
            List<IndexedNameListItem> list = null;

            if (FenvalixDBReady())
            {
                var tlist = _SQLiteDataAccess.GetSourceTemplatesList();

                if (tlist == null) return null;

                return tlist.ToList();
            }
            else
            {
                LogUtil.Log("DataService.GetSourceTemplatesList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return list;
        }

        /// <summary>
        /// Returns only the names of the QuickCapture URL items; never null, so a missing database
        /// or a null result gives an empty list.
        /// </summary>
        public List<string> GetQuickURLList()
        {
            List<string> list = new List<string>();
            if (FenvalixDBReady())
            {
                var tlist = _SQLiteDataAccess.GetSourceQUICKURLList();

                if (tlist != null)
                foreach (var item in tlist)
                {
                    list.Add(item.Name);
                }
            }
            else
            {
                LogUtil.Log("DataService.GetSourceTemplatesList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return list;
        }

        /// <summary>
        /// Uses GetSourceNamesList, so it returns the same data as SourceTitlesList called with the
        /// source label code.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> GetSourceTitlesList()
        {
            ObservableCollection<IndexedNameListItem> list = null;

            if (FenvalixDBReady())
            {
                var tlist = _SQLiteDataAccess.GetSourceNamesList();

                if (tlist == null) return null;

                return new ObservableCollection<IndexedNameListItem>(tlist.ToList());
            }
            else
            {
                LogUtil.Log("DataService.GetSourceTemplatesList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return list;
        }

        /// <summary>
        /// Returns the repository list without its first entry; null when the database is not ready
        /// or the query returns null.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> GetRepositoriesList()
        {
            ObservableCollection<IndexedNameListItem> list = null;

            if (FenvalixDBReady())
            {
                var list1 = _SQLiteDataAccess.GetIndexedRepositoryNames();

                if (list1 == null) return null;

                // Copied into a List so the first element can be removed before wrapping it in the
                // collection.
                var list2 = list1.ToList();

                // Remove the '==Any==' item, which is a psuedo item at index [0]
                if (list2.Count > 0)
                {
                    // Only index 0 is removed, with no check of its name. Example: [Any, Archive
                    // A, Archive B] becomes [Archive A, Archive B]; an empty result stays empty.
                    list2.RemoveAt(0);
                }

                return new ObservableCollection<IndexedNameListItem>(list2);
            }
            else
            {
                LogUtil.Log("DataService.GetSourceTemplatesList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return list;
        }

        /// <summary>
        /// Wraps the indexed template list in a new collection; null when the database is not ready
        /// or the query returns null.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> GetTemplateList()
        {
            ObservableCollection<IndexedNameListItem> list = null;

            if (FenvalixDBReady())
            {
                var list1 = _SQLiteDataAccess.GetIndexedTemplateList();

                if (list1 == null) return null;

                return new ObservableCollection<IndexedNameListItem>(list1.ToList());
            }
            else
            {
                LogUtil.Log("DataService.GetIndexedTemplateList: Database not available. ", GetDbPath(), ELogPriority.Error);
            }

            return list;
        }

        /// <summary>
        /// Get the current list of most recent databases opened.
        /// </summary>
        /// <returns></returns>
        public ObservableCollection<string> GetMostRecentFiles()
        {
            // Reloading on every call picks up edits made to the MRU file since the last load.
            // When the file exists, ReadMRUList replaces _MostRecentFiles with a new instance, so
            // an earlier returned collection is no longer the one the service edits.
            LoadMRUList();
            return _MostRecentFiles;
        }

        /// <summary>
        /// Update the most recently used files list with a new file, this file becomes the first file in the list.
        /// </summary>
        private void UpdateMRUList()
        {
            try
            {
                // Paths containing this marker are never recorded in the MRU list.
                if (_DbPath.Contains("DocTemplatesDX"))
                {
                    return;
                }

                // The limit is read on each call, so a changed option takes effect on the next
                // update.
                int mxmru = _configService.GetOptions().UserMaxMRUFiles;

                if (string.IsNullOrEmpty(_DbPath))
                    return;

                // Most recent file is inserted at top of list, but we remove any existing reference
                // to the same file first.
                for (int i = 0; i < _MostRecentFiles.Count; i++)
                {
                    if (string.Compare(_MostRecentFiles[i], _DbPath, true) == 0)
                    {
                        _MostRecentFiles.RemoveAt(i);
                    }
                }
                // Example with a limit of 2: [B, C] and opening A gives [A, B, C], which the loop
                // below trims to [A, B].
                _MostRecentFiles.Insert(0, _DbPath);

                // Make sure the list does not get too big
                while (_MostRecentFiles.Count > mxmru)
                {
                    // Trimming always removes from the end, so the oldest entries are dropped
                    // first.
                    _MostRecentFiles.RemoveAt(_MostRecentFiles.Count - 1);
                }

                // The in-memory list is written to disk only after all edits, so one write covers
                // both the move and the trim.
                SaveMRUList();
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while updating the MRU List.", "Contact Fenvalix support.", ex);
            }
        }

        /// <summary>
        /// Matching uses the collection's default string equality, which is case-sensitive, and
        /// removes only the first matching entry. The list is saved even when nothing was removed.
        /// </summary>
        public void RemoveMRUFileFromList(string nfile)
        {
            if (_MostRecentFiles.Contains(nfile))
            {
                _MostRecentFiles.Remove(nfile);
            }

            SaveMRUList();
        }

        private void SaveMRUList()
        {
            try
            {
                // Trims again here so that callers which add or remove entries directly still
                // never write more than the configured maximum.
                int mxmru = _configService.GetOptions().UserMaxMRUFiles;

                LogUtil.Log("DataService: Saving MRU List, Count: ", _MostRecentFiles.Count, ELogPriority.Information);

                while (_MostRecentFiles.Count > mxmru)
                {
                    _MostRecentFiles.RemoveAt(_MostRecentFiles.Count - 1);
                }

                // Make sure there's always at least one item in list to write.
                if (_MostRecentFiles.Count == 0)
                    _MostRecentFiles.Add("");

                // The counter limits write attempts to five; the flag is set once a write succeeds
                // and ends the loop.
                uint count = 0;
                bool read = false;

                while (!read && count < 5)
                {
                    count += 1;

                    try
                    {
                        WriteMRUList();
                        read = true;
                    }
                    catch (Exception ex)
                    {
                        if (count >= 5)
                        {
                            // Give up, display message to notify user
                            _dialogService.ShowExceptionMessage("The most recently used files list could not be saved.", "Contact support@helpdesk.example", ex.Message);
                            // Returning here skips the outer catch, so a write that fails five
                            // times is shown to the user but not passed to LogUtil.
                            return;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached for failures outside the write itself, such as reading the options or
                // the trimming before the write.
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while saving the MRU List.", "Contact Fenvalix support.", ex);
            }
        }

        /// <summary>
        /// Reads the MRU file, drops entries that are empty or point to missing files, trims to the
        /// configured maximum, writes back only when something changed, and sets _LastFolder from
        /// the remaining entries.
        /// </summary>
        private void LoadMRUList()
        {
            int mxmru = _configService.GetOptions().UserMaxMRUFiles;
            bool changed = false;
            uint count = 0;
            bool read = false;

            // Read file from system, might need retry after error, give up after 5 tries.
            while (!read && count < 5)
            {
                count += 1;

                try
                {
                    // File.ReadAllLines throws before the assignment in ReadMRUList, so a failed
                    // attempt leaves the previous in-memory list untouched.
                    ReadMRUList();
                    read = true;
                }
                catch (Exception ex)
                {
                    if (count >= 5)
                    {
                        // Give up, display message to notify user
                        _dialogService.ShowExceptionMessage("The most recently used files list could not be read.", "Contact support@helpdesk.example", ex.Message);
                        // Giving up returns before the pruning and folder steps, so
                        // _MostRecentFiles and _LastFolder keep whatever they held before the
                        // call.
                        return;
                    }
                }
            }

            // Remove any entries that do not exist
            string templatepath = "";
            // Iterating from the end keeps indexes valid while RemoveAt shifts later items down.
            for (int i = _MostRecentFiles.Count - 1; i >= 0; i--)
            {
                templatepath = _MostRecentFiles[i];
                // File.Exists returns false for missing files and for paths it cannot check, so
                // both kinds of entry are removed.
                if (string.IsNullOrEmpty(templatepath) || !File.Exists(templatepath))
                {
                    _MostRecentFiles.RemoveAt(i);
                    changed = true;
                }
            }

            // Make sure the list does not get too big
            while (_MostRecentFiles.Count > mxmru)
            {
                // Example with a limit of 3 and five existing files read from disk: the last two
                // entries are removed and changed is set, so the shorter list is written back.
                _MostRecentFiles.RemoveAt(_MostRecentFiles.Count - 1);
                changed = true;
            }

            // If anything changed, rewrite the list.
            if (changed)
            {
                // If every entry was removed, SaveMRUList adds one empty string before writing, so
                // the in-memory list then holds that single empty entry.
                SaveMRUList();
            }

            // Find a folder name that exists
            string folder = "";
            if (_MostRecentFiles.Count > 0)
            {
                // Walks entries from most to least recent and stops at the first whose directory
                // exists.
                for (int i = 0; i < _MostRecentFiles.Count; i++)
                {
                    // _LastFolder is reset on each pass, so a folder that fails the existence
                    // check does not stay set while later entries are tried.
                    _LastFolder = "";

                    // An empty entry leaves folder as it was from an earlier pass. If no directory
                    // exists, _LastFolder ends with the folder found on the last pass even though
                    // it is missing.
                    if (!string.IsNullOrEmpty(_MostRecentFiles[i]))
                        folder = Path.GetDirectoryName(_MostRecentFiles[i]);

                    if (!String.IsNullOrEmpty(folder))
                        _LastFolder = folder;

                    if (Directory.Exists(_LastFolder))
                        break;
                }
            }
            LogUtil.Log("DataService: Loaded MRU List, Count: ", _MostRecentFiles.Count, ELogPriority.Information);
        }

        // Read the most recently used files list from file into the _MostRecentFiles collection.
        // An exception is throw by this function if the file exists but could not be read. This helps
        // any external code to retry it or at least report the error.

        private void ReadMRUList()
        {
            // When the file is missing, the list is emptied rather than left with stale entries,
            // and no exception is thrown.
            if (File.Exists(_MRUPath))
            {
                // Each line becomes one entry, in file order, so the first line is the most recent
                // file. A new collection replaces the old one here, rather than the old one being
                // refilled.
                _MostRecentFiles = new ObservableCollection<string>(File.ReadAllLines(_MRUPath).ToList<string>());
            }
            else
            {
                // Make sure existing list is empty.
                if (_MostRecentFiles == null)
                    _MostRecentFiles = new ObservableCollection<string>();
                else
                    _MostRecentFiles.Clear();
            }
        }

        private void WriteMRUList()
        {
            // Creates the folder that holds the MRU file when it does not exist yet, so the first
            // save on a new profile can succeed.
            if (!Directory.Exists(Path.GetDirectoryName(_MRUPath)))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(_MRUPath));
            }

            LogUtil.Log("DataService: Saving MRU List, FilePath: ", _MRUPath, ELogPriority.Information);
            // WriteAllLines overwrites the whole file. Any exception propagates to the retry loop
            // in SaveMRUList.
            File.WriteAllLines(_MRUPath, _MostRecentFiles);
        }

        public void ResetMRUList()
        {
            // After clearing, UpdateMRUList puts the current database path back, so a reset leaves
            // a list holding just the open database.
            _MostRecentFiles.Clear();
            LogUtil.Log("DataService: Reset MRU List", ELogPriority.Information);
            UpdateMRUList();
        }

        /// <summary>
        /// Removes the entry at the given position when it is within the list. A position at or
        /// past the end removes nothing, but the list is still saved.
        /// </summary>
        public void DeleteMRUListItem(int psn)
        {
            if (_MostRecentFiles.Count > psn)
            {
                _MostRecentFiles.RemoveAt(psn);
            }
            SaveMRUList();
        }

        /// <summary>
        /// Loads the planning items for the given template group into the shared planningListItems
        /// field and raises ListDataUpdated so listeners can rebind. Any other group, or a database
        /// that is not ready, leaves the field unchanged and raises no event.
        /// </summary>
        public void RefreshPlanningList(EListControlTypes currentListType, long templateGroup)
        {
            if (FenvalixDBReady())
            {
                try
                {
                    if (templateGroup == Constants.PROJECTS_GROUP)
                    {
                        // The event is raised only after the query succeeds; an exception skips
                        // it, and listeners keep the previous data.
                        planningListItems = _SQLiteDataAccess.GetProjectListModels(true);
                        // TemplateCode is always 0 here; the group and list type in the event tell
                        // listeners which list changed.
                        ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.ListData, UpdatedListType = currentListType, TemplateCode = 0, TemplateGroupCode = templateGroup });
                    }
                    else if (templateGroup == Constants.RESEARCH_OBJECTIVES_GROUP)
                    {
                        planningListItems = _SQLiteDataAccess.GetObjectiveListModel(true);
                        ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.ListData, UpdatedListType = currentListType, TemplateCode = 0, TemplateGroupCode = templateGroup });
                    }
                    else if (templateGroup == Constants.RESEARCH_TASKS_GROUP)
                    {
                        planningListItems = _SQLiteDataAccess.GetTaskListModel(true);
                        ListDataUpdated?.Invoke(this, new ListRefreshEventArgs { DataType = EClzScreenTypes.ListData, UpdatedListType = currentListType, TemplateCode = 0, TemplateGroupCode = templateGroup });
                    }
                }
                catch (SQLiteException ex)
                {
                    LogUtil.LogException(ex, ex.ErrorCode.ToString());
                    // Error codes fall into three groups. Read, lock, corruption and read-only
                    // errors get advice to retry or restart. CannotOpen is ignored. Every other
                    // code gets a general error message.
                    switch (ex.ErrorCode)
                    {
                        case SQLiteErrorCode.DatabaseCorrupt:
                        case SQLiteErrorCode.DatabaseReadOnly:
                        case SQLiteErrorCode.DatabaseLocked:
                        case SQLiteErrorCode.ReadError:
                            _dialogService.ShowExceptionMessage("Something is preventing Fenvalix from reading the database file.",
                                "Try again, restart Fenvalix or restart your computer. Send report to Fenvalix report.", ex.Message);
                            break;
                        // An unopenable database is treated as an empty dataset, so no message is
                        // shown for it.
                        case SQLiteErrorCode.CannotOpen:
                            // We have a valid database file, but no data tables exist so do nothing here.
                            break;
                        default:
                            _dialogService.ShowExceptionMessage("Error building research item list from the database.", "Contact Fenvalix support.", ex.Message);
                            break;

                    }
                    // No valid database file exists, do nothing
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("Error building research item list from the database", "Contact Fenvalix support.", ex.Message);
                }
            }
        }

        /// <summary>
        /// Counts the items in a template group by running the same queries as RefreshPlanningList
        /// with false instead of true. The result is 0 for an unknown group, a database that is not
        /// ready, or any caught exception.
        /// </summary>
        public int GetPlanningListCount(long templateGroup)
        {
            int count = 0;

            if (FenvalixDBReady())
            {
                try
                {
                    if (templateGroup == Constants.PROJECTS_GROUP)
                    {
                        // Count is read straight off the returned collection.
                        count = _SQLiteDataAccess.GetProjectListModels(false).Count;
                    }
                    else if (templateGroup == Constants.RESEARCH_OBJECTIVES_GROUP)
                    {
                        count = _SQLiteDataAccess.GetObjectiveListModel(false).Count;
                    }
                    else if (templateGroup == Constants.RESEARCH_TASKS_GROUP)
                    {
                        count = _SQLiteDataAccess.GetTaskListModel(false).Count;
                    }
                }
                catch (SQLiteException ex)
                {
                    LogUtil.LogException(ex, ex.ErrorCode.ToString());
                    switch (ex.ErrorCode)
                    {
                        case SQLiteErrorCode.DatabaseCorrupt:
                        case SQLiteErrorCode.DatabaseReadOnly:
                        case SQLiteErrorCode.DatabaseLocked:
                        case SQLiteErrorCode.ReadError:
                            _dialogService.ShowExceptionMessage("Something is preventing Fenvalix from reading the database file.",
                                "Try again, restart Fenvalix or restart your computer. Send report to Fenvalix report.", ex.Message);
                            break;
                        case SQLiteErrorCode.CannotOpen:
                            // We have a valid database file, but no data tables exist so do nothing here.
                            break;
                        default:
                            _dialogService.ShowExceptionMessage("Error building research item list from the database.", "Contact Fenvalix support.", ex.Message);
                            break;

                    }
                    // No valid database file exists, do nothing
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("Error building research item list from the database", "Contact Fenvalix support.", ex.Message);
                }
            }

            return count;
        }

        /// <summary>
        /// Always runs the objectives query, whatever list type is passed in, and does not touch
        /// planningListItems.
        /// </summary>
        public ObservableCollection<PlanningListItemModel> BuildObjectivesList(EListControlTypes currentListType)
        {
            var planningItems = new ObservableCollection<PlanningListItemModel>();
            if (FenvalixDBReady())
            {
                try
                {
                    // If this throws a SQLiteException, planningItems keeps its initial empty
                    // collection, so SQLite errors also return empty rather than null.
                    planningItems = _SQLiteDataAccess.GetObjectiveListModel(true);
                }
                catch (SQLiteException ex)
                {
                    LogUtil.LogException(ex, ex.ErrorCode.ToString());
                    switch (ex.ErrorCode)
                    {
                        case SQLiteErrorCode.DatabaseCorrupt:
                        case SQLiteErrorCode.DatabaseReadOnly:
                        case SQLiteErrorCode.DatabaseLocked:
                        case SQLiteErrorCode.ReadError:
                            _dialogService.ShowExceptionMessage("Something is preventing Fenvalix from reading the database file.",
                                "Try again, restart Fenvalix or restart your computer. Send report to Fenvalix report.", ex.Message);
                            break;
                        case SQLiteErrorCode.CannotOpen:
                            // We have a valid database file, but no data tables exist so do nothing here.
                            break;
                        default:
                            _dialogService.ShowExceptionMessage("Error building research item list from the database.", "Contact Fenvalix support.", ex.Message);
                            break;

                    }
                    // No valid database file exists, do nothing
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("Error building research item list from the database.", "Contact Fenvalix support.", ex.Message);
                    // General exceptions return a fresh empty collection explicitly, which matches
                    // what the SQLite branch returns.
                    return new ObservableCollection<PlanningListItemModel>();
                }
            }
            return planningItems;
        }

        /// <summary>
        /// Maps the report type to the project, objective or task query. An unmatched type, a
        /// database that is not ready, or a caught exception all return null.
        /// </summary>
        public ObservableCollection<PlanningListItemModel> GetReportPlanningListItems(EListModelType rptType)
        {
            ObservableCollection<PlanningListItemModel> itemList = null;
            if (FenvalixDBReady())
            {
                try
                {
                    switch (rptType)
                    {
                        case EListModelType.ProjectListList:
                            // Uses true for the same flag that RefreshPlanningList uses, so
                            // reports see the same item set as the planning lists.
                            itemList = _SQLiteDataAccess.GetProjectListModels(true);
                            break;
                        case EListModelType.ObjectiveList:
                            itemList = _SQLiteDataAccess.GetObjectiveListModel(true);
                            break;
                        case EListModelType.TaskList:
                            itemList = _SQLiteDataAccess.GetTaskListModel(true);
                            break;
                    }
                }
                catch (SQLiteException ex)
                {
                    LogUtil.LogException(ex, ex.ErrorCode.ToString());
                    switch (ex.ErrorCode)
                    {
                        case SQLiteErrorCode.DatabaseCorrupt:
                        case SQLiteErrorCode.DatabaseReadOnly:
                        case SQLiteErrorCode.DatabaseLocked:
                        case SQLiteErrorCode.ReadError:
                            _dialogService.ShowExceptionMessage("Something is preventing Fenvalix from reading the database file.",
                                "Try again, restart Fenvalix or restart your computer. Send report to Fenvalix report.", ex.Message);
                            break;
                        case SQLiteErrorCode.CannotOpen:
                            // We have a valid database file, but no data tables exist so do nothing here.
                            break;
                        default:
                            _dialogService.ShowExceptionMessage("Error building research item list from the database.", "Contact Fenvalix support.", ex.Message);
                            break;

                    }
                    // No valid database file exists, do nothing
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("Error building research item list from the database", "Contact Fenvalix support.", ex.Message);
                }
            }
            return itemList;
        }

        public ObservableCollection<SourceListItemModel> GetSourceGridList()
        {
            // Returns the current SourceGridListItems as is, without reading the database or
            // copying the items.
            return SourceGridListItems;
        }
    }
}
