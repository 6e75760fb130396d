/*
 * Reads every link between a subject and a document from the SQLite database and turns each link
 * into one flat SubjectAnalysisDataModel row. One SQL statement does the joining. LEFT JOINs bring
 * in the subject, its name lookups, the role, the document, up to six place parts, the template,
 * the event type and the sub-event value. A Dapper dynamic query then runs the SQL on the shared
 * _ClzConnection, and a LINQ projection copies each dynamic row into a model, replacing nulls with
 * defaults.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region GetData

        /// <summary>
        /// Returns one model per SUBJECTDOCUMENTLINK row, with no filter and no ORDER BY, so the
        /// row order is whatever SQLite yields. Because every join is a LEFT JOIN, a link whose
        /// subject, document or lookup rows are missing still appears, with those columns null.
        /// </summary>
        public IEnumerable<SubjectAnalysisDataModel> GetSubjectDocModelData()
        {
            // The name columns depend on SUBJECTTYPE. For type 1 the full name is built as
            // "surname, given suffix, prefix", and RTRIM strips trailing commas and spaces. For
            // example, surname "Smith", given name "John" and null prefix and suffix give "Smith,
            // John , ", which trims to "Smith, John". For other types the name comes from NAMETEXT
            // looked up by the first name id. For actual names that lookup uses sdl.ACTUALNAME1 as
            // a NAMEID, so ActualSurname holds raw text for type 1 but lookup text otherwise.
            // SortDate keeps the first eight characters of SORTDATE, or '00000000' when it is
            // null. PName0 falls back to 'Unspecified', while the other place names fall back to
            // empty strings.
            string strSelect = "SELECT sdl.DOCUMENTID as InfoRecID, "
                + "sdl.SUBJECTID as SubjectID, "
                + "sdl.SUBJECTDOCUMENTID as SubjInfoRecID, "
                + "ISPRINCIPALSUBJECT as IsPrincipal, "
                + "d.SUBJECT as IRSubject, "
                + "d.TEMPLATECODE as TemplateCode, "
                + "IFNULL(r.ROLEDESCRIPTOR, '') as RoleDesc, "
                + "(CASE s.SUBJECTTYPE WHEN 1 THEN RTRIM((IFNULL(sdl.ACTUALNAME1, '') || ', ' || IFNULL(sdl.ACTUALNAME2,'') || ' ' || IFNULL(sdl.ACTUALNAME4,'') || ', ' || IFNULL(sdl.ACTUALNAME3,'')), ', ') ELSE IFNULL(NP1.NAMETEXT,'') END) AS FullActualName, "
                + "(CASE s.SUBJECTTYPE WHEN 1 THEN sdl.ACTUALNAME1 ELSE IFNULL(NP1.NAMETEXT,'') END) as ActualSurname, "
                + "(CASE s.SUBJECTTYPE WHEN 1 THEN sdl.ACTUALNAME2 ELSE IFNULL(NP2.NAMETEXT,'') END) as ActualGivenName, "
                + "sdl.ACTUALNAME3 as ActualPrefix, "
                + "sdl.ACTUALNAME4 as ActualSuffix, "
                + "sdl.PAGE, "
                + "sdl.LINE, "
                + "d.PLACESUMMARY, "
                + " d.SOURCEID, "
                + "d.REPOSITORYID, "
                + "IFNULL(lvlu.VALUE, '') as SUBEVENTTYPE, "
                + "IFNULL(pp0.PLACENAME, 'Unspecified') as PName0, "
                + "IFNULL(pp1.PLACENAME, '') as PName1, "
                + "IFNULL(pp2.PLACENAME, '') as PName2, "
                + "IFNULL(pp3.PLACENAME, '') as PName3, "
                + "IFNULL(pp4.PLACENAME, '') as PName4, "
                + "IFNULL(pp5.PLACENAME, '') as PName5, "
                + "IFNULL(et.EVENTTYPENAME, '') as MainEventType, "
                + "et.NUMPRINCIPALS, "
                + "t.TITLE as TemplateTitle, "
                + "t.SHORTLABEL as ShortLabel, "
                + "d.YEAR, "
                + "d.MONTH, "
                + "d.DAY, "
                + "IFNULL(SUBSTR(d.SORTDATE,1,8), '00000000') as SortDate, "
                + "d.USERRATING as IRUserRating, "
                + "d.USERFIELD1, "
                + "d.USERFIELD2, "
                + "s.ALTFIELD1, "
                + "s.ALTFIELD2, "
                + "s.SUBJECTTYPE, "
                + "S.OTHERSURNAMES, "
                + "s.EVENT1DATE, "
                + "s.EVENT1LOCATION, "
                + "s.EVENT1SORTDATE, "
                + "d.USERFILEID as UserFileID, "
                + "s.EVENT3DATE, "
                + "s.EVENT3LOCATION, "
                + "s.EVENT3SORTDATE, "
                + "s.EVENT2DATE, "
                + "s.EVENT2LOCATION, "
                + "s.EVENT2SORTDATE, "
                + "s.ALTERNATEID as ALTERNATEID, "
                + "N1.NAMETEXT AS SubjectSurname, "
                + "N2.NAMETEXT as SubjectGivenName, "
                + "N3.NAMETEXT as SubjectPrefix, "
                + "N4.NAMETEXT as SubjectSuffix, "
                + "(CASE s.SUBJECTTYPE WHEN 1 THEN RTRIM((IFNULL(N1.NAMETEXT, '') || ', ' || IFNULL(N2.NAMETEXT,'') || ' ' || IFNULL(N4.NAMETEXT,'') || ', ' || IFNULL(N3.NAMETEXT,'')), ', ') ELSE N1.NAMETEXT END) AS SubjectFullName "
                + "FROM SUBJECTDOCUMENTLINK sdl "
                + "LEFT JOIN SUBJECT s ON sdl.SUBJECTID = s.SUBJECTID "
                + "LEFT JOIN NAME1LOOKUP N1 ON s.NAMEID1 = N1.NAMEID "
                + "LEFT JOIN NAME2LOOKUP N2 ON s.NAMEID2 = N2.NAMEID "
                + "LEFT JOIN NAME3LOOKUP N3 ON s.NAMEID3 = N3.NAMEID "
                + "LEFT JOIN NAME4LOOKUP N4 ON s.NAMEID4 = N4.NAMEID "
                + "LEFT JOIN NAME1LOOKUP NP1 ON sdl.ACTUALNAME1 = NP1.NAMEID "
                + "LEFT JOIN NAME2LOOKUP NP2 ON sdl.ACTUALNAME2 = NP2.NAMEID "
                + "LEFT JOIN [ROLELOOKUP] r ON sdl.ROLECODE = r.ROLECODE "
                + "LEFT JOIN DOCUMENT d ON sdl.DOCUMENTID = d.DOCUMENTID "
                + "LEFT JOIN PLACEPART pp0 ON d.ADM0PLACEPARTID = pp0.PLACEPARTID "
                + "LEFT JOIN PLACEPART pp1 ON d.ADM1PLACEPARTID = pp1.PLACEPARTID "
                + "LEFT JOIN PLACEPART pp2 ON d.ADM2PLACEPARTID = pp2.PLACEPARTID "
                + "LEFT JOIN PLACEPART pp3 ON d.ADM3PLACEPARTID = pp3.PLACEPARTID "
                + "LEFT JOIN PLACEPART pp4 ON d.ADM4PLACEPARTID = pp4.PLACEPARTID "
                + "LEFT JOIN PLACEPART pp5 ON d.ADM5PLACEPARTID = pp5.PLACEPARTID "
                + "LEFT JOIN TEMPLATE t ON d.TEMPLATECODE = t.TEMPLATECODE "
                + "LEFT JOIN EVENTTYPELOOKUP et ON d.EVENTTYPECODE = et.EVENTTYPECODE "
                + "LEFT JOIN LISTVALUELOOKUP lvlu ON d.SUBEVENTID = lvlu.LISTVALUEID";

            // Dapper's non-generic Query buffers all rows by default, so the SQL runs during this
            // call. The Select, however, is deferred and builds new model objects on each
            // enumeration. The ?? fallbacks repeat the SQL defaults for columns that can still be
            // null, such as those from a missing subject or document. Numeric fields default to 0,
            // while SOURCEID and REPOSITORYID default to -1. IsPrincipal is true for any nonzero
            // flag. IRUserRating is cast to int because SQLite integers arrive as wider values.
            // SubjectType is the label of the ESubjectType cast from SUBJECTTYPE, and InfoRating
            // is always 0.
            IEnumerable<SubjectAnalysisDataModel>  aList = _ClzConnection.Query(strSelect).Select(t => new SubjectAnalysisDataModel
            {
                InfoRecID = t.InfoRecID,
                PName0 = t.PName0 ?? String.Empty,
                PName1 = t.PName1 ?? String.Empty,
                PName2 = t.PName2 ?? String.Empty,
                PName3 = t.PName3 ?? String.Empty,
                PName4 = t.PName4 ?? String.Empty,
                PName5 = t.PName5 ?? String.Empty,
                PlaceSummary = t.PLACESUMMARY ?? String.Empty,
                IRSubject = t.IRSubject ?? String.Empty,
                TemplateCode = t.TemplateCode ?? 0,
                Year = t.YEAR ?? String.Empty,
                Month = t.MONTH ?? 0,
                Day = t.DAY ?? String.Empty,
                SortDate = t.SortDate,
                InfoRecTitle = t.TemplateTitle ?? String.Empty,
                ShortLabel = t.ShortLabel ?? String.Empty,
                MainEventType = t.MainEventType ?? String.Empty,
                SubEventType = t.SUBEVENTTYPE ?? String.Empty,
                NUMPRINCIPALS = t.NUMPRINCIPALS ?? 0,
                SOURCEID = t.SOURCEID ?? -1,
                REPOSITORYID = t.REPOSITORYID ?? -1,
                SubjectID = t.SubjectID,
                SubjInfoRecID = t.SubjInfoRecID,
                SubjectFullName = t.SubjectFullName ?? string.Empty,
                Name1 = t.SubjectSurname ??  string.Empty,
                Name2 = t.SubjectGivenName ?? string.Empty,
                Name3 = t.SubjectPrefix ?? string.Empty,
                Name4 = t.SubjectSuffix ?? string.Empty,
                OTHERSURNAMES = t.OTHERSURNAMES ?? String.Empty,
                SUBJECTTYPE = t.SUBJECTTYPE ?? 0,
                SubjectType = ((ESubjectType)(t.SUBJECTTYPE ?? 0)).GetLabel(),
                EVENT1DATE = t.EVENT1DATE ?? string.Empty,
                EVENT2DATE = t.EVENT2DATE ?? string.Empty,
                EVENT3DATE = t.EVENT3DATE ?? string.Empty,
                EVENT1LOCATION = t.EVENT1LOCATION ?? string.Empty,
                EVENT2LOCATION = t.EVENT2LOCATION ?? string.Empty,
                EVENT3LOCATION = t.EVENT3LOCATION ?? string.Empty,
                EVENT1SORTDATE = t.EVENT1SORTDATE ?? string.Empty,
                EVENT2SORTDATE = t.EVENT2SORTDATE ?? string.Empty,
                EVENT3SORTDATE = t.EVENT3SORTDATE ?? string.Empty,
                IsPrincipal = t.IsPrincipal != 0,
                RoleDesc = t.RoleDesc ?? String.Empty,
                ActualGivenName = t.ActualGivenName ?? string.Empty,
                ActualSurname = t.ActualSurname ?? string.Empty,
                ActualPrefix = t.ActualPrefix ?? string.Empty,
                ActualSuffix = t.ActualSuffix ?? string.Empty,
                PAGE = t.PAGE ?? string.Empty,
                LINE = t.LINE ?? string.Empty,
                IRUserRating = (int)(t.IRUserRating ?? 0),
                UserFileID = t.UserFileID ?? string.Empty,
                USERFIELD1 = t.USERFIELD1 ?? string.Empty,
                USERFIELD2 = t.USERFIELD2 ?? string.Empty,
                ALTFIELD1 = t.ALTFIELD1 ?? string.Empty,
                ALTFIELD2 = t.ALTFIELD2 ?? string.Empty,
                ALTERNATEID = t.ALTERNATEID ?? string.Empty,
                InfoRating = 0
            });
            // The caller receives a lazy sequence over the buffered rows. Materialise it, for
            // example with ToList, if it is enumerated more than once and the same model instances
            // are needed.
            return aList;
        }

        #endregion //GetData
    }
}
