/*
 * Loads event rows for analysis by running one SQL query through the shared _ClzConnection,
 * joining each EVENT to its document, up to six place parts, event-type and list-value lookups,
 * its source and its template. The query's dynamic rows are mapped into EventAnalysisDataModel
 * objects, with a default substituted for each missing value. A second pass then fills any blank
 * subject title by calling GetEventSubjName for that event.
 */
using System.Collections.Generic;
using System.Linq;
using Dapper;
using Devart.Data.SQLite;
using Fenvalix;
using Fenvalix.Common;
using System.Windows;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// The whereStr text is inserted as-is after the final join and before the semicolon, so it
        /// must carry its own keyword, such as WHERE. The default empty string returns every event.
        /// </summary>
        public IEnumerable<EventAnalysisDataModel> GetEventsModelData(string whereStr = "")
        {
            // LEFT JOINs keep events that lack a document or any lookup match. EVENTTYPELOOKUP is
            // joined twice: et resolves the document's event type and evt resolves the event's own
            // type. A missing top place part reads 'Unspecified', and a missing document sort date
            // becomes '00000000'.
            string str = string.Format("SELECT ev.DOCUMENTID as InfoRecID, ev.TITLE2, ev.DESCRIPTION as EVENTDESC, d.SOURCEID, " +
                   "src.REPOSITORYID, IFNULL(lvlu.VALUE, '') as SUBEVENTTYPE, d.SUBJECT as IRSubject, d.TEMPLATECODE as TemplateCode, " +
                   "IFNULL(pp0.PLACENAME, 'Unspecified') as PName0, IFNULL(pp1.PLACENAME, '') as PName1, " +
                   "IFNULL(pp2.PLACENAME, '') as PName2, IFNULL(pp3.PLACENAME, '') as PName3, IFNULL(pp4.PLACENAME, '') as PName4, " +
                   "IFNULL(pp5.PLACENAME, '') as PName5, IFNULL(et.EVENTTYPENAME, '') as MainEventType, et.NUMPRINCIPALS, " +
                   "t.TITLE as TemplateTitle, t.SHORTLABEL as ShortLabel, d.PLACESUMMARY, ev.PLACEDETAIL as EvtPlaceDetail, d.YEAR, " +
                   "d.MONTH, d.DAY, IFNULL(SUBSTR(d.SORTDATE,1,8), '00000000') as SortDate, d.USERRATING as IRUserRating, " +
                   "d.USERFILEID as UserFileID, d.USERFIELD1, d.USERFIELD2, ev.EVENTID, evt.EVENTTYPENAME, evt.NUMPRINCIPALS as ETNumPrincipals, " +
                   "ev.TITLE, ev.DATE, ev.SORTDATE as EVSortDate, ev.PLACESUMMARY AS EvtLocation, ev.ISMAINEVENT, " +
                   "ev.INFORATING as InfoRating, ev.SUBJECTTITLE as SubjectTitle " +
                   "FROM EVENT ev " +
                   "LEFT JOIN DOCUMENT d ON ev.DOCUMENTID = d.DOCUMENTID " +
                   "LEFT JOIN PLACEPART pp0 ON d.ADM0PLACEPARTID = pp0.PLACEPARTID " +
                   "LEFT JOIN PLACEPART pp1 ON d.ADM1PLACEPARTID = pp1.PLACEPARTID " +
                   "LEFT JOIN PLACEPART pp2 ON d.ADM2PLACEPARTID = pp2.PLACEPARTID " +
                   "LEFT JOIN PLACEPART pp3 ON d.ADM3PLACEPARTID = pp3.PLACEPARTID " +
                   "LEFT JOIN PLACEPART pp4 ON d.ADM4PLACEPARTID = pp4.PLACEPARTID " +
                   "LEFT JOIN PLACEPART pp5 ON d.ADM5PLACEPARTID = pp5.PLACEPARTID " +
                   "LEFT JOIN EVENTTYPELOOKUP et ON d.EVENTTYPECODE = et.EVENTTYPECODE " +
                   "LEFT JOIN LISTVALUELOOKUP lvlu ON d.SUBEVENTID = lvlu.LISTVALUEID " +
                   "LEFT JOIN EVENTTYPELOOKUP evt ON ev.EVENTTYPECODE = evt.EVENTTYPECODE " +
                   "LEFT JOIN SOURCE src ON d.SOURCEID = src.SOURCEID " +
                   "LEFT JOIN TEMPLATE t ON d.TEMPLATECODE = t.TEMPLATECODE {0};", whereStr);

            // The untyped Query returns dynamic rows, and ?? supplies each default. For an integer
            // sort date, EventYear divides by 10000, so 18650412 gives 1865 and a missing date
            // gives 0, while EvtSortDate falls back to "99999999". EventTitle joins TITLE2 and
            // TITLE, so "Census" and "Smith" give "Census - Smith". The three ALT fields are
            // always left empty. ToList materializes the rows so that the loop below updates these
            // same objects.
            var modelList = _ClzConnection.Query(str).Select(t=>
                new EventAnalysisDataModel()
                {
                    InfoRecID = t.InfoRecID,
                    PName0 = t.PName0 ?? string.Empty,
                    PName1 = t.PName1 ?? string.Empty,
                    PName2 = t.PName2 ?? string.Empty,
                    PName3 = t.PName3 ?? string.Empty,
                    PName4 = t.PName4 ?? string.Empty,
                    PName5 = t.PName5 ?? string.Empty,
                    PlaceSummary = t.PLACESUMMARY ?? string.Empty,
                    IRSubject = t.IRSubject ?? string.Empty,
                    TemplateCode = t.TemplateCode ?? 0,
                    Year = t.YEAR ?? string.Empty,
                    Month = (int)(t.MONTH ?? 0),
                    Day = t.DAY ?? string.Empty,
                    SortDate = t.SortDate,
                    InfoRecTitle = t.TemplateTitle ?? string.Empty,
                    ShortLabel = t.ShortLabel ?? string.Empty,
                    MainEventType = t.MainEventType ?? string.Empty,
                    SubEventType = t.SUBEVENTTYPE ?? string.Empty,
                    NUMPRINCIPALS = t.NUMPRINCIPALS ?? 0,
                    SOURCEID = t.SOURCEID ?? 0,
                    REPOSITORYID = t.REPOSITORYID ?? 0,
                    EVENTID = t.EVENTID ?? 0,
                    EventDate = t.DATE ?? string.Empty,
                    EventLocation = t.EvtLocation ?? string.Empty,
                    EventYear = (t.EVSortDate ?? 0) / 10000,
                    EventTitle = string.Concat(t.TITLE2 ?? string.Empty, " - ", t.TITLE ?? string.Empty),
                    EventDescription = t.EVENTDESC ?? string.Empty,
                    EvtSubjectTitle = t.SubjectTitle ?? string.Empty,
                    EventType = t.EVENTTYPENAME ?? string.Empty,
                    EvtPlaceDetail = t.EvtPlaceDetail ?? string.Empty,
                    EvtSortDate = (t.EVSortDate ?? 99999999).ToString(),
                    EventNumPrincipals = (int)(t.ETNumPrincipals ?? 0),
                    EvtInfoRating = (int)(t.InfoRating ?? 0),
                    IRUserRating = (int)(t.IRUserRating ?? 0),
                    UserFileID = t.UserFileID ?? string.Empty,
                    USERFIELD1 = t.USERFIELD1 ?? string.Empty,
                    USERFIELD2 = t.USERFIELD2 ?? string.Empty,
                    ALTFIELD1 = string.Empty,
                    ALTFIELD2 = string.Empty,
                    ALTERNATEID = string.Empty,
                    IsMainEvent = t.ISMAINEVENT != 0
                }
            ).ToList();

            // This pass runs after the query has fully completed, making one GetEventSubjName call
            // for each event that still has no subject title.
            foreach (EventAnalysisDataModel eam in modelList)
            {
                // An empty title from the query counts as missing here, the same as a null one.
                if (string.IsNullOrEmpty(eam.EvtSubjectTitle))
                    eam.EvtSubjectTitle = GetEventSubjName((long)eam.EVENTID, eam.NUMPRINCIPALS);
            }
            // The caller receives the list with subject titles already filled in.
            return modelList;
        }
    }
}
