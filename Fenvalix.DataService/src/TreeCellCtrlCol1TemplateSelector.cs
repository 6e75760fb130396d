/*
 * Picks the first-column display template for a grid cell: none for a null item, CellCtrl1Template
 * for rows that are not TreeGridRecordVM, and ROEdit1Template when the row's Editable1 is set.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Grid;

using Fenvalix.DataService.Wrappers;

namespace Fenvalix.DataService;

public class TreeCellCtrlCol1TemplateSelector : DataTemplateSelector
{
    public DataTemplate CellCtrl1Template { get; set; }
    public DataTemplate ROEdit1Template { get; set; }

    public override DataTemplate SelectTemplate(object item, DependencyObject container)
    {
        if (item == null)
            return null;
        // An item that is not GridCellData throws on this cast.
        if (((GridCellData)item).Row is not TreeGridRecordVM grec)
            return CellCtrl1Template;
        if (grec.Editable1)
            return ROEdit1Template;
        return CellCtrl1Template;
    }
}
