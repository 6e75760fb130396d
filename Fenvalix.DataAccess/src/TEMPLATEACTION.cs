/*
 * Action row keyed by ID with a TEMPLATEACTIONCODE marked UniqueID, an info type, process and
 * component numbers, an optional event and a required marker as short.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class TEMPLATEACTION
    {
        [Key]
        public long? ID { get; set; }

        [UniqueID]
        public long TEMPLATEACTIONCODE { get; set; }

        public long? INFOTYPECODE { get; set; }

        public int ACTIONPROCESSREF { get; set; }

        public int EVENTCOMPONENTTYPE { get; set; }


        public long? EVENTID { get; set; }

        public short REQUIRED { get; set; }


        /// <summary>
        /// PARENTACTIONCODE is nullable, so an action can stand with no parent code.
        /// </summary>
        public long? PARENTACTIONCODE { get; set; }

        public DateTime? UPDATEDDATE { get; set; }



    }
}
