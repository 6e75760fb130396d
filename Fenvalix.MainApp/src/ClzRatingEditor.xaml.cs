/*
 * Wraps a DevExpress rating editor in a user control that holds a signed rating: the sign is kept
 * in IsNormalState (negative means not normal) and the magnitude is kept in CtrlValue. Plus and
 * minus buttons step the signed value by one within plus or minus ItemsCount. Edits made on the
 * stars are turned back into a signed RatingValue using the current state. The sign split is done
 * both in the RatingValue setter and in its change callback, so values set by binding, which skip
 * the CLR setter, get the same treatment. Plain fields raise PropertyChanged through
 * INotifyPropertyChanged.
 */
using DevExpress.Xpf.Editors;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;


namespace Fenvalix.MainApp
{
    public partial class ClzRatingEdit : UserControl, INotifyPropertyChanged
    {
        #region Dependency Properties
        public static readonly DependencyProperty ItemsCountProperty =
            DependencyProperty.Register("ItemsCount", typeof(int), typeof(ClzRatingEdit),
                new FrameworkPropertyMetadata(4,
                    new PropertyChangedCallback(OnItemsCountChanged)));
        public static readonly DependencyProperty RatingValueProperty =
            DependencyProperty.Register("RatingValue", typeof(double), typeof(ClzRatingEdit),
                new FrameworkPropertyMetadata(0.0,
                    new PropertyChangedCallback(OnRatingValueChanged)));
        #endregion Dependency Properties
        #region Private Variables
        /// <summary>
        /// Starts true, so a fresh control treats its value as non-negative.
        /// </summary>
        private bool _isNormalState = true;
        /// <summary>
        /// Assigned only in dxRating_Loaded, and only when the editor's inner core is exactly a
        /// RatingControl.
        /// </summary>
        private RatingControl _ratingControl;
        private double _ctrlValue;
        private string _toolTipFormat;
        private RatingPrecision ratingPrecision;
        private bool _isReadOnly;
        #endregion Private Variables
        #region Event Handlers
        /// <summary>
        /// Runs after the new value is already stored, so the comparison normally finds the two
        /// equal and nothing is written back. Any write would go through the CLR setter and raise
        /// PropertyChanged.
        /// </summary>
        private static void OnItemsCountChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            int newValue = (int)e.NewValue;
            var c = d as ClzRatingEdit;

            if (c.ItemsCount != newValue)
            {
                // Update the original value
                c.ItemsCount = newValue;
            }
        }
        /// <summary>
        /// Handles changes that reach the property without the CLR setter, such as bindings, by
        /// splitting the signed value. For example, -3 gives IsNormalState false and CtrlValue 3, 2
        /// gives true and 2, and 0 counts as normal with CtrlValue 0.
        /// </summary>
        private static void OnRatingValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            double newValue = (double)e.NewValue;
            var c = d as ClzRatingEdit;

            if (c.RatingValue != newValue)
            {
                // Update the original value
                c.RatingValue = newValue;
            }
            else if (c.RatingValue < 0.0)
            {
                // Update the state
                c.IsNormalState = false;

                // Update the value
                c.CtrlValue = Math.Abs(c.RatingValue);
            }
            else if (c.RatingValue > 0.0)
            {
                // Update the state
                c.IsNormalState = true;

                // Update the value
                c.CtrlValue = c.RatingValue;
            }
            else
            {
                // Update the state
                c.IsNormalState = true;

                // Update the value
                c.CtrlValue = c.RatingValue;
            }
        }
        #endregion Event Handlers
        #region Public Properties
        public bool IsNormalState
        {
            get { return _isNormalState; }
            set
            {
                _isNormalState = value;
                OnPropertyChanged("IsNormalState");
            }
        }
        public double CtrlValue
        {
            get { return _ctrlValue; }
            set
            {
                _ctrlValue = value;
                OnPropertyChanged("CtrlValue");
            }
        }
        /// <summary>
        /// When the value differs, SetValue fires OnRatingValueChanged, which already splits the
        /// sign. The split is repeated here so it also happens when the value is unchanged, and
        /// PropertyChanged is raised on every set.
        /// </summary>
        public double RatingValue
        {
            get { return (double)GetValue(RatingValueProperty); }
            set
            {
                SetValue(RatingValueProperty, value);

                if (value < 0.0)
                {
                    // Update the state
                    IsNormalState = false;

                    // Update the value
                    CtrlValue = Math.Abs(value);
                }
                else if (value > 0.0)
                {
                    // Update the state
                    IsNormalState = true;

                    // Update the value
                    CtrlValue = value;
                }
                else
                {
                    // Update the state
                    IsNormalState = true;

                    // Update the value
                    CtrlValue = value;
                }
                OnPropertyChanged("RatingValue");
            }
        }

        public string ToolTipFormat
        {
            get { return _toolTipFormat; }
            set
            {
                _toolTipFormat = value;
                OnPropertyChanged("ToolTipFormat");
            }
        }
        
        public int ItemsCount
        {
            get { return (int)GetValue(ItemsCountProperty); }
            set 
            { 
                SetValue(ItemsCountProperty, value);
                OnPropertyChanged("ItemsCount");
            }
        }
        
        public RatingPrecision RatingPrecision
        {
            get { return this.ratingPrecision; }
            set
            {
                this.ratingPrecision = value;
                OnPropertyChanged("RatingPrecision");
            }
        }
        
        public bool IsReadOnly
        {
            get { return _isReadOnly; }
            set
            {
                _isReadOnly = value;
                OnPropertyChanged("IsReadOnly");
            }
        }
        
        /// <summary>
        /// Exposes the inner dxRating element so other code can reach the DevExpress editor
        /// directly.
        /// </summary>
        public RatingEdit RatingEdit { get; set; }
        #endregion Public Properties
        public ClzRatingEdit()
        {
            this.InitializeComponent();
            // dxRating is created by InitializeComponent, so this assignment must come after it.
            RatingEdit = this.dxRating;
            this.IsNormalState = true;
            IsReadOnly = false;
            RatingPrecision = RatingPrecision.Full;
            CtrlValue = 0.0;
        }
        /// <summary>
        /// Steps up by one until RatingValue reaches ItemsCount. With ItemsCount 4, a value of 4
        /// stays 4, and -1 becomes 0 with the state switched back to normal.
        /// </summary>
        private void plusBtn_Click(object sender, RoutedEventArgs e)
        {
            if (RatingValue < ItemsCount)
            {
                this.RatingValue += 1.0;
                SetControlValue(RatingValue);
            }
        }

        /// <summary>
        /// Works like plusBtn_Click in the other direction, allowing values down to -ItemsCount.
        /// With ItemsCount 4, 1 becomes 0, and 0 becomes -1, which sets IsNormalState false and
        /// CtrlValue 1.
        /// </summary>
        private void minusBtn_Click(object sender, RoutedEventArgs e)
        {
            if (RatingValue > (-1) * ItemsCount)
            {
                this.RatingValue -= 1.0;
                SetControlValue(RatingValue);
            }
        }

        /// <summary>
        /// Takes the magnitude from CtrlValue rather than from e.NewValue, then restores the sign
        /// from IsNormalState. e.NewValue is cast to double, so the editor's value must be a boxed
        /// double.
        /// </summary>
        private void dxRating_EditValueChanged(object sender, EditValueChangedEventArgs e)
        {
            // Clearing the stars (a value below 0.1) while in the negative state switches back to
            // normal, so the rating becomes 0 instead of staying flagged as negative.
            if ((double)e.NewValue < 0.1 && !IsNormalState)
            {
                this.IsNormalState = true;
            }
            if (this.IsNormalState)
            {
                this.RatingValue = this.CtrlValue;
            }
            else
            {
                this.RatingValue = (-1.0) * this.CtrlValue;
            }
        }
        /// <summary>
        /// Sets the state and the magnitude before RatingValue, so they already match when the
        /// RatingValue setter runs. The setter then recomputes the same values and raises
        /// PropertyChanged.
        /// </summary>
        private void SetControlValue(double value)
        {
            if (value >= 0)
            {
                if (!IsNormalState)
                {
                    this.IsNormalState = true;
                }
            }
            else
            {
                if (IsNormalState)
                {
                    this.IsNormalState = false;
                }
            }
            CtrlValue = Math.Abs(value);
            RatingValue = value;
        }
        #region INotifyPropertyChanged
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Copies the delegate to a local before the null check, so a handler removed between the
        /// check and the call cannot leave a null delegate to invoke.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                var e = new PropertyChangedEventArgs(propertyName);
                handler(this, e);
            }
        }
        #endregion
        #region XAML Event Handlers
        private void dxRating_Loaded(object sender, RoutedEventArgs e)
        {
            // EditCore may not exist yet. The exact-type comparison means a subclass of
            // RatingControl is left unconfigured.
            if (this.dxRating.EditCore != null)
            {
                if (this.dxRating.EditCore.GetType() == typeof(RatingControl))
                {
                    _ratingControl = (RatingControl)this.dxRating.EditCore;
                    this._ratingControl.ToolTipStringFormat = "";
                    this._ratingControl.AllowHover = true;
                }
            }
        }
        #endregion XAML Event Handlers
    }
    
}
