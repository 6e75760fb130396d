/*
 * Hosts the merge/clone wizard window, scaling it by the application zoom, handing the id set and
 * data type to the view model, and reacting to the wizard control's Next, Finish and Cancel
 * events. Setup must run first, because Finish passes the IdSet and DataType it stored back into
 * PerformMerge. A shared actionInProgress flag makes every handler cancel its event while the flag
 * is set. After Finish, RecordID and DisplayRecord carry the outcome for the caller.
 */
using System.Collections.Generic;
using System.Windows.Controls;
using DevExpress.Xpf.Controls;
using System.ComponentModel;
using DevExpress.Xpf.Core;
using System.Windows;
using System.Windows.Media;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for MergeWizardView.xaml
    /// </summary>
    public partial class MergeWizardView : DevExpress.Xpf.Core.ThemedWindow
    {
        #region Initialization
        public ENavigation_Class DataType { get; set; }
        public EEditMode CurrentOp { get; set; }

        public List<long> IdSet { get; set; }
        public long RecordID { get; set; }
        public bool DisplayRecord { get; set; }

        public MergeWizardView()
        {
            InitializeComponent();

            // These defaults hold until PerformMerge runs.
            RecordID = 0;
            DisplayRecord = true;

            CurrentOp = EEditMode.Update;

            // Get zoom ratio from main app.
            double zoomRatio = ((App)Application.Current).ZoomScale;
            // Apply zoom transform to latest display
            ((FrameworkElement)this.Content).LayoutTransform = new ScaleTransform(zoomRatio, zoomRatio);
            // The window size is multiplied as well so the scaled content still fits, e.g. 600x400
            // at zoom 1.25 becomes 750x500.
            this.Height = this.Height * zoomRatio;
            this.Width = this.Width * zoomRatio;
            LogUtil.Log("Merge/Clone Wizard View Initiated.", ELogPriority.Information);
        }

        // Used to identify panel involved in merge/clone wizard                       
        public bool Setup(List<long> idset, ENavigation_Class dataType)
        {
            IdSet = idset;
            DataType = dataType;
            // Clears any flag left set by an earlier Finish or Cancel, so this window's wizard
            // events are accepted again.
            actionInProgress = false;

            return ((MergeWizardViewModel)DataContext).SetupMerge(idset, dataType);
        }

        /// <summary>
        /// Returns the id reported by the view model on success and 0 on failure. A failure also
        /// zeroes RecordID and clears DisplayRecord. Pages is set to null on both paths.
        /// </summary>
        public long PerformMerge(List<long> idset, ENavigation_Class dataType)
        {
            bool display;
            long retID;

            if (((MergeWizardViewModel)DataContext).PerformMerge(idset, dataType, out display, out retID))
            {
                // Release the events hooked to selection pages.
                ((MergeWizardViewModel)DataContext).Pages = null;

                DisplayRecord = display;
                return retID;
            }
            else
            {
                // Release the events hooked to selection pages.
                ((MergeWizardViewModel)DataContext).Pages = null;

                RecordID = 0;
                DisplayRecord = false;

                return 0;
            }
        }


        #endregion

        #region UIEvents

        /// <summary>
        /// Next clears this flag on return, while Finish and Cancel leave it set, so only Setup
        /// re-enables the handlers after either of those.
        /// </summary>
        bool actionInProgress = false;
        private void mergeWizardCtrl_Next(object sender, CancelEventArgs e)
        {
            if(actionInProgress)
            {
                // A cancelled event stops the wizard from acting on this click.
                e.Cancel = true;
                return;
            }
            
            actionInProgress = true;

            if (mergeWizardCtrl.SelectedItem != null)
            {
                // Process page from selection to review.
                if (((MergeWizardPageModel)mergeWizardCtrl.SelectedItem).Title == "Selection Page")
                {
                    ((MergeWizardViewModel)DataContext).SelectionProcessing();
                }
            }
            actionInProgress = false;
        }

        private void mergeWizardCtrl_Finish(object sender, CancelEventArgs e)
        {
            if (actionInProgress)
            {
                e.Cancel = true;
                return;
            }
            actionInProgress = true;
            

            // Finish repeats the selection step, so finishing straight from the selection page
            // still processes its choices before merging.
            if (mergeWizardCtrl.SelectedItem != null)              
            {
                // Process page from selection to review.
                if (((MergeWizardPageModel)mergeWizardCtrl.SelectedItem).Title == "Selection Page")
                {
                    ((MergeWizardViewModel)DataContext).SelectionProcessing();
                }
            }

            // On failure PerformMerge has already zeroed RecordID, and this assignment stores 0
            // again.
            RecordID = PerformMerge(IdSet, DataType);   //  would call the merge method in context View Model

            ((MergeWizardViewModel)DataContext).Cleanup();
        }

        private void mergeWizardCtrl_Cancel(object sender, CancelEventArgs e)
        {
            if (actionInProgress)
            {
                e.Cancel = true;
                return;
            }

            // Release the events hooked to selection pages.
            ((MergeWizardViewModel)DataContext).Cleanup();

            // Set after Cleanup and never cleared here, so any later wizard event on this window
            // is cancelled until Setup runs.
            actionInProgress = true;
        }

        #endregion
    }
}
