/*
 * Loads the events linked to one document and turns each into a child list item one level below
 * that document in a drill-down tree. The document id is bound as the query parameter, and each
 * returned row is mapped to a leaf node with no children.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Dynamic;
using System.Linq;
using System.Collections.ObjectModel;
using Fenvalix.Models;
using Fenvalix.Common;
using Dapper;
using System.Collections;
using System.Windows;
using System.Windows.Controls;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public IEnumerable<BaseListItemModel> GetDrillDownEventsByDocument(BaseListItemModel document)
        {
            long id;

            // An exact type test, so a subclass of AnalysisPivotItemModel falls through to
            // document.ID instead of InfoRecID.
            if (document.GetType() == typeof(AnalysisPivotItemModel))
            {
                id = ((AnalysisPivotItemModel)document).InfoRecID;
            }
            else
            {
                id = document.ID;
            }

            String queryText = "SELECT evt.*, el.EVENTTYPENAME as EventType, doc.USERRATING, doc.TEMPLATECODE, doc.USERFILEID, doc.USERFIELD1, doc.USERFIELD2 " +
                "FROM EVENT evt " +
                "INNER JOIN DOCUMENT doc ON doc.DOCUMENTID = evt.DOCUMENTID " +
                "LEFT JOIN EVENTTYPELOOKUP el ON evt.EVENTTYPECODE = el.EVENTTYPECODE " +
                "WHERE doc.DOCUMENTID = @DocId; ";

            // The inner join drops events without a matching document; the left join keeps events
            // whose type code has no lookup entry, leaving EventType null.
            var queryWithType = _ClzConnection.Query(queryText, new { DocId = id }).Select(e =>
            {
                BaseListItemModel obj = new BaseListItemModel();
                obj.ID = e.EVENTID ?? 0;
                obj.DocID = id;
                obj.Parent = document;
                obj.Level = document.Level + 1;
                obj.ModelType = (long)EListModelType.analysisEvent;
                obj.SUBJECTID = -1;
                obj.SOURCEID = -1;
                // Null columns become 0 or empty strings, while RATIONALE, INFORMANT and
                // EVIDENCEASSESSMENT are copied unchanged and may be null.
                obj.USERRATING = e.USERRATING ?? 0;
                obj.ItemInfoRating = e.INFORATING ?? 0;
                obj.RATIONALE = e.RATIONALE;
                obj.INFORMANT = e.INFORMANT;
                obj.EVIDENCEASSESSMENT = e.EVIDENCEASSESSMENT;
                obj.TEMPLATECODE = e.TEMPLATECODE ?? 0;
                obj.USERFIELD1 = e.USERFIELD1 ?? "";
                obj.USERFIELD2 = e.USERFIELD2 ?? "";
                obj.USERFILEID = e.USERFILEID ?? "";
                obj.CHILDCOUNT = 0;
                obj.CHILDNODES = new ObservableCollection<BaseListItemModel>();
                obj.COLUMN0 = e.TITLE;//this is important to show the first column
                obj.COLUMN1 = e.DATE;
                // For example, PLACEDETAIL "Dock 4" and DESCRIPTION "Meeting" give "Dock 4,
                // Meeting"; with no place detail, " Meeting" trims to "Meeting".
                obj.COLUMN2 = String.IsNullOrEmpty(e.DESCRIPTION) ? (e.PLACEDETAIL ?? string.Empty) : ((string)String.Format("{0} {1}", String.IsNullOrEmpty(e.PLACEDETAIL) ? string.Empty : e.PLACEDETAIL + ", ", e.DESCRIPTION)).Trim();
                obj.COLUMN3 = e.PLACESUMMARY;
                obj.VitalDatesSort = StringBuilderHelpers.BuildEventsSortDate(e.SORTDATE.ToString());
                return obj;
            });

            // ToList runs the query and mapping here rather than deferring them to the caller's
            // enumeration.
            return queryWithType.ToList();
        }
    }
}
