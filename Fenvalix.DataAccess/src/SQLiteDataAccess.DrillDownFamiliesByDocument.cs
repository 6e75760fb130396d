/*
 * Loads the family groups that belong to one document and turns each row into a list item one
 * level below that document. The document id is picked first, then one parameterized query joins
 * FAMILYGROUP to DOCUMENT and each row is mapped into a new item.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System.Windows;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        public IEnumerable<BaseListItemModel> GetDrillDownFamiliesByDocument(BaseListItemModel document)
        {
            long lngDocId;
            // The check is on the exact type, so a subclass of AnalysisPivotItemModel falls
            // through to ID.
            if (document.GetType() == typeof(AnalysisPivotItemModel))
            {
                lngDocId = ((AnalysisPivotItemModel)document).InfoRecID;
            }
            else
            {
                lngDocId = document.ID;
            }

            string qryString = "SELECT fam.*, doc.USERRATING, doc.TEMPLATECODE, doc.USERFILEID, doc.USERFIELD1, doc.USERFIELD2 FROM FAMILYGROUP fam INNER JOIN DOCUMENT doc ON doc.DOCUMENTID = fam.DOCUMENTID WHERE doc.DOCUMENTID = @DocId; ";

            // Null columns become 0 or an empty string, the title gets a " Family" suffix, and
            // ToList runs the query at once.
            return _ClzConnection.Query(qryString, new { DocId = lngDocId }).Select(f => new BaseListItemModel { ID = f.FAMILYGROUPID ?? 0, Parent = document, Level = document.Level + 1, DocID = lngDocId, SOURCEID = -1, SUBJECTID = -1, ModelType = (long)EListModelType.analysisFamily, USERRATING = f.USERRATING ?? 0, ItemInfoRating = f.INFORATING ?? 0, RATIONALE = f.RATIONALE, INFORMANT = f.INFORMANT, EVIDENCEASSESSMENT = f.EVIDENCEASSESSMENT, TEMPLATECODE = f.TEMPLATECODE ?? 0, USERFIELD1 = f.USERFIELD1 ?? "", USERFIELD2 = f.USERFIELD2 ?? "", USERFILEID = f.USERFILEID ?? "", CHILDCOUNT = 0, CHILDNODES = new ObservableCollection<BaseListItemModel>(), COLUMN0 = string.Concat(f.TITLE, " Family"), COLUMN1 = "", COLUMN2 = "", COLUMN3 = "", VitalDatesSort = StringBuilderHelpers.BuildEventsSortDate("99999999")}).ToList();
        }
    }
}
