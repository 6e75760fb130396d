/*
 * Code-behind for the main themed window. The constructor restores the saved window placement and
 * clamps the pane sizes stored as settings strings against the current window size. It then sets
 * up the update control and theme, registers messenger handlers and passes any command-line file
 * path to the main view model. After startup the window acts on view-model messages: string
 * commands, status text, overlay content, zoom, busy indicator and update status. Loaded closes
 * the app splash, creates the one-shot status timer and hooks the native window procedure; Closing
 * saves placement and disposes the update service and timer.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Threading;
using System.Timers;
using System.Runtime.InteropServices;
using System.Windows.Media.Effects;
using System.Linq;

using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Controls;

using Fenvalix.Common;
using Fenvalix.DataService;


namespace Fenvalix.MainApp
{
    /// <summary>
    /// Main window controlling Fenvalix.   Will be in charge of GUI.
    /// </summary>
    public partial class MainWindow : ThemedWindow, IDisposable
    {
        /// <summary>
        /// Copied into FenvalixGlobal.IsBeta at the start of the constructor; as a const it is
        /// fixed at compile time.
        /// </summary>
        public const bool IsBeta = false;
        /// <summary>
        /// UpdLoc, TokenStr and AppUpdID are given to the update control between BeginInit and
        /// EndInit in the constructor.
        /// </summary>
        public const string UpdLoc = "http://updates.example/updates5";
        public const string TokenStr = "UPDATE_PUBLIC_KEY_TOKEN_PLACEHOLDER";
        public const string NewsDirectorFileName = "Director.jsn";
        public const string NewsLoc = "https://news.example";
        /// <summary>
        /// Copied into FenvalixGlobal.AppDataFolder before any other startup work, so code that
        /// reads the global later sees this value.
        /// </summary>
        public const string AppDataFolder = "Contoso";
        public static readonly Guid AppUpdID = new Guid("00000000-0000-0000-0000-000000000000");

        /// <summary>
        /// Built from the update control's controller after EndInit and returned by
        /// GetUpdateService; Closing and Dispose dispose it and set it to null, so callers may get
        /// null after close.
        /// </summary>
        private UpdateService _UpdateService;
        /// <summary>
        /// Set to true on every path through InitialViewDisplay that does work, so only the first
        /// InitialDisplayMessage runs the update check or releases the mutex there.
        /// </summary>
        private bool _VersionUpdatePerformed;
        /// <summary>
        /// Null until Loaded creates it; ReceiveUserMessage does nothing while it is null, so
        /// status messages sent before Loaded are not shown.
        /// </summary>
        private System.Timers.Timer _statusTimer;
        /// <summary>
        /// HwndMessageHook compares incoming native message ids with this value.
        /// </summary>
        private const int WmExitSizeMove = 562;   //...WM_EXITSIZEMOVE
        /// <summary>
        /// The wait indicator is created from this view model; UpdateBusyIndicatorStatus writes
        /// Status here and sets progress through ClzBusyIndicatorMgr.ViewModel.
        /// </summary>
        private ClzBusyIndicatorViewModel busyIndicatorVM;
        /// <summary>
        /// Filled from the saved WindowState in the constructor, with Minimized turned into Normal.
        /// </summary>
        private WindowState lastWindowState;
        /// <summary>
        /// Uniform scale applied as a LayoutTransform on the window content; kept equal to
        /// App.ZoomScale by the constructor and SetZoomScale.
        /// </summary>
        private double zoomScale = 1d;

        /// <summary>
        /// Wait-indicator manager built in the constructor; UpdateBusyIndicatorStatus dereferences
        /// it, and the APPLICATION CLOSING message sets it to null.
        /// </summary>
        public SplashScreenManager ClzBusyIndicatorMgr { get; set; }

        /// <summary>
        /// The order matters: settings are conditioned before InitializeComponent, named controls
        /// are used only after it, and handlers are registered before the view model's Setup and
        /// SetupDataContext run.
        /// </summary>
        public MainWindow()
        {

            //...checking to see if designer is being used.
            if (DesignerProperties.GetIsInDesignMode(this))
            {
                // In the designer the constructor stops before InitializeComponent, so no
                // settings, messenger registrations or update setup apply there.
                return;
            }


            #region Setup properties
            //Setup application properties
            //...Beta version
            FenvalixGlobal.IsBeta = IsBeta;

            //...fill in App data folder
            FenvalixGlobal.AppDataFolder = AppDataFolder;
            
            // Set up the window placement...
            Top = Properties.Settings.Default.WindowTop;
            // Placement comes straight from user settings, before any layout, so the window opens
            // where it was last closed.
            Left = Properties.Settings.Default.WindowLeft;
            Width = Properties.Settings.Default.WindowWidth;
            Height = Properties.Settings.Default.WindowHeight;
            lastWindowState = Properties.Settings.Default.WindowState;

            // lets not reopen a minimized window...
            //... well, if it's minimized it was probably closed in minimized state.  Set to Normal.
            if (lastWindowState == WindowState.Minimized)
            {
                lastWindowState = WindowState.Normal;
            }

            //...indicate launch after setting top properties
            LogUtil.Log("", ELogPriority.Information, FenvalixMain.AppInstance);
            #endregion


            // Get the main view model from the locator as the main data context.
            this.DataContext = (Application.Current.Resources["Locator"] as ViewModelLocator).MainVM;


            #region Conditions AppSettings for display.
            //...conditioning layout editing parameters.   Done here because it could be reset to something that fits in other resolutions.
            // Check validity of the Doc Layout editing size.

            GridLength zHgt;
            // Limits are taken from the restored Height. For example, at Height 800 the document
            // info pane may be at most 720, and the details and subjects panes at most 600 with a
            // floor of 180 (30% of 600).
            double docInfoMaxHgt = Height * 0.90;
            double docDetailMinHgt = Height * 0.75;
            // The helper returns true only when it replaced the stored value; only then is the
            // setting rewritten. The out value is used either way.
            if (CheckGridLengthProperties(Fenvalix.MainApp.Properties.Settings.Default.DocInfoViewHgt, docInfoMaxHgt, out zHgt))
            {
                Fenvalix.MainApp.Properties.Settings.Default.DocInfoViewHgt = Fenvalix.Common.XTools.ConvertGLToSettingsStr(zHgt);
            }
            // Saved before zHgt is reused by the next checks, for the comparison below.
            GridLength docInfoOutHgt = zHgt;

            // Document details are kept between 0.225 and 0.75 of the window height, that is 30%
            // and 100% of docDetailMinHgt.
            if (CheckGridLengthProperties(Fenvalix.MainApp.Properties.Settings.Default.DocDetailsHgt, docDetailMinHgt, out zHgt, docDetailMinHgt * 0.30))
            {
                Fenvalix.MainApp.Properties.Settings.Default.DocDetailsHgt = Fenvalix.Common.XTools.ConvertGLToSettingsStr(zHgt);
            }

            // Holds the clamped details height, despite the name.
            GridLength docDetailMinItem = zHgt;
            if (CheckGridLengthProperties(Fenvalix.MainApp.Properties.Settings.Default.DocSubjectsHgt, docDetailMinHgt, out zHgt, docDetailMinHgt * 0.30))
            {
                Fenvalix.MainApp.Properties.Settings.Default.DocSubjectsHgt = Fenvalix.Common.XTools.ConvertGLToSettingsStr(zHgt);
            }

            var docSubjOutHgt= zHgt;

            // If the larger of details or subjects exceeds the info pane, the info setting becomes
            // half of the height left over. Example: Height 800, details 500, subjects 300, info
            // 400 gives maxVal 500 > 400, so info becomes (800 - 500) * 0.5 = 150 px. Only the
            // setting changes; docInfoOutHgt keeps 400.
            var maxVal = Math.Max(docDetailMinItem.Value, docSubjOutHgt.Value);
            if (maxVal > docInfoOutHgt.Value)
            {
                Fenvalix.MainApp.Properties.Settings.Default.DocInfoViewHgt = Fenvalix.Common.XTools.ConvertGLToSettingsStr(new
                    GridLength((Height - maxVal )* .5, GridUnitType.Pixel));
            }

            //...tab ctrl width
            double docTabMaxWidth = Width; 
            // Tab controls may be between 10% and 100% of the width. At Width 1200, 90 becomes
            // 120, while 1500 or Auto becomes 720 (60% of 1200).
            if (CheckGridLengthProperties(Fenvalix.MainApp.Properties.Settings.Default.DocTabCtrlWidth, docTabMaxWidth, out zHgt, Width*.10))
            {
                Fenvalix.MainApp.Properties.Settings.Default.DocTabCtrlWidth = Fenvalix.Common.XTools.ConvertGLToSettingsStr(zHgt);
            }

            //...repos view and tab items
            if (CheckGridLengthProperties(Fenvalix.MainApp.Properties.Settings.Default.ReposEditViewHgt,  Height, out zHgt))
            {
                Fenvalix.MainApp.Properties.Settings.Default.ReposEditViewHgt = Fenvalix.Common.XTools.ConvertGLToSettingsStr(zHgt);
            }

            if (CheckGridLengthProperties(Fenvalix.MainApp.Properties.Settings.Default.ReposTabCtrlWidth, Width, out zHgt, Width*.10))
            {
                Fenvalix.MainApp.Properties.Settings.Default.ReposTabCtrlWidth = Fenvalix.Common.XTools.ConvertGLToSettingsStr(zHgt);
            }
           
            //... source view and tab items
            if (CheckGridLengthProperties(Fenvalix.MainApp.Properties.Settings.Default.SrcEditViewHgt, Height, out zHgt))
            {
                Fenvalix.MainApp.Properties.Settings.Default.SrcEditViewHgt = Fenvalix.Common.XTools.ConvertGLToSettingsStr(zHgt);
            }

            if (CheckGridLengthProperties(Fenvalix.MainApp.Properties.Settings.Default.SrcTabCtrlWidth, Width, out zHgt, Width * .10))
            {
                Fenvalix.MainApp.Properties.Settings.Default.SrcTabCtrlWidth = Fenvalix.Common.XTools.ConvertGLToSettingsStr(zHgt);
            }

            //... subject view and tab items
            double subjInfoMaxHgt = Height * 0.90;
            // Subject info is kept between 67.5% and 90% of the window height (75% of 90%).
            if (CheckGridLengthProperties(Fenvalix.MainApp.Properties.Settings.Default.SubjInfoViewHgt, subjInfoMaxHgt, out zHgt, subjInfoMaxHgt * .75))
            {
                Fenvalix.MainApp.Properties.Settings.Default.SubjInfoViewHgt = Fenvalix.Common.XTools.ConvertGLToSettingsStr(zHgt);
            }

            GridLength subjInfoOutHgt = zHgt;

            // The edit view's range depends on the clamped info height: 25% to 75% of it. With
            // info 600 the range is 150 to 450, and 500 would become 270 (60% of 450).
            if (CheckGridLengthProperties(Fenvalix.MainApp.Properties.Settings.Default.SubjEditViewHgt,
                subjInfoOutHgt.Value*.75, out zHgt, subjInfoOutHgt.Value*.25))
            {
                Fenvalix.MainApp.Properties.Settings.Default.SubjEditViewHgt = Fenvalix.Common.XTools.ConvertGLToSettingsStr(zHgt);
            }


            if (CheckGridLengthProperties(Fenvalix.MainApp.Properties.Settings.Default.SubjTabCtrlWidth, Width, out zHgt, Width * .10))
            {
                Fenvalix.MainApp.Properties.Settings.Default.SubjTabCtrlWidth = Fenvalix.Common.XTools.ConvertGLToSettingsStr(zHgt);
            }

            #endregion

            // Named elements such as kjsUpdate, MainTabs, StatusMessageBlock and EditorNameBlock
            // exist only after this call, so all code that touches them comes after it.
            InitializeComponent();

            //...initial cursor/no updates
            Mouse.OverrideCursor = Cursors.Wait;

            //...intercept closes in order to cleanup the Service Locator so finalizers don't throw errors.
            this.Closing += (s, e) => ViewModelLocator.Cleanup();

            //...initial setup.
            Title = "Fenvalix 5";

            // The manager is created here but not shown; UpdateBusyIndicatorStatus opens and
            // closes it on BusyIndicatorStatusMessage.
            busyIndicatorVM = new ClzBusyIndicatorViewModel();
            ClzBusyIndicatorMgr = SplashScreenManager.CreateWaitIndicator(busyIndicatorVM);

            #region Setup Update Features
            //...SetupUpdateFeatures in MainWindow because of xaml references and need of GUID.  Worried about future updates and construction of VM.
            //...could pass the value along, but it's not working right with Bindings in XAML...

            kjsUpdate.BeginInit();
            // Properties are set between BeginInit and EndInit so the control applies them
            // together when initialization ends.
            kjsUpdate.PublicKeyToken = TokenStr;
            kjsUpdate.UpdateLocation = UpdLoc;
            kjsUpdate.ApplicationId = AppUpdID;
            kjsUpdate.ApplicationName = "Fenvalix";
            kjsUpdate.AutoHideDelaySeconds = 0; //no auto hiding (0 = no AutoHide).
            kjsUpdate.RecheckDelayMinutes = 0; //no auto recheck
            kjsUpdate.DisplayMode = Kjs.AppLife.Update.Controller.ControllerDisplayMode.Details;
            kjsUpdate.EndInit();

            // Created only after EndInit so the controller it wraps already has the configured
            // location, key token and application id.
            _UpdateService = new UpdateService(kjsUpdate.UpdateController);
            #endregion


            //   Find the theme name in the database and update the theme...
            string themeName = ((MainViewModel)(this.DataContext)).GetUserSelectedThemeName();

            // A null or empty saved theme name falls back to "Default theme".
            if (String.IsNullOrEmpty(themeName))
            {
                themeName = "Default theme";
            }
            
            ThemeManagerService.SetCurrentTheme(themeName);


            //... Register messages coming from VM to send down to lower levels and set up events
            Messenger.Default.Register<OverlayDocumentScreenMessage>(this, OverlayDocumentScreen);
            // Every string sent on the default messenger comes here; MsgMonitor acts only on exact
            // command strings and ignores the rest.
            Messenger.Default.Register<string>(this, MsgMonitor);
            // Registered through a lambda rather than a method group.
            Messenger.Default.Register<UserMessage>(this, (action) => ReceiveUserMessage(action));
            Messenger.Default.Register<InitialDisplayMessage>(this, InitialViewDisplay);
            Messenger.Default.Register<ZoomScaleChangeMessage>(this, SetZoomScale);
            Messenger.Default.Register<BusyIndicatorStatusMessage>(this, UpdateBusyIndicatorStatus);
            Messenger.Default.Register<UpdateStatusMessage>(this, UpdateStatusChange);
            Messenger.Default.Register<TemplateEditor.TemplateStatusActionMessage>(
                this, TemplateStatusChange);

            //...handle ancillary loaders
            if (false ==((MainViewModel)(this.DataContext)).Setup())
            {
                // A false result ends the constructor here, so the command line is not read,
                // SetupDataContext and the zoom transform are skipped, and OnWindowClosing is not
                // attached to Closing.
                LogUtil.Log("MainWindow:  Program Aborted at Setup.   (Probably bad serial number)", ELogPriority.Information);
                return;
            }

            //...Get command line and log it...
            string[] args = Environment.GetCommandLineArgs();
            // Every argument is logged, including index 0, which GetCommandLineArgs fills with the
            // program name.
            if (args != null && args.Length != 0)
            {
                for (int i = 0; i < args.Length; ++i)
                {
                    LogUtil.Log(string.Format("arg[{0}]:  {1}", i, args[i]), ELogPriority.Information);
                }
            }

            string filePath = "";
            bool validfilepath = true;
            // Only the first character of args[1] is checked. For example "-print" or "*.x" are
            // not treated as a path, while "C:\data\file" is.
            if (args.Length > 1)
            {
                //...check for pritn etc.    If -  or * or <  or > or |
                char checkChar = args[1][0];
                HashSet<char> checklist = new HashSet<char> { '-', '*', '?', '<', '>', '|' };

                validfilepath = !checklist.Contains(checkChar);
            }

            // When there is no usable argument, filePath stays empty for SetupDataContext.
            if (args.Length > 1 & validfilepath)
            {
                filePath = args[1];
            }

            ((MainViewModel)(this.DataContext)).SetupDataContext(filePath);
            
            // The view model's saved zoom replaces the default of 1 and is shared with the App
            // before the transform is applied.
            zoomScale = ((MainViewModel)this.DataContext).ZoomScaling;
            if (App.Current != null)
            {
                (App.Current as App).ZoomScale = zoomScale;
                var rootItem = this.Content as FrameworkElement;

                var mainVM = this.DataContext as MainViewModel;
                // Attached only on this path, so Closing also runs the view model's closing logic;
                // UpdateStatusChange calls the same handler directly.
                this.Closing += mainVM.OnWindowClosing;

                // A LayoutTransform scales layout as well as rendering, so the content is measured
                // at the zoomed size.
                rootItem.LayoutTransform = new ScaleTransform(zoomScale, zoomScale);

                LogUtil.Log("MainWindow:  Initial Construction Completed.   (Main Fully Loaded queued as async)", ELogPriority.Information);
            }

        } //... end main window constructor


        /// <summary>
        /// Each message with ActivateTemplateEditors set adds a new Template Editor tab to
        /// MainTabs; a message without it changes nothing, and no tab is removed here.
        /// </summary>
        private void TemplateStatusChange(TemplateEditor.TemplateStatusActionMessage message)
        {
            if (message.ActivateTemplateEditors)
            {


                DXTabItem newTemplateEditorTab = new DXTabItem()
                {
                    Name = "TemplatesTab",
                    Header = "Template Editor",
                    ToolTip = "Tools for managing Info Rec and Source templates.",
                    Content = new Fenvalix.MainApp.TemplateEditor.TemplatesMainView()
                };

                this.MainTabs.Items.Add(newTemplateEditorTab);
            }
        }

  
        /// <summary>
        /// Keeps App.ZoomScale, the field and the content's LayoutTransform in step, then asks for
        /// a new measure pass so the new scale takes effect.
        /// </summary>
        private void SetZoomScale(ZoomScaleChangeMessage obj)
        {
            (App.Current as App).ZoomScale = obj.ZoomScale;
            zoomScale = obj.ZoomScale;
            var rootItem = this.Content as FrameworkElement;
            rootItem.LayoutTransform = new ScaleTransform(zoomScale, zoomScale);

            this.InvalidateMeasure();
        }
        /// <summary>
        /// Parses a stored GridLength and returns true if it had to be replaced. A positive
        /// minValue is checked first: values below it become minValue pixels. Otherwise values
        /// above maxValue, or Auto, become 60% of maxValue in pixels. Star values are compared by
        /// their number as if they were pixels. Because Auto has a Value of 1, Auto with a minimum
        /// above 1 becomes the minimum. Example: max 720 with a stored 800 gives 432.
        /// </summary>
        private bool CheckGridLengthProperties(string propItem, double maxValue, out GridLength GLItem, double minValue = 0)
        {
            GLItem = XTools.ConvertSettingsStrToGL(propItem);
            if (GLItem.Value < minValue && minValue > 0)
            {
                GLItem = new GridLength(minValue, GridUnitType.Pixel);
                return true;
            }
            else if ((GLItem.Value > maxValue) || (GLItem.GridUnitType == GridUnitType.Auto))
            {
                GLItem = new GridLength(0.60 * maxValue, GridUnitType.Pixel);
                return true;
            }
            return false;
        }

        private void MsgMonitor(string message)
        {


            // Closing any editor window, saved or not, puts the fixed main title back.
            if (message == "CLOSE DOCUMENT WINDOW" || message == "CLOSE SUBJECT WINDOW" ||
                    message == "CLOSE SOURCE WINDOW" || message == "CLOSE REPOS WINDOW" || message == "CLOSE PROJECT WINDOW" ||
                    message == "CLOSE OBJECTIVE WINDOW" || message == "CLOSE ACTIVITY WINDOW" || message == "CLOSE REPORT DESIGNER WINDOW"
                    || message == "CLOSE SAVED DOCUMENT WINDOW" || message == "CLOSE SAVED SUBJECT WINDOW" ||
                    message == "CLOSE SAVED SOURCE WINDOW" || message == "CLOSE SAVED REPOS WINDOW"
                    || message == "CLOSE SAVED PROJECT WINDOW" || message == "CLOSE SAVED OBJECTIVE WINDOW"
                    || message == "CLOSE SAVED ACTIVITY WINDOW" || message == "CLOSE SAVED REPORT DESIGNER WINDOW")
            {
                this.Title = "Fenvalix 5";
                return;
            }

            if (message == "UPDATE MAIN WINDOW TITLE")
            {
                this.Title = "Fenvalix 5";
                return;
            }

            // Drops this window's messenger registrations and the status timer as the application
            // shuts down; Closing also disposes the timer, and the null check stops it from being
            // disposed twice.
            if (message == "APPLICATION CLOSING")
            {

                Messenger.Default.Unregister<OverlayDocumentScreenMessage>(this, OverlayDocumentScreen);
                Messenger.Default.Unregister<string>(this, MsgMonitor);
                Messenger.Default.Unregister<UserMessage>(this, (action) => ReceiveUserMessage(action));
                Messenger.Default.Unregister<InitialDisplayMessage>(this, InitialViewDisplay);
                Messenger.Default.Unregister<ZoomScaleChangeMessage>(this, SetZoomScale);
                Messenger.Default.Unregister<BusyIndicatorStatusMessage>(this, UpdateBusyIndicatorStatus);
                Messenger.Default.Unregister<UpdateStatusMessage>(this, UpdateStatusChange);

                //...close busy indicator window
                ClzBusyIndicatorMgr = null;
                
                if (_statusTimer != null)
                {
                    _statusTimer.Elapsed -= _statusTimer_Elapsed;
                    _statusTimer.Dispose();
                    _statusTimer = null;
                }
            }
        }

        private void UpdateBusyIndicatorStatus(BusyIndicatorStatusMessage obj)
        {
            // The same message type also goes to other windows; only messages marked for the main
            // window are handled here.
            if (!obj.ForMainWindow)
                return;

            this.busyIndicatorVM.Status = obj.Header;
            ClzBusyIndicatorMgr.ViewModel.IsIndeterminate = !obj.ShowProgress;
            // A progress update changes only the value and never opens or closes the indicator.
            if (obj.UpdateProgress)
            {
                ClzBusyIndicatorMgr.ViewModel.Progress = obj.Progress;
            }
            else
            {
                // The indicator opens only from Closed, with progress reset to 0. A not-busy
                // message closes it unless it is already closing or closed, so repeated messages
                // do not show or close it twice.
                if (obj.IsBusy && ClzBusyIndicatorMgr.State == SplashScreenState.Closed)
                {
                    ClzBusyIndicatorMgr.ViewModel.Progress = 0;
                    ClzBusyIndicatorMgr.Show(this);
                }
                else if (!obj.IsBusy)
                {
                    if (!(ClzBusyIndicatorMgr.State == SplashScreenState.Closing) && !(ClzBusyIndicatorMgr.State == SplashScreenState.Closed))
                    {
                        ClzBusyIndicatorMgr.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Shows the current status/user message in the status bar, it performs no action.
        /// </summary>
        /// <param name="action"></param>
        private void ReceiveUserMessage(UserMessage action)
        {
            // Stopping the pending timeout first gives each new message the full 5 seconds. An
            // empty message clears the text and leaves the timer stopped.
            if (_statusTimer != null)
            {
                _statusTimer.Enabled = false;
                _statusTimer.Stop();

                StatusMessageBlock.Text = action.Message;
                if (!String.IsNullOrEmpty(action.Message))
                {
                    //...tell it to update as well, coming from the UI
                    if (action.IncludeEventRefresh)
                    {
                        // Called only when the sender asks for an event refresh, before the
                        // timeout is restarted.
                        DBUtils.DoEvents();
                    }

                    if (_statusTimer != null)
                    {
                        _statusTimer.Start();
                    }
                }
            }
        }

        /// <summary>
        /// Used to position the passed VM to overlay the work area.
        /// </summary>
        /// <param name="obj"></param>
        private void OverlayDocumentScreen(OverlayDocumentScreenMessage obj)
        {
            // Puts the given control into the overlay area and uses its title as the window title.
            if (obj.UserControl != null)
            {
                OverlayScreenArea.Content = obj.UserControl;
                this.Title = obj.Title;
                bool isUpdOpen = false;
                // The editor label stays empty while the update control is visible, so the two do
                // not show at once.
                if (this.kjsUpdate != null)
                {
                    isUpdOpen = kjsUpdate.IsVisible;
                }

                if (!string.IsNullOrEmpty(obj.ShortTitle) && !isUpdOpen)
                {
                    EditorNameBlock.Text = "Editing: " + obj.ShortTitle;
                }
                else
                {
                    EditorNameBlock.Text = "";
                }
            }
            else
            {
                // With no control, the current overlay content and title stay, and only the editor
                // label is cleared.
                EditorNameBlock.Text = "";
            }
        }

        /// <summary>
        /// Times out to change the status bar message back to empty.
        /// </summary>
        private void _statusTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // System.Timers.Timer raises Elapsed on a thread-pool thread, so the text is cleared
            // through the Dispatcher.
            if (_statusTimer != null)
            {
                //...have to do, timers are not the UI thread, like animations, and throws an error saying not on the UI thread.
                this.Dispatcher.Invoke((Action)delegate ()
                {
                    // Checked again inside Invoke because Closing may set the timer to null
                    // between the outer check and the time the dispatcher runs this.
                    if (_statusTimer != null)
                    {
                        if (StatusMessageBlock != null)
                        {
                            StatusMessageBlock.Text = "";
                        }
                        _statusTimer.Stop();
                    }
                }, null);


                //...refresh the UI
                DBUtils.DoEvents();
            }
        }

        #region Form Control events

        /// <summary>
        /// Saves control settings before closing.
        /// </summary>
        private void MainFenvalixWindow_Closing(object sender, CancelEventArgs e)
        {
            // The normal placement is saved every time, so the constructor can restore it on the
            // next launch.
            Fenvalix.MainApp.Properties.Settings.Default.WindowTop = this.Top;
            Fenvalix.MainApp.Properties.Settings.Default.WindowLeft = this.Left;
            Fenvalix.MainApp.Properties.Settings.Default.WindowWidth = Width;
            Fenvalix.MainApp.Properties.Settings.Default.WindowHeight = Height;
            Fenvalix.MainApp.Properties.Settings.Default.WindowState = this.WindowState;
            // When maximized, the screen position of the client origin and the actual size go into
            // separate Max* settings as well.
            if (this.WindowState == WindowState.Maximized)
            {
                System.Windows.Point winShiftPoint = this.PointToScreen(new System.Windows.Point(0.0, 0.0));
                Fenvalix.MainApp.Properties.Settings.Default.MaxWindowTop = winShiftPoint.Y;
                Fenvalix.MainApp.Properties.Settings.Default.MaxWindowLeft = winShiftPoint.X;
                Fenvalix.MainApp.Properties.Settings.Default.MaxWindowWidth = ActualWidth;
                Fenvalix.MainApp.Properties.Settings.Default.MaxWindowHeight = ActualHeight;
            }
            // Settings are written to disk here, and only here in this class.
            Fenvalix.MainApp.Properties.Settings.Default.Save();
                        
            FenvalixMain.ReleaseMutex();

            // Disposed and set to null so that Dispose can later skip it.
            if (_UpdateService != null)
                _UpdateService.Dispose();
            _UpdateService = null;

            if (_statusTimer != null)
            {
                _statusTimer.Elapsed -= _statusTimer_Elapsed;
                _statusTimer.Dispose();
                _statusTimer = null;
            }

        }

        /// <summary>
        /// Kill off the other startup thing, setup the notifytimer
        /// </summary>
        private void MainFenvalixWindow_Loaded(object sender, RoutedEventArgs e)
        {
            // Runs once the window is shown: closes the App splash, creates the status timer, runs
            // the view model's startup actions and restores the saved window state.
            LogUtil.Log(string.Format($"MainFenvalixWindow Loaded,  kill splash, setup timer"), ELogPriority.Information);

            if (App.Current != null)
            {
                if (((App)App.Current).ClzSplashScrnMgr != null)
                {
                    // The splash is closed only if it is still showing or shown, and the reference
                    // is set to null so UpdateStatusChange skips it later.
                    if (((App)App.Current).ClzSplashScrnMgr.State == SplashScreenState.Showing
                        || ((App)App.Current).ClzSplashScrnMgr.State == SplashScreenState.Shown)
                    {
                        ((App)App.Current).ClzSplashScrnMgr.Close(true);
                        ((App)App.Current).ClzSplashScrnMgr = null;
                    }
                }
            }

            //...setup the pop up for timing messages
            _statusTimer = new System.Timers.Timer(5000); // Set up the timer with a 5-second interval
            // One-shot: each Elapsed clears the status once, and ReceiveUserMessage restarts the
            // timer for the next message.
            _statusTimer.AutoReset = false;
            _statusTimer.Elapsed += new ElapsedEventHandler(_statusTimer_Elapsed);

            ((MainViewModel)(this.DataContext)).PerformStartupActions();
            
            //...Restore Busy cursor
            Mouse.OverrideCursor = null;

            //... restore the windows size state
            this.WindowState = Properties.Settings.Default.WindowState;

            //...lets not reopen a minimized window...
            if (this.WindowState == WindowState.Minimized)
            {
                // A window saved while minimized is reopened in Normal state.
                Application.Current.MainWindow.WindowState = WindowState.Normal;
            }

            //...Restore window resize message interceptor
            var mainHandle = new WindowInteropHelper(this).Handle;
            // A window handle exists only once the window has been shown, so the hook is added
            // here rather than in the constructor.
            var windowHandle = HwndSource.FromHwnd(mainHandle);
            if (windowHandle != null)
                windowHandle.AddHook(new HwndSourceHook(HwndMessageHook));


        }
        #endregion
       
        /// <summary>
        /// Handles WM_EXITSIZEMOVE, which arrives once when the user finishes moving or resizing
        /// the window, not on each step; view models are told to check grid sizes through a string
        /// message. Other messages pass through unhandled.
        /// </summary>
        private IntPtr HwndMessageHook(IntPtr wnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg == WmExitSizeMove)
            {
                Messenger.Default.Send<string>("CHECK FOR SIZE CHANGE OF GRID");


                handled = true;
            }

            return IntPtr.Zero;
        }

        #region Update controls
        /// <summary>
        /// Checks setting for update form, displays it and does some checking to see if it should stay open or not.
        /// </summary>
        /// <param name="obj"></param>
        private void InitialViewDisplay(InitialDisplayMessage obj)
        {
            // There are three paths. With an update check wanted and Internet available, the check
            // starts and the mutex is kept until the update control hides. Without Internet, the
            // user is told and the mutex is released. With no check wanted, the mutex is released
            // at once. Later calls do nothing.
            if (((MainViewModel)(this.DataContext)).DoUpdateCheck && !_VersionUpdatePerformed)
            {
                LogUtil.Log($"MainWindow: Starting update check... with screen {obj.ScreenType.ToString()}", ELogPriority.Information);

                if (SystemInfo.IsInternetAvailable())
                {
                    kjsUpdate.StartUpdateCheck();
                    // Marks the check as a startup check, so UpdateStatusChange and
                    // KjsUpdate_UpdateReady set auto-hide delays and open details only for this
                    // case.
                    FenvalixGlobal.UpdateCheckAtStartup = true;
                    _VersionUpdatePerformed = true;
                }

                //...make it go away if no access to internet...
                else
                {
                    IFenvalixDialogService newDialog = new FenvalixDialogService(new
                        Common.ConfigService());

                    newDialog.ShowInfoMessage("Fenvalix is skipping the check for a program update.  No Internet access is currently available.",
                        "Network Issue", null);
                    // Sets a 5-second auto-hide in place of the 0 (no auto-hide) set at
                    // construction.
                    kjsUpdate.AutoHideDelaySeconds = 5;
                    FenvalixMain.ReleaseMutex();
                    _VersionUpdatePerformed = true;
                }

            }

            else if (!_VersionUpdatePerformed)
            {
                kjsUpdate.AutoHideDelaySeconds = 5;

                //...at this point we are hopefully free of worrying about other instances of the program starting/stopping...
                FenvalixMain.ReleaseMutex();
                _VersionUpdatePerformed = true;
            }



        }

        /// <summary>
        /// Each size change passes the new actual width to the view model, which may shorten or
        /// drop the title.
        /// </summary>
        private void MainFenvalixWindow_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            //...check contents for changing title to start without title...
            ((MainViewModel)(this.DataContext)).CheckTitleWidth(this.ActualWidth);
        }
        /// <summary>
        /// Returns the update service created at startup.
        /// </summary>
        /// <returns></returns>
        public UpdateService GetUpdateService()
        {
            // Null before the constructor reaches the update setup and after Closing or Dispose.
            return _UpdateService;
        }

        private void UpdateStatusChange(UpdateStatusMessage obj)
        {
            switch (obj.StatusType)
            {
                // Before the update proceeds, the splash is closed, the view model is marked as
                // shutting down for the update, and its closing logic runs with a new
                // CancelEventArgs. Its Cancel result is copied into obj.CancelAction.
                case UpdateStatusTypes.UpdateStarting:
                    if (App.Current != null)
                    {
                        if (((App)App.Current).ClzSplashScrnMgr != null)
                        {
                            if (((App)App.Current).ClzSplashScrnMgr.State == SplashScreenState.Showing
                                || ((App)App.Current).ClzSplashScrnMgr.State == SplashScreenState.Shown)
                            {
                                ((App)App.Current).ClzSplashScrnMgr.Close(true);
                                ((App)App.Current).ClzSplashScrnMgr = null;
                            }
                        }
                    }
                    ((MainViewModel)(this.DataContext)).IsShuttingDownForUpdate = true;
                    var e = new CancelEventArgs();
                    ((MainViewModel)(this.DataContext)).OnWindowClosing(this, e);
                    obj.CancelAction = e.Cancel;
                    break;
                case UpdateStatusTypes.UpToDate:
                    {
                        // Auto-hide delays are set only for startup checks; a check started later
                        // keeps whatever delay is already set.
                        if (Common.FenvalixGlobal.UpdateCheckAtStartup)
                        {
                            kjsUpdate.AutoHideDelaySeconds = 8;
                        }
                        break;
                    }
                case UpdateStatusTypes.CheckingError:   //error updating
                case UpdateStatusTypes.DownloadError:
                    {
                        if (Common.FenvalixGlobal.UpdateCheckAtStartup)
                        {
                            // On an error the details are opened and Button_Click is attached to
                            // the template's close button, which then sets a longer delay.
                            kjsUpdate.IsDetailsOpen = true;
                            (kjsUpdate.Template.FindName("PART_CloseButton", kjsUpdate) as Button).Click += Button_Click;
                            kjsUpdate.AutoHideDelaySeconds = 8;
                        }
                        break;
                    }
                case UpdateStatusTypes.OperationCancelled:  //user stopped a process
                    {
                        if (Common.FenvalixGlobal.UpdateCheckAtStartup)
                        {
                            kjsUpdate.AutoHideDelaySeconds = 3;
                        }
                        break;
                    }
            }
        }

        /// <summary>
        /// Details open automatically only for a startup check, and the close-button handler is
        /// attached each time an update becomes ready.
        /// </summary>
        private void KjsUpdate_UpdateReady(object sender, RoutedEventArgs e)
        {
            LogUtil.Log("KjsUpdate:  Update Ready, Details being opened.", ELogPriority.Information);

            // set property to false if not needed for manual updates...
            kjsUpdate.IsDetailsOpen = Common.FenvalixGlobal.UpdateCheckAtStartup;

            (kjsUpdate.Template.FindName("PART_CloseButton", kjsUpdate) as Button).Click += Button_Click;
        }
        /// <summary>
        /// The handler removes itself on its first run, so each attachment sets the 15-second delay
        /// once.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            (sender as Button).Click -= Button_Click;   //...remove handler
            kjsUpdate.AutoHideDelaySeconds = 15;
        }

        /// <summary>
        /// Only a change to hidden is handled: it is logged and the mutex kept by a startup update
        /// check is released.
        /// </summary>
        private void kjsUpdate_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (!(bool)e.NewValue)
            {
                LogUtil.Log("kjsUpdate Visible: {0}", ((bool)e.NewValue).ToString(), ELogPriority.Information);

                FenvalixMain.ReleaseMutex();

            }
        }

        private void kjsUpdate_Unloaded(object sender, RoutedEventArgs e)
        {
            LogUtil.Log("kjsUpdate Unloaded.", ELogPriority.Information);
        }

        #endregion

        #region IDisposable Support
        /// <summary>
        /// Set on the first Dispose call so that later calls do nothing.
        /// </summary>
        private bool disposedValue = false; // To detect redundant calls

        /// <summary>
        /// Repeats the cleanup done in Closing: timer, mutex release and update service. The null
        /// checks and the null assignment keep a second disposal of the update service from
        /// happening.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (_statusTimer != null)
                        _statusTimer.Dispose();

                    FenvalixMain.ReleaseMutex();

                    if (_UpdateService != null)
                        _UpdateService.Dispose();
                    _UpdateService = null;
                }


                disposedValue = true;
            }
        }
        /// <summary>
        /// Always calls Dispose(true), then tells the garbage collector not to run a finalizer for
        /// this object.
        /// </summary>
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }

}
