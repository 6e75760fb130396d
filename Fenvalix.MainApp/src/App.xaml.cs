/*
 * Starts the WPF application: OnStartup first carries settings forward from an earlier version
 * when flagged, then works out the main window's rectangle from saved user settings, falling back
 * to a 50-pixel inset of the primary screen. It centres a splash screen over that rectangle,
 * registers the custom DevExpress themes, hooks unhandled-exception handlers to a dialog service,
 * logs the command-line arguments and shows MainWindow. If reading or saving the settings throws,
 * it tries to clear the user config, tells the user, releases the FenvalixMain mutex and shuts
 * down before any window is created.
 */
using System;
using System.Windows;
using Fenvalix.Common;
using System.IO;
using System.Windows.Controls;
using DevExpress.Xpf.Core;
using DevExpress.Mvvm;
using System.Windows.Threading;
using Fenvalix.DataService;
using System.CodeDom.Compiler;
using Fenvalix.Models;
using System.Linq;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        /// <summary>
        /// A new splash screen is created and shown only when this is still null, so a manager
        /// already assigned here is kept as is.
        /// </summary>
        public SplashScreenManager ClzSplashScrnMgr { get; set; }

        /// <summary>
        /// Created in SetupExceptionHandling and shared by both unhandled-exception handlers.
        /// </summary>
        IFenvalixDialogService dialogSvc;

        public double ZoomScale { get; set; } = 1;

        protected override void OnStartup(StartupEventArgs e)
        {
            // Overrides the default tooltip duration for every UIElement; this runs before any
            // window exists so all elements pick it up.
            System.Windows.Controls.ToolTipService.ShowDurationProperty.OverrideMetadata(
                typeof(UIElement),
                new FrameworkPropertyMetadata(FenvalixMain.DefaultToolTipDuration));
            // The stored flag is copied out and then cleared, so FenvalixMain sees true only on
            // the run after it was set; the false is persisted by the Save further down.
            FenvalixMain.InitialDisplay = Fenvalix.MainApp.Properties.Settings.Default.InitialDisplay;
            Fenvalix.MainApp.Properties.Settings.Default.InitialDisplay = false;
            // Runs before the window settings are read, so those reads see values upgraded from a
            // previous version's config.
            ApplicationUpdateCheck();

            // Defaults inset the window 50 pixels on each side, e.g. a 1920x1080 primary screen
            // gives (50,50) with size 1820x980.
            double windowTop = 50;
            double windowLeft = 50;
            double windowWidth = SystemParameters.PrimaryScreenWidth - 100;
            double windowHeight = SystemParameters.PrimaryScreenHeight - 100;
            WindowState windowState = Fenvalix.MainApp.Properties.Settings.Default.WindowState;
            try
            {
                // Each stored value is used only when positive; otherwise the default is written
                // back to settings, so a stored left of 0 becomes 50.
                if (Fenvalix.MainApp.Properties.Settings.Default.WindowTop > 0)
                {
                    windowTop = Fenvalix.MainApp.Properties.Settings.Default.WindowTop;
                }
                else
                {
                    Fenvalix.MainApp.Properties.Settings.Default.WindowTop = windowTop;
                }
                if (Fenvalix.MainApp.Properties.Settings.Default.WindowLeft > 0)
                {
                    windowLeft = Fenvalix.MainApp.Properties.Settings.Default.WindowLeft;
                }
                else
                {
                    Fenvalix.MainApp.Properties.Settings.Default.WindowLeft = windowLeft;
                }
                if (Fenvalix.MainApp.Properties.Settings.Default.WindowWidth > 0)
                {
                    windowWidth = Fenvalix.MainApp.Properties.Settings.Default.WindowWidth;
                }
                else
                {
                    Fenvalix.MainApp.Properties.Settings.Default.WindowWidth = windowWidth;
                }
                if (Fenvalix.MainApp.Properties.Settings.Default.WindowHeight > 0)
                {
                    windowHeight = Fenvalix.MainApp.Properties.Settings.Default.WindowHeight;
                }
                else
                {
                    Fenvalix.MainApp.Properties.Settings.Default.WindowHeight = windowHeight;
                }
                // Persists the written-back defaults and the cleared InitialDisplay; a corrupt
                // config makes these reads or this save throw into the catch below.
                Fenvalix.MainApp.Properties.Settings.Default.Save();
            }
            catch (Exception)
            {
                // The returned bool only picks which message is shown; the app then releases the
                // mutex and shuts down explicitly, and the return skips window creation.
                bool fenvalixConfigReset = SystemInfo.ClearFenvalixUserConfig();
                if (fenvalixConfigReset == true)
                {
                    MessageBox.Show("Fenvalix's user configuration file was corrupt, and reset.  Restart Fenvalix.");
                }
                else
                {
                    MessageBox.Show("The Fenvalix user.config file is corrupt.  Contact Fenvalix Support for further instructions on how to recover.");
                }

                FenvalixMain.ReleaseMutex();
                Current.ShutdownMode = ShutdownMode.OnExplicitShutdown;
                Current.Shutdown();
                return;
            }

            // A maximized window uses the Max* settings; left and top are taken even when zero or
            // negative, while height and width replace the defaults only when positive.
            if (windowState == WindowState.Maximized)
            {
                windowLeft = Fenvalix.MainApp.Properties.Settings.Default.MaxWindowLeft;
                windowTop = Fenvalix.MainApp.Properties.Settings.Default.MaxWindowTop;
                if (Fenvalix.MainApp.Properties.Settings.Default.MaxWindowHeight > 0)
                {
                    windowHeight = Fenvalix.MainApp.Properties.Settings.Default.MaxWindowHeight;
                }
                if (Fenvalix.MainApp.Properties.Settings.Default.MaxWindowWidth > 0)
                {
                    windowWidth = Fenvalix.MainApp.Properties.Settings.Default.MaxWindowWidth;
                }
            }

            // Only positions past the right or bottom of the virtual screen are pulled back to 0,
            // e.g. a left of 4000 on a 3840-wide desktop; the reset values are not saved here.
            if (windowLeft > SystemParameters.VirtualScreenWidth)
            {
                Fenvalix.MainApp.Properties.Settings.Default.WindowLeft = 0;
                windowLeft = 0;
            }
            if (windowTop > SystemParameters.VirtualScreenHeight)
            {
                Fenvalix.MainApp.Properties.Settings.Default.WindowTop = 0;
                windowTop = 0;
            }

            // The splash is capped at 600x400 and centred on the window, e.g. window
            // (50,50,1820,980) gives top 50+490-200=340 and left 50+910-300=660.
            double SplashWidth = Math.Min(windowWidth, 600);
            double SplashHeight = Math.Min(windowHeight, 400);
            double SplashTop = windowTop + windowHeight / 2 - SplashHeight / 2;
            double SplashLeft = windowLeft + windowWidth / 2 - SplashWidth / 2;

            if (ClzSplashScrnMgr == null)
            {
                ClzSplashScrnMgr = SplashScreenManager.Create(
                    () => new FenvalixSplashScreen() { Left = SplashLeft, Top = SplashTop },
                    new DXSplashScreenViewModel { IsIndeterminate = true, Title = "Splash Screen", Subtitle = "Fenvalix by Example Software" });

                // Manual startup location keeps the Left and Top set in the factory lambda, and
                // InputBlockMode.None leaves input unblocked while it shows.
                ClzSplashScrnMgr.Show(null, WindowStartupLocation.Manual, false, InputBlockMode.None, 700);
            }
            // Themes are registered by name and assembly before the application theme name is
            // updated below.
            Theme.RegisterTheme(new Theme("FenvalixTheme1") { AssemblyName = "DevExpress.Xpf.Themes.FenvalixTheme1.v26.1" });
            Theme.RegisterTheme(new Theme("FenvalixThemeO19Black") { AssemblyName = "DevExpress.Xpf.Themes.FenvalixThemeO19Black.v26.1" });
            Theme.RegisterTheme(new Theme("FenvalixThemeO19DG") { AssemblyName = "DevExpress.Xpf.Themes.FenvalixThemeO19DG.v26.1" });
            Theme.RegisterTheme(new Theme("FenvalixThemeO19HC") { AssemblyName = "DevExpress.Xpf.Themes.FenvalixThemeO19HC.v26.1" });
            Theme.RegisterTheme(new Theme("FenvalixThemeVS19Blue") { AssemblyName = "DevExpress.Xpf.Themes.FenvalixThemeVS19Blue.v26.1" });
            Theme.RegisterTheme(new Theme("FenvalixWinLight") { AssemblyName = "DevExpress.Xpf.Themes.FenvalixWinLight.v26.1" });
            Theme.RegisterTheme(new Theme("FenvalixWinDark") { AssemblyName = "DevExpress.Xpf.Themes.FenvalixWinDark.v26.1" });
            Theme.RegisterTheme(new Theme("FenvalixThemeWin11Light") { AssemblyName = "DevExpress.Xpf.Themes.FenvalixThemeWin11Light.v26.1" });
            Theme.RegisterTheme(new Theme("FenvalixThemeWin11Dark") { AssemblyName = "DevExpress.Xpf.Themes.FenvalixThemeWin11Dark.v26.1" });

            base.OnStartup(e);

            ApplicationThemeHelper.UpdateApplicationThemeName();
            DevExpress.Xpf.Core.ThemedWindow.RoundCorners = true;

            // Handlers are attached only here, so exceptions thrown earlier in startup do not
            // reach the dialog service.
            SetupExceptionHandling();

            MainWindow mw = new MainWindow();
            // Element 0 is the program path, so strArgs[1] is the first user argument; it is the
            // only one passed on, and any others are just logged.
            string[] strArgs = Environment.GetCommandLineArgs();
            if (strArgs != null && strArgs.Length > 0)
            {
                for (int i = 0; i < strArgs.Length; i++)
                {
                    LogUtil.Log(string.Format("app arg[{0}]:  {1}", i, strArgs[i]), ELogPriority.Information);
                }
            }
            if (strArgs.Length > 1)
            {
                FenvalixMain.CommandParameter = strArgs[1];  // this feels like a hack, but apparently, OnStart is called before argument is read
            }
            // MainWindow is assigned before Show so the application treats this window as its main
            // window.
            MainWindow = mw;
            LogUtil.Log("Main Window .Show", ELogPriority.Information);
            mw.Show();

        }

        private void SetupExceptionHandling()
        {
            // The DispatcherUnhandledException handler leaves e.Handled unset, so WPF still treats
            // the exception as unhandled after the message is shown.
            dialogSvc = new FenvalixDialogService(null);
            AppDomain.CurrentDomain.UnhandledException += (s, e) =>
                        dialogSvc.ShowUnhandledExceptionMessage((Exception)e.ExceptionObject);
            DispatcherUnhandledException += (s, e) =>
                        dialogSvc.ShowUnhandledExceptionMessage(e.Exception);
        }

        private void Application_Startup(object sender, StartupEventArgs e)
        {
        }

        /// <summary>
        /// Fenvalix User settings are stored in a per-version config folder.  This method checks if
        /// the application has been upgraded and loads the previous version settings of
        /// Properties.Settings, and then erases the old version.
        /// </summary>
        private void ApplicationUpdateCheck()
        {
            // When the flag is true, Upgrade copies the previous version's values, and the flag is
            // cleared and saved so this runs once. Obsolete version folders are deleted
            // afterwards.
            if (Fenvalix.MainApp.Properties.Settings.Default.UpdateRequired == true)
            {
                Fenvalix.MainApp.Properties.Settings.Default.Upgrade();
                Fenvalix.MainApp.Properties.Settings.Default.UpdateRequired = false;
                Fenvalix.MainApp.Properties.Settings.Default.Save();
                CleanupObsoleteSettings();
            }
        }

        /// <summary>
        /// Deletes the previous config folder.  The overall config folder is the structure
        /// 
        /// user.config location:  ...\AppData\Local\&lt;company&gt;\Fenvalix.exe_Url_&lt;hash&gt;\&lt;version&gt;\user.config
        /// 
        /// Where the numbers at the end represent the current version number.  Fenvalix settings are
        /// saved in config folders for each application version in this structure.  When a new
        /// application version upgrade occurs, we want to erase the old version folder.
        /// </summary>
        private void CleanupObsoleteSettings()
        {
            try
            {
                // Folder names are compared with this full version string; every sibling folder
                // whose name differs is deleted recursively.
                string appVer = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();

                string localConfig = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.PerUserRoamingAndLocal).FilePath;
                string roamingConfig = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.PerUserRoaming).FilePath;

                if (!string.IsNullOrEmpty(localConfig) && File.Exists(localConfig))
                {
                    DirectoryInfo directory = new DirectoryInfo(Path.GetFullPath(Path.Combine(localConfig, @"..\..\")));
                    foreach (DirectoryInfo dirInfo in directory.GetDirectories())
                        if (dirInfo.Name != appVer)
                            dirInfo.Delete(true);
                }
                // The roaming branch checks that the config's directory exists rather than the
                // file itself.
                if (!string.IsNullOrEmpty(roamingConfig) && Directory.Exists(Path.GetDirectoryName(roamingConfig)))
                {
                    DirectoryInfo directory = new DirectoryInfo(Path.GetFullPath(Path.Combine(roamingConfig, @"..\..\")));
                    foreach (DirectoryInfo dirInfo in directory.GetDirectories())
                        if (dirInfo.Name != appVer)
                            dirInfo.Delete(true);
                }
            }
            catch (Exception)
            {
                // Any IO or configuration error is rethrown; ApplicationUpdateCheck is called
                // outside OnStartup's try, so it leaves OnStartup uncaught.
                throw;
            }
        }
    }
}
