/*
 * Wraps a DateFieldModel. Eleven scalar properties (six strings and five enums from
 * Fenvalix.Common) each get a get/set pair, an original value and an IsChanged flag through the
 * ModelWrapper base. There is also a Dates collection of DateModelVM wrappers, which the override
 * of InitializeCollectionProperties builds. Each DateModel in the model's list becomes one
 * DateModelVM in the same order, and the wrapper collection is then registered alongside the
 * model's own Dates list. A DateFieldModel therefore needs a non-null Dates list, or
 * initialization throws.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using System;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    public class DateFieldModelVM : ModelWrapper<DateFieldModel>
    {
        public DateFieldModelVM(DateFieldModel model) : base(model) { }
   		// property wrappers 
        public string Text      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TextOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool TextIsChanged { get { return GetIsChanged(nameof(Text)); } }  
   		// property wrappers 
        public EDateModifier Modifier      
        {      
            get { return GetValue<EDateModifier>(); }
            set { SetValue(value); }
        }
        public EDateModifier ModifierOriginalValue { get { return GetOriginalValue<EDateModifier>(); } }
        public bool ModifierIsChanged { get { return GetIsChanged(nameof(Modifier)); } }  
   		// property wrappers 
        public EDateModifier Qualifier      
        {      
            get { return GetValue<EDateModifier>(); }
            set { SetValue(value); }
        }
        public EDateModifier QualifierOriginalValue { get { return GetOriginalValue<EDateModifier>(); } }
        public bool QualifierIsChanged { get { return GetIsChanged(nameof(Qualifier)); } }  
   		// property wrappers 
        public EDateType DateType      
        {      
            get { return GetValue<EDateType>(); }
            set { SetValue(value); }
        }
        public EDateType DateTypeOriginalValue { get { return GetOriginalValue<EDateType>(); } }
        public bool DateTypeIsChanged { get { return GetIsChanged(nameof(DateType)); } }  
   		// property wrappers 
        public string StoredFormat      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string StoredFormatOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool StoredFormatIsChanged { get { return GetIsChanged(nameof(StoredFormat)); } }  
   		// property wrappers 
        public string SortDate      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string SortDateOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool SortDateIsChanged { get { return GetIsChanged(nameof(SortDate)); } }  
   		// property wrappers 
        public string StartingMatchDate      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string StartingMatchDateOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool StartingMatchDateIsChanged { get { return GetIsChanged(nameof(StartingMatchDate)); } }  
   		// property wrappers 
        public string EndingMatchDate      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string EndingMatchDateOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool EndingMatchDateIsChanged { get { return GetIsChanged(nameof(EndingMatchDate)); } }  
   		// property wrappers 
        public string DateVersion      
        {      
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string DateVersionOriginalValue { get { return GetOriginalValue<string>(); } }
        public bool DateVersionIsChanged { get { return GetIsChanged(nameof(DateVersion)); } }  
   		// property wrappers 
        public EDateSource DateSource      
        {      
            get { return GetValue<EDateSource>(); }
            set { SetValue(value); }
        }
        public EDateSource DateSourceOriginalValue { get { return GetOriginalValue<EDateSource>(); } }
        public bool DateSourceIsChanged { get { return GetIsChanged(nameof(DateSource)); } }  
   		// property wrappers 
        public EDateCalendar Calendar      
        {      
            get { return GetValue<EDateCalendar>(); }
            set { SetValue(value); }
        }
        public EDateCalendar CalendarOriginalValue { get { return GetOriginalValue<EDateCalendar>(); } }
        public bool CalendarIsChanged { get { return GetIsChanged(nameof(Calendar)); } }  
        /// <summary>
        /// This has a public setter, and the instance assigned in InitializeCollectionProperties is
        /// the one passed to RegisterCollection.
        /// </summary>
        public ChangeTrackingCollection<DateModelVM> Dates { get; set; }
        protected override void InitializeCollectionProperties(DateFieldModel model)
        {
            // A null list is rejected with an ArgumentException naming Dates, while an empty list
            // is accepted and gives an empty collection.
            if (model.Dates == null)
            {
                throw new ArgumentException(
                $"{nameof(model.Dates)} cannot be null");
            }
    
            // Select maps each DateModel to a new DateModelVM and keeps the order, so a model list
            // of three dates yields three wrappers at the same positions.
            Dates = new ChangeTrackingCollection<DateModelVM>(
                model.Dates.Select(e => new DateModelVM(e)));
            // This must follow the assignment above, since it passes the freshly built Dates
            // collection together with model.Dates.
            RegisterCollection(Dates, model.Dates);
        }
    }
}
