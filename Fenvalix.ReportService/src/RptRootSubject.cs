/*
 * Builds the report model for one subject: its events, its families, its research objectives, its
 * external file links and its information records. It also builds a separate list of image
 * information records and attaches media links to them. The full constructor first records the
 * total number of events, families and information records across all twelve record collections,
 * whatever the show flags say. It then fills each list whose flag is set. With primaryPersonOnly,
 * events and records that list participants are kept only when this subject is a principal in
 * them. ProcessInfoRec builds the information-record wrappers and titles them with
 * GetInfoRecReportTitle. It counts each record's linked events and families with CountEvents and
 * CountFamilies. The media loop runs after it, because it finds parent records in ImageInfoRecs.
 */
using System;
using System.Collections.Generic;

using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System.IO;
using System.Drawing;
using System.ComponentModel;
using System.Text;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Subject report root that carries the subject's related-record lists next to the fields
    /// inherited from RptSubject.
    /// </summary>
    public class RptRootSubject : RptSubject
    {
        [Description("List of events this information record identifies.")]
        [DisplayName("Events")]
        public List<RptEvent> Events { get; set; }

        [Description("List of families this information record identifies.")]
        [DisplayName("Families")]
        public List<RptFamily> Families { get; set; }

        [Description("List of Information Records this subject is linked to.")]
        [DisplayName("Information Records")]
        public List<RptInformationRecord> InfoRecs { get; set; }

        [Description("List of research objectives targetting this subject.")]
        [DisplayName("Research Objectives")]
        public List<RptResearchObjective> Objectives { get; set; }

        [Description("List of external file links for this subject record.")]
        [DisplayName("External File Links")]
        public List<RptExternalFileLink> ExtLinks { get; set; }

        [Description("List of media links for this subject.")]
        [DisplayName("Media Links")]
        public List<RptLinkedMedia> MediaLinks { get; set; }

        /// <summary>
        /// Image documents wrapped as information records; media links in MediaLinks point back to
        /// entries here.
        /// </summary>
        [Description("List of Image Info Records for this subject.")]
        [DisplayName("Image Information Records")]
        public List<RptInformationRecord> ImageInfoRecs { get; set; }

        public IDataService _DataService { get; set; }

        /// <summary>
        /// Creates a root with empty lists for events, families, information records, objectives,
        /// external links and media links.
        /// </summary>
        public RptRootSubject()
            : base()
        {
            Events = new List<RptEvent>();
            Families = new List<RptFamily>();
            InfoRecs = new List<RptInformationRecord>();
            Objectives = new List<RptResearchObjective>();
            ExtLinks = new List<RptExternalFileLink>();
            MediaLinks = new List<RptLinkedMedia>();
        }

        /// <summary>
        /// Show flags pick which lists are filled; the count properties are set from the full
        /// view-model collections before any filtering.
        /// </summary>
        public RptRootSubject(SubjectDataModelVM subjectVM, bool primaryPersonOnly, bool showInfoRecs, 
            bool showEvents, bool showParticipants, bool showFamilies, bool showMembers,
            bool showObjectives, bool showExtFileLinks, bool showMediaLinks, IDataService dataService)
            : base(subjectVM.SUBJECT, dataService)
        {
            Events = new List<RptEvent>();
            Families = new List<RptFamily>();
            InfoRecs = new List<RptInformationRecord>();
            Objectives = new List<RptResearchObjective>();
            ExtLinks = new List<RptExternalFileLink>();
            MediaLinks = new List<RptLinkedMedia>();
            ImageInfoRecs = new List<RptInformationRecord>();

            // Totals all twelve information-record collections, including image documents, whether
            // or not any of them are listed.
            InfoRecsCount = subjectVM.GenericRecs.Count;
            InfoRecsCount += subjectVM.CensusDocuments.Count;
            InfoRecsCount += subjectVM.CivilRecs.Count;
            InfoRecsCount += subjectVM.CommunicationRecs.Count;
            InfoRecsCount += subjectVM.LandRecords.Count;
            InfoRecsCount += subjectVM.Directories.Count;
            InfoRecsCount += subjectVM.NewsRecords.Count;
            InfoRecsCount += subjectVM.ReligiousRecs.Count;
            InfoRecsCount += subjectVM.OtherRecords.Count;
            InfoRecsCount += subjectVM.BusinessRecs.Count;
            InfoRecsCount += subjectVM.HistoricalRecs.Count;
            InfoRecsCount += subjectVM.ImageDocuments.Count;


            EventsCount = subjectVM.Events.Count;
            FamiliesCount = subjectVM.Families.Count;
            if (showEvents)
            {
                foreach (AssertedTargetModelVM atVM in subjectVM.Events)
                {
                    bool includeEvent = true;
                    // The principal filter only applies to events that have participants; an event
                    // with no sub-groups is always kept, while one with participants is kept only
                    // if this subject is a principal among them.
                    if (primaryPersonOnly && atVM.SubGroups.Count > 0)
                    {
                        includeEvent = false;
                        foreach (AssertedTargetModelVM participate in atVM.SubGroups)
                        {
                            if ((participate.SUBJECT1ID == subjectVM.SUBJECT.SUBJECTID) && participate.ISPRINCIPAL)
                            {
                                includeEvent = true;
                                break;
                            }
                        }
                    }
                    if (includeEvent)
                    {
                        Events.Add(new RptEvent(atVM, showParticipants, dataService, subjectVM.SUBJECT.SUBJECTID));
                    }
                }
            }

            // Image documents must be processed when only media links are requested, because the
            // media loop below needs ImageInfoRecs.
            if (showInfoRecs || showMediaLinks)
            {
                ProcessInfoRec(subjectVM.GenericRecs, subjectVM, primaryPersonOnly, showInfoRecs, false);
                ProcessInfoRec(subjectVM.CensusDocuments, subjectVM, primaryPersonOnly, showInfoRecs, false);
                ProcessInfoRec(subjectVM.CivilRecs, subjectVM, primaryPersonOnly, showInfoRecs, false);
                ProcessInfoRec(subjectVM.CommunicationRecs, subjectVM, primaryPersonOnly, showInfoRecs, false);
                ProcessInfoRec(subjectVM.LandRecords, subjectVM, primaryPersonOnly, showInfoRecs, false);
                ProcessInfoRec(subjectVM.Directories, subjectVM, primaryPersonOnly, showInfoRecs, false);
                ProcessInfoRec(subjectVM.NewsRecords, subjectVM, primaryPersonOnly, showInfoRecs, false);
                ProcessInfoRec(subjectVM.ReligiousRecs, subjectVM, primaryPersonOnly, showInfoRecs, false);
                ProcessInfoRec(subjectVM.OtherRecords, subjectVM, primaryPersonOnly, showInfoRecs, false);
                ProcessInfoRec(subjectVM.BusinessRecs, subjectVM, primaryPersonOnly, showInfoRecs, false);
                ProcessInfoRec(subjectVM.HistoricalRecs, subjectVM, primaryPersonOnly, showInfoRecs, false);
                // Only image documents are also sent to ImageInfoRecs, and only when media links
                // are shown.
                ProcessInfoRec(subjectVM.ImageDocuments, subjectVM, primaryPersonOnly, showInfoRecs, showMediaLinks);
            }

            if (showFamilies)
            {
                foreach (AssertedTargetModelVM atVM in subjectVM.Families)
                {
                    // Each family is wrapped as an RptRootFamily but stored in the RptFamily list.
                    Families.Add(new RptRootFamily(atVM, showMembers, dataService));
                }
            }

            if (showObjectives)
            {
                foreach (TaskPanelRecordVM tVM in subjectVM.Tasks)
                {
                    Objectives.Add(new RptResearchObjective(tVM, dataService));
                }
            }

            if (showExtFileLinks)
            {
                foreach (EXTERNALSYNCVM extSync in subjectVM.Links)
                {
                    ExtLinks.Add(new RptExternalFileLink(extSync, dataService));
                }
            }

            // Must run after ProcessInfoRec, since a media link is kept only when its image
            // document made it into ImageInfoRecs; documents filtered out by the principal rule
            // contribute no media.
            if (showMediaLinks)
            {
                foreach (SubjectDocDataModelVM irVM in subjectVM.ImageDocuments)
                {
                    RptInformationRecord tmpRptInfoRec = null;
                    // The scan does not stop at the first match, so if two entries share an id the
                    // last one becomes the parent.
                    foreach (RptInformationRecord rptIR in this.ImageInfoRecs)
                    {
                        if (irVM.DOCUMENTID == rptIR.InformationRecordID)
                        {
                            tmpRptInfoRec = rptIR;
                        }
                    }

                    if (tmpRptInfoRec != null)
                    {
                        foreach (MediaLinkModelVM linkVM in irVM.MediaLinks)
                        {
                            RptLinkedMedia mediaLink = new RptLinkedMedia(linkVM, dataService);
                            mediaLink.ParentInfoRec = tmpRptInfoRec;
                            MediaLinks.Add(mediaLink);
                        }
                    }
                }
            }
        } //CTOR

        /// <summary>
        /// Wraps each record that passes the principal filter and adds it to InfoRecs, to
        /// ImageInfoRecs, or to both, building a separate wrapper for each list; a null collection
        /// is skipped.
        /// </summary>
        private void ProcessInfoRec(ChangeTrackingCollection<SubjectDocDataModelVM> infoRecs, SubjectDataModelVM subject, 
            bool usePrimaryPersonOnly, bool irList, bool imageList)
        {
            if (infoRecs != null)
            {
                foreach (SubjectDocDataModelVM dataVM in infoRecs)
                {
                    bool include = true;
                    // Records with no linked subjects are always kept; otherwise this subject must
                    // appear as a principal link.
                    if (usePrimaryPersonOnly && dataVM.Subjects.Count > 0)
                    {
                        include = false;
                        foreach (SubjectDataLinkModelVM linkVM in dataVM.Subjects)
                        {
                            if ((linkVM.SUBJECTID == subject.SUBJECT.SUBJECTID) && linkVM.IsPrincipal)
                            {
                                include = true;
                                break;
                            }
                        }
                    }
                    if (include)
                    {
                        if (irList)
                        {
                            // These wrappers take their services from ReportService.Instance
                            // rather than from the dataService constructor argument.
                            RptInformationRecord ir = new RptInformationRecord(dataVM, ReportService.Instance.GetDataService(), ReportService.Instance.GetSourceService());
                            ir.InfoRecTitle = GetInfoRecReportTitle(dataVM);
                            // A record with no document id is counted against 0.
                            ir.EventCount = CountEvents(subject, dataVM.DOCUMENTID.GetValueOrDefault());
                            ir.FamilyCount = CountFamilies(subject, dataVM.DOCUMENTID.GetValueOrDefault());
                            InfoRecs.Add(ir);
                        }

                        if (imageList)
                        {
                            RptInformationRecord ir = new RptInformationRecord(dataVM, ReportService.Instance.GetDataService(), ReportService.Instance.GetSourceService());
                            ir.InfoRecTitle = GetInfoRecReportTitle(dataVM);
                            ir.EventCount = CountEvents(subject, dataVM.DOCUMENTID.GetValueOrDefault());
                            ir.FamilyCount = CountFamilies(subject, dataVM.DOCUMENTID.GetValueOrDefault());
                            ImageInfoRecs.Add(ir);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Counts every event of the subject tied to the given document, including events the
        /// primaryPersonOnly filter left out of Events.
        /// </summary>
        private int CountEvents(SubjectDataModelVM subjectVM, long documentID)
        {
            int count = 0;
            foreach (AssertedTargetModelVM atVM in subjectVM.Events)
            {
                if (atVM.DOCUMENTID == documentID)
                {
                    count++;
                }
            }

            return count;
        }

        /// <summary>
        /// Counts every family of the subject tied to the given document, including ones not listed
        /// in Families.
        /// </summary>
        private int CountFamilies(SubjectDataModelVM subjectVM, long documentID)
        {
            int count = 0;
            foreach (AssertedTargetModelVM atVM in subjectVM.Families)
            {
                if (atVM.DOCUMENTID == documentID)
                {
                    count++;
                }
            }

            return count;
        }

        /// <summary>
        /// Builds a label that always ends in "; " and starts with the year unless the template
        /// title already contains it. Examples: year 1850 with title Census gives "1850 Census; ";
        /// with title "1850 Census" gives "1850 Census; "; with no title, event Birth and sub-event
        /// Baptism gives "1850 Birth (Generic): Baptism; ".
        /// </summary>
        public string GetInfoRecReportTitle(SubjectDocDataModelVM infoRec)
        {
            StringBuilder sb = new StringBuilder();
            string tmpStr = string.Empty;
            if (!string.IsNullOrEmpty(infoRec.YEAR)) { tmpStr = infoRec.YEAR.ToString(); }

            string title = infoRec.TEMPLATETITLE ?? string.Empty;
            // With no year, tmpStr stays empty and Contains("") is true, so nothing is prepended
            // and YEAR is never converted while null.
            if (!title.Contains(tmpStr))
            {
                sb.Append(infoRec.YEAR.ToString());
                sb.Append(" ");
            }

            if (!string.IsNullOrEmpty(title))
            {
                sb.Append(title);
                sb.Append("; ");
            }
            else if (!string.IsNullOrEmpty(infoRec.EventType))
            {
                sb.Append(infoRec.EventType);
                sb.Append(" (Generic)");
                if (!string.IsNullOrEmpty(infoRec.SubEventType))
                {
                    sb.Append(": ");
                    sb.Append(infoRec.SubEventType);
                }
                sb.Append("; ");
            }
            else
            {
                // Used when there is neither a template title nor an event type.
                sb.Append("Unspecified main event; ");
            }

            return sb.ToString();
        }

    } //RptRootSubject
}
