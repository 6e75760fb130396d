/*
 * Wraps a DateModel, the element type held in DateFieldModelVM's Dates collection. It exposes Day,
 * Month, Year, Phrase, BC and Doubled, each as a get/set pair through the ModelWrapper base with
 * an original value and an IsChanged flag.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class DateModelVM : ModelWrapper<DateModel>
    {
        public DateModelVM(DateModel model) : base(model) { }
   		// property wrappers 
        public int Day      
        {      
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }
        public int DayOriginalValue { get { return GetOriginalValue<int>(); } }
        public bool DayIsChanged { get { return GetIsChanged(nameof(Day)); } }  
   		// property wrappers 
        public int Month      
        {      
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }
        public int MonthOriginalValue { get { return GetOriginalValue<int>(); } }
        public bool MonthIsChanged { get { return GetIsChanged(nameof(Month)); } }  
   		// property wrappers 
        public int Year      
        {      
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }
        public int YearOriginalValue { get { return GetOriginalValue<int>(); } }
        public bool YearIsChanged { get { return GetIsChanged(nameof(Year)); } }  
   		// property wrappers 
        public string Phrase      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string PhraseOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool PhraseIsChanged { get { return GetIsChanged(nameof(Phrase)); } }  
   		// property wrappers 
        public bool BC      
        {      
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool BCOriginalValue { get { return GetOriginalValue<bool>(); } }
        public bool BCIsChanged { get { return GetIsChanged(nameof(BC)); } }  
   		// property wrappers 
        public bool Doubled      
        {      
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool DoubledOriginalValue { get { return GetOriginalValue<bool>(); } }
        /// <summary>
        /// The flag is keyed by nameof(Doubled), so it follows the property through a rename.
        /// </summary>
        public bool DoubledIsChanged { get { return GetIsChanged(nameof(Doubled)); } }  
    }

    }
