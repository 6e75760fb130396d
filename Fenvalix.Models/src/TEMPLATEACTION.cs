/*
 * Describes one template action: a code, an optional info type and event, integer process and
 * component references, and a required flag. The nullable PARENTACTIONCODE lets one action point
 * at another as its parent.
 */
namespace Fenvalix.Models;

using System;
using System.ComponentModel.DataAnnotations;

        public class TEMPLATEACTION
        {
            [Key]
            public long ID { get; set; }

            public long TEMPLATEACTIONCODE { get; set; }

            public Nullable<long> INFOTYPECODE { get; set; }

            public int ACTIONPROCESSREF { get; set; }

            public int EVENTCOMPONENTTYPE { get; set; }

            public Nullable<long> EVENTID { get; set; }

            public bool REQUIRED { get; set; }

            public Nullable<long> PARENTACTIONCODE { get; set; }

            public Nullable<System.DateTime> UPDATEDDATE { get; set; }

        }
