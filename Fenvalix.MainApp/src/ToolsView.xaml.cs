/*
 * Hosts the maintenance tools. The view model builds a fixed, ordered list of tool views and one
 * command per tool, and each command navigates to its entry in that list. The view listens on the
 * default messenger for navigation messages and puts the message's view in its content frame only
 * when the view type is in that list; other navigations are ignored. A plain string message
 * reading "APPLICATION CLOSING" removes both of the view's subscriptions. The view model also
 * reacts to database path changes by enabling or disabling two of the tool views.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for ToolsView.xaml
    /// </summary>
    public partial class ToolsView : UserControl
    {
        /*
         * ToolsView - Maintenance tasks with a specialized UI.
        */
        public ToolsView()
        {
            InitializeComponent();

            // Every NavigateHomeMessage reaches this handler, including those meant for other
            // hosts; ShowToolControl filters them by view type.
            Messenger.Default.Register<NavigateHomeMessage>(this, (action) =>
            {
                ShowToolControl(action);
            });

            // Every string broadcast on the default messenger reaches this handler, but only the
            // closing text has any effect.
            Messenger.Default.Register<string>(this, (action) => this.MsgMonitor(action));
        }

        void ShowToolControl(NavigateHomeMessage nm)
        {
            // A linear search of the view model's SupportedViews by ViewType, reached through the
            // DataContext cast to ToolsViewModel. The frame content is set once, on the first
            // match, and stays unchanged when no entry matches.
            for (int i = 0; i < ((ToolsViewModel)this.DataContext).SupportedViews.Count; i++)
            {
                if (nm.ViewType == ((ToolsViewModel)this.DataContext).SupportedViews[i].ViewType)
                {
                    ToolContentFrame.Content = nm.View;
                    return;
                }
            }
        }

        private void MsgMonitor(string msg)
        {
            if (msg == "APPLICATION CLOSING")
            {
                this.ShuttingDown();
            }
        }

        /// <summary>
        /// Drops both registrations made in the constructor, so the messenger stops delivering
        /// navigation and string messages to this view.
        /// </summary>
        private void ShuttingDown()
        {
            Messenger.Default.Unregister<NavigateHomeMessage>(this);
            Messenger.Default.Unregister<string>(this);
        }
    }

    /// <summary>
    /// Owns the tool list and the tool commands; the view reads SupportedViews through its
    /// DataContext to decide which navigations it displays.
    /// </summary>
    public class ToolsViewModel : FenvalixPanelViewModel
    {
        /*
         * ViewModel binding for ToolsView
        */

        private IDataService _DataService;
        private IFenvalixDialogService _DialogService;
        private IConfigService _ConfigService;

        #region *** Properties

        /// <summary>
        /// The numeric values are used as indexes into SupportedViews, so they must follow the
        /// order of its initializer. For example, UpdateCheck = 5 selects the sixth entry,
        /// UpdateToolView. Reordering either one sends commands to the wrong tool, and it can break
        /// the UpdateToolView cast in ExecuteUpdateCheck.
        /// </summary>
        private enum EClzToolTypes
        {
            BackupRecovery=0, 
            ListEditor=1, 
            EvtLocEditor=2, 
            MediaLinks=3, 
            DataCleanup=4, 
            UpdateCheck=5,
            LicenseInfo=6
        }

        /// <summary>
        /// Holds seven entries, in the same order as EClzToolTypes. The commands index into it, and
        /// ToolsView.ShowToolControl matches incoming view types against it.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<Fenvalix.Common.ViewVM> SupportedViews { get; set; }

        public DelegateCommand BackupToolCommand { get; set; }

        public DelegateCommand ListEditToolCommand { get; set; }

        public DelegateCommand EvtLocEditToolCommand { get; set; }

        public DelegateCommand MediaLocationToolCommand { get; set; }

        public DelegateCommand DataCleanupCommand { get; set; }

        public DelegateCommand MostRecentFilesToolCommand { get; set; }

        public DelegateCommand LicenseInfoCommand { get; set; }

        public DelegateCommand UpdateCheckCommand { get; set; }

        #endregion


        #region *** Constructors

        public ToolsViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;

            //Tool commands for the Tools menu
            this.BackupToolCommand = new DelegateCommand(this.ExecuteBackupTool, this.CanBackupToolCommand);
            // Each command pairs an Execute method, which navigates to one SupportedViews entry,
            // with a Can method. The list editor, event location editor, media and data cleanup
            // tools are enabled only while the data service reports the database ready. The
            // backup, license and update tools are always enabled.
            this.ListEditToolCommand = new DelegateCommand(this.ExecuteListEditTool, this.CanListEditToolCommand);
            this.EvtLocEditToolCommand = new DelegateCommand(this.ExecuteEvtLocEditTool, this.CanEvtLocEditToolCommand);
            this.MediaLocationToolCommand = new DelegateCommand(this.ExecuteMediaLocationTool, this.CanMediaLocationToolCommand);
            this.DataCleanupCommand = new DelegateCommand(this.ExecuteDataCleanup, this.CanDataCleanupCommand);
            this.LicenseInfoCommand = new DelegateCommand(this.ExecuteLicenseInfo, this.CanLicenseInfoCommand);
            this.UpdateCheckCommand = new DelegateCommand(this.ExecuteUpdateCheck, this.CanUpdateCheckCommand);

            //the list of tool views
            this.SupportedViews = new System.Collections.ObjectModel.ObservableCollection<ViewVM>()
            {
                new ViewVM() { ViewDisplay = "BackupToolView", ViewType = typeof(BackupToolView), ViewModelType=typeof(BackupViewModel), UseHomeMsgType = true },
                new ViewVM() { ViewDisplay = "ListEditorToolView", ViewType = typeof(ListEditorToolView), ViewModelType=typeof(ListEditorToolViewModel), UseHomeMsgType = true },
                new ViewVM() { ViewDisplay = "EventLocationEditorView", ViewType = typeof(EventLocationEditorView), ViewModelType=typeof(EventLocationEditorViewModel), UseHomeMsgType = true },
                new ViewVM() { ViewDisplay = "MediaToolView", ViewType = typeof(MediaToolView), ViewModelType=typeof(MediaToolViewModel), UseHomeMsgType = true },
                new ViewVM() { ViewDisplay = "DataCleanupToolView", ViewType = typeof(DataCleanupToolView), ViewModelType=typeof(DataCleanupToolViewModel), UseHomeMsgType = true },
                new ViewVM() { ViewDisplay = "UpdateToolView", ViewType = typeof(UpdateToolView), ViewModelType=typeof(UpdateToolViewModel), UseHomeMsgType = true },
                new ViewVM() { ViewDisplay = "LicenseInfoView", ViewType = typeof(LicenseInfoView), ViewModelType=typeof(LicenseInfoViewModel), UseHomeMsgType = true },
             };

            // Specify how to respond to a change in the database connection
            Messenger.Default.Register<DbPathChangeMessage>(this, this.DbPathChange);
        }

        #endregion


        #region *** Tool commands

        private bool CanUpdateCheckCommand()
        {
            return true;
        }

        /// <summary>
        /// View is read only after NavigateExecute and cast to UpdateToolView. The cast holds only
        /// while the UpdateCheck index points at the UpdateToolView entry. UpdateCheck then sets up
        /// the update service and redraws the status.
        /// </summary>
        private void ExecuteUpdateCheck()
        {
            //go to tool
            this.SupportedViews[(int)EClzToolTypes.UpdateCheck].NavigateExecute();

            //check for updates
            ((UpdateToolView)this.SupportedViews[(int)EClzToolTypes.UpdateCheck].View).UpdateCheck();
        }

        private bool CanLicenseInfoCommand()
        {
            return true;
        }

        private void ExecuteLicenseInfo()
        {
            this.SupportedViews[(int)EClzToolTypes.LicenseInfo].NavigateExecute();
        }


        private bool CanDataCleanupCommand()
        {
            // The same readiness test gates the list editor, event location and media tools.
            return _DataService.FenvalixDBReady();
        }

        private void ExecuteDataCleanup()
        {
            this.SupportedViews[(int)EClzToolTypes.DataCleanup].NavigateExecute();
        }

        private bool CanBackupToolCommand()
        {
            return true;
        }

        private void ExecuteBackupTool()
        {
            this.SupportedViews[(int)EClzToolTypes.BackupRecovery].NavigateExecute();
        }

        private bool CanOtherSurnamesRegenCommand()
        {
            return true;
        }

        private bool CanMediaLocationToolCommand()
        {
            return _DataService.FenvalixDBReady();
        }

        private void ExecuteMediaLocationTool()
        {
            this.SupportedViews[(int)EClzToolTypes.MediaLinks].NavigateExecute();
        }

        private bool CanListEditToolCommand()
        {
            return _DataService.FenvalixDBReady();
        }

        private void ExecuteListEditTool()
        {
            this.SupportedViews[(int)EClzToolTypes.ListEditor].NavigateExecute();
        }

        private bool CanEvtLocEditToolCommand()
        {
            return _DataService.FenvalixDBReady();
        }

        private void ExecuteEvtLocEditTool()
        {
            this.SupportedViews[(int)EClzToolTypes.EvtLocEditor].NavigateExecute();
        }

        #endregion


        #region *** Message processing

        /// <summary>
        /// Matches entries by their ViewDisplay text, so renaming those strings silently stops this
        /// update. An empty or null path disables the list editor and media views, and any other
        /// path enables them.
        /// </summary>
        private void DbPathChange(DbPathChangeMessage obj)
        {
            foreach (ViewVM vm in this.SupportedViews)
            {
                if (vm.ViewDisplay == "ListEditorToolView" || vm.ViewDisplay == "MediaToolView")
                {
                    // Entries whose View is still null are skipped, so their enabled state is not
                    // set by this message.
                    if (vm.View != null)
                    {
                        vm.View.IsEnabled = !String.IsNullOrEmpty(obj.DbPath);
                    }
                }
            }
        }

        #endregion
    }
}
