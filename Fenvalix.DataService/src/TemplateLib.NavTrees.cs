/*
 * Reads template groups and templates from the database, links them into navigation and pivot
 * layout trees, and writes column settings and tree positions back. FillNavTreeModel and
 * FillLayoutTreeModel walk a flat list once, attaching each item to a parent found by the
 * recursive search in TestItemForMatch. A parent must appear in the list before its children, or
 * the child is skipped. The trees are held in the shared fields _FullNavTree, _allTemplates and
 * _PivotLayoutTree. GetNavTreeModel builds the navigation tree only on its first call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.DataAccess;

namespace Fenvalix.DataService
{
    /// <summary>
    /// The Template Library. Includes all report templates, pivot templates, grid column definitions & navigation tree settings.
    /// </summary>
    public partial class TemplateLib : ITemplateLib
    {
        /// <summary>
        /// Gets the template group & template items from the database tables and returns NavTreeModel objects.
        /// </summary>
        /// <returns></returns>
        public IEnumerable<NavTreeModel> GetLayoutTreeModels()
        {
            // Stays empty if the database is not ready. If reading fails partway, the items added
            // before the exception are still returned.
            List<NavTreeModel> models = new List<NavTreeModel>();

            if (DataSvc.FenvalixDBReady())
            {
                try
                {
                    // Every record read here is mapped as a group item, including template rows
                    // that come back in this list.
                    List<TemplateGroupNavItem> availableTemplates = DataSvc.GetDataAccess().GetLayoutTreeItemGroups().ToList();

                    foreach (TemplateGroupNavItem t in availableTemplates)
                    {
                        // Custom and Orig column strings start out equal, so the update methods
                        // see no change until a caller edits the Custom value.
                        models.Add(new NavTreeModel
                        {
                            dbRecID = t.ID,
                            Caption = t.GROUPTITLE,
                            IsGroupItem = true,
                            ImageFilename = FullImageURI(t.IMAGENAME),
                            ItemID = t.TEMPLATEGROUPCODE,
                            HintText = t.HELPTEXT,
                            Level = t.LEVEL,
                            ParentItemID = t.PARENTGROUPCODE == null ? 0 : (long)t.PARENTGROUPCODE,
                            NavClass = (ENavigation_Class)t.NAVIGATIONCLASS,
                            GroupClass = (ETemplateGroupClass)t.GROUPCLASS,
                            SortOrder = t.SORTORDER,
                            CustomGridColumns = t.GRIDCOLUMNS == null ? "" : t.GRIDCOLUMNS,
                            OrigGridColumns = t.GRIDCOLUMNS == null ? "" : t.GRIDCOLUMNS,
                            DefaultGridColumns = t.DEFAULTCOLUMNS == null ? "" : t.DEFAULTCOLUMNS,
                            CustomCompositeColumns = t.COMPOSITECOLUMNS == null ? "" : t.COMPOSITECOLUMNS,
                            OrigCompositeColumns = t.COMPOSITECOLUMNS == null ? "" : t.COMPOSITECOLUMNS,
                            DefaultCompositeColumns = t.COMPOSITECOLUMNS == null ? "" : t.COMPOSITECOLUMNS,
                            TemplateUpdatedDate = t.UPDATEDDATE,
                            Show = t.SHOW == 1,
                            UserDefined = t.USERDEFINED == 1,
                            UpdatedGridColumns = false,
                            UpdatedCompColumns = false
                        });
                    }
                }
                catch (Exception ex)
                {
                    // The exception is logged and shown, not rethrown, so callers cannot tell an
                    // empty result from a failed read.
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("An error occured while reading Pivot Grid Layouts from the database",
                                                                    "Contact Fenvalix support.", ex.Message, true);
                }
            }
            return models;
        }

        /// <summary>
        /// Writes the grid columns only when CustomGridColumns differs from OrigGridColumns;
        /// String.Compare treats two nulls as equal and a null as less than any string. Exceptions
        /// from data access reach the caller.
        /// </summary>
        public void UpdateCustomColumns(NavTreeModel treeItem)
        {
            if (treeItem != null)
            {
                if (String.Compare(treeItem.CustomGridColumns, treeItem.OrigGridColumns) != 0)
                {
                    // Group items and templates are stored in different tables, so ItemID is
                    // passed to the matching update call.
                    if (treeItem.IsGroupItem)
                    {
                        DataSvc.GetDataAccess().UpdateTemplateGroupCustomColumns(treeItem.CustomGridColumns, treeItem.ItemID);
                    }
                    else
                    {
                        DataSvc.GetDataAccess().UpdateTemplateCustomColumns(treeItem.CustomGridColumns, treeItem.ItemID);
                    }
                    // Syncing Orig after the write means a second call without new edits writes
                    // nothing.
                    treeItem.OrigGridColumns = treeItem.CustomGridColumns;
                }
            }
        }

        /// <summary>
        /// Saves grid and composite columns together when either one has changed.
        /// </summary>
        public void UpdateCustomColumnSet(NavTreeModel treeItem)
        {
            if (treeItem != null)
            {
                // Nulls are turned into "" first, so null against "" compares as unchanged and no
                // write is made.
                if (string.IsNullOrEmpty(treeItem.CustomGridColumns)) treeItem.CustomGridColumns = "";
                if (string.IsNullOrEmpty(treeItem.OrigGridColumns)) treeItem.OrigGridColumns = "";
                if (string.IsNullOrEmpty(treeItem.DefaultGridColumns)) treeItem.DefaultGridColumns = "";
                if (string.IsNullOrEmpty(treeItem.CustomCompositeColumns)) treeItem.CustomCompositeColumns = "";
                if (string.IsNullOrEmpty(treeItem.OrigCompositeColumns)) treeItem.OrigCompositeColumns = "";

                if ((String.Compare(treeItem.CustomGridColumns, treeItem.OrigGridColumns) != 0)
                    || (String.Compare(treeItem.CustomCompositeColumns, treeItem.OrigCompositeColumns) != 0))
                {
                    if (treeItem.IsGroupItem)
                    {
                        DataSvc.GetDataAccess().UpdateCustomColumnSettings
                            (treeItem.CustomGridColumns, treeItem.CustomCompositeColumns, treeItem.ItemID);
                    }
                    else
                    {
                        DataSvc.GetDataAccess().UpdateCustomColumnSettings
                            (treeItem.CustomGridColumns, treeItem.CustomCompositeColumns, treeItem.ItemID);
                    }
                    treeItem.OrigGridColumns = treeItem.DefaultGridColumns;
                }
            }
        }

        /// <summary>
        /// Saves each item's tree position from the view models; nothing is written if the database
        /// is not ready.
        /// </summary>
        public void UpdateTPNavTreeOrder(IEnumerable<NavTreeViewModel> models)
        {
            if (DataSvc.FenvalixDBReady())
            {
                foreach (NavTreeViewModel t in models)
                {
                    // Each item has its own try block, so one failing record is logged and shown,
                    // and the loop goes on with the next item.
                    if (t.IsGroupItem)
                    {
                        try
                        {
                            // A code with no matching record returns null here, and the item is
                            // skipped without any message.
                            TEMPLATEGROUP g = DataSvc.GetDataAccess().GetTemplateGroupByCode(t.NavTreeItem.ItemID);

                            if (g != null)
                            {
                                // Level and sort order come from the view model, while the record
                                // code and the new parent come from its NavTreeItem.
                                g.LEVEL = t.Level;
                                g.SORTORDER = t.SortOrder;
                                // For a group the parent is another group code; for a template
                                // below, ParentItemID is stored as its TEMPLATEGROUPCODE.
                                g.PARENTGROUPCODE = t.NavTreeItem.ParentItemID;
                                DataSvc.GetDataAccess().UpdateRecord(g);
                            }
                        }
                        catch (Exception e)
                        {
                            LogUtil.LogException(e);
                            DataSvc.DialogService().ShowExceptionMessage("An error occured while updating a template group's navigation tree position.",
                                "Contact Fenvalix support.", e.Message, true);
                        }
                    }
                    else
                    {
                        try
                        {
                            // Templates store no level, only the sort order and the group that
                            // holds them.
                            TEMPLATE r = DataSvc.GetDataAccess().GetTemplateByCode(t.NavTreeItem.ItemID);
                            if (r != null)
                            {
                                r.SORTORDER = t.SortOrder;
                                r.TEMPLATEGROUPCODE = t.NavTreeItem.ParentItemID;
                                DataSvc.GetDataAccess().UpdateRecord(r);
                            }
                        }
                        catch (Exception ex)
                        {
                            LogUtil.LogException(ex);
                            DataSvc.DialogService().ShowExceptionMessage("An error occured while updating a template's navigation tree position.",
                                "Contact Fenvalix support.", ex.Message, true);
                        }
                    }

                }
            }

        }

        #region Nav Tree ModelSupport Methods

        /// <summary>
        /// Depth-first, pre-order search: the item is tested before its SubGroups, and the first
        /// match found is returned through itemModel. On a miss itemModel is set to null and false
        /// is returned.
        /// </summary>
        private bool TestItemForMatch(NavTreeModel item, long ID, ref NavTreeModel itemModel)
        {
            if (item.ItemID == ID)
            {
                itemModel = item;
                return true;
            }
            else
            {
                NavTreeModel subGrp = null;
                // A separate local receives the result from each recursive call, and itemModel is
                // set only once a match is confirmed.
                foreach (NavTreeModel t in item.SubGroups)
                {
                    if (TestItemForMatch(t, ID, ref subGrp))
                    {
                        itemModel = subGrp;
                        return true;
                    }
                }

                itemModel = null;
                return false;
            }
        }

        /// <summary>
        /// Searches only the SubGroups of the navigation root, never the root itself. _FullNavTree
        /// must already be set, so this is used only while FillNavTreeModel is building it.
        /// </summary>
        private NavTreeModel FindItemByID(long itemID)
        {
            // IDs of zero or less, such as a group with no parent, skip the search and go straight
            // to the fallback.
            if (itemID > 0)
            {
                foreach (NavTreeModel t in _FullNavTree.SubGroups)
                {
                    NavTreeModel subGrp = null;
                    if (TestItemForMatch(t, itemID, ref subGrp))
                    {
                        return subGrp;
                    }
                }
            }
            // On no match a fresh model is returned in place of null, and callers check its ItemID
            // to decide whether a parent was found.
            return new NavTreeModel();
        }

        /// <summary>
        /// includeNoShows applies only to the first build; later calls return the cached tree
        /// whatever flag is passed. If the database is not ready and no tree exists yet, null is
        /// returned.
        /// </summary>
        public NavTreeModel GetNavTreeModel(bool includeNoShows)
        {
            if (_FullNavTree == null)
            {
                FillNavTreeModel(includeNoShows);
            }
            return _FullNavTree;
        }

        /// <summary>
        /// Returns the shared flat list that FillNavTreeModel filled, not a copy, so changes made
        /// by the caller show up in the tree.
        /// </summary>
        public List<NavTreeModel> GetAllTemplates()
        {
            return _allTemplates;
        }


        /// <summary>
        /// Organizes a flat ist of TemplateGroup and Template Models into a hierarchical tree -
        /// with group's having sub-lists of sub-groups and their Templates
        /// </summary>
        private void FillNavTreeModel(bool includeNoShows)
        {
            // When the database is not ready, the old tree and list are kept unchanged.
            if (DataSvc.FenvalixDBReady())
            {
                _FullNavTree = new NavTreeModel();

                // The flat list is kept in _allTemplates as well as being linked into the tree
                // below.
                _allTemplates = (List<NavTreeModel>)GetNavTreeModels(true);
                if (_allTemplates == null) return;

                foreach (NavTreeModel t in _allTemplates)
                {
                    // Hidden items are left out unless includeNoShows is set, and so are their
                    // descendants, because the parent lookup for those descendants fails.
                    if (t.Show || includeNoShows)
                    {
                        #region determine optional navigation class display

                        // Level-1 groups become roots whatever their parent ID is.
                        if (t.IsGroupItem && (t.Level == 1))
                        {
                            _FullNavTree.SubGroups.Add(t);
                        }
                        else
                        {
                            NavTreeModel p = FindItemByID(t.ParentItemID);
                            // A child whose parent has not been attached yet, or was filtered out,
                            // gets a fallback model with no positive ItemID and is dropped.
                            if (p.ItemID > 0)
                            {
                                if (t.IsGroupItem)
                                {
                                    // Census groups have their Show flag replaced by the matching
                                    // country option. The group is still attached below whatever
                                    // the option says; only its flag changes.
                                    switch (t.NavClass)
                                    {
                                        case ENavigation_Class.Census:
                                            switch (t.ItemID)
                                            {
                                                case Constants.Nav_USCensuses: t.Show = DataSvc.ConfigService().GetOptions().US_Censuses; // US censuses
                                                    break;
                                                case Constants.Nav_UKCensuses: t.Show = DataSvc.ConfigService().GetOptions().UK_Censuses; // UK censuses
                                                    break;
                                                case Constants.Nav_CanadianCensuses: t.Show = DataSvc.ConfigService().GetOptions().Canadian_Censuses; // Canadian censuses
                                                    break;
                                                case Constants.Nav_IrishCensuses: t.Show = DataSvc.ConfigService().GetOptions().Irish_Censuses; // Irish censuses
                                                    break;
                                                case Constants.Nav_GermanCensuses: t.Show = DataSvc.ConfigService().GetOptions().German_Censuses; // German censuses
                                                    break;
                                                case Constants.Nav_NorwegianCensuses: t.Show = DataSvc.ConfigService().GetOptions().Norwegian_Censuses; // Norwegian censuses
                                                    break;
                                                case Constants.Nav_DenmarkCensuses: t.Show = DataSvc.ConfigService().GetOptions().Denmark_Censuses; // Danish censuses
                                                    break;
                                                case Constants.Nav_NetherlandsCensuses: t.Show = DataSvc.ConfigService().GetOptions().Netherlands_Censuses; // Dutch censuses
                                                    break;
                                                case Constants.Nav_FrenchCensuses: t.Show = DataSvc.ConfigService().GetOptions().French_Censuses; // French censuses
                                                    break;
                                            }
                                            break;
                                    }

                                    // The stored level is overwritten, so group depth always
                                    // follows the tree: a group under a level-2 parent becomes
                                    // level 3.
                                    t.Level = p.Level + 1;                                  
                                    p.SubGroups.Add(t);
                                }
                                else
                                {
                                    // Templates get level -1 and are placed by SortOrder among the
                                    // parent's children. The scan runs backward and inserts after
                                    // the last child whose sort order is less than or equal to the
                                    // template's. For example, with sort orders [5,10,20] and a
                                    // new value of 15, i=3 fails (15<20) and i=2 matches (15>=10),
                                    // so insertPos is 2. A value of 1 runs through every child and
                                    // is inserted at 0. Equal values go after existing ones, so
                                    // ties keep the order they were read in.
                                    t.Level = -1;
                                    int insertPos = 0;
                                    if (p.SubGroups.Count > 0)
                                    {
                                        // Groups are appended with Add and never sorted, so a
                                        // group attached after templates lands after them whatever
                                        // its own sort order.
                                        for (int i = p.SubGroups.Count;
                                                 i > 0;
                                                     i--)
                                        {
                                            if (t.SortOrder >= p.SubGroups[i - 1].SortOrder)
                                            {
                                                insertPos = i;
                                                break;
                                            }
                                        }
                                    }
                                    // A template takes its parent's navigation class in place of
                                    // its own.
                                    t.NavClass = p.NavClass;
                                    p.SubGroups.Insert(insertPos, t);
                                }
                            }
                        }
                        #endregion
                    }
                }
            }

        }
        #endregion

        #region Pivot Grid Layout Tree Model Support Methods

        /// <summary>
        /// Does the same search as FindItemByID, but over _PivotLayoutTree, so it can only be used
        /// while FillLayoutTreeModel is building that tree.
        /// </summary>
        private NavTreeModel FindLayoutByID(long itemID)
        {
            if (itemID > 0)
            {
                foreach (NavTreeModel t in _PivotLayoutTree.SubGroups)
                {
                    NavTreeModel subGrp = null;
                    if (TestItemForMatch(t, itemID, ref subGrp))
                    {
                        return subGrp;
                    }
                }
            }
            return new NavTreeModel();
        }

        /// <summary>
        /// Organizes a flat ist of TemplateGroup and Template Models into a hierarchical tree -
        /// with group's having sub-lists of sub-groups and their Templates
        /// </summary>
        public NavTreeModel FillLayoutTreeModel()
        {
            // The tree field is replaced on each call. If the database is not ready, the previous
            // tree is returned, or null if none has been built yet.
            if (DataSvc.FenvalixDBReady())
            {
                _PivotLayoutTree = new NavTreeModel();

                IEnumerable<NavTreeModel> layouts = GetLayoutTreeModels();

                List<NavTreeModel> layoutList = (List<NavTreeModel>)layouts;

                // If the list comes back null, the new empty root is returned.
                if (layoutList == null) return _PivotLayoutTree;

                foreach (NavTreeModel t in layoutList)
                {
                    // Unlike the navigation tree there is no includeNoShows option: hidden layouts
                    // and everything below them are always left out.
                    if (t.Show)
                    {
                        #region setup pivot templates into hierarchical tree
                        // User-defined layouts are turned into group items. Level 3 is set only so
                        // that they never take the level-1 root branch; the real level is worked
                        // out from the parent later on.
                        if (t.UserDefined)
                        {
                            t.IsGroupItem = true;
                            t.Level = 3;
                            // A user-defined layout with no parent is placed under a fixed parent
                            // ID chosen by its group class. A class not in the switch keeps a
                            // parent ID of 0, so the lookup fails and the layout is dropped.
                            if (t.ParentItemID == 0)
                            {
                                switch (t.GroupClass)
                                {
                                    case ETemplateGroupClass.Census:
                                        t.ParentItemID = 299659750710100395; // CENSUS_BAG
                                        break;
                                    case ETemplateGroupClass.SSArchive:
                                        t.ParentItemID = 299659802157144929; // SSARCHIVES_BAG
                                        break;
                                    case ETemplateGroupClass.LEO:
                                        t.ParentItemID = 299659916789124089; // LEO_BAG
                                        break;
                                    case ETemplateGroupClass.ClassLib:
                                        t.ParentItemID = 299660037192704518; // OTHER_BAG
                                        break;
                                }
                            }
                        }

                        // As in the navigation tree, level-1 groups become roots and everything
                        // else must find a parent that has already been attached.
                        if (t.IsGroupItem && (t.Level == 1))
                        {
                            _PivotLayoutTree.SubGroups.Add(t);
                        }
                        else
                        {
                            NavTreeModel p = FindLayoutByID(t.ParentItemID);

                            if (p.ItemID > 0)
                            {
                                if (t.IsGroupItem)
                                {
                                    // Group depth is worked out again from the parent, which also
                                    // replaces the placeholder level 3 given to user-defined
                                    // layouts.
                                    t.Level = p.Level + 1;
                                    p.SubGroups.Add(t);
                                }
                                else
                                {
                                    // Uses the same backward sort-order insertion as the
                                    // navigation tree: after the last sibling whose SortOrder is
                                    // less than or equal to this one, or at position 0.
                                    t.Level = -1;
                                    int insertPos = 0;
                                    if (p.SubGroups.Count > 0)
                                    {
                                        for (int i = p.SubGroups.Count;
                                                 i > 0;
                                                     i--)
                                        {
                                            if (t.SortOrder >= p.SubGroups[i - 1].SortOrder)
                                            {
                                                insertPos = i;
                                                break;
                                            }
                                        }
                                    }
                                    t.NavClass = p.NavClass;
                                    p.SubGroups.Insert(insertPos, t);
                                }
                            }

                        }
                        #endregion
                    }
                }
            }

            // Each call rebuilds the tree and returns it; nothing is cached for later calls.
            return _PivotLayoutTree;
        }
        #endregion
    }
}
