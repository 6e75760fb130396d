/*
 * Entity for a subject keyed by SUBJECTID, with up to four name IDs, three event slots of date,
 * location and sort date each, six place-part IDs, coordinates, personal details, three extra text
 * fields and audit data.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace Fenvalix.DataAccess
{
    public class SUBJECT
    {
        [Key]
        public long? SUBJECTID { get; set; }

        /// <summary>
        /// SUBJECTTYPE is an int here but a long in CommonFieldModel, DataContentModel and
        /// TEMPLATE, so comparing across them widens this value.
        /// </summary>
        public int SUBJECTTYPE { get; set; }

        public short ISCOMPOSITE { get; set; }

        /// <summary>
        /// The four name IDs are each nullable, so any of them may be absent.
        /// </summary>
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
        /// Sort dates are strings like the display dates, so ordering them with string comparison
        /// sorts them as text, not as numbers.
        /// </summary>
        public string EVENT1SORTDATE { get; set; }

        public string EVENT2DATE { get; set; }

        public string EVENT2LOCATION { get; set; }

        public string EVENT2SORTDATE { get; set; }

        public string EVENT3DATE { get; set; }

        public string EVENT3LOCATION { get; set; }

        public string EVENT3SORTDATE { get; set; }


        /// <summary>
        /// Six optional place-part IDs, ADM0 through ADM5, each of which may be null.
        /// </summary>
        public long? ADM0PLACEPARTID { get; set; }


        public long? ADM1PLACEPARTID { get; set; }


        public long? ADM2PLACEPARTID { get; set; }


        public long? ADM3PLACEPARTID { get; set; }


        public long? ADM4PLACEPARTID { get; set; }


        public long? ADM5PLACEPARTID { get; set; }

        /// <summary>
        /// Latitude and longitude are strings, so any arithmetic needs a parse first.
        /// </summary>
        public string PLACELATITUDE { get; set; }

        public string PLACELONGITUDE { get; set; }

        public string OTHERSURNAMES { get; set; }

        public string MARRIEDNAMES { get; set; }

        public string SEX { get; set; }

        /// <summary>
        /// ISLIVING is short, not bool.
        /// </summary>
        public short ISLIVING { get; set; }

        public string REMARKS { get; set; }

        public string UIDLIST { get; set; }

        public string FSFTID { get; set; }


        public string EXTRA1 { get; set; }


        public string EXTRA2 { get; set; }


        public string EXTRA3 { get; set; }


        public long? ENTITYTYPEID { get; set; }


        public string DESCRIPTION { get; set; }


        public string URL { get; set; }


        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }
}
