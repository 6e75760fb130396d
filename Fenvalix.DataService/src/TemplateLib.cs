/*
 * Keeps per-page lookup indexes over a template's banded header tree (bands that nest child bands
 * and column headers) and over the details page's field models. It also builds a flat per-page
 * collection in which each top-level band becomes a generated header field whose children are the
 * matched page fields. BuildBandedColumnsCollection reindexes the fields, then the bands and
 * columns, then clears and refills a two-way Guid cross-reference between header IDs and field
 * IDs. FindFieldModel, GetHdrByBandedColumnFieldID and ReorderFieldModels read those indexes, so
 * they depend on a prior build for the same page. Every index is a list of dictionaries addressed
 * by page number and grown on demand by the Reset methods. AddChildHeaderBand changes the band
 * tree in place, using GetHeaderParents to find a band's depth, and then reindexes the page.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.Models;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using System.Windows.Media.TextFormatting;

namespace Fenvalix.DataService
{
    /// <summary>
    /// This hold the shared methods, fields and properties relating to the TEMPLATE and sort of serves as an alternative to an abstract class,
    /// using ITemplateLib as an interface between RebLinkTemplate and RepLinkDetailTemplate so that each can access.
    /// </summary>

    public partial class TemplateLib : ITemplateLib
    {
        #region TemplateLib Members
        /// <summary>
        /// Cached reference to DetailsFieldPagesSetVM.Pages. GetColumnCollection and
        /// BuildBandedColumnsCollection fill it whenever it is null or empty, and
        /// ResetBandedSupport clears it, so it picks up the current pages after a reset.
        /// </summary>
        private ChangeTrackingCollection<FieldSetModelVM> _pagedColumnsCollection = null;
        /// <summary>
        /// Cached reference to _TemplateVM.BANDHEADERS.BandedPages, set lazily in the same way as
        /// _pagedColumnsCollection by GetBandsCollection and BuildBandedColumnsCollection.
        /// </summary>
        private ChangeTrackingCollection<GridBandedPageVM> _pagedBandsCollection = null;

        private Dictionary<string, object> _CommonDefs;
        private Dictionary<string, object> _DetailDefs;
        private Dictionary<string, object> _SourceDefs;
        protected TEMPLATEVM _TemplateVM;
        protected FieldSetModelVM _CommonFieldSetVM;
        /// <summary>
        /// Its Pages are read by list position in ReIndexFieldModels and
        /// BuildBandedColumnsCollection, but by their Page property in GetColumnCollection.
        /// </summary>
        protected FieldPagesSetModelVM DetailsFieldPagesSetVM;
        protected FieldSetModelVM SourceFieldSetVM;
        protected FieldSetModelVM DefSourceFieldSetVM;
        protected FieldSetModelVM ProjectFieldSetVM;
        protected FieldSetModelVM ObjectiveFieldSetVM;
        protected FieldSetModelVM TaskFieldSetVM;
        protected int _RepeatFieldOffset = 0;
        protected List<FieldModel> RepeatedFieldList;
        protected long? _SourceTemplateCode = null;

        private bool _InEditorMode = false;

        private NavTreeModel _FullNavTree;
        private List<NavTreeModel> _allTemplates;
        private NavTreeModel _PivotLayoutTree;

        /// <summary>
        /// Makes sure both banded-column dictionaries exist for pageno and empties them. Pages
        /// below pageno that are missing get empty dictionaries, and pages that already exist are
        /// left alone.
        /// </summary>
        public void ResetBandedColumnDicts(int pageno)
        {
            // Grows the list until index pageno is valid. For example, with Count 1 and pageno 2
            // it adds two dictionaries, at indexes 1 and 2.
            while(_BandedColXRefDicts.Count <= pageno)
            {
                _BandedColXRefDicts.Add(new Dictionary<Guid, Guid>());
            }
            _BandedColXRefDicts[pageno].Clear();
            while (_BandedColFieldsIndexDicts.Count <= pageno)
            {
                _BandedColFieldsIndexDicts.Add(new Dictionary<Guid, FieldModelVM>());
            }
            _BandedColFieldsIndexDicts[pageno].Clear();
        }
        /// <summary>
        /// Same grow-then-clear pattern as ResetBandedColumnDicts, applied to the FieldID-to-field
        /// index for one page.
        /// </summary>
        public void ResetFieldDictionaries(int pageno)
        {
            while (_FieldsIndexDicts.Count <= pageno)
            {
                _FieldsIndexDicts.Add(new Dictionary<Guid, FieldModelVM>());
            }
            _FieldsIndexDicts[pageno].Clear();
        }

        /// <summary>
        /// Grows and clears the three band-side indexes for one page: columns by ColID, bands by
        /// BandID, and each band's direct child columns. AddBandToIndex then refills them.
        /// </summary>
        public void ResetBandsDictionaries(int pageno)
        {
            while(_ColumnsIndexDicts.Count <= pageno)
            {
                _ColumnsIndexDicts.Add(new Dictionary<Guid, FenvalixTemplateColumnVM>());
            }
            _ColumnsIndexDicts[pageno].Clear();
            while (_BandsIndexDicts.Count <= pageno)
            {
                _BandsIndexDicts.Add(new Dictionary<Guid, FenvalixTemplateHeaderBandVM>());
            }
            _BandsIndexDicts[pageno].Clear();
            while (_BandToColLinkDict.Count <= pageno)
            {
                _BandToColLinkDict.Add(new Dictionary<Guid, List<FenvalixTemplateColumnVM>>());
            }
            _BandToColLinkDict[pageno].Clear();
        }
        /// <summary>
        /// Depth-first indexing of one band subtree. Child bands are numbered by sibling order and
        /// indexed before the band's own columns, so FieldGuids receives column IDs in
        /// left-to-right tree order. The caller must have given parentBandVM a non-empty BandID.
        /// </summary>
        private void AddBandToIndex(int pageno, FenvalixTemplateHeaderBandVM parentBandVM)
        {
            // Dictionary.Add throws ArgumentException on a repeated BandID, so each band may
            // appear only once in the page's tree.
            _BandsIndexDicts[pageno].Add(parentBandVM.BandID, parentBandVM);
            int pos = 0;
            foreach (var band in parentBandVM.ChildBands)
            {
                band.BandPosition = pos;
                pos++;
                // Bands created without an ID (Guid.Empty) get a fresh one here, before the
                // recursive call indexes them by that ID.
                if(band.BandID == Guid.Empty)
                {
                    band.BandID = Guid.NewGuid();
                }
                AddBandToIndex(pageno, band);
            }
            List<FenvalixTemplateColumnVM> bandCols = new List<FenvalixTemplateColumnVM>();
            foreach (var col in parentBandVM.ChildColumns)
            {
                if(col.ColID == Guid.Empty)
                {
                    col.ColID = Guid.NewGuid();
                }
                // A column header with a ColID that is already present throws here, in the same
                // way as a repeated band.
                _ColumnsIndexDicts[pageno].Add(col.ColID, col);
                bandCols.Add(col);
                // FieldGuids is a single list rather than a per-page one, so after this it holds
                // only the columns of the page indexed last.
                FieldGuids.Add(col.ColID);
            }
            // Only bands that directly own columns get an entry. RepairBandLink uses these lists
            // to restore columns that have gone missing from leaf bands.
            if (bandCols.Count > 0)
            {
                _BandToColLinkDict[pageno].Add(parentBandVM.BandID, bandCols);
            }
        }
        /// <summary>
        /// Rebuilds the band, column and band-to-column indexes for one page from _TemplateVM.
        /// Positions of top-level bands are renumbered 0, 1, 2… and empty IDs are filled in along
        /// the way.
        /// </summary>
        public void ReIndexBandedPage(int pageno)
        {
            // Cleared first so that FieldGuids reflects only this page's columns once the pass
            // ends.
            FieldGuids.Clear();
            ResetBandsDictionaries(pageno);
            int pos = 0;
            // When the page does not exist in the template, the indexes for pageno stay empty and
            // FieldGuids stays empty.
            if (_TemplateVM.BANDHEADERS.BandedPages.Count > pageno)
            {
                foreach (FenvalixTemplateHeaderBandVM band in _TemplateVM.BANDHEADERS.BandedPages[pageno].PageBands)
                {
                    band.BandPosition = pos;
                    pos++;
                    if (band.BandID == Guid.Empty)
                    {
                        band.BandID = Guid.NewGuid();
                    }
                    AddBandToIndex(pageno, band);
                }
            }
        }
        /// <summary>
        /// Sets XPOSITION to 0, 1, 2... in FieldGuids order, e.g. three columns give positions 0, 1
        /// and 2. A FieldGuids entry missing from the cross-reference (a column with no matching
        /// field) is skipped; a cross-referenced field must be in _FieldsIndexDicts, otherwise the
        /// lookup throws KeyNotFoundException. That means it must run after
        /// BuildBandedColumnsCollection for the same page.
        /// </summary>
        public void ReorderFieldModels(int pageno)
        {
            int pos = 0;
            foreach (var xref in FieldGuids)
            {
                // FieldGuids holds ColIDs, so each hit maps a column header to the page field that
                // CreateHeaderFieldModelForBandedColumns matched to it by name.
                if (!_BandedColXRefDicts[pageno].TryGetValue(xref, out Guid fieldID))
                {
                    continue;
                }
                _FieldsIndexDicts[pageno][fieldID].XPOSITION = pos;
                pos++;
            }
        }
        /// <summary>
        /// Rebuilds the FieldID index for one page from DetailsFieldPagesSetVM.Pages[pageno],
        /// treating pageno as a list position. A pageno past the end throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public void ReIndexFieldModels(int pageno)
        {
            ResetFieldDictionaries(pageno);
            foreach (FieldModelVM fm in DetailsFieldPagesSetVM.Pages[pageno].Fields)
            {
                // Fields without an ID get one, so every indexed field has a usable key.
                if (fm.FieldID == Guid.Empty)
                {
                    fm.FieldID = Guid.NewGuid();
                }
                // When two fields share a FieldID, the first one stays indexed and later ones are
                // skipped instead of throwing.
                if (!_FieldsIndexDicts[pageno].ContainsKey(fm.FieldID))
                {
                    _FieldsIndexDicts[pageno].Add(fm.FieldID, fm);
                }
            }
        }
        /// <summary>
        /// Replaces every per-page list with a new empty one and drops both cached page
        /// collections. The Reset methods and GetBandedColumnsCollection then regrow the lists on
        /// demand, and the next Get or Build call re-reads the pages from the template.
        /// </summary>
        public void ResetBandedSupport()
        {
            _BandedColXRefDicts = new List<Dictionary<Guid, Guid>>();
            _BandToColLinkDict = new List<Dictionary<Guid, List<FenvalixTemplateColumnVM>>>();
            _ColumnsIndexDicts = new List<Dictionary<Guid, FenvalixTemplateColumnVM>>();
            _BandsIndexDicts = new List<Dictionary<Guid, FenvalixTemplateHeaderBandVM>>();
            _FieldsIndexDicts = new List<Dictionary<Guid, FieldModelVM>>();
            _BandedColFieldsIndexDicts = new List<Dictionary<Guid, FieldModelVM>>();
            _bandedColumnsCollection = new List<ChangeTrackingCollection<FieldModelVM>>();
            _pagedColumnsCollection = null;
            _pagedBandsCollection = null;
            FieldGuids = new List<Guid>();
        }
        /// <summary>
        /// Maps a BandID through the cross-reference to the generated header field for that band.
        /// It returns null when the ID is not cross-referenced. The page's dictionaries must
        /// already exist, or the list index throws.
        /// </summary>
        public FieldModelVM GetBandedColumnFieldModelByBandID(int pageno, Guid BandID)
        {
            if (_BandedColXRefDicts[pageno].ContainsKey(BandID))
            {
                return _BandedColFieldsIndexDicts[pageno][_BandedColXRefDicts[pageno][BandID]];
            }
            return null;
        }
        /// <summary>
        /// Given a field ID from the cross-reference, returns the header behind it: the band view
        /// model if the partner ID is a BandID, otherwise the column view model if it is a ColID,
        /// and null in every other case.
        /// </summary>
        public object GetHdrByBandedColumnFieldID(int pageno, Guid FieldID)
        {
            if(_BandedColXRefDicts[pageno].ContainsKey(FieldID))
            {
                // The cross-reference stores both directions, so a FieldID key yields its BandID
                // or ColID.
                Guid key = _BandedColXRefDicts[pageno][FieldID];
                if(_BandsIndexDicts[pageno].ContainsKey(key))
                {
                    return _BandsIndexDicts[pageno][key];
                }
                else
                {
                    if (_ColumnsIndexDicts[pageno].ContainsKey(key))
                    {
                        return _ColumnsIndexDicts[pageno][key];
                    }
                }
            }
            return null;
        }
        /// <summary>
        /// Returns the Fields of the page set whose Page property equals pageno, or null when no
        /// page set has that number. It reads the cached page list and never rebuilds any index.
        /// </summary>
        public ChangeTrackingCollection<FieldModelVM> GetColumnCollection(int pageno)
        {
            // The cache is refreshed only while it is null or empty, so a replaced Pages
            // collection is seen only after ResetBandedSupport.
            if (_pagedColumnsCollection == null || _pagedColumnsCollection.Count == 0)
            {
                _pagedColumnsCollection = DetailsFieldPagesSetVM.Pages;
            }
            foreach (FieldSetModelVM avm in _pagedColumnsCollection)
            {
                if (avm.Page == pageno)
                {
                    return avm.Fields;
                }
            }
            return null;
        }

        // In the dual monitor situation, the ChildBands does not get populated in all BandHeader with Band and Col headers on the first row.  Tend to happen at the start
        // of second monitor working session.  RepairBandLink recovers the correct link to the child columns after receiving a large number of property updates from the
        // first monitor - linking load. Only had to deal with child columns since ChildBands was populated in the first instance.
        private void RepairBandLink(int pageno, FenvalixTemplateHeaderBandVM bandHeader)
        {
            // Post-order: descendants are repaired first, so every leaf in the subtree is visited
            // before its ancestors are checked.
            foreach (var band in bandHeader.ChildBands)
            {
                RepairBandLink(pageno, band);
            }
            if (bandHeader.ChildBands.Count == 0 && bandHeader.ChildColumns.Count == 0)  // reached a leaf node.
            {
                // Relies on _BandToColLinkDict from the last ReIndexBandedPage for this page. The
                // same column view model instances recorded then are added back to the leaf.
                if (bandHeader.BandID != Guid.Empty && _BandToColLinkDict[pageno].ContainsKey(bandHeader.BandID))
                {
                    foreach (var col in _BandToColLinkDict[pageno][bandHeader.BandID])
                    {
                        bandHeader.ChildColumns.Add(col);
                    }
                }
            }
        }

        /// <summary>
        /// Returns the band list of the page whose Page property equals pageno, or null. Before
        /// returning, it runs RepairBandLink over each top-level band so that leaf bands hold their
        /// columns again.
        /// </summary>
        public ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> GetBandsCollection(int pageno)
        {
            if (_pagedBandsCollection == null || _pagedBandsCollection.Count == 0)
            {
                _pagedBandsCollection = _TemplateVM.BANDHEADERS.BandedPages;
            }
            foreach (GridBandedPageVM avm in _pagedBandsCollection)
            {
                if (avm.Page == pageno)
                {
                    // Repair runs on every call, but it only adds to bands that have neither child
                    // bands nor columns, so a tree that is already complete is left unchanged.
                    foreach (var bandheader in avm.PageBands)
                    {
                        RepairBandLink(pageno, bandheader);
                    }
                    return avm.PageBands;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the flat banded collection for a page and builds it only when needed. Missing
        /// pages up to pageno get empty collections first.
        /// </summary>
        public ChangeTrackingCollection<FieldModelVM> GetBandedColumnsCollection(int pageno, bool forceRefresh)
        {
            while (_bandedColumnsCollection.Count <= pageno)
            {
                _bandedColumnsCollection.Add(new ChangeTrackingCollection<FieldModelVM>(new List<FieldModelVM>()));
            }
            // A rebuild happens when the collection is empty or forceRefresh is true. The
            // non-short-circuit | evaluates both operands, which has no effect here because both
            // are plain reads.
            if (_bandedColumnsCollection[pageno].Count == 0 | forceRefresh) { BuildBandedColumnsCollection(pageno); }
            return _bandedColumnsCollection[pageno];
        }
        /// <summary>
        /// Produces the flat list for one page: one generated header field per top-level band, with
        /// nested headers and matched fields as its ChildItems, followed by every page field that
        /// no column claimed.
        /// </summary>
        public void BuildBandedColumnsCollection(int pageNo)
        {
            if (_pagedBandsCollection == null || _pagedBandsCollection.Count == 0)
            {
                _pagedBandsCollection = _TemplateVM.BANDHEADERS.BandedPages;
            }

            if (_pagedColumnsCollection == null || _pagedColumnsCollection.Count == 0)
            {
                _pagedColumnsCollection = DetailsFieldPagesSetVM.Pages;
            }
            // Reindex each time out of cautiousness - flexibility if it changed, and low payback - it is fast since no sequencing.
            ReIndexFieldModels(pageNo);
            ReIndexBandedPage(pageNo);
            // The cross-reference is cleared only after both reindexes and right before the header
            // loop, because the Add calls below throw on keys left over from an earlier build.
            ResetBandedColumnDicts(pageNo);
            // Unlike GetBandedColumnsCollection, this pads with null and then either clears the
            // existing collection or creates one. Clearing keeps the same instance that callers
            // may already hold.
            while (_bandedColumnsCollection.Count <= pageNo)
            {
                _bandedColumnsCollection.Add(null);
            }
            if(_bandedColumnsCollection[pageNo] != null)
            {
                _bandedColumnsCollection[pageNo].Clear();
            }
            else
            {
                _bandedColumnsCollection[pageNo] = new ChangeTrackingCollection<FieldModelVM>(new List<FieldModelVM>());
            }
            // When the page has no band tree, no header anchors are added and the collection ends
            // up holding only the page fields.
            if(_pagedBandsCollection.Count > pageNo)
            {
                foreach (FenvalixTemplateHeaderBandVM band in _pagedBandsCollection[pageNo].PageBands)
                {
                    FieldModelVM fmHdrAnchor = CreateHeaderFieldModelForBandedColumns(pageNo, band);
                    // Both directions are recorded so that lookups work from a BandID and from the
                    // generated FieldID alike.
                    _BandedColXRefDicts[pageNo].Add(band.BandID, fmHdrAnchor.FieldID);
                    _BandedColXRefDicts[pageNo].Add(fmHdrAnchor.FieldID, band.BandID);
                    _bandedColumnsCollection[pageNo].Add(fmHdrAnchor);
                }
            }
            // Uses the page at list position pageNo, whereas GetColumnCollection selects a page by
            // its Page property.
            foreach (FieldModelVM fm in _pagedColumnsCollection[pageNo].Fields)
            {
                if (fm.ALLPAGES)
                {
                    // Walks up the Parent chain that the header creation just set, so every
                    // generated header above an all-pages field is marked ALLPAGES too. Fields
                    // without the flag never clear it on their ancestors.
                    for (FieldModelVM fmParent = fm; fmParent.Parent != null; fmParent = fmParent.Parent)
                    {
                        fmParent.Parent.ALLPAGES = fm.ALLPAGES;
                    }
                }
                // Fields already cross-referenced to a column are reachable through their header's
                // ChildItems, so only unclaimed fields are added at the top level, each at most
                // once.
                if (!_BandedColXRefDicts[pageNo].ContainsKey(fm.FieldID) && !_bandedColumnsCollection[pageNo].Contains(fm))
                {
                    _bandedColumnsCollection[pageNo].Add(fm);
                }
            }
        }
        /// <summary>
        /// Recursively turns one band into a header FieldModelVM. Nested bands become nested header
        /// fields, and each column header adopts the page field whose INFODESCCODE text equals the
        /// column's FieldName.
        /// </summary>
        private FieldModelVM CreateHeaderFieldModelForBandedColumns(int pageno, FenvalixTemplateHeaderBandVM band)
        {
            // Empty header text gets a label of three spaces. XPOSITION takes the band's sibling
            // position set by ReIndexBandedPage, which must therefore run before this.
            FieldModelVM rtnModelVM =
                new FieldModelVM(new FieldModel())
                {
                    INFOTYPECODE = 100,
                    HEADERLABEL = string.IsNullOrEmpty(band.HeaderText) ? "   " : band.HeaderText,
                    Height = band.HeaderHeight,
                    AllowChildOverlay = false,
                    ExtendedHeight = 0.0,
                    XPOSITION = band.BandPosition,
                    FREEZECOL = band.Frozen,
                    IsHeaderBand = true,
                    FieldID = Guid.NewGuid(),
                    Parent = null,
                    ChildItems = new ObservableCollection<FieldModelVM>()
                };
            // The header is indexed in both the banded-header index and the general field index,
            // so FindFieldModel and ReorderFieldModels can reach it through the cross-reference.
            _BandedColFieldsIndexDicts[pageno].Add(rtnModelVM.FieldID, rtnModelVM);
            _FieldsIndexDicts[pageno].Add(rtnModelVM.FieldID, rtnModelVM);
            // handle child bands:
            foreach (var childBand in band.ChildBands)
            {
                FieldModelVM childBandFMHdr = CreateHeaderFieldModelForBandedColumns(pageno, childBand);
                _BandedColXRefDicts[pageno].Add(childBand.BandID, childBandFMHdr.FieldID);
                _BandedColXRefDicts[pageno].Add(childBandFMHdr.FieldID, childBand.BandID);
                rtnModelVM.ChildItems.Add(childBandFMHdr);
                // Sets Parent on every child gathered so far each time a child band is added.
                // Because it re-sets the same value, the result is that all child headers point to
                // this header.
                foreach(var child in rtnModelVM.ChildItems)
                {
                    child.Parent = rtnModelVM;
                }
            }
            // handle child columns
            foreach (var cHead in band.ChildColumns)
            {
                // Linear search per column header, so a page with n fields and m columns costs
                // about n×m comparisons. The first matching field wins.
                foreach (var field in _pagedColumnsCollection[pageno].Fields)
                {
                    // string.Compare with no options is a case-sensitive, culture-sensitive
                    // comparison, and 0 means equal.
                    if (string.Compare(field.INFODESCCODE.ToString(), cHead.FieldName) == 0)
                    {
                        field.Parent = rtnModelVM;
                        field.ExtendedHeight = cHead.ExtendedHeight;
                        field.Height = cHead.BaseHeight;
                        rtnModelVM.ChildItems.Add(field);
                        // When two column headers match the same field, the second pair of Adds
                        // throws on the repeated field key, so each field can back only one column
                        // per page.
                        _BandedColXRefDicts[pageno].Add(cHead.ColID, field.FieldID);
                        _BandedColXRefDicts[pageno].Add(field.FieldID, cHead.ColID);
                        break;
                    }
                }
            }
            return rtnModelVM;
        }
        /// <summary>
        /// Depth-first search whose parentBands list acts as the current path, with the last
        /// element being the band under test. On success the list holds the sought item's
        /// ancestors. For A containing B containing column C: seeking C leaves [A, B], seeking B
        /// leaves [A], and seeking A leaves [].
        /// </summary>
        private bool TestHeaderBand(object soughtheader, List<FenvalixTemplateHeaderBandVM> parentBands)
        {
            bool haveMatch = false;
            if (soughtheader.GetType() == typeof(FenvalixTemplateHeaderBandVM))
            {
                // Comparisons are by reference with == on object, and a type check is required
                // first so that a column is never compared as a band.
                haveMatch = (soughtheader == parentBands[parentBands.Count - 1]);
            }
            if (haveMatch)
            {
                // The matched band is removed so that the path holds only its ancestors.
                parentBands.RemoveAt(parentBands.Count - 1);
                return true;
            }

            foreach (FenvalixTemplateHeaderBandVM childBand in parentBands[parentBands.Count - 1].ChildBands)
            {
                parentBands.Add(childBand);
                if (TestHeaderBand(soughtheader, parentBands))
                {
                    return true;
                }
                else
                {
                    // A subtree that failed is removed from the path again before the next sibling
                    // is tried.
                    parentBands.Remove(childBand);
                }
            }

            // Columns are checked after all child bands. On a match the owning band stays on the
            // path, so a column's parent band counts toward its depth.
            if ((soughtheader.GetType() == typeof(FenvalixTemplateColumnVM)) && parentBands[parentBands.Count - 1].ChildColumns.Count > 0)
            {
                foreach (var column in parentBands[parentBands.Count - 1].ChildColumns)
                {
                    if (soughtheader == column)
                    {
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Lists all the header bands (if any) that are parents to the header passed in as well as positioning for further searching.
        /// </summary>
        /// <param name="pageno"></param>
        /// <param name="soughtHeader"></param>
        /// <param name="parentBands"></param>
        /// <returns></returns>
        public bool GetHeaderParents(int pageno, object soughtHeader, out List<FenvalixTemplateHeaderBandVM> parentBands)
        {
            // Tries each top-level band of the page as a path root. It returns true with the
            // ancestor list, and that list's Count is the header's depth (0 for a top-level band).
            parentBands = new List<FenvalixTemplateHeaderBandVM>();
            if (_TemplateVM.BANDHEADERS.BandedPages.Count > 0)
            {
                if (pageno >= 0 && pageno < _TemplateVM.BANDHEADERS.BandedPages.Count)
                {
                    foreach (FenvalixTemplateHeaderBandVM band in _TemplateVM.BANDHEADERS.BandedPages[pageno].PageBands)
                    {
                        // The path is reset for each root because a failed search can leave
                        // entries behind from the previous root.
                        parentBands.Clear();
                        parentBands.Add(band);
                        if (TestHeaderBand(soughtHeader, parentBands))
                        {
                            return true;
                        }
                    }
                    // Not found on a valid page gives null, while the error branches below return
                    // false with an empty list, so callers should rely on the return value.
                    parentBands = null;
                    return false;
                }
                else
                {
                    // A bad page number or a template with no band pages also shows an error
                    // dialog and writes a log entry.
                    DataSvc.DialogService().ShowErrorMessage("Invalid page number.", "Failed attempt to find header band.", null);
                    LogUtil.Log($"TemplateLib.FindHeaderBand:  Invalid page number found -   {pageno}", ELogPriority.Error);
                    return false;
                }
            }
            else
            {
                DataSvc.DialogService().ShowErrorMessage("No templete pages exist.", "Failed attempt to find header band.", null);
                LogUtil.Log($"TemplateLib.FindHeaderBand:  No template pages exist.", ELogPriority.Error);
                return false;
            }
        }
        /// <summary>
        /// Maps a band or column header view model to its field model through the cross-reference
        /// and the field index. Only those two exact runtime types are recognised.
        /// </summary>
        public FieldModelVM FindFieldModel(int pageno, object header)
        {
            FieldModelVM rtnVM = null;
            // Any failure (a null header, a page without dictionaries, an ID missing from the
            // cross-reference or the index) is caught and yields null.
            try {
                if (header.GetType() == typeof(FenvalixTemplateHeaderBandVM))
                {
                    rtnVM = _FieldsIndexDicts[pageno][_BandedColXRefDicts[pageno][((FenvalixTemplateHeaderBandVM)header).BandID]];
                }
                else if (header.GetType() == typeof(FenvalixTemplateColumnVM))
                {
                    rtnVM = _FieldsIndexDicts[pageno][_BandedColXRefDicts[pageno][((FenvalixTemplateColumnVM)header).ColID]];
                }
            }
            catch (Exception)
            {
            }
            return rtnVM;
        }
        /// <summary>
        /// Depth-first match of a field against a band subtree: a band whose BandID equals the
        /// FieldID, then child bands, then the band's own columns by FieldName against the
        /// INFODESCCODE text.
        /// </summary>
        private object FindFMMatch(FieldModelVM soughtFM, FenvalixTemplateHeaderBandVM header)
        {
            if (header.BandID == soughtFM.FieldID)
            {
                return header;
            }
            foreach (FenvalixTemplateHeaderBandVM childHdr in header.ChildBands)
            {
                object rs = FindFMMatch(soughtFM, childHdr);
                if (rs != null)
                {
                    return rs;
                }
            }
            // Child bands have already been searched by this point, so a matching column in a
            // deeper band wins over one owned directly by this band.
            foreach (FenvalixTemplateColumnVM colHdr in header.ChildColumns)
            {
                if (colHdr.FieldName == soughtFM.INFODESCCODE.ToString())
                {
                    return colHdr;
                }
            }
            return null;
        }
        /// <summary>
        /// Reverse lookup from a field model to its header. Generated header fields go through the
        /// cross-reference first, and everything else falls back to searching the page's band tree.
        /// </summary>
        public object FindFieldModel(int pageno, FieldModelVM fmHdr)
        {
            // The Count check avoids an index error on the cross-reference list when no build has
            // run for this page yet.
            if (fmHdr.IsHeaderBand && _BandedColXRefDicts.Count > pageno)
            {
                object hdr = GetHdrByBandedColumnFieldID(pageno, fmHdr.FieldID);
                if (hdr != null)
                {
                    return hdr;
                }
            }
            // Indexes BandedPages directly, so pageno must be a valid page of the template here.
            foreach (FenvalixTemplateHeaderBandVM header in _TemplateVM.BANDHEADERS.BandedPages[pageno].PageBands)
            {
                object rs = FindFMMatch(fmHdr, header);
                if (rs != null)
                {
                    return rs;
                }
            }
            return null;
        }

        // Precondition:  rowNo is zero-based (0 = first)
        private void GetRowBandsFromColumn(int pageno, List<FenvalixTemplateHeaderBandVM> BandsInRow, FenvalixTemplateHeaderBandVM aBand, int rowNo, int currentRow)
        {
            // Collects the bands at depth rowNo below aBand, where aBand itself is at currentRow.
            // For rowNo 1 and a top band A with children B and C, both B and C are added.
            if (rowNo == currentRow)
            {
                BandsInRow.Add(aBand);
                return;
            }
            if (currentRow < rowNo)
            {
                // currentRow is a by-value copy incremented once before the loop, so all siblings
                // are visited at the same depth. Branches that end above rowNo add nothing.
                currentRow++;
                foreach (var band in aBand.ChildBands)
                {
                    GetRowBandsFromColumn(pageno, BandsInRow, band, rowNo, currentRow);
                }
            }
        }

        /// <summary>
        /// Returns every band on the page that sits at the same depth as header, taken from across
        /// all top-level bands. The list is empty when GetHeaderParents cannot find the header.
        /// </summary>
        private List<FenvalixTemplateHeaderBandVM> GetAllBandsInSameRow(int pageno, FenvalixTemplateHeaderBandVM header)
        {
            int currentRow = 0;
            List<FenvalixTemplateHeaderBandVM> bandsInRow = new List<FenvalixTemplateHeaderBandVM>();
            if (GetHeaderParents(pageno, header, out List<FenvalixTemplateHeaderBandVM> parents))
            {
                // The number of ancestors equals the zero-based row, so a top-level band gives row
                // 0.
                int rowOffset = parents.Count;
                foreach (var band in _TemplateVM.BANDHEADERS.BandedPages[pageno].PageBands)
                {
                    GetRowBandsFromColumn(pageno, bandsInRow, band, rowOffset, currentRow);
                }
            }
            return bandsInRow;
        }

        /// <summary>
        /// True when any indexed column of the page is an extended header, and false for an empty
        /// index. It reads _ColumnsIndexDicts, so ReIndexBandedPage must have run for pageno.
        /// </summary>
        public bool HasColumnsExtended(int pageno)
        {
            bool anyExtended = false;
            foreach (KeyValuePair<Guid, FenvalixTemplateColumnVM> entry in _ColumnsIndexDicts[pageno])
            {
                anyExtended |= entry.Value.IsExtendedHeader;
            }
            return anyExtended;
        }
        /// <summary>
        /// Descends to targetDepth and inserts a new row of bands there. selectedBand is passed
        /// down the recursion, so the selected band at the target depth takes the "selected"
        /// branch, and every other band at the target depth takes the wrapping branch.
        /// </summary>
        private void AddNewRowatDepth(int pageno, int startingDepth, int targetDepth, FenvalixTemplateHeaderBandVM parentBand, FenvalixTemplateHeaderBandVM selectedBand=null)
        {
            // targetDepth is the selected band's depth, so every band at that depth gets a new row
            // under it. This keeps all columns at the same number of header rows.
            if (startingDepth == targetDepth)
            {
                // Reference comparison, so only the exact selected instance takes this branch.
                if(parentBand == selectedBand)
                {
                    // This is the child array of the selected band:  expand all spanning bands from the level of this parent and attach them as it's children.
                    // Similarly with the column headers.
                    List<FenvalixTemplateHeaderBandVM> priorHeaders = new List<FenvalixTemplateHeaderBandVM>();
                    List<FenvalixTemplateColumnVM> priorColumns = new List<FenvalixTemplateColumnVM>();
                    // Each child's Model is wrapped in a new view model before the parent's child
                    // collections are replaced below.
                    foreach(var hdr in parentBand.ChildBands)
                    {
                        priorHeaders.Add(new FenvalixTemplateHeaderBandVM(hdr.Model));
                    }
                    foreach (var col in parentBand.ChildColumns)
                    {
                        priorColumns.Add(new FenvalixTemplateColumnVM(col.Model));
                    }
                    // Fresh collections replace the old ones rather than clearing them, so the
                    // loops below fill new lists.
                    parentBand.ChildColumns = new ChangeTrackingCollection<FenvalixTemplateColumnVM>(new List<FenvalixTemplateColumnVM>());
                    parentBand.ChildBands = new ChangeTrackingCollection<FenvalixTemplateHeaderBandVM>(new List<FenvalixTemplateHeaderBandVM>());
                    // Each former child band gets its own "New Band" wrapper. For example, a
                    // selected band with child bands X and Y ends up with two "New Band" children
                    // holding X and Y respectively.
                    for(int i = 0; i < priorHeaders.Count; i++)
                    {
                        FenvalixTemplateHeaderBandVM childHdr = new FenvalixTemplateHeaderBandVM(new FenvalixTemplateHeaderBand()
                        {
                            HeaderHeight = parentBand.HeaderHeight,
                            AllowChildOverlay = parentBand.AllowChildOverlay || string.IsNullOrEmpty(parentBand.HeaderText.Trim()),
                            BandPosition = i,
                            ChildBands = new List<FenvalixTemplateHeaderBand>(),
                            ChildColumns = new List<FenvalixTemplateColumn>(),
                            Frozen = parentBand.Frozen,
                            HeaderText = "New Band"
                        });
                        // The new wrapper is indexed at once, which requires this page's band
                        // index to exist. ReIndexBandedPage rebuilds it at the end of
                        // AddChildHeaderBand anyway.
                        childHdr.BandID = Guid.NewGuid();
                        _BandsIndexDicts[pageno].Add(childHdr.BandID, childHdr);
                        if (priorHeaders.Count > 0)
                        {
                            childHdr.ChildBands.Add(priorHeaders[i]);
                            parentBand.ChildBands.Add(childHdr);
                        }
                    }
                    // Columns get one wrapper each, with positions starting again at 0.
                    // ReIndexBandedPage later renumbers all sibling positions in tree order.
                    for (int i = 0; i < priorColumns.Count; i++)
                    {
                        FenvalixTemplateHeaderBandVM childHdr = new FenvalixTemplateHeaderBandVM(new FenvalixTemplateHeaderBand()
                        {
                            HeaderHeight = parentBand.HeaderHeight,
                            AllowChildOverlay = parentBand.AllowChildOverlay || string.IsNullOrEmpty(parentBand.HeaderText.Trim()),
                            BandPosition = i,
                            ChildBands = new List<FenvalixTemplateHeaderBand>(),
                            ChildColumns = new List<FenvalixTemplateColumn>(),
                            Frozen = parentBand.Frozen,
                            HeaderText = "New Band"
                        });
                        childHdr.BandID = Guid.NewGuid();
                        _BandsIndexDicts[pageno].Add(childHdr.BandID, childHdr);
                        if (priorColumns.Count > 0)
                        {
                            childHdr.ChildColumns.Add(priorColumns[i]);
                            parentBand.ChildBands.Add(childHdr);
                        }
                    }
                }
                else
                {
                    // When a band higher than the selected band is being extended, because the width has been applied above, the level being reviewed is the one 
                    // to extend (sibling to the one that was applied or can be applied) - this piece catches the one that was applied - siblings in the other clause
                    // are atatched to it when found.  Any further siblings that don't have the extended width will be in the grouping above but not this clause.
                    FenvalixTemplateHeaderBandVM childHdr = new FenvalixTemplateHeaderBandVM(new FenvalixTemplateHeaderBand()
                    {
                        HeaderHeight = parentBand.HeaderHeight,
                        AllowChildOverlay = parentBand.AllowChildOverlay || string.IsNullOrEmpty(parentBand.HeaderText.Trim()),
                        BandPosition = 0,
                        ChildBands = new List<FenvalixTemplateHeaderBand>(),
                        ChildColumns = new List<FenvalixTemplateColumn>(),
                        Frozen = parentBand.Frozen,
                        HeaderText = string.Empty
                    });
                    // Moves the existing view model instances as they are, without copying. The
                    // blank wrapper is given no BandID here, and ReIndexBandedPage later assigns
                    // one to any band whose BandID is empty.
                    foreach (FenvalixTemplateHeaderBandVM vhdr in parentBand.ChildBands)
                    {
                        childHdr.ChildBands.Add(vhdr);
                    }
                    foreach (FenvalixTemplateColumnVM colHdr in parentBand.ChildColumns)
                    {
                        childHdr.ChildColumns.Add(colHdr);
                    }
                    // After this the band has exactly one child, the blank wrapper, which makes
                    // the subtree one row deeper.
                    parentBand.ChildColumns = new ChangeTrackingCollection<FenvalixTemplateColumnVM>(new List<FenvalixTemplateColumnVM>());
                    parentBand.ChildBands = new ChangeTrackingCollection<FenvalixTemplateHeaderBandVM>(new List<FenvalixTemplateHeaderBandVM>());
                    parentBand.ChildBands.Add(childHdr);
                }
            }
            else
            {
                // Goes one level down for every child. A band above the target depth that has no
                // children and no columns is left unchanged.
                startingDepth++;
                foreach(var band in parentBand.ChildBands)
                {
                    AddNewRowatDepth(pageno, startingDepth, targetDepth, band, selectedBand);
                }
                // A band above the target depth that owns column headers cannot take the new row
                // at the right depth, so it raises one alert and one log entry per such band.
                if(parentBand.ChildColumns.Count > 0)
                {
                    DataSvc.DialogService().ShowAlertMessage("Band header not found at target depth.", "Adding Child Band Issue", null);
                    LogUtil.Log($"Problem while adding new child band below targetDepth: {targetDepth}  looking at depth: {startingDepth - 1}  Found column header", ELogPriority.Error);
                    return;
                }

            }
        }
        /// <summary>
        /// Adds a header row beneath parentBand, and with it a matching blank row beneath every
        /// other band at the same depth. It then recalculates column extensions for each top-level
        /// band and reindexes the page. Nothing happens if parentBand cannot be found on the page.
        /// </summary>
        public void AddChildHeaderBand(int pageno, FenvalixTemplateHeaderBandVM parentBand)
        {
            if(GetHeaderParents(pageno, parentBand, out List<FenvalixTemplateHeaderBandVM> parents))
            {
                int depthCount = parents.Count;
                // When the existing child row is entirely blank, it is reused instead of adding
                // another row.
                if (parentBand.ChildBands.Count > 0)
                {
                    bool IsAllBlankRow = true;
                    foreach (FenvalixTemplateHeaderBandVM lit in parentBand.ChildBands)
                    {
                        // HeaderText.Trim() requires non-null header text on each child band.
                        IsAllBlankRow &= string.IsNullOrEmpty(lit.HeaderText.Trim());
                    }
                    // Blank children become labelled "<Band>" bands without overlay, their column
                    // extensions are reset with 0.0, and the method returns early without
                    // reindexing.
                    if (IsAllBlankRow)
                    {
                        foreach (FenvalixTemplateHeaderBandVM lit in parentBand.ChildBands)
                        {
                            lit.HeaderText = "<Band>";
                            lit.AllowChildOverlay = false;
                            ResetColumnExtensions(pageno, lit, 0.0);
                        }
                        return;
                    }
                }
                // Each top-level band starts at depth 0, so the insert happens at parentBand's own
                // depth in every column of the page.
                foreach (FenvalixTemplateHeaderBandVM band in _TemplateVM.BANDHEADERS.BandedPages[pageno].PageBands)
                {
                    AddNewRowatDepth(pageno, 0, depthCount, band, parentBand);
                    double foundHeaderHeight = 0.0;
                    // Only a blank or overlay-allowing top band passes its own HeaderHeight to
                    // ResetColumnExtensions, and any other top band passes 0.0.
                    if(string.IsNullOrEmpty(band.HeaderText.Trim()) || band.AllowChildOverlay)
                    {
                        foundHeaderHeight = band.HeaderHeight;
                    }
                    ResetColumnExtensions(pageno, band, foundHeaderHeight);
                }
                // Reindexing assigns IDs and positions to the inserted bands and rebuilds the band
                // and column indexes from the new tree.
                ReIndexBandedPage(pageno);
            }
        }

        #endregion  //partial  class  TemplateLib
    }
}
