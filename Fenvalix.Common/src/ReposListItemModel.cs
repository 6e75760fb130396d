/*
 * List-row data for one repository: its address, contact, export and audit fields on top of
 * BaseListItemModel. FillDescWithAddress builds the inherited DESCRIPTION from the address parts,
 * so it must be called after those parts are set and again whenever they change.
 */
using System;

using System.Linq;
using System.Text;

using Newtonsoft.Json;

namespace Fenvalix.Common
{
    public class ReposListItemModel: BaseListItemModel
    {
        /// <summary>Report template group of repository reports.</summary>
        public const long REPOS_TEMPLATE_GROUP = 222189833739529908L;
    
        #region Public


        /// <summary>
        /// REMARKS is separate from DESCRIPTION, and FillDescWithAddress does not use it.
        /// </summary>
        public string REMARKS {get;set;}

        public Int64 REPOSITORYID { get; set; }

        public string REPOSITORYNAME {get;set;}


        public string ADDRESS1 { get; set; }

        public string ADDRESS2 { get; set; }

        public string CITY { get; set; }

        public string STATEPROVINCEUKCOUNTY { get; set; }

        public string POSTALCODE { get; set; }

        public string COUNTRY { get; set; }

        public string RepositoryPlace {get;set;}

        public string RepositoryPlaceRev { get; set; }

        public string PHONE1 { get; set; }

        public string PHONE2 { get; set; }

        public string EMAIL { get; set; }

        public string HOMEPAGEURL { get; set; }


        public string ADDRNOTES { get; set; }


        public System.DateTime? ExportDate { get; set; }
        public string ExportDateStr { get; set; }



        public string CreatedBy { get; set; }

        public string CreatedDateStr { get; set; }

        public string UpdatedBy { get; set; }

        public string UpdatedDateStr { get; set; }


        public Nullable<System.DateTime> CREATEDDATE { get; set; }


        public Nullable<System.DateTime> UPDATEDDATE { get; set; }



        #endregion

        /// <summary>
        /// Joins ADDRESS1, ADDRESS2, CITY, STATEPROVINCEUKCOUNTY and COUNTRY, in that order, with
        /// ", ", skipping any that are null or empty. POSTALCODE, phones and email are left out.
        /// Example: ADDRESS1 "12 High St", CITY "Leeds" and COUNTRY "UK", with the rest empty, give
        /// "12 High St, Leeds, UK".
        /// </summary>
        public void FillDescWithAddress()
        {
            var val = new StringBuilder();
            if (!string.IsNullOrEmpty(this.ADDRESS1))
                val.Append(this.ADDRESS1);

            if (!string.IsNullOrEmpty(this.ADDRESS2))
            {
                // A separator is added only when something is already in the builder, so the
                // result never starts with a comma however many leading parts are empty.
                if (val.Length > 0)
                {
                    val.Append(", ");
                }
                val.Append(this.ADDRESS2);
            }

         


            if (!string.IsNullOrEmpty(this.CITY))
            {
                if (val.Length > 0)
                {
                    val.Append(", ");
                }
                val.Append(this.CITY);

            }

            if (!string.IsNullOrEmpty(this.STATEPROVINCEUKCOUNTY))
            {
                if (val.Length > 0)
                {
                    val.Append(", ");
                }
                val.Append(this.STATEPROVINCEUKCOUNTY);
            }

            if (!string.IsNullOrEmpty(this.COUNTRY))
            {
                if (val.Length > 0)
                {
                    val.Append(", ");
                }
                val.Append(this.COUNTRY);


            }

            // DESCRIPTION is overwritten even when every part is empty, in which case it becomes
            // an empty string.
            this.DESCRIPTION = val.ToString();
        }


    }
}
