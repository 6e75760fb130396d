/*
 * Holds the template-editing and lookup part of SQLiteDataService. Most layout operations hand
 * their arguments unchanged to TemplateLib. Two batch methods edit every template in turn by
 * making it the current template, adding fields to it and saving it. Database-backed lists check
 * FenvalixDBReady first and fall back to empty collections, and enum-based lookup lists are built
 * on first request and cached in public properties. A merge/clone section builds paired
 * DataContentLib instances over one or two TemplateLib instances; SetupMergeLibs or SetupCloneLibs
 * has to run before the libNum-indexed accessors, because those read these fields directly.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

namespace Fenvalix.DataService
{
    // All SQLite related database values/functions go in this class (as available/defined in the database)
    //-------------------------------------------------------
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Like the other members down to GetHeaderParents, except CloneLayout, this forwards
        /// straight to TemplateLib and adds no database-readiness check or error handling of its
        /// own.
        /// </summary>
        public void SaveInformationType(INFORMATIONTYPEVM infotype)
        {
            TemplateLib.SaveInformationType(infotype);
        }

        public INFOCLASSLOOKUP GetInformationClass(long iclassId)
        {
            return TemplateLib.GetInformationClass(iclassId);
        }

        public NavTreeModel GetNavTreeModel(bool includeNoShows)
        {
            return TemplateLib.GetNavTreeModel(includeNoShows);
        }

        public NavTreeModel FillLayoutTreeModel()
        {
            return TemplateLib.FillLayoutTreeModel();
        }

        public List<NavTreeModel> GetAllTemplates()
        {
            return TemplateLib.GetAllTemplates();
        }

        /// <summary>
        /// This is the only template pass-through here that checks FenvalixDBReady first. When the
        /// database is not available nothing is cloned and an error naming the database path is
        /// logged, so the caller gets no exception and no return value to show that the clone did
        /// not happen.
        /// </summary>
        public void CloneLayout(long FromID, long ToID, bool CopyCommon, bool CopyDetails)
        {
            if (FenvalixDBReady()) {
                TemplateLib.CloneLayout(FromID, ToID, CopyCommon, CopyDetails);
            }
            else
            {
                LogUtil.Log("DataService.CreateNewDocument: Database not available. ", GetDbPath(), ELogPriority.Error);
            }
        }


        public void AddChildHeaderBand(int pageno, FenvalixTemplateHeaderBandVM parentBand)
        {
            TemplateLib.AddChildHeaderBand(pageno, parentBand);
        }

        public void DeleteHeaderBand(int pageno, FenvalixTemplateHeaderBandVM band)
        {
            TemplateLib.DeleteHeaderBand(pageno, band);
        }

        public void AddNewField(int pageno, FieldModelVM field, FieldModelVM ParentHeader)
        {
            TemplateLib.AddNewField(pageno, field, ParentHeader);
        }

        public void DeleteField(int pageno, FieldModelVM field)
        {
            TemplateLib.DeleteField(pageno, field);
        }

        /// <summary>
        /// Overload picked by argument type: it takes a column view model instead of a field model,
        /// and both overloads reach TemplateLib.DeleteField.
        /// </summary>
        public void DeleteField(int pageno, FenvalixTemplateColumnVM field)
        {
            TemplateLib.DeleteField(pageno, field);
        }

        public FieldModelVM GetFieldForBand(int pageno, FenvalixTemplateHeaderBandVM band)
        {
            return TemplateLib.GetFieldForBand(pageno, band);
        }

        public FenvalixTemplateHeaderBandVM GetBandForField(int pageno, FieldModelVM field)
        {
            return TemplateLib.GetBandForField(pageno, field);
        }

        public FenvalixTemplateColumnVM GetColumnForField(int pageno, FieldModelVM field)
        {
            return TemplateLib.GetColumnForField(pageno, field);
        }

        public void ExtendAllFields(int pageno)
        {
            TemplateLib.ExtendAllFields(pageno);
        }

        public void RetrackAllFields(int pageno)
        {
            TemplateLib.RetrackAllFields(pageno);
        }

        public void UpdateHeaderText(int pageno, FieldModelVM fmBandHdr, string text)
        {
            TemplateLib.UpdateHeaderText(pageno, fmBandHdr, text);
        }

        public void UpdateColumnWidth(int pageno, FieldModelVM fmColHdr, double width)
        {
            TemplateLib.UpdateColumnWidth(pageno, fmColHdr, width);
        }

        public void UpdateRowHeight(int pageno, FieldModelVM fmHeader, double height)
        {
            TemplateLib.UpdateRowHeight(pageno, fmHeader, height);
        }

        public void UpdateFixedSettings(int pageno, FieldModelVM fm)
        {
            TemplateLib.UpdateFixedSettings(pageno, fm);
        }

        public void UpdateVisbility(int pageno, FieldModelVM fm)
        {
            TemplateLib.UpdateVisbility(pageno, fm);
        }

        public void UpdateRepeats(int pageno, FieldModelVM fm)
        {
            TemplateLib.UpdateRepeats(pageno, fm);
        }

        public void MakeColumnAdjustments(int pageno)
        {
            TemplateLib.MakeColumnAdjustments(pageno);
        }

        public void DeletePage(int pageno)
        {
            TemplateLib.DeletePage(pageno);
        }

        /// <summary>
        /// The header is typed as object, so band and column view models can both be passed;
        /// matching the header to a field model is left entirely to TemplateLib.
        /// </summary>
        public FieldModelVM FindFieldModel(int pageno, object header)
        {
            return TemplateLib.FindFieldModel(pageno, header);
        }

        public void JoinHeaders(int pageno, List<FenvalixTemplateHeaderBandVM> headers)
        {
            TemplateLib.JoinHeaders(pageno, headers);
        }

        public void SplitHeader(int pageno, FenvalixTemplateHeaderBandVM header)
        {
            TemplateLib.SplitHeader(pageno, header);
        }

        public void SplitParentofColumnHeader(int pageno, FenvalixTemplateColumnVM header)
        {
            TemplateLib.SplitParentofColumnHeader(pageno, header);
        }

        public FieldModelVM GetBandedColumnFieldModelByBandID(int pageno, Guid BandID)
        {
            return TemplateLib.GetBandedColumnFieldModelByBandID(pageno, BandID);
        }

        public Object GetHdrByBandedColumnFieldID(int pageno, Guid FieldID)
        {
            return TemplateLib.GetHdrByBandedColumnFieldID(pageno, FieldID);
        }

        public ChangeTrackingCollection<FieldModelVM> GetColumnCollection(int pageno)
        {
            return TemplateLib.GetColumnCollection(pageno);
        }

        public ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> GetBandsCollection(int pageno)
        {
            return TemplateLib.GetBandsCollection(pageno);
        }

        /// <summary>
        /// forceRefresh is passed through as given; whether a cached collection is reused depends
        /// on TemplateLib.
        /// </summary>
        public ChangeTrackingCollection<FieldModelVM> GetBandedColumnsCollection(int pageno, bool forceRefresh)
        {
            return TemplateLib.GetBandedColumnsCollection(pageno, forceRefresh);
        }

        /// <summary>
        /// Both the bool result and the out list come from TemplateLib; because parentBands is an
        /// out parameter, it is always assigned when the call returns normally.
        /// </summary>
        public bool GetHeaderParents(int pageno, object soughtHeader, out List<FenvalixTemplateHeaderBandVM> parentBands)
        {
            return TemplateLib.GetHeaderParents(pageno, soughtHeader, out parentBands);
        }
        /// <summary>
        /// Adds one field to the common layout and/or the first details page of every template,
        /// each placed on a new row below the existing column-1 fields. commonFieldCode,
        /// detailFieldCode and maxControlHgt act only as switches here; the type of the new field
        /// always comes from infoTypeCode. The defaults (-1, -1, 0) turn both insertions off, and
        /// the templates are then only reloaded and saved.
        /// </summary>
        public void InsertSourceDetailURLinALLTemplates(long infoTypeCode, long commonFieldCode = -1, long detailFieldCode = -1, double maxControlHgt = 0)
        {
            // Passing false is the same choice GetNavTreeModel exposes as includeNoShows; the
            // template list is taken once, before any template is changed.
            IEnumerable<NavTreeModel> templateNavItems = TemplateLib.GetTemplateNavTreeItems(false);
            // Called once before the loop with infoTypeCode and 0; the returned value is not kept.
            TemplateLib.GetInformationType(infoTypeCode, 0);
            foreach (NavTreeModel tream in templateNavItems)
            {
                // Makes this template the current one. GetCurrentCommonLayout,
                // GetCurrentDetailsLayout, CurrentTemplateCode, CurrentTemplateFormat and
                // SaveCurrentTemplate below all act on whatever is current, so this call must come
                // first in each pass.
                ResetCurrentTemplate(tream.ItemID, 0, true);
                FieldSetModelVM commonFields = GetCurrentCommonLayout();
                FieldPagesSetModelVM detailFields = GetCurrentDetailsLayout();
                int yPos = 0;
                if (commonFieldCode > 0)
                {
                    // Keeps the YPOSITION of the last visible column-1 field met in collection
                    // order, which is not necessarily the largest. For example, column-1 rows seen
                    // as 1, 2, 3 give yPos 3, so the new field goes on row 4. With no such field,
                    // yPos stays 0 and the field lands on row 1.
                    foreach (FieldModelVM fm in commonFields.Fields)
                    {
                        if (fm.XPOSITION == 1 && fm.ISVISIBLE)
                        {
                            yPos = fm.YPOSITION;
                        }
                    }
                    yPos++;
                    // The new field gets a fixed layout: column 1, page 0, label width 100,
                    // control 600 by 26, and visible.
                    FieldModelVM newfm = GetNewField(ETemplateLevelType.Common, CurrentTemplateCode(), infoTypeCode);
                    newfm.YPOSITION = yPos;
                    newfm.XPOSITION = 1;
                    newfm.LABELWIDTH = 100;
                    newfm.ISVISIBLE = true;
                    newfm.PAGE = 0;
                    newfm.CONTROLWIDTH = 600;
                    newfm.CONTROLHEIGHT = 26;
                    // Appends a colon to whatever label GetNewField gave the field, so the label
                    // text itself comes from the info type.
                    newfm.HEADERLABEL += ":";
                    commonFields.Fields.Add(newfm);
                }
                // Detail fields are added only for templates whose format is Document_Detail; all
                // other formats get only the common-layout field.
                if (CurrentTemplateFormat() == ETemplateFormatType.Document_Detail)
                {
                    if (detailFieldCode > 0 || maxControlHgt > 0)
                    {
                        int yPosd = 0;
                        // Only Pages[0] is searched and extended, so a Document_Detail template
                        // must have at least one details page, or this indexer throws. The row is
                        // chosen the same way as for the common layout.
                        foreach (FieldModelVM fm in detailFields.Pages[0].Fields)
                        {
                            if (fm.XPOSITION == 1 && fm.ISVISIBLE)
                            {
                                yPosd = fm.YPOSITION;
                            }
                        }
                        yPosd++;
                        FieldModelVM newfm = GetNewField(ETemplateLevelType.Details, CurrentTemplateCode(), infoTypeCode);
                        newfm.YPOSITION = yPosd;
                        newfm.XPOSITION = 1;
                        // ISDETAIL marks this copy as a details-level field, in addition to the
                        // Details level type passed to GetNewField.
                        newfm.ISDETAIL = true;
                        newfm.LABELWIDTH = 100;
                        newfm.ISVISIBLE = true;
                        newfm.PAGE = 0;
                        newfm.CONTROLWIDTH = 600;
                        newfm.CONTROLHEIGHT = 26;
                        newfm.HEADERLABEL += ":";
                        detailFields.Pages[0].Fields.Add(newfm);
                    }
                }
                // Every template is saved on each pass, including those where neither switch added
                // a field.
                SaveCurrentTemplate();
            }

        }

        /// <summary>
        /// Puts two user fields immediately to the right of the user-rating field in each
        /// template's common layout, sharing the rating field's row and height. Templates without a
        /// rating field are left unsaved. commonFieldCode only switches the work on; the types of
        /// the two new fields come from infoTypeCode1 and infoTypeCode2.
        /// </summary>
        public void InsertUserFieldsinALLTemplates(long infoTypeCode1, long infoTypeCode2, long commonFieldCode = -1)
        {
            IEnumerable<NavTreeModel> templateNavItems = TemplateLib.GetTemplateNavTreeItems(false);
            TemplateLib.GetInformationType(infoTypeCode1, 0);
            TemplateLib.GetInformationType(infoTypeCode2, 0);
            foreach (NavTreeModel tream in templateNavItems)
            {
                ResetCurrentTemplate(tream.ItemID, 0, true);
                FieldSetModelVM commonFields = GetCurrentCommonLayout();
                // A value of -1 means that no rating field has been seen yet. The yPos check after
                // the loop relies on this value staying -1 when the template has no rating field.
                int yPos = -1;
                int xPos = -1;
                double ifmHgt = 0;
                if (commonFieldCode > 0)
                {
                    foreach (FieldModelVM fm in commonFields.Fields)
                    {
                        // If several fields carry the rating info type, the last one in collection
                        // order wins.
                        if (fm.INFOTYPECODE == Constants.DOC_USER_RATING_INFOTYPECODE) // user rating
                        {
                            yPos = fm.YPOSITION;
                            xPos = fm.XPOSITION;
                            ifmHgt = fm.Height;
                        }
                        // Fields later in the collection that sit on the rating row to its right
                        // trigger a blocking message box, one per field. Fields earlier in the
                        // collection are not compared, because yPos is still -1 while they are
                        // read. The insertion still goes ahead after the warning.
                        if (fm.YPOSITION == yPos && fm.XPOSITION > xPos)
                        {
                            MessageBox.Show($"Check extra columns after User Rating, template {tream.ItemID}");
                        }
                    }
                    if (yPos != -1)
                    {
                        FieldModelVM newfm = GetNewField(ETemplateLevelType.Common, CurrentTemplateCode(), infoTypeCode1);
                        newfm.YPOSITION = yPos;
                        // With the rating at row 5, column 2, the new fields take columns 3 and 4
                        // on row 5. Any field already there keeps its place, which is what the
                        // warning above is about.
                        newfm.XPOSITION = xPos +1; 
                        newfm.LABELWIDTH = 90;
                        newfm.ISVISIBLE = true;
                        newfm.PAGE = 0;
                        newfm.CONTROLWIDTH = 150;
                        // Control height is copied from the rating field's Height, so all three
                        // controls on the row match.
                        newfm.CONTROLHEIGHT = ifmHgt;
                        newfm.HEADERLABEL = "User Field 1:";
                        newfm.REPORTINGLABEL = "User Field 1";
                        newfm.HINT = "User definable field.";
                        commonFields.Fields.Add(newfm);

                        FieldModelVM newfm2 = GetNewField(ETemplateLevelType.Common, CurrentTemplateCode(), infoTypeCode2);
                        newfm2.YPOSITION = yPos;
                        newfm2.XPOSITION = xPos + 2;
                        newfm2.LABELWIDTH = 90;
                        newfm2.ISVISIBLE = true;
                        newfm2.PAGE = 0;
                        newfm2.CONTROLWIDTH = 150;
                        newfm2.CONTROLHEIGHT = ifmHgt;
                        newfm2.HEADERLABEL = "User Field 2:";
                        newfm2.REPORTINGLABEL = "User Field 2";
                        newfm2.HINT = "User definable field.";
                        commonFields.Fields.Add(newfm2);
                        // Saving happens only inside the found branch, so templates with no rating
                        // field are loaded but not written.
                        SaveCurrentTemplate();
                    }
                }
            }

        }

        /// <summary>
        /// Converts every data-access C3DOCTYPE record into the model type of the same name. The
        /// list is empty when the database is not ready.
        /// </summary>
        public List<C3DOCTYPE> GetC3DocTypes()
        {
            List<C3DOCTYPE> docTypes = new List<C3DOCTYPE>();
            if (FenvalixDBReady())
            {
                List<Fenvalix.DataAccess.C3DOCTYPE>  daDocTypes = _SQLiteDataAccess.GetAllRecords<Fenvalix.DataAccess.C3DOCTYPE>().ToList();
                foreach (DataAccess.C3DOCTYPE daDt in daDocTypes)
                {
                    // Null IDs become 0, and the integer ISDOCFIELD column becomes true only when
                    // it is exactly 1; any other value, including null, gives false.
                    C3DOCTYPE mDt = new C3DOCTYPE()
                    {
                        DOCTYPENAME = daDt.DOCTYPENAME,
                        DOCTYPEC3ID = daDt.DOCTYPEC3ID ?? 0,
                        DOCLINKBUSINESS = daDt.DOCLINKBUSINESS,
                        DOCLINKTABLENAME = daDt.DOCLINKTABLENAME,
                        ID = daDt.ID ?? 0,
                        ISDOCFIELD = daDt.ISDOCFIELD == 1
                    };
                    docTypes.Add(mDt);
                }
            }
            return docTypes;
        }

        /// <summary>
        /// The data-access call is wrapped so that a failure does not reach the caller. Whether the
        /// database is unavailable or the query throws, the method returns a new empty collection.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> InfoTypeList(EInfoTypeFlag itFlag = EInfoTypeFlag.itNone)
        {
            if (FenvalixDBReady())
            {
                try
                {
                    return _SQLiteDataAccess.GetIndexedInfoTypes(itFlag);
                }
                catch (Exception ex)
                {
                    // On an exception, the error is logged first and then shown through the dialog
                    // service; the code then falls through to the empty result.
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("Error while generating the list of Info Types.", "Contact Fenvalix support.", ex.Message, true);
                }
            }
            return new ObservableCollection<IndexedNameListItem>(); 
         }

        /// <summary>
        /// Same guard, logging and empty fallback as InfoTypeList, applied to the field list from
        /// GetC3DataFields.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> C3FieldList()
        {
            if (FenvalixDBReady())
            {
                try
                {
                    return _SQLiteDataAccess.GetC3DataFields();
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("Error while generating the list of Fenvalix version 3 fields.", "Contact Fenvalix support.", ex.Message, true);
                }
            }
            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// Same pattern again, for the lookup-table names from GetC3TableNames.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> C3TablenameList()
        {
            if (FenvalixDBReady())
            {
                try
                {
                    return _SQLiteDataAccess.GetC3TableNames();
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("Error while generating the list of Fenvalix version 3 lookup tables.", "Contact Fenvalix support.", ex.Message, true);
                }
            }
            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// Unlike the three lists above, this has no try/catch, so a failing query throws to the
        /// caller. Only an unavailable database gives the empty list. Null IDs map to 0.
        /// </summary>
        public List<TABLENAMELOOKUP> GetTableNameList()
        {
            if (FenvalixDBReady())
            {
                return _SQLiteDataAccess.GetTableNames().Select(t => new TABLENAMELOOKUP()
                {
                    ID = t.ID ?? 0,
                    TABLENAME = t.TABLENAME
                }).ToList();
            }
            return new List<TABLENAMELOOKUP>();
        }

        #region Lookup Lists
        // Lookups
        //---------

        public List<EnumLabelBinder> LSubjectTypes { get; set; }
        /// <summary>
        /// Two separate caches are kept because one version of the list drops its first entry and
        /// the other keeps every enum value.
        /// </summary>
        public List<EnumLabelBinder> LSubjectTypes2 { get; set; }
        /// <summary>
        /// Each list is built on first request and then returned as the same instance on every
        /// call, so a change a caller makes to it is seen by later callers.
        /// </summary>
        public List<EnumLabelBinder> GetSubjectTypes(bool removeBlank = true)
        {
            if (removeBlank)
            {
                if (LSubjectTypes == null)
                {
                    LSubjectTypes = EnumBindingExt.GetEnumList<ESubjectType>();
                    // Removes the first enum entry only when the list is not empty, so an empty
                    // enum list does not throw.
                    if (LSubjectTypes.Count > 0) LSubjectTypes.RemoveAt(0);
                }
                return LSubjectTypes;
            }
            else
            {
                if (LSubjectTypes2 == null)
                {
                    LSubjectTypes2 = EnumBindingExt.GetEnumList<ESubjectType>();
                }
                return LSubjectTypes2;
            }
        }

        /// <summary>
        /// This and the lookups below follow one rule: build the list from the enum once when the
        /// property is null, then return the cached list. Setting a property back to null forces a
        /// rebuild on the next call.
        /// </summary>
        public List<EnumLabelBinder> LDocDetailFormats { get; set; }
        public List<EnumLabelBinder> GetDocDetailFormats()
        {
            if (LDocDetailFormats == null)
            {
                LDocDetailFormats = EnumBindingExt.GetEnumList<ETemplateFormatType>();
            }
            return LDocDetailFormats;
        }

        public List<EnumLabelBinder> LNavigationClasses { get; set; }
        public List<EnumLabelBinder> GetNavigationClasses()
        {
            if (LNavigationClasses == null)
            {
                LNavigationClasses = EnumBindingExt.GetEnumList<ENavigation_Class>();
            }
            return LNavigationClasses;
        }

        public List<EnumLabelBinder> LUserStartups { get; set; }
        public List<EnumLabelBinder> GetUserStartupsTypes()
        {
            if (LUserStartups == null)
            {
                LUserStartups = EnumBindingExt.GetEnumList<EUserStartup>();
            }
            return LUserStartups;
        }

        public List<EnumLabelBinder> LInfoValueTypes { get; set; }
        public List<EnumLabelBinder> GetInfoValueTypes()
        {
            if (LInfoValueTypes == null)
            {
                LInfoValueTypes = EnumBindingExt.GetEnumListByDesc<EInfoValueType>();
            }
            return LInfoValueTypes;
        }
        public List<EnumLabelBinder> LInfoControlTypes { get; set; }
        public List<EnumLabelBinder> GetInfoControlTypes()
        {
            if (LInfoControlTypes == null)
            {
                LInfoControlTypes = EnumBindingExt.GetEnumListByDesc<EInfoControlType>();
            }
            return LInfoControlTypes;
        }

        public List<EnumLabelBinder> LFlagImages { get; set; }
        public List<EnumLabelBinder> GetFlagImages()
        {
            if (LFlagImages == null)
            {
                LFlagImages = EnumBindingExt.GetEnumListByDesc<EFlagImages>();
                // Each entry's image is filled once, when the cache is built; entries added to the
                // list later are not filled by this method.
                foreach (var flagImage in LFlagImages)
                {
                    flagImage.FillFlagImage();
                }
            }
            return LFlagImages;
        }

        public List<EnumLabelBinder> LLanguageTypes { get; set; }
        public List<EnumLabelBinder> GetLanguageTypes()
        {
            if (LLanguageTypes == null)
            {
                LLanguageTypes = EnumBindingExt.GetEnumListByDesc<ELangType>();
            }
            return LLanguageTypes;
        }

        public List<EnumLabelBinder> LBulkRecordTypes { get; set; }
        public List<EnumLabelBinder> GetBulkRecordTypes()
        {
            if (LBulkRecordTypes == null)
            {
                LBulkRecordTypes = EnumBindingExt.GetEnumList<EBulkRecordType>();
            }
            return LBulkRecordTypes;
        }

        public List<EnumLabelBinder> LContentTypes { get; set; }
        public List<EnumLabelBinder> GetContentTypes()
        {
            if (LContentTypes == null)
            {
                LContentTypes = EnumBindingExt.GetEnumListByDesc<EContentType>();
            }
            return LContentTypes;
        }

        public List<EnumLabelBinder> LUsageCategories { get; set; }
        public List<EnumLabelBinder> GetUsageCategories()
        {
            if (LUsageCategories == null)
            {
                LUsageCategories = EnumBindingExt.GetEnumListByDesc<EUsageCategory>();
            }
            return LUsageCategories;
        }

        public List<EnumLabelBinder> LTextAlignmentTypes { get; set; }
        public List<EnumLabelBinder> GetTextAlignmentTypes()
        {
            if (LTextAlignmentTypes == null)
            {
                LTextAlignmentTypes = EnumBindingExt.GetEnumListByDesc<ETextAlignment>();
            }
            return LTextAlignmentTypes;
        }

        public List<EnumLabelBinder> LReportPriorityTypes { get; set; }
        public List<EnumLabelBinder> GetReportPriorityTypes()
        {
            if (LReportPriorityTypes == null)
            {
                LReportPriorityTypes = EnumBindingExt.GetEnumListByDesc<EReportPriority>();
            }
            return LReportPriorityTypes;
        }

        public List<EnumLabelBinder> LSortTypes { get; set; }
        public List<EnumLabelBinder> GetSortTypes()
        {
            if (LSortTypes == null)
            {
                LSortTypes = EnumBindingExt.GetEnumListByDesc<ESortType>();
            }
            return LSortTypes;
        }

        public List<EnumLabelBinder> LSyncIDTypes { get; set; }
        public List<EnumLabelBinder> GetSyncIDTypes()
        {
            if (LSyncIDTypes == null)
            {
                LSyncIDTypes = EnumBindingExt.GetEnumList<ESyncIDType>();
            }
            return LSyncIDTypes;
        }

        public List<EnumLabelBinder> LGroupClasses { get; set; }
        public List<EnumLabelBinder> GetGroupClasses()
        {
            if (LGroupClasses == null)
            {
                LGroupClasses = EnumBindingExt.GetEnumListByDesc<ETemplateGroupClass>();
            }
            return LGroupClasses;
        }

        public List<EnumLabelBinder> LGedcomTargets { get; set; }
        public List<EnumLabelBinder> GetGedcomTargets()
        {
            if (LGedcomTargets == null)
            {
                LGedcomTargets = EnumBindingExt.GetEnumList<EGEDCOMTarget>();
            }
            return LGedcomTargets;
        }

        public List<EnumLabelBinder> LAltIDImports { get; set; }
        public List<EnumLabelBinder> LAltIDExports { get; set; }
        /// <summary>
        /// Shared by the import and export lookups; it records the file type of the latest call to
        /// either one.
        /// </summary>
        public EFileInterfaceType LastAltIDActionFileType { get; set; }
        /// <summary>
        /// The import list is rebuilt when it is missing or when the file type differs from the one
        /// recorded by the last import or export call. It is then relabelled for the given file
        /// type.
        /// </summary>
        public List<EnumLabelBinder> GetAltIDImports(EFileInterfaceType fileType)
        {
            if (LAltIDImports == null || LastAltIDActionFileType != fileType)
            {
                LAltIDImports = EnumBindingExt.GetEnumList<EAltIDHandling>();
            }
            LastAltIDActionFileType = fileType;
            // Only the entry at index 1 is relabelled, and only when the list has more than 3
            // entries. For example, Excel2010_RefNo changes that entry's Desc to "Reference No".
            // Other file types keep the labels of the list as built or cached.
            switch (fileType) {
                case EFileInterfaceType.Excel2010_Custom: if (LAltIDImports.Count > 3) LAltIDImports[1].Desc = "Custom ID";
                    break;
                case EFileInterfaceType.Excel2010_RefNo: if (LAltIDImports.Count > 3) LAltIDImports[1].Desc = "Reference No";
                    break;
            }
            return LAltIDImports;
        }

        /// <summary>
        /// Works like GetAltIDImports, but only Excel2010_Custom relabels index 1. Because both
        /// methods update LastAltIDActionFileType, an import call can decide whether the next
        /// export call rebuilds its list.
        /// </summary>
        public List<EnumLabelBinder> GetAltIDExports(EFileInterfaceType fileType)
        {
            if (LAltIDExports == null || LastAltIDActionFileType != fileType)
            {
                LAltIDExports = EnumBindingExt.GetEnumList<EAltIDHandling>();
            }
            LastAltIDActionFileType = fileType;
            switch (fileType)
            {
                case EFileInterfaceType.Excel2010_Custom: if (LAltIDExports.Count > 3) LAltIDExports[1].Desc = "Custom ID";
                    break;
            }
            return LAltIDExports;
        }

        #endregion

        /// <summary>
        /// Loads two records of the same navigation class side by side, each in its own
        /// DataContentLib. Both libs share TemplateLib1. idset must hold at least two IDs; index 0
        /// goes to lib 1 and index 1 to lib 2.
        /// </summary>
        public bool SetupMergeLibs(List<long> idset, ENavigation_Class navClass)
        {
            // Shuts down the previous merge or clone libs before any new ones are created.
            ShutDownMergeLibs();

            // Each lib is constructed only when its field is null after the shutdown, so an
            // instance still in place keeps the TemplateLib it was built with.
            if (TemplateLib1 == null) TemplateLib1 = new TemplateLib(this);

            if (DataContentLib1 == null) DataContentLib1 = new DataContentLib(this, TemplateLib1);
            if (DataContentLib2 == null) DataContentLib2 = new DataContentLib(this, TemplateLib1);

            // Clears TemplateLib1 before loading, so neither record is read against a template
            // left over from an earlier session.
            TemplateLib1.ClearTemplate();

            // There is no default case, so any other navigation class sets up the libs but loads
            // no record into either of them.
            switch (navClass)
            {
                case ENavigation_Class.ncDocument: DataContentLib1.LoadCurrentDocument(idset[0]); DataContentLib2.LoadCurrentDocument(idset[1]); break;
                case ENavigation_Class.ncSubject: DataContentLib1.LoadCurrentSubject(idset[0], ESubjectType.ALL); DataContentLib2.LoadCurrentSubject(idset[1], ESubjectType.ALL); break;
                case ENavigation_Class.Source: DataContentLib1.LoadCurrentSource(idset[0]); DataContentLib2.LoadCurrentSource(idset[1]); break;
                case ENavigation_Class.ncRepository: DataContentLib1.LoadCurrentRepository(idset[0]); DataContentLib2.LoadCurrentRepository(idset[1]); break;
            }

            // Every lib field was either already set or just assigned a new instance, so this
            // check returns true whenever the method completes without an exception.
            if (DataContentLib1 != null && DataContentLib2 != null && TemplateLib1 != null)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Prepares a clone: only the source record, idsrc, is loaded, into DataContentLib1. For
        /// documents, a second TemplateLib is created and DataContentLib2 is bound to it; for the
        /// other classes, DataContentLib2 shares TemplateLib1.
        /// </summary>
        public bool SetupCloneLibs(long idsrc, ENavigation_Class navClass)
        {
            ShutDownMergeLibs();

            if (TemplateLib1 == null) TemplateLib1 = new TemplateLib(this);
            // TemplateLib2 is created only for documents, so the libNum 2 field accessors below
            // need a document clone set up first.
            if (TemplateLib2 == null && navClass == ENavigation_Class.ncDocument) TemplateLib2 = new TemplateLib(this);

            if (DataContentLib1 == null) DataContentLib1 = new DataContentLib(this, TemplateLib1);
            if (DataContentLib2 == null) DataContentLib2 = new DataContentLib(this, navClass == ENavigation_Class.ncDocument ? TemplateLib2 : TemplateLib1);

            TemplateLib1.ClearTemplate();

            switch (navClass)
            {
                // Only DataContentLib1 is loaded; DataContentLib2 is left without a current
                // record.
                case ENavigation_Class.ncDocument: { DataContentLib1.LoadCurrentDocument(idsrc); };  break;
                case ENavigation_Class.ncSubject: DataContentLib1.LoadCurrentSubject(idsrc, ESubjectType.ALL); break;
                case ENavigation_Class.Source: DataContentLib1.LoadCurrentSource(idsrc); break;
                case ENavigation_Class.ncRepository: DataContentLib1.LoadCurrentRepository(idsrc); break;
            }

            if (DataContentLib1 != null && DataContentLib2 != null && TemplateLib1 != null)
                return true;
            else
                return false;
        }

        /// <summary>
        /// libNum picks the content lib: 1 or 2. Any other number returns null. The chosen lib must
        /// already exist through SetupMergeLibs or SetupCloneLibs, or the call throws.
        /// </summary>
        public DocumentDataModelVM CreateNewDocument(long TemplateCode, int libNum)
        {
            if (libNum == 1) return DataContentLib1.CreateNewDocument(TemplateCode);
            if (libNum == 2) return DataContentLib2.CreateNewDocument(TemplateCode);
            return null;
        }

        /// <summary>
        /// Returns the subject currently loaded in the chosen lib, or null for a libNum other than
        /// 1 or 2.
        /// </summary>
        public SubjectDataModelVM GetMergeSubject(int libNum)
        {
            if (libNum == 1) return DataContentLib1.GetCurrentSubject();
            if (libNum == 2) return DataContentLib2.GetCurrentSubject();
            return null;
        }

        public SOURCEVM GetMergeSource(int libNum)
        {
            if (libNum == 1) return DataContentLib1.GetCurrentSource();
            if (libNum == 2) return DataContentLib2.GetCurrentSource();
            return null;
        }

        /// <summary>
        /// Returns the field list of the chosen template lib's source layout model itself, not a
        /// copy. libNum 2 uses TemplateLib2, which only a document clone creates.
        /// </summary>
        public List<FieldModel> GetMergeSourceFields(int libNum)
        {
            if (libNum == 1) return TemplateLib1.GetSourceLayout().Model.Fields;
            if (libNum == 2) return TemplateLib2.GetSourceLayout().Model.Fields;
            return null;
        }

        /// <summary>
        /// Same as GetMergeSourceFields, but reads the common (document) layout of the chosen
        /// template lib.
        /// </summary>
        public List<FieldModel> GetMergeDocumentFields(int libNum)
        {
            if (libNum == 1) return TemplateLib1.GetCommonLayout().Model.Fields;
            if (libNum == 2) return TemplateLib2.GetCommonLayout().Model.Fields;
            return null;
        }

    }
}
