/*
 * Picks the second-column display template for a grid cell from the row's ControlType. A null item
 * gets no template, and a row that is not TreeGridRecordVM gets CellCtrl2Template.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Grid;

using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;

namespace Fenvalix.DataService;

public class TreeCellCtrlCol2TemplateSelector : DataTemplateSelector
{
    public DataTemplate CellCtrl2Template { get; set; }
    public DataTemplate CellCtrl2CboTemplate { get; set; }
    public DataTemplate Combo2Template { get; set; }
    public DataTemplate Combo2PCTemplate { get; set; }
    public DataTemplate CellCtrl2PcrCboTemplate { get; set; }
    public DataTemplate ROEdit2Template { get; set; }
    public DataTemplate Checkbox2Template { get; set; }
    public DataTemplate Button2Template { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            if (item == null)
                return null;
            // An item that is not GridCellData throws on this cast.
            if (((GridCellData)item).Row is not TreeGridRecordVM grec)
                return CellCtrl2Template;
            // COMBO maps to CellCtrl2CboTemplate, PCRCombobox to Combo2PCTemplate, and Checkbox
            // and Button to their own templates; String and any other type fall through to
            // CellCtrl2Template.
            switch (grec.ControlType)
            {
                case EInfoControlType.COMBO:
                    return CellCtrl2CboTemplate;
                case EInfoControlType.PCRCombobox:
                    return Combo2PCTemplate;
                case EInfoControlType.Checkbox:
                    return Checkbox2Template;
                case EInfoControlType.Button:
                    return Button2Template;
                case EInfoControlType.String:
                    return CellCtrl2Template;
                default:
                    return CellCtrl2Template;
            }
        }
}
