/*
 * Keeps one TemplatedContentSet per subject type in a fixed five-slot list that starts with every
 * slot null. GetListIdx maps Person, Business, Building, Ship and Artifact to slots 0 to 4. ALL
 * and any other value share slot 0 with Person, so a set stored for ALL replaces Person's set.
 */
using System.Collections.Generic;

namespace Fenvalix.ReportService
{
    public class MasterContentSets
    {
        public List<TemplatedContentSet> TemplatedContentSets { get; set; }

        public MasterContentSets()
        {
            TemplatedContentSets = new List<TemplatedContentSet>();
            // Five null placeholders are added so the setter can assign by index; without them the
            // first assignment would throw ArgumentOutOfRangeException.
            TemplatedContentSets.Add(null);
            TemplatedContentSets.Add(null);
            TemplatedContentSets.Add(null);
            TemplatedContentSets.Add(null);
            TemplatedContentSets.Add(null);
        }

        public int GetListIdx(Fenvalix.Common.ESubjectType subjectType)
        {
            int idx = 0;
            switch (subjectType)
            {
                case (Fenvalix.Common.ESubjectType.Person):
                    idx = 0;
                    break;
                case (Fenvalix.Common.ESubjectType.Business):
                    idx = 1;
                    break;
                case (Fenvalix.Common.ESubjectType.Building):
                    idx = 2;
                    break;
                case (Fenvalix.Common.ESubjectType.Ship):
                    idx = 3;
                    break;
                case (Fenvalix.Common.ESubjectType.Artifact):
                    idx = 4;
                    break;
                case (Fenvalix.Common.ESubjectType.ALL):
                default:
                    idx = 0;
                    break;
            }
            return idx;
        }

        public void SetContentSet(TemplatedContentSet templatedContentSet, Fenvalix.Common.ESubjectType subjectType)
        {
            TemplatedContentSets[GetListIdx(subjectType)] = templatedContentSet;
        }

        public TemplatedContentSet GetContentSet(Fenvalix.Common.ESubjectType subjectType)
        {
            // An empty slot is logged and returns null instead of throwing.
            if (TemplatedContentSets[GetListIdx(subjectType)] != null)
            {
                return TemplatedContentSets[GetListIdx(subjectType)];
            }
            Common.LogUtil.Log("MasterContentSets, ReportService - invalid contentset retrieval request.");
            return null;
        }

        /// <summary>
        /// Indexes the list directly, so an index outside 0 to 4 throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public TemplatedContentSet GetContentSet(int indx) {
            return TemplatedContentSets[indx];
        }
    }

}
