/*
 * Plain record for one event row, keyed by EVENTID, with nullable links, free-text fields and
 * nullable audit stamps; it has no behavior of its own.
 */
using System;
using System.ComponentModel.DataAnnotations;
using Fenvalix.Common;

namespace Fenvalix.Models
{
    public class EVENT
    {
        [Key]
        public long EVENTID { get; set; }

        public long? HIGHEREVENTID { get; set; }

        public long? DOCUMENTID { get; set; }

        public long? EVENTTYPECODE { get; set; }

        public string TITLE { get; set; }

        public string SUBJECTTITLE { get; set; }

        public bool TITLELOCKED { get; set; }
               
        /// <summary>
        /// DATE is free text while SORTDATE is a nullable DateTime. They are independent
        /// properties, so code that changes one must set the other itself.
        /// </summary>
        public string DATE { get; set; }

        public DateTime? SORTDATE { get; set; }

        public long? PLACEID { get; set; }

        public string PLACEDETAIL { get; set; }

        public string DESCRIPTION { get; set; }

        public string REMARKS { get; set; }

        public string RATIONALE { get; set; }

        public string INFORMANT { get; set; }
        
        public long? INFORATING { get; set; }

        public string EVIDENCEASSESSMENT { get; set; }

        public string TIP { get; set; }

        public long? CREATEDBYID { get; set; }
        
        public DateTime? CREATEDDATE { get; set; }
        
        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
