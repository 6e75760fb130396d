/*
 * Chooses the display template for third-column control cells of a DevExpress grid: a null item
 * gets null, and every other path returns CellCtrl3Template, so that one property is the only one
 * that needs setting.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Grid;

using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;

namespace Fenvalix.DataService;

public class TreeCellCtrlCol3TemplateSelector : DataTemplateSelector
{
    public DataTemplate CellCtrl3Template { get; set; }

    public override DataTemplate SelectTemplate(object item, DependencyObject container)
    {
        if (item == null)
            return null;
        // The item must be a GridCellData; any other non-null type makes the cast throw
        // InvalidCastException instead of reaching this fallback.
        if (((GridCellData)item).Row is not TreeGridRecordVM grec)
            return CellCtrl3Template;
        // Every control type currently maps to the same template; the cases mark where a type
        // could get its own.
        switch (grec.ControlType)
        {
            case EInfoControlType.String:
            case EInfoControlType.COMBO:
            case EInfoControlType.Checkbox:
            case EInfoControlType.Button:
            case EInfoControlType.PCRCombobox:
                return CellCtrl3Template;
            default:
                return CellCtrl3Template;
        }
    }
}
