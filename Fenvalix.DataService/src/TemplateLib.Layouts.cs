/*
 * Holds the template being edited and its field layouts in memory: a common field set, a source
 * field set, a details set split into pages, and one field set per research level. The Get methods
 * load lazily, and the Fill methods reload a layout from the database only when it is missing,
 * empty or belongs to another template code. For banded templates, adding a details page
 * deep-copies the page 0 header bands of columns marked ALLPAGES, giving each copied column a new
 * field on the new page. SaveTemplate writes every changed part inside one database transaction,
 * tracked by the nullable SaveTemplateTransaction flag, which SetSaveTransaction,
 * CancelTemplateSave and the shutdown message can also change.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;

using DevExpress.Mvvm;


namespace Fenvalix.DataService
{
    /// <summary>
    /// Template library includes all methods used to handle the various aspects to the Template contents,
    /// including setup, saving and retrieving. There are supporing methods to create VM objects, to return
    /// individual info for specific fields, and to support maintaining the BANDHEADERS array.
    /// </summary>
    public partial class TemplateLib : ITemplateLib
    {
        /// <summary>
        /// One dictionary per details page, indexed by page number. Lookups here map a column ID to
        /// its field ID, and a field's FieldID to the ID of the band that holds it.
        /// </summary>
        private List<Dictionary<Guid, Guid>> _BandedColXRefDicts = new List<Dictionary<Guid, Guid>>();
        private List<Dictionary<Guid, List<FenvalixTemplateColumnVM>>> _BandToColLinkDict = new List<Dictionary<Guid, List<FenvalixTemplateColumnVM>>>();
        /// <summary>
        /// Per-page index from column ID to column view model; the list position is the page
        /// number.
        /// </summary>
        private List<Dictionary<Guid, FenvalixTemplateColumnVM>> _ColumnsIndexDicts = new List<Dictionary<Guid, FenvalixTemplateColumnVM>>();
        /// <summary>
        /// Per-page index from BandID to header band view model. AddNewDetailsPage reads page 0
        /// through the cross-reference dictionary to find the band to copy.
        /// </summary>
        private List<Dictionary<Guid, FenvalixTemplateHeaderBandVM>> _BandsIndexDicts = new List<Dictionary<Guid, FenvalixTemplateHeaderBandVM>>();
        /// <summary>
        /// Per-page index from FieldID to field view model. CopyFieldModel reads page 0 and adds
        /// each copy to the target page, so an entry for that page must already exist.
        /// </summary>
        private List<Dictionary<Guid, FieldModelVM>> _FieldsIndexDicts = new List<Dictionary<Guid, FieldModelVM>>();
        private List<Dictionary<Guid, FieldModelVM>> _BandedColFieldsIndexDicts = new List<Dictionary<Guid, FieldModelVM>>();
        /// <summary>
        /// Banded column fields per page. AddNewDetailsPage walks page 0 to find the ALLPAGES
        /// columns it copies onto a new page.
        /// </summary>
        private List<ChangeTrackingCollection<FieldModelVM>> _bandedColumnsCollection = new List<ChangeTrackingCollection<FieldModelVM>>();
        private List<Guid> FieldGuids = new List<Guid>();

        public TemplateLib(IDataService dataSvc)
        {
            DataSvc = dataSvc;
            // Registers for the "CONFIRMING SHUTDOWN" message, so a pending template save
            // transaction is rolled back before the callback is answered.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);
        }
        /// <summary>
        /// CancelTemplateSave returns false on every path, so the callback always gets false here,
        /// after any open save transaction has been rolled back.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (CancelTemplateSave())
            {
                nMsg(true);
            }
            else
            {
                nMsg(false);
            }
        }

        /// <summary>
        /// Reads the data access object from the data service on each call rather than keeping a
        /// reference.
        /// </summary>
        SQLiteDataAccess GetDataAccess()
        {
            return DataSvc.GetDataAccess();
        }

        /// <summary>
        /// If no tenmplate is established, returns -1.
        /// </summary>
        public long TemplateCode()
        {
            if (_TemplateVM != null)
            {
                return this._TemplateVM.TEMPLATECODE;
            }
            else
            {
                return -1;
            }

        }
        /// <summary>
        /// Returns -1 when no source layout is loaded, when it has no fields, or when no source
        /// template code has been stored. ClearLayouts clears that code whenever it clears the
        /// source layout.
        /// </summary>
        public long SourceTemplateCode()
        {
            if (SourceFieldSetVM == null || SourceFieldSetVM.Fields.Count == 0)
            {
                return -1;
            }
            else
            {
                return _SourceTemplateCode ?? -1;
            }
        }
        public void SetEditorMode(bool editorMode)
        {
            _InEditorMode = editorMode;
        }

        /// <summary>
        /// The stored FORMATTYPE number is cast straight to the enum; AddNewDetailsPage treats a
        /// value of 1 as banded. Falls back to DocumentInfo when no template is loaded.
        /// </summary>
        public ETemplateFormatType TemplateFormat()
        {
            if (_TemplateVM != null)
            {
                return (ETemplateFormatType)_TemplateVM.FORMATTYPE;
            }
            else
            {
                return ETemplateFormatType.DocumentInfo;
            }
        }
        public void SetSaveTransaction(bool value)
        {
            SaveTemplateTransaction = value;
        }

        /// <summary>
        /// Accepts or rejects pending edits on the common, details and source layouts and on the
        /// template itself, skipping any that are null. Research field sets are not touched.
        /// </summary>
        public void SetTemplateStatus(bool Accepted)
        {
            //Call the Accept or Reject from the VMs
            if (_CommonFieldSetVM != null)
            {
                if (Accepted)
                {
                    _CommonFieldSetVM.AcceptChanges();
                }
                else
                {
                    _CommonFieldSetVM.RejectChanges();
                }
            }
            if (DetailsFieldPagesSetVM != null)
            {
                if (Accepted)
                {
                    DetailsFieldPagesSetVM.AcceptChanges();
                }
                else
                {
                    DetailsFieldPagesSetVM.RejectChanges();
                }
            }
            if (SourceFieldSetVM != null)
            {
                if (Accepted)
                {
                    SourceFieldSetVM.AcceptChanges();
                }
                else
                {
                    SourceFieldSetVM.RejectChanges();
                }
            }
            if (_TemplateVM is not null)
            {
                if (Accepted)
                {
                    _TemplateVM.AcceptChanges();
                }
                else
                {
                    _TemplateVM.RejectChanges();
                }
            }
        }
        /// <summary>
        /// A template whose ID is 0 counts as changed even when no property was edited. The source
        /// layout only counts when it holds at least one field.
        /// </summary>
        public bool TemplateIsChanged()
        {
            var isChanged = false;
            if (this._TemplateVM != null)
            {
                isChanged = isChanged || (this._TemplateVM.IsChanged || this._TemplateVM.ID == 0);
            }
            if (this._CommonFieldSetVM != null)
            {
                isChanged = isChanged || _CommonFieldSetVM.IsChanged;
            }
            if (DetailsFieldPagesSetVM != null)
            {
                isChanged = isChanged || DetailsFieldPagesSetVM.IsChanged;
            }
            if (SourceFieldSetVM != null && SourceFieldSetVM.Fields.Count > 0)
            {
                isChanged = isChanged || SourceFieldSetVM.IsChanged;
            }
            return isChanged;
        }
        /// <summary>
        /// A bit drastic; it just resets us to the default document, no templates.
        /// </summary>
        public void ClearTemplate()
        {
            _TemplateVM = null;
            ClearLayouts(true, true, true);
            ResetDefaultFieldsDictionary();
        }
        /// <summary>
        /// Used to clear a layout from memory 
        /// </summary>
        public void ClearLayouts(bool clearCommon, bool clearDetails, bool clearSource)
        {
            if (clearCommon && _CommonFieldSetVM != null)
            {
                this._CommonFieldSetVM.Fields.Clear();
                _CommonFieldSetVM.Fields = null;
                _CommonFieldSetVM = null;
            }
            if (clearDetails && DetailsFieldPagesSetVM != null)
            {
                foreach (var page in DetailsFieldPagesSetVM.Pages)
                {
                    page.Fields.Clear();
                    page.Fields = null;
                }
                DetailsFieldPagesSetVM = null;
                // Banded page indexes belong to the details pages, so they are reset together with
                // them.
                ResetBandedSupport();
            }
            if (clearSource && SourceFieldSetVM != null)
            {
                SourceFieldSetVM.Fields.Clear();
                SourceFieldSetVM.Fields = null;
                SourceFieldSetVM = null;
                // Clearing the stored source code makes SourceTemplateCode return -1 until a
                // source layout is loaded again.
                this._SourceTemplateCode = null;
            }
        }
        /// <summary>
        /// Gets the VM for the current template; 
        /// </summary>
        public TEMPLATEVM GetTemplateVM()
        {
            if (_TemplateVM == null)
            {
                _TemplateVM = new TEMPLATEVM(GetTemplate(0, 0));
            }
            return _TemplateVM;
        }

        /// <summary>
        /// Gets the FieldSetModel for Common fields for the current template; 
        /// </summary>
        public FieldSetModelVM GetCommonLayout()
        {
            if (_CommonFieldSetVM == null)
            {
                FillFieldsLayouts();
            }
            return _CommonFieldSetVM;
        }


        /// <summary>
        /// Returns the Fieldmodel for common fields on the specified fieldID.
        /// </summary>
        public FieldModel? GetCommonFieldModel(long? infoDescCode)
        {
            if (!infoDescCode.HasValue || _CommonFieldSetVM is null)
            {
                return null;
            }
            foreach (var field in _CommonFieldSetVM.Model.Fields)
            {
                if (field.INFODESCCODE == infoDescCode)
                {
                    return field;
                }
            }
            return null;
        }

        /// <summary>
        /// Gets the FieldSetModel for Source Citation fields for the current template; 
        /// </summary>
        public FieldSetModelVM GetSourceLayout()
        {
            if (SourceFieldSetVM == null || SourceFieldSetVM.Fields.Count == 0)
            {
                FillSourceLayouts();
            }
            return SourceFieldSetVM;
        }
        /// <summary>
        /// Gets the FieldSetModel for Research fields for the current Research template; 
        /// </summary>
        public FieldSetModelVM GetResearchLayout(ETemplateLevelType level)
        {
            switch (level)
            {
                case ETemplateLevelType.Project:
                    if (ProjectFieldSetVM == null)
                    {
                        FillResearchLayouts(level);
                    }
                    return ProjectFieldSetVM;
                case ETemplateLevelType.Objective:
                    if (ObjectiveFieldSetVM == null)
                    {
                        FillResearchLayouts(level);
                    }
                    return ObjectiveFieldSetVM;
                case ETemplateLevelType.Task:
                    if (TaskFieldSetVM == null)
                    {
                        FillResearchLayouts(level);
                    }
                    return TaskFieldSetVM;
                default:
                    return null;
            }
        }
        /// <summary>
        /// Gets the listing of the detail fieldsets, with the fields organized by pageno.
        /// </summary>
        public FieldPagesSetModelVM? GetDetailsLayout()
        {
            if (DetailsFieldPagesSetVM is null)
            {
                FillFieldsLayouts();
            }
            return DetailsFieldPagesSetVM;
        }
        /// <summary>
        /// locates infodesccode in the details layout and returns the matching fieldmodel.
        /// </summary>
        public Models.FieldModel? GetDetailsFieldModel(long? infoDescCode)
        {
            if (!infoDescCode.HasValue || DetailsFieldPagesSetVM is null)
            {
                return null;
            }
            foreach (var fieldSet in DetailsFieldPagesSetVM.Model.Pages)
            {
                foreach (var field in fieldSet.Fields)
                {
                    if (field.INFODESCCODE == infoDescCode)
                    {
                        return field;
                    }
                }
            }
            return null;
        }

        /*
         * Copying a banded detail page 
         *   Make copies of the shared columns
         *   Make copy of each column header hierarchy from the first page
         *   add the new fields and new headers to each indexes
         *   add the new headers to the PageBands for the new page
        */
        private FieldModelVM CopyFieldModel(int pageno, Guid srcColID)
        {
            FieldModelVM sourceFieldModel = this._FieldsIndexDicts[0][_BandedColXRefDicts[0][srcColID]];
            Models.FieldModel newFieldModel = new Models.FieldModel
            {
                //Keep these from the original
                ALLPAGES = sourceFieldModel.ALLPAGES,
                AUTOCAPS = sourceFieldModel.AUTOCAPS,
                AUTOFILL = sourceFieldModel.AUTOFILL,
                BASELANGUAGE = sourceFieldModel.BASELANGUAGE,
                C3FIELDID = sourceFieldModel.C3FIELDID,
                C3TABLENAMEID = sourceFieldModel.C3TABLENAMEID,
                DESCID = sourceFieldModel.DESCID,
                CONSTRAINEDIT = sourceFieldModel.CONSTRAINEDIT,
                HEADERCELLFORMAT = sourceFieldModel.HEADERCELLFORMAT.Model,
                HEADERFORMAT = sourceFieldModel.HEADERFORMAT,
                HEADERLABEL = sourceFieldModel.HEADERLABEL,
                HEADERRTE = string.Empty,
                IMPORTANTFIELD = sourceFieldModel.IMPORTANTFIELD,
                INMAINGRID = sourceFieldModel.INMAINGRID,
                INPLACESUMMARY = sourceFieldModel.INPLACESUMMARY,
                ISDETAIL = sourceFieldModel.ISDETAIL,
                ISPLACETYPE = sourceFieldModel.ISPLACETYPE,
                ISSOURCEDETAIL = sourceFieldModel.ISSOURCEDETAIL,
                LABEL = sourceFieldModel.LABEL,
                LABELWIDTH = sourceFieldModel.LABELWIDTH,
                LANGUAGE = sourceFieldModel.LANGUAGE,
                MAXTEXTWIDTH = sourceFieldModel.MAXTEXTWIDTH,
                PAGE = pageno,
                PRESETVALUE = sourceFieldModel.PRESETVALUE,
                REPORTINGLABEL = sourceFieldModel.REPORTINGLABEL,
                SAMPLEINPUT = sourceFieldModel.SAMPLEINPUT,
                SORTABLE = sourceFieldModel.SORTABLE,
                TABLENAMEID = sourceFieldModel.TABLENAMEID,
                TEMPLATECODE = sourceFieldModel.TEMPLATECODE,
                TEXTALIGN = sourceFieldModel.TEXTALIGN,
                COLSORTORDER = sourceFieldModel.COLSORTORDER,
                CONTENTTYPE = sourceFieldModel.CONTENTTYPE,
                SORTORDER = sourceFieldModel.SORTORDER,
                REQUIRED = sourceFieldModel.REQUIRED,
                REPORTINGPRIORITY = sourceFieldModel.REPORTINGPRIORITY,
                ROLECODE = sourceFieldModel.ROLECODE,
                FREEZECOL = sourceFieldModel.FREEZECOL,

                //Assign a new value

                INFODESCCODE = UniqueID.NewID(),

                UPDATEDDESCDATE = sourceFieldModel.UPDATEDDESCDATE,
                UPDATEDTYPEDATE = sourceFieldModel.UPDATEDTYPEDATE,
                USAGECATEGORY = sourceFieldModel.USAGECATEGORY,
                VALIDATION = sourceFieldModel.VALIDATION,
                VALUETYPE = sourceFieldModel.VALUETYPE,
                CONTROLHEIGHT = sourceFieldModel.CONTROLHEIGHT,
                CONTROLTYPE = sourceFieldModel.CONTROLTYPE,
                CONTROLWIDTH = sourceFieldModel.CONTROLWIDTH,
                COPYNEXT = sourceFieldModel.COPYNEXT,
                HELPTEXT = sourceFieldModel.HELPTEXT,
                HINT = sourceFieldModel.HINT,
                HISTORY = sourceFieldModel.HISTORY,
                INCREMENT = sourceFieldModel.INCREMENT,
                INFOTYPECODE = sourceFieldModel.INFOTYPECODE,
                IsRepeatingField = sourceFieldModel.IsRepeatingField,
                ISSOURCEFIELD = sourceFieldModel.ISSOURCEFIELD,
                ISVISIBLE = sourceFieldModel.ISVISIBLE,
                ITID = sourceFieldModel.ITID,
                SORTTYPE = sourceFieldModel.SORTTYPE,
                SUBJECTTYPE = sourceFieldModel.SUBJECTTYPE,
                XPOSITION = sourceFieldModel.XPOSITION,
                YPOSITION = sourceFieldModel.YPOSITION,

            };
            // A fresh Guid keeps the copy's key distinct from the source's in the page field
            // index, so the Add below does not hit a duplicate key.
            FieldModelVM newField = new FieldModelVM(newFieldModel)
            {
                FieldID = Guid.NewGuid(),
                Height = sourceFieldModel.Height,
                AllowChildOverlay = sourceFieldModel.AllowChildOverlay,
                ExtendedHeight = sourceFieldModel.ExtendedHeight,
                RoleStr = sourceFieldModel.RoleStr,
                ConsumedByPlaceSummary = sourceFieldModel.ConsumedByPlaceSummary,
                HasPlaceSummary = sourceFieldModel.HasPlaceSummary,
                IsHeaderBand = sourceFieldModel.IsHeaderBand,
                ChildItems = new ObservableCollection<FieldModelVM>(),
            };
            this._pagedColumnsCollection[pageno].Fields.Add(newField);
            _FieldsIndexDicts[pageno].Add(newField.FieldID, newField);
            return newField;
        }

        /// <summary>
        /// Deep-copies a header band for the given page with a new BandID, recursing through every
        /// child band. Each child column is copied and linked to a newly copied field. The new band
        /// itself is not added to _BandsIndexDicts here.
        /// </summary>
        private FenvalixTemplateHeaderBandVM BuildCopyBand(int pageno, FenvalixTemplateHeaderBandVM sourceHdr)
        {
            FenvalixTemplateHeaderBandVM newHeader = new FenvalixTemplateHeaderBandVM(new FenvalixTemplateHeaderBand
            {
                HeaderHeight = sourceHdr.HeaderHeight,
                AllowChildOverlay = sourceHdr.AllowChildOverlay,
                BandPosition = sourceHdr.BandPosition,
                ChildBands = new List<FenvalixTemplateHeaderBand>(),
                ChildColumns = new List<FenvalixTemplateColumn>(),
                Frozen = sourceHdr.Frozen,
                HeaderText = sourceHdr.HeaderText,
            })
            {
                BandID = System.Guid.NewGuid()
            };
            foreach (var childBand in sourceHdr.ChildBands)
            {
                //go through these bands and build copies using recursion as needed.
                newHeader.ChildBands.Add(BuildCopyBand(pageno, childBand));
            }
            // Every column under the band, at any depth, produces a new field on the target page.
            // A band with many nested columns therefore adds that many fields.
            foreach (var childColumn in sourceHdr.ChildColumns)
            {
                //Set up the column to link to the new field IDs. Note that these could be chained...a lot.
                FenvalixTemplateColumnVM newColumn = new FenvalixTemplateColumnVM
                    (new FenvalixTemplateColumn
                    {
                        BaseHeight = childColumn.BaseHeight,
                        ColumnWidth = childColumn.ColumnWidth,
                        FieldName = string.Empty,
                        Frozen = childColumn.Frozen,
                        HeaderAngle = childColumn.HeaderAngle,
                        HeaderText = childColumn.HeaderText,
                        ExtendedHeight = childColumn.ExtendedHeight,
                        IsExtendedHeader = childColumn.IsExtendedHeader,
                        IsRepeating = childColumn.IsRepeating,
                        IsVisible = childColumn.IsVisible,
                    });
                // The column's FieldName starts empty and is set to the new field's INFODESCCODE
                // text, which is how the copied column is tied to its copied field.
                newHeader.ChildColumns.Add(newColumn);
                //Find the infoDescCode from that field and use that to initialize the column.

                newColumn.FieldName = CopyFieldModel(pageno, childColumn.ColID).INFODESCCODE.ToString();
            }
            return newHeader;
        }

        /// <summary>
        /// Appends a new details page. The pageno argument must equal the new page's index, because
        /// the per-page collections are read at that index. For banded templates it also sets up
        /// the page's band header structures and copies the page 0 bands of ALLPAGES columns. The
        /// template's PAGES count is updated last.
        /// </summary>
        public void AddNewDetailsPage(int pageno)
        {
            GetDetailsLayout().Pages.Add(GetNewFieldSet(_TemplateVM, ETemplateLevelType.Details, pageno));
            if (_TemplateVM.FORMATTYPE == 1) //Banded
            {
                // Builds the banded collections for the new page before anything is copied into
                // it; CopyFieldModel and the index lookups below need them.
                GetBandedColumnsCollection(pageno, true);
                _TemplateVM.BANDHEADERS.BandedPages.Add(GetBlankBandedPageHeader(pageno));
                // Index of the band currently last on the page. Copies are inserted before it, so
                // it stays after them.
                int newRootBandIDX = _pagedBandsCollection[pageno].PageBands.Count - 1;
                //Now we need to copy the column fields and the band fields from the ones in page 0 that are AllPages and insert the copies into these.
                if (pageno > 0 && this.RepeatedFieldList != null && RepeatedFieldList.Count > 0 && _pagedBandsCollection[pageno].PageBands.Count > 0)
                {
                    foreach (FieldModelVM col in _bandedColumnsCollection[0])
                    {
                        //copy the fieldmodel
                        if (col.ALLPAGES)
                        {
                            // Maps the column's FieldID to the band that holds it on page 0.
                            var srcBand = _BandsIndexDicts[0][_BandedColXRefDicts[0][col.FieldID]];
                            // Inserting at the moving index keeps the copies in page 0 order and
                            // pushes the original last band back. For example, with one band on
                            // the page and two ALLPAGES columns, the copies go to 0 and 1 and the
                            // original band ends at 2.
                            _pagedBandsCollection[pageno].PageBands.Insert(newRootBandIDX, BuildCopyBand(pageno, srcBand));
                            newRootBandIDX++;
                        }
                    }
                    //Add in the frozen band at the end, so we can press minus safely now.
                    if (_pagedBandsCollection[pageno].PageBands[newRootBandIDX].Frozen)
                    {
                        // The blank band takes its header height from the new page's own first
                        // band.
                        var bandVM = GetBlankBandHeader(_pagedBandsCollection[pageno].PageBands[0].HeaderHeight);
                        if (_BandsIndexDicts != null && pageno < _BandsIndexDicts.Count)
                        {
                            _BandsIndexDicts[pageno].Add(bandVM.BandID, bandVM);
                        }
                        _pagedBandsCollection[pageno].PageBands.Add(bandVM);
                        newRootBandIDX++;
                    }
                }
                // The collections are rebuilt so that they include the bands and columns inserted
                // above.
                GetBandedColumnsCollection(pageno, true);
                // A band with no columns gets one new field at row 0, in the position after the
                // page's current fields. For example, a page with 3 fields gives it XPOSITION 4.
                if (_pagedBandsCollection[pageno].PageBands[newRootBandIDX].ChildColumns.Count == 0)
                {
                    FieldModelVM newField = this.GetNewField(ETemplateLevelType.Details, _TemplateVM.TEMPLATECODE, 50922524713751600);
                    newField.PAGE = pageno;
                    newField.YPOSITION = 0;
                    newField.XPOSITION = (this.DetailsFieldPagesSetVM.Pages[pageno].Fields.Count + 1);
                    newField.IsHeaderBand = false;
                    AddNewField(pageno, newField);
                }
            }
            // Set from the real page count, so it stays correct however many pages were added
            // before.
            _TemplateVM.PAGES = GetDetailsLayout().Pages.Count;
        }

        /// <summary>
        /// The new page is always appended, so psnIdx is the last page index, not necessarily
        /// tabPsn. psnIdx stays -1 when the database is not ready and no page is added.
        /// </summary>
        public void AddNewDetailsPage(int tabPsn, out int psnIdx)
        {
            psnIdx = -1;
            if (DataSvc.FenvalixDBReady())
            {
                AddNewDetailsPage(tabPsn);
                psnIdx = GetDetailsLayout().Pages.Count - 1;
            }
        }

        // Support methods to fill the layouts...

        /// <summary>
        /// Fills boths the Document and Research layouts from templates in the current database.
        /// Equivalent of Print Doc.
        /// </summary>
        public void FillFieldsLayouts()
        {
            ResetDefaultFieldsDictionary();
            // With no template loaded, the default template and all three layouts are rebuilt
            // without checking that the database is ready.
            if (_TemplateVM == null) //Called after close, need to get us back to standard document
            {
                _TemplateVM = new TEMPLATEVM(GetTemplate(0, 0));
                _CommonFieldSetVM = GetFieldSet(this._TemplateVM, ETemplateLevelType.Common, 0);
                SourceFieldSetVM = GetFieldSet(this._TemplateVM, ETemplateLevelType.Source, 0);
                DetailsFieldPagesSetVM = GetFieldPagesSet(_TemplateVM, ETemplateLevelType.Details);
            }
            else
            {
                if (DataSvc.FenvalixDBReady())
                {
                    //Doc layout:  first tell the TemplateVM to load its fields into itself
                    if (_CommonFieldSetVM == null || _CommonFieldSetVM.TemplateCode != _TemplateVM.TEMPLATECODE)
                    {
                        _CommonFieldSetVM = GetFieldSet(this._TemplateVM, ETemplateLevelType.Common, 0);
                    }
                    // The source layout is compared with the template's DEFAULTCITETEMPLATE here,
                    // while FillSourceLayouts compares it with TEMPLATECODE.
                    if (SourceFieldSetVM == null || SourceFieldSetVM.Fields.Count == 0 || SourceFieldSetVM.TemplateCode != _TemplateVM.DEFAULTCITETEMPLATE)
                    {
                        //Might need to get a new copy of the Source layout.
                        SourceFieldSetVM = GetFieldSet(this._TemplateVM, ETemplateLevelType.Source, 0);
                    }
                    if (DetailsFieldPagesSetVM == null || DetailsFieldPagesSetVM.TemplateCode != _TemplateVM.TEMPLATECODE)
                    {
                        DetailsFieldPagesSetVM = GetFieldPagesSet(_TemplateVM, ETemplateLevelType.Details);
                        // A template with no stored pages gets page 0 through AddNewDetailsPage,
                        // which also builds the band structures for banded templates.
                        if (DetailsFieldPagesSetVM.Pages.Count() == 0)
                        {
                            //When a new database has been created, the Templates are still empty, so we need to add a first page there.
                            AddNewDetailsPage(0);
                        }
                    }

                }
                else
                {
                    // When the database is not ready, all three layouts are reassigned regardless
                    // of their current state.
                    LogUtil.Log("DataService.GetCurrentTemplate: Fenvalix DB not ready.", ELogPriority.Error);
                    _CommonFieldSetVM = GetFieldSet(this._TemplateVM, ETemplateLevelType.Details, 0);
                    DetailsFieldPagesSetVM = GetFieldPagesSet(_TemplateVM, ETemplateLevelType.Details);
                    SourceFieldSetVM = GetFieldSet(this._TemplateVM, ETemplateLevelType.Source, 0);
                }
            }
        }

        public void FillSourceLayouts()
        {
            // The source definitions dictionary is replaced on every call, before any branch is
            // taken.
            _SourceDefs = new Dictionary<string, object>();

            // With no template loaded, the full FillFieldsLayouts rebuilds the default template
            // and all its layouts, not just the source one.
            if (_TemplateVM == null ) //Called after close of all open templates, need to get us back to standard document
            {
                FillFieldsLayouts();
            }
            else
            {
                if (DataSvc.FenvalixDBReady())
                {
                    // The source layout is reloaded only when it is missing, empty or tied to a
                    // template code other than the current TEMPLATECODE.
                    if (SourceFieldSetVM == null || SourceFieldSetVM.Fields.Count == 0 || SourceFieldSetVM.TemplateCode != _TemplateVM.TEMPLATECODE)
                    {
                        //Might need to get a new copy of the Source layout.
                        SourceFieldSetVM = GetFieldSet(this._TemplateVM, ETemplateLevelType.Source, 0);
                        return;
                    }
                }
                else
                {
                    LogUtil.Log("DataService.GetCurrentTemplate: Fenvalix DB not ready.", ELogPriority.Error);
                    _CommonFieldSetVM = GetFieldSet(this._TemplateVM, ETemplateLevelType.Details, 0);
                    DetailsFieldPagesSetVM = GetFieldPagesSet(_TemplateVM, ETemplateLevelType.Details);
                    SourceFieldSetVM = GetFieldSet(this._TemplateVM, ETemplateLevelType.Source, 0);
                }
            }
        }
        /// <summary>
        /// Gets the fieldset entities in a generic list hierarchy.
        /// </summary>
        public FieldSetModelVM GetSourceLayout(long templateCode)
        {
            FieldSetModelVM result;
            Models.FieldSetModel resultMod = new Models.FieldSetModel
            {
                TemplateLevelType = ETemplateLevelType.Source,
                TemplateCode = templateCode,
                Fields = new List<Models.FieldModel>()
            };
            //We only have one source fieldset for each template
            if (templateCode > 0)
            {
                try
                {
                    resultMod.Fields = GetSourceFields(templateCode);

                    result = new FieldSetModelVM(resultMod);
                }
                catch (Exception ex)
                {
                    this.DataSvc.DialogService().ShowExceptionMessage("The template information is missing from the database for this request.",
                        "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true);
                    result = null;
                }
            }
            else
            {
                resultMod.Fields = new List<Models.FieldModel>();
                result = new FieldSetModelVM(resultMod);
            }
            return result;
        }

        /// <summary>
        /// Does nothing except log when the database is not ready. Each level's template code comes
        /// from Constants, and the template and field set are loaded only when that level's layout
        /// is still null.
        /// </summary>
        public void FillResearchLayouts(ETemplateLevelType level)
        {
            if (DataSvc.FenvalixDBReady())
            {
                long tmpltCode = 0;

                switch (level)
                {
                    case ETemplateLevelType.Project:
                        tmpltCode = Constants.RESEARCH_PROJECT_TEMPLATE;
                        if (ProjectFieldSetVM == null)
                        {
                            TEMPLATEVM projectTEMPLATEvm = new TEMPLATEVM(this.GetTemplate(tmpltCode, 0));
                            ProjectFieldSetVM = GetFieldSet(projectTEMPLATEvm, level, 0);
                        }
                        break;
                    case ETemplateLevelType.Objective:
                        tmpltCode = Constants.RESEARCH_OBJECTIVE_TEMPLATE;
                        if (ObjectiveFieldSetVM == null)
                        {
                            TEMPLATEVM projectTEMPLATEvm = new TEMPLATEVM(this.GetTemplate(tmpltCode, 0));
                            ObjectiveFieldSetVM = GetFieldSet(projectTEMPLATEvm, level, 0);
                        }
                        break;
                    case ETemplateLevelType.Task:
                        tmpltCode = Constants.RESEARCH_TASK_TEMPLATE;
                        if (TaskFieldSetVM == null)
                        {
                            TEMPLATEVM projectTEMPLATEvm = new TEMPLATEVM(this.GetTemplate(tmpltCode, 0));
                            TaskFieldSetVM = GetFieldSet(projectTEMPLATEvm, level, 0);
                        }
                        break;
                    default:
                        break;

                }

            }
            else
            {
                LogUtil.Log("DataService.GetCurrentResearchTemplate: Fenvalix DB not ready.", ELogPriority.Error);
            }
        }

        /// <summary>
        /// When a template has been saved in the database and we wish to reset the current layout to what is currently 
        /// in the database. For use with 'Template Builder' screen.
        /// </summary>
        public void ResetTemplate(long tId, long tgrpId, bool fillLayouts)
        {
            ClearTemplate();
            if (DataSvc.FenvalixDBReady())
            {
                //Either make a new template, or work with the existing one.
                _TemplateVM = new TEMPLATEVM(GetTemplate(tId, tgrpId));
                if (fillLayouts && _TemplateVM.TEMPLATECODE > 0)
                {
                    //Doc layout:  first tell the TemplateVM to load its fields into itself
                    _CommonFieldSetVM = GetFieldSet(this._TemplateVM, ETemplateLevelType.Common, 0);
                    SourceFieldSetVM = GetFieldSet(this._TemplateVM, ETemplateLevelType.Source, 0);
                    DetailsFieldPagesSetVM = GetFieldPagesSet(_TemplateVM, ETemplateLevelType.Details);
                }
            }
            else
            {
                LogUtil.Log("DataService.CreateNewDocument: Database not available. ", this.DataSvc.GetDbPath(), ELogPriority.Error);
            }
        }

        /// <summary>
        /// Used to add layouts to a current template. Used with Template Builder screen. 
        /// </summary>
        public void AddLayouts(long tId)
        {
            if (_TemplateVM is null)
            {
                return;
            }
            if (DataSvc.FenvalixDBReady())
            {
                ResetDefaultFieldsDictionary();
                if (_CommonFieldSetVM == null)
                {
                    _CommonFieldSetVM = GetFieldSet(_TemplateVM, ETemplateLevelType.Common, 0);
                }
                if (SourceFieldSetVM == null || SourceFieldSetVM.Fields.Count == 0)
                {
                    SourceFieldSetVM = GetFieldSet(_TemplateVM, ETemplateLevelType.Source, 0);
                }
                if (DetailsFieldPagesSetVM == null)
                {
                    DetailsFieldPagesSetVM = GetFieldPagesSet(_TemplateVM, ETemplateLevelType.Details);
                }
            }
            else
            {
                LogUtil.Log("DataService.AddCurrentLayouts: Fenvalix DB not ready.", ELogPriority.Error);
            }
        }

        /// <summary>
        /// Saves the template. If the template code is -1, saves as a new template, otherwise replaces
        /// the one with the same templateId. Does not alter ResearchTemplateCode.
        /// </summary>
        public void SaveTemplate()
        {
            if (_TemplateVM is null)
            {
                return;
            }
            if (DataSvc.FenvalixDBReady())
            {
                // The flag is set before the transaction starts, so a save step or
                // CancelTemplateSave can change it while the save runs.
                SaveTemplateTransaction = true;
                GetDataAccess().BeginTransaction();
                // Because && binds tighter than ||, the update date is stamped in UTC when either
                // the common layout or the details layout is changed.
                if (_CommonFieldSetVM != null && _CommonFieldSetVM.IsChanged || DetailsFieldPagesSetVM != null && DetailsFieldPagesSetVM.IsChanged)
                {
                    _TemplateVM.UPDATEDDATE = System.DateTime.Now.ToUniversalTime();
                }

                // Changes to the band headers alone are enough to rewrite the template record.
                if (_TemplateVM.IsChanged || (_TemplateVM.BANDHEADERS != null && _TemplateVM.BANDHEADERS.IsChanged))
                {
                    SaveTemplate(_TemplateVM);
                }
                // A common layout loaded for another template code is never written under this
                // template.
                if (_CommonFieldSetVM != null && _CommonFieldSetVM.IsChanged && _CommonFieldSetVM.TemplateCode == _TemplateVM.TEMPLATECODE)
                {
                    SaveFieldSet(_CommonFieldSetVM);
                }

                if (DetailsFieldPagesSetVM != null && DetailsFieldPagesSetVM.TemplateCode == _TemplateVM.TEMPLATECODE)
                {
                    foreach (var page in DetailsFieldPagesSetVM.Pages)
                    {
                        if (page.IsChanged)
                            SaveFieldSet(page);

                        // The flag is read after each page save, so a save that set it to false
                        // stops the remaining pages from being written.
                        if (SaveTemplateTransaction == false)
                            break;//End if save transaction fails.
                    }
                    // Changes are accepted only when every page save succeeded. After a rollback, the
                    // in-memory pages keep reporting themselves as changed.
                    if (SaveTemplateTransaction == true)
                        DetailsFieldPagesSetVM.AcceptChanges();
                }
                // The common layout accepts its changes only after a successful run, so a rollback
                // leaves it marked as changed. The template view model's own changes are not
                // accepted here.
                if (SaveTemplateTransaction == true && _CommonFieldSetVM != null && _CommonFieldSetVM.TemplateCode == _TemplateVM.TEMPLATECODE)
                    _CommonFieldSetVM.AcceptChanges();
                // A null flag means the transaction was already closed elsewhere, as
                // CancelTemplateSave does, so it is not closed again here.
                if (SaveTemplateTransaction == null)
                {
                    DataSvc.DialogService().ShowInfoMessage("The template was not saved.", "Template Save Failure");
                    LogUtil.Log("DataService: Template Save apparently aborted.", ELogPriority.Information);
                }
                else if (SaveTemplateTransaction!.Value)
                {
                    GetDataAccess().CloseTransaction(true);
                    LogUtil.Log("DataService: Template Save Committed", ELogPriority.Information);
                }
                else
                {
                    GetDataAccess().CloseTransaction(false);
                    DataSvc.DialogService().ShowInfoMessage("The template was not saved, and any items changed in the database were restored.", "Template Save Failure");
                    LogUtil.Log("DataService: Template Save Rolled back.", ELogPriority.Information);
                }
                // The flag is cleared on every path, so a later CancelTemplateSave finds no save
                // in progress.
                SaveTemplateTransaction = null;
            }
        }
        /// <summary>
        /// Rolls back only when a save has set the flag, the database is ready and a transaction is
        /// open. Clearing the flag makes SaveTemplate report the save as not saved. Returns false
        /// on every path.
        /// </summary>
        public bool CancelTemplateSave()
        {
            if (SaveTemplateTransaction != null && DataSvc.FenvalixDBReady() && GetDataAccess().HasTransaction())
            {
                GetDataAccess().CloseTransaction(false);
                SaveTemplateTransaction = null;
            }
            return false;
        }
        /// <summary>
        /// Rejects pending edits on the template, common and details layouts. Unlike
        /// SetTemplateStatus(false), it leaves the source layout unchanged.
        /// </summary>
        public void CancelTemplateChanges()
        {
            if (_TemplateVM != null)
            {
                _TemplateVM.RejectChanges();
            }
            if (_CommonFieldSetVM != null)
            {
                _CommonFieldSetVM.RejectChanges();
            }
            if (DetailsFieldPagesSetVM != null)
            {
                DetailsFieldPagesSetVM.RejectChanges();
            }
        }

    }

}
