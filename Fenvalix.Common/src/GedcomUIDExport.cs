/*
 * Holds three switches for whether exports include Universal User IDs, one per target program. The
 * attributes give a property grid its category, captions and help text, and Json.NET's opt-out
 * mode serializes every public property unless it is marked to be ignored.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Schema;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Common
{
    [JsonObject(MemberSerialization.OptOut)]
    public class GedcomUIDExport
    {
        [Display(), CategoryAttribute("Import/Export"), DisplayName("Family Historian"), Description("When exporting records to Family Historian, include applicable Universal User IDs (appears in the Individual's Facts).")]
        public bool FamilyHistorian { get; set; }

        [Display(), CategoryAttribute("Import/Export"), DisplayName("FamilyTreeMaker"), Description("When exporting records to FamilyTreeMaker, include applicable Universal User IDs (appears in the Individual's Events).")]
        public bool FamilyTreeMaker { get; set; }

        [Display(), CategoryAttribute("Import/Export"), DisplayName("GEDCOM file (no specific target program)"), Description("When exporting records to a generic GEDCOM file, include Universal User IDs (unique ID given to each person to support identification of duplicates).")]
        public bool UntargetedGedcoms { get; set; }


        /// <summary>
        /// Returns an empty string, so any text shown for the object itself is empty instead of the
        /// default type name.
        /// </summary>
        public override string ToString()
        {
            return "";
        }
    }
}
