/*
 * Dialog that brings the fields of its pivot grid, PivotControl, into line with the list the
 * caller puts in FieldsSource. The update button matches fields by Name. A pivot field with a
 * match takes its caption, summary type and allowed areas from the source field. A pivot field
 * with no match is removed, and a source field missing from the pivot is added. FieldsSource must
 * be set before the update button is clicked, or the loops have no list to read. OK and Cancel
 * only set DialogResult for the caller.
 */
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.PivotGrid;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp.TemplateEditor
{
    public partial class PivotUpdater : Window
    {
        List<PivotGridField> fieldsSource;

        public List<PivotGridField> FieldsSource
        {
            get { return fieldsSource; }
            set { fieldsSource = value; }
        }

        public PivotUpdater()
        {
            InitializeComponent();
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        private void OKBtn_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }

        private void updateBtn_Click(object sender, RoutedEventArgs e)
        {
            // Unmatched fields are gathered here and removed after the loop, because removing from
            // PivotControl.Fields while enumerating it would break the enumeration.
            List<PivotGridField> flds = new List<PivotGridField>();
            // Every change below sits between BeginUpdate and EndUpdate, so the pivot refreshes
            // once at the end rather than after each edit.
            PivotControl.BeginUpdate();
            foreach (PivotGridField fld in PivotControl.Fields)
            {
                bool isFld = false;
                // There is no break here, so if FieldsSource holds two fields with the same name,
                // both are applied and the later one's values win.
                foreach (PivotGridField fldFld in FieldsSource)
                {
                    if (fldFld.Name == fld.Name)
                    {
                        isFld = true;
                        // Each property is written only when it differs, so matching fields are
                        // left untouched.
                        if (fldFld.Caption != fld.Caption)
                            fld.Caption = fldFld.Caption;
                        if (fldFld.SummaryType != fld.SummaryType)
                            fld.SummaryType = fldFld.SummaryType;
                        if (fldFld.AllowedAreas != fld.AllowedAreas)
                            fld.AllowedAreas = fldFld.AllowedAreas;
                    }
                }
                if (isFld == false)
                    flds.Add(fld);
            }
            foreach (PivotGridField fld in flds)
            {
                PivotControl.Fields.Remove(fld);
            }
            // This runs after the removals, so the search sees only surviving fields. For example,
            // a pivot holding A and B with a source of B and C ends up as B (updated) plus C.
            foreach (PivotGridField fld in FieldsSource)
            {
                bool isFld = false;
                foreach (PivotGridField fldFld in PivotControl.Fields)
                {
                    if (fldFld.Name == fld.Name)
                    {
                        isFld = true;
                        break;
                    }
                }
                if (isFld == false)
                {
                    // The source field instance itself is added, not a copy, so later changes to
                    // it show in the pivot.
                    PivotControl.Fields.Add(fld);
                }
            }
            PivotControl.EndUpdate();
        }
        private void fieldsBtn_Click(object sender, RoutedEventArgs e)
        {
            PivotControl.ShowFieldList();
        }
    }
}
