/*
 * Supplies subject-based report data to DevExpress object-binding reports. The full constructor
 * stores section flags and registers the instance as ReportService's current data source.
 * GetDetailRecords lazily turns each requested subject ID into an RptRootSubject through
 * BuildSubjectModel. BuildSubjectModel reuses the data service's current subject when the ID
 * matches and otherwise loads one. GetLookupList offers only the current subject, or the report
 * subject list when no subject is current.
 */
using Fenvalix.DataService;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Fenvalix.Common;
using DevExpress.DataAccess.ObjectBinding;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using System.Collections.ObjectModel;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Subject Data Source, the root class for Subject based Reports
    /// </summary>
    [DisplayName("Subject Record Datasource")]
    [HighlightedClass]
    public class SubjectDataSource : BaseFenvalixDataSource
    {
        int largestImageSide = 400;

        /// <summary>
        /// These flags are set only by the full constructor. With the default constructor they are
        /// all false, so every optional section is off when RptRootSubject is built.
        /// </summary>
        private bool showInfoRecs;
        private bool showEvents;
        private bool showParticipants;
        private bool showFamilies;
        private bool showFamilyMembers;
        private bool showMedia;
        private bool showObjectives;
        private bool showExtFileLinks;
        private bool primaryPersonOnly;

        /// <summary>
        /// Default constructor
        /// </summary>
        public SubjectDataSource() : base() // Default constructor needed to support Visual Studio DataSource
        {
            // The default constructor uses a different template group constant than the full
            // constructor. It also does not register itself with ReportService.
            TemplateGroupCode = Constants.SUBJECT_REC_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.Subject;
        }

        /// <summary>
        /// Full constructor for data filtering by the application.
        /// </summary>
        /// <param name="primaryPersonOnly">Indicates only the primary person should be returned for person subjects</param>
        /// <param name="showInfoRecs"></param>
        /// <param name="showEvents"></param>
        /// <param name="showParticipants"></param>
        /// <param name="showFamilies"></param>
        public SubjectDataSource(bool primaryPersonOnly, bool showInfoRecs, bool showEvents, bool showParticipants, bool showFamilies,
            bool showMembers, bool showMedia, bool showObjectives, bool showExtFileLinks)
            : base()
        {
            TemplateGroupCode = Constants.SUBJECT_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.Subject;

            this.showInfoRecs = showInfoRecs;
            this.showEvents = showEvents;
            this.showParticipants = showParticipants;
            this.showFamilies = showFamilies;
            // The showMembers argument is stored as the family-members flag.
            this.showFamilyMembers = showMembers;
            this.showObjectives = showObjectives;
            this.showMedia = showMedia;
            this.showExtFileLinks = showExtFileLinks;
            this.primaryPersonOnly = primaryPersonOnly;

            // The most recently built full-constructor instance becomes the service's current data
            // source.
            ReportService.Instance.CurrentDataSource = this;
        }


        /// <summary>
        /// Method returns the details for the subject ids to the created models.
        /// </summary>
        /// <param name="selectedRecords"></param>
        /// <returns></returns>
        [DisplayName("Subject Records")]
        [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
        public IEnumerable<RptRootSubject> GetDetailRecords(long[] selectedRecords)
        {
            // A null array yields no records. Because this is an iterator, each model is built
            // only as the report enumerates it, and a duplicate ID builds a second model.
            if (selectedRecords != null)
            {
                foreach (long s in selectedRecords)
                {
                    RptRootSubject r = BuildSubjectModel(s);
                    if (r != null)
                        yield return r;
                }
            }
        }

        [DisplayName("Subject Lookup Listt")]
        [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
        public IEnumerable<SubjListItemModel> GetLookupList()
        {
            ObservableCollection<SubjListItemModel> foundList = new ObservableCollection<SubjListItemModel>();
            if (_DataService != null)
            {
                // When the database is not ready, the empty collection is returned and no lookup
                // is attempted.
                if (_DataService!=null && _DataService.FenvalixDBReady()) {
                    try
                    {
                        SubjectDataModelVM currentSubject = _DataService.GetCurrentSubject();
                        if (currentSubject != null)
                        {
                            // Only the current subject is offered
                            SubjListItemModel item = new SubjListItemModel();
                            // The lookup item is filled by hand from the current subject,
                            // including the four sync IDs mapped onto RIN, USERID, AFN and FSFT.
                            item.SUBJECTID = currentSubject.SUBJECT.SUBJECTID;
                            item.SUBJECTTYPE = currentSubject.SUBJECT.SUBJECTTYPE;
                            item.Name1 = currentSubject.SUBJECT.Name1;
                            item.Name2 = currentSubject.SUBJECT.Name2;
                            item.Name3 = currentSubject.SUBJECT.Name3;
                            item.Name4 = currentSubject.SUBJECT.Name4;
                            item.ALTERNATEID = currentSubject.SUBJECT.ALTERNATEID;
                            item.ALTFIELD1 = currentSubject.SUBJECT.ALTFIELD1;
                            item.ALTFIELD2 = currentSubject.SUBJECT.ALTFIELD2;
                            item.RIN = currentSubject.SYNCID1;
                            item.USERID = currentSubject.SYNCID2;
                            item.AFN = currentSubject.SYNCID3;
                            item.FSFT = currentSubject.SYNCID4;
                            // The display name is "ID - full name". For example, subject 42 gives
                            // "42 - " followed by the name TextUtils builds for the subject's
                            // type.
                            item.DISPLAYNAME = string.Format("{0} - {1}", currentSubject.SUBJECT.SUBJECTID.ToString(),
                                TextUtils.BuildFullName(currentSubject.SUBJECT.Name1, currentSubject.SUBJECT.Name2, currentSubject.SUBJECT.Name3,
                                currentSubject.SUBJECT.Name4, (ESubjectType)currentSubject.SUBJECT.SUBJECTTYPE));
                            foundList.Add(item);
                        }
                        else
                        {
                            // With no current subject, the whole collection is replaced by the
                            // service's report subject list.
                            foundList = _DataService.GetReportSubjectListItems(null);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure is logged as a warning plus the exception and not rethrown.
                        // The caller gets whatever foundList held, usually the empty collection.
                        LogUtil.Log("SubjectDataSource - Suppress SubjectList exception", ELogPriority.Warning);
                        LogUtil.LogException(ex);
                    }
                }
            }
            return foundList;
        }


        public RptRootSubject BuildSubjectModel(long subjID)
        {
            // The current grid subject is used when it matches subjID; another subject is loaded
            // by subjID without replacing the current one.
            SubjectDataModelVM subject = _DataService.GetCurrentSubject(); // attempt to use the current grid selection
            // A current subject with a different ID is not replaced. The requested subject is
            // fetched separately as a Person-type model.
            if (subject != null && subject.SUBJECT.SUBJECTID != subjID)
                subject = _DataService.GetSubjectModel(subjID, (int)ESubjectType.Person);
            bool didOpenSubject = false;
            // This branch runs when no subject is current, or when GetSubjectModel returned null
            // for a non-matching ID.
            if (subject == null)
            {
                didOpenSubject = true;
                // The subject is loaded as the service's current subject, which is why it must be
                // cleared after the model is built.
                subject = _DataService.LoadCurrentSubject(subjID, ESubjectType.Person); // force load if no grid
            }

            // Section selection happens inside RptRootSubject, which receives every stored flag
            // and the data service.
            RptRootSubject returnModel = new RptRootSubject(subject, primaryPersonOnly, showInfoRecs, showEvents, showParticipants, showFamilies,
                showFamilyMembers, showObjectives, showExtFileLinks, showMedia, _DataService);
            // Release any subject details held in memory. 
            if (didOpenSubject)
                _DataService.ClearCurrentSubject();

            return returnModel;
        }
    }
}
