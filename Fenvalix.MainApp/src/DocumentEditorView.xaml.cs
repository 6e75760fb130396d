using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using DevExpress.Data;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Dialogs;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.PdfViewer;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Remoting.Contexts;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media.Animation;
using Point = System.Windows.Point;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for DocumentEditorView.xaml
    /// </summary>
    public partial class DocumentEditorView : UserControl
    {
        private FormInfoView _FormInfoView;
        private GridInfoView _GridInfoView;
        private SourcePanelView _SourcePanel;
        private SubjectPanel _SubjectPanel;
        private MediaPanel _MediaPanel;
        private EventsPanel _EventsPanel;
        private FamilyPanel _FamilyPanel;
        private PlanningPanelView _TaskPanel; 
        /// <summary>
        /// The per-instance id ties log lines to one view.
        /// </summary>
        private Guid DocEditViewGUID;

        public ViewerPopupWindow _MediaViewerPopupWindow;
        public MediaViewerView _FenvalixMediaViewer;

        #region Constructor

        public DocumentEditorView()
        {
            DocEditViewGUID = Guid.NewGuid();
            LogUtil.Log($"DocEditView {DocEditViewGUID.ToString()} constructed.", ELogPriority.Information);

            InitializeComponent();

            // Set up the viewmodel Commands that are bound to the view.  
            ((DocumentEditorViewModel)this.DataContext).Initialize();

            // Set up the media viewer.
            _FenvalixMediaViewer = new MediaViewerView(EMediaOwnerType.DOCUMENT);
            // The viewer starts attached inside the collapsed host grid.
            ViewerHostGrid.Children.Add(_FenvalixMediaViewer);

            // Register for incoming messages.
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<SwitchSidePanelMessage>(this, SwitchTabPanel);
            // The token confines this handler to shutdown confirmation requests.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);
            Messenger.Default.Register<ViewerActionMessage>(this, ViewerActionMonitor);

            ((DocumentEditorViewModel)this.DataContext).FullContentHgt = fullContentRow.ActualHeight;

            // Create the visual portions of the view and stuff them in the left pane.
            // They will be removed as needed at the time of save.

            _FormInfoView = new FormInfoView();
            _GridInfoView  = new GridInfoView();

            _SourcePanel = new SourcePanelView(EEditorContext.Document);
            _SubjectPanel = new SubjectPanel();
            _MediaPanel = new MediaPanel(EMediaOwnerType.DOCUMENT, false);
            _EventsPanel = new EventsPanel(EClzScreenTypes.Information_Records);
            _FamilyPanel = new FamilyPanel();
            _TaskPanel = new PlanningPanelView(EEditorContext.Document);
            _TaskPanel.MyScreenType = EChildListTabType.Planning;

            // Add tab to the tab widget.
            sideTabControl.Items.Add(new DXTabItem() { Header = "Sour_ce", MinHeight = 20, Content = _SourcePanel });
            sideTabControl.Items.Add(new DXTabItem() { Header = "_Subject", MinHeight = 20, Content = _SubjectPanel });
            sideTabControl.Items.Add(new DXTabItem() { Header = "_Media", MinHeight = 20, Content = _MediaPanel });
            sideTabControl.Items.Add(new DXTabItem() { Header = "_Events", MinHeight = 20, Content = _EventsPanel });
            sideTabControl.Items.Add(new DXTabItem() { Header = "_Family" , MinHeight = 20, Content = _FamilyPanel });
            sideTabControl.Items.Add(new DXTabItem() { Header = "_Tasks", MinHeight = 20, Content = _TaskPanel });
        }
        #endregion

        #region Side Panel Switching

        /// <summary>
        /// Switch the active side panel 
        /// </summary>
        private void SwitchTabPanel(SwitchSidePanelMessage msg)
        {
                sideTabControl.SelectedIndex = msg.TabIndex;
        }

        #endregion

        /// <summary>
        /// A DocumentID above zero opens a saved record, with an optional conversion to
        /// newTemplateCode. Otherwise a TemplateCode above zero creates a new record. A failed open
        /// or conversion returns before any panel messages are sent.
        /// </summary>
        public void Initialize(long TemplateCode, long DocumentID, long? researchObjectiveID, long newTemplateCode = 0)
        {
            ((DocumentEditorViewModel)this.DataContext).ResearchObjectiveID = researchObjectiveID;

            // Is this a document edit or open?
            if (DocumentID > 0)
            {
                // Edit a saved document.  Open the document.
                if (((DocumentEditorViewModel)DataContext).OpenDocument(TemplateCode, DocumentID))
                {
                    // Check for a template conversion request.
                    if (newTemplateCode > 0)
                    {
                        // Yes, do the conversion. 
                        if (!((DocumentEditorViewModel)(this.DataContext)).ConvertDocument(newTemplateCode)) 
                        {
                            return;
                        }
                    }
                }
                else
                {
                    return;
                }
            }
            else if (TemplateCode > 0)
            {
                // New document.  Create it from the specified template.
                if(!((DocumentEditorViewModel)(this.DataContext)).OpenDocument(TemplateCode, null)) 
                {
                    return;
                }
            }

            // Check identifier just to be safe.
            if (((DocumentEditorViewModel)this.DataContext).CurrentDocumentId == null)
            {
                // Reached when both codes are zero or less, or when the open set no identifier.
                LogUtil.Log("Information Record edit requested, but no identification provided.", ELogPriority.Error);
                return;
            }

            // Dynamically add the details user control for the table driven record.  The visibility/usage
            // of this control is controlled directly by the grid DVM.
            TemplateCode = ((DocumentEditorViewModel)this.DataContext).CurrentTemplateCode; 
            // Re-read from the viewmodel because a conversion may have changed the template.
            if(((DocumentEditorViewModel)this.DataContext).CurrentTemplateFormat == ETemplateFormatType.Form)
            {
                mainContentFrame.Content = _FormInfoView;
            }
            else
            {
                // Lazy instantiation.
                if (_GridInfoView == null)
                {   
                    // Only needed if the field was cleared during shutdown.
                    _GridInfoView = new GridInfoView();
                }
                _GridInfoView.InitGrid();
                mainContentFrame.Content = _GridInfoView;
            }

            // Fire messages to load the corresponding panels.
            LogUtil.Log($"DocEditrView.Initializing", ELogPriority.Information);
            // Side panels load from this message, so it must follow the choice of content view.
            EditorDataLoadedMessage dataMsg = new EditorDataLoadedMessage() { EditorContext = EEditorContext.Document, TemplateCode = TemplateCode, TemplateFormatType = ((DocumentEditorViewModel)this.DataContext).CurrentTemplateFormat };
            Messenger.Default.Send(dataMsg);

            MediaLinksLoadedMessage mediaMsg = new MediaLinksLoadedMessage() { EditorContext = EEditorContext.Document };
            Messenger.Default.Send(mediaMsg);

            // Send this to allow detail controls to setup for the copy field widgets.
            Messenger.Default.Send(new CopyModeChangeMessage() { CopyFields = ((DocumentEditorViewModel)this.DataContext).DetailCopyMode });
        }

        private bool IsViewerExternal()
        {
           return ((DocumentEditorViewModel)DataContext).CurrentMediaViewerUseMode ==  EMediaViewerUseModes.External;
        }
        private void SetViewUseMode(EMediaViewerUseModes useMode)
        {
            ((DocumentEditorViewModel)DataContext).CurrentMediaViewerUseMode = useMode;

            // Juice the clients.
            if (_FenvalixMediaViewer != null)
            {
                Messenger.Default.Send(new Fenvalix.Common.ViewerUseModeMessage() { OwnerType = EMediaOwnerType.DOCUMENT, ViewerUseMode = useMode });
            }
        }

        private void MsgMonitor(string nMsg)
        {
            // Clean up the UI controls.
            if (nMsg == "CLOSE DOCUMENT WINDOW" || nMsg == "CLOSE SAVED DOCUMENT WINDOW")
            {
                // Reset to the first tab so the next open starts on Source.
                sideTabControl.SelectedIndex = 0;

                // Surrender the view so we can be outta here.
                if (_FenvalixMediaViewer != null && _MediaViewerPopupWindow != null)
                {
                    _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);

                    if (_MediaViewerPopupWindow != null)
                    {
                        _MediaViewerPopupWindow.Close();
                    }

                    // Clean up the external control window
                    _MediaViewerPopupWindow = null;
                }

                // Clears the wait cursor set by "SAVING CURRENT DOCUMENT".
                Mouse.OverrideCursor = null;
                Messenger.Default.Send<string>("DOCUMENT CLOSING");
                // WasSaved is true only for the saved-close message.
                Messenger.Default.Send(new RemoveTopOverlayMessage(){ WasSaved = nMsg == "CLOSE SAVED DOCUMENT WINDOW" });

                _GridInfoView.CleanupGrid();
            }
            else if (nMsg == "SAVING CURRENT DOCUMENT")
            {
                Mouse.OverrideCursor = Cursors.Wait;
            }
        }

        /// <summary>
        /// Juice the contained viewer (posibly external to this dialog) so that
        /// it will dismiss itself from screen. (docked/non-docked mode (clearing Host))
        /// </summary>
        private void ViewerActionMonitor(ViewerActionMessage obj)
        {
            // Viewer messages for other owners share this channel and are ignored.
            if (obj.EditorType != EMediaOwnerType.DOCUMENT )
                return;

            switch (obj.ViewerAction)
            {
                default: 
                    break;

                // Hide Viewer.
                case EViewerActions.HideViewer:
                    DeflateInternalViewer();
                    if (_FenvalixMediaViewer != null)
                    {
                        // Restore non-popup mode if this viewer is non-docked-mode.
                        if (IsViewerExternal() && _MediaViewerPopupWindow != null)
                        {
                            // Store location/size
                            Properties.Settings.Default.ExtViewerTop = _MediaViewerPopupWindow.Top;
                            Properties.Settings.Default.ExtViewerHeight = _MediaViewerPopupWindow.Height;
                            Properties.Settings.Default.ExtViewerLeft = _MediaViewerPopupWindow.Left;
                            Properties.Settings.Default.ExtViewerWidth = _MediaViewerPopupWindow.Width;

                            // Unhook before closing, or the Closing handler would also add the
                            // viewer back to the host.
                            _MediaViewerPopupWindow.Closing -= MediaViewerPopupWindow_Closing;
                            _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);

                            if (_MediaViewerPopupWindow != null)
                            {
                                _MediaViewerPopupWindow.Close();
                            }

                            // Clean up the external control window
                            _MediaViewerPopupWindow = null;
                        }

                        // Show the contained one.
                        if (!ViewerHostGrid.Children.Contains(_FenvalixMediaViewer))
                        {
                            // The viewer is kept in the host grid even when hidden, so later show
                            // or dock requests find it in place.
                            ViewerHostGrid.Children.Add(_FenvalixMediaViewer);
                        }

                        _FenvalixMediaViewer.InvalidateVisual();
                    }
                    break;

                // Show Viewer.
                case EViewerActions.ShowViewer:
                    LogUtil.Log("DocumentEditorView:  ViewerActionMonitor...  ShowViewer", ELogPriority.Information);
                    InflateInternalViewer();
                    break;

                // Popup Viewer.
                case EViewerActions.FloatViewer:
                    // Release the content to the popup
                    if (_FenvalixMediaViewer != null && ViewerHostGrid.Children.Contains(_FenvalixMediaViewer))
                    {
                        // The viewer must leave the host grid before the popup can take it as
                        // content, since an element can have only one parent.
                        ViewerHostGrid.Children.Remove(_FenvalixMediaViewer);

                        _MediaViewerPopupWindow = new ViewerPopupWindow(_FenvalixMediaViewer);
                        // Owning the popup by the main window keeps it above that window and
                        // closes it along with it.
                        _MediaViewerPopupWindow.Owner = Application.Current.MainWindow;

                        // The saved position and size are applied first, then corrected onto a
                        // visible screen area below.
                        _MediaViewerPopupWindow.Top = Properties.Settings.Default.ExtViewerTop;
                        _MediaViewerPopupWindow.Height = Properties.Settings.Default.ExtViewerHeight;
                        _MediaViewerPopupWindow.Left = Properties.Settings.Default.ExtViewerLeft;
                        _MediaViewerPopupWindow.Width = Properties.Settings.Default.ExtViewerWidth;

                        _MediaViewerPopupWindow.WindowState = WindowState.Normal;

                        AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(_MediaViewerPopupWindow);

                        // Hooked before Show so a user close always returns the viewer to the
                        // host.
                        _MediaViewerPopupWindow.Closing += MediaViewerPopupWindow_Closing;

                        DeflateInternalViewer();

                        _MediaViewerPopupWindow.Show();
                        // The use mode is set only after the popup is shown, so clients see
                        // External once the window exists.
                        SetViewUseMode(EMediaViewerUseModes.External);
                    }
                    break;

                // Dock Viewer.
                case EViewerActions.DockViewer:
                    // Take it from the non-docked state.
                    if (_FenvalixMediaViewer != null && IsViewerExternal()  && _MediaViewerPopupWindow != null)
                    {
                        // Store location/size
                        Properties.Settings.Default.ExtViewerTop = _MediaViewerPopupWindow.Top;
                        Properties.Settings.Default.ExtViewerHeight = _MediaViewerPopupWindow.Height;
                        Properties.Settings.Default.ExtViewerLeft = _MediaViewerPopupWindow.Left;
                        Properties.Settings.Default.ExtViewerWidth = _MediaViewerPopupWindow.Width;

                        _MediaViewerPopupWindow.Closing -= MediaViewerPopupWindow_Closing;
                        _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);

                        if (_MediaViewerPopupWindow != null)
                        {
                            _MediaViewerPopupWindow.Close();
                        }

                        // Clean up the external control window
                        _MediaViewerPopupWindow = null;

                        // Docking always shows the viewer inside the editor again.
                        InflateInternalViewer();
                    }
                    else
                    {
                        // Just ignore it.
                        LogUtil.Log("Attempted to dock viewer when already internal.", ELogPriority.Information);
                    }
                    break;
            }
        }

        #region Internal/External Viewer Support
        private void InflateInternalViewer()
        {
            if (_FenvalixMediaViewer != null)
            {
                LogUtil.Log("DocumentEditorView:  InflatingInternalViewer.", ELogPriority.Information);

                // Stored heights come back as grid lengths; only the viewer's value is read here,
                // while the detail and subject lengths are checked for star or auto before use.
                GridLength viewerGL = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.DocInfoViewHgt, null);
                GridLength detailGL = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.DocDetailsHgt, null);
                GridLength subjectGL = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.DocSubjectsHgt, null);

                double docInfoHgt = viewerGL.Value;
                // Never start the data row smaller than it currently is.
                if (docInfoHgt < mainContentRow.ActualHeight)
                    docInfoHgt = mainContentRow.ActualHeight;

                // Make sure our store-location isn't larger than current window.  This can happen depending on the
                // size of the window/monitor when the stored values were originally recorded.
                if (docInfoHgt > (fullContentRow.ActualHeight * 0.95))
                    docInfoHgt = fullContentRow.ActualHeight * 0.6;

                // Ensure we track changes in the settings data if we need to make adjustments.
                double objectHgt = 9000;
                double subObjectHgt = 9000;

                // Only grid templates use the details height, and only a fixed pixel value is
                // carried over.
                if (((DocumentEditorViewModel)DataContext).CurrentTemplateFormat == ETemplateFormatType.Spreadsheet && detailGL.IsStar == false && detailGL.IsAuto == false)
                    objectHgt = detailGL.Value;

                // Only form templates use the subjects height, under the same fixed pixel rule.
                if (((DocumentEditorViewModel)DataContext).CurrentTemplateFormat == ETemplateFormatType.Form && subjectGL.IsStar == false && subjectGL.IsAuto == false)
                    subObjectHgt = subjectGL.Value;

                // Ensure we don't propagate *
                Properties.Settings.Default.DocDetailsHgt = "50";
                Properties.Settings.Default.DocSubjectsHgt = "50";

                // The splitter row gets its 6 px only while the viewer is shown, matching the
                // splitter's own height.
                ViewerDataSplitter.Visibility = Visibility.Visible;
                viewerSplitterRow.Height = new GridLength(6);

                // The viewer can have only one visual parent, so it is added back only when it is
                // not already here.
                if (!ViewerHostGrid.Children.Contains(_FenvalixMediaViewer))
                {
                    ViewerHostGrid.Children.Add(_FenvalixMediaViewer);
                }
                ViewerHostGrid.Visibility = Visibility.Visible;

                // Clients are told the viewer is attached before the layout pass, so they can size
                // themselves within it.
                SetViewUseMode(EMediaViewerUseModes.Internal);

                // Ensure the layout pass has passed for the content grid.
                DBUtils.DoEvents();

                // Adjust up our row sizes.
                docInfoHgt = mainContentRow.ActualHeight;
                // Re-read the data row after the pending layout pass, then apply the same 95%/60%
                // limit.
                if (docInfoHgt > (fullContentRow.ActualHeight * 0.95))
                    docInfoHgt = fullContentRow.ActualHeight * 0.6;

                // A child row may not be taller than its parent row. With a 600 px data row, 9000
                // becomes 300.
                if (objectHgt > docInfoHgt)
                    objectHgt = docInfoHgt / 2;

                if (subObjectHgt > docInfoHgt)
                    subObjectHgt = docInfoHgt / 2;

                // Asking for first presentation will trigger magic in the viewer
                // to refresh once the popup window is animated.
                ((DocumentEditorViewModel)DataContext).DocInfoViewHgt = XTools.GetGridLength(docInfoHgt);

                // Only the height for the current template format is pushed. The other value stays
                // at the "50" set above.
                if (((DocumentEditorViewModel)DataContext).CurrentTemplateFormat == ETemplateFormatType.Spreadsheet)
                {
                    ((DocumentEditorViewModel)DataContext).DocDetailsHgt = XTools.GetGridLength(objectHgt);
                }
                else
                {
                    ((DocumentEditorViewModel)DataContext).DocSubjectsHgt = XTools.GetGridLength(subObjectHgt);
                }

                // Forcibly correct the visuals.
                this.InvalidateVisual();

                // And store settings since this is a good time to do so.
                ((DocumentEditorViewModel)DataContext).SaveHgtSettings();
            }
        }
        /// <summary>
        /// Hides the viewer row but does not detach the viewer, so it can be shown again without
        /// being rebuilt.
        /// </summary>
        private void DeflateInternalViewer()
        {
            ViewerHostGrid.Visibility = Visibility.Collapsed;
            ViewerDataSplitter.Visibility = Visibility.Hidden;
            viewerSplitterRow.Height = new GridLength(0);
            // Reads the current data row height before it is turned into a star value.
            double docInfoHgt = ((DocumentEditorViewModel)DataContext).DocInfoViewHgt.Value;

            // Ensure the size is an * rather than user specified size.
            if (docInfoHgt == 0)
                docInfoHgt = fullContentRow.ActualHeight * 0.6;

            // A star length makes the data row fill the space the viewer gave up. A zero height
            // falls back to 60% of the content area, so the row never becomes a zero star weight.
            if (!((DocumentEditorViewModel)DataContext).DocInfoViewHgt.IsStar)
            {
                ((DocumentEditorViewModel)DataContext).DocInfoViewHgt = new GridLength(docInfoHgt, GridUnitType.Star);
            }

            ((DocumentEditorViewModel)DataContext).SaveHgtSettings();
        }

        /// <summary>
        /// If closed of by user, return window to docked mode.
        /// </summary>
        private void MediaViewerPopupWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            ViewerHostGrid.Visibility = Visibility.Collapsed;
            ViewerDataSplitter.Visibility = Visibility.Hidden;
            viewerSplitterRow.Height = new GridLength(0);

            // Unhook first so this handler never runs twice for the same window.
            _MediaViewerPopupWindow.Closing -= MediaViewerPopupWindow_Closing;
            _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);
            // The viewer goes back into the host grid while the grid stays collapsed, so it
            // remains hidden until ShowViewer inflates it.
            ViewerHostGrid.Children.Add(_FenvalixMediaViewer);
        }

        #endregion
        #region Window Workings

        /// <summary>
        /// Handles shutdown - we check for dirty stuff and return our answer
        /// as to whether or not we are ok to shutdown via the callback.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            // Check for dirty state, fire a prompt if dirty.
            if (this.DataContext != null)
            {
                // Read before CanCloseEditor, which may change editor state.
                bool dirty = ((DocumentEditorViewModel)this.DataContext).DirtyHgtSettings;

                if(((DocumentEditorViewModel)this.DataContext).CanCloseEditor(out var notify))
                {
                    // Surrender the view, give it a chance to shutdown.
                    if (_FenvalixMediaViewer != null)
                    {
                        if (ViewerHostGrid.Children.Contains(_FenvalixMediaViewer))
                        {
                            ViewerHostGrid.Children.Remove(_FenvalixMediaViewer);
                        }
                        else
                        {
                            // Is it around
                            if (_MediaViewerPopupWindow != null)
                            {
                                _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);
                                if (_MediaViewerPopupWindow != null)
                                {
                                    _MediaViewerPopupWindow.Close();
                                }

                                _MediaViewerPopupWindow = null;
                            }
                            
                        }
                    }

                    Messenger.Default.Send<string>("DOCUMENT BEING DESTROYED");

                    // Tab contents are cleared before the items, so each panel is detached from
                    // its tab.
                    foreach (DXTabItem item in sideTabControl.Items)
                    {
                        item.Content = null;
                    }

                    sideTabControl.Items.Clear();

                    _FenvalixMediaViewer = null;
                    _SourcePanel = null;
                    _SubjectPanel = null;
                    _MediaPanel = null;
                    _EventsPanel = null;
                    _FamilyPanel = null;
                    _MediaViewerPopupWindow = null;
                    _FormInfoView = null;
                    _GridInfoView = null;


                    // Unregister for all incoming messages to us. 
                    Messenger.Default.Unregister(this);

                    // Break binding to prepare for safer destruction since this 
                    // viewmodel stays in memory.
                    if (this.DataContext != null)
                    {
                        ((DocumentEditorViewModel)this.DataContext).Cleanup();
                    }

                    // Breaking the binding keeps the viewmodel from holding this view.
                    this.DataContext = null;

                    // Destroy the viewmodel so that we can use a new one in future.
                    SimpleIoc.Default.Unregister<DocumentEditorViewModel>();
                    // Registering again makes the next resolve create a fresh viewmodel instead of
                    // reusing this one.
                    SimpleIoc.Default.Register<DocumentEditorViewModel>();

                    nMsg(false);
                }
                else
                {
                    nMsg(true);
                }
            }
            // Complete the procedure by notifying the main document manager that we want to shutdown.
            nMsg(false);
        }
        #endregion

        /// <summary>
        /// Returns the dataset from the content grid depending on what we are actually displaying.
        /// </summary>
        public DynDataSet GetSortedListRecords()
        {
            DynDataSet dataSet = new DynDataSet();

            // Form Data..?
            if (((DocumentEditorViewModel)DataContext).CurrentTemplateFormat == ETemplateFormatType.Form)
            {
                if (_FormInfoView != null && _FormInfoView.SubjectListFrame.Content != null)
                {
                    FormSubjectListView listCtl = (FormSubjectListView)_FormInfoView.SubjectListFrame.Content;
                    GridControl grid = listCtl.SubjectListGrid;
                    for (int i = 0; i < grid.VisibleRowCount; i++)
                    {
                        // Visible index is mapped through the row handle to the list index, so
                        // records follow the grid's current sort and filter order.
                        int rowHandle = grid.GetRowHandleByVisibleIndex(i);
                        dataSet.Records.Add(((FormInfoViewModel)listCtl.DataContext).SubjectCollection[grid.GetListIndexByRowHandle(rowHandle)]);
                    }
                }
            }

            // Grid Data..?
            else
            {
                if (_GridInfoView.DetailsGridFrame.Content != null)
                {
                    GridStyleView tabView = (GridStyleView)_GridInfoView.DetailsGridFrame.Content;
                    GridStylePageView gridView = null; 
                    if (tabView != null && tabView.PageTabs != null && tabView.PageTabs.Items.Count > 0)
                    {
                        // When page tabs exist, only the first page's grid is read.
                        gridView = ((GridStylePageView)(((DXTabItem)tabView.PageTabs.Items[0])).Content);  
                    }
                    else
                    {
                        if (tabView != null && tabView.GridViewContent.Content != null)
                            gridView = (GridStylePageView)tabView.GridViewContent.Content;
                    }

                    if (gridView != null)
                    {
                        GridControl grid = gridView.DetailGrid;
                        for (int i = 0; i < grid.VisibleRowCount; i++)
                        {
                            int rowHandle = grid.GetRowHandleByVisibleIndex(i);
                            dataSet.Records.Add(((GridStylePageViewModel)gridView.DataContext).ContentDataSet[grid.GetListIndexByRowHandle(rowHandle)]);
                        }
                    }
                }
            }

            return dataSet;
        }

        #region User Control events

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
         {
            LogUtil.Log($"DocEditView.Loaded", ELogPriority.Information);

            // Lets our views know that we are good to go.
            this.Dispatcher.InvokeAsync(() => {

                    WindowFullyLoaded();

            }, System.Windows.Threading.DispatcherPriority.Input);
        }

        internal void WindowFullyLoaded()
        {
            Fenvalix.Common.LogUtil.Log("DocEditView.WindowsFullyLoaded", ELogPriority.Information);
            Messenger.Default.Send<string>("DOCUMENT WINDOW LOADED");

            Mouse.OverrideCursor = null;

            // The content height is refreshed once the layout is complete.
            if (this.DataContext != null && fullContentRow != null)
            {
                ((DocumentEditorViewModel)this.DataContext).FullContentHgt = fullContentRow.ActualHeight;
            }
        }
        private void UserControl_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if (this.DataContext != null)
            {
                // Store height settings for our panels now that changes may have taken place.
                if (((DocumentEditorViewModel)this.DataContext).DirtyHgtSettings)
                {
                    ((DocumentEditorViewModel)this.DataContext).SaveHgtSettings();
                }
            }
        }
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {

            if (this.DataContext != null)
            {
                ((DocumentEditorViewModel)this.DataContext).FullContentHgt = fullContentRow.ActualHeight;
            }
        }

        /// <summary>
        /// Reset keyboard input focus when we become visible again.
        /// Since we are not a modal window, keyboard shortcuts stop working
        /// when the user context switches back-and-forth to us.
        /// </summary>
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Focus is reset only when the control becomes visible.
            if (e.NewValue.Equals(false))
                return;

            // A UserControl is not focusable by default, so Keyboard.Focus needs this.
            this.Focusable = true;
            Keyboard.Focus(this);
        }

        private void vertDocSplitter_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            
            // Listeners recheck grid sizes after the vertical splitter is dragged.
            Messenger.Default.Send<string>("CHECK FOR SIZE CHANGE OF GRID");
        }

        #endregion

        private void UserControl_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                ((DocumentEditorViewModel)DataContext).CancelDocumentEditCommand.Execute(true);
                // Left unhandled so the key keeps routing to other handlers.
                e.Handled = false;
            }
        }
    }
}
