/*
 * Reacts to newly created subject-document links in spreadsheet templates and broadcasts the
 * page's current selection. For a new link it selects the last row, attaches each column's
 * validation rule to it, copies data from a flagged source row when a single link arrives, and
 * recalculates the row header width. The selection message goes out through the default messenger.
 */
using System;
using System.Dynamic;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Threading;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Data;
using DevExpress.Mvvm;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.PivotGrid;
using DevExpress.Xpf.Printing;



namespace Fenvalix.MainApp
{
    public partial class GridStylePageViewModel : FenvalixPanelViewModel
    {
        private void NewSubjDocLink(NewSubjDocLinkMessage msg)
        {
            if (ContentDataSet != null && _DataService.CurrentTemplateFormat() == ETemplateFormatType.Spreadsheet)
            {
                var lastModel = ((dynamic)ContentDataSet[ContentDataSet.Count - 1]).Model;
                // The new link is taken to be the last row of ContentDataSet.
                SelectedSubject = ContentDataSet[ContentDataSet.Count - 1];

                foreach (var col in ColumnsCollection)
                {
                    if (!String.IsNullOrEmpty(col.VALIDATION))
                    {
                        var _expObj = ((ValidatingExpandoVM)SelectedSubject);
                        // Rules are keyed by the column's INFODESCCODE text, and an existing key
                        // is kept, so a second message for the same row does not make Add throw on
                        // a duplicate key.
                        if (!_expObj.Validations.ContainsKey(col.INFODESCCODE.ToString()))
                        {
                            ((ValidatingExpandoVM)SelectedSubject).Validations.Add(col.INFODESCCODE.ToString(), col.VALIDATION);
                        }
                    }
                }

                if (msg.TotalCount == 1)
                {
                    // A remembered source row is reused; otherwise every row is scanned, and if
                    // several are flagged COPYSOURCE the last one wins.
                    if (_prevSelectedItem == null && ContentDataSet != null)
                        foreach (var item in ContentDataSet)
                        {
                            if (((dynamic)item)["COPYSOURCE"])
                                _prevSelectedItem = item;
                        }
                    if (_prevSelectedItem != null)
                    {
                        ApplyRowDataCopy();
                    }

                    RowHeaderWidth = CalculateRowHeaderWidth();
                }
                else if (msg.TotalCount > 1)
                {
                    // In a batch the header width is recalculated once, when ItemNumber reaches
                    // TotalCount, e.g. item 3 of 3.
                    if (msg.ItemNumber == msg.TotalCount)
                        RowHeaderWidth = CalculateRowHeaderWidth();
                }
            }
        }
        private void SendChangeSelectionMsg(bool isClosing = false)
        {
            // The message carries this page's guid along with the cleanup and closing flags.
            ChangeSubjDocMessage msg = new ChangeSubjDocMessage() { CurrentSubjDocLink = this.SelectedSubject, PageGuid = _GridStylePageVMGuid, CleanupInProgress = _cleanupInProgress, IsClosing = isClosing };
            Messenger.Default.Send<ChangeSubjDocMessage>(msg);
        }
    }
}
