/*
 * Wraps a SYSTEM model and exposes its ID, FIELD and VALUE columns as tracked properties. Each
 * column is reached through the base wrapper's accessors using a matching string key.
 */
namespace Fenvalix.DataService.Wrappers
{
    public class SYSTEMVM : ModelWrapper<Fenvalix.Models.SYSTEM>
    {
        public SYSTEMVM(Fenvalix.Models.SYSTEM model) : base(model) { }

        public long ID
        {
            get { return GetValue<long>("ID"); }
            set { SetValue<long>(value, "ID"); }
        }
        public long IDOriginalValue
        {
            get { return GetOriginalValue<long>("ID"); }
        }
        public bool IDIsChanged
        {
            get { return GetIsChanged("ID"); }
        }

        /// <summary>
        /// FIELD and VALUE are separate keys, and both are plain strings that may be null. Changing
        /// one leaves the other's IsChanged flag as it was.
        /// </summary>
        public string FIELD
        {
            get { return GetValue<string>("FIELD"); }
            set { SetValue<string>(value, "FIELD"); }
        }
        public string FIELDOriginalValue
        {
            get { return GetOriginalValue<string>("FIELD"); }
        }
        public bool FIELDIsChanged
        {
            get { return GetIsChanged("FIELD"); }
        }

        public string VALUE
        {
            get { return GetValue<string>("VALUE"); }
            set { SetValue<string>(value, "VALUE"); }
        }
        public string VALUEOriginalValue
        {
            get { return GetOriginalValue<string>("VALUE"); }
        }
        public bool VALUEIsChanged
        {
            get { return GetIsChanged("VALUE"); }
        }
    }
}
