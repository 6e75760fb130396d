/*
 * Picks the third-column editor template from the row's ControlType: MemoO gets EditMemo3Template
 * and every other value gets Edit3Template.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Grid;

using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;

namespace Fenvalix.DataService;

public class TreeCellEditCol3TemplateSelector : DataTemplateSelector
{
    public DataTemplate EditMemo3Template { get; set; }
    public DataTemplate Edit3Template { get; set; }

    public override DataTemplate SelectTemplate(object item, DependencyObject container)
    {
        if (item == null)
            return null;
        // Rows that are not TreeGridRecordVM get no template, as null items do; an item that is
        // not GridCellData throws on the cast.
        if (((GridCellData)item).Row is not TreeGridRecordVM grec)
            return null;
        switch (grec.ControlType)
        {
            case EInfoControlType.String:
            case EInfoControlType.COMBO:
            case EInfoControlType.Checkbox:
            case EInfoControlType.Button:
            case EInfoControlType.PCRCombobox:
                return Edit3Template;
            case EInfoControlType.MemoO:
                return EditMemo3Template;
            default:
                return Edit3Template;
        }
    }
}
