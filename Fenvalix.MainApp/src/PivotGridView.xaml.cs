/*
 * Code-behind that links a pivot grid to the AnalysisViewModel in its DataContext and keeps the
 * view model's drill-down list in step with the focused cell. The focus, pivot and layout handlers
 * compare the grid's column count with _currentColumnCount to tell a user's cell move from a
 * re-layout. A re-layout clears the drill-down selection. A real move clears SourceCellList and
 * queues UpdateDrillDown on the dispatcher so it runs after the grid settles. Layouts are saved
 * and restored as UTF-8 strings, and a double-click opens the drill-down through the view model's
 * command.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Data.Filtering;
using DevExpress.Mvvm;
using DevExpress.Xpf.PivotGrid;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using Point = System.Drawing.Point;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for PivotGridView.xaml
    /// </summary>
    public partial class PivotGridView : UserControl
    {
        public event EventHandler<EventParamArgs> GridActionRequested;
        Guid MainGridViewGuid;
        private bool disposedValue;
        bool bGesturesLoaded = false;
        public EClzScreenTypes MyScreenType { get; set; }

        public PivotGridView()
        {
            // Registered before InitializeComponent, so the function is already known when the
            // XAML builds the pivot grid.
            CriteriaOperator.RegisterCustomFunction(new DistinctItemCountFunction());
            InitializeComponent();
            // Both subscriptions are removed again in Dispose(bool).
            Messenger.Default.Register<RefreshMainDisplayMessage>(this, RefreshMainView);
            Messenger.Default.Register<BestFitColumnsMessage>(this, ApplyBestFitColumns);
        }

        private void DrillDownSource_Changed(object sender, System.ComponentModel.ListChangedEventArgs e)
        {
            // Only writes the change type to the console.
            Console.WriteLine(e.ListChangedType.ToString());
        }

        private void ApplyBestFitColumns(BestFitColumnsMessage obj)
        {
        }

        private void RefreshMainView(RefreshMainDisplayMessage msg)
        {
        }

        /// <summary>
        /// Returns the grid layout as a UTF-8 string, or an empty string when the grid writes
        /// nothing to the stream.
        /// </summary>
        public string SavePivotLayout()
        {
            MemoryStream layoutStream = new MemoryStream();
            this.PivotControl.SaveLayoutToStream(layoutStream);
            string layoutString;
            if (layoutStream.Length > 0)
            {
                // Saving leaves the position at the end, so the stream is rewound before reading.
                layoutStream.Seek(0, System.IO.SeekOrigin.Begin);

                using (StreamReader reader = new StreamReader(layoutStream, Encoding.UTF8))
                {
                    layoutString = reader.ReadToEnd();
                }

            }
            else
            {
                return string.Empty;
            }
            return layoutString;

        }

        /// <summary>
        /// All fields are cleared before restoring, so a null or empty string leaves the grid with
        /// no fields. The view model data is refreshed inside the BeginUpdate/EndUpdate block, and
        /// BestFit runs afterwards on the final layout.
        /// </summary>
        public void RestorePivotLayout(string layoutString)
        {
            this.PivotControl.BeginUpdate();
            PivotControl.Fields.Clear();
            if (!string.IsNullOrEmpty(layoutString))
            {
                MemoryStream streamWriter = new MemoryStream();
                StreamWriter writer = new StreamWriter(streamWriter, Encoding.UTF8);
                writer.Write(layoutString);
                writer.Flush();

                // Rewound so RestoreLayoutFromStream reads from the start of the written text.
                streamWriter?.Seek(0, System.IO.SeekOrigin.Begin);
                this.PivotControl.RestoreLayoutFromStream(streamWriter);
            }
            ((AnalysisViewModel)this.DataContext).RefreshPivotData();
            this.PivotControl.EndUpdate();
            this.PivotControl.BestFit();
        }


        /// <summary>
        /// Column count seen at the last focus, pivot or layout event. It stays zero until the
        /// first one, which GridLayout treats as having no earlier layout.
        /// </summary>
        private int _currentColumnCount = 0;

        /// <summary>
        /// An unchanged column count means the user moved the focus, so the drill-down list is
        /// cleared and rebuilt later. A changed count means the grid re-laid itself out, so only
        /// the drill-down selection is cleared.
        /// </summary>
        private void PivotControl_FocusedCellChanged(object sender, RoutedEventArgs e)
        {
            if (e == null || PivotControl == null)
                return;

            // skip 1 tick to see if this is part of a pivot re-layout
            if (PivotControl.ColumnCount == _currentColumnCount)
            {
                // Captured now, since the focus may move again before the queued call runs.
                Point pt = new Point(PivotControl.FocusedCell.X, PivotControl.FocusedCell.Y);
                // wait for the UI to process the pivot layout.
                ((AnalysisViewModel)this.DataContext).SourceCellList = null;
                // Input priority is below Render and Loaded, so pending layout work runs before
                // UpdateDrillDown reads the selected cell.
                this.Dispatcher.InvokeAsync(() => UpdateDrillDown(pt), System.Windows.Threading.DispatcherPriority.Input);
            }
            else
            {
                ((AnalysisViewModel)this.DataContext).ClearDrillDownSelection();
            }

            // Recorded after the comparison so the next event compares against this layout.
            _currentColumnCount = PivotControl.ColumnCount;
        }
        /// <summary>
        /// Fills the view model from the selected cell's drill-down source, or falls back to Qty
        /// and an empty list when there is none. It then resets the drill-down selection at
        /// focusedCell and gives focus back to the grid.
        /// </summary>
        public void UpdateDrillDown(Point focusedCell)
        {
            DevExpress.Xpf.PivotGrid.CellInfo linkedCellInfo = PivotControl.SelectedCellInfo;
            if (linkedCellInfo != null && linkedCellInfo.DrillDownDataSource != null)
            {
                ((AnalysisViewModel)this.DataContext).CurrentDrillDownFieldType = GetPivotFieldType(linkedCellInfo);
                ((AnalysisViewModel)this.DataContext).SourceCellList = linkedCellInfo.DrillDownDataSource.Cast<AnalysisPivotItemModel>().ToList();
            }
            else
            {
                ((AnalysisViewModel)this.DataContext).CurrentDrillDownFieldType = EAnalysisFieldType.Qty;
                ((AnalysisViewModel)this.DataContext).SourceCellList = new List<AnalysisPivotItemModel>();
            }
            ((AnalysisViewModel)this.DataContext).ResetDrillDownSelection(focusedCell);
            this.PivotControl.Focus();

        }

        /// <summary>
        /// Derives the type from the data field name's suffix, or from the column field when there
        /// is no data field. Events replaces Qty, while Families and Subjects are ORed into it: a
        /// data field named TotalFamiliesCount gives Qty | Families, and a name with none of the
        /// suffixes stays Qty.
        /// </summary>
        public EAnalysisFieldType GetPivotFieldType(CellInfo cellInfo)
        {
            if (cellInfo == null)
                return EAnalysisFieldType.Qty;
                        EAnalysisFieldType retType = EAnalysisFieldType.Qty;
            if (cellInfo.DataField != null)
            {
                if (cellInfo.DataField.Name.EndsWith("EventsCount"))
                    retType = EAnalysisFieldType.Events;
                else if (cellInfo.DataField.Name.EndsWith("FamiliesCount"))
                    retType |= EAnalysisFieldType.Families;
                else if (cellInfo.DataField.Name.EndsWith("SubjectsCount"))
                    retType |= EAnalysisFieldType.Subjects;
            }
            else if (cellInfo.ColumnValueInfo.Field != null)
            {
                if (cellInfo.ColumnValueInfo.Field.Name.EndsWith("EventsCount"))
                    retType = EAnalysisFieldType.Events;
                else if (cellInfo.ColumnValueInfo.Field.Name.EndsWith("FamiliesCount"))
                    retType |= EAnalysisFieldType.Families;
                else if (cellInfo.ColumnValueInfo.Field.Name.EndsWith("SubjectsCount"))
                    retType |= EAnalysisFieldType.Subjects;
            }

            return retType;
        }

        /// <summary>
        /// Clears any active drill-down selection, makes sure the grid has focus and stores the
        /// current column count, then queues UpdateDrillDown for the focused cell after pending
        /// layout work.
        /// </summary>
        private void PivotControl_PivotChanged(object sender, DevExpress.Xpf.PivotGrid.PivotFieldEventArgs e)
        {
            //clear selection to avoid weirdness during update.
            if (((AnalysisViewModel)this.DataContext).DrillDownActive)
            {
                ((AnalysisViewModel)this.DataContext).ClearDrillDownSelection();
            }
            if (PivotControl == null)
                return;
            if (!PivotControl.IsFocused)
            {
                PivotControl.Focus();
            }
            Point pt = new Point(PivotControl.FocusedCell.X, PivotControl.FocusedCell.Y);
            _currentColumnCount = PivotControl.ColumnCount;
            // wait for the UI to process the pivot layout.
            this.Dispatcher.InvokeAsync(() => UpdateDrillDown(pt), System.Windows.Threading.DispatcherPriority.Input);
        }

        /// <summary>
        /// A filter change only marks the drill-down inactive; the lists are left as they are.
        /// </summary>
        private void PivotControl_FilterChanged(object sender, PivotFieldEventArgs e)
        {
            ((AnalysisViewModel)this.DataContext).DrillDownActive = false;
        }

        private void PivotControl_Loaded(object sender, RoutedEventArgs e)
        {
            SetBestFit();
        }

        /// <summary>
        /// Fits headers, values and cells, but only for fields in the row area.
        /// </summary>
        public void SetBestFit()
        {
            if (PivotControl != null)
            {
                PivotControl.BestFitArea = FieldBestFitArea.FieldHeader | FieldBestFitArea.FieldValue | FieldBestFitArea.Cell;
                PivotControl.BestFit(FieldArea.RowArea);
            }
        }

        /// <summary>
        /// SourceCellList is null while an UpdateDrillDown queued by a focus change has not yet
        /// run, so the list is built here the same way before the command checks whether it can
        /// run.
        /// </summary>
        private void PivotControl_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            DevExpress.Xpf.PivotGrid.CellInfo linkedCellInfo = PivotControl.SelectedCellInfo;
            if (((AnalysisViewModel)this.DataContext).SourceCellList == null)
            {
                if (linkedCellInfo != null && linkedCellInfo.DrillDownDataSource != null)
                {
                    ((AnalysisViewModel)this.DataContext).CurrentDrillDownFieldType = GetPivotFieldType(linkedCellInfo);
                    ((AnalysisViewModel)this.DataContext).SourceCellList = linkedCellInfo.DrillDownDataSource.Cast<AnalysisPivotItemModel>().ToList();
                }
                else
                {
                    ((AnalysisViewModel)this.DataContext).CurrentDrillDownFieldType = EAnalysisFieldType.Qty;
                    ((AnalysisViewModel)this.DataContext).SourceCellList = new List<AnalysisPivotItemModel>();
                }
            }
            if (((AnalysisViewModel)this.DataContext).ShowDrillDownCommand.CanExecute(linkedCellInfo))
            {
                ((AnalysisViewModel)this.DataContext).ShowDrillDownCommand.Execute(linkedCellInfo);
            }
        }

        /// <summary>
        /// disposedValue makes repeat calls do nothing. Unregistering stops the messenger from
        /// calling into this view, and clearing PivotControl makes the handlers that check it
        /// return early.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    Messenger.Default.Unregister<RefreshMainDisplayMessage>(this, RefreshMainView);
                    Messenger.Default.Unregister<BestFitColumnsMessage>(this, ApplyBestFitColumns);

                    if (PivotControl != null)
                    {
                        PivotControl = null;
                    }
                }
                disposedValue = true;
            }

        }

        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// A change in column count after an earlier layout (count above zero) clears an active
        /// drill-down selection; the first layout only records the count.
        /// </summary>
        private void PivotControl_GridLayout(object sender, RoutedEventArgs e)
        {
            if (PivotControl != null)
            {
                if (PivotControl.ColumnCount != _currentColumnCount && _currentColumnCount > 0)
                {
                    if (((AnalysisViewModel)this.DataContext).DrillDownActive)
                    {
                        ((AnalysisViewModel)this.DataContext).ClearDrillDownSelection();
                    }
                }
                _currentColumnCount = PivotControl.ColumnCount;
            }

        }
    }
}
