/*
 * Code-behind for an options panel built on a DevExpress PropertyGridControl. IsLoading suppresses
 * edit handling and scroll tracking while the grid is being built. It is set in the constructor
 * and on Unloaded, and cleared when Loaded finishes or when the deferred scroll restore runs.
 * Edits to ZoomScalingFactor and ContextMenuFontSize have immediate side effects, and any edit is
 * announced with the string message "OPTION PROPERTY CHANGED". The scroll offset and selected
 * property path are saved so the panel reopens where it was left.
 */
using System;
using System.Windows;
using System.Windows.Controls;

using DevExpress.Mvvm;
using DevExpress.Data;
using DevExpress.Data.Filtering;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Editors.Settings;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Printing;
using DevExpress.Xpf.PropertyGrid;

using Fenvalix.Common;

namespace Fenvalix.MainApp {
    /// <summary>
    /// Interaction logic for OptionsView.xaml
    /// </summary>
    public partial class OptionsView : UserControl {
        /// <summary>
        /// Saved on Unloaded, used once by the next Loaded to scroll back to that row, then
        /// cleared.
        /// </summary>
        private string _lastSelectedPropertyPath = String.Empty;
        public OptionsView() {
            this.IsLoading = true;
            _optionsGuid = Guid.NewGuid();

            InitializeComponent();
        }
        public bool IsLoading { get; set; }

        /// <summary>
        /// A null new value is replaced by an empty string, and any exception from that write is
        /// ignored.
        /// </summary>
        private void optionsPropGrid_ValueChanged(object sender, DevExpress.Xpf.PropertyGrid.CellValueChangedEventArgs args) {
            if (!this.IsLoading) {
                if (sender.GetType() == typeof(DevExpress.Xpf.PropertyGrid.PropertyGridControl)) {
                    DevExpress.Xpf.PropertyGrid.PropertyGridControl thisPropertyGrid = (DevExpress.Xpf.PropertyGrid.PropertyGridControl)sender;
                    string sPropertyName = thisPropertyGrid.SelectedPropertyPath;
                    if (args.NewValue == null) {
                        try {
                            thisPropertyGrid.SetRowValueByRowPath(sPropertyName, string.Empty);
                        } catch (Exception) {
                        }
                    }
                    // The parent must be a ContentControl or the cast throws. Its measure is
                    // invalidated and pending events are pumped, so that ActualHeight holds the
                    // new layout before this control copies it.
                    if (sPropertyName == "ZoomScalingFactor") {
                        // The options panel must be "unstretched" by refreshing the height of the TabControl and panel contents.
                        ((ContentControl)this.Parent).InvalidateMeasure();
                        DBUtils.DoEvents();

                        this.Height = ((ContentControl)this.Parent).ActualHeight;
                    }
                    if (sPropertyName == "ContextMenuFontSize") {
                        // update the shared control font size setting. Is immediately applied to Bar related controls.
                        GlobalFontSettings gfSettings = ((GlobalFontSettings)App.Current.Resources["GlobalFontSettings"]);
                        // The unboxing cast needs an int value, and null falls back to 12. Sizes
                        // outside 5..64 are replaced by 12, so 4 becomes 12, 64 stays 64 and 65
                        // becomes 12.
                        int iSize = (int)(args.NewValue ?? 12);

                        if (iSize < 5 || iSize > 64) iSize = 12;

                        gfSettings.GlobalFontSize = iSize;

                    }
                }
                // Sent after every change made while not loading, including changes to properties
                // with no special handling here.
                DevExpress.Mvvm.Messenger.Default.Send<string>("OPTION PROPERTY CHANGED");
            }
        }
        /// <summary>
        /// FolderSelection receives the editor text by reference and may replace it; whatever it
        /// leaves is written back to the editor. The DataContext must be a HomePageViewModel.
        /// </summary>
        private void FolderButtonInfo_Click(object sender, System.Windows.RoutedEventArgs e) {
            string newFolderName = ((ButtonEdit)sender).Text;
            ((HomePageViewModel)this.DataContext).FolderSelection(ref newFolderName);
            ((ButtonEdit)sender).Text = newFolderName;
        }
        private void FolderEditor_Validate(object sender, DevExpress.Xpf.PropertyGrid.ValidateCellEventArgs e) {
            string newFolderName = e.NewValue == null ? String.Empty : e.NewValue.ToString();

            // An empty or null folder passes validation. Only a non-empty path that does not exist
            // is rejected, and it is flagged as a critical error.
            if (!String.IsNullOrEmpty(newFolderName)) {
                if (!System.IO.Directory.Exists(newFolderName)) {
                    e.IsValid = false;
                    e.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical;
                    e.ErrorContent = "Folder location does not exist.";
                    return;
                }
            }
            e.IsValid = true;
            e.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.None;
            e.ErrorContent = "";
            return;
        }
        private void optionsPropGrid_CustomExpand(object sender, DevExpress.Xpf.PropertyGrid.CustomExpandEventArgs args) {
            // Expands every row only during the grid's initial build, so rows the user collapses
            // later stay collapsed.
            if (args.IsInitializing) {
                args.IsExpanded = true;
            }
        }

        private void optionsPropGrid_Unloaded(object sender, RoutedEventArgs e) {
            // Setting IsLoading here means the events raised while the grid is torn down and
            // rebuilt are not treated as edits.
            this.IsLoading = true;
            _lastSelectedPropertyPath = this.optionsPropGrid.SelectedPropertyPath;
        }
        Guid _optionsGuid;
        private double _lastVerticalOffet = 0;
        private ScrollViewer _scrollViewer = null;

        private void PropGridScrollChanged(object sender, ScrollChangedEventArgs e) {
            if (!this.IsLoading) {
                if (sender.GetType() == typeof(DevExpress.Xpf.PropertyGrid.PropertyGridControl)) {
                    // Only a ScrollViewer source keeps the cached viewer and its offset. Any other
                    // source clears the viewer and resets the offset to 0.
                    if (e.OriginalSource.GetType() == typeof(System.Windows.Controls.ScrollViewer)) {
                        if (_scrollViewer == null ||
                            _scrollViewer != (System.Windows.Controls.ScrollViewer)e.OriginalSource)
                            _scrollViewer = (System.Windows.Controls.ScrollViewer)e.OriginalSource;
                    } else
                        _scrollViewer = null;

                    if (_scrollViewer != null) {
                        _lastVerticalOffet = e.VerticalOffset;
                    } else {
                        _lastVerticalOffet = 0;
                    }
                }
            }
        }
        /// <summary>
        /// Queued at Input priority from the Loaded handler, so the offset is applied after layout.
        /// IsLoading is cleared only at that point.
        /// </summary>
        private void setOptionsScroll() {
            if (_scrollViewer != null) {
                _scrollViewer.ScrollToVerticalOffset(_lastVerticalOffet);
            }
            this.IsLoading = false;
        }
        private void optionsPropGrid_Loaded(object sender, RoutedEventArgs e) {
            // With a cached viewer and a positive offset, the scroll is restored later and this
            // handler returns early, so IsLoading stays true until setOptionsScroll runs. With a
            // cached viewer at offset 0, only IsLoading is cleared.
            if (_scrollViewer != null) {
                if (_lastVerticalOffet > 0) {
                    this.Dispatcher.InvokeAsync(() => { setOptionsScroll(); }, System.Windows.Threading.DispatcherPriority.Input);
                    return;
                }
            } else {
                _lastVerticalOffet = 0;
                // Without a viewer, the grid scrolls to the saved property path, or to "<General>"
                // when none is saved.
                if (String.IsNullOrEmpty(_lastSelectedPropertyPath))
                    this.optionsPropGrid.ScrollIntoView("<General>");
                else {
                    this.optionsPropGrid.ScrollIntoView(_lastSelectedPropertyPath);
                    _lastSelectedPropertyPath = String.Empty;
                }
            }
            this.IsLoading = false;
        }
    }
}
