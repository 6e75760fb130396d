/*
 * Holds six settable templates for second-column editing; it declares no SelectTemplate override,
 * so selection falls to the base DataTemplateSelector behaviour.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Grid;

using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;

namespace Fenvalix.DataService;
public class TreeCellEditCol2TemplateSelector : DataTemplateSelector
{
    public DataTemplate EditMemo2Template { get; set; }
    public DataTemplate Edit2Template { get; set; }
    public DataTemplate Combo2Template { get; set; }
    public DataTemplate Combo2PCTemplate { get; set; }
    public DataTemplate Checkbox2Template { get; set; }
    public DataTemplate Button2Template { get; set; }
}
