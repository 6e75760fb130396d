/*
 * Wraps a name lookup model holding a name id, a subject type and the name text. Each field is
 * forwarded, with OriginalValue and IsChanged companions, to the ModelWrapper base under a key
 * equal to its name.
 */
using System.Windows;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class NAMELOOKUPVM : ModelWrapper<Fenvalix.Models.NAMELOOKUP>
    {
        public NAMELOOKUPVM(Fenvalix.Models.NAMELOOKUP model) : base(model) { }

        public long NAMEID    {
           get { return this.GetValue<long>("NAMEID"); }
           set { this.SetValue<long>(value, "NAMEID"); }
       }

       public long NAMEIDOriginalValue    {
            get { return this.GetOriginalValue<long>("NAMEID"); }
        }

        public bool NAMEIDIsChanged     {
            get { return GetIsChanged("NAMEID"); }
        }

        /// <summary>
        /// This is an int here but long? in INFORMATIONDESCRIPTORVM. Comparing the two works
        /// because int converts implicitly to long?, but copying the other way needs a null check
        /// and a cast.
        /// </summary>
        public int SUBJECTTYPE    {
           get { return this.GetValue<int>("SUBJECTTYPE"); }
           set { this.SetValue<int>(value, "SUBJECTTYPE"); }
       }

       public int SUBJECTTYPEOriginalValue    {
            get { return this.GetOriginalValue<int>("SUBJECTTYPE"); }
        }

        public bool SUBJECTTYPEIsChanged     {
            get { return GetIsChanged("SUBJECTTYPE"); }
        }

        /// <summary>
        /// Name text is stored as given and is not checked for empty or null here.
        /// </summary>
        public string NAMETEXT    {
           get { return this.GetValue<string>("NAMETEXT"); }
           set { this.SetValue<string>(value, "NAMETEXT"); }
       }

       public string NAMETEXTOriginalValue    {
            get { return this.GetOriginalValue<string>("NAMETEXT"); }
        }

        public bool NAMETEXTIsChanged     {
            get { return GetIsChanged("NAMETEXT"); }
        }

    }
}
