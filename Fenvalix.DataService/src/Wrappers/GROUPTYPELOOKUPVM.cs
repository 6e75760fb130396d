using Fenvalix.Common;
using Fenvalix.Models;
using System;
using System.ComponentModel.DataAnnotations;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Fenvalix.DataService.Wrappers
{
    //-- Begin Code 
    public class GROUPTYPELOOKUPVM : ModelWrapper<GROUPTYPELOOKUP>
    {
        /// <summary>
        /// Wraps one group type lookup row. The model goes to the base wrapper unchanged.
        /// </summary>
        public GROUPTYPELOOKUPVM(GROUPTYPELOOKUP model) : base(model)
        {
        }
        #region Standard Properties

        public long ID
        {
            // The key is tracked too; assigning it sets IDIsChanged.
            get => GetValue<long>();            set => SetValue(value);
        }

        public long IDOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long>();
        }

        public bool IDIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(ID));
        }
        #endregion

        //-- Begin Code 
        public long GROUPTYPECODE
        {
            // Plain tracked code, with no uniqueness check here.
            get => GetValue<long>();            set => SetValue(value);
        }

        public long GROUPTYPECODEOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long>();
        }

        public bool GROUPTYPECODEIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(GROUPTYPECODE));
        }
        //-- End Code 

        //-- Begin Code 
        public string GROUPTYPENAME
        {
            // Null name is allowed and kept as null.
            get => GetValue<string>();            set => SetValue(value);
        }

        public string GROUPTYPENAMEOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<string>();
        }

        public bool GROUPTYPENAMEIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(GROUPTYPENAME));
        }
        //-- End Code 

        //-- Begin Code 
        public DateTime? UPDATEDDATE
        {
            // Nullable; null is a valid stored value.
            get => GetValue<DateTime?>();            set => SetValue(value);
        }

        public DateTime? UPDATEDDATEOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<DateTime?>();
        }

        public bool UPDATEDDATEIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(UPDATEDDATE));
        }
        //-- End Code 
    }
    //-- End Code
}
