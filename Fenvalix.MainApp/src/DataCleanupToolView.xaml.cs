/*
 * Runs the data cleanup actions picked by checkboxes in one button click and reports progress
 * through the DevExpress default Messenger as DataCleanupStatusMessage values. The click sends
 * three waves of messages around the command calls: an activation message for each checked box,
 * one completion message, then a deactivation message for each checked box. CheckboxSeq identifies
 * the checkbox: OtherSurnames 0, VitalDates 1, EventDates 2, InvalidRecs 3, SurnameCaps 4,
 * FamilyNames 5. The commands come from the DataContext, which must be a DataCleanupToolViewModel
 * or the cast throws.
 */
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Fenvalix.Common;

using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;

namespace Fenvalix.MainApp {
    /// <summary>
    /// Interaction logic for DataCleanupToolView.xaml
    /// </summary>
    public partial class DataCleanupToolView : UserControl {
        public DataCleanupToolView() {
            InitializeComponent();
        }
        /// <summary>
        /// Sends activation messages first, then runs the commands, then sends the completion and
        /// deactivation messages, so listeners see every selected action marked active before any
        /// work starts.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e) {
            // IsChecked is a nullable bool, so comparing with true treats an indeterminate (null)
            // box as unchecked. Each active message starts its progress at 0 of 100.
            if (this.OtherSurnamesChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 0, Active = true, Value = 0.0d, Maximum = 100 }); }
            if (this.FamilyNamesChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 5, Active = true, Value = 0.0d, Maximum = 100 }); }
            if (this.VitalDatesChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 1, Active = true, Value = 0.0d, Maximum = 100 }); }
            if (this.EventDatesChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 2, Active = true, Value = 0.0d, Maximum = 100 }); }
            if (this.InvalidRecsChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 3, Active = true, Value = 0.0d, Maximum = 100 }); }
            if (this.SurnameCapsChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 4, Active = true, Value = 0.0d, Maximum = 100 }); }


            // Commands run in line order, so family names are updated second even though their
            // CheckboxSeq is 5. A command whose CanExecute returns false is skipped silently, but
            // its checkbox still gets the completion and deactivation messages.
            if (this.OtherSurnamesChkbox.IsChecked == true) { if (((DataCleanupToolViewModel)this.DataContext).OtherSurnamesRegenerationCommand.CanExecute(null)) { ((DataCleanupToolViewModel)this.DataContext).OtherSurnamesRegenerationCommand.Execute(null); } }
            if (this.FamilyNamesChkbox.IsChecked == true) { if (((DataCleanupToolViewModel)this.DataContext).UpdateFamilyNamesCommand.CanExecute(null)) { ((DataCleanupToolViewModel)this.DataContext).UpdateFamilyNamesCommand.Execute(null); } }
            if (this.VitalDatesChkbox.IsChecked == true) { if (((DataCleanupToolViewModel)this.DataContext).ReformatVitalDatesCommand.CanExecute(null)) { ((DataCleanupToolViewModel)this.DataContext).ReformatVitalDatesCommand.Execute(null); } }
            if (this.EventDatesChkbox.IsChecked == true) { if (((DataCleanupToolViewModel)this.DataContext).ReformatEventDatesCommand.CanExecute(null)) { ((DataCleanupToolViewModel)this.DataContext).ReformatEventDatesCommand.Execute(null); } }
            if (this.InvalidRecsChkbox.IsChecked == true) { if (((DataCleanupToolViewModel)this.DataContext).DelInvalidRecordsCommand.CanExecute(null)) { ((DataCleanupToolViewModel)this.DataContext).DelInvalidRecordsCommand.Execute(null); } }
            if (this.SurnameCapsChkbox.IsChecked == true) { if (((DataCleanupToolViewModel)this.DataContext).ReformatSurnameCapsCommand.CanExecute(null)) { ((DataCleanupToolViewModel)this.DataContext).ReformatSurnameCapsCommand.Execute(null); } }

            // CheckboxSeq -1 ties this message to no checkbox. It carries only the completion
            // text.
            DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { Active = true, CheckboxSeq = -1, Text = "All selected actions completed." });

            // The checkboxes are read again here, so the deactivation messages follow the check
            // states at this point rather than those read at the start. Value goes back to 0 and
            // Maximum is left unset.
            if (this.OtherSurnamesChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 0, Active = false, Value = 0.0d }); }
            if (this.FamilyNamesChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 5, Active = false, Value = 0.0d }); }
            if (this.VitalDatesChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 1, Active = false, Value = 0.0d }); }
            if (this.EventDatesChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 2, Active = false, Value = 0.0d }); }
            if (this.InvalidRecsChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 3, Active = false, Value = 0.0d }); }
            if (this.SurnameCapsChkbox.IsChecked == true) { DevExpress.Mvvm.Messenger.Default.Send<DataCleanupStatusMessage>(new DataCleanupStatusMessage() { CheckboxSeq = 4, Active = false, Value = 0.0d }); }


        }
    }
}
