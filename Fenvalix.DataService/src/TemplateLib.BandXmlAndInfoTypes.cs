/*
 * Edits the column-header band layout of a paged template, converts header formats and band
 * layouts to and from XML, and reads and writes information types and information classes. The
 * band methods work on per-page state indexed by page number: _pagedBandsCollection,
 * _pagedColumnsCollection, _BandsIndexDicts and DetailsFieldPagesSetVM. Splitting a band moves
 * columns into new sibling bands and renumbers positions. Reordering always runs SortBandsToList
 * before RestoreBandCollection, because the restore step consumes the temporary
 * LChildBands/LChildColumns lists the sort step builds and then sets them to null. The database
 * methods go through DataSvc and first check FenvalixDBReady; they catch exceptions, log them and
 * show a dialog instead of rethrowing.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Xml.Serialization;

namespace Fenvalix.DataService
{
    public partial class TemplateLib : ITemplateLib
    {
        protected bool? SaveTemplateTransaction { get; set; }

        /// <summary>
        /// Splits the band that directly holds header so that header keeps the original band, the
        /// columns left of it move to a new band inserted just before it, and the columns right of
        /// it move to a new band just after it. Example: parent band at position 2 with columns
        /// [C0, C1, C2, C3], split at C1: sideA = [C0] and sideB = [C2, C3]. The result is new band
        /// (2)[C0], original band (3)[C1], new band (4)[C2, C3], and later siblings shift up by
        /// two.
        /// </summary>
        public void SplitParentofColumnHeader(int pageno, FenvalixTemplateColumnVM header)
        {
            List<FenvalixTemplateHeaderBandVM> headerParents;

            // get this in-case data is lost at end
            if (GetHeaderParents(pageno, header, out headerParents))
            {
                // The last entry of headerParents is used as the band that owns the column, and
                // the entry before it as that band's parent.
                int bIdx = headerParents.Count - 1;
                FenvalixTemplateHeaderBandVM bandParent = headerParents[bIdx];

                // A band with a single column has nothing to split, so it is left unchanged.
                // ReIndexBandedPage below still runs in that case.
                if (bandParent.ChildColumns.Count > 1)
                {
                    // If no column matches, colIdx stays 0 and the first column is treated as the
                    // split point. If several columns match, the last match wins.
                    int colIdx = 0;
                    for (int i = 0; i < bandParent.ChildColumns.Count; i++)
                    {
                        if (bandParent.ChildColumns[i].ColID == header.ColID)
                        {
                            colIdx = i;
                        }
                    }

                    // sideA collects the columns before colIdx and sideB the columns after it. The
                    // column at colIdx itself stays in bandParent.
                    List<FenvalixTemplateColumnVM> sideA = new List<FenvalixTemplateColumnVM>();
                    List<FenvalixTemplateColumnVM> sideB = new List<FenvalixTemplateColumnVM>();

                    if (colIdx > 0)
                    {
                        for (int i = 0; i < colIdx; i++)
                        {
                            sideA.Add(bandParent.ChildColumns[i]);
                        }
                    }

                    if (colIdx < bandParent.ChildColumns.Count - 1)
                    {
                        for (int i = colIdx + 1; i < bandParent.ChildColumns.Count; i++)
                        {
                            sideB.Add(bandParent.ChildColumns[i]);
                        }
                    }

                    ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> parentBandCol = null;
                    // When the owning band is the first entry in headerParents, it is a root band,
                    // so its siblings are the page's top-level bands rather than another band's
                    // ChildBands.
                    if (bIdx == 0)
                    {
                        parentBandCol = _pagedBandsCollection[pageno].PageBands;
                    }
                    else
                    {
                        parentBandCol = headerParents[bIdx - 1].ChildBands;
                    }

                    // Renumbers the siblings so each BandPosition equals its index. The Insert
                    // calls below use BandPosition as a list index and depend on this match.
                    for (int i = 0; i < parentBandCol.Count; i++)
                    {
                        parentBandCol[i].BandPosition = i;
                    }

                    const string DefaultHdrText = "New Band";
                    if (sideA.Count > 0)
                    {
                        // The new band copies the height and frozen state of the band being split.
                        // It allows child overlay if the original does or if the original's header
                        // text is blank after trimming.
                        var model = new FenvalixTemplateHeaderBand()
                        {
                            HeaderHeight = bandParent.HeaderHeight,
                            AllowChildOverlay = bandParent.AllowChildOverlay || string.IsNullOrEmpty(bandParent.HeaderText.Trim()),
                            BandPosition = bandParent.BandPosition,
                            ChildBands = new List<FenvalixTemplateHeaderBand>(),
                            ChildColumns = new List<FenvalixTemplateColumn>(),
                            Frozen = bandParent.Frozen,
                            HeaderText = DefaultHdrText
                        };

                        var vm = new FenvalixTemplateHeaderBandVM(model);
                        vm.BandID = System.Guid.NewGuid();
                        // Registers the new band in the page's band lookup under a freshly
                        // generated ID. Dictionary.Add throws if the key already exists, so each
                        // new band needs its own Guid.
                        this._BandsIndexDicts[pageno].Add(vm.BandID, vm);

                        // Inserting at the parent's old position places the new band before the
                        // parent, and the increment keeps the parent's stored position equal to
                        // its new index.
                        parentBandCol.Insert(bandParent.BandPosition, vm);
                        bandParent.BandPosition++;     // bridge must go in before current band, but after previous band

                        // transfer side a columns to new headerVM
                        foreach (var hdr in sideA)
                        {
                            // Each column is removed from the original band before it is added to
                            // the new one, so a column never belongs to both bands.
                            bandParent.ChildColumns.Remove(hdr);
                            vm.ChildColumns.Add(hdr);
                        }
                    }

                    if (sideB.Count > 0)
                    {
                        // At this point bandParent.BandPosition already includes any shift from
                        // the sideA insert, so +1 puts this band directly after the parent.
                        var model = new FenvalixTemplateHeaderBand()
                        {
                            HeaderHeight = bandParent.HeaderHeight,
                            AllowChildOverlay = bandParent.AllowChildOverlay || string.IsNullOrEmpty(bandParent.HeaderText.Trim()),
                            BandPosition = bandParent.BandPosition + 1,  // old + 1 set so that 'B' side can use its existing value as its own new position adjustment
                            ChildBands = new List<FenvalixTemplateHeaderBand>(),
                            ChildColumns = new List<FenvalixTemplateColumn>(),
                            Frozen = bandParent.Frozen,
                            HeaderText = DefaultHdrText
                        };

                        var vm = new FenvalixTemplateHeaderBandVM(model);
                        vm.BandID = System.Guid.NewGuid();
                        this._BandsIndexDicts[pageno].Add(vm.BandID, vm);

                        // Insert shifts every later sibling up by one; their BandPosition values
                        // are corrected by the loop below.
                        parentBandCol.Insert(vm.BandPosition, vm);

                        // transfer side b columns to new headerVM
                        foreach (var hdr in sideB)
                        {
                            bandParent.ChildColumns.Remove(hdr);
                            vm.ChildColumns.Add(hdr);
                        }
                    }

                    // adjust band indexes after removal or insert
                    for (int i = bandParent.BandPosition; i < parentBandCol.Count; i++)
                    {
                        // Only bands from the parent onward need renumbering, because the bands
                        // before it kept their indexes. In the example, positions 3 and up are
                        // rewritten.
                        parentBandCol[i].BandPosition = i;
                    }

                }
            }

            // Called whether or not a split happened, including when GetHeaderParents returned
            // false.
            ReIndexBandedPage(pageno);
        }

        /// <summary>
        /// Copies a band collection into a List, sorted with BandPsnComparer, and recursively fills
        /// each band's LChildBands with its sorted child bands and its LChildColumns with its
        /// columns sorted by ColumnPsnComparer. The live ChildBands/ChildColumns collections are
        /// not changed here; RestoreBandCollection writes the sorted order back.
        /// </summary>
        private List<FenvalixTemplateHeaderBandVM> SortBandsToList(ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> ctBands)
        {
            List<FenvalixTemplateHeaderBandVM> localBands = new List<FenvalixTemplateHeaderBandVM>();
            for (int i = 0; i < ctBands.Count; i++)
            {
                // The recursion stops at bands with no child bands, which get an empty list.
                // RestoreBandCollection reads LChildBands.Count and needs it to be non-null.
                if (ctBands[i].ChildBands.Count > 0)
                {
                    ctBands[i].LChildBands = SortBandsToList(ctBands[i].ChildBands);
                }
                else
                {
                    ctBands[i].LChildBands = new List<FenvalixTemplateHeaderBandVM>();
                }
                // A fresh list is built on each call, so leftover entries from an earlier sort
                // never carry over.
                ctBands[i].LChildColumns = new List<FenvalixTemplateColumnVM>();
                for (int j = 0; j < ctBands[i].ChildColumns.Count; j++)
                {
                    ctBands[i].LChildColumns.Add(ctBands[i].ChildColumns[j]);
                }
                if (ctBands[i].LChildColumns.Count > 0)
                {
                    ctBands[i].LChildColumns.Sort(new ColumnPsnComparer());
                }
                localBands.Add(ctBands[i]);
            }
            // List.Sort is not stable, so bands that BandPsnComparer rates equal may end up in
            // either order.
            localBands.Sort(new lWrappers.BandPsnComparer());
            return localBands;
        }

        /// <summary>
        /// Rebuilds a band hierarchy from the sorted lists produced by SortBandsToList. Each band's
        /// live child collections are cleared, refilled in sorted order, and the band is then
        /// appended to ctBands. Afterwards the temporary lists are set to null, so SortBandsToList
        /// must run again before any later restore.
        /// </summary>
        private void RestoreBandCollection(ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> ctBands, List<FenvalixTemplateHeaderBandVM> bandList)
        {   // cascade band level position sort changes to collection hierarchy
            for (int i = 0; i < bandList.Count; i++)
            {
                // Clearing first is required because the recursive call below appends the sorted
                // children into this same ChildBands collection.
                bandList[i].ChildBands.Clear();
                bandList[i].ChildColumns.Clear();
                if (bandList[i].LChildBands.Count > 0)
                {
                    // Child bands are restored depth-first, before the band itself is appended to
                    // its parent collection.
                    RestoreBandCollection(bandList[i].ChildBands, bandList[i].LChildBands);
                }

                foreach (FenvalixTemplateColumnVM lHdr in bandList[i].LChildColumns)
                {
                    bandList[i].ChildColumns.Add(lHdr);
                }

                // ctBands is expected to have been cleared by the caller. Bands are appended in
                // sorted order, so their collection index follows the comparer's order.
                ctBands.Add(bandList[i]);
                bandList[i].LChildBands?.Clear();

                bandList[i].LChildColumns.Clear();
                // Dropping the temporary lists leaves the live ChildBands/ChildColumns as the only
                // copy of the hierarchy.
                bandList[i].LChildBands = null;
                bandList[i].LChildColumns = null;
            }
        }
        /// <summary>
        /// Re-sorts a whole band tree in place. It takes a sorted snapshot, clears the root
        /// collection, and then rebuilds every level from the snapshot.
        /// </summary>
        private void ReorderBand(ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> changedBands)
        {
            var localBands = SortBandsToList(changedBands);
            // The bands themselves stay referenced by localBands, so clearing the root collection
            // does not lose them.
            changedBands.Clear();
            RestoreBandCollection(changedBands, localBands);

        }
        /// <summary>
        /// Brings a page's field list and band tree into position order. The fields are re-sorted
        /// only when some field's XPOSITION differs from its index, but the band tree is re-sorted
        /// on every call. Nothing happens if either paged collection is missing.
        /// </summary>
        public void MakeColumnAdjustments(int pageno)
        {
            if (this._pagedColumnsCollection == null || this._pagedBandsCollection == null)
            {
                return;
            }
            ChangeTrackingCollection<FieldModelVM> changedColumns = _pagedColumnsCollection[pageno].Fields;
            ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> changedBands = _pagedBandsCollection[pageno].PageBands;

            bool columnsReorder = false;

            int idx = 0;
            // The scan stops at the first mismatch. Example: XPOSITIONs [0, 2, 1] flag a reorder
            // at index 1, while [0, 1, 2] leave the fields untouched.
            while (!columnsReorder && idx < changedColumns.Count)
            {
                columnsReorder |= (idx != changedColumns[idx].XPOSITION);
                idx++;
            }

            if (columnsReorder)
            {
                // ArrayList.Adapter wraps the collection without copying it, so the sort reorders
                // changedColumns itself using the non-generic FieldModelComparer.
                ArrayList.Adapter(changedColumns).Sort(new FieldModelComparer());
            }

            // make parent adjustments to header band root collection
            ReorderBand(changedBands);
        }

        /// <summary>
        /// Removes a page from the detail field set and from the banded page list. pageno must be a
        /// valid index in both, because both are removed at the same index.
        /// </summary>
        public void DeletePage(int pageno)
        {
            this.DetailsFieldPagesSetVM.Pages[pageno].Fields.Clear();
            this.DetailsFieldPagesSetVM.Pages.RemoveAt(pageno);
            for (int i = 0; i < DetailsFieldPagesSetVM.Pages.Count; i++)
            {
                // The remaining pages are renumbered so each Page value equals its new index.
                // Example: deleting page 1 of [0, 1, 2] leaves pages numbered [0, 1].
                DetailsFieldPagesSetVM.Pages[i].Page = i;
            }
            // Removing at the same index keeps the banded page list aligned with the detail pages
            // by position.
            _pagedBandsCollection.RemoveAt(pageno);
        }

        /// <summary>
        /// Returns a default HeaderCellFormat for null or empty input. Otherwise the format is
        /// deserialized from the XML, and malformed XML makes XmlSerializer throw an
        /// InvalidOperationException.
        /// </summary>
        public HeaderCellFormat XMLtoHeaderCellFormat(string XMLstring)
        {
            if (string.IsNullOrEmpty(XMLstring))
            {
                return new HeaderCellFormat();
            }

            XmlSerializer serializer = new XmlSerializer(typeof(HeaderCellFormat));
            using (StringReader reader = new StringReader(XMLstring))
            {
                return (HeaderCellFormat)serializer.Deserialize(reader);
            }
        }


        /// <summary>
        /// Serializes a HeaderCellFormat to an XML string that XMLtoHeaderCellFormat can read back.
        /// </summary>
        public string HeaderCellFormatToXML(HeaderCellFormat HCFmt)
        {
            XmlSerializer serializer = new XmlSerializer(typeof(HeaderCellFormat));
            // Because the output goes to a StringWriter, the XML declaration written by
            // XmlSerializer names UTF-16 as its encoding.
            using (StringWriter writer = new StringWriter())
            {
                serializer.Serialize(writer, HCFmt);
                return writer.ToString();
            }
        }

        /// <summary>
        /// Converts a band view-model and all its nested child bands and columns into plain model
        /// objects that XmlSerializer can write. Child order follows the current
        /// ChildBands/ChildColumns order, not BandPosition.
        /// </summary>
        private FenvalixTemplateHeaderBand RebuildHeaderBand(int pageno, FenvalixTemplateHeaderBandVM sourceHdr)
        {
            FenvalixTemplateHeaderBand header = new FenvalixTemplateHeaderBand()
            {
                HeaderHeight = sourceHdr.HeaderHeight,
                AllowChildOverlay = sourceHdr.AllowChildOverlay,
                BandPosition = sourceHdr.BandPosition,
                ChildBands = new List<FenvalixTemplateHeaderBand>(),
                ChildColumns = new List<FenvalixTemplateColumn>(),
                Frozen = sourceHdr.Frozen,
                HeaderText = sourceHdr.HeaderText
            };
            foreach (FenvalixTemplateHeaderBandVM b in sourceHdr.ChildBands)
            {
                header.ChildBands.Add(RebuildHeaderBand(pageno, b));
            }
            foreach (FenvalixTemplateColumnVM c in sourceHdr.ChildColumns)
            {
                // The model column gets only the properties listed here. Any other value held on
                // the column view-model is not carried into the serialized layout.
                FenvalixTemplateColumn tc = new FenvalixTemplateColumn()
                {
                    BaseHeight = c.BaseHeight,
                    ColumnWidth = c.ColumnWidth,
                    FieldName = c.FieldName,
                    Frozen = c.Frozen,
                    HeaderAngle = c.HeaderAngle,
                    HeaderText = c.HeaderText,
                    ExtendedHeight = c.ExtendedHeight,
                    IsExtendedHeader = c.IsExtendedHeader,
                    IsRepeating = c.IsRepeating,
                    IsVisible = c.IsVisible
                };
                header.ChildColumns.Add(tc);
            }
            return header;
        }

        /// <summary>
        /// Builds a serializable BandHeaderBlock from the view-model, copying each page's label,
        /// base height and page number, then rebuilding each page's band tree. The result is
        /// returned as an XML string.
        /// </summary>
        public string BandHeadersToXML(BandHeaderBlockVM HBlkVM)
        {
            BandHeaderBlock HBlk = new BandHeaderBlock();
            HBlk.BandedPages = new List<GridBandedPage>();

            foreach (GridBandedPageVM p in HBlkVM.BandedPages)
            {
                HBlk.BandedPages.Add(new GridBandedPage());
                GridBandedPage tp = HBlk.BandedPages[HBlk.BandedPages.Count - 1];
                tp.PageLabel = p.PageLabel;
                tp.BaseHeaderHeight = p.BaseHeaderHeight;
                tp.Page = p.Page;
                tp.PageBands = new List<FenvalixTemplateHeaderBand>();

                foreach (FenvalixTemplateHeaderBandVM b in p.PageBands)
                {
                    tp.PageBands.Add(new FenvalixTemplateHeaderBand());

                    // A placeholder band is added and then immediately replaced by the rebuilt
                    // band, so the net effect is one rebuilt band per view-model band, in the same
                    // order.
                    tp.PageBands[tp.PageBands.Count - 1] = RebuildHeaderBand((int)p.Page, b);
                }
            }
            XmlSerializer serializer = new XmlSerializer(typeof(BandHeaderBlock));
            using (StringWriter writer = new StringWriter())
            {
                serializer.Serialize(writer, HBlk);
                return writer.ToString();
            }

        }


        /// <summary>
        /// Parses the XML produced by BandHeadersToXML.
        /// </summary>
        public BandHeaderBlock XMLToBandHeaders(string XMLString)
        {
            if (string.IsNullOrEmpty(XMLString))
            {
                // Null or empty input gives an empty block with a non-null page list, so callers
                // can iterate BandedPages without a null check.
                return new BandHeaderBlock() { BandedPages = new List<GridBandedPage>() };
            }
            XmlSerializer serializer = new XmlSerializer(typeof(BandHeaderBlock));
            using (StringReader reader = new StringReader(XMLString))
            {
                return (BandHeaderBlock)serializer.Deserialize(reader);
            }
        }



        /// <summary>
        /// For Info Type maintenance
        /// </summary>
        /// <param name="itypeCode"></param>
        /// <returns></returns>
        public Models.INFORMATIONTYPE GetInformationType(long itypeCode, long iclassCode, bool isPlacePart = false, bool isSourceDetail = false, bool isSourceField = false)
        {
            // Default for a new record: ID 0 marks it as not yet stored, which SaveInformationType
            // uses to choose insert. It gets a new unique code, the given class code and flags,
            // control type 1 (text) and base language 1.
            Models.INFORMATIONTYPE i = new Models.INFORMATIONTYPE()
            {
                ID = 0L,
                INFOTYPECODE = UniqueID.NewID(),
                CLASSCODE = iclassCode,
                LABEL = "",
                HELPTEXT = "",
                SAMPLEINPUT = "",
                VALIDATION = "",
                VALUETYPE = 0L,
                MAXTEXTWIDTH = 0L,
                TEXTALIGN = 0L,
                CONTROLTYPE = 1L,                  // default input field type - text
                CONTROLWIDTH = 0L,
                BASELANGUAGE = 1L,
                ISPLACETYPE = isPlacePart,
                ISSOURCEDETAIL = isSourceDetail,
                ISSOURCEFIELD = isSourceField,
                CONSTRAINEDIT = false,
                AUTOFILL = false,
                HISTORY = false,
                REPORTINGPRIORITY = 0L,
                REPORTINGLABEL = string.Empty,
                SORTABLE = false,
                SORTORDER = 0,
                SORTTYPE = 0L,               // ascending
                TABLENAMEID = 0L,

                USAGECATEGORY = 0L,
                CONTENTTYPE = 0L,
                ISPUBLIC = false,

                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };

            // The stored record is loaded only for a positive code when the database is ready.
            // Otherwise the caller gets the new default record above.
            if (itypeCode > 0L && DataSvc.FenvalixDBReady())
            {
                try
                {
                    DataAccess.INFORMATIONTYPE model = DataSvc.GetDataAccess().GetInformationTypeByCode(itypeCode);
                    // A stored record replaces every default, including the class code and the
                    // three flags passed in by the caller.
                    i.ID = model.ID.GetValueOrDefault();
                    i.INFOTYPECODE = model.INFOTYPECODE;
                    i.CLASSCODE = model.CLASSCODE;
                    i.LABEL = model.LABEL;
                    i.HELPTEXT = model.HELPTEXT;
                    i.SAMPLEINPUT = model.SAMPLEINPUT;
                    i.VALIDATION = model.VALIDATION;
                    i.VALUETYPE = model.VALUETYPE;
                    i.MAXTEXTWIDTH = model.MAXTEXTWIDTH;
                    i.TEXTALIGN = model.TEXTALIGN;
                    i.CONTROLTYPE = model.CONTROLTYPE;
                    i.CONTROLWIDTH = model.CONTROLWIDTH;
                    i.BASELANGUAGE = model.BASELANGUAGE;
                    // The database keeps flags as numbers, and only the value 1 counts as true.
                    i.ISPLACETYPE = model.ISPLACETYPE == 1;
                    i.ISSOURCEDETAIL = model.ISSOURCEDETAIL == 1;
                    i.ISSOURCEFIELD = model.ISSOURCEFIELD == 1;
                    i.CONSTRAINEDIT = model.CONSTRAINEDIT == 1;
                    i.AUTOFILL = model.AUTOFILL == 1;
                    i.HISTORY = model.HISTORY == 1;
                    i.REPORTINGPRIORITY = model.REPORTINGPRIORITY;
                    i.REPORTINGLABEL = model.REPORTINGLABEL;
                    i.SORTABLE = model.SORTABLE == 1;
                    i.SORTORDER = model.SORTORDER;
                    i.SORTTYPE = model.SORTTYPE;
                    i.TABLENAMEID = model.TABLENAMEID;
                    i.USAGECATEGORY = model.USAGECATEGORY;
                    i.CONTENTTYPE = model.CONTENTTYPE;
                    i.ISPUBLIC = model.ISPUBLIC == 1;
                    i.UPDATEDDATE = model.UPDATEDDATE;
                }
                catch (Exception e)
                {
                    LogUtil.LogException(e);
                    DataSvc.DialogService().ShowExceptionMessage("Selected Information Type is missing from the database", "Contact Fenvalix support.", e.Message);
                    // Code 0 tells the caller the load failed. Fields copied before the exception
                    // keep their loaded values, and the rest keep their defaults.
                    i.INFOTYPECODE = 0L;
                }
            }

            return i;
        }

        /// <summary>
        /// Writes an information type to the database. A model with ID 0 is inserted and then takes
        /// the ID returned by the insert, so later saves update it. A changed existing model is
        /// updated, and an unchanged one is not written. Nothing happens when the database is not
        /// ready.
        /// </summary>
        public void SaveInformationType(INFORMATIONTYPEVM infotype)
        {
            Models.INFORMATIONTYPE sm = infotype.Model;
            if (DataSvc.FenvalixDBReady())
            {
                // Null strings are stored as empty strings and booleans as 1 or 0. An insert keeps
                // the model's own UPDATEDDATE, while an update stamps the current UTC time.
                if (sm.ID == 0)     // new model
                {
                    try
                    {
                        DataAccess.INFORMATIONTYPE sv = new DataAccess.INFORMATIONTYPE()
                        {
                            INFOTYPECODE = sm.INFOTYPECODE,
                            CLASSCODE = sm.CLASSCODE,
                            LABEL = sm.LABEL ?? string.Empty,
                            HELPTEXT = sm.HELPTEXT ?? string.Empty,
                            SAMPLEINPUT = sm.SAMPLEINPUT ?? string.Empty,
                            VALIDATION = sm.VALIDATION ?? string.Empty,
                            VALUETYPE = sm.VALUETYPE,
                            MAXTEXTWIDTH = sm.MAXTEXTWIDTH,
                            TEXTALIGN = sm.TEXTALIGN,
                            CONTROLTYPE = sm.CONTROLTYPE,
                            CONTROLWIDTH = sm.CONTROLWIDTH,
                            BASELANGUAGE = sm.BASELANGUAGE,
                            ISPLACETYPE = (short)((sm.ISPLACETYPE) ? 1 : 0),
                            ISSOURCEDETAIL = (short)((sm.ISSOURCEDETAIL) ? 1 : 0),
                            ISSOURCEFIELD = (short)((sm.ISSOURCEFIELD) ? 1 : 0),
                            CONSTRAINEDIT = (short)((sm.CONSTRAINEDIT) ? 1 : 0),
                            AUTOFILL = (short)((sm.AUTOFILL) ? 1 : 0),
                            HISTORY = (short)((sm.HISTORY) ? 1 : 0),
                            REPORTINGPRIORITY = sm.REPORTINGPRIORITY,
                            REPORTINGLABEL = sm.REPORTINGLABEL ?? string.Empty,
                            SORTABLE = (short)((sm.SORTABLE) ? 1 : 0),
                            SORTORDER = sm.SORTORDER,
                            SORTTYPE = (short)sm.SORTTYPE,
                            TABLENAMEID = sm.TABLENAMEID,
                            USAGECATEGORY = sm.USAGECATEGORY,
                            CONTENTTYPE = sm.CONTENTTYPE,
                            ISPUBLIC = (short)((sm.ISPUBLIC) ? 1 : 0),
                            UPDATEDDATE = sm.UPDATEDDATE,
                        };
                        // Assigning the new ID here makes the next call take the update branch
                        // instead of inserting a duplicate.
                        sm.ID = DataSvc.GetDataAccess().InsertRecord(sv);
                    }
                    catch (Exception e)
                    {
                        LogUtil.LogException(e);
                        DataSvc.DialogService().ShowExceptionMessage("The new Information Type could not be added to the database.", "Contact Fenvalix support.", e.Message);
                    }

                }
                else if (infotype.IsChanged)       // existing model needs to be updated
                {
                    try
                    {
                        // The update carries the existing ID so the matching row is replaced.
                        DataAccess.INFORMATIONTYPE uv = new DataAccess.INFORMATIONTYPE()
                        {
                            ID = sm.ID,
                            INFOTYPECODE = sm.INFOTYPECODE,
                            CLASSCODE = sm.CLASSCODE,
                            LABEL = sm.LABEL ?? string.Empty,
                            HELPTEXT = sm.HELPTEXT ?? string.Empty,
                            SAMPLEINPUT = sm.SAMPLEINPUT ?? string.Empty,
                            VALIDATION = sm.VALIDATION ?? string.Empty,
                            VALUETYPE = sm.VALUETYPE,
                            MAXTEXTWIDTH = sm.MAXTEXTWIDTH,
                            TEXTALIGN = sm.TEXTALIGN,
                            CONTROLTYPE = sm.CONTROLTYPE,
                            CONTROLWIDTH = sm.CONTROLWIDTH,
                            BASELANGUAGE = sm.BASELANGUAGE,
                            ISPLACETYPE = (short)((sm.ISPLACETYPE) ? 1 : 0),
                            ISSOURCEDETAIL = (short)((sm.ISSOURCEDETAIL) ? 1 : 0),
                            ISSOURCEFIELD = (short)((sm.ISSOURCEFIELD) ? 1 : 0),
                            CONSTRAINEDIT = (short)((sm.CONSTRAINEDIT) ? 1 : 0),
                            AUTOFILL = (short)((sm.AUTOFILL) ? 1 : 0),
                            HISTORY = (short)((sm.HISTORY) ? 1 : 0),
                            REPORTINGPRIORITY = sm.REPORTINGPRIORITY,
                            REPORTINGLABEL = sm.REPORTINGLABEL ?? string.Empty,
                            SORTABLE = (short)((sm.SORTABLE) ? 1 : 0),
                            SORTORDER = sm.SORTORDER,
                            SORTTYPE = (short)sm.SORTTYPE,
                            TABLENAMEID = sm.TABLENAMEID,
                            USAGECATEGORY = sm.USAGECATEGORY,
                            CONTENTTYPE = sm.CONTENTTYPE,
                            ISPUBLIC = (short)((sm.ISPUBLIC) ? 1 : 0),
                            UPDATEDDATE = DateTime.Now.ToUniversalTime()
                        };

                        DataSvc.GetDataAccess().UpdateRecord(uv);
                    }
                    catch (Exception e)
                    {
                        LogUtil.LogException(e);
                        DataSvc.DialogService().ShowExceptionMessage("The modified Information Type is missing from the database.", "Contact Fenvalix support.", e.Message);
                    }
                }
                // Runs after either branch, including when its exception was caught and only
                // reported, and when the model was unchanged. The view-model's changed state is
                // cleared in each of these cases.
                infotype.AcceptChanges();

            }
        }

        /// <summary>
        /// Deletes an information type by its code. A failure is logged and shown in a dialog, and
        /// nothing is thrown to the caller.
        /// </summary>
        public void DeleteInformationType(long itypeCode)
        {
            if (DataSvc.FenvalixDBReady())
            {
                try
                {
                    DataSvc.GetDataAccess().DeleteInformationTypeByCode(itypeCode);
                }
                catch (Exception e)
                {
                    LogUtil.LogException(e);
                    DataSvc.DialogService().ShowExceptionMessage("The modified Information Type is missing from the database.", "Contact Fenvalix support.", e.Message);
                }
            }


        }
        /// <summary>
        /// Returns a new class record with a fresh unique code and ID 0. If iclassCode is positive
        /// and the database is ready, the stored class is loaded instead. On a load failure
        /// CLASSCODE is set to 0 so the caller can detect it.
        /// </summary>
        public Models.INFOCLASSLOOKUP GetInformationClass(long iclassCode)
        {
            Models.INFOCLASSLOOKUP i = new Models.INFOCLASSLOOKUP()
            {
                ID = 0L,
                CLASSCODE = UniqueID.NewID(),
                CLASSNAME = "",
                SORTORDER = 0,
                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };

            if (iclassCode > 0L && DataSvc.FenvalixDBReady())
            {
                try
                {
                    DataAccess.INFOCLASSLOOKUP model = DataSvc.GetDataAccess().GetInformationClassByCode(iclassCode);
                    i.ID = model.ID.GetValueOrDefault();
                    i.CLASSCODE = model.CLASSCODE;
                    i.CLASSNAME = model.CLASSNAME;
                    i.SORTORDER = model.SORTORDER;
                    i.UPDATEDDATE = model.UPDATEDDATE;
                }
                catch (Exception e)
                {
                    LogUtil.LogException(e);
                    DataSvc.DialogService().ShowExceptionMessage("Selected Information Class is missing from the database", "Contact Fenvalix support.", e.Message);
                    i.CLASSCODE = 0L;
                }
            }

            return i;
        }

        /// <summary>
        /// Inserts the class when its ID is 0 and stores the returned ID. If the class already
        /// exists, it is updated only when IsChanged is set. Both paths stamp the current UTC time.
        /// Unlike SaveInformationType, this method does not call AcceptChanges.
        /// </summary>
        public void SaveInformationClass(INFOCLASSLOOKUPVM model)
        {
            if (DataSvc.FenvalixDBReady())
            {
                if (model.ID == 0)     // new model
                {
                    try
                    {
                        DataAccess.INFOCLASSLOOKUP sv = new DataAccess.INFOCLASSLOOKUP()
                        {
                            CLASSCODE = model.CLASSCODE,
                            CLASSNAME = model.CLASSNAME,
                            SORTORDER = model.SORTORDER,
                            UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                        };
                        // Storing the returned ID makes the next save of the same view-model an
                        // update.
                        model.ID = DataSvc.GetDataAccess().InsertRecord(sv);
                    }
                    catch (Exception e)
                    {
                        LogUtil.LogException(e);
                        DataSvc.DialogService().ShowExceptionMessage("The new Information Class could not be added to the database.", "Contact Fenvalix support.", e.Message);
                    }
                }
                else if (model.IsChanged)       // existing model needs to be updated
                {
                    try
                    {
                        // Strings are passed through as they are, without the null-to-empty
                        // conversion used for information types.
                        DataAccess.INFOCLASSLOOKUP uv = new DataAccess.INFOCLASSLOOKUP()
                        {
                            ID = model.ID,
                            CLASSCODE = model.CLASSCODE,
                            CLASSNAME = model.CLASSNAME,
                            SORTORDER = model.SORTORDER,
                            UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                        };

                        DataSvc.GetDataAccess().UpdateRecord(uv);
                    }
                    catch (Exception e)
                    {
                        LogUtil.LogException(e);
                        DataSvc.DialogService().ShowExceptionMessage("The modified Information Class is missing from the database.", "Contact Fenvalix support.", e.Message);
                    }
                }
            }
        }

        /// <summary>
        /// Deletes an information class by its code, logging and showing any failure instead of
        /// throwing.
        /// </summary>
        public void DeleteInformationClass(long iclassCode)
        {
            if (DataSvc.FenvalixDBReady())
            {
                try
                {
                    DataSvc.GetDataAccess().DeleteInformationClassByCode(iclassCode);
                }
                catch (Exception e)
                {
                    LogUtil.LogException(e);
                    DataSvc.DialogService().ShowExceptionMessage("The Information Class is missing from the database.", "Contact Fenvalix support.", e.Message);
                }
            }

        }

        /// <summary>
        /// Builds a flat list of navigation tree items: information classes as group items (when
        /// IncludeGroups is true) followed by information types, which link to their class through
        /// ParentItemID. The result is never null; it is empty when the database is not ready or
        /// both reads fail.
        /// </summary>
        public IEnumerable<NavTreeModel> GetInfoClassNavTreeItems(bool IncludeGroups = true)
        {
            List<NavTreeModel> infoclasses = new List<NavTreeModel>();
            if (DataSvc.FenvalixDBReady())
            {
                // Each read has its own try block, so a failure while reading classes still lets
                // the information types load.
                if (IncludeGroups)
                {
                    try
                    {
                        // get category records for navigation pane
                        foreach (DataAccess.INFOCLASSLOOKUP m in DataSvc.GetDataAccess().GetAllRecords<DataAccess.INFOCLASSLOOKUP>().OrderBy(item => item.SORTORDER))
                        {
                            // Classes are group items at level 2 with parent 0, ordered by
                            // SORTORDER, and ItemID holds the class code.
                            infoclasses.Add(new NavTreeModel
                            {
                                Caption = m.CLASSNAME,
                                IsGroupItem = true,
                                ImageFilename = "", // default only for categories
                                ItemID = m.CLASSCODE,
                                Level = 2,   // type = category
                                ParentItemID = 0L,
                                SortOrder = m.SORTORDER,
                            });
                        }
                    }
                    catch (Exception e)
                    {
                        LogUtil.LogException(e);
                        DataSvc.DialogService().ShowExceptionMessage("An error occured while reading Information Class from the database", "Contact Fenvalix support.", e.Message);
                    }
                }

                try
                {
                    // get info type records for navigation pane
                    foreach (DataAccess.INFORMATIONTYPE m2 in DataSvc.GetDataAccess().GetInfoTypesSorted())
                    {
                        // ItemID holds the information type code and ParentItemID holds its class
                        // code, with a missing class code becoming 0.
                        infoclasses.Add(new NavTreeModel
                        {
                            Caption = m2.LABEL,
                            IsGroupItem = false,
                            ImageFilename = "", // default only for categories
                            ItemID = m2.INFOTYPECODE,
                            Level = -1,         // not applicable
                            ParentItemID = m2.CLASSCODE.GetValueOrDefault(),
                            SortOrder = m2.SORTORDER,
                            ControlType = m2.CONTROLTYPE,
                            ControlWidth = m2.CONTROLWIDTH,
                            HintText = m2.HELPTEXT
                        });
                    }
                }
                catch (Exception e)
                {
                    LogUtil.LogException(e);
                    DataSvc.DialogService().ShowExceptionMessage("An error occured while reading list of Info Types from the database", "Contact Fenvalix support.", e.Message);
                }
            }

            return infoclasses;
        }

        /// <summary>
        /// Writes the tree's order back to the database: each group item updates its class's sort
        /// order, and each other item updates its information type's sort order and class. Each
        /// item has its own try block, so one failure shows a dialog and the loop goes on with the
        /// rest.
        /// </summary>
        public void UpdateICNavTreeOrder(IEnumerable<NavTreeViewModel> models)
        {
            if (DataSvc.FenvalixDBReady())
            {
                foreach (NavTreeViewModel nt in models)
                {
                    if (nt.IsGroupItem)
                    {
                        try
                        {
                            // The record is reloaded by ItemID and only the sort order and
                            // timestamp change before it is written back.
                            DataAccess.INFOCLASSLOOKUP i = DataSvc.GetDataAccess().GetInformationClassByCode(nt.NavTreeItem.ItemID);
                            i.SORTORDER = nt.SortOrder;
                            i.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                            DataSvc.GetDataAccess().UpdateRecord(i);
                        }
                        catch (Exception e)
                        {
                            LogUtil.LogException(e);
                            DataSvc.DialogService().ShowExceptionMessage("An error occured while updating an Information Class's navigation tree position.", "Contact Fenvalix support.", e.Message);
                        }
                    }
                    else
                    {
                        try
                        {
                            DataAccess.INFORMATIONTYPE i = DataSvc.GetDataAccess().GetInformationTypeByCode(nt.NavTreeItem.ItemID);
                            i.SORTORDER = nt.SortOrder;
                            // Moving an item under another group in the tree reassigns the
                            // information type to that class.
                            i.CLASSCODE = nt.NavTreeItem.ParentItemID;
                            i.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                            DataSvc.GetDataAccess().UpdateRecord(i);

                        }
                        catch (Exception e)
                        {
                            LogUtil.LogException(e);
                            DataSvc.DialogService().ShowExceptionMessage("An error occured while updating an Information Type's navigation tree position.", "Contact Fenvalix support.", e.Message);
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Source of the database readiness check, the data access object and the dialog service
        /// used by every database method in this class.
        /// </summary>
        private IDataService DataSvc { get; set; }
    }
}
