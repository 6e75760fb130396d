/*
 * Report row for one research target link. It copies the link's type label, ID, alternate fields,
 * notes, title and objective ID. For subject-like target types it also fetches the full subject
 * and wraps it in an RptSubject.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.ReportService
{
    public class RptResearchTarget
    {
        public long TargetID { get; set; }

        public string TargetType { get; set; }

        /// <summary>
        /// The full constructor always overwrites this empty default with the link title.
        /// </summary>
        public string TargetName { get; set; } = string.Empty;

        public string TargetAltID { get; set; }

        public string TargetAltField1 { get; set; }

        public string TargetAltField2 { get; set; }

        public string TargetDetailNotes { get; set; }

        public long ResearchObjectiveID { get; set; }

        public RptSubject TargetSubject { get; set; }

        public RptResearchTarget() { }

        public RptResearchTarget(RESEARCHTARGETLINKVM targetLink, IDataService dsvc)
        {
            // Only these five target types produce a TargetSubject; for any other type it stays
            // null.
            if (targetLink.TARGETTYPE == EResearchTargetType.Person
                || targetLink.TARGETTYPE == EResearchTargetType.Business
                || targetLink.TARGETTYPE == EResearchTargetType.Building
                || targetLink.TARGETTYPE == EResearchTargetType.Ship
                || targetLink.TARGETTYPE == EResearchTargetType.Artifact )
            {
                // The subject is fetched before the scalar copies, one data-service call per
                // qualifying target.
                TargetSubject = new RptSubject(dsvc.GetSubject(targetLink.TARGETID, 0), dsvc);
            }

            TargetType = targetLink.TARGETTYPE.GetLabel();
            // A missing target ID or objective ID becomes 0.
            TargetID = targetLink.TARGETID.GetValueOrDefault();
            TargetAltField1 = targetLink.AltField1;
            TargetAltField2 = targetLink.AltField2;
            TargetDetailNotes = targetLink.DETAILNOTES;
            TargetAltID = targetLink.LinkAltID;
            TargetName = targetLink.LinkTitle;
            ResearchObjectiveID = targetLink.RESEARCHOBJECTIVEID.GetValueOrDefault();

        }
    }
}
