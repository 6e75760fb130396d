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
    public class FAMILYGROUPVM : ModelWrapper<FAMILYGROUP>
    {
        /// <summary>
        /// Wraps a family group record so that each stored value can be read together with its
        /// original value and its changed state. The model is handed straight to the base wrapper,
        /// and this class adds no state of its own.
        /// </summary>
        public FAMILYGROUPVM(FAMILYGROUP model) : base(model)
        {
        }
        #region Standard Properties

        /// <summary>
        /// Key of the family group. It is tracked like every other field, so assigning it marks
        /// FAMILYGROUPIDIsChanged until the change is accepted or reverted.
        /// </summary>
        public long FAMILYGROUPID
        {
            // The getter and setter name no field. GetIsChanged below looks the property up by
            // nameof, so renaming this property also renames the key its change state is stored
            // under.
            get => GetValue<long>();            set => SetValue(value);
        }

        public long FAMILYGROUPIDOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long>();
        }

        public bool FAMILYGROUPIDIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(FAMILYGROUPID));
        }
        #endregion

        //-- Begin Code 
        public long? HIGHERFAMILYID
        {
            // Nullable, so a group may have no HIGHERFAMILYID. Setting it to null counts as a
            // change just like any other value.
            get => GetValue<long?>();            set => SetValue(value);
        }

        /// <summary>
        /// Null here means the value was null when it was tracked or last accepted.
        /// </summary>
        public long? HIGHERFAMILYIDOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long?>();
        }

        public bool HIGHERFAMILYIDIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(HIGHERFAMILYID));
        }
        //-- End Code 

        //-- Begin Code 
        public long? DOCUMENTID
        {
            // Nullable link; null is a valid stored value, not an error.
            get => GetValue<long?>();            set => SetValue(value);
        }

        public long? DOCUMENTIDOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long?>();
        }

        public bool DOCUMENTIDIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(DOCUMENTID));
        }
        //-- End Code 

        //-- Begin Code 
        public string TITLE
        {
            // Strings are tracked as whole values. Null and an empty string are distinct values to
            // the wrapper.
            get => GetValue<string>();            set => SetValue(value);
        }

        public string TITLEOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<string>();
        }

        public bool TITLEIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(TITLE));
        }
        //-- End Code 

        //-- Begin Code 
        public bool TITLELOCKED
        {
            // Tracked like the other fields; this class enforces no link between TITLELOCKED and
            // TITLE.
            get => GetValue<bool>();            set => SetValue(value);
        }

        public bool TITLELOCKEDOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<bool>();
        }

        public bool TITLELOCKEDIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(TITLELOCKED));
        }
        //-- End Code 

        //-- Begin Code 
        public string REMARKS
        {
            // Free-text field. Null is allowed and is never replaced with an empty string here.
            get => GetValue<string>();            set => SetValue(value);
        }

        public string REMARKSOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<string>();
        }

        public bool REMARKSIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(REMARKS));
        }
        //-- End Code 

        //-- Begin Code 
        public string RATIONALE
        {
            // Free-text field, tracked the same way as REMARKS.
            get => GetValue<string>();            set => SetValue(value);
        }

        public string RATIONALEOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<string>();
        }

        public bool RATIONALEIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(RATIONALE));
        }
        //-- End Code 

        //-- Begin Code 
        public string INFORMANT
        {
            // Free-text field. Null is kept as null.
            get => GetValue<string>();            set => SetValue(value);
        }

        public string INFORMANTOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<string>();
        }

        public bool INFORMANTIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(INFORMANT));
        }
        //-- End Code 

        //-- Begin Code 
        public long? INFORATING
        {
            // Nullable number. No range is enforced by this wrapper, so any long or null is
            // accepted.
            get => GetValue<long?>();            set => SetValue(value);
        }

        public long? INFORATINGOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long?>();
        }

        public bool INFORATINGIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(INFORATING));
        }
        //-- End Code 

        //-- Begin Code 
        public string EVIDENCEASSESSMENT
        {
            // Free-text field, tracked the same way as REMARKS.
            get => GetValue<string>();            set => SetValue(value);
        }

        public string EVIDENCEASSESSMENTOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<string>();
        }

        public bool EVIDENCEASSESSMENTIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(EVIDENCEASSESSMENT));
        }
        //-- End Code 

        //-- Begin Code 
        public long? CREATEDBYID
        {
            // Audit fields are ordinary tracked properties. Writing them marks the wrapper changed
            // like any user edit.
            get => GetValue<long?>();            set => SetValue(value);
        }

        public long? CREATEDBYIDOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long?>();
        }

        public bool CREATEDBYIDIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(CREATEDBYID));
        }
        //-- End Code 

        //-- Begin Code 
        public DateTime? CREATEDDATE
        {
            // Nullable DateTime, stored as given with no conversion in this class.
            get => GetValue<DateTime?>();            set => SetValue(value);
        }

        public DateTime? CREATEDDATEOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<DateTime?>();
        }

        public bool CREATEDDATEIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(CREATEDDATE));
        }
        //-- End Code 

        //-- Begin Code 
        public long? UPDATEDBYID
        {
            // Audit field. Nothing here sets it automatically when other fields change.
            get => GetValue<long?>();            set => SetValue(value);
        }

        public long? UPDATEDBYIDOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long?>();
        }

        public bool UPDATEDBYIDIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(UPDATEDBYID));
        }
        //-- End Code 

        //-- Begin Code 
        public DateTime? UPDATEDDATE
        {
            // Audit field. Nothing here sets it automatically when other fields change.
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
