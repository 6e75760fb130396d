/*
 * Picks the first-column editor template: none for a null item or for a row that is not
 * TreeGridRecordVM, Edit1Template when Editable1 is set, and CellCtrl1Template otherwise.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Grid;

using Fenvalix.DataService.Wrappers;

namespace Fenvalix.DataService;

public class TreeCellEditCol1TemplateSelector : DataTemplateSelector
{

    public DataTemplate CellCtrl1Template { get; set; }
    public DataTemplate Edit1Template { get; set; }

    public override DataTemplate SelectTemplate(object item, DependencyObject container)
    {
        if (item == null)
            return null;
        if (((GridCellData)item).Row is not TreeGridRecordVM grec)
            return null;
        if (grec.Editable1)
            return Edit1Template;
        return CellCtrl1Template;
    }
}
