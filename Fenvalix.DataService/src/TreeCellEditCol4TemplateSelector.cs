/*
 * Supplies the edit template for the fourth column of a DevExpress tree grid: each
 * TreeGridRecordVM row gets Edit4Template, and a null item or a row of any other type gets null.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Grid;

using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;

namespace Fenvalix.DataService;

public class TreeCellEditCol4TemplateSelector : DataTemplateSelector
{
    public DataTemplate Edit4Template { get; set; }

    public override DataTemplate SelectTemplate(object item, DependencyObject container)
    {
        if (item == null)
            return null;
        // Unlike the control-column selectors, rows that are not tree records return null here
        // rather than the column's template.
        if (((GridCellData)item).Row is not TreeGridRecordVM grec)
            return null;
        // Every control type, including MemoO, gets the same editor in this column.
        switch (grec.ControlType)
        {
            case EInfoControlType.String:
            case EInfoControlType.COMBO:
            case EInfoControlType.Checkbox:
            case EInfoControlType.MemoO:
            case EInfoControlType.Button:
            case EInfoControlType.PCRCombobox:
                return Edit4Template;
            default:
                return Edit4Template;
        }
    }
}
