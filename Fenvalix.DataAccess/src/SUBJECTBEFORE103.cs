/*
 * Has the same subject layout as SUBJECT under another class name, with two field differences: it
 * has a string ENTITYTYPE next to ENTITYTYPEID, and it has no URL.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class SUBJECTBEFORE103
    {
        [Key]
        public long? SUBJECTID { get; set; }

        /// <summary>
        /// SUBJECTTYPE is an int, as in SUBJECT.
        /// </summary>
        public int SUBJECTTYPE { get; set; }

        public short ISCOMPOSITE { get; set; }

        public long? NAMEID1 { get; set; }


        public long? NAMEID2 { get; set; }


        public long? NAMEID3 { get; set; }


        public long? NAMEID4 { get; set; }

        public string ALIAS { get; set; }

        public string NICKNAME { get; set; }


        public string ALTERNATEID { get; set; }


        public string ALTFIELD1 { get; set; }


        public string ALTFIELD2 { get; set; }

        public string EVENT1DATE { get; set; }

        public string EVENT1LOCATION { get; set; }

        /// <summary>
        /// Sort dates are strings here as well, so string comparison orders them as text.
        /// </summary>
        public string EVENT1SORTDATE { get; set; }

        public string EVENT2DATE { get; set; }

        public string EVENT2LOCATION { get; set; }

        public string EVENT2SORTDATE { get; set; }

        public string EVENT3DATE { get; set; }

        public string EVENT3LOCATION { get; set; }

        public string EVENT3SORTDATE { get; set; }


        public long? ADM0PLACEPARTID { get; set; }


        public long? ADM1PLACEPARTID { get; set; }


        public long? ADM2PLACEPARTID { get; set; }


        public long? ADM3PLACEPARTID { get; set; }


        public long? ADM4PLACEPARTID { get; set; }


        public long? ADM5PLACEPARTID { get; set; }

        /// <summary>
        /// Coordinates are strings and must be parsed before any arithmetic.
        /// </summary>
        public string PLACELATITUDE { get; set; }

        public string PLACELONGITUDE { get; set; }

        public string OTHERSURNAMES { get; set; }

        public string MARRIEDNAMES { get; set; }

        public string SEX { get; set; }

        public short ISLIVING { get; set; }

        public string REMARKS { get; set; }

        public string UIDLIST { get; set; }


        public string FSFTID { get; set; }


        public string EXTRA1 { get; set; }


        public string EXTRA2 { get; set; }


        public string EXTRA3 { get; set; }


        /// <summary>
        /// ENTITYTYPE exists only in this class; SUBJECT keeps only ENTITYTYPEID, so copying a row
        /// into SUBJECT drops this string, and copying back leaves it null.
        /// </summary>
        public string ENTITYTYPE { get; set; }


        public long? ENTITYTYPEID { get; set; }


        public string DESCRIPTION { get; set; }


        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
