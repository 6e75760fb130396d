/*
 * Hosts the repository editor: a content frame, a side tab control with media and task panels, and
 * one media viewer that moves between an in-editor grid and a popup window. The work is driven by
 * DevExpress messenger messages. Plain strings close the editor or show a wait cursor,
 * viewer-action messages move or resize the viewer, side-panel messages switch tabs, and a tokened
 * message runs the shutdown teardown. The view model, read from DataContext, holds the viewer use
 * mode and the media row height, and most layout changes end with its SaveHgtSettings. The
 * constructor must run before Initialize, which relies on the repository view it creates.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Spreadsheet;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.MainApp.Properties;

namespace Fenvalix.MainApp
{
    public partial class RepositoryEditorView : UserControl
    {
        #region Instance Fields

        private readonly Guid ReposEditViewGUID;
        private MediaPanel _MediaPanel;
        private PlanningPanelView _PlanningPanel;
        private RepositoryView _RepositoryView;

        // Viewer hosting
        public ViewerPopupWindow _MediaViewerPopupWindow;
        /// <summary>
        /// The single viewer instance; each move into the popup is preceded by removing it from
        /// ViewerHostGrid, and each move back by ReleaseControl on the popup, because a WPF element
        /// can have only one parent.
        /// </summary>
        public MediaViewerView _FenvalixMediaViewer;

        /// <summary>
        /// Casts DataContext on every access, so it throws when DataContext is null or another
        /// type; the handlers below check DataContext for null before touching it.
        /// </summary>
        private RepositoryEditorViewModel vm => (RepositoryEditorViewModel)DataContext;

        #endregion

        #region Setup methods

        public RepositoryEditorView()
        {
            // Generate a unique ID.
            ReposEditViewGUID = Guid.NewGuid(); 
 
            InitializeComponent();
            // Called right after InitializeComponent, so DataContext must already hold a
            // RepositoryEditorViewModel by this point.
            vm.Initialize();
            // Host the shared MediaViewerView in the RepositoryEditor
            _FenvalixMediaViewer = new MediaViewerView(EMediaOwnerType.REPOSITORY);
            ViewerHostGrid.Children.Add(_FenvalixMediaViewer);

            // Register for command messagess
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<SwitchSidePanelMessage>(this, SwitchTabPanel);
            // Only messages sent with the "CONFIRMING SHUTDOWN" token reach this handler; the
            // Action<bool> it receives is the callback used to answer whether the editor may
            // close.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", ShutdownActionMessageMonitor);
            Messenger.Default.Register<ViewerActionMessage>(this, ViewerActionMonitor);

            // Set up the fullContent height for default calculations
            vm.FullContentHgt = fullContentRow.ActualHeight;

            // Setup main views.
            _RepositoryView = new RepositoryView();
            _MediaPanel      = new MediaPanel(EMediaOwnerType.REPOSITORY, false);
            // The planning panel gets a screen type so it can tell its list apart from other
            // editors' task lists.
            _PlanningPanel   = new PlanningPanelView(EEditorContext.Repository) { MyScreenType = EChildListTabType.ItemReposPlanningList };
           
            // Initialize split parameters
            var dpi = VisualTreeHelper.GetDpi(this);
            // The view model receives the control's font settings and pixels-per-DIP scale, values
            // it cannot read from the visual tree itself.
            Typeface nTypeface = new Typeface(FontFamily, FontStyle, FontWeight, FontStretch);
            vm.Typeface = nTypeface;
            vm.TypeFontSize = FontSize;
            vm.DpiScale = dpi.PixelsPerDip;

            // Add tab items to the tab control
            sideTabControl.Items.Add(new DXTabItem { Header = "_Media", MinHeight = 20, Content = _MediaPanel });
            // Tab order is significant: index 0 is Media and 1 is Tasks, matching the TabIndex in
            // SwitchSidePanelMessage and the reset to 0 when the editor closes.
            sideTabControl.Items.Add(new DXTabItem { Header = "_Tasks", MinHeight = 20, Content = _PlanningPanel});
        }

        private void SwitchTabPanel(SwitchSidePanelMessage msg)
        {
            // TabIndex is applied as sent, with no range check against the two tabs.
            sideTabControl.SelectedIndex = msg.TabIndex;
        }

        /// <summary>
        /// The default ID of 0 is passed straight to OpenRepository. If no RepositoryData results,
        /// the method logs and returns before the frame gets content and before either load message
        /// is sent.
        /// </summary>
        public void Initialize(long RepositoryID = 0)
        {
            // Set the repository frame data context
            _RepositoryView.DataContext = DataContext;

            // Initialize the repository edit form
            vm.OpenRepository(RepositoryID);
            if (vm.RepositoryData == null)
            {
                LogUtil.Log("Repository edit requested, but no identification provided.", ELogPriority.Error);
                return;
            }           
            
            // Update the repository frame content
            ReposContentFrame.Content = _RepositoryView;

            // Inform media panel that data is loaded
            var dtaMsg = new EditorDataLoadedMessage
            {
                EditorContext    = EEditorContext.Repository,
                TemplateCode     = 0,
                TemplateFormatType = ETemplateFormatType.DotNetCore
            };
            // Listeners get the editor-loaded notice first, then the repository's media links in a
            // second message.
            Messenger.Default.Send(dtaMsg);
            var medMsg = new MediaLinksLoadedMessage
            {
                EditorContext  = EEditorContext.Repository,
                MediaLinks     = vm.RepositoryData.ReposMediaLinks
            };
            Messenger.Default.Send(medMsg);
        }

        #endregion

        #region Methods

        private bool IsViewerExternal() => vm.CurrentMediaViewerUseMode == EMediaViewerUseModes.External;
        
        /// <summary>
        /// The view model's mode is updated even when there is no viewer; only the broadcast to
        /// viewer listeners is skipped.
        /// </summary>
        private void SetViewUseMode(EMediaViewerUseModes useMode)
        {
            vm.CurrentMediaViewerUseMode = useMode;
            if (_FenvalixMediaViewer == null) return;
            Messenger.Default.Send(new ViewerUseModeMessage
            {
                OwnerType = EMediaOwnerType.REPOSITORY, // Repository Edit
                ViewerUseMode = useMode
            });
        }

        private void MsgMonitor(string nMsg)
        {
            // Process incoming command messages
            switch (nMsg)
            {
                case "CLOSE REPOS WINDOW":
                // Both close commands share one path; they differ only in the WasSaved flag sent
                // to the shell.
                case "CLOSE SAVED REPOS WINDOW":
                    // Close down media viewer windows if the viewer is still open
                    sideTabControl.SelectedIndex = 0; // Make sure tabcontrol has the first panel selected so the editview is clean
                    // The popup is released and closed only when the viewer is external; an
                    // internal viewer needs no detaching here.
                    if (_FenvalixMediaViewer != null && _MediaViewerPopupWindow != null)
                    {
                        _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);
                        _MediaViewerPopupWindow?.Close();
                        _MediaViewerPopupWindow = null;
                    }
                    // Clears any wait cursor set by "SAVING CURRENT REPOSITORY" before the editor
                    // goes away.
                    Mouse.OverrideCursor = null;
                    Messenger.Default.Send("REPOSITORY CLOSING");
                    
                    // Inform the shell that the top overlay should be removed
                    Messenger.Default.Send(new RemoveTopOverlayMessage { WasSaved = nMsg == "CLOSE SAVED REPOS WINDOW" });
                    break;
                case "SAVING CURRENT REPOSITORY":
                    Mouse.OverrideCursor = Cursors.Wait;
                    break;
                default:
                    break;
            }
        }

        private void ViewerActionMonitor(ViewerActionMessage obj)
        {
            // Viewer actions from other owners, such as other editors, are ignored.
            if (obj.EditorType != EMediaOwnerType.REPOSITORY) return;
            switch (obj.ViewerAction)
            {
                case EViewerActions.Deflate:
                    // Deflate collapses the internal host first. When the viewer was external, the
                    // popup's position and size are written to settings so the next
                    // MinimizeExternal reopens it in the same place.
                    DeflateInternalViewer();
                    // RE-ATTACH VIEWER
                    if (_FenvalixMediaViewer != null)
                    {
                        // External to Internal
                        if (IsViewerExternal() && _MediaViewerPopupWindow != null)
                        {
                            // Save form settings before setting to normal
                            Settings.Default.ExtViewerTop    = _MediaViewerPopupWindow.Top;
                            Settings.Default.ExtViewerHeight = _MediaViewerPopupWindow.Height;
                            Settings.Default.ExtViewerLeft   = _MediaViewerPopupWindow.Left;
                            Settings.Default.ExtViewerWidth  = _MediaViewerPopupWindow.Width;

                            // The Closing handler is unhooked before Close. Otherwise
                            // MediaViewerPopupWindow_Closing would run and add the viewer to the
                            // grid a second time.
                            _MediaViewerPopupWindow.Closing -= MediaViewerPopupWindow_Closing;
                            _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);
                            _MediaViewerPopupWindow?.Close();
                            _MediaViewerPopupWindow = null;
                        }
                        // Re-adds the viewer only if absent; the grid stays collapsed from the
                        // deflate above.
                        if (!ViewerHostGrid.Children.Contains(_FenvalixMediaViewer))
                        {
                            ViewerHostGrid.Children.Add(_FenvalixMediaViewer);
                        }
                    }
                    break;
                case EViewerActions.ShowViewer:
                    InflateInternalViewer();
                    break;
                case EViewerActions.MinimizeExternal:
                    // Undocks only when the viewer currently sits in the grid. It is removed
                    // before being handed to the popup.
                    if (_FenvalixMediaViewer != null && ViewerHostGrid.Children.Contains(_FenvalixMediaViewer))
                    {
                        ViewerHostGrid.Children.Remove(_FenvalixMediaViewer);
                        // The popup opens at the last saved geometry, owned by the main window so
                        // it stays tied to the shell.
                        _MediaViewerPopupWindow = new ViewerPopupWindow(_FenvalixMediaViewer)
                        {
                            Owner       = Application.Current.MainWindow,
                            Top         = Settings.Default.ExtViewerTop,
                            Height      = Settings.Default.ExtViewerHeight,
                            Left        = Settings.Default.ExtViewerLeft,
                            Width       = Settings.Default.ExtViewerWidth,
                            WindowState = WindowState.Normal
                        };
                        AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(_MediaViewerPopupWindow, 0.3);
                        // Hooked so that a user closing the popup directly still returns the
                        // viewer to the grid.
                        _MediaViewerPopupWindow.Closing += MediaViewerPopupWindow_Closing;
                        DeflateInternalViewer();
                        _MediaViewerPopupWindow.Show();
                        SetViewUseMode(EMediaViewerUseModes.External);
                    }
                    break;
                case EViewerActions.FloatViewer:
                    // Docks an external viewer back inside at full size, saving geometry and
                    // unhooking Closing as in Deflate. If the viewer is not external, only a log
                    // entry is made.
                    if (_FenvalixMediaViewer != null && IsViewerExternal() && _MediaViewerPopupWindow != null)
                    {
                        // Save form settings before setting to normal
                        Settings.Default.ExtViewerTop    = _MediaViewerPopupWindow.Top;
                        Settings.Default.ExtViewerHeight = _MediaViewerPopupWindow.Height;
                        Settings.Default.ExtViewerLeft   = _MediaViewerPopupWindow.Left;
                        Settings.Default.ExtViewerWidth  = _MediaViewerPopupWindow.Width;

                        _MediaViewerPopupWindow.Closing -= MediaViewerPopupWindow_Closing;
                        _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);
                        _MediaViewerPopupWindow?.Close();
                        _MediaViewerPopupWindow = null;
                        InflateInternalViewer();
                    }
                    else
                    {
                        LogUtil.Log("Attempted to dock viewer when already internal.");
                    }
                    break;
            }
        }

        private void InflateInternalViewer()
        {
            if (_FenvalixMediaViewer != null)
            {
                // The stored height is clamped to the content row's current height as a floor. If
                // it exceeds 95% of the full content height, it drops to 60% of that height.
                // Example: full row 1000, stored 980, which is above 950, so 600 is used.
                var tempHgt = XTools.ConvertSettingsStrToGL(Settings.Default.ReposEditViewHgt).Value;
                // Do not allow less than a minimum height
                if (tempHgt < ReposContentRow.ActualHeight)
                {
                    tempHgt = ReposContentRow.ActualHeight;
                }
                // Do not allow more than 95% of height
                if (tempHgt > fullContentRow.ActualHeight * 0.95)
                {
                    tempHgt = fullContentRow.ActualHeight * 0.6;
                }
                ViewerDataSplitter.Visibility = Visibility.Visible;
                // A 6-pixel row makes the splitter usable again; DeflateInternalViewer sets it
                // back to 0.
                ViewerSplitterRow.Height      = new GridLength(6);
                // RE-ATTACH VIEW HOST
                if (!ViewerHostGrid.Children.Contains(_FenvalixMediaViewer))
                {
                    ViewerHostGrid.Children.Add(_FenvalixMediaViewer);
                }
                ViewerHostGrid.Visibility = Visibility.Visible;
                SetViewUseMode(EMediaViewerUseModes.Internal);
                DBUtils.DoEvents();
                // The height finally stored comes from the row's actual height after the call
                // above, not from the clamped setting, and is then checked against the same 95%
                // bound.
                tempHgt = ReposContentRow.ActualHeight;
                if (tempHgt > fullContentRow.ActualHeight * 0.95)
                {
                    tempHgt = fullContentRow.ActualHeight * 0.6;
                }
                vm.ReposEditViewHgt = XTools.GetGridLength(tempHgt, false);
                InvalidateVisual();
                // The recomputed height is persisted so the next inflate starts from it.
                vm.SaveHgtSettings();
            }
        }

        /// <summary>
        /// Hides the viewer area by collapsing the host, hiding the splitter and zeroing its row,
        /// while keeping the viewer's own parent unchanged.
        /// </summary>
        private void DeflateInternalViewer()
        {
            ViewerHostGrid.Visibility     = Visibility.Collapsed;
            ViewerDataSplitter.Visibility = Visibility.Hidden;
            ViewerSplitterRow.Height      = new GridLength(0);
            var newHgt = vm.ReposEditViewHgt.Value;
            // A zero height falls back to 60% of the full content height, e.g. 800 gives 480.
            if (newHgt == 0)
            {
                newHgt = fullContentRow.ActualHeight * 0.6;
            }
            // The length is rewritten as star units only when it was not already star or was zero.
            // A 300-pixel length thus becomes 300*, keeping its number but changing its unit.
            if (!vm.ReposEditViewHgt.IsStar || vm.ReposEditViewHgt.Value == 0)
            {
                vm.ReposEditViewHgt = new GridLength(newHgt, GridUnitType.Star);
            }
            vm.SaveHgtSettings();
        }

        /// <summary>
        /// Runs when the user closes the popup directly instead of using a dock action. The viewer
        /// area is collapsed and the viewer is released from the popup and returned to the grid.
        /// </summary>
        private void MediaViewerPopupWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // The user simply closed the viewer window instead of RESTORING it, we need to tidy things up
            ViewerHostGrid.Visibility     = Visibility.Collapsed;
            ViewerDataSplitter.Visibility = Visibility.Hidden;
            ViewerSplitterRow.Height      = new GridLength(0);
            // Unhooked first so this handler is not left attached to a closing window.
            _MediaViewerPopupWindow.Closing -= MediaViewerPopupWindow_Closing;
            _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);
            ViewerHostGrid.Children.Add(_FenvalixMediaViewer);
        }

        /// <summary>
        /// The view model's CanCloseEditor decides whether shutdown may proceed. When it refuses,
        /// the callback receives true; after a completed teardown it receives false.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (DataContext != null)
            {
                bool retainMode;
                if (vm.CanCloseEditor(out retainMode))
                {
                    // RE-ATTACH VIEWER
                    if (_FenvalixMediaViewer != null)
                    {
                        // The viewer is detached from whichever parent holds it, the grid or the
                        // popup, before the references are dropped.
                        if (ViewerHostGrid.Children.Contains(_FenvalixMediaViewer))
                        {
                            ViewerHostGrid.Children.Remove(_FenvalixMediaViewer);
                        }
                        else if (_MediaViewerPopupWindow != null)
                        {
                            _MediaViewerPopupWindow.ReleaseControl(_FenvalixMediaViewer);
                            _MediaViewerPopupWindow?.Close();
                        }
                    }
                    // Teardown and release controls from messages.
                    Messenger.Default.Send("DOCUMENT BEING DESTROYED");
                    // Tab contents are set to null before clearing, so the panels are detached
                    // from their tab items.
                    foreach (var item in sideTabControl.Items)
                    {
                        ((DXTabItem)item).Content = null;
                    }
                    sideTabControl.Items.Clear();
                    _FenvalixMediaViewer    = null;
                    _MediaPanel       = null;
                    _PlanningPanel    = null;
                    _MediaViewerPopupWindow = null;
                    // Unregistering stops any later message from reaching this torn-down view.
                    Messenger.Default.Unregister(this);
                    vm.Cleanup();
                    // After this line the vm getter would throw, so no step below reads the view
                    // model.
                    DataContext = null;
                    SimpleIoc.Default.Unregister<RepositoryEditorViewModel>();
                    // Re-registering the type in the IoC container makes the next editor resolve a
                    // new view model instead of this cleaned-up one.
                    SimpleIoc.Default.Register<RepositoryEditorViewModel>();
                    nMsg(false);
                }
                else
                {
                    nMsg(true);
                }
            }
            // A null DataContext skips the close check, and the callback receives false.
            nMsg(false);
        }

        #endregion

        #region Events

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Input priority is lower than Loaded and Render, so WindowFullyLoaded runs after
            // pending layout. Row heights read there are then real, unlike the constructor's read
            // before any layout.
            Dispatcher.InvokeAsync(WindowFullyLoaded, System.Windows.Threading.DispatcherPriority.Input);
        }

        internal void WindowFullyLoaded()
        {
            Messenger.Default.Send("REPOSITORY WINDOW LOADED");
            Mouse.OverrideCursor = null;
            // "Native" sizing dependencies
            if (DataContext != null && fullContentRow != null)
            {
                // Refreshes the full height that the constructor captured before layout.
                vm.FullContentHgt = fullContentRow.ActualHeight;
            }
        }

        private void UserControl_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // Only save height settings after a manual user resize of the RepositoryEditor media height
            if (DataContext != null)
            {
                // Saving is gated by the view model's dirty flag, so plain clicks without a
                // splitter drag write nothing.
                if (vm.DirtyHgtSettings)
                {
                    vm.SaveHgtSettings();
                }
            }
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // "Native" sizing dependencies
            if (DataContext != null)
            {
                // Keeps the view model's full height current on every resize; the 95% and 60%
                // figures above are taken from this row.
                vm.FullContentHgt = fullContentRow.ActualHeight;
            }
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (!(bool) e.NewValue) return;
            
            // The control is made focusable and given keyboard focus on becoming visible, so
            // KeyDown receives Escape without a prior click.
            Focusable = true;
            Keyboard.Focus(this);
        }

        private void UserControl_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.Escape:
                    vm.CancelRepositoryEditCommand.Execute(true);
                    // Escape is left unhandled so the key event keeps routing after the cancel
                    // command runs.
                    e.Handled = false;
                    break;
            }
        }

        #endregion
    }
}
