/*
 * Runs the checks that follow when the user leaves a grid column on the selected subject row, and
 * only when both a subject is selected and the content set is loaded. Columns with a validation
 * string trigger validation of that row. Month columns are rewritten to English abbreviations or
 * cleared. Name-part columns rebuild the name items. The subject's sex is updated only when the
 * row has no errors.
 */
#region Using Directives

using System;
using System.Windows;
using DXGRID = DevExpress.Xpf.Grid;
using DevExpress.Xpf.Grid;
using System.Windows.Forms;

using DevExpress.Xpf.Dialogs;

using System.Windows.Controls;
using DevExpress.Data;
using DevExpress.Data.Filtering;


using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.Common;
using DevExpress.Spreadsheet;
using DevExpress.Xpf.Spreadsheet;

using DevExpress.XtraReports.UI;
using DevExpress.XtraPrinting;
using DevExpress.Xpf.Printing;
using DevExpress.Xpf.Core;
using Fenvalix.DataService.Wrappers;
using System.Dynamic;
#endregion

namespace Fenvalix.MainApp
{
    public partial class GridStylePageViewModel : FenvalixPanelViewModel
    {
        public void PerformChecksAndValidation(ClzDXColumn colLeaving)
        {
            if (SelectedSubject != null)
            {
                if (ContentDataSet != null)
                {
                    if (!string.IsNullOrEmpty(colLeaving.ValidationStr))
                    {
                        // validate the fetched subject row
                        foreach (var it in ContentDataSet)
                        {
                            // Reference comparison, so only the exact selected object is
                            // validated, once per matching entry.
                            if (it == SelectedSubject)
                            {
                                ((ValidatingExpandoVM)it).Validate();
                            }
                        }
                    }
                    if (colLeaving.LookupTableType == EValueLookupTable.Dates)
                    {
                        // Both ref arguments need initial values; IsMonth may overwrite them with
                        // the recognised month index and language.
                        int monthIx = 0;
                        EDateLanguage lang = EDateLanguage.dlEnglish;
                        // Grid field names carry a binding prefix; stripping it gives the key the
                        // subject row is indexed by.
                        var keyStr = colLeaving.FieldName.Replace("RowData.Row.", "");
                        if (ClzDateResources.IsMonth(SelectedSubject[keyStr], ref monthIx, ref lang))
                        {
                            // For example, a full English month name (length over 3), or any
                            // non-English month, is replaced by the English abbreviation for the
                            // same month index.
                            if ((lang != EDateLanguage.dlEnglish) || (SelectedSubject[keyStr].Length > 3))
                            {
                                lang = EDateLanguage.dlEnglish;
                                SelectedSubject[keyStr] = ClzDateResources.GetMonthAbbr(monthIx, lang);
                            }
                        }
                        else
                        {
                            // A value not recognised as a month is cleared rather than kept.
                            SelectedSubject[keyStr] = string.Empty;
                        }
                    }

                    // check to see if building a name
                    if (colLeaving.FieldName == _surnameInfoDesc ||
                        colLeaving.FieldName == _givennameInfoDesc ||
                        colLeaving.FieldName == _prefixInfoDesc ||
                        colLeaving.FieldName == _suffixInfoDesc)
                    {
                        UpdateNameItems();
                    }

                    // HasErrors reflects the Validate call above, which ran before the month
                    // rewrite.
                    if (!((ValidatingExpandoVM)SelectedSubject).HasErrors)
                    {
                        _DataService.UpdateSubjectSex(SelectedSubject);
                    }
                }
            }
        }
    }
}
