/*
 * Keeps a grid column sized to a collapsed accordion control. OnAttached subscribes to changes of
 * the control's IsExpanded property, and OnDetaching removes the same handler. When the control
 * collapses, the enclosing grid column named accordionColumn is reset to Auto width.
 */
using System.Windows;
using DevExpress.Xpf.Accordion;
using DevExpress.Mvvm.UI.Interactivity;
using DevExpress.Mvvm.UI;
using System.Windows.Controls;
using System.ComponentModel;
using System;
using System.Linq;

namespace Fenvalix.MainApp
{
    public class AccordionControlWidthBehavior : Behavior<AccordionControl>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            DependencyPropertyDescriptor dependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(AccordionControl.IsExpandedProperty, typeof(AccordionControl));
            // The descriptor keeps a reference to this handler, so the matching RemoveValueChanged
            // in OnDetaching is what releases it.
            dependencyPropertyDescriptor.AddValueChanged(AssociatedObject, OnIsExpandedChanged);
        }
        protected override void OnDetaching()
        {
            DependencyPropertyDescriptor.FromProperty(AccordionControl.IsExpandedProperty, typeof(AccordionControl)).RemoveValueChanged(AssociatedObject, OnIsExpandedChanged);
            base.OnDetaching();
        }
        void OnIsExpandedChanged(object sender, EventArgs e)
        {            
            if (!AssociatedObject.IsExpanded)
            {
                // The nearest Grid among the visual ancestors is used; SingleOrDefault requires at
                // most one of its columns to be named accordionColumn.
                var parentGridColumn = LayoutTreeHelper.GetVisualParents(AssociatedObject).OfType<Grid>().FirstOrDefault().ColumnDefinitions.Where(c => c.Name == "accordionColumn").SingleOrDefault();
                
                //Set the single local column Width to Auto
                parentGridColumn.Width = new GridLength(0, GridUnitType.Auto);
            }
        }
    }
}
