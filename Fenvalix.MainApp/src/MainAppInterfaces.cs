/*
 * Declares the interfaces that the main app's views and view models are typed against: tree data
 * lookup, detail-panel cleanup, grid column and filter commands, context menus, and the options
 * and state of the navigated main grid.
 */
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Fenvalix.Common;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;

namespace Fenvalix.MainApp
{
    public interface IDataProvider
    {
        bool HasChildren(object item);
        IEnumerable GetChildren(object item);
    }

    public interface IDetailsPanel
    {
        void Cleanup();
        void ReleaseSelections();
    }

    internal interface IDockLayoutManagerEventsService
    {
        void ClearEventsLog();
    }

    public interface IInfoGridViewModel
    {
        DelegateCommand ChooseColumnsCommand { get; set; }
        DelegateCommand BestFitColumnsCommand { get; set; }
        ICommand<RowFilterArgs> CustomRowFilterCommand { get; set; }
        List<ContextMenuItem> CtrlContextMenuItems { get; set; }
        List<ContextMenuItem> RowContextMenuItems { get; set; }
    }

    public interface INavigatedViewModel
    {
        List<ContextMenuItem> ContextMenuItems { get; set; }
        DelegateCommand MediaUseViewerCommand { get; set; }
        DelegateCommand ChooseColumnsCommand { get; set; }
        DelegateCommand<object> TreeGridLoadCommand { get; set; }
        DelegateCommand BestFitColumnsCommand { get; set; }
        /// <summary>
        /// A SortedDictionary keeps its keys in ascending order, so enumerating MatchedRows visits
        /// keys from lowest to highest.
        /// </summary>
        SortedDictionary<int, int> MatchedRows { get; set; }
        ObservableCollection<MainGridColumnSettings> ColumnSettings { get; set; }
        FenvalixOptions GetFenvalixOptions();
        string GetUserFieldText(int fieldNo);
        bool DefaultOnEnter { get; set; }
        bool ShowCustomToolTip { get; set; }
        int GetListIndex(object content);
        object GetContentByIndex(int index);
        string GetExcelExportPath();
        void SetExcelExportPath(string excelPath);
    }

    public interface ISortDirection
    {
        ListSortDirection SortDirection { get; set; }
    }

    internal interface IURLLaunching
    {
        void UpdateCommands();
    }
}
