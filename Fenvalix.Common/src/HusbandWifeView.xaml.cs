using Newtonsoft.Json.Linq;
using System.Windows.Input;


namespace Fenvalix.Common
{
    /// <summary>
    /// Interaction logic for HusbandWifeView.xaml
    /// </summary>
    public partial class HusbandWifeView : DevExpress.Xpf.Core.ThemedWindow, System.ComponentModel.INotifyPropertyChanged
    {
        /// <summary>
        /// Members are looked up in this family by FenvalixID; set by ShowModal before any lookup.
        /// </summary>
        Family _family;
        FamilyMember _parent1;
        FamilyMember _parent2;
        bool _isSingleParent = false;
        /// <summary>
        /// -1 means no role assigned; IsFather and IsMother treat any negative value as unset.
        /// </summary>
        long _fatherID = -1;
        long _motherID = -1;

        CSyncExport _syncExport;

        public string MainLabelText { get; set; }
        public string GroupBoxText { get; set; }

        public bool Person1 { get; set; }
        public bool Person2 { get; set; }

        public string Person1Name { get; set; }
        public string Person2Name  { get; set; }

        public long FatherID { get { return _fatherID; } }
        public long MotherID { get { return _motherID; } }
  
        /// <summary>
        /// Scales the content and the window by the global zoom factor, so a scale of 1.5 turns the
        /// 420x230 window into 630x345.
        /// </summary>
        public HusbandWifeView()
        {
            InitializeComponent();

            double scale = FenvalixGlobal.ZoomScale;
            ((System.Windows.FrameworkElement)this.Content).LayoutTransform = new System.Windows.Media.ScaleTransform(scale, scale);
            this.Height = this.Height * scale;
            this.Width = this.Width * scale;
        }

        /// <summary>
        /// Passing only FenvalixID1 asks whether that person is father or mother; passing both asks
        /// which one is the husband. Results are read back through FatherID and MotherID.
        /// </summary>
        public void ShowModal(CSyncExport aSyncExport, Family aFamily, long FenvalixID1, long FenvalixID2 = 0)
        {
            _syncExport = aSyncExport;
            _family = aFamily;

            // With neither ID positive there is no one to choose, so ShowModal returns without
            // showing the dialog; FatherID and MotherID stay -1.
            if(FenvalixID1 <= 0 && FenvalixID2 <= 0)
            {
                // user can't select neither partner
                return;
            }

            if(FenvalixID2 <= 0)
            {
                // A single positive ID must match a member of the family, otherwise ShowModal
                // returns without showing the dialog.
                _parent1 = GetMember(FenvalixID1);
                if(_parent1 != null)
                {
                    // Single-parent mode reuses the two radio buttons as Father and Mother labels
                    // rather than as names.
                    _isSingleParent = true;
                    this.Title = "Designation of Family Role";
                    OnPropertyChanged("Title");
                    this.MainLabelText = string.Format( "It is unclear whether {0} is the father or mother." , _parent1.Name );
                    OnPropertyChanged("MainLabelText");

                    this.GroupBoxText = "Select the role of this person: ";
                    OnPropertyChanged("GroupBoxText");

                    Person1Name = "Father";
                    OnPropertyChanged("Person1Name");

                    // Father is preselected, so closing without changing anything assigns the
                    // father role.
                    Person1 = true;
                    OnPropertyChanged("Person1");

                    Person2Name = "Mother";
                    OnPropertyChanged("Person2Name");
                }
                else
                {
                    return;
                }
            }
            else
            {
                _parent1 = GetMember(FenvalixID1);
                _parent2 = GetMember(FenvalixID2);
                if(_parent1 != null && _parent2 != null)
                {
                    this.Title = "Designation of Husband";
                    OnPropertyChanged("Title");
                    this.MainLabelText = "The husband and wife designations in this relationship are unclear.";
                    OnPropertyChanged("MainLabelText");
                    this.GroupBoxText = "Select the Husband in this couple: ";
                    OnPropertyChanged("GroupBoxText");
                    
                    Person1Name = _parent1.Name;
                    OnPropertyChanged("Person1Name");
                    
                    Person2Name = _parent2.Name;
                    OnPropertyChanged("Person2Name");

                    // The first person is preselected as husband, so an unchanged choice keeps
                    // FenvalixID1 as father.
                    Person1 = true;
                    OnPropertyChanged("Person1");
                }
                else
                {
                    return;
                }
            }

            // Clears any busy cursor so the modal dialog gets the normal pointer.
            Mouse.OverrideCursor = null;
            this.ShowDialog();
        }

        /// <summary>
        /// Returns the first member with the given ID, or null when none matches.
        /// </summary>
        FamilyMember GetMember(long aFenvalixID)
        {
            foreach(FamilyMember member in _family)
            {
                if(member.FenvalixID == aFenvalixID)
                {
                    return member;
                }
            }
            return null;
        }

        public bool IsFather(long clzID)
        {
            return (clzID == _fatherID && _fatherID > -1);
        }

        /// <summary>
        /// Takes an int, unlike IsFather; the int widens to long for the comparison.
        /// </summary>
        public bool IsMother(int clzID)
        {
            return (clzID == _motherID && _motherID > -1);
        }

        /// <summary>
        /// Closing the shown dialog by any route runs the same assignment as OK, so FatherID and
        /// MotherID are filled in and DialogResult is true. When ShowModal returned without showing
        /// it, a caller's Close() still raises Closing, and nothing is chosen.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (_parent1 == null || (!_isSingleParent && _parent2 == null))
            {
                return;
            }
            Button_Click(sender, new System.Windows.RoutedEventArgs());
        }

        private void Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Reads only Person1, relying on the radio group to keep Person2 as its opposite.
            if(_isSingleParent)
            {
                if(Person1)
                {
                    _fatherID = _parent1.FenvalixID;
                    _motherID = -1;
                }
                else
                {
                    _fatherID = -1;
                    _motherID = _parent1.FenvalixID;
                }
            }
            else if(Person1)
            {
                _fatherID = _parent1.FenvalixID;
                _motherID = _parent2.FenvalixID;
            }
            else
            {
                _fatherID = _parent2.FenvalixID;
                _motherID = _parent1.FenvalixID;
            }

            this.DialogResult = true;
        }

        #region INotifyPropertyChanged Members

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The XAML binds to plain auto-properties, so every change must raise this event by name
        /// for the UI to refresh.
        /// </summary>
        public void OnPropertyChanged(string caller = null)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(caller));
        }

        #endregion
    }
}
