/*
 * One row in a subject comparison: display text, row positions and include flags, with equality by
 * ID alone.
 */
using System;


using Newtonsoft.Json;

namespace Fenvalix.Common
{
    public class SubjectCompareModel
{
        #region Properties

        public Int64 ID { get; set; }


        public string SubjectName { get; set; } = string.Empty;

 
        public string SubjectVitals { get; set; } = string.Empty;

 
        public string SortBirthDate { get; set; } = string.Empty;

        public int DisplayRow { get; set; }

        public int PDisplayRow { get; set; }

        public int CDisplayRow { get; set; }

        public bool SelectedSubject {get;set;}

        public int InitialSubjectGroup{get;set;}

        public bool IncludeParental { get; set; }
        public bool IncludeChild { get; set; }
        #endregion

        /// <summary>
        /// Equal only to another SubjectCompareModel with the same ID. Names and flags are ignored,
        /// so two rows with ID 7 but different names are equal.
        /// </summary>
        public override bool Equals(object obj)
        {
            SubjectCompareModel other = obj as SubjectCompareModel;
            return other != null ? this.ID == other.ID: false;
        }

        /// <summary>
        /// The hash comes from ID alone, matching Equals, so hash sets and dictionaries treat rows
        /// with the same ID as a single entry.
        /// </summary>
        public override int GetHashCode()
        {
            return this.ID.GetHashCode();
        }


    }
}
