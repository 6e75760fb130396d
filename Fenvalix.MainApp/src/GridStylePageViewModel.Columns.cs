/*
 * Decides which grid header bands and columns stay frozen, builds grid column view models from the
 * current details layout's field definitions, and reads sort and name-field settings for the grid.
 * LoadHeaderBands calls BuildFields recursively on each band of a page, and BuildFields fills
 * every column from its matching field through BuildColumnFieldModels, then copies Frozen into
 * ActualFixed. UpdateFixedColumns later checks the frozen width against the available width, using
 * _fixedContentWidth summed by GetFixedContentWidth, and turns freezing on or off for the whole
 * band tree. Several methods share _columnsCollection, loading it from the requested page's layout
 * only when it is null or empty and otherwise keeping the fields already loaded.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace Fenvalix.MainApp
{
    public partial class GridStylePageViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// Info type codes compared against a field's INFOTYPECODE to recognise surname, given
        /// name, prefix, suffix and the birth, death and event date fields.
        /// </summary>
        private const long LastnameTypeCode = 50922524713815216L;
        private const long FirstnameTypeCode = 50922524713932581L;
        private const long PrefixTypeCode = 50922524721962890L;
        private const long SuffixTypeCode = 50922524721816677L;
        private const long BirthDateTypeCode = 50922524720610339L;
        private const long DeathDateTypeCode = 50922524721291744L;
        private const long EventDateTypeCode = 76247490993570318L;
        private const long EventDate2TypeCode = 118752670665837020L;
        private const long EventDate3TypeCode = 118757653798070029L;

        /// <summary>
        /// Returns true when a top-level band or one of its direct columns changed ActualFixed, and
        /// raises a Bands change in that case; passing 0 for fixedWidth makes it sum the widths of
        /// the frozen columns itself.
        /// </summary>
        public bool UpdateFixedColumns(double availWidth, double fixedWidth)
        {
            if (fixedWidth == 0)
            {
                // The total is written to _fixedContentWidth rather than returned, so it is read
                // from the field on the next line.
                this.GetFixedContentWidth();
                fixedWidth = _fixedContentWidth;
            }

            // The row header width is always counted, because it sits in the pinned area whether
            // or not any column is frozen.
            fixedWidth += RowHeaderWidth;

            bool useFixed = true;
            // Freezing is kept only while the pinned area takes at most 70% of the available
            // width; for example, with availWidth 1000, frozen columns of 600 plus a 120 row
            // header give 720, which exceeds 700, so every band and column is unfrozen.
            if (fixedWidth > availWidth * 0.70)
                useFixed = false;

            bool doRefresh = false;
            foreach (FenvalixTemplateHeaderBandVM headerBand in Bands)
            {
                if (useFixed)
                {
                    if (headerBand.ActualFixed != headerBand.Frozen)
                    {
                        doRefresh = true;
                        headerBand.ActualFixed = headerBand.Frozen;
                    }
                }
                else
                {
                    if (headerBand.ActualFixed == true)
                    {
                        doRefresh = true;
                        headerBand.ActualFixed = false;
                    }
                }

                // Nested bands are reset through UpdateFixedBand without change detection, so
                // their changes never set doRefresh and do not affect the return value.
                foreach (FenvalixTemplateHeaderBandVM childBand in headerBand.ChildBands)
                {
                    this.UpdateFixedBand(childBand, useFixed);
                }

                foreach (FenvalixTemplateColumnVM col in headerBand.ChildColumns)
                {
                    if (useFixed)
                    {
                        if (col.ActualFixed != col.Frozen)
                        {
                            doRefresh = true;
                            col.ActualFixed = col.Frozen;
                        }
                    }
                    else
                    {
                        if (col.ActualFixed == true)
                        {
                            doRefresh = true;
                            col.ActualFixed = false;
                        }
                    }
                }
            }

            if (doRefresh == true)
            {
                RaisePropertiesChanged(nameof(Bands));
            }
            return doRefresh;
        }

        /// <summary>
        /// Resets _fixedContentWidth and then walks every band at any depth, adding the ColumnWidth
        /// of each frozen column; a band's own Frozen flag adds nothing, so a frozen band with no
        /// frozen columns counts as zero width.
        /// </summary>
        private void GetFixedContentWidth()
        {
            _fixedContentWidth = 0;
            foreach (FenvalixTemplateHeaderBandVM headerBand in Bands)
            {
                foreach (FenvalixTemplateHeaderBandVM childBand in headerBand.ChildBands)
                    this.GetFixedChildWidth(childBand);

                foreach (FenvalixTemplateColumnVM col in headerBand.ChildColumns)
                    this.GetFixedColumnWidth(col);
            }
        }

        /// <summary>
        /// Recurses into nested bands before adding this band's own columns, so all columns in the
        /// subtree are counted.
        /// </summary>
        private void GetFixedChildWidth(FenvalixTemplateHeaderBandVM band)
        {
            foreach (FenvalixTemplateHeaderBandVM childBand in band.ChildBands)
            {
                this.GetFixedChildWidth(childBand);
            }

            foreach (FenvalixTemplateColumnVM col in band.ChildColumns)
            {
                this.GetFixedColumnWidth(col);
            }
        }

        private void GetFixedColumnWidth(FenvalixTemplateColumnVM col)
        {
            if (col.Frozen == true)
            {
                _fixedContentWidth += col.ColumnWidth;
            }
        }
        
        /// <summary>
        /// Sets ActualFixed on the band, its nested bands and all their columns, copying Frozen
        /// when useFixed is true and clearing it otherwise.
        /// </summary>
        public void UpdateFixedBand(FenvalixTemplateHeaderBandVM band, bool useFixed)
        {
            if (useFixed)
            {
                band.ActualFixed = band.Frozen;
            }
            else
            {
                band.ActualFixed = false;
            }

            foreach (FenvalixTemplateHeaderBandVM childBand in band.ChildBands)
            {
                UpdateFixedBand(childBand, useFixed);
            }
            foreach (FenvalixTemplateColumnVM col in band.ChildColumns)
            {
                if (useFixed)
                {
                    col.ActualFixed = col.Frozen;
                }
                else
                {
                    col.ActualFixed = false;
                }
            }
        }

        /// <summary>
        /// Replaces the column settings of the current page and requires that CustomGridSettings
        /// exists and holds a page at CurrentPage, because no check is made here.
        /// </summary>
        public void SaveCustomColumns(GridColumnSettings[] customCols)
        {
            _DataService.GetCurrentDocument().CustomGridSettings.GridPages[CurrentPage].Columns = customCols;
        }

        public DocGridPage GetCustomPageSettings()
        {
            DocGridPage page;

            DocumentDataModelVM doc = _DataService.GetCurrentDocument();
            // Returns null when there are no custom settings or too few pages; for example, with
            // two saved pages and CurrentPage 2 the count test fails and null is returned.
            if (doc.CustomGridSettings != null && doc.CustomGridSettings.GridPages.Count() > CurrentPage)
            {
                page = doc.CustomGridSettings.GridPages[CurrentPage];
            }
            else
            {
                page = null;
            }

            return page;
        }

        /// <summary>
        /// Loads the fields of pageNo only when no columns are loaded yet, so a non-empty
        /// collection from another page is counted as it is.
        /// </summary>
        public int GetGridColumnCount(int pageNo)
        {
            if(this._columnsCollection == null || this.ColumnsCollection.Count == 0)
            {
                this.ColumnsCollection = _DataService.GetCurrentDetailsLayout().Pages[pageNo].Fields;
            }
            return _columnsCollection.Count;
        }

        /// <summary>
        /// Does not load the collection, so columnIndex must fall within fields already loaded by
        /// one of the other methods.
        /// </summary>
        public long GetColumnInfoType(int columnIndex)
        {
            return _columnsCollection[columnIndex].INFOTYPECODE;
        }

        /// <summary>
        /// Name columns are recognised only on the first page; every later page returns false
        /// without asking the data service.
        /// </summary>
        public bool IsNameColumn(string mappingName)
        {
            if (CurrentPage > 0)
                return false;
            return _DataService.IsNameColumn(mappingName);
        }

        public bool IsSexColumn(string mappingName)
        {
            if (CurrentPage > 0)
                return false;
            return _DataService.IsSexColumn(mappingName);
        }

        /// <summary>
        /// The sign of COLSORTORDER gives the direction and its magnitude gives the priority key;
        /// for example, 2 yields key 1 with SortDir 0, -1 yields key 0 with SortDir 1, and 0 leaves
        /// the field unsorted.
        /// </summary>
        public Dictionary<int, GridSortSettings> GetDefaultSortSettings(int pageNo)
        {
            if (this._columnsCollection == null || this.ColumnsCollection.Count == 0)
            {
                this.ColumnsCollection = _DataService.GetCurrentDetailsLayout().Pages[pageNo].Fields;
            }

            // Checked after the load attempt, because the layout page itself can supply a null
            // field list.
            if (_columnsCollection == null)
                return null;
            var sortCols = new Dictionary<int, GridSortSettings>();
            foreach (FieldModelVM field in _columnsCollection)
            {
                int sortOrder = Math.Abs(field.COLSORTORDER) - 1;
                GridSortSettings sortSettings = new GridSortSettings { MappingName = field.INFODESCCODE.ToString() };
                if (field.COLSORTORDER > 0)
                {
                    sortSettings.SortDir = 0;
                    // Dictionary.Add throws when two fields share the same absolute sort order,
                    // since both map to the same key.
                    sortCols.Add(sortOrder, sortSettings);
                }
                else if (field.COLSORTORDER < 0)
                {
                    sortSettings.SortDir = 1;
                    sortCols.Add(sortOrder, sortSettings);
                }
            }
            // Null rather than an empty dictionary signals that no field in the layout defines a
            // sort.
            if (sortCols.Count == 0)
                return null;
            return sortCols;
        }
       
        /// <summary>
        /// Finds the layout field whose INFODESCCODE text equals the column's FieldName and copies
        /// its display, editing, lookup and sort settings onto the column; when several fields
        /// match, the last one wins.
        /// </summary>
        private void BuildColumnFieldModels(int pageNo, FenvalixTemplateColumnVM column)
        {
            if (this._columnsCollection == null || this.ColumnsCollection.Count == 0)
            {
                this.ColumnsCollection = _DataService.GetCurrentDetailsLayout().Pages[pageNo].Fields;
            }

            FieldModelVM selField = null;
            
            foreach (FieldModelVM field in this._columnsCollection)
            {
                if (string.Compare(field.INFODESCCODE.ToString(), column.FieldName, false) == 0)
                {
                    selField = field;
                }
            }

            if (column != null && selField != null)
            {
                column.HeaderText = selField.HEADERLABEL;
                // Falls back to the general field label when no header label is set.
                if (string.IsNullOrEmpty(column.HeaderText) == true)
                    column.HeaderText = selField.LABEL;

                column.ColumnWidth = selField.CONTROLWIDTH;

                column.ValueType = selField.VALUETYPE;

                column.AllowSorting = selField.SORTABLE;
                column.AllowEditing = true;
                column.IsVisible = selField.ISVISIBLE;

                // Repeating fields are marked as repeats only on pages after the first.
                column.IsRepeat = (pageNo != 0 && selField.IsRepeatingField == true);

                column.Frozen = selField.FREEZECOL;
                column.CtrlType = selField.CONTROLTYPE;
                column.AutoFill = selField.AUTOFILL;
                column.Constrained = selField.CONSTRAINEDIT;
                column.TextAlignment = selField.TEXTALIGN;
                column.History = selField.HISTORY;

                // Surname and given name columns take their capitalisation and case-sensitive
                // autofill from the application options instead of from the field definition.
                if (selField.INFOTYPECODE == LastnameTypeCode ||
                    selField.INFOTYPECODE == FirstnameTypeCode)
                {
                    column.AutoCaps = this._ConfigService.GetOptions().AutoCapitalizeNames == true ? (short)1 : (short)0;
                    column.CaseSensitive = this._ConfigService.GetOptions().IsCaseSensitiveAutoFillForNames;
                }
                else
                {
                    column.AutoCaps = selField.AUTOCAPS;
                    column.CaseSensitive = this._ConfigService.GetOptions().IsCaseSensitiveAutoFill;
                }
                
                column.SortType = selField.SORTTYPE;

                column.HeaderToolTip = selField.HINT;

                column.Source = null;

                column.Validation = selField.VALIDATION;
                column.SampleInput = selField.SAMPLEINPUT;

                column.LookupTableType = Common.EValueLookupTable.None;

                // A lookup source is fetched for combo boxes and for constrained, autofill or
                // history columns; AutoFillList gets the name of each source item and stays empty
                // when no source is returned.
                if (column.CtrlType == EInfoControlType.Combobox || column.Constrained || column.AutoFill
                            || column.History)
                {
                    column.Source = this._DataService.GetAutoCompletionSource(selField.INFOTYPECODE, (EValueLookupTable)((int)selField.TABLENAMEID),
                        selField.ISDETAIL, selField.ISSOURCEFIELD);
                    column.LookupTableType = (EValueLookupTable)((int)selField.TABLENAMEID);
                    column.AutoFillList = new List<string>();
                    if (column.Source != null)
                    {
                        foreach (IndexedNameListItem val in column.Source)
                        {
                            column.AutoFillList.Add(val.Name);
                        }
                    }
                }
                // Edit boxes with autofill or history become combo boxes, so the editor template
                // can offer the list built above.
                if (column.CtrlType == EInfoControlType.Editbox && (column.AutoFill || column.History))
                {
                    column.CtrlType = EInfoControlType.Combobox;
                }
                column.CellTemplateSelector = new EditorTemplateSelector();

                // Text and data sorting add no comparer; description-code sorting adds a date
                // comparer only for birth, death or one of the three event date codes;
                // leading-digit sorting adds a numeric text comparer, each bound to the
                // RowData.Row path of the column's field.
                switch (column.SortType)
                {
                    case ESortType.SortByText:
                        break;
                    case ESortType.SortByData:
                        break;
                    case ESortType.SortByDescCode:
                        switch (selField.INFOTYPECODE)
                        {
                            case BirthDateTypeCode:
                                SortComparers.Add(new SortComparer
                                { Comparer = new ExtractedBirthDateComparer(), PropertyName = "RowData.Row." + column.FieldName });
                                break;
                            case EventDateTypeCode:
                            case EventDate2TypeCode:
                            case EventDate3TypeCode:
                                SortComparers.Add(new SortComparer
                                { Comparer = new ExtractedEventDateComparer(), PropertyName = "RowData.Row." + column.FieldName });
                                break;
                            case DeathDateTypeCode:
                                SortComparers.Add(new SortComparer
                                { Comparer = new ExtractedDeathDateComparer(), PropertyName = "RowData.Row." + column.FieldName });
                                break;
                        }
                        break;
                    case ESortType.stLeadingDigits:
                        SortComparers.Add(new SortComparer
                        { Comparer = new MappedNumericTextComparer(column.FieldName), PropertyName = "RowData.Row." + column.FieldName });
                        break;
                }
            }
            else
            {
                // The column keeps whatever values it had before when no field matches its
                // FieldName.
                LogUtil.Log($"Missing data for field while building grid columns", ELogPriority.Error);
            }

            // Also logged after a successful match whenever the field defines no control type.
            if (column.CtrlType == EInfoControlType.Undefined)
            {
                LogUtil.Log($"Missing data for field while building grid columns:  {column.HeaderText}", ELogPriority.Error);
            }
        }

        // Recursively build all of the bands/children and fields for the grid view
        private void BuildFields(FenvalixTemplateHeaderBandVM headerBand, int pageNo)
        {
            // Bands that allow child overlay or have no header text get a three-space header and
            // lose overlay, so the header always has some text.
            if (headerBand.AllowChildOverlay || string.IsNullOrEmpty(headerBand.HeaderText))
            {
                headerBand.HeaderText = @"   ";
                headerBand.AllowChildOverlay = false;
            }

            // Nested bands are built before this band's own columns, which gives a depth-first
            // pass over the whole tree.
            if (headerBand.ChildBands != null)
            {
                foreach (FenvalixTemplateHeaderBandVM childBand in headerBand.ChildBands)
                {
                    BuildFields(childBand, pageNo);
                }
            }

            // Freezing starts from the Frozen flag alone; the width limit is applied only when
            // UpdateFixedColumns runs.
            headerBand.ActualFixed = headerBand.Frozen;

            if (headerBand.ChildColumns != null)
            {
                foreach (FenvalixTemplateColumnVM col in headerBand.ChildColumns)
                {
                    if (col.ExtendedHeight > col.BaseHeight)
                    {
                        // A taller extended header is moved up by the height difference; for
                        // example, BaseHeight 20 and ExtendedHeight 35 give a top margin of -15.
                        col.HeaderMargin = new Thickness(0, col.BaseHeight - col.ExtendedHeight, 0, 0);
                        col.IsExtendedHeader = true;
                    }
                    else
                    { col.IsExtendedHeader = true; }
                    BuildColumnFieldModels(pageNo, col);
                    // Must come after BuildColumnFieldModels, because that call is what sets
                    // Frozen from the field's FREEZECOL.
                    col.ActualFixed = col.Frozen;
                }
            }
        }

        public void LoadHeaderBands(int pageNo)
        {
            // Building runs only when the template has band headers with an entry for pageNo;
            // otherwise Bands keeps its previous value, though both change notifications are still
            // raised.
            if(_DataService.GetCurrentTemplate().BANDHEADERS != null && _DataService.GetCurrentTemplate().BANDHEADERS.BandedPages.Count > pageNo)
            {
                foreach (FenvalixTemplateHeaderBandVM headerBand in _DataService.GetCurrentTemplate().BANDHEADERS.BandedPages[pageNo].PageBands)
                {
                    BuildFields(headerBand, pageNo);
                }
                // Bands is assigned only after every band has been built, so bindings see fully
                // filled columns.
                Bands = _DataService.GetCurrentTemplate().BANDHEADERS.BandedPages[pageNo].PageBands;
            }
            RaisePropertyChanged("ColumnsCollection");
            RaisePropertiesChanged(nameof(Bands));
        }

        /// <summary>
        /// Updates the content of the current document's subjects.
        /// </summary>
        public void UpdateDateSortValues()
        {
            // Passes the current document to the data service; nothing in this view model changes
            // here.
            _DataService.UpdateDocSubjectsContent(_DataService.GetCurrentDocument());
        }

        /// <summary>
        /// Clears the four binding paths and then scans every layout page, storing a RowData.Row
        /// path for each surname, given name, prefix and suffix field; a later match overwrites an
        /// earlier one, and a part without a field stays empty.
        /// </summary>
        public void SetNameInfoDescriptors()
        {
            _surnameInfoDesc = "";
            _givennameInfoDesc = "";
            _prefixInfoDesc = "";
            _suffixInfoDesc = "";
            foreach (var layoutPage in _DataService.GetCurrentDetailsLayout().Pages)
            {
                foreach (FieldModelVM field in layoutPage.Fields)
                {
                    // Repeating fields count only on pages numbered 0 or below, so a repeated name
                    // field on a later page cannot replace the main one.
                    if (!field.IsRepeatingField || layoutPage.Page <= 0)
                    {
                        string infoDesc = field.INFODESCCODE.ToString();
                        switch (field.INFOTYPECODE)
                        {
                            case LastnameTypeCode:
                                _surnameInfoDesc = "RowData.Row." + infoDesc;
                                break;
                            case FirstnameTypeCode:
                                _givennameInfoDesc = "RowData.Row." + infoDesc;
                                break;
                            case PrefixTypeCode:
                                _prefixInfoDesc = "RowData.Row." + infoDesc;
                                break;
                            case SuffixTypeCode:
                                _suffixInfoDesc = "RowData.Row." + infoDesc;
                                break;
                        }
                    }
                }
            }
        }

    }
}
