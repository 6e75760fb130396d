/*
 * Links a research objective to a target of a given type, with notes and display strings that all
 * start empty.
 */
namespace Fenvalix.Models
{
    using System.ComponentModel.DataAnnotations;
    using Fenvalix.Common;

    public class RESEARCHTARGETLINK
    {
        /// <summary>
        /// The key is marked nullable, so a link not yet stored can exist with no ID.
        /// </summary>
        [Key]
        public long? RESEARCHTARGETID { get; set; }

        public long? RESEARCHOBJECTIVEID { get; set; }

        public long? TARGETID { get; set; }

        public EResearchTargetType TARGETTYPE { get; set; }

        /// <summary>
        /// These string members start as empty strings, so list and tooltip display never meets
        /// null unless a caller assigns it.
        /// </summary>
        public string DETAILNOTES { get; set; } = string.Empty;

        public string LinkTitle { get; set; } = string.Empty;

        public string LinkAltID { get; set; } = string.Empty;

        public string AltField1 { get; set; } = string.Empty;

        public string AltField2 { get; set; } = string.Empty;

        public string ToolTipText { get; set; } = string.Empty;
    }
}
