/*
 * List-row data for one subject on top of BaseListItemModel: names, aliases, three event date and
 * place groups, six levels of place ids and names, coordinates, flags, export and audit fields. It
 * has no logic of its own. Selected starts true and Targeted starts null, so a new row counts as
 * selected with no targeting decision.
 */
using System;

using Newtonsoft.Json;

namespace Fenvalix.Common
{
    public class SubjListItemModel : BaseListItemModel
    {
        /// <summary>Report template group of subject reports; people and businesses share it.</summary>
        public const long PERSON_TEMPLATE_GROUP = 222189547906090553L;
        /// <summary>
        /// Set to the same value as PERSON_TEMPLATE_GROUP, so comparing a group code against these
        /// two constants cannot tell people from businesses.
        /// </summary>
        public const long CORP_TEMPLATE_GROUP = PERSON_TEMPLATE_GROUP;

        #region Props


        public string Name1 { get; set; }


        public string Name2 { get; set; }


        public string Name3 { get; set; }


        public string Name4 { get; set; }

        public string ALIAS { get; set; }



        public string NICKNAME { get; set; }


        public string ALTFIELD1 { get; set; }


        public string ALTFIELD2 { get; set; }


        /// <summary>
        /// Each event has three strings: a display date, a location and a sort date. EVENT2 and
        /// EVENT3 follow the same pattern, and nothing here ties the sort date to the display date.
        /// </summary>
        public string EVENT1DATE { get; set; }


        public string EVENT1LOCATION { get; set; }


        public string EVENT1SORTDATE { get; set; }


        public string EVENT2DATE { get; set; }


        public string EVENT2LOCATION { get; set; }



        public string EVENT2SORTDATE { get; set; }


        public string EVENT3DATE { get; set; }


        public string EVENT3LOCATION { get; set; }



        public string EVENT3SORTDATE { get; set; }




        /// <summary>
        /// ADM0PLACEPARTID through ADM5PLACEPARTID are nullable ids that run parallel to the text
        /// names ADM0PLACE through ADM5PLACE. A null id says nothing about whether the matching
        /// name is set.
        /// </summary>
        public Nullable<Int64> ADM0PLACEPARTID { get; set; }

        public Nullable<Int64> ADM1PLACEPARTID { get; set; }

        public Nullable<Int64> ADM2PLACEPARTID { get; set; }

        public Nullable<Int64> ADM3PLACEPARTID { get; set; }


        public Nullable<Int64> ADM4PLACEPARTID { get; set; }


        public Nullable<Int64> ADM5PLACEPARTID { get; set; }


        /// <summary>
        /// Latitude and longitude are kept as strings, so any numeric use needs parsing.
        /// </summary>
        public string PLACELATITUDE { get; set; }

        public string PLACELONGITUDE { get; set; }


        public string ADM0PLACE { get; set; }


        public string ADM1PLACE { get; set; }


        public string ADM2PLACE { get; set; }


        public string ADM3PLACE { get; set; }


        public string ADM4PLACE { get; set; }


        public string ADM5PLACE { get; set; }

        public string OTHERSURNAMES { get; set; }

      



        public string MARRIEDNAMES { get; set; }


        public string SEX { get; set; }




        /// <summary>
        /// ISLIVING is a plain bool, so an unset value reads as false.
        /// </summary>
        public bool ISLIVING { get; set; }


        public string REMARKS { get; set; }


        public string EXTRA1 { get; set; }

        public string EXTRA2 { get; set; }

        public string EXTRA3 { get; set; }



        public string ENTITYTYPE { get; set; }



        public Nullable<Int64> ENTITYTYPEID { get; set; }

        public string UIDLIST { get; set; }

        public string FSFTID { get; set; }


        public Nullable<System.DateTime> ExportDate { get; set; }


        public string ExportDateStr { get; set; }




        public string URL { get; set; }



        public string CreatedBy { get; set; }

        public string CreatedDateStr { get; set; }

        public string UpdatedBy { get; set; }

        public string UpdatedDateStr { get; set; }


        public Nullable<System.DateTime> CREATEDDATE { get; set; }


        public Nullable<System.DateTime> UPDATEDDATE { get; set; }

        /// <summary>
        /// Defaults to true, so every newly built row starts as selected.
        /// </summary>
        public bool Selected { get; set; } = true;


        /// <summary>
        /// Nullable with no initializer, so it starts as null, which is distinct from false.
        /// </summary>
        public bool? Targeted { get; set; }


        public string AGE { get; set; }


        /// <summary>
        /// ACTUALNAME1 through ACTUALNAME4 are held separately from Name1 through Name4, and
        /// nothing here copies one set into the other.
        /// </summary>
        public string ACTUALNAME1 { get; set; }

        public string ACTUALNAME2 { get; set; }

        public string ACTUALNAME3 { get; set; }

        public string ACTUALNAME4 { get; set; }

        public string SHORTLABEL { get; set; }

        /// <summary>
        /// Nullable, so null stands apart from both true and false.
        /// </summary>
        public bool? COMPLETED { get; set; }



        #endregion


    }
}
