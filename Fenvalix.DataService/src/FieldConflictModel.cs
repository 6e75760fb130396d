/*
 * Holds one field whose value differs between two alternatives, so a view can show both texts side
 * by side and bind a selection flag to each. Every setter stores the value and then raises
 * PropertyChanged with the property's name as a literal string, even when the value is unchanged.
 */
using DevExpress.Mvvm;

namespace Fenvalix.DataService
{
    public class FieldConflictModel : ViewModelBase
    {

        #region PROPERTIES

        /// <summary>
        /// The two codes are stored as given; no range or lookup check runs on assignment.
        /// </summary>
        private long _InfoDescCode;
        public long InfoDescCode
        {
            get { return _InfoDescCode; }
            set { 
                _InfoDescCode = value; 
                RaisePropertyChanged("InfoDescCode"); }
        }
        private long _InfoTypeCode;
        public long InfoTypeCode
        {
            get { return _InfoTypeCode; }
            set { 
                _InfoTypeCode = value; 
                RaisePropertyChanged("InfoTypeCode"); }
        }
        private string _FieldLabel;
        public string FieldLabel
        {
            get { return _FieldLabel; }
            set { 
                _FieldLabel = value; 
                RaisePropertyChanged("FieldLabel"); }
        }
        private string _Alt1Text;
        public string Alt1Text
        {
            get { return _Alt1Text; }
            set { 
                _Alt1Text = value; 
                RaisePropertyChanged("Alt1Text"); }
        }
        /// <summary>
        /// IsSelected1 and IsSelected2 are independent flags; nothing here clears one when the
        /// other is set, so allowing at most one choice per field is left to the caller or the
        /// view.
        /// </summary>
        private bool _IsSelected1;
        public bool IsSelected1
        {
            get { return _IsSelected1; }
            set { 
                _IsSelected1 = value; 
                RaisePropertyChanged("IsSelected1"); }
        }
        private string _Alt2Text;
        public string Alt2Text
        {
            get { return _Alt2Text; }
            set { 
                _Alt2Text = value; 
                RaisePropertyChanged("Alt2Text"); }
        }
        private bool _IsSelected2;
        public bool IsSelected2
        {
            get { return _IsSelected2; }
            set
            {
                _IsSelected2 = value;
                RaisePropertyChanged("IsSelected2");
            }
        }
        private string _FieldGroupName;
        public string FieldGroupName
        {
            get { return _FieldGroupName; }
            set { 
                _FieldGroupName = value; 
                RaisePropertyChanged("FieldGroupName"); }
        }

        #endregion
    }
}
