/*
 * A themed modal picker shown when a type value cannot be matched in Legacy. The caller passes the
 * type name, the unmatched value and the candidate list to ShowModal, which fills the bound
 * properties, raises PropertyChanged for each one and then blocks in ShowDialog. The user chooses
 * to map the value to a listed type, add a new type or skip it, and that choice becomes Action:
 * the selected type's ID, -1 for add or -2 for skip, with ExtTypeName holding the chosen type's
 * name. The caller reads these after ShowModal returns.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using DevExpress.Xpf.Core;
using Fenvalix.Common;
using System.Windows.Input;

namespace Fenvalix.Common
{
    /// <summary>
    /// Interaction logic for EventTypeSelectionView.xaml
    /// </summary>
    public partial class EventTypeSelectionView : ThemedWindow, INotifyPropertyChanged
    {
        /// <summary>
        /// Set only when a listed type is picked; otherwise it keeps its earlier value, which is
        /// null on a fresh window.
        /// </summary>
        private string mExtTypeName;
       
        public EventTypeSelectionView()
        {
            this.InitializeComponent();

            #region Font scaling
            // The content is scaled, and the window size is multiplied by the same factor so the
            // scaled content still fits; a zoom of 1.25 turns a 400 by 300 window into 500 by 375.
            double zoomScale = FenvalixGlobal.ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
            this.Height *= zoomScale; this.Width *= zoomScale;
            #endregion
        }

        public void ShowModal(string tname, string tvalue, List<IndexedNameListItem> atypeList)
        {
            // Fix the cursor if this is called fromv LegacyExtractor
            Mouse.OverrideCursor = null;

            this.TypeName = tname;
            OnPropertyChanged("TypeName");

            this.TypeValue = tvalue;
            OnPropertyChanged("TypeValue");

            // Every showing starts in map-to-selected-type mode, whatever was chosen on an earlier
            // showing.
            this.EventActions = EEventActions.UseSelectedEvent;
            OnPropertyChanged("EventActions");

            this.TypeList = atypeList;
            OnPropertyChanged("TypeList");

            this.MessageLabelText = string.Format("The {0} type: '{1}' cound not be found in Legacy.", this.TypeName, this.TypeValue);
            OnPropertyChanged("MessageLabelText");

            this.UseForAllText = string.Format("Use for all future events from Fenvalix (type {0})", this.TypeValue);
            OnPropertyChanged("UseForAllText");

            this.Title = string.Format("{0} Type Picker", this.TypeName);
            OnPropertyChanged("Title");

            this.ShowDialog();
        }

        public string TypeName { get; set; }

        public string TypeValue { get; set; }

        public EEventActions EventActions { get; set; }

        /// <summary>
        /// Result code for the caller: the selected type's ID, -1 to add the type or -2 to skip it.
        /// </summary>
        public int Action { get; set; }

        public bool UseForAll { get; set; }

        public string UseForAllText { get; set; }

        public string ExtTypeName { get { return mExtTypeName; }  }

        public List<IndexedNameListItem> TypeList { get; set; }

        public IndexedNameListItem SelectedType { get; set; }

        public string MessageLabelText { get; set; } = "Message Label Text";

        /// <summary>
        /// Runs on any close, including the title bar, so closing commits the current EventActions
        /// choice just as OK does. In map mode with nothing selected, the close is cancelled and
        /// the window stays open.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            switch (this.EventActions)
            {
                case EEventActions.UseSelectedEvent:
                    if (this.SelectedType == null)
                    {
                        MessageBox.Show("No Legacy type was selected.", "Incomplete Selection", MessageBoxButton.OK, MessageBoxImage.Information);
                        e.Cancel = true;
                        this.DialogResult = null;
                    }
                    else { this.Action = (int)this.SelectedType.ID; mExtTypeName = this.SelectedType.Name; this.DialogResult = true; }
                    break;

                case EEventActions.AddEvent:
                    this.Action = -1; this.DialogResult = true;
                    break;

                case EEventActions.SkipEvent:
                    this.Action = -2; this.DialogResult = true;
                    break;
            }
        }

        /// <summary>
        /// Uses the same mapping as Window_Closing, so keep both switches in step when an
        /// EEventActions value is added. With no selection in map mode it returns before setting a
        /// result.
        /// </summary>
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            switch (this.EventActions)
            {
                case EEventActions.UseSelectedEvent:
                    if (this.SelectedType == null)
                    {
                        MessageBox.Show("No Legacy type was selected.", "Incomplete Selection", MessageBoxButton.OK, MessageBoxImage.Information);
                        this.DialogResult = null;
                        return;
                    }
                    else { this.Action = (int)this.SelectedType.ID; mExtTypeName = this.SelectedType.Name; this.DialogResult = true; this.Hide(); }
                    break;

                case EEventActions.AddEvent:
                    this.Action = -1; this.DialogResult = true; this.Hide();
                    break;

                case EEventActions.SkipEvent:
                    this.Action = -2; this.DialogResult = true; this.Hide();
                    break;
            }
        }

        #region INotifyPropertyChanged Support

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The auto-properties raise nothing themselves, so bindings refresh only through the
        /// explicit calls made in ShowModal.
        /// </summary>
        public void OnPropertyChanged(string caller = null)
        {
            if (PropertyChanged != null) PropertyChanged(this, new PropertyChangedEventArgs(caller));
        }

        #endregion

    }
}
