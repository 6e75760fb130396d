/*
 * Wraps a list value lookup model with an id, an optional info type code and a text value. Each
 * field has OriginalValue and IsChanged companions, and all are forwarded to the ModelWrapper base
 * under keys equal to the property names.
 */
using System.Windows;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class LISTVALUELOOKUPVM : ModelWrapper<Fenvalix.Models.LISTVALUELOOKUP>
    {
        public LISTVALUELOOKUPVM(Fenvalix.Models.LISTVALUELOOKUP model) : base(model) { }

        /// <summary>
        /// Unlike INFOTYPECODE, this is a non-nullable long and cannot hold null.
        /// </summary>
        public long LISTVALUEID    {
           get { return this.GetValue<long>("LISTVALUEID"); }
           set { this.SetValue<long>(value, "LISTVALUEID"); }
       }

       public long LISTVALUEIDOriginalValue    {
            get { return this.GetOriginalValue<long>("LISTVALUEID"); }
        }

        public bool LISTVALUEIDIsChanged     {
            get { return GetIsChanged("LISTVALUEID"); }
        }

        /// <summary>
        /// Same long? type as INFORMATIONDESCRIPTORVM.INFOTYPECODE, so codes can be matched with
        /// ==, where a null code matches only another null.
        /// </summary>
        public long? INFOTYPECODE    {
           get { return this.GetValue<long?>("INFOTYPECODE"); }
           set { this.SetValue<long?>(value, "INFOTYPECODE"); }
       }

       public long? INFOTYPECODEOriginalValue    {
            get { return this.GetOriginalValue<long?>("INFOTYPECODE"); }
        }

        public bool INFOTYPECODEIsChanged     {
            get { return GetIsChanged("INFOTYPECODE"); }
        }

        /// <summary>
        /// The property name VALUE differs from the setter's value keyword only by case. Inside the
        /// setter, value is the incoming string, and "VALUE" is the key passed to the base.
        /// </summary>
        public string VALUE    {
           get { return this.GetValue<string>("VALUE"); }
           set { this.SetValue<string>(value, "VALUE"); }
       }

       public string VALUEOriginalValue    {
            get { return this.GetOriginalValue<string>("VALUE"); }
        }

        public bool VALUEIsChanged     {
            get { return GetIsChanged("VALUE"); }
        }

    }
}
