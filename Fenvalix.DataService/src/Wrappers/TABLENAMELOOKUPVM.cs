/*
 * Wraps a TABLENAMELOOKUP model, exposing its ID and TABLENAME as tracked properties. Both go
 * through the base accessors using their own string keys.
 */
namespace Fenvalix.DataService.Wrappers
{
    public class TABLENAMELOOKUPVM : ModelWrapper<Fenvalix.Models.TABLENAMELOOKUP>
    {
        public TABLENAMELOOKUPVM(Fenvalix.Models.TABLENAMELOOKUP model) : base(model) { }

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
        /// TABLENAME is stored as given. There is no trimming, case change or null check here.
        /// </summary>
        public string TABLENAME
        {
            get { return GetValue<string>("TABLENAME"); }
            set { SetValue<string>(value, "TABLENAME"); }
        }
        public string TABLENAMEOriginalValue
        {
            get { return GetOriginalValue<string>("TABLENAME"); }
        }
        public bool TABLENAMEIsChanged
        {
            get { return GetIsChanged("TABLENAME"); }
        }
    }
}
