/*
 * Wraps a class lookup model and exposes its id, class code, name, sort order and update time as
 * read-write properties. Each property has matching OriginalValue and IsChanged members. All reads
 * and writes go to the ModelWrapper base under string keys equal to the property names, and the
 * class holds no state of its own.
 */
using System;
using System.Windows;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class INFOCLASSLOOKUPVM : ModelWrapper<Fenvalix.Models.INFOCLASSLOOKUP>
    {
        /// <summary>
        /// The model goes straight to the base constructor.
        /// </summary>
        public INFOCLASSLOOKUPVM(Fenvalix.Models.INFOCLASSLOOKUP model) : base(model) { }

        public long ID    {
           get { return this.GetValue<long>("ID"); }
           set { this.SetValue<long>(value, "ID"); }
       }

       public long IDOriginalValue    {
            get { return this.GetOriginalValue<long>("ID"); }
        }

        public bool IDIsChanged     {
            get { return GetIsChanged("ID"); }
        }

        /// <summary>
        /// ID and CLASSCODE are both long but use separate keys, so setting one leaves the other
        /// untouched.
        /// </summary>
        public long CLASSCODE    {
           get { return this.GetValue<long>("CLASSCODE"); }
           set { this.SetValue<long>(value, "CLASSCODE"); }
       }

       public long CLASSCODEOriginalValue    {
            get { return this.GetOriginalValue<long>("CLASSCODE"); }
        }

        public bool CLASSCODEIsChanged     {
            get { return GetIsChanged("CLASSCODE"); }
        }

        public string CLASSNAME    {
           get { return this.GetValue<string>("CLASSNAME"); }
           set { this.SetValue<string>(value, "CLASSNAME"); }
       }

       public string CLASSNAMEOriginalValue    {
            get { return this.GetOriginalValue<string>("CLASSNAME"); }
        }

        public bool CLASSNAMEIsChanged     {
            get { return GetIsChanged("CLASSNAME"); }
        }

        /// <summary>
        /// No ordering or uniqueness is enforced here, so two lookups can hold the same SORTORDER.
        /// </summary>
        public int SORTORDER    {
           get { return this.GetValue<int>("SORTORDER"); }
           set { this.SetValue<int>(value, "SORTORDER"); }
       }

       public int SORTORDEROriginalValue    {
            get { return this.GetOriginalValue<int>("SORTORDER"); }
        }

        public bool SORTORDERIsChanged     {
            get { return GetIsChanged("SORTORDER"); }
        }

        /// <summary>
        /// Nullable, so the setter accepts null and UPDATEDDATEOriginalValue can also return null.
        /// Check HasValue before reading .Value on either.
        /// </summary>
        public System.DateTime? UPDATEDDATE    {
           get { return this.GetValue<System.DateTime?>("UPDATEDDATE"); }
           set { this.SetValue<System.DateTime?>(value, "UPDATEDDATE"); }
       }

       public System.DateTime? UPDATEDDATEOriginalValue    {
            get { return this.GetOriginalValue<System.DateTime?>("UPDATEDDATE"); }
        }

        public bool UPDATEDDATEIsChanged     {
            get { return GetIsChanged("UPDATEDDATE"); }
        }

    }
}
