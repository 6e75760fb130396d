/*
 * Dialog that shows an incoming assertion target beside an existing similar one and records how
 * the user wants to resolve the duplicate. The constructor creates an ATMOverrideViewModel, sets
 * its two targets and type, then calls BuildATMList, which needs those three set first. Each
 * button sets AddNew and Overwrite, marks that an action was chosen, drops the grids and data
 * context, and hides the window. The caller reads the public flags afterwards. Closing the window
 * without pressing a button sets Cancelled instead.
 */
using DevExpress.Xpf.Core;
using System.Collections.Generic;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using System.Windows.Media;
using System.Windows;

namespace Fenvalix.DataService
{
    public partial class ATMOverrideView : ThemedWindow
    {
        /// <summary>
        /// Becomes true once any of the three buttons is pressed, so Window_Closing can tell a
        /// plain close from a choice.
        /// </summary>
        private bool _ActionWasSelected;

        public bool AddNew { get; set; }
        public bool Overwrite { get; set; }
        public bool SameForAll { get; set; }
        public bool Cancelled { get; set; }

        public ATMOverrideView(AssertedTargetModelVM newATM, AssertedTargetModelVM existingATM, EAssertionSubjType atmType)
        {

            this.InitializeComponent();

            this.DataContext = new ATMOverrideViewModel();
            ((ATMOverrideViewModel)this.DataContext).NewATM = newATM;
            ((ATMOverrideViewModel)this.DataContext).ExistingATM = existingATM;
            ((ATMOverrideViewModel)this.DataContext).ATMtype = atmType;
            ((ATMOverrideViewModel)this.DataContext).BuildATMList();
            // Types other than these three keep the title defined in XAML.
            switch (atmType)
            {
                case EAssertionSubjType.Event:
                    this.Title = "Event Duplication Warning";
                    break;
                case EAssertionSubjType.Family:
                    this.Title = "Family Duplication Warning";
                    break;
                case EAssertionSubjType.Group:
                    this.Title = "Group Duplication Warning";
                    break;
            }

            // The content is scaled by the global zoom and the window grows by the same factor so
            // the scaled content still fits; at a zoom of 1.5 a 400-wide window becomes 600.
            var zoomScale = FenvalixGlobal.ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
            this.Height *= zoomScale;
            this.Width *= zoomScale;

        }

        private void overwriteBtn_Click(object sender, RoutedEventArgs e)
        {
            // Overwrite sets both AddNew and Overwrite; adding alongside sets only AddNew; not
            // adding clears both.
            this.AddNew = true;
            this.Overwrite = true;
            this._ActionWasSelected = true;
            this.newGrid = null;
            this.existGrid = null;
            this.DataContext = null;
            this.Hide();
        }

        private void addAddtlBtn_Click(object sender, RoutedEventArgs e)
        {
            this.AddNew = true;
            this.Overwrite = false;
            this._ActionWasSelected = true;
            this.newGrid = null;
            this.existGrid = null;
            this.DataContext = null;
            this.Hide();
        }

        private void doNotAddBtn_Click(object sender, RoutedEventArgs e)
        {
            this.AddNew = false;
            this.Overwrite = false;
            this._ActionWasSelected = true;
            this.newGrid = null;
            this.existGrid = null;
            this.DataContext = null;
            this.Hide();
        }

        private void chkSameALL_Click(object sender, RoutedEventArgs e)
        {
            // An indeterminate checkbox state counts as unchecked.
            this.SameForAll = this.chkSameALL.IsChecked.GetValueOrDefault();
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (!this._ActionWasSelected)
                this.Cancelled = true;
        }
    }
}
