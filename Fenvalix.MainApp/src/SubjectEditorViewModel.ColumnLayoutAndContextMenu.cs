/*
 * Saves the user's column layout for each child grid in the subject editor, builds default column
 * sets for some tabs, supplies two grid context menus and decides when the current tab's selection
 * may be edited. SaveColumnDetails walks SupportedViews in order. For each view it first calls
 * ExtractColumnDetails, then copies that view's CustomColumns onto the matching SubjectDataModel
 * property and saves them through _DataService under a key for that tab. The Tasks tab is handed
 * to its own planning panel view model instead. GetDefaultColumnSettings returns null for any tab
 * it has no defaults for, so callers must check. CanExecuteEditItem and FindSupportedView both key
 * off EChildListTabType.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;
using System.Windows;

namespace Fenvalix.MainApp
{

    public partial class SubjectEditorViewModel : FenvalixPanelViewModel, IInfoGridViewModel
    {
        #region Save Column Layout
        /// <summary>
        /// Saves every supported view's columns in one pass, both onto the in-memory
        /// SubjectDataModel and through _DataService. It returns nothing and reports failure only
        /// through the log and an error dialog, so a caller cannot tell a failed save from a
        /// successful one.
        /// </summary>
        public void SaveColumnDetails()
        {
            // One try covers the whole loop. If any view throws, the views before it have already
            // been saved and the views after it are not processed at all.
            try
            {
                // With no SubjectDataModel loaded, nothing is saved for any tab. This includes
                // Tasks, even though Tasks never touches the model.
                if (SubjectDataModel != null)
                {
                    // The flag is true only when the data service reports a non-null primary
                    // external ID. It is worked out once and passed unchanged to
                    // ExtractColumnDetails for every view.
                    bool extIdSupported = false;
                    if (_DataService.GetPrimaryExternalID() != null)
                    {
                        extIdSupported = true;
                    }

                    // Views are handled in SupportedViews order. A tab type that appears twice is
                    // extracted and saved twice, and the later one's columns overwrite the earlier
                    // one's on the model.
                    foreach (var view in SupportedViews)
                    {
                        // This must run before the switch, because the switch reads
                        // view.CustomColumns straight afterwards. Reversing the order would store
                        // and save whatever the view held before this extraction.
                        ExtractColumnDetails(view, extIdSupported);

                        // Every data tab follows the same two-step pattern: assign the columns to
                        // its SubjectDataModel property, then save them under that tab's Constants
                        // key. A tab type with no case here is extracted but neither stored nor
                        // saved.
                        switch (view.ViewTabType)
                        {
                            case EChildListTabType.Censuses:
                                // The model property and the saved settings both receive
                                // view.CustomColumns. The second argument decides which stored
                                // layout is replaced, so a wrong constant here would overwrite
                                // another tab's columns.
                                SubjectDataModel.CustomCensusColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_CENSUSES_LIST);
                                break;
                            case EChildListTabType.Directories:
                                SubjectDataModel.CustomDirColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_DIRECTORIES_LIST);
                                break;
                            // Civil records use their own model property and settings key,
                            // separate from Censuses and Directories above.
                            case EChildListTabType.Civil:
                                SubjectDataModel.CustomCivilColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_CIVIL_LIST);
                                break;
                            case EChildListTabType.Generic:
                                SubjectDataModel.CustomGenericColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_GENERIC_LIST);
                                break;
                            case EChildListTabType.Communications:
                                SubjectDataModel.CustomCommunicationColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_COMMUNICATIONS_LIST);
                                break;
                            case EChildListTabType.Religious:
                                SubjectDataModel.CustomReligiousColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_RELIGIOUS_LIST);
                                break;
                            case EChildListTabType.Land:
                                SubjectDataModel.CustomLandColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_LAND_LIST);
                                break;
                            // The News layout is kept apart from every other tab's by its own
                            // model property and key.
                            case EChildListTabType.News:
                                SubjectDataModel.CustomNewsColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_NEWS_LIST);
                                break;
                            case EChildListTabType.Business:
                                SubjectDataModel.CustomBusinessColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_BUSINESS_LIST);
                                break;
                            case EChildListTabType.Historical:
                                SubjectDataModel.CustomHistColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_HISTORICAL_LIST);
                                break;
                            // The Images tab is saved the same way as the text-record tabs,
                            // despite showing a different kind of item.
                            case EChildListTabType.Images:
                                SubjectDataModel.CustomImageColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_IMAGES_LIST);
                                break;
                            // Events, Family, Groups and Links also have defaults in
                            // GetDefaultColumnSettings. Here, though, they are saved exactly like
                            // the other tabs.
                            case EChildListTabType.Events:
                                SubjectDataModel.CustomEventColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_EVENTS_LIST);
                                break;
                            case EChildListTabType.Family:
                                SubjectDataModel.CustomFamilyColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_FAMILY_LIST);
                                break;
                            case EChildListTabType.Groups:
                                SubjectDataModel.CustomGroupColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_GROUPS_LIST);
                                break;
                            case EChildListTabType.Links:
                                SubjectDataModel.CustomLinkColumns = view.CustomColumns;
                                _DataService.SaveCustomColumnSettings(view.CustomColumns, Constants.SUBJECT_LINKS_LIST);
                                break;
                            // Tasks has no column property on SubjectDataModel. The tab's content
                            // DataContext is cast to PlanningPanelViewModel and does its own
                            // saving. If the DataContext is some other type, the cast throws
                            // InvalidCastException. If it is null, the call throws
                            // NullReferenceException. Either exception lands in the catch below
                            // and stops the remaining views from being saved.
                            case EChildListTabType.Tasks:
                                ((PlanningPanelViewModel)view.TabContentControl.DataContext).SaveColumnDetails();
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged twice: first a fixed message naming this method at Error
                // priority, then the exception itself with its details.
                LogUtil.Log($"Error in SubjEditor: SaveColumnDetails.", ELogPriority.Error);
                LogUtil.LogException(ex);

                // The exception is shown to the user and then swallowed rather than rethrown, so
                // the editor stays open after a failed save.
                _DialogService.ShowExceptionMessage($"An error occurred while saving column settings.", $"Notify support@vendor.example of this error.", ex);
            }
        }
        #endregion

        #region Context Menu
        /// <summary>
        /// Returns a fresh MainGridSettings holding factory columns for Events, Family, Groups or
        /// Links, and null for every other tab. The sort list is created but never filled, so the
        /// defaults carry no sort order. The order of the Add calls below sets the left-to-right
        /// column order.
        /// </summary>
        private MainGridSettings GetDefaultColumnSettings(SubjEditorViewVM view)
        {
            // Columns are added to this local list after it has been placed in defaultSettings.
            // The switch below fills it through the same reference.
            List<MainGridColumnSettings> columns = new List<MainGridColumnSettings>();
            List<GridSortSettings> sortSettings = new List<GridSortSettings>();

            // The object is created before the switch so that each case only has to add columns.
            // The default case returns null and never uses it.
            MainGridSettings defaultSettings = new MainGridSettings()
            {
                Columns = columns,
                SortDescriptions = sortSettings
            };

            // for each tab, add its default columns
            switch (view.ViewTabType)
            {
                // Events gets 20 columns, 12 shown and 8 hidden. The hidden ones, such as Place
                // Detail/Note, Remarks, Rationale, Informant, Evidence Assessment and the
                // created/updated-by columns, are created so the user can turn them on later
                // without them cluttering the default view.
                case EChildListTabType.Events:
                    // Where SortMode is Custom, the grid hands comparisons to custom sort logic,
                    // and SortComparerType records which comparer applies. Here that comparer is
                    // NumericTextID rather than Normal.
                    columns.Add(new MainGridColumnSettings { HeaderText = "Event Date", FieldName = "TargetDATE", Width = 150, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.NumericTextID, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Event Type", FieldName = "TargetTitle", Width = 115, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Location", FieldName = "PLACESUMMARY", Width = 240, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    // No TextTrimming is set here, unlike the first three columns. Long place
                    // details therefore keep whatever trimming the settings class defaults to, not
                    // an ellipsis.
                    columns.Add(new MainGridColumnSettings { HeaderText = "Place Detail/Note", FieldName = "PLACEDETAIL", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Description", FieldName = "DESCRIPTION", Width = 155, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    // Environment.NewLine inside HeaderText splits the header over two lines. This
                    // pattern is used for long captions throughout these defaults. The column uses
                    // Custom sort mode but the Normal comparer type.
                    columns.Add(new MainGridColumnSettings { HeaderText = "Name" + Environment.NewLine + "(as appeared)", FieldName = "ActualName", Width = 105, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Role", FieldName = "Role1", Width = 90, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Principal?", FieldName = "ISPRINCIPAL", Width = 75, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    // The visible header text includes the product name. DOCUMENTID is also the
                    // field that CanExecuteEditItem checks for Events.
                    columns.Add(new MainGridColumnSettings { HeaderText = "Fenvalix ID" + Environment.NewLine + "(Info. Record)", FieldName = "DOCUMENTID", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Info. Year", FieldName = "DocumentDate", Width = 65, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Information Type", FieldName = "DocumentType", Width = 125, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Remarks", FieldName = "REMARKS", Width = 200, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Rationale", FieldName = "RATIONALE", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Informant", FieldName = "INFORMANT", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Evidence Assessment", FieldName = "EVIDENCEASSESSMENT", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    // The rating is shown with a RatingStars control instead of text. AllowEditing
                    // is false, so the stars display the value but cannot change it.
                    // DxHorizontalAlignment centres the editor even though TextAlignment is Left.
                    columns.Add(new MainGridColumnSettings { HeaderText = "Confidence" + Environment.NewLine + "Rating", FieldName = "INFORATING", Width = 100, CtrlType = EInfoControlType.RatingStars, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, Visible = true, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center });
                    // Date columns pair Custom sort mode with the DateTime comparer. The same
                    // pairing is used for every Date Created and Date Updated column in every tab
                    // below.
                    columns.Add(new MainGridColumnSettings { HeaderText = "Date Created", FieldName = "CreatedDate", Width = 135, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.DateTime, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Created By", FieldName = "CreatedBy", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    // Of the four audit columns, only Date Updated is visible by default for
                    // Events. The Family and Links tabs do the same.
                    columns.Add(new MainGridColumnSettings { HeaderText = "Date Updated", FieldName = "UpdatedDate", Width = 135, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.DateTime, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Updated By", FieldName = "UpdatedBy", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    break;
                // Family gets 12 columns. The first column is the only one with
                // ToolPanelConditionType 2; all the others use 0. The two relationship columns
                // start hidden.
                case EChildListTabType.Family:
                    columns.Add(new MainGridColumnSettings { HeaderText = "Family Group", FieldName = "TargetTitle", Width = 150, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 2, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Name", FieldName = "SubjectName", Width = 105, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    // Parent/Child and the two relationship columns are centre-aligned, unlike the
                    // left-aligned text columns around them.
                    columns.Add(new MainGridColumnSettings { HeaderText = "Parent/Child", FieldName = "PARENTCHILD", Width = 100, TextAlignment = TextAlignment.Center, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    // The header says Father but the bound field is Role2. The next column binds
                    // Role1 under a Mother header. The headers, not the field names, are what the
                    // user sees.
                    columns.Add(new MainGridColumnSettings { HeaderText = "Relationship" + Environment.NewLine + "to Father", FieldName = "Role2", Width = 100, TextAlignment = TextAlignment.Center, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Relationship" + Environment.NewLine + "to Mother", FieldName = "Role1", Width = 100, TextAlignment = TextAlignment.Center, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Info. Year", FieldName = "DocumentDate", Width = 65, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Information Type", FieldName = "DocumentType", Width = 125, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    // This is the same read-only star-rating column as in Events, with the same
                    // settings.
                    columns.Add(new MainGridColumnSettings { HeaderText = "Confidence" + Environment.NewLine + "Rating", FieldName = "INFORATING", Width = 100, CtrlType = EInfoControlType.RatingStars, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, Visible = true, AllowEditing = false, AllowSorting = true, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, DxHorizontalAlignment = DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Date Created", FieldName = "CreatedDate", Width = 135, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.DateTime, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Created By", FieldName = "CreatedBy", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Date Updated", FieldName = "UpdatedDate", Width = 135, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.DateTime, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Updated By", FieldName = "UpdatedBy", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    break;
                // Groups gets 7 columns, and only Group Title, Name and Role are visible. Unlike
                // Events, Family and Links, all four audit columns here start hidden, including
                // Date Updated.
                case EChildListTabType.Groups:
                    columns.Add(new MainGridColumnSettings { HeaderText = "Group Title", FieldName = "TargetTitle", Width = 100, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 2, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Name", FieldName = "SubjectName", Width = 105, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Role", FieldName = "Role1", Width = 100, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Date Created", FieldName = "CreatedDate", Width = 135, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.DateTime, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Created By", FieldName = "CreatedBy", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Date Updated", FieldName = "UpdatedDate", Width = 135, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.DateTime, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Updated By", FieldName = "UpdatedBy", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    break;
                // Links gets 10 columns describing an external file and its IDs. Only External
                // File, File Type, External ID and Date Updated are visible by default.
                case EChildListTabType.Links:
                    // At 350, External File is the widest default column, so long file paths can
                    // be read before the ellipsis trimming cuts in.
                    columns.Add(new MainGridColumnSettings() { HeaderText = "External File", FieldName = "SYNCFILEPATH", Width = 350, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings() { HeaderText = "File Type", FieldName = "ExternalFileType", Width = 100, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = true });
                    // External ID uses Custom sort mode with the Normal comparer. The next column,
                    // User ID/Reference, uses the NumericTextID comparer.
                    columns.Add(new MainGridColumnSettings() { HeaderText = "External ID (RIN)", FieldName = "SYNCID1", Width = 120, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings() { HeaderText = "User ID/ Reference", FieldName = "SYNCID2", Width = 120, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.NumericTextID, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings() { HeaderText = "Ancestral File No.", FieldName = "SYNCID3", Width = 120, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings() { HeaderText = "FamilySearch ID", FieldName = "SYNCID4", Width = 120, TextAlignment = TextAlignment.Left, TextTrimming = TextTrimming.CharacterEllipsis, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Date Created", FieldName = "CreatedDate", Width = 135, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.DateTime, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Created By", FieldName = "CreatedBy", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, AllowSorting = true, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, Visible = false });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Date Updated", FieldName = "UpdatedDate", Width = 135, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.DateTime, SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom, AllowSorting = true, Visible = true });
                    columns.Add(new MainGridColumnSettings { HeaderText = "Updated By", FieldName = "UpdatedBy", Width = 100, TextAlignment = TextAlignment.Left, ToolPanelConditionType = 0, SortComparerType = (int)ESortComparerType.Normal, SortMode = DevExpress.XtraGrid.ColumnSortMode.Default, AllowSorting = true, Visible = false });
                    break;
                // Tabs without a case here, including Censuses, Civil, Images and Tasks, have no
                // built-in defaults. Returning null tells the caller there is nothing to reset to.
                default:
                    return null;
            }

            return defaultSettings;
        }

        /// <summary>
        /// Context menu for grid rows. Edit Item and a separator come first, followed by the two
        /// column-layout commands. Whether each entry is enabled depends on its command, not on
        /// this list.
        /// </summary>
        public List<ContextMenuItem> GetContextMenuItems()
        {
            // menu for nav items
            return new List<ContextMenuItem>()
            {
                new ContextMenuItem() { Caption = "Edit Item", Command = EditItemCommand },
                new ContextMenuItem() { IsSeparator = true},
                new ContextMenuItem() { Caption = "Choose columns to display", Command = ChooseColumnsCommand },
                new ContextMenuItem() { Caption = "Apply Best Fit - All Columns", Command = BestFitColumnsCommand },
            };
        }

        /// <summary>
        /// Context menu for a grid that has no data. It drops Edit Item and the separator and keeps
        /// only the two column-layout commands. Those commands are shared with the row menu above.
        /// </summary>
        public List<ContextMenuItem> GetCtrlContextMenuItems()
        {
            // menu for controls lacking data
            return new List<ContextMenuItem>()
            {
                new ContextMenuItem() { Caption = "Choose columns to display", Command = ChooseColumnsCommand },
                new ContextMenuItem() { Caption = "Apply Best Fit - All Columns", Command = BestFitColumnsCommand },
            };
        }

        /// <summary>
        /// Reports whether the current tab's selection can be edited. Nothing is editable while
        /// another command is running. For most tabs a non-null selected item is enough.
        /// </summary>
        private bool CanExecuteEditItem()
        {
            if (_CommandInProgress)
                return false;
            // The selected-item property checked depends on CurrentTabType. Each tab keeps its own
            // selection, so switching tabs changes the answer without any selection changing.
            switch (CurrentTabType)
            {
                case EChildListTabType.Censuses:
                    return SelectedCensusItem != null;

                case EChildListTabType.Directories:
                    return SelectedDirRegItem != null;

                case EChildListTabType.Civil:
                    return SelectedCivilItem != null;

                case EChildListTabType.Generic:
                    return SelectedGenericItem != null;

                case EChildListTabType.Communications:
                    return SelectedCommsItem != null;

                case EChildListTabType.Religious:
                    return SelectedReligiousItem != null;

                case EChildListTabType.Land:
                    return SelectedLandItem != null;

                case EChildListTabType.News:
                    return SelectedNewsItem != null;

                case EChildListTabType.Business:
                    return SelectedBusinessItem != null;

                case EChildListTabType.Historical:
                    return SelectedHistItem != null;

                case EChildListTabType.Images:
                    return SelectedImageItem != null;

                // Events, Family and Groups also need a positive DOCUMENTID. For example, an event
                // row with DOCUMENTID 17 is editable, while one with 0 or no value is not, even
                // when it is selected.
                case EChildListTabType.Events:
                    return SelectedEventItem != null && SelectedEventItem.DOCUMENTID != null && SelectedEventItem.DOCUMENTID > 0;

                case EChildListTabType.Family:
                    return SelectedFamilyItem != null && SelectedFamilyItem.DOCUMENTID != null && SelectedFamilyItem.DOCUMENTID > 0;

                case EChildListTabType.Groups:
                    return SelectedGroupItem != null && SelectedGroupItem.DOCUMENTID != null && SelectedGroupItem.DOCUMENTID > 0;

                // Link rows are never editable through this check, whatever is selected.
                case EChildListTabType.Links:
                    return false;
            }
            // Tab types without a case, such as Tasks, also return false.
            return false;
        }

        /// <summary>
        /// Returns the first view in SupportedViews whose ViewTabType matches, searching in list
        /// order. It returns null when SupportedViews is null or no view matches, so callers must
        /// handle a missing view. If two views share a tab type, only the first can be found.
        /// </summary>
        SubjEditorViewVM FindSupportedView(EChildListTabType tabType)
        {
            if (SupportedViews != null)
            {
                foreach (SubjEditorViewVM view in SupportedViews)
                {
                    if (view.ViewTabType == tabType)
                    {
                        return view;
                    }
                }
            }
            return null;
        }
        #endregion
    }
}
