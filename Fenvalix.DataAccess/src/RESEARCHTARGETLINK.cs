/*
 * Link row that joins a research objective to a target given by TARGETID, with a non-nullable
 * TARGETTYPE that qualifies that ID, plus free-text DETAILNOTES.
 */
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataAccess
{
    public class RESEARCHTARGETLINK
    {
        [Key]
        public long? RESEARCHTARGETID { get; set; } 

        public long? RESEARCHOBJECTIVEID { get; set; } 

        public long? TARGETID { get; set; } 

        public long TARGETTYPE { get; set; } 

        public string DETAILNOTES { get; set; } 
    }
}
