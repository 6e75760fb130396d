/*
 * Extends BaseAnalysisDataModel with one subject's part in an information record: ids, names,
 * type, three events, role, the names as recorded, page and line, and a rating. There is no logic.
 */
using System;

namespace Fenvalix.Common
{
    public class SubjectAnalysisDataModel : BaseAnalysisDataModel
    {
  

        #region Subject

        public Int64 SubjectID { get; set; }


        public Int64 SubjInfoRecID { get; set; }


        /// <summary>
        /// SubjectType here is a string and SUBJECTTYPE below is an Int64. They differ only in
        /// case, so they are distinct C# properties, but any mapping that matches names without
        /// regard to case cannot tell them apart.
        /// </summary>
        public string SubjectType { get; set; }


        public string SubjectFullName { get; set; }


        public string Name2 { get; set; }


        public string Name1 { get; set; }


        public string Name3 { get; set; }


        public string Name4 { get; set; }


        public Int64 SUBJECTTYPE { get; set; }


        public string EVENT1DATE { get; set; }


        public string EVENT2DATE { get; set; }

        public string EVENT3DATE { get; set; }

        public string EVENT1LOCATION { get; set; }


        public string EVENT2LOCATION { get; set; }


        public string EVENT3LOCATION { get; set; }


        public string EVENT1SORTDATE { get; set; }


        public string EVENT2SORTDATE { get; set; }


        public string EVENT3SORTDATE { get; set; }


        public string OTHERSURNAMES { get; set; }


        /// <summary>
        /// IsPrincipal is per subject, while NUMPRINCIPALS on the base class is a per-record count.
        /// </summary>
        public bool IsPrincipal { get; set; }

        public string RoleDesc { get; set; }


        public string ActualGivenName { get; set; }


        public string ActualSurname { get; set; }


        public string ActualPrefix { get; set; }


        public string ActualSuffix { get; set; }

        public string PAGE { get; set; }

        public string LINE { get; set; }


        public int InfoRating { get; set; }

  
        #endregion




    }
}
