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
    public class FAMILYRELATIONSHIPLOOKUPVM : ModelWrapper<FAMILYRELATIONSHIPLOOKUP>
    {
        /// <summary>
        /// Wraps one relationship lookup row. The model goes to the base wrapper unchanged.
        /// </summary>
        public FAMILYRELATIONSHIPLOOKUPVM(FAMILYRELATIONSHIPLOOKUP model) : base(model)
        {
        }
        #region Standard Properties

        public long ID
        {
            // The key is itself tracked, so changing ID sets IDIsChanged like any other field.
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
        public long RELATIIONSHIPCODE
        {
            // Property name is used as the tracking key through nameof. Renaming it moves the key
            // with it.
            get => GetValue<long>();            set => SetValue(value);
        }

        public long RELATIIONSHIPCODEOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long>();
        }

        public bool RELATIIONSHIPCODEIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(RELATIIONSHIPCODE));
        }
        //-- End Code 

        //-- Begin Code 
        public bool ISPARENT
        {
            // Plain tracked flag. This wrapper applies no rule between ISPARENT and STANDARD.
            get => GetValue<bool>();            set => SetValue(value);
        }

        public bool ISPARENTOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<bool>();
        }

        public bool ISPARENTIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(ISPARENT));
        }
        //-- End Code 

        //-- Begin Code 
        public bool STANDARD
        {
            // Plain tracked flag, independent of ISPARENT here.
            get => GetValue<bool>();            set => SetValue(value);
        }

        public bool STANDARDOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<bool>();
        }

        public bool STANDARDIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(STANDARD));
        }
        //-- End Code 

        //-- Begin Code 
        public DateTime? UPDATEDDATE
        {
            // Nullable; null is a valid original and current value.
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
