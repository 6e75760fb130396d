/*
 * Code-behind for a subject editor. It builds the bottom tabs of child-record grids from the view
 * model's SupportedViews and hosts one MediaViewerView that moves between an inner grid row and a
 * floating ViewerPopupWindow. The constructor wires up messenger handlers and defaults. Initialize
 * then opens the subject and, only if it succeeds, builds the tabs and sets isInitialized so
 * tab-selection changes reach the view model. Viewer actions arrive as ViewerActionMessage and
 * resize rows through InflateInternalViewer and DeflateInternalViewer, which save heights through
 * the view model. Close and shutdown messages clear bindings, tab items and registrations in a
 * fixed order.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using DevExpress.Mvvm;
using DevExpress.Xpf.Editors;
using System;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    public partial class SubjectEditorView : UserControl
    {
        /// <summary>
        /// Media panel placed in the side media tab; it is created in the constructor with the
        /// SUBJECT owner type.
        /// </summary>
        private MediaPanel _MediaPanel = null;
        /// <summary>
        /// Set only after Initialize opens a subject that has an id. Until then
        /// bottomTabControl_SelectionChanged ignores selection changes, including those raised
        /// while tabs are being added.
        /// </summary>
        private bool isInitialized = false;
        /// <summary>
        /// Per-instance id written into the construction log line, so log entries from separate
        /// editor instances can be told apart.
        /// </summary>
        private Guid SubjEditViewGUID;
        /// <summary>
        /// Floating window that holds the viewer in external mode. It is null while the viewer is
        /// docked, and the hide and dock paths set it back to null after closing it.
        /// </summary>
        public ViewerPopupWindow _MediaViewerPopupWindow = null;
        /// <summary>
        /// The single viewer for this editor. It is moved between ViewerHostGrid and the popup
        /// window rather than recreated, so it must be released from one parent before being added
        /// to the other.
        /// </summary>
        public MediaViewerView _FenvalixMediaViewer = null;

        public SubjectEditorView()
        {
            SubjEditViewGUID = Guid.NewGuid();
            LogUtil.Log($"SubjEditView {SubjEditViewGUID.ToString()} constructed.", ELogPriority.Information);
            InitializeComponent();

            // The cast assumes InitializeComponent assigns a SubjectEditorViewModel as DataContext
            // from the XAML. Without one, vm is null and the Initialize call fails here.
            SubjectEditorViewModel vm = (SubjectEditorViewModel)this.DataContext;
            vm.Initialize();

            // Placed in the docked host grid first, so the viewer starts out internal until a
            // FloatViewer action moves it.
            _FenvalixMediaViewer = new MediaViewerView(EMediaOwnerType.SUBJECT);
            ViewerHostGrid.Children.Add(_FenvalixMediaViewer);

            // Before the first layout pass ActualHeight is 0, so this value is provisional.
            // WindowFullyLoaded and UserControl_SizeChanged overwrite it with the measured height.
            vm.FullContentHgt = fullContentRow.ActualHeight;

            Messenger.Default.Register<string>(this, MsgMonitor);
            // Shutdown requests carry a callback and are registered under the "CONFIRMING
            // SHUTDOWN" token, so only messages sent with that token reach
            // ShutdownActionMessageMonitor. The false argument keeps messages of derived types
            // out.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);
            Messenger.Default.Register<NavigateMessage>(this, action => ShowUserControl(action));
            Messenger.Default.Register<ViewerActionMessage>(this, ViewerActionMonitor);

            _MediaPanel = new MediaPanel(EMediaOwnerType.SUBJECT, true);
            mediaTabItem.Content = _MediaPanel;

            // Copies the control's font settings and the DPI scale of its visual into the view
            // model, which has no visual of its own to read them from.
            Typeface typeface = new Typeface(FontFamily, FontStyle, FontWeight, FontStretch);      // Default Typeface...
            vm.Typeface = typeface;
            vm.TypeFontSize = this.FontSize;
            vm.DpiScale = VisualTreeHelper.GetDpi(this).PixelsPerDip;
        }

        /// <summary>
        /// Opens the subject and builds its tabs. A SubjectID of 0 or less is passed to OpenSubject
        /// as null; for example, Initialize(type) opens with no id. If the view model still has no
        /// CurrentSubjectId afterwards, the method logs a warning and returns with isInitialized
        /// left false and no tabs built.
        /// </summary>
        public void Initialize(long SubjectType, long SubjectID = 0)
        {
            if (SubjectID > 0)
                ((SubjectEditorViewModel)this.DataContext).OpenSubject(SubjectType, SubjectID);
            else
                ((SubjectEditorViewModel)this.DataContext).OpenSubject(SubjectType, null);

            if (((SubjectEditorViewModel)this.DataContext).CurrentSubjectId == null)         // No id is a failure to open, apparently...
            {
                LogUtil.Log("Subject edit requested, but no identification provided.", ELogPriority.Warning);
                return;
            }
            else
                SetupInfoLists();

            isInitialized = true;
            // Selecting the first tab after isInitialized is set lets
            // bottomTabControl_SelectionChanged pass the choice on to ChangeActiveView.
            bottomTabControl.SelectedIndex = 0;                                                   // This should trigger view load...
        }

        /// <summary>
        /// Creates an InfoGridView for SupportedViews[viewIdx], binds its grid's items, selection
        /// and columns to that entry's bindings, and appends a tab for it. Tabs are ordered by call
        /// order, not by viewIdx: for a Business subject the second tab added is Generic Records,
        /// with viewIdx 2. The view is returned so the caller can adjust its sorting.
        /// </summary>
        private InfoGridView SetupInfoGridView(string headerStr, EChildListTabType childListType, int viewIdx)
        {
            ((SubjectEditorViewModel)this.DataContext).SupportedViews[viewIdx].TabContentControl = new InfoGridView(EEditorContext.Subject);
            InfoGridView view = (InfoGridView)((SubjectEditorViewModel)this.DataContext).SupportedViews[viewIdx].TabContentControl;
            // The grid view shares the editor's view model instead of getting its own.
            view.DataContext = (SubjectEditorViewModel)this.DataContext;
            view.childInfoGrid.SetBinding(DevExpress.Xpf.Grid.DataControlBase.ItemsSourceProperty, ((SubjectEditorViewModel)this.DataContext).SupportedViews[viewIdx].ItemsBinding);
            view.childInfoGrid.SetBinding(DevExpress.Xpf.Grid.DataControlBase.SelectedItemProperty, ((SubjectEditorViewModel)this.DataContext).SupportedViews[viewIdx].SelectionsBinding);
            view.childInfoGrid.SetBinding(DevExpress.Xpf.Grid.DataControlBase.ColumnsSourceProperty, ((SubjectEditorViewModel)this.DataContext).SupportedViews[viewIdx].ColumnsBinding);
            // MyScreenType takes the caller's tab type, while the tab model below takes
            // ViewTabType from the SupportedViews entry.
            view.MyScreenType = childListType;
            ((SubjectEditorViewModel)this.DataContext).SupportedViews[0].TabContentType = view.GetType();
            ((SubjectEditorViewModel)this.DataContext).SubjTabItems.Add(new SubjTabModel
            {
                Header = headerStr,
                HdrFontWeight = FontWeights.Normal,
                Content = view,
                ChildListType = ((SubjectEditorViewModel)this.DataContext).SupportedViews[viewIdx].ViewTabType
            });
            return view;
        }
        /// <summary>
        /// Works like SetupInfoGridView, but here the PlanningPanelView gets no grid bindings and
        /// no DataContext. Its tab's ChildListType comes from the childListType argument instead of
        /// the SupportedViews entry.
        /// </summary>
        private void SetupPlanningView(string headerStr, EChildListTabType childListType, int viewIdx)
        {
            ((SubjectEditorViewModel)this.DataContext).SupportedViews[viewIdx].TabContentControl = new PlanningPanelView(EEditorContext.Subject);
            PlanningPanelView view = (PlanningPanelView)((SubjectEditorViewModel)this.DataContext).SupportedViews[viewIdx].TabContentControl;
            view.MyScreenType = childListType;
            ((SubjectEditorViewModel)this.DataContext).SupportedViews[0].TabContentType = view.GetType();
            ((SubjectEditorViewModel)this.DataContext).SubjTabItems.Add(new SubjTabModel
            {
                Header = headerStr,
                HdrFontWeight = FontWeights.Normal,
                Content = view,
                ChildListType = childListType
            });
        }
        /// <summary>
        /// Builds the bottom tabs for the current subject type and then calls FinishEditorSetup
        /// after whichever branch ran. Person and Ship also get Family and External Links tabs on
        /// top of the list the other types share. A subject type not listed in the switch gets no
        /// tabs, but FinishEditorSetup still runs.
        /// </summary>
        private void SetupInfoLists()
        {
            switch (((SubjectEditorViewModel)this.DataContext).CurrentSubjectType)
            {
                case ESubjectType.Person:
                case ESubjectType.Ship:
                    // Each branch clears any existing sort on its Events grid and then sorts it
                    // ascending by the TargetDATE column. If that column is absent, the grid is
                    // left unsorted.
                    InfoGridView eventsView = SetupInfoGridView("Events", EChildListTabType.Events, 0);
                    eventsView.childInfoGrid.SortInfo.Clear();
                    var eDateCol = eventsView.childInfoGrid.Columns["RowData.Row.TargetDATE"];
                    if (eDateCol != null)
                        eDateCol.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending;
                    SetupInfoGridView("Family", EChildListTabType.Family, 1);
                    SetupInfoGridView("Generic Records", EChildListTabType.Generic, 3);
                    SetupInfoGridView("Censuses", EChildListTabType.Censuses, 4);
                    SetupInfoGridView("Civil Records", EChildListTabType.Civil, 5);
                    SetupInfoGridView("Cultural/Religious", EChildListTabType.CulturalList, 6);
                    SetupInfoGridView("Directories/Registers", EChildListTabType.Directories, 7);
                    SetupInfoGridView("Images/Recordings", EChildListTabType.Images, 8);
                    SetupInfoGridView("Land/Property", EChildListTabType.Land, 9);
                    SetupInfoGridView("News/Articles", EChildListTabType.LegalList, 10);
                    SetupInfoGridView("Personal Comms.", EChildListTabType.PersonalList, 11);
                    SetupInfoGridView("External Links", EChildListTabType.Links, 12);
                    SetupPlanningView("Research Objectives", EChildListTabType.Planning, 13);
                    break;
                // Business, Building, Artifact and Thing build the same tabs with the same
                // indices; only the local variable names differ.
                case ESubjectType.Business:
                    InfoGridView placeEventsView = SetupInfoGridView("Events", EChildListTabType.Events, 0);
                    placeEventsView.childInfoGrid.SortInfo.Clear();
                    var placeEDateCol = placeEventsView.childInfoGrid.Columns["RowData.Row.TargetDATE"];
                    if (placeEDateCol != null)
                        placeEDateCol.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending;
                    SetupInfoGridView("Generic Records", EChildListTabType.Generic, 2);
                    SetupInfoGridView("Censuses", EChildListTabType.Censuses, 3);
                    SetupInfoGridView("Civil Records", EChildListTabType.Civil, 4);
                    SetupInfoGridView("Cultural/Religious", EChildListTabType.CulturalList, 5);
                    SetupInfoGridView("Directories/Registers", EChildListTabType.Directories, 6);
                    SetupInfoGridView("Images/Recordings", EChildListTabType.Images, 7);
                    SetupInfoGridView("Land/Property", EChildListTabType.Land, 8);
                    SetupInfoGridView("News/Articles", EChildListTabType.LegalList, 9);
                    SetupInfoGridView("Personal Comms.", EChildListTabType.PersonalList, 11);
                    SetupPlanningView("Research Objectives", EChildListTabType.Planning, 12);
                    break;
                case ESubjectType.Building:
                    InfoGridView tEventsView = SetupInfoGridView("Events", EChildListTabType.Events, 0);
                    tEventsView.childInfoGrid.SortInfo.Clear();
                    var tEDateCol = tEventsView.childInfoGrid.Columns["RowData.Row.TargetDATE"];
                    if (tEDateCol != null)
                        tEDateCol.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending;
                    SetupInfoGridView("Generic Records", EChildListTabType.Generic, 2);
                    SetupInfoGridView("Censuses", EChildListTabType.Censuses, 3);
                    SetupInfoGridView("Civil Records", EChildListTabType.Civil, 4);
                    SetupInfoGridView("Cultural/Religious", EChildListTabType.CulturalList, 5);
                    SetupInfoGridView("Directories/Registers", EChildListTabType.Directories, 6);
                    SetupInfoGridView("Images/Recordings", EChildListTabType.Images, 7);
                    SetupInfoGridView("Land/Property", EChildListTabType.Land, 8);
                    SetupInfoGridView("News/Articles", EChildListTabType.LegalList, 9);
                    SetupInfoGridView("Personal Comms.", EChildListTabType.PersonalList, 11);
                    SetupPlanningView("Research Objectives", EChildListTabType.Planning, 12);
                    break;
                case ESubjectType.Artifact:
                    InfoGridView tTopicsView = SetupInfoGridView("Events", EChildListTabType.Events, 0);
                    tTopicsView.childInfoGrid.SortInfo.Clear();
                    var tTDateCol = tTopicsView.childInfoGrid.Columns["RowData.Row.TargetDATE"];
                    if (tTDateCol != null)
                        tTDateCol.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending;
                    SetupInfoGridView("Generic Records", EChildListTabType.Generic, 2);
                    SetupInfoGridView("Censuses", EChildListTabType.Censuses, 3);
                    SetupInfoGridView("Civil Records", EChildListTabType.Civil, 4);
                    SetupInfoGridView("Cultural/Religious", EChildListTabType.CulturalList, 5);
                    SetupInfoGridView("Directories/Registers", EChildListTabType.Directories, 6);
                    SetupInfoGridView("Images/Recordings", EChildListTabType.Images, 7);
                    SetupInfoGridView("Land/Property", EChildListTabType.Land, 8);
                    SetupInfoGridView("News/Articles", EChildListTabType.LegalList, 9);
                    SetupInfoGridView("Personal Comms.", EChildListTabType.PersonalList, 11);
                    SetupPlanningView("Research Objectives", EChildListTabType.Planning, 12);
                    break;
                case ESubjectType.Thing:
                    InfoGridView tThingsView = SetupInfoGridView("Events", EChildListTabType.Events, 0);
                    tThingsView.childInfoGrid.SortInfo.Clear();
                    var tThDateCol = tThingsView.childInfoGrid.Columns["RowData.Row.TargetDATE"];
                    if (tThDateCol != null)
                        tThDateCol.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending;
                    SetupInfoGridView("Generic Records", EChildListTabType.Generic, 2);
                    SetupInfoGridView("Censuses", EChildListTabType.Censuses, 3);
                    SetupInfoGridView("Civil Records", EChildListTabType.Civil, 4);
                    SetupInfoGridView("Cultural/Religious", EChildListTabType.CulturalList, 5);
                    SetupInfoGridView("Directories/Registers", EChildListTabType.Directories, 6);
                    SetupInfoGridView("Images/Recordings", EChildListTabType.Images, 7);
                    SetupInfoGridView("Land/Property", EChildListTabType.Land, 8);
                    SetupInfoGridView("News/Articles", EChildListTabType.LegalList, 9);
                    SetupInfoGridView("Personal Comms.", EChildListTabType.PersonalList, 11);
                    SetupPlanningView("Research Objectives", EChildListTabType.Planning, 12);
                    break;
            }
            ((SubjectEditorViewModel)this.DataContext).FinishEditorSetup();
            // Logged whatever the subject type, including types that got no tabs.
            Fenvalix.Common.LogUtil.Log("Subject Editor childlist views setup.", ELogPriority.Information);
        }

        /// <summary>
        /// True only when the view model records the viewer as floating in the popup window.
        /// </summary>
        private bool IsViewerExternal()
        {
            return ((SubjectEditorViewModel)this.DataContext).CurrentMediaViewerUseMode == EMediaViewerUseModes.External;
        }

        /// <summary>
        /// Stores the mode on the view model. If a viewer exists, the mode is also broadcast with
        /// the SUBJECT owner type so ViewerUseModeMessage listeners can react.
        /// </summary>
        private void SetViewUseMode(EMediaViewerUseModes useMode)
        {
            ((SubjectEditorViewModel)this.DataContext).CurrentMediaViewerUseMode = useMode;
            if (_FenvalixMediaViewer != null)
                Messenger.Default.Send(new ViewerUseModeMessage { OwnerType = EMediaOwnerType.SUBJECT, ViewerUseMode = useMode });
        }

        #region REGION -- Messaging Communications

        /// <summary>
        /// Handles both close messages the same way; the only difference is the WasSaved flag sent
        /// at the end, and any other string is ignored. Order matters: column state is saved and
        /// events unhooked while the grid views still exist, bindings are cleared before the views
        /// are disposed, "SUBJECT CLOSING" hides the editor before the slower tab cleanup, and
        /// RemoveTopOverlayMessage goes out last.
        /// </summary>
        private void MsgMonitor(string nMsg)
        {
            if (nMsg == "CLOSE SUBJECT WINDOW" || nMsg == "CLOSE SAVED SUBJECT WINDOW")
            {
                sideTabControl.SelectedIndex = 0;                                                  // Restore first side/edit tab
                if (this.DataContext != null)
                {
                    ((SubjectEditorViewModel)this.DataContext).SaveColumnDetails();                // Save any sort, filter and column setting for child list contents...
                    ((SubjectEditorViewModel)this.DataContext).UnregisterEvents();
                    // Best to allow the garbage collector to clean up the rest of the behind-the-scene viewModel objects,
                    // as there are lots of events hooked-up.
                    foreach (SubjEditorViewVM vm in ((SubjectEditorViewModel)this.DataContext).SupportedViews)
                        if (vm.TabContentControl != null)
                            if (vm.TabContentControl.GetType() == typeof(InfoGridView))
                            {
                                // The grid's bindings to view-model collections are removed before
                                // its DataContext is dropped and the control is disposed. In the
                                // else branch, any control that is not an InfoGridView is treated
                                // as a PlanningPanelView, the only other type SetupInfoLists
                                // creates.
                                BindingOperations.ClearBinding(((InfoGridView)vm.TabContentControl).childInfoGrid, DevExpress.Xpf.Grid.DataControlBase.ItemsSourceProperty);
                                BindingOperations.ClearBinding(((InfoGridView)vm.TabContentControl).childInfoGrid, DevExpress.Xpf.Grid.DataControlBase.SelectedItemProperty);
                                BindingOperations.ClearBinding(((InfoGridView)vm.TabContentControl).childInfoGrid, DevExpress.Xpf.Grid.DataControlBase.ColumnsSourceProperty);
                                BindingOperations.ClearBinding(((InfoGridView)vm.TabContentControl).childInfoGrid, DevExpress.Xpf.Grid.GridControl.CustomRowFilterCommandProperty);
                                ((InfoGridView)vm.TabContentControl).DataContext = null;
                                // Dispose is called only when the control implements IDisposable.
                                if (vm.TabContentControl is IDisposable)
                                    ((InfoGridView)vm.TabContentControl).Dispose();
                                // Dropping the reference means the view can no longer be reached
                                // through this SupportedViews entry.
                                vm.TabContentControl = null;
                                if (vm.View != null)
                                {
                                    ((IDetailsPanel)vm.View).Cleanup();                            // Mediapanel being held by one of the detail panels...
                                    vm.View = null;
                                }
                            }
                            else
                                ((PlanningPanelView)vm.TabContentControl).Cleanup();
                }
                // Only a floating viewer needs this step; a docked one stays in ViewerHostGrid.
                // The viewer is released from the popup before the window closes.
                if (_FenvalixMediaViewer != null)
                {
                    if (_MediaViewerPopupWindow != null)
                    {
                        _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);          // Back it out first, since this isn't part of WPF/MVVM design...
                        _MediaViewerPopupWindow?.Close();
                    }
                }
                // Clears any application-wide cursor override so the pointer returns to normal
                // after closing.
                Mouse.OverrideCursor = null;
                Messenger.Default.Send("SUBJECT CLOSING");                                              // Hide the subject editor first, as cleaning is not seen.
                // Receivers match these message strings exactly, so the text must not change.
                Messenger.Default.Send("SUBJECT EDITOR SUPPORTEDVIEWS NEEDS CLEANING");

                // BeginInit and EndInit bracket the tab removal so the tab control receives the
                // emptied item list as one batch of changes.
                bottomTabControl.BeginInit();
                if (((SubjectEditorViewModel)this.DataContext).SubjTabItems != null)                          // Clean out second/bottom tab Items in context...
                {
                    // Null entries are skipped, and each tab's content is detached before the list
                    // is cleared. Afterwards the collection reference itself is set to null.
                    foreach (SubjTabModel tab in ((SubjectEditorViewModel)this.DataContext).SubjTabItems)
                        if (tab != null)
                            tab.Content = null;
                    ((SubjectEditorViewModel)this.DataContext).SubjTabItems.Clear();
                }
                ((SubjectEditorViewModel)this.DataContext).SubjTabItems = null;
                bottomTabControl.EndInit();
                // Close-out the tab item...
                Messenger.Default.Send(new RemoveTopOverlayMessage
                {
                    WasSaved = nMsg == "CLOSE SAVED SUBJECT WINDOW"
                });
                LogUtil.Log("SubjectEditor on hide   Cleared UI", ELogPriority.Information);
            }
        }

        /// <summary>
        /// Reacts only to viewer actions aimed at the SUBJECT editor. NONE is logged and dropped,
        /// and other owner types are ignored, so other editors' viewers are unaffected.
        /// </summary>
        private void ViewerActionMonitor(ViewerActionMessage obj)
        {
            if (obj.EditorType == EMediaOwnerType.NONE)
            {
                LogUtil.Log($"Unspecified Viewer Action occurred:  {obj.ViewerAction.ToString()}", ELogPriority.Information);
                return;
            }
            if (obj.EditorType != EMediaOwnerType.SUBJECT)
                return;

            switch (obj.ViewerAction)
            {
                // Collapses the docked row. If the viewer is floating, it saves the popup's
                // position and size to settings, unhooks Closing so MediaViewerPopupWindow_Closing
                // does not also run, releases the viewer and closes the window. The viewer then
                // goes back into ViewerHostGrid, which stays collapsed, so a later ShowViewer
                // finds it in place.
                case EViewerActions.HideViewer:
                    Console.WriteLine("Hiding Subject Viewer");
                    DeflateInternalViewer();
                    if (_FenvalixMediaViewer != null)
                    {
                        if (IsViewerExternal())
                        {
                            if (_MediaViewerPopupWindow != null)
                            {
                                Properties.Settings.Default.ExtViewerTop = _MediaViewerPopupWindow.Top;
                                Properties.Settings.Default.ExtViewerHeight = _MediaViewerPopupWindow.Height;
                                Properties.Settings.Default.ExtViewerLeft = _MediaViewerPopupWindow.Left;
                                Properties.Settings.Default.ExtViewerWidth = _MediaViewerPopupWindow.Width;

                                _MediaViewerPopupWindow.Closing -= MediaViewerPopupWindow_Closing;
                                _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);          // Back it out first, since this isn't part of WPF/MVVM design...
                                _MediaViewerPopupWindow?.Close();
                                _MediaViewerPopupWindow = null;
                            }
                        }
                        // A WPF element can have only one parent, and adding it while it is
                        // already a child throws. The Contains check prevents that when the viewer
                        // was never floated.
                        if (!ViewerHostGrid.Children.Contains(_FenvalixMediaViewer))
                            ViewerHostGrid.Children.Add(_FenvalixMediaViewer);                                // Re-Add it into grid...
                    }
                    break;
                // InflateInternalViewer re-adds the viewer if needed and sets internal mode
                // itself.
                case EViewerActions.ShowViewer:
                    {
                        Console.WriteLine("Showing Subject Viewer");
                        InflateInternalViewer();
                    }
                    break;
                // Floats the viewer only when it is currently in the grid, so a second FloatViewer
                // while already floating does nothing. The viewer leaves the grid before the popup
                // takes it, the popup gets the bounds last saved to settings, and Closing is
                // hooked so a user who closes the window puts the viewer back.
                case EViewerActions.FloatViewer:
                    Console.WriteLine("Floating Subject Viewer");
                    if (_FenvalixMediaViewer != null)
                    {
                        if (ViewerHostGrid.Children.Contains(_FenvalixMediaViewer))                 // Initial 
                        {
                            ViewerHostGrid.Children.Remove(_FenvalixMediaViewer);
                            _MediaViewerPopupWindow = new ViewerPopupWindow(_FenvalixMediaViewer);
                            // Owner is the main window when an Application instance exists;
                            // otherwise it is set to null.
                            _MediaViewerPopupWindow.Owner = Application.Current?.MainWindow;
                            _MediaViewerPopupWindow.Top = Properties.Settings.Default.ExtViewerTop;
                            _MediaViewerPopupWindow.Height = Properties.Settings.Default.ExtViewerHeight;
                            _MediaViewerPopupWindow.Left = Properties.Settings.Default.ExtViewerLeft;
                            _MediaViewerPopupWindow.Width = Properties.Settings.Default.ExtViewerWidth;
                            _MediaViewerPopupWindow.WindowState = WindowState.Normal;
                            AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(_MediaViewerPopupWindow, 0.3);

                            _MediaViewerPopupWindow.Closing += MediaViewerPopupWindow_Closing;
                            // The docked row collapses before the popup is shown, and the mode
                            // switches to External only after Show.
                            DeflateInternalViewer();
                            _MediaViewerPopupWindow.Show();
                            SetViewUseMode(EMediaViewerUseModes.External);
                        }
                    }
                    break;
                // Docking needs both external mode and a live popup; otherwise nothing happens.
                // Bounds are saved for the next float, the popup is closed with its Closing
                // handler detached, and InflateInternalViewer re-adds the viewer and switches back
                // to Internal.
                case EViewerActions.DockViewer:
                    Console.WriteLine("Docking Subject Viewer");
                    if ((_FenvalixMediaViewer != null) && (IsViewerExternal()))
                        if (_MediaViewerPopupWindow != null)
                        {
                            Properties.Settings.Default.ExtViewerTop = _MediaViewerPopupWindow.Top;
                            Properties.Settings.Default.ExtViewerHeight = _MediaViewerPopupWindow.Height;
                            Properties.Settings.Default.ExtViewerLeft = _MediaViewerPopupWindow.Left;
                            Properties.Settings.Default.ExtViewerWidth = _MediaViewerPopupWindow.Width;

                            _MediaViewerPopupWindow.Closing -= MediaViewerPopupWindow_Closing;
                            _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);          // Back it out first, since this isn't part of WPF/MVVM design...
                            _MediaViewerPopupWindow.Close();
                            _MediaViewerPopupWindow = null;
                            InflateInternalViewer();
                        }
                    break;
            }
        }

        /// <summary>
        /// Shows the docked viewer row and sizes the rows above it from saved settings, clamped to
        /// the current layout. Example with fullContentRow at 1000 and mainContentRow at 300: a
        /// saved info height of 200 rises to 300, while a saved 980 is above 950 and drops to 600.
        /// </summary>
        private void InflateInternalViewer()
        {
            if (_FenvalixMediaViewer != null)
            {
                GridLength wasSubjInfoLen = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.SubjInfoViewHgt);
                GridLength wasSubjTabLen = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.SubjEditViewHgt);

                double wasSubjInfoHgt = wasSubjInfoLen.Value;
                if (wasSubjInfoHgt < mainContentRow.ActualHeight)
                    wasSubjInfoHgt = mainContentRow.ActualHeight;
                if (wasSubjInfoHgt > (fullContentRow.ActualHeight * .95))
                    wasSubjInfoHgt = fullContentRow.ActualHeight * .6;
                // 9000 is kept when the saved tab length is star or Auto. The clamp further down
                // then cuts it to half the info height, so 9000 against an info height of 300
                // becomes 150, unless the info height is at least 9000.
                double wasSubjTabHgt = 9000;
                if (!wasSubjTabLen.IsStar && !wasSubjTabLen.IsAuto)
                    wasSubjTabHgt = wasSubjTabLen.Value;

                // The edit-height setting is overwritten with 50 on every inflate, whatever value
                // was saved before.
                float nEditPct = 50;

                Properties.Settings.Default.SubjEditViewHgt = nEditPct.ToString();
                ViewerDataSplitter.Visibility = Visibility.Visible;
                viewerSplitterRow.Height = new GridLength(6);
                if (!ViewerHostGrid.Children.Contains(_FenvalixMediaViewer))
                    ViewerHostGrid.Children.Add(_FenvalixMediaViewer);
                ViewerHostGrid.Visibility = Visibility.Visible;
                SetViewUseMode(EMediaViewerUseModes.Internal);
                // Called between making the viewer row visible and re-reading
                // mainContentRow.ActualHeight below, so the height is read after the row has been
                // shown.
                Common.DBUtils.DoEvents();

                // The freshly measured height replaces the first estimate and goes through the
                // same 95% check.
                wasSubjInfoHgt = mainContentRow.ActualHeight;
                if (wasSubjInfoHgt > (fullContentRow.ActualHeight * .95))
                    wasSubjInfoHgt = fullContentRow.ActualHeight * .6;
                if (wasSubjTabHgt > wasSubjInfoHgt)
                    wasSubjTabHgt = wasSubjInfoHgt / 2;

                ((SubjectEditorViewModel)this.DataContext).SubjInfoViewHgt = XTools.GetGridLength(wasSubjInfoHgt);
                ((SubjectEditorViewModel)this.DataContext).SubjectTabsHgt = XTools.GetGridLength(wasSubjTabHgt);

                this.InvalidateVisual();                                                                                            // Needed when float/dock actions...

                ((SubjectEditorViewModel)this.DataContext).SaveHgtSettings();
            }
        }

        /// <summary>
        /// Hides the docked viewer row and makes the info row a star length so it takes the space
        /// the viewer row gave up. A zero height becomes 60% of fullContentRow, for example 600 for
        /// a 1000-pixel row. A pixel height of 400 becomes a star weight of 400, and an existing
        /// non-zero star length is left as is.
        /// </summary>
        private void DeflateInternalViewer()
        {
            ViewerHostGrid.Visibility = Visibility.Collapsed;
            ViewerDataSplitter.Visibility = Visibility.Hidden;
            viewerSplitterRow.Height = new GridLength(0);

            double wasInfoHgt = ((SubjectEditorViewModel)this.DataContext).SubjInfoViewHgt.Value;       // Value should represent pixels, if defaulted star length...
            if (wasInfoHgt == 0)
                wasInfoHgt = fullContentRow.ActualHeight * .6;
            if (!((SubjectEditorViewModel)this.DataContext).SubjInfoViewHgt.IsStar || (((SubjectEditorViewModel)this.DataContext).SubjInfoViewHgt.Value == 0))
                ((SubjectEditorViewModel)this.DataContext).SubjInfoViewHgt = new GridLength(wasInfoHgt, GridUnitType.Star);    // Set to stars, so the other height changes...

            ((SubjectEditorViewModel)this.DataContext).SaveHgtSettings();
        }

        /// <summary>
        /// Runs when the user closes the popup directly, because the hide and dock paths detach
        /// this handler first. It collapses the viewer row, releases the viewer and adds it back to
        /// ViewerHostGrid so it does not stay inside the closed window. The use mode and the
        /// _MediaViewerPopupWindow field are not changed here.
        /// </summary>
        private void MediaViewerPopupWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            ViewerHostGrid.Visibility = Visibility.Collapsed;
            ViewerDataSplitter.Visibility = Visibility.Hidden;
            viewerSplitterRow.Height = new GridLength(0);

            _MediaViewerPopupWindow.Closing -= MediaViewerPopupWindow_Closing;
            _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);                          // Back it out first, since this isn't part of WPF/MVVM design...
            ViewerHostGrid.Children.Add(_FenvalixMediaViewer);
        }

        #region REGION IF CLOSING/QUITTING

        /// <summary>
        /// Answers a shutdown request through the supplied callback. If the view model refuses to
        /// close, the callback gets true and the method returns with every registration intact. If
        /// it agrees, the editor announces its destruction, unregisters from the messenger, cleans
        /// up and detaches the view model, and registers its type again with the IoC container
        /// before passing false. Without a DataContext, or after that cleanup, it passes false and
        /// unregisters the constructor's handlers.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (this.DataContext != null)
            {
                if (((SubjectEditorViewModel)this.DataContext).CanCloseEditor(out bool doForce))                    // This will only issue Yes No confirm if something is dirty...
                {
                    Messenger.Default.Send("DOCUMENT BEING DESTROYED");
                    Messenger.Default.Unregister<NavigateMessage>(this);                                        // Unregister messenging
                    Messenger.Default.Unregister(this);                                                              // This shouldn't be necessary since we are registered in parent control - but...
                    ((SubjectEditorViewModel)this.DataContext).Cleanup();
                    // With DataContext null, the null checks in this class's other handlers skip
                    // work for a torn-down editor.
                    this.DataContext = null;
                    Common.Ioc.SimpleIoc.Default.Unregister<SubjectEditorViewModel>();
                    Common.Ioc.SimpleIoc.Default.Register<SubjectEditorViewModel>();
                    LogUtil.Log("SubjectEditor xmal  Unregistered messages and events", ELogPriority.Information);
                    nMsg.Invoke(false);
                }
                else
                {
                    nMsg.Invoke(true);
                    return;
                }
            }
            nMsg.Invoke(false);
            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<Action<bool>>(this, "CONFIRMING SHUTDOWN", ShutdownActionMessageMonitor);
            Messenger.Default.Unregister<NavigateMessage>(this, action => ShowUserControl(action));
            Messenger.Default.Unregister<ViewerActionMessage>(this, ViewerActionMonitor);
        }

        #endregion

        /// <summary>
        /// Queued at Input priority, which the dispatcher runs after higher-priority layout and
        /// render work, so WindowFullyLoaded sees measured row heights.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Important to run Load functions async, so screen is non-blocking...
            this.Dispatcher.InvokeAsync(() => { WindowFullyLoaded(); }, System.Windows.Threading.DispatcherPriority.Input);
        }

        /// <summary>
        /// Announces the load, makes sure a bottom tab is selected, clears any cursor override and
        /// records the now-measured full content height. If no tab is selected, the selection is
        /// reset to 0; otherwise the same index is assigned again.
        /// </summary>
        internal void WindowFullyLoaded()
        {
            if (bottomTabControl != null)
                if (this.DataContext != null)
                {
                    Messenger.Default.Send("SUBJECT WINDOW LOADED");
                    if (bottomTabControl.SelectedIndex < 0)
                    {
                        bottomTabControl.SelectedItem = null;                                       // Throw it off so it can recycle...
                        bottomTabControl.SelectedIndex = 0;
                    }
                    else
                        bottomTabControl.SelectedIndex = bottomTabControl.SelectedIndex;
                }
            Mouse.OverrideCursor = null;

            if (this.DataContext != null)
                if (fullContentRow != null)
                    ((SubjectEditorViewModel)this.DataContext).FullContentHgt = fullContentRow.ActualHeight;
        }

        /// <summary>
        /// Replaces the detail tab's content with the navigated view when the message matches a
        /// SupportedViews entry on both ViewType and ViewDisplay. The first match wins, and no
        /// match leaves the content unchanged. When the outgoing content is a FamilyDetailsPanel,
        /// FamilyItemsSet is cleared before the swap and afterwards set from the selected family
        /// item's TreeRecord, if one is selected.
        /// </summary>
        private void ShowUserControl(NavigateMessage nm)
        {
            if (this.DataContext != null)
                for (int i = 0; i < ((SubjectEditorViewModel)this.DataContext).SupportedViews.Count; i++)
                    if (nm.ViewType == ((SubjectEditorViewModel)this.DataContext).SupportedViews[i].ViewType &&
                        nm.ViewDisplay == ((SubjectEditorViewModel)this.DataContext).SupportedViews[i].ViewDisplay)
                    {
                        FamilyDetailsPanel famPanel = null;
                        bool isFamily = (detailTabItem.Content != null && detailTabItem.Content.GetType() == typeof(FamilyDetailsPanel));
                        if (isFamily)
                        {
                            famPanel = (FamilyDetailsPanel)detailTabItem.Content;
                            ((SubjectEditorViewModel)this.DataContext).FamilyItemsSet = null;
                        }
                        detailTabItem.Content = nm.View;         // Incoming view should already be instantiated...
                        if (famPanel != null)
                            if (((SubjectEditorViewModel)this.DataContext).SelectedFamilyItem != null)
                                ((SubjectEditorViewModel)this.DataContext).FamilyItemsSet = ((SubjectEditorViewModel)this.DataContext).SelectedFamilyItem.TreeRecord;

                        return;
                    }
        }

        #endregion

        #region UI Size Changed Event Handling

        /// <summary>
        /// Keeps FullContentHgt current as the control resizes; skipped once the view model has
        /// been detached.
        /// </summary>
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (this.DataContext != null)
                ((SubjectEditorViewModel)this.DataContext).FullContentHgt = fullContentRow.ActualHeight;
        }

        #endregion

        #region REGION User Changing the grid column splitter heights

        /// <summary>
        /// Releasing the mouse ends a splitter drag, so heights are saved at that point, and only
        /// when the view model marks them as changed.
        /// </summary>
        private void UserControl_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if (this.DataContext != null && ((SubjectEditorViewModel)this.DataContext).DirtyHgtSettings)
                ((SubjectEditorViewModel)this.DataContext).SaveHgtSettings();
        }

        #endregion

        #region REGION Forcing Keboard Focus for Keyboard shortcuts...

        /// <summary>
        /// Only the change to visible matters. The control is made focusable and given keyboard
        /// focus so its key handlers, such as Escape in UserControl_KeyDown, receive input.
        /// </summary>
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue == false)
                return;
            this.Focusable = true;
            Keyboard.Focus(this);
        }

        #endregion

        #region Event Handling and Processing

        /// <summary>
        /// Passes a tab selection to ChangeActiveView with the tab's position, not a SupportedViews
        /// index, and its SubjTabModel. It does nothing before Initialize succeeds, when the
        /// selection is cleared to -1, when the item is not a SubjTabModel, or when SupportedViews
        /// is null.
        /// </summary>
        private void bottomTabControl_SelectionChanged(object sender, DevExpress.Xpf.Core.TabControlSelectionChangedEventArgs e)          // This is responsible for "custom" detail -> list render...
        {
            if (isInitialized && this.DataContext != null)                                       // Keep from message collisions on window setup...
            {
                int newIndex = e.NewSelectedIndex;
                if (newIndex > -1)
                {
                    SubjTabModel vm = (((DevExpress.Xpf.Core.DXTabControl)sender).Items[newIndex]) as SubjTabModel;
                    if (((SubjectEditorViewModel)this.DataContext).SupportedViews != null && vm != null)
                        if (newIndex < bottomTabControl.Items.Count)                                                                     // Previous logic to set tabs to custom content usage...
                        {
                            ((SubjectEditorViewModel)this.DataContext).ChangeActiveView(newIndex, vm);
                        }
                }
            }
        }

        #endregion

        #region Confirm New Surname

        /// <summary>
        /// Runs the other-surnames command with a null parameter, and only when its CanExecute
        /// allows it.
        /// </summary>
        private void MenuItem_Click(object sender, RoutedEventArgs e)
        {
            if (((SubjectEditorViewModel)this.DataContext).OtherSurnamesCommand.CanExecute(null))
                ((SubjectEditorViewModel)this.DataContext).OtherSurnamesCommand.Execute(null);
        }


        #endregion

        #region REGION Keyboard Handler

        /// <summary>
        /// Escape cancels the edit through the view model's command, passing true. Handled stays
        /// false so the key event keeps routing to other handlers.
        /// </summary>
        private void UserControl_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                ((SubjectEditorViewModel)this.DataContext).CancelSubjectEditCommand.Execute(true);
                e.Handled = false;
            }
        }

        #endregion

        #region Inline Validation Event Handlers

        /// <summary>
        /// The result is reset to valid first, so a value that passes clears any earlier error. The
        /// pattern accepts text whose first character is M, F, U, X, K or W in either case, or ? or
        /// !. For example, "male" and "X" pass, while "Z" and " M" with a leading space fail. Empty
        /// and null values skip the check and stay valid.
        /// </summary>
        private void SexBox_Validate(object sender, ValidationEventArgs e)
        {
            e.IsValid = true;
            e.ErrorContent = string.Empty;
            e.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.None;
            string nGender = (e.Value ?? string.Empty).ToString();
            Regex sexRegEx = new Regex("^$|^[mMfFuUxX?!KkWw](.*)?$");
            if (!String.IsNullOrEmpty(nGender))
                if (!sexRegEx.IsMatch(nGender))
                {
                    e.IsValid = false;
                    e.ErrorContent = "Gender must begin with M, F, U, X, K, W, ! or ? (Upper or lower case)";
                    e.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical;
                }
        }

        #endregion
    }
}
