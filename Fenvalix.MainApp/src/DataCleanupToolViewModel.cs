/*
 * Drives a data-cleanup panel: six commands each hand one repair job to the data service, and
 * progress for those jobs comes back as DataCleanupStatusMessage broadcasts on the default
 * Messenger. StatusMessageMonitor routes each message by its CheckboxSeq to one of six groups of
 * bound properties (a visibility flag, a maximum and a current value) that the view's progress
 * tracks read. The constructor builds the commands, registers for the messages and then resets
 * every group to a hidden, empty track. All state lives in the backing fields below, and every
 * setter raises PropertyChanged so the view follows each change.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using Fenvalix.DataService;
    using DevExpress.Mvvm;
    using System;
    using System.Windows;

    /// <summary>
    /// Manage the actions that fix problems in the Fenvalix DB
    /// </summary>
    public class DataCleanupToolViewModel : FenvalixPanelViewModel
    {
        #region Fields
        /// <summary>
        /// Services passed in by the constructor and kept for the view model's lifetime; every
        /// execute method reads them at the moment it runs.
        /// </summary>
        IDataService _DataService;
        IFenvalixDialogService _DialogService;
        IConfigService _ConfigService;

        /// <summary>
        /// Each cleanup job owns a Vis, Max and Val field: the flag shows its progress track, Max
        /// is the track's upper bound and Val its current position.
        /// </summary>
        private bool _surnamesVis;
        private bool _familyNamesVis;
        private bool _vitalsVis;
        private bool _eventsVis;
        private bool _surnameCapsVis;
        private bool _invalidRecVis;
        /// <summary>
        /// Maximums and values are doubles because the bound tracks take doubles;
        /// StatusMessageMonitor casts the message numbers to double before storing them.
        /// </summary>
        private double _surnamesMax;
        private double _familyNamesMax;
        private double _eventsMax;
        private double _surnameCapsMax;
        private double _invalidRecMax;
        private double _vitalsMax;
        private double _surnamesVal;
        private double _familyNamesVal;
        private double _eventsVal;
        private double _surnameCapsVal;
        private double _vitalsVal;
        private double _invalidRecVal;
        private bool _enableCheckboxes;

        #endregion Fields
        #region Properties.  Command bindings

        /// <summary>
        /// Generation of Other Surnames from Indi records
        /// </summary>
        public DelegateCommand OtherSurnamesRegenerationCommand { get; set; }

        /// <summary>
        /// Reformat vital dates EVEN IF "YYYYMMDD" is already present
        /// </summary>
        public DelegateCommand ReformatVitalDatesCommand { get; set; }

        /// <summary>
        /// Reformat event dates EVEN IF "YYYYMMDD" is already present
        /// </summary>
        public DelegateCommand ReformatEventDatesCommand { get; set; }

        /// <summary>
        /// Reformat the surnames part of the INDI Name tags to all be proper caps
        /// </summary>
        public DelegateCommand ReformatSurnameCapsCommand { get; set; }

        /// <summary>
        /// Delete people already deleted
        /// </summary>
        public DelegateCommand DelInvalidRecordsCommand { get; set; }

        /// <summary>
        /// Forced re-generation of "FamilyName1 or N" values
        /// </summary>
        public DelegateCommand UpdateFamilyNamesCommand { get; set; }

        #endregion System.Windows.Data.Bindings
        #region Properties.  View bindings

        //----- Surnames -----------------------------------
        /// <summary>
        /// Make activity track visible
        /// </summary>
        public bool SurnamesVis { get { return this._surnamesVis; } set { this._surnamesVis = value; RaisePropertyChanged("SurnamesVis"); } }

        /// <summary>
        /// Make activity track visible
        /// </summary>
        public bool FamilyNamesVis { get { return this._familyNamesVis; } set { this._familyNamesVis = value; RaisePropertyChanged("FamilyNamesVis"); } }

        /// <summary>
        /// Make TV vitals activity track visible
        /// </summary>
        public bool VitalsVis { get { return this._vitalsVis; } set { this._vitalsVis = value; RaisePropertyChanged("VitalsVis"); } }

        /// <summary>
        /// Make TV events activity track visible
        /// </summary>
        public bool EventsVis { get { return this._eventsVis; } set { this._eventsVis = value; RaisePropertyChanged("EventsVis"); } }

        /// <summary>
        /// Make surname caps activity track visible
        /// </summary>
        public bool SurnameCapsVis { get { return this._surnameCapsVis; } set { this._surnameCapsVis = value; RaisePropertyChanged("SurnameCapsVis"); } }

        /// <summary>
        /// Make invalid records activity track visible
        /// </summary>
        public bool InvalidRecVis { get { return this._invalidRecVis; } set { this._invalidRecVis = value; RaisePropertyChanged("InvalidRecVis"); } }

        /// <summary>
        /// Surnames TrackBar maximum value
        /// </summary>
        public double SurnamesMax
        {
            get { return this._surnamesMax; }
            // The setter raises PropertyChanged even when the value is unchanged, so
            // StatusMessageMonitor compares before assigning to avoid needless view updates.
            set { this._surnamesMax = value; RaisePropertyChanged("SurnamesMax"); }
        }

        /// <summary>
        /// Family names TrackBar maximum value
        /// </summary>
        public double FamilyNamesMax
        {
            get { return this._familyNamesMax; }
            set { this._familyNamesMax = value; RaisePropertyChanged("FamilyNamesMax"); }
        }

        /// <summary>
        /// Surname caps TrackBar maximum value
        /// </summary>
        public double SurnameCapsMax
        {
            get { return this._surnameCapsMax; }
            set { this._surnameCapsMax = value; RaisePropertyChanged("SurnameCapsMax"); }
        }

        /// <summary>
        /// Vitals TrackBar maximum value
        /// </summary>
        public double VitalsMax { get { return this._vitalsMax; } set { this._vitalsMax = value; RaisePropertyChanged("VitalsMax"); } }

        /// <summary>
        /// Events TrackBar maximum value
        /// </summary>
        public double EventsMax { get { return this._eventsMax; } set { this._eventsMax = value; RaisePropertyChanged("EventsMax"); } }

        /// <summary>
        /// Invalid Records TrackBar maximum value
        /// </summary>
        public double InvalidRecMax { get { return this._invalidRecMax; } set { this._invalidRecMax = value; RaisePropertyChanged("InvalidRecMax"); } }

        /// <summary>
        /// Surnames TrackBar current value
        /// </summary>
        public double SurnamesVal
        {
            get { return this._surnamesVal; }
            set { this._surnamesVal = value; RaisePropertyChanged("SurnamesVal"); }
        }

        /// <summary>
        /// Family names TrackBar current value
        /// </summary>
        public double FamilyNamesVal
        {
            get { return this._familyNamesVal; }
            set { this._familyNamesVal = value; RaisePropertyChanged("FamilyNamesVal"); }
        }

        /// <summary>
        /// Surname caps TrackBar current value
        /// </summary>
        public double SurnameCapsVal
        {
            get { return this._surnameCapsVal; }
            set { this._surnameCapsVal = value; RaisePropertyChanged("SurnameCapsVal"); }
        }

        /// <summary>
        /// Vitals TrackBar current value
        /// </summary>
        public double VitalsVal { get { return this._vitalsVal; } set { this._vitalsVal = value; RaisePropertyChanged("VitalsVal"); } }

        /// <summary>
        /// Events TrackBar current value
        /// </summary>
        public double EventsVal { get { return this._eventsVal; } set { this._eventsVal = value; RaisePropertyChanged("EventsVal"); } }

        /// <summary>
        /// Invalid Records TrackBar current value
        /// </summary>
        public double InvalidRecVal { get { return this._invalidRecVal; } set { this._invalidRecVal = value; RaisePropertyChanged("InvalidRecVal"); } }

        /// <summary>
        /// Used to disable checkboxes while a data cleanup task is running.
        /// </summary>
        public bool EnableCheckboxes { get { return this._enableCheckboxes; } set { this._enableCheckboxes = value; RaisePropertyChanged("EnableCheckboxes"); } }

        #endregion System.Windows.Data.Bindings
        #region Constructors

        /// <summary>
        /// DCT constructor
        /// </summary>
        public DataCleanupToolViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            // The services must be stored before the commands are built, because the can-execute
            // check for other surnames queries the data service.
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;

            // Each command pairs an execute method with a can-execute method. Only the other
            // surnames check depends on the database; the rest return true.
            ReformatVitalDatesCommand = new DelegateCommand(ExecuteReformatVitalDates, CanReformatVitalDatesCommand);
            ReformatEventDatesCommand = new DelegateCommand(ExecuteReformatEventDates, CanReformatEventDatesCommand);
            ReformatSurnameCapsCommand = new DelegateCommand(ExecuteReformatSurnameCaps, CanReformatSurnameCapsCommand);
            OtherSurnamesRegenerationCommand = new DelegateCommand(ExecuteOtherSurnamesRegen, CanOtherSurnamesRegenCommand);
            DelInvalidRecordsCommand = new DelegateCommand(ExecuteDeleteInvalidRecords, CanDelInvalidRecCommand);
            UpdateFamilyNamesCommand = new DelegateCommand(ExecuteUpdateFamilyNames, CanUpdateFamilyNames);
            // Make the progress bars update accordingly.
            Messenger.Default.Register(this, new Action<DataCleanupStatusMessage>(this.StatusMessageMonitor));

            //Default condition is a fresh start
            SurnamesVis = false;
            // Each track starts hidden at 0 out of 100, and the first Active message for that job
            // replaces the maximum with its real total.
            SurnamesMax = 100;
            SurnamesVal = 0;

            FamilyNamesVis = false;
            FamilyNamesMax = 100;
            FamilyNamesVal = 0;

            SurnameCapsVis = false;
            SurnameCapsMax = 100;
            SurnameCapsVal = 0;

            VitalsVis = false;
            VitalsMax = 100;
            VitalsVal = 0;

            EventsVis = false;
            EventsMax = 100;
            EventsVal = 0;

            InvalidRecVis = false;
            // The invalid-records track starts with a maximum of 2 rather than 100, and like the
            // others it is replaced by the first Active message's Maximum.
            InvalidRecMax = 2;
            InvalidRecVal = 0;
        }
        #endregion Constructors
        #region Progress Bars
        /// <summary>
        /// Updates one progress group per message. When Active is true the track is shown and its
        /// maximum and value are copied where they differ; when Active is false the track is hidden
        /// only if Value is 0. For example, {CheckboxSeq=1, Active=true, Maximum=500, Value=120}
        /// shows the vitals track at 120 of 500, and a later {Active=false, Value=0} hides it. A
        /// CheckboxSeq outside 0 to 5 changes no track but still reaches the steps after the
        /// switch.
        /// </summary>
        private void StatusMessageMonitor(DataCleanupStatusMessage obj)
        {
            //Sequence:
            // 0: OtherSurnames
            // 1: TruncatedVitals
            // 2: TruncatedEvents
            // 3: InvalidRecords
            // 4: SurnameCaps
            // 5: FamilyNames
            switch (obj.CheckboxSeq)
            {
                // Sequence 0 drives the other-surnames group.
                case 0:
                    //
                    // OtherSurnames progress bar
                    //
                    if (obj.Active)
                    {
                        SurnamesVis = true;
                        // Compare first so that an unchanged maximum raises no notification.
                        if (obj.Maximum != SurnamesMax)
                        {
                            // The message's Maximum becomes the track's new upper bound for the
                            // rest of the job.
                            SurnamesMax = (double)obj.Maximum;
                        }
                        if (obj.Value != SurnamesVal)
                        {
                            SurnamesVal = (double)obj.Value;
                        }
                    }
                    else
                    {
                        // An inactive message with a non-zero Value leaves the track visible at
                        // its last position; only a Value of 0 hides it.
                        if (obj.Value == 0)
                        {
                            this.SurnamesVis = false;
                        }
                    }
                    //
                    break;

                // Sequence 1 drives the vitals group. The sequence numbers do not follow the order
                // in which the commands are declared.
                case 1:
                    //
                    // Vitals processing progress indicator
                    //
                    if (obj.Active)
                    {
                        this.VitalsVis = true;
                        if (obj.Maximum != VitalsMax)
                        {
                            VitalsMax = (double)obj.Maximum;
                        }
                        if (obj.Value != VitalsVal)
                        {
                            VitalsVal = (double)obj.Value;
                        }
                    }
                    else
                    {
                        // Same hiding rule as sequence 0: only an inactive message with Value 0
                        // hides the track.
                        if (obj.Value == 0)
                        {
                            VitalsVis = false;
                        }
                    }
                    break;

                // Sequence 2 drives the events group.
                case 2:
                    //
                    // Events processing progress indicator
                    //
                    if (obj.Active)
                    {
                        this.EventsVis = true;
                        if (obj.Maximum != EventsMax)
                        {
                            EventsMax = (double)obj.Maximum;
                        }
                        if (obj.Value != EventsVal)
                        {
                            EventsVal = (double)obj.Value;
                        }
                    }
                    else
                    {
                        if (obj.Value == 0)
                        {
                            EventsVis = false;
                        }
                    }
                    break;

                // Sequence 3 drives the invalid-records group.
                case 3:
                    //
                    // Invalid records processing progress indicator
                    //
                    if (obj.Active)
                    {
                        this.InvalidRecVis = true;
                        if (obj.Maximum != InvalidRecMax)
                        {
                            InvalidRecMax = (double)obj.Maximum;
                        }
                        if (obj.Value != InvalidRecVal)
                        {
                            InvalidRecVal = (double)obj.Value;
                        }
                    }
                    else
                    {
                        if (obj.Value == 0)
                        {
                            InvalidRecVis = false;
                        }
                    }
                    break;

                // Sequence 4 drives the surname-caps group.
                case 4:
                    //
                    // SurnameCaps processing progress indicator
                    //
                    if (obj.Active)
                    {
                        this.SurnameCapsVis = true;
                        if (obj.Maximum != SurnameCapsMax)
                        {
                            SurnameCapsMax = (double)obj.Maximum;
                        }
                        if (obj.Value != SurnameCapsVal)
                        {
                            SurnameCapsVal = (double)obj.Value;
                        }
                    }
                    else
                    {
                        if (obj.Value == 0)
                        {
                            SurnameCapsVis = false;
                        }
                    }
                    break;

                // Sequence 5 drives the family-names group.
                case 5:
                    //
                    // FamilyNames processing progress indicator
                    //
                    if (obj.Active)
                    {
                        FamilyNamesVis = true;
                        if (obj.Maximum != FamilyNamesMax)
                        {
                            FamilyNamesMax = (double)obj.Maximum;
                        }
                        if (obj.Value != FamilyNamesVal)
                        {
                            FamilyNamesVal = (double)obj.Value;
                        }
                    }
                    else
                    {
                        if (obj.Value == 0)
                        {
                            FamilyNamesVis = false;
                        }
                    }
                    break;
            }
            // Runs after the track update for every message, whatever its CheckboxSeq, and before
            // any text is shown.
            DBUtils.DoEvents();
            // A null or empty Text shows nothing. Any other text opens an info message with an
            // empty caption, one for each message that carries text.
            if (!string.IsNullOrEmpty(obj.Text))
            {
                _DialogService.ShowInfoMessage(obj.Text, "");
            }
        }
        #endregion Progress Bars
        #region Can Execute
        //----------- SURNAMES -------------------------
        private bool CanOtherSurnamesRegenCommand()
        {
            // Other-surnames regeneration is offered only while FenvalixDBReady returns true.
            return _DataService.FenvalixDBReady();
        }
        #endregion
        #region Execute
        private void ExecuteOtherSurnamesRegen()
        {
            // Forwards the work with no arguments; the config and dialog services are not passed
            // for this job.
            _DataService.UpdateOtherSurnames();
        }

        //----------- EVENTS ---------------------------
        private bool CanReformatEventDatesCommand()
        {
            // The events command can always execute, whatever the state of the database.
            return true;
        }
        private void ExecuteReformatEventDates()
        {
            // Events and vitals share ReformatEventDates. Here false selects event dates, and the
            // vitals command passes true.
            _DataService.ReformatEventDates(false, _ConfigService, _DialogService);
        }

        //----------- FAMILY NAMES ---------------------------
        private bool CanUpdateFamilyNames()
        {
            return true;
        }
        private void ExecuteUpdateFamilyNames()
        {
            // Family-name regeneration is forwarded without the config or dialog services.
            _DataService.UpdateFamilyNames();
        }

        //----------- VITALS ---------------------------
        private bool CanReformatVitalDatesCommand()
        {
            return true;
        }
        private void ExecuteReformatVitalDates()
        {
            // Passing true makes the shared ReformatEventDates call work on vital dates instead of
            // events.
            _DataService.ReformatEventDates(true, _ConfigService, _DialogService);
        }

        //----------- SURNAME CAPS ---------------------------
        private bool CanReformatSurnameCapsCommand()
        {
            return true;
        }
        private void ExecuteReformatSurnameCaps()
        {
            // The AllCapsForSURNAME option is read from the config service each time the command
            // runs, so a changed option takes effect on the next run.
            _DataService.ReformatSurnameCaps(_ConfigService.GetOptions().AllCapsForSURNAME, _ConfigService, _DialogService);
        }

        //----------- INVALID RECORDS ---------------------------
        private bool CanDelInvalidRecCommand()
        {
            return true;
        }
        private void ExecuteDeleteInvalidRecords()
        {
            // Invalid-record cleanup receives both the config and the dialog services.
            _DataService.InvalidRecordCleanup(_ConfigService, _DialogService);
        }
        #endregion Execute
    }
}
