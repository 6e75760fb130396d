using Fenvalix.Common;
using Fenvalix.Models;
using System.ComponentModel.DataAnnotations;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Fenvalix.DataService.Wrappers
{
    //-- Begin Code 
    public class FieldDataModelVM : ModelWrapper<FieldDataModel>
    {
        /// <summary>
        /// Wraps one field value. Each of the three typed slots is tracked on its own.
        /// </summary>
        public FieldDataModelVM(FieldDataModel model) : base(model)
        {
        }
        //-- End Code 

        //-- Begin Code 
        public string StrValue
        {
            // Null is a distinct value, so changing it from null to an empty string counts as a
            // change.
            get => GetValue<string>();            set => SetValue(value);
        }

        public string StrValueOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<string>();
        }

        public bool StrValueIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(StrValue));
        }
        //-- End Code 

        //-- Begin Code 
        public long IntValue
        {
            // Value type, so this never holds null. Its original value also cannot be null.
            get => GetValue<long>();            set => SetValue(value);
        }

        public long IntValueOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long>();
        }

        public bool IntValueIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(IntValue));
        }
        //-- End Code 

        //-- Begin Code 
        public bool BoolValue
        {
            // Tracked separately. Setting StrValue does not touch IntValue or BoolValue, or the
            // other way round.
            get => GetValue<bool>();            set => SetValue(value);
        }

        public bool BoolValueOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<bool>();
        }

        public bool BoolValueIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(BoolValue));
        }
        //-- End Code 
    }
    //-- End Code
}
