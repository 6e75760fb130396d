/*
 * Reads and shapes the genealogy data that panels show. It counts assertion rows linked to a
 * subject, event or family group, and it creates or replaces SQLite views. One such view joins
 * each subject-to-info-record link with its names, places, event type and sort date. It also lists
 * the info records for one template as top-level tree nodes. Every query runs on the shared
 * _ClzConnection through Dapper, and BuildSubjLRLinkView relies on AddView, which relies on
 * DeleteView.
 */
using Fenvalix.Common;
using Dapper;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System;
using System.Linq;
using System.Net.NetworkInformation;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Gets the count of associated Family Assertions with a subject.
        /// </summary>
        public long GetCountSubjectFamilies(BaseListItemModel subj)
        {
            // The count is found by fetching every FAMILYASSERTION row for the subject and
            // counting them in memory, so a subject with no rows gives 0.
            string sqlStatement = $@"SELECT * FROM FAMILYASSERTION WHERE SUBJECTID = @subjId;";
            var fams = _ClzConnection.Query(sql: sqlStatement, param: new { subjId = subj.ID });
            if (fams != null)
                return fams.Count();

            return 0;
        }

        /// <summary>
        /// Gets the count of associated Event Assertions with a subject.
        /// </summary>
        public long GetCountSubjectEvents(BaseListItemModel subj)
        {
            // The count comes from the EVENTASSERTION rows for the subject, counted in memory
            // after the query.
            string sqlStatement = $@"SELECT * FROM EVENTASSERTION WHERE SUBJECTID = @subjId;";
            var books = _ClzConnection.Query(sql: sqlStatement, param: new { subjId = subj.ID });
            if (books != null)
                return books.Count();

            return 0;
        }

        /// <summary>
        /// Gets the count of Subjects in an event assertion.
        /// </summary>
        public long GetCountEventSubjects(BaseListItemModel eventModel)
        {
            // The same EVENTASSERTION table is filtered by event instead of subject, giving the
            // number of subject rows tied to one event.
            string sqlStatement = $@"SELECT * FROM EVENTASSERTION WHERE EVENTID = @eventId;";
            var evSubjs = _ClzConnection.Query(sql: sqlStatement, param: new { eventId = eventModel.ID });
            if (evSubjs != null)
                return evSubjs.Count();

            return 0;
        }

        /// <summary>
        /// Gets the count of Subjects in a family assertion.
        /// </summary>
        public long GetCountFamilySubjects(BaseListItemModel familyModel)
        {
            // Rows are matched on FAMILYGROUPID, so the count is the number of assertion rows in
            // the family group.
            string sqlStatement = $@"SELECT * FROM FAMILYASSERTION WHERE FAMILYGROUPID = @familyId;";
            var evSubjs = _ClzConnection.Query(sql: sqlStatement, param: new { familyId = familyModel.ID });
            if (evSubjs != null)
                return evSubjs.Count();

            return 0;
        }

        
        /// <summary>
        /// Adds a view to the database when given a specified query.
        /// </summary>
        public void AddView(string viewName, string viewQuery, bool deleteOld = false)
        {
            string sqlStatement = $"CREATE VIEW {QuoteIdentifier(viewName)} AS {viewQuery}";

            // The name is passed as a parameter here but quoted into the DDL above, so the
            // existence check and the CREATE refer to the same name.
            string sqlCheck = $@"SELECT name FROM sqlite_master WHERE type='view' AND name = @VIEWNAME";

            var views = _ClzConnection.Query(sql: sqlCheck, param: new { VIEWNAME = viewName });

            // Delete the view if you're told.
            if (deleteOld && views.Count() > 0)
                DeleteView(viewName);

            // If the view exists, it is dropped first and then recreated when deleteOld is true.
            // If it is missing, it is created. If it exists and deleteOld is false, nothing runs
            // and the old definition stays.
            if (views.Count() == 0 || deleteOld)
                _ClzConnection.Execute(sql: sqlStatement);

        }

        /// <summary>
        /// Deletes the specified view.
        /// </summary>
        public void DeleteView(string viewName)
        {
            // There is no IF EXISTS, so SQLite raises an error when the view is missing. AddView
            // calls this only after finding the view.
            string sqlStatement = $"DROP VIEW {QuoteIdentifier(viewName)}";

            _ClzConnection.Execute(sql: sqlStatement);
        }

        /// <summary>
        /// Builds a view to get Subject->InfoRec links and create a sort date
        /// for sorting panels.
        /// </summary>
        public void BuildSubjLRLinkView(string viewName, bool deleteOld = false)
        {
            // For SUBJECTTYPE 1, the name is built as "name1, name2 name4, name3". RTRIM with ", "
            // then strips any trailing commas and spaces. For example, Smith and John with names 3
            // and 4 null give "Smith, John , ", which becomes "Smith, John". Missing place parts
            // read 'Unspecified', and a null document SORTDATE becomes '00000000' so it sorts
            // first.
            string selectStatement = @"SELECT sdl.DOCUMENTID as InfoRecID, sdl.SUBJECTID as SubjectID, sdl.SUBJECTDOCUMENTID as SubjInfoRecID, ISPRINCIPALSUBJECT as IsPrincipal, IFNULL(r.ROLEDESCRIPTOR, '') as RoleDesc, (CASE s.SUBJECTTYPE WHEN 1 THEN RTRIM((IFNULL(sdl.ACTUALNAME1, '') || ', ' || IFNULL(sdl.ACTUALNAME2,'') || ' ' || IFNULL(sdl.ACTUALNAME4,'') || ', ' || IFNULL(sdl.ACTUALNAME3,'')), ', ') ELSE sdl.ACTUALNAME1 END) AS FullActualName, sdl.ACTUALNAME1 as ActualSurname, sdl.ACTUALNAME2 as ActualGivenName, sdl.PAGE, sdl.LINE, d.SOURCEID, d.REPOSITORYID, IFNULL(lvlu.VALUE, '') as SUBEVENTTYPE, N1.NAMETEXT AS SubjectSurname, N2.NAMETEXT as SubjectGivenName, (CASE s.SUBJECTTYPE WHEN 1 THEN RTRIM((IFNULL(N1.NAMETEXT, '') || ', ' || IFNULL(N2.NAMETEXT,'') || ' ' || IFNULL(N4.NAMETEXT,'') || ', ' || IFNULL(N3.NAMETEXT,'')), ', ') ELSE N1.NAMETEXT END) AS SubjectFullName, s.SUBJECTTYPE, s.EVENT1DATE, s.EVENT1LOCATION, s.EVENT1SORTDATE, s.EVENT3DATE, s.EVENT3LOCATION, s.EVENT3SORTDATE, s.EVENT2DATE, s.EVENT2LOCATION, s.EVENT2SORTDATE, IFNULL(pp0.PLACENAME, 'Unspecified') as PName0, IFNULL(pp1.PLACENAME, 'Unspecified') as PName1, IFNULL(pp2.PLACENAME, 'Unspecified') as PName2, IFNULL(pp3.PLACENAME, 'Unspecified') as PName3, IFNULL(pp4.PLACENAME, 'Unspecified') as PName4, IFNULL(pp5.PLACENAME, 'Unspecified') as PName5, IFNULL(et.EVENTTYPENAME, '') as MainEventType, et.NUMPRINCIPALS, d.SOURCEID, d.REPOSITORYID, t.TITLE as InfoRecTitle, d.YEAR, d.MONTH, d.DAY, IFNULL(SUBSTR(d.SORTDATE,1,8), '00000000') as SortDate FROM SUBJECTDOCUMENTLINK sdl LEFT JOIN SUBJECT s ON sdl.SUBJECTID = s.SUBJECTID LEFT JOIN NAME1LOOKUP N1 ON s.NAMEID1 = N1.NAMEID LEFT JOIN NAME2LOOKUP N2 ON s.NAMEID2 = N2.NAMEID LEFT JOIN NAME3LOOKUP N3 ON s.NAMEID3 = N3.NAMEID LEFT JOIN NAME4LOOKUP N4 ON s.NAMEID4 = N4.NAMEID LEFT JOIN [ROLELOOKUP] r ON sdl.ROLECODE = r.ROLECODE LEFT JOIN DOCUMENT d ON sdl.DOCUMENTID = d.DOCUMENTID LEFT JOIN PLACEPART pp0 ON d.ADM0PLACEPARTID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON d.ADM1PLACEPARTID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON d.ADM2PLACEPARTID = pp2.PLACEPARTID LEFT JOIN PLACEPART pp3 ON d.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON d.ADM4PLACEPARTID = pp4.PLACEPARTID LEFT JOIN PLACEPART pp5 ON d.ADM5PLACEPARTID = pp5.PLACEPARTID LEFT JOIN EVENTTYPELOOKUP et ON d.EVENTTYPECODE = et.EVENTTYPECODE LEFT JOIN LISTVALUELOOKUP lvlu ON d.SUBEVENTID = lvlu.LISTVALUEID LEFT JOIN TEMPLATE t ON d.TEMPLATECODE = t.TEMPLATECODE;";

            // deleteOld is passed through, so a changed column list only takes effect when the
            // caller asks for the old view to be replaced.
            AddView(viewName, selectStatement, deleteOld);
        }

        public IEnumerable<EarlyCensusObject> GetEarlyCensusInfoRecs(long TemplateCode)
        {

            // Because of the LEFT JOIN with GROUP BY, a document with no links still yields one
            // row. COUNT of the link id skips the nulls, so such a document has ChildCount 0.
            string sqlStatement = $@"SELECT d.DOCUMENTID as DOCUMENTID, d.YEAR, d.PLACESUMMARY, COUNT (SUBJECTDOCUMENTLINK.SUBJECTDOCUMENTID) as ChildCount, d.TEMPLATECODE FROM  DOCUMENT d LEFT JOIN SUBJECTDOCUMENTLINK ON d.DOCUMENTID = SUBJECTDOCUMENTLINK.DOCUMENTID WHERE d.TEMPLATECODE = @tpCode GROUP BY d.DOCUMENTID ORDER BY d.YEAR;";

            var icRecs = _ClzConnection.Query(sql: sqlStatement, param: new { tpCode = TemplateCode });

            // Select is lazy, so each enumeration builds new objects. Each node is a level-1 entry
            // with empty Children. For year Y, summary P and id 42, Name is "Y, P  [42]" with two
            // spaces before the bracket.
            return icRecs.Select(doc => new EarlyCensusObject()
            {
                Name = $"{doc.YEAR}, {doc.PLACESUMMARY}  [{doc.DOCUMENTID}]",
                SubjInfo = string.Empty,
                Location = string.Empty,
                ID = doc.DOCUMENTID,
                TemplateID = doc.TEMPLATECODE,
                InfoRecID = doc.DOCUMENTID,
                SubjectID = 0,
                SubjDocID = 0,
                Year = 0,
                Level = 1,
                ChildCount = doc.ChildCount ?? 0,
                Children = new ObservableCollection<EarlyCensusObject>()
            }); ;
        }

    }
}
