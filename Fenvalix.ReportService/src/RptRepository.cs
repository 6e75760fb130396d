/*
 * Report row for one repository. The constructor copies the name, alternate ID, address, contact
 * columns, notes and audit dates from REPOSITORYVM. It then resolves the creator and last-updater
 * IDs to researcher names through the data service. Each constructed row therefore makes two
 * researcher lookups.
 */
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System;
using System.ComponentModel;

namespace Fenvalix.ReportService
{
    public class RptRepository
    {
        public long REPOSITORYID { get; set; }
        public string ALTERNATEID { get; set; }
        public string REPOSITORYNAME { get; set; }
        public string ADDRESS1 { get; set; }
        public string ADDRESS2 { get; set; }
        public string CITY { get; set; }
        public string STATE { get; set; }
        public string POSTALCODE { get; set; }
        public string COUNTRY { get; set; }
        public string PHONE1 { get; set; }
        public string PHONE2 { get; set; }
        public string EMAIL { get; set; }
        public string HOMEPAGEURL { get; set; }
        public string ADDRNOTES { get; set; }

        /// <summary>
        /// Nullable and copied directly, so a repository with no stored date leaves these null.
        /// </summary>
        [Description("The date this source record was created in Fenvalix.")]
        [DisplayName("Record Creation Date")]
        public DateTime? CreatedDate { get; set; }

        [Description("The date this source record was last updated in Fenvalix.")]
        [DisplayName("Date of Last Update")]
        public DateTime? UpdatedDate { get; set; }

        [Description("Name of the user who entered the record into Fenvalix.")]
        [DisplayName("Created By")]
        public string CreatedBy { get; set; }

        [Description("Name of the user last updating the record in Fenvalix.")]
        [DisplayName("Updated By")]
        public string UpdatedBy { get; set; }

        public RptRepository() { }
        /// <summary>
        /// The data service is used only for the two name lookups at the end.
        /// </summary>
        public RptRepository(REPOSITORYVM reposVM, IDataService dsvc)
        {
            REPOSITORYID = reposVM.REPOSITORYID;
            ALTERNATEID = reposVM.ALTERNATEID;
            REPOSITORYNAME = reposVM.REPOSITORYNAME;
            ADDRESS1 = reposVM.ADDRESS1;
            ADDRESS2 = reposVM.ADDRESS2;
            CITY = reposVM.CITY;
            STATE = reposVM.STATE;
            POSTALCODE = reposVM.POSTALCODE;
            COUNTRY = reposVM.COUNTRY;
            PHONE1 = reposVM.PHONE1;
            PHONE2 = reposVM.PHONE2;
            EMAIL = reposVM.EMAIL;
            HOMEPAGEURL = reposVM.HOMEPAGEURL;
            ADDRNOTES = reposVM.ADDRNOTES;
            CreatedDate = reposVM.CREATEDDATE;
            UpdatedDate = reposVM.UPDATEDDATE;
            // NAME is read straight off each lookup result, so the lookup is expected to return a
            // researcher for both the creator and updater IDs. The row holds names, not IDs.
            CreatedBy = dsvc.GetResearcherByID(reposVM.CREATEDBYID).NAME;
            UpdatedBy = dsvc.GetResearcherByID(reposVM.UPDATEDBYID).NAME;
        }
    }
}
