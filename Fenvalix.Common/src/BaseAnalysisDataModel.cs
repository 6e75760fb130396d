/*
 * Plain property bag of information-record fields that SubjectAnalysisDataModel and
 * SourceAnalysisDataModel extend with their own columns. It has no logic: other code fills each
 * instance and reads it back, and every property keeps its type default until set.
 */
using System;

namespace Fenvalix.Common
{
    public class BaseAnalysisDataModel
    {
   


        #region Properties - InfoRecord

        public Int64 InfoRecID { get; set; }


        /// <summary>
        /// PName0 through PName5 are six separate string slots, not a collection, so code reading
        /// them must address each one by name.
        /// </summary>
        public string PName0 { get; set; }

        public string PName1 { get; set; }



        public string PName2 { get; set; }


        public string PName3 { get; set; }


        public string PName4 { get; set; }


        public string PName5 { get; set; }

        public string PlaceSummary { get; set; }

        public string ShortLabel { get; set; }

  
        public Int64 TemplateCode { get; set; }


        public string IRSubject { get; set; }


        public string Year { get; set; }



        /// <summary>
        /// Month is the only nullable date part. Year and Day are strings and can hold any text, so
        /// code must not assume they parse as numbers.
        /// </summary>
        public int? Month { get; set; }



        public string Day { get; set; }



        /// <summary>
        /// SortDate is a string, so sorting on it follows text order, not calendar order.
        /// </summary>
        public string SortDate { get; set; }





        public string InfoRecTitle { get; set; }



        public string InfoRecLabel { get; set; }



        public string MainEventType { get; set; }



        public string SubEventType { get; set; }


        public int NUMPRINCIPALS { get; set; }



        public Int64 SOURCEID { get; set; }



        public Int64 REPOSITORYID { get; set; }


        public int IRUserRating { get; set; }


        #region Alternate IDs
        public string UserFileID { get; set; }
        public string USERFIELD1 { get; set; }
        public string USERFIELD2 { get; set; }
        public string ALTERNATEID { get; set; }
        public string ALTFIELD1 { get; set; }
        public string ALTFIELD2 { get; set; }
        #endregion

        #endregion




    }


   
}
