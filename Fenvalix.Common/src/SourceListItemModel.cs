/*
 * List-row data for one source on top of BaseListItemModel: citation fields, template, parent
 * source, repository, access date, media, export and audit fields. It has no logic; other code
 * sets the string and raw forms of the dates.
 */
using System;
using System.ComponentModel;


using Newtonsoft.Json;

namespace Fenvalix.Common
{
    public class SourceListItemModel: BaseListItemModel
    {
        /// <summary>Report template group of source reports.</summary>
        public const long SOURCE_TEMPLATE_GROUP = 222189724222748428L;
    
        #region Public

        public string SOURCELABEL { get; set; }



        public string SOURCEAUTHOR { get; set; }



        public string PUBLISHER { get; set; }



        public string WEBSITENAME { get; set; }


        public string WebsiteOwner { get; set; }

        public string URL { get; set; }


        public Nullable<Int64> SOURCETEMPLATECODE { get; set; }

        public string SOURCETEMPLATENAME { get; set; }

        /// <summary>
        /// DisplayName(null) gives this property and PARENTSOURCEID a null display name for any
        /// component-model consumer that reads DisplayNameAttribute.
        /// </summary>
        [DisplayName(null)]
        public short MASTERSOURCE { get; set; }

        [DisplayName(null)]
        public Nullable<Int64> PARENTSOURCEID { get; set; }

        public string SOURCELOCATION { get; set; }

        public string AccessDateStr { get; set; }

        /// <summary>
        /// ACCESSDATE is a nullable Int64 next to the text AccessDateStr. Nothing here converts one
        /// into the other.
        /// </summary>
        public Nullable<Int64> ACCESSDATE { get; set; }



        public Int64 REPOSITORYID { get; set; }

        public string REPOSITORYNAME { get; set; }

        public string RepositoryLocation { get; set; }


        public string MediaType { get; set; }


        public System.DateTime? ExportDate { get; set; }

        public string ExportDateStr { get; set; }



        public string CreatedBy { get; set; }

        public string CreatedDateStr { get; set; }

        public string UpdatedBy { get; set; }

        public string UpdatedDateStr { get; set; }


   

        public Nullable<System.DateTime> CREATEDDATE { get; set; }


        public Nullable<System.DateTime> UPDATEDDATE { get; set; }



        public string REMARKS { get; set; }



        #endregion


    }
}
