/*
 * Tears down the grid page when it is discarded: it detaches every column's Source in each banded
 * page of the current template, unregisters the four messenger handlers, then empties and drops
 * the column and content collections and the selection. _cleanupInProgress is true only while this
 * runs.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.Mvvm;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Microsoft.CSharp.RuntimeBinder;
using Fenvalix.Common;
using System.Linq.Expressions;
using System.Windows.Controls.Primitives;
using DevExpress.Xpf.Grid;

namespace Fenvalix.MainApp
{
    public partial class GridStylePageViewModel : FenvalixPanelViewModel
    {
        public void Cleanup()
        {
            _cleanupInProgress = true;
            // With no band headers on the current template, the detachment loop is skipped and the
            // teardown continues.
            if (_DataService.GetCurrentTemplate().BANDHEADERS != null)
            {
                foreach (GridBandedPageVM bandedPage in _DataService.GetCurrentTemplate().BANDHEADERS.BandedPages)
                {
                    // Null entries in BandedPages are skipped.
                    if (bandedPage != null)
                    {
                        foreach (FenvalixTemplateHeaderBandVM band in bandedPage.PageBands)
                        {
                            foreach (FenvalixTemplateColumnVM column in band.ChildColumns)
                            {
                                column.Source = null;
                            }
                        }
                    }
                }
            }
            // Each Unregister pairs a message type with its handler, so later messages of these
            // types no longer reach this instance.
            Messenger.Default.Unregister<Fenvalix.MainApp.NewSubjDocLinkMessage>(this, NewSubjDocLink);
            Messenger.Default.Unregister<Fenvalix.MainApp.UpdateSubjectNameMessage>(this, UpdateRowHeader);
            Messenger.Default.Unregister<Fenvalix.MainApp.CopyModeChangeMessage>(this, CopyModeChange);
            Messenger.Default.Unregister<Fenvalix.MainApp.ChangeSubjDocMessage>(this, SyncSubjDocSelection);
            _prevSelectedItem = null;
            if (ColumnsCollection != null)
            {
                // Clear empties the collection itself, which any other holder of the same
                // reference also sees, before the property drops it.
                ColumnsCollection.Clear();
            }
            ColumnsCollection = null;
            if (ContentDataSet != null)
            {
                ContentDataSet.Clear();
            }
            ContentDataSet = null;
            // The setter is called only when a subject is selected.
            if (SelectedSubject != null)
            {
                SelectedSubject = null;
            }
            _cleanupInProgress = false;
        }
    }
}
