/*
 * Builds a document's detail summary from the first row of its stored info: the template title
 * goes out through headerText, and the date parts, event type, place, description, user ID, source
 * and last-updated time become an ordered list of labelled rows.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using Dapper;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        public ObservableCollection<DetailSummaryModel> GetDocumentDetails(long documentID, out string headerText)
        {
            // The row is dynamic, so the column names used below are checked only at runtime and
            // must match the query's columns exactly.
            dynamic dd = GetDataAccess().GetDocumentInfo(documentID).FirstOrDefault();
            var model = new ObservableCollection<DetailSummaryModel>();
            headerText = (string)dd.TEMPLATETITLE;
            var sb = new StringBuilder();
            if (!string.IsNullOrEmpty((string)dd.DAY)) sb.Append((string)dd.DAY);

            // A null month becomes -1 and is skipped. Values 0 through 12 get a name, abbreviated
            // or full as the options choose.
            short month = ((short?)dd.MONTH).GetValueOrDefault(-1);
            string monthName;
            if (month >= 0 && month < 13)
            {
                if(_configService.GetOptions().MonthNameFormat == EDateNameFormat.Abbreviated)
                {
                    monthName = ClzDateResources.GetMonthAbbr(month, EDateLanguage.dlEnglish);
                }
                else
                {
                    monthName = ClzDateResources.GetMonthName(month, EDateLanguage.dlEnglish);
                }
                // Day "5", month name M and year "1850" give "5 M 1850". With no day the result is
                // "M 1850".
                if (sb.Length > 0)
                {
                    sb.Append(" " + monthName + " ");
                }
                else
                {
                    sb.Append(monthName + " ");
                }
            }
            sb.Append((string)dd.YEAR);

            model.Add(new DetailSummaryModel() { FieldName = "Event Type", Content = (string)dd.EVENTTYPENAME ?? "", Children = null });
            model.Add(new DetailSummaryModel() { FieldName = "Document Date", Content = sb.ToString(), Children = null });
            model.Add(new DetailSummaryModel() { FieldName = "Place", Content = (string)dd.PLACESUMMARY ?? "", Children = null });
            model.Add(new DetailSummaryModel() { FieldName = "Description", Content = (string)dd.DESCRIPTION ?? "", Children = null });
            model.Add(new DetailSummaryModel() { FieldName = "User ID", Content = (string)dd.USERFILEID ?? "", Children = null });
            // The label is preferred, and the title is used only when the label is null or empty.
            string source = (string)dd.SLabel ?? "";
            if (string.IsNullOrEmpty(source))
            {
                source = (string)dd.STitle ?? "";
            }
            model.Add(new DetailSummaryModel() { FieldName = "Source", Content = source, Children = null });
            // The explicit cast needs UPDATEDDATE to hold a DateTime value.
            model.Add(new DetailSummaryModel() { FieldName = "Last Updated", Content = DateTimeUtils.DateTimeString((DateTime)dd.UPDATEDDATE), Children = null });
            return model;
        }
    }
}
