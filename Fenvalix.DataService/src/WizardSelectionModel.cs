/*
 * Represents one selectable entry in a wizard list: an ID, display text and a check flag. Each
 * raises PropertyChanged by literal name on every set, even when the value is unchanged.
 */
using DevExpress.Mvvm;
using System;

namespace Fenvalix.DataService
{
    public class WizardSelectionModel : ViewModelBase
    {
        private Int64 _FenvalixID;
        public Int64 FenvalixID
        {
            get { return _FenvalixID; }
            set { 
                _FenvalixID = value; 
                RaisePropertyChanged("FenvalixID"); }
        }
        private string _Text;
        public string Text
        {
            get { return _Text; }
            set { 
                _Text = value;
                RaisePropertyChanged("Text");
            }
        }
        /// <summary>
        /// Selecting one entry does not clear others; any single-choice rule must be kept outside
        /// this class.
        /// </summary>
        private bool _IsSelected;
        public bool IsSelected
        {
            get { return _IsSelected; }
            set { 
                _IsSelected = value;
                RaisePropertyChanged("IsSelected");
            }
        }

    }
}
