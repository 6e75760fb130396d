/*
 * Loads the family groups a subject appears in, for one level of a drill-down tree, and returns
 * them as child list items of that subject. One SQL query joins each family assertion to its
 * family group, document, template, subject and relationship lookups. Each row is then mapped to a
 * list model, with null columns replaced by defaults. The query runs on the shared _ClzConnection.
 */
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Data;
using Devart.Data.SQLite;
using System.Windows;
using System.Windows.Threading;
using System.Collections.ObjectModel;
using Dapper;
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public IEnumerable<BaseListItemModel> GetDrillDownFamiliesBySubject(BaseListItemModel subj, bool useAll)
        {

            string sql = "SELECT fam.TITLE, TEMPLATE.TITLE as DocTitle, fa.FAMILYGROUPID, fa.SUBJECTID, fam.RATIONALE, fam.INFORMANT, fam.INFORATING, fam.EVIDENCEASSESSMENT, doc.USERRATING, doc.USERFILEID, doc.USERFIELD1, doc.USERFIELD2, s.ALTERNATEID, s.ALTFIELD1, s.ALTFIELD2, fa.PARENTCHILD, frl1.DESCRIPTION as FatherRelationship, frl2.DESCRIPTION as MotherRelationship, doc.TEMPLATECODE, s.SUBJECTTYPE ";
            sql += " FROM FAMILYASSERTION fa INNER JOIN FAMILYGROUP fam ON fam.FAMILYGROUPID = fa.FAMILYGROUPID ";
            // Both conditions must hold, so an assertion is dropped when its family group belongs
            // to a different document than the assertion itself.
            sql += "INNER JOIN DOCUMENT doc ON doc.DOCUMENTID = fa.DOCUMENTID AND doc.DOCUMENTID = fam.DOCUMENTID ";
            sql += "INNER JOIN TEMPLATE ON TEMPLATE.TEMPLATECODE = doc.TEMPLATECODE ";
            // Left joins keep rows whose relation codes have no lookup entry; the relationship
            // descriptions then come back null.
            sql += "LEFT JOIN FAMILYRELATIONSHIPLOOKUP frl1 ON fa.RELATION1CODE = frl1.RELATIIONSHIPCODE ";
            sql += "LEFT JOIN FAMILYRELATIONSHIPLOOKUP frl2 ON fa.RELATION2CODE = frl2.RELATIIONSHIPCODE ";
            sql += "LEFT JOIN SUBJECT s on fa.SUBJECTID = s.SUBJECTID ";
            sql += "WHERE fa.SUBJECTID = @SubjId";
            // When useAll is false, only assertions from the subject item's own document
            // (subj.DocID) are returned; when true, assertions from every document are included.
            if (!useAll)
            {
                sql += " AND fa.DOCUMENTID = @DocId;";
            }
            else
            {
                sql += ";";
            }
            // Rows come back as dynamic objects, so nullable columns are defaulted with ?? in the
            // projection; for example a null FAMILYGROUPID gives ID 0. Each item sits one level
            // below subj and starts with no children.
            return _ClzConnection.Query(sql, new { SubjId = subj.ID, DocId = subj.DocID }).Select(f => new BaseListItemModel
            {
                ID = f.FAMILYGROUPID ?? 0,
                COLUMN0 = f.TITLE + " Family",
                COLUMN1 = "",
                COLUMN2 = f.DocTitle ?? string.Empty,
                COLUMN3 = "",
                Parent = subj,
                Level = subj.Level + 1,
                ModelType = (long)EListModelType.analysisFamily,
                SUBJECTID = subj.ID,
                DocID = subj.DocID,
                SOURCEID = -1,
                USERRATING = f.USERRATING ?? 0,
                VitalDatesSort = Fenvalix.Common.StringBuilderHelpers.BuildEventsSortDate("99999999"),
                ItemInfoRating = f.INFORATING ?? 0,
                RATIONALE = f.RATIONALE,
                INFORMANT = f.INFORMANT,
                EVIDENCEASSESSMENT = f.EVIDENCEASSESSMENT,
                SUBJECTTYPE = f.SUBJECTTYPE,
                TEMPLATECODE = f.TEMPLATECODE ?? 0,
                ALTERNATEID = f.ALTERNATEID ?? "",
                ALTFIELD1 = f.ALTFIELD1 ?? "",
                ALTFIELD2 = f.ALTFIELD2 ?? "",
                USERFIELD1 = f.USERFIELD1 ?? "",
                USERFIELD2 = f.USERFIELD2 ?? "",
                USERFILEID = f.USERFILEID ?? "",
                CHILDCOUNT = 0,
                CHILDNODES = new ObservableCollection<BaseListItemModel>(),
            }).ToList();
        }
    }
}
