/*
 * Lets the user pick which persons belong to a family, event or group. The target class given to
 * the constructor sets the title and header text, and for families it also shows the relation
 * column and widens the window. SupportingExportWindow decides whether DataContext is treated as
 * an ExtTransferViewModel or a SidePanelViewModel, so it must be set before the window loads. On
 * load the grid selection is filled from each item's GetATMStatus, and OK passes every item's
 * selected state back through ApplyManagementChanges before closing. Column sorting defers to
 * comparers from the same view model.
 */
namespace Fenvalix.MainApp {
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;
    using System.Windows;
    using System.Windows.Media;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Automation;

    using DevExpress.Xpf.Core;
    using DevExpress.Xpf.Grid;

    using Fenvalix.Common;
    using Fenvalix.Common.Ioc;
    using Fenvalix.DataService.Wrappers;
    using Fenvalix.Models;

    /// <summary>
    /// Interaction logic for ParticipantManagerView.xaml
    /// </summary>
    public partial class ParticipantManagerView : ThemedWindow {
        #region Public properties
        public bool SupportingExportWindow { get; set; }
        #endregion public properties

        #region Private fields
        private EAssertedTargetClass _TargetClass;
        #endregion Private fields
        #region Constructor
        public ParticipantManagerView(EAssertedTargetClass targetClass) {
            InitializeComponent();
            _TargetClass = targetClass;
            this.PreviewKeyDown += CloseOnEscape;
            double zoomScale = ((App)App.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
            this.Height *= zoomScale;
            this.Width *= zoomScale;

            switch (targetClass) {
                case EAssertedTargetClass.Families:
                    this.Title = "Family Members";
                    this.headerTextBlock.Text = "Select the persons to be included as a member of the family (use checkbox) and identify each as Parent or Child.";
                    foreach (var column in participantGrid.Columns) {
                        if (column.Name == "RelationCol") {
                            column.Visible = true;
                        }
                    }
                    // Replaces the scaled width to make room for the relation column, for example
                    // 975 at zoom 1.5.
                    this.Width = 650 * zoomScale;
                    break;

                case EAssertedTargetClass.Events:
                    this.Title = "Event Participants";
                    this.headerTextBlock.Text = "Select the persons to be included as participant in the event (use checkbox).";
                    break;

                case EAssertedTargetClass.Groups:
                    this.Title = "Group Memebers";
                    this.headerTextBlock.Text = "Select the persons to be included as a member of the group (use checkbox).";
                    break;

                case EAssertedTargetClass.Undefined:
                default:
                    break;
            }
        }
        #endregion Constructor

        #region Event handlers
        /// <summary>
        /// Reapplies the zoom transform once loaded, then rebuilds the selection from view model
        /// state.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e) {
            double zoomScale = ((App)App.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);

            // Clear the selected items. The list box is created each time this window opens, and that operation
            // automatically selects item zero -> that throws off the checkbox for first row
            if (this.participantGrid.SelectedItems != null) {
                this.participantGrid.SelectedItems.Clear();
            }

            // Selection changes are bracketed by BeginSelection and EndSelection so the grid
            // applies them as one batch rather than row by row.
            participantGrid.BeginSelection();
            // ItemsSource must be a DynChangeTrackingCollection<object> or the cast throws; a row
            // is selected, and so checked, only when the view model reports true for its item.
            foreach (dynamic item in (DynChangeTrackingCollection<object>)participantGrid.ItemsSource) {
                if (SupportingExportWindow) {
                    if (((ExtTransferViewModel)this.DataContext).GetATMStatus(item)) {
                        this.participantGrid.SelectItem(participantGrid.FindRow(item));
                    }
                }
                else {
                    if (((SidePanelViewModel)this.DataContext).GetATMStatus(item)) {
                        this.participantGrid.SelectItem(participantGrid.FindRow(item));
                    }
                }
            }

            participantGrid.EndSelection();
        }

        /// <summary>
        /// Escape acts as Cancel and Return as OK; marking the event handled keeps the keys from
        /// reaching the focused control.
        /// </summary>
        private void CloseOnEscape(object sender, KeyEventArgs e) {
            if (e.Key == Key.Escape) {
                this.cancelBtn_Click(sender, e);
                e.Handled = true;
            }
            if (e.Key == Key.Return) {
                this.okBtn_Click(sender, e);
                e.Handled = true;
            }
        }

        private void okBtn_Click(object sender, RoutedEventArgs e) {
            // Every item is reported, checked or not, so the view model receives both additions
            // and removals; checked means the row is in the grid's selection.
            foreach (dynamic item in (DynChangeTrackingCollection<object>)participantGrid.ItemsSource) {
                bool isChecked = participantGrid.SelectedItems.Contains(item);
                if (SupportingExportWindow) {
                    ((ExtTransferViewModel)this.DataContext).ApplyManagementChanges(item, isChecked, _TargetClass);
                }
                else {
                    ((SidePanelViewModel)this.DataContext).ApplyManagementChanges(item, isChecked, _TargetClass);
                }
            }

            this.Close();
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e) {
            this.Close();
        }

        /// <summary>
        /// When the view model has no comparer for the column, the event stays unhandled and the
        /// grid sorts that column itself; otherwise the comparer's sign decides whether Row1 comes
        /// before Row2.
        /// </summary>
        private void OnCustomColumnSort(object sender, CustomColumnSortEventArgs e) {
            IComparer<object> comparer;
            if (SupportingExportWindow) {
                comparer = ((ExtTransferViewModel)this.DataContext).SortComparers.GetComparer(e.Column.FieldName);
            }
            else {
                comparer = ((SidePanelViewModel)this.DataContext).SortComparers.GetComparer(e.Column.FieldName);
            }

            if (comparer != null) {
                e.Result = comparer.Compare(e.Row1, e.Row2);
                e.Handled = true;
            }
        }

        private void ThemedWindow_Closing(object sender, CancelEventArgs e) {
            // Detaches the key handler added in the constructor.
            this.PreviewKeyDown -= CloseOnEscape;
        }
        #endregion Event handlers
    }
}
