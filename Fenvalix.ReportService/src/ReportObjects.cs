/*
 * Turns source, family-group and event view models into flat report objects whose properties carry
 * display names and descriptions for report fields. Each class has an empty constructor and one
 * that copies from a view model, resolving creator and updater names through IDataService
 * researcher lookups. RptSource also asks ISourceService for a CSource to fill its citation
 * fields, nests an RptRepository, and ends by assembling a short citation string. RptFamily and
 * RptEvent copy their header fields only when the asserted target model is a target item, and can
 * expand its SubGroups into member or participant lists. RptEvent also derives a principal-subject
 * summary and a participant count from those SubGroups.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Windows.Documents;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Report row for one source record; most values come from the CSource built in the copying
    /// constructor rather than directly from the view model.
    /// </summary>
    public class RptSource
    {
        [DescriptionAttribute("Fenvalix's identifier for this record.")]
        [DisplayName("Source ID")]
        public long SourceID { get; set; }
        /// <summary>
        /// Unlike most properties here, this has no DisplayName or Description attribute; it is
        /// copied straight from the view model's ALTERNATEID.
        /// </summary>
        public string AlternateID { get; set; }

        [DescriptionAttribute("Where the item (if owned) is stored.")]
        [DisplayName("Storage Location")]
        public string StorageLocation { get; set; }

        [DescriptionAttribute("Actual title of the source item.")]
        [DisplayName("Source Title")]
        public string SourceTitle { get; set; }

        [DescriptionAttribute("Name assigned to this source for display within Fenvalix's lists.")]
        [DisplayName("Source Name")]
        public string SourceLabel { get; set; }

        [DescriptionAttribute("The author or creator of the source (could be person or an agency).")]
        [DisplayName("Author or Creator")]
        public string Author { get; set; }
        /// <summary>
        /// No DisplayName or Description attribute; filled from the CSource WebsiteOwner value.
        /// </summary>
        public string WebSiteOwner { get; set; }

        [DescriptionAttribute("The title of the specific article in a journal or newspaper; also page title for websites.")]
        [DisplayName("Article Title")]
        public string ArticleTitle { get; set; }

        [DescriptionAttribute("The name of a collection of items (documents, images, registers) or a data collection name for Internet-based repository sites.")]
        [DisplayName("File or Collection Name")]
        public string CollectionTitle { get; set; }

        [DescriptionAttribute("Name of the person on a certificate.")]
        [DisplayName("Person's Name (certificate)")]
        public string NameOfPerson { get; set; }

        [DescriptionAttribute("Person to whom a communication was addressed.")]
        [DisplayName("Communication Addressee")]
        public string ComunicationAddressee { get; set; }

        [DescriptionAttribute("Name of the publisher of the source")]
        [DisplayName("Publisher")]
        public string Publisher { get; set; }

        [DescriptionAttribute("Where the publisher was located.")]
        [DisplayName("Publisher Location")]
        public string PublisherLocation { get; set; }

        /// <summary>
        /// The copying constructor fills this from the CSource Year value.
        /// </summary>
        [DescriptionAttribute("When the source item was published.")]
        [DisplayName("Publishing Date")]
        public string PublicationDate { get; set; }

        [DescriptionAttribute("Year source was published (or communication was written).")]
        [DisplayName("Year Published")]
        public string Year { get; set; }

        [DescriptionAttribute("Certificate identifying number, or number of the item within a collection.")]
        [DisplayName("Item Number")]
        public string ItemNumber { get; set; }

        [DescriptionAttribute("Identification of the file containing the source item.")]
        [DisplayName("File Number")]
        public string FileNumber { get; set; }

        [DescriptionAttribute("Identifying number for a collection containing the source item.")]
        [DisplayName("Collection Number")]
        public string CollectionNo { get; set; }

        [DescriptionAttribute("Number for the edition of a book.")]
        [DisplayName("Edition Number")]
        public string EditionNumber { get; set; }

        [DescriptionAttribute("The volume number of a book which is part of a series.")]
        [DisplayName("Volume Number")]
        public string VolumeNumber { get; set; }

        [DescriptionAttribute("Number of books in a series.")]
        [DisplayName("Number of Volumes")]
        public string NumberOfVolumes { get; set; }

        [DescriptionAttribute("Year a book was reprinted.")]
        [DisplayName("Reprint Year")]
        public string ReprintYear { get; set; }

        [DescriptionAttribute("The purchase price paid for an item.")]
        [DisplayName("Cost")]
        public string Cost { get; set; }

        [DescriptionAttribute("The call number for the source within a repository.")]
        [DisplayName("Call Number")]
        public string CallNumber { get; set; }

        [DescriptionAttribute("A book's International Standard Book Number (ISBN).")]
        [DisplayName("ISBN")]
        public string ISBN { get; set; }

        /// <summary>
        /// A null rating on the view model arrives here as 0.
        /// </summary>
        [DescriptionAttribute("Arbitary rating assigned by the user.")]
        [DisplayName("User Rating")]
        public long UserRating { get; set; }

        [DescriptionAttribute("The format in which the source was accessed.")]
        [DisplayName("Media Type")]
        public string MediaType { get; set; }

        [DescriptionAttribute("The type of source (book, certificate, journal, etc.)")]
        [DisplayName("Source Type")]
        public string SourceType { get; set; }

        [DescriptionAttribute("Identifying number for a series of CD's or micro-films.")]
        [DisplayName("CD or Film Series No.")]
        public string CDorFilmSeriesNo { get; set; }

        [DescriptionAttribute("The number of the film roll and/or part of a roll.")]
        [DisplayName("Roll or Part No.")]
        public string RollorPartNo { get; set; }

        [DescriptionAttribute("The name of the publisher of the CD or micro-film.")]
        [DisplayName("CD or Film Publisher")]
        public string CDPublisher { get; set; }

        [DescriptionAttribute("The location of the publisher of the CD or micro-film.")]
        [DisplayName("CD or Film Publisher Location")]
        public string CDPublisherLocation { get; set; }

        [DescriptionAttribute("The Internet URL for the website or information related to the source. ")]
        [DisplayName("URL")]
        public string URL { get; set; }

        [DescriptionAttribute("Date the source was accessed by the researcher.")]
        [DisplayName("Access Date")]
        public string AccessDate { get; set; }

        [DescriptionAttribute("Call number for unpublished item only available in a library or holding facility.")]
        [DisplayName("Call Number (unpublished item)")]
        public string CallNumUnpublished { get; set; }

        [DescriptionAttribute("Item number for unpublished item only available in a library or holding facility.")]
        [DisplayName("Item Number (unpublished item)")]
        public string ItemNumUnpublished { get; set; }

        [DescriptionAttribute("Reference citing the original source of information or content in the source actually viewed.")]
        [DisplayName("Credit Line")]
        public string CreditLine { get; set; }

        /// <summary>
        /// When the view model has a quick URL, it is appended here after the bulk capture text, so
        /// this may hold both.
        /// </summary>
        [DescriptionAttribute("Information saved in the bulk capture area of sources in Fenvalix.")]
        [DisplayName("Bulk Capture Information")]
        public string BulkCapture { get; set; }
        /// <summary>
        /// Neither this nor SourceLocation carries display attributes; both are copied unchanged
        /// from the view model.
        /// </summary>
        public string DETAILOVERRIDE { get; set; }
        public string SourceLocation { get; set; }

        [DescriptionAttribute("Any additional remarks entered in the source record.")]
        [DisplayName("Remarks")]
        public string Remarks { get; set; }

        [DescriptionAttribute("The date this source record was created in Fenvalix.")]
        [DisplayName("Record Creation Date")]
        public DateTime? CreatedDate { get; set; }

        [DescriptionAttribute("The date this source record was last updated in Fenvalix.")]
        [DisplayName("Date of Last Update")]
        public DateTime? UpdatedDate { get; set; }

        [DescriptionAttribute("Name of the user who entered the record into Fenvalix.")]
        [DisplayName("Created By")]
        public string CreatedBy { get; set; }

        [DescriptionAttribute("Name of the user last updating the record in Fenvalix.")]
        [DisplayName("Updated By")]
        public string UpdatedBy { get; set; }

        /// <summary>
        /// Built at the end of the copying constructor from author, title and publisher, each
        /// followed by a period and two spaces.
        /// </summary>
        [DescriptionAttribute("Assembled text containing a formatted source citation.")]
        [DisplayName("Source Citation")]
        public string SourceCitation { get; set; }

        [DescriptionAttribute("Title and author portion of a source citation.")]
        [DisplayName("Source Citation Title")]
        public string SourceCitationTitle { get; set; }

        [DescriptionAttribute("Publication information portion of a source citation.")]
        [DisplayName("Source Citation Publ Info")]
        public string SourceCitationPublInfo { get; set; }

        /// <summary>
        /// Always set by the copying constructor from the view model's repository; left null by the
        /// empty constructor.
        /// </summary>
        [DescriptionAttribute("Full record for the repository where this source was found.")]
        [DisplayName("Repository")]
        public RptRepository Repository { get; set; }

        /// <summary>
        /// Leaves every property at its default, so Repository and all strings are null and the IDs
        /// and rating are 0.
        /// </summary>
        public RptSource() { }

        /// <summary>
        /// Copies direct fields from srcVM first, then fields derived from the CSource that srcSvc
        /// builds, then audit names, the repository and the citation. Both researcher lookups must
        /// return an object, because NAME is read from the result with no null check.
        /// </summary>
        public RptSource(SOURCEVM srcVM, IDataService dsvc, ISourceService srcSvc)
        {
            SourceID = srcVM.SOURCEID;
            AlternateID = srcVM.ALTERNATEID;
            SourceTitle = srcVM.SOURCETITLE;
            SourceLabel = srcVM.SOURCELABEL;

            // Example: BULKCAPTURE "abc" with QUICKURL "q" gives "abc", two newlines, then "URL:
            // q"; an empty BULKCAPTURE gives just "URL: q"; an empty QUICKURL leaves BULKCAPTURE
            // as is.
            if (!String.IsNullOrEmpty(srcVM.QUICKURL))
            {
                if (!String.IsNullOrEmpty(srcVM.BULKCAPTURE))
                    BulkCapture = srcVM.BULKCAPTURE + Environment.NewLine + Environment.NewLine + "URL: " + srcVM.QUICKURL;
                else
                    BulkCapture = "URL: " + srcVM.QUICKURL;
            }
            else
                BulkCapture = srcVM.BULKCAPTURE;

            DETAILOVERRIDE = srcVM.DETAILOVERRIDE;
            SourceLocation = srcVM.SOURCELOCATION;
            Remarks = srcVM.REMARKS;
            // The long-coded access date is converted first, and a non-empty IRAccessDate string
            // then replaces it, so the string form wins whenever both exist.
            AccessDate = DateTimeUtils.DateStringFromLong(srcVM.ACCESSDATE, true);
            if (!String.IsNullOrEmpty(srcVM.IRAccessDate))
                AccessDate = srcVM.IRAccessDate;
            URL = srcVM.URL;
            // GetValueOrDefault turns a missing rating into 0 rather than leaving the report field
            // empty.
            UserRating = srcVM.USERRATING.GetValueOrDefault();
	        
            // The second argument is passed as null; everything below up to the audit fields is
            // read from the resulting CSource rather than from srcVM.
            CSource src = srcSvc.BuildCSource(srcVM, null);
            // FilingRef is only the fallback; a non-empty SourceLocation on the CSource overrides
            // it on the next line.
            StorageLocation = src.FilingRef;
            if (!String.IsNullOrEmpty(src.SourceLocation))
                StorageLocation = src.SourceLocation;
            ArticleTitle = src.ArticleTitle;
            CollectionTitle = src.FileOrCollectionName;
	        VolumeNumber = src.VolumeNumber;
	        EditionNumber = src.EditionNumber;
	        CallNumUnpublished = src.CDCallNumber;
	        ItemNumber = src.ItemNumber;
	        ItemNumUnpublished = src.CDItemNumber;
	        CDPublisher = src.CDPublisher;
            // The publisher location is not copied from a single field but assembled from the
            // CSource city, state and country by the shared helper.
            CDPublisherLocation = StringBuilderHelpers.BuildLocationStr(src.City, src.State, src.Country);
	        Author = src.tAuthor;
	        Publisher = src.tPublisher;
	        PublisherLocation = src.Location;
	        // PublicationDate takes the CSource Year value.
	        PublicationDate = src.Year;
	        CallNumber = src.SrcCallNum;
	        MediaType = src.MediaType;
            WebSiteOwner = src.WebsiteOwner;
            SourceType = src.SrcType;
            // NAME is dereferenced immediately, so a lookup that returns null for either ID throws
            // a NullReferenceException and the whole report object fails to build.
            CreatedBy = dsvc.GetResearcherByID(srcVM.CREATEDBYID).NAME;
            UpdatedBy = dsvc.GetResearcherByID(srcVM.UPDATEDBYID).NAME;
            CreatedDate = srcVM.CREATEDDATE;
            UpdatedDate = srcVM.UPDATEDDATE;

            // The repository report object receives the same data service, so its own lookups go
            // through the same connection.
            Repository = new RptRepository(srcVM.Repository, dsvc);

            // Example: author "Smith", title "History", publisher "Press" gives "Smith.  History.
            // Press.  " with the trailing spaces kept; a title already ending in "." gets no extra
            // period.
            StringBuilder sb = new StringBuilder();
            if (!String.IsNullOrEmpty(src.tAuthor))
                sb.Append(src.tAuthor + ".  ");
            // Appending a null title adds nothing, and the check below then skips its separator,
            // so author and publisher sit directly next to each other.
            sb.Append(src.SourceTitle);
            if (!String.IsNullOrEmpty(src.SourceTitle) && !src.SourceTitle.EndsWith("."))
                sb.Append(".  ");
            if (!String.IsNullOrEmpty(src.tPublisher))
                sb.Append(src.tPublisher + ".  ");
            SourceCitation = sb.ToString();
        }
    }

    /// <summary>
    /// Report row for one family group, optionally with its member rows.
    /// </summary>
    public class RptFamily
    {
        public long FAMILYGROUPID { get; set; }
        public long? DOCUMENTID { get; set; }
        public string TITLE { get; set; }
        public string REMARKS { get; set; }
        public string RATIONALE { get; set; }
        public string INFORMANT {get; set;}
        public long? INFORATING { get; set; }
        public string DOCUMENTTYPE { get; set; }
        public string DOCUMENTDATE { get; set; }
        public string EVIDENCEASSESSMENT { get; set; }

        [DescriptionAttribute("The date this source record was created in Fenvalix.")]
        [DisplayName("Record Creation Date")]
        public DateTime? CreatedDate { get; set; }

        [DescriptionAttribute("The date this source record was last updated in Fenvalix.")]
        [DisplayName("Date of Last Update")]
        public DateTime? UpdatedDate { get; set; }

        [DescriptionAttribute("Name of the user who entered the record into Fenvalix.")]
        [DisplayName("Created By")]
        public string CreatedBy { get; set; }

        [DescriptionAttribute("Name of the user last updating the record in Fenvalix.")]
        [DisplayName("Updated By")]
        public string UpdatedBy { get; set; }

        [DescriptionAttribute("List of the subjects in a family.")]
        [DisplayName("Family Members")]
        public List<RptFamilyMember> Members { get; set; }
        
        /// <summary>
        /// Members starts as an empty list so report code can iterate it without a null check.
        /// </summary>
        public RptFamily() 
        {
            Members = new List<RptFamilyMember>();
        }

        /// <summary>
        /// Header fields are copied only when familyATM is a target item; otherwise they stay at
        /// their defaults but the member list is still built. The researcher lookups need non-null
        /// results for the same reason as in RptSource.
        /// </summary>
        public RptFamily(AssertedTargetModelVM familyATM, bool showMembers, IDataService dsvc)
        {
            if (familyATM.IsTargetItem)
            {
                this.FAMILYGROUPID = familyATM.ItemID;
                this.DOCUMENTID = familyATM.DOCUMENTID;
                this.TITLE = familyATM.TargetTitle;
                this.REMARKS = familyATM.REMARKS;
                this.RATIONALE = familyATM.RATIONALE;
                this.INFORMANT = familyATM.INFORMANT;
                this.INFORATING = familyATM.INFORATING;
                this.EVIDENCEASSESSMENT = familyATM.EVIDENCEASSESSMENT;
                this.DOCUMENTTYPE = familyATM.DocumentType;
                this.DOCUMENTDATE = familyATM.DocumentDate;
                this.CreatedDate = familyATM.CREATEDDATE;
                this.UpdatedDate = familyATM.UPDATEDDATE;
                this.CreatedBy = dsvc.GetResearcherByID(familyATM.CREATEDBYID).NAME;
                this.UpdatedBy = dsvc.GetResearcherByID(familyATM.UPDATEDBYID).NAME;
            }

            // Members is always a new, non-null list; it is filled only when showMembers is true,
            // with one RptFamilyMember per sub-group in SubGroups order.
            Members = new List<RptFamilyMember>();
            if (showMembers)
            {
                foreach (AssertedTargetModelVM member in familyATM.SubGroups)
                {
                    Members.Add(new RptFamilyMember(member, dsvc));
                }
            }
        }
    }

    /// <summary>
    /// Report row for one event, including a short summary of its principal subjects and,
    /// optionally, its participants.
    /// </summary>
    public class RptEvent
    {
        public long EVENTID { get; set; }
        public long? DOCUMENTID { get; set; }
        public string EVENTTYPE { get; set; }
        public string PRIMARYSUBJECTS { get; set; }
        /// <summary>
        /// Holds either a bare number such as "3" or the text "No Participants", never the
        /// parenthesised form produced by GetEventSubjectCount.
        /// </summary>
        public string PARTICIPANTCOUNT { get; set; }
        public string DATE { get; set; }
        /// <summary>
        /// Integer sort key copied from TargetSORTDATE, while DATE holds the display text, so
        /// ordering does not depend on parsing DATE.
        /// </summary>
        public int SORTDATE { get; set; }
        public string PLACESUMMARY { get; set; }
        public string PLACEDETAIL { get; set; }
        public string DESCRIPTION { get; set; }
        public string REMARKS { get; set; }
        public string RATIONALE { get; set; }
        public string INFORMANT { get; set; }
        public long? INFORATING { get; set; }
        public string EVIDENCEASSESSMENT { get; set; }
        public string DOCUMENTTYPE { get; set; }
        public string DOCUMENTDATE { get; set; }
        /// <summary>
        /// Role of the subject passed to the constructor as subjectID, taken from that subject's
        /// sub-group Role1 value.
        /// </summary>
        public string ROLEDESC { get; set; }
        public string TIP { get; set; }

        [DescriptionAttribute("The date this source record was created in Fenvalix.")]
        [DisplayName("Record Creation Date")]
        public DateTime? CreatedDate { get; set; }

        [DescriptionAttribute("The date this source record was last updated in Fenvalix.")]
        [DisplayName("Date of Last Update")]
        public DateTime? UpdatedDate { get; set; }

        [DescriptionAttribute("Name of the user who entered the record into Fenvalix.")]
        [DisplayName("Created By")]
        public string CreatedBy { get; set; }

        [DescriptionAttribute("Name of the user last updating the record in Fenvalix.")]
        [DisplayName("Updated By")]
        public string UpdatedBy { get; set; }

        /// <summary>
        /// The initializer keeps the list non-null even when the constructor skips a non-target
        /// item.
        /// </summary>
        [DescriptionAttribute("List of the subjects associated with an event.")]
        [DisplayName("Event Participants")]
        public List<RptEventParticipant> Participants { get; set; } = new List<RptEventParticipant>();

        public RptEvent() { }


        /// <summary>
        /// Everything, including the participant list, is filled only when eventATM is a target
        /// item; otherwise the object keeps its defaults and an empty Participants list. subjectID
        /// defaults to 0 and only affects ROLEDESC.
        /// </summary>
        public RptEvent(AssertedTargetModelVM eventATM, bool showParticipants, IDataService dsvc, long subjectID = 0)
        {
            if (eventATM.IsTargetItem)
            {
                this.EVENTID = eventATM.ItemID;
                this.DOCUMENTID = eventATM.DOCUMENTID;
                this.EVENTTYPE = eventATM.TargetTitle;
                // A non-empty TargetSubjectTitle is used as given; only when it is null or empty
                // is the summary computed from the sub-groups.
                this.PRIMARYSUBJECTS = String.IsNullOrEmpty(eventATM.TargetSubjectTitle) ? GetEventSubjName(eventATM, dsvc) : eventATM.TargetSubjectTitle;
                // Strips the parentheses from the count, so "(3)" becomes "3" while "No
                // Participants" passes through unchanged.
                this.PARTICIPANTCOUNT = GetEventSubjectCount(eventATM).Replace("(","").Replace(")","");
                this.DATE = eventATM.TargetDATE;
                this.SORTDATE = eventATM.TargetSORTDATE;
                this.PLACESUMMARY = eventATM.PLACESUMMARY;
                this.PLACEDETAIL = eventATM.PLACEDETAIL;
                this.DESCRIPTION = eventATM.DESCRIPTION;
                this.REMARKS = eventATM.REMARKS;
                this.RATIONALE = eventATM.RATIONALE;
                this.INFORMANT = eventATM.INFORMANT;
                this.INFORATING = eventATM.INFORATING;
                this.EVIDENCEASSESSMENT = eventATM.EVIDENCEASSESSMENT;
                this.TIP = eventATM.TIP;
                this.DOCUMENTTYPE = eventATM.DocumentType;
                this.DOCUMENTDATE = eventATM.DocumentDate;
                
                // Every sub-group is checked, so if more than one has SUBJECT1ID equal to
                // subjectID the last one's role wins; with no match ROLEDESC stays null.
                foreach (AssertedTargetModelVM tmpEventATM in eventATM.SubGroups)
                {
                    if (tmpEventATM.SUBJECT1ID == subjectID)
                        ROLEDESC = tmpEventATM.Role1;
                }
                
                this.CreatedDate = eventATM.CREATEDDATE;
                this.UpdatedDate = eventATM.UPDATEDDATE;
                this.CreatedBy = dsvc.GetResearcherByID(eventATM.CREATEDBYID).NAME;
                this.UpdatedBy = dsvc.GetResearcherByID(eventATM.UPDATEDBYID).NAME;

                // Replaces the initializer's list; sub-groups are wrapped one by one only when
                // showParticipants is true, and unlike family members they are built without the
                // data service.
                Participants = new List<RptEventParticipant>();
                if (showParticipants)
                {
                    foreach (AssertedTargetModelVM atmEvt in eventATM.SubGroups)
                    {
                        Participants.Add(new RptEventParticipant(atmEvt));
                    }
                }
            }
        }

        /// <summary>
        /// Builds a summary of up to two subject names joined by " &amp; ", with a count of the
        /// remaining included subjects appended.
        /// </summary>
        private string GetEventSubjName(AssertedTargetModelVM evtTarget, IDataService dsvc)
        {
            StringBuilder sb = new StringBuilder();

            int numPrincipals = 0;
            // A null TargetTypeCode becomes 0 before the lookup; if no event type comes back,
            // numPrincipals becomes 99.
            EVENTTYPELOOKUP eventTypeEnum = dsvc.GetEventType(evtTarget.TargetTypeCode.GetValueOrDefault());
            if (eventTypeEnum != null)
                numPrincipals = eventTypeEnum.NUMPRINCIPALS;
            else
                numPrincipals = 99;  // No event type found, so flat have all subjects as principals

            int numPrincipalSubjects = 0;
            foreach (AssertedTargetModelVM atmVM in evtTarget.SubGroups)
            {
                if (atmVM.ISPRINCIPAL)
                    numPrincipalSubjects += 1;
            }

            // Get list of subjects (just first two)
            int count = 0;
            // When the event type's NUMPRINCIPALS is 0, every sub-group is counted; for any other
            // value, including the fallback 99, only sub-groups flagged ISPRINCIPAL are counted.
            foreach (AssertedTargetModelVM atmVM in evtTarget.SubGroups)
            {
                if (numPrincipals == 0 || atmVM.ISPRINCIPAL)
                {
                    count += 1;
                    // Every included subject raises count, but only the first two names are
                    // written, so count still reflects the full total for the suffix below.
                    if (count < 3)
                    {
                        if (count > 1)
                            sb.Append(" & ");

                        sb.Append(atmVM.SubjectName);
                    }
                }
            }

            // Add an appropriate message if too many subjects to display
            string msg = "";
            // Example: included subjects A, B, C and D give "A & B + 2 others."; exactly two give
            // "A & B"; none give an empty string.
            if (count > 2)
                msg = String.Format(" + {0} others.", (count - 2));

            sb.Append(msg);
            return sb.ToString();
        }

        /// <summary>
        /// Counts every sub-group, principal or not, returning "(n)" such as "(3)", or "No
        /// Participants" when SubGroups is empty.
        /// </summary>
        private string GetEventSubjectCount(AssertedTargetModelVM atmVM)
        {
            int evtCount = atmVM.SubGroups.Count;
            string count = String.Format("({0})", evtCount.ToString());
            if (evtCount == 0)
                count = "No Participants";

            return count;
        }

    }
}
