/*
 * A repository row for the tree grid: a TreeGridRecord that gets a new Guid and a reference back
 * to the ISourceService that built it, with every display field preset to a known default.
 * SourceService creates these in BuildRepositoryItem and overrides most of the defaults through an
 * object initializer.
 */
using Fenvalix.Models;
using System;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public class RepositoryGridModel : TreeGridRecord
    {

        public ISourceService SourceSvc { get; set; }
        public Guid Guid { get; set; }

        public RepositoryGridModel(ISourceService sourceService, object srcObj, int? parentRowID)
        {
            Guid = Guid.NewGuid();
            SourceSvc = sourceService;

            // The defaults are blank texts, checked, a vertical-grid editor, and only columns 2
            // and 6 editable. Callers replace RowID, TargetID, NumPrincipals and ExportTypeCode.
            SourceType = ETreeSourceType.Fenvalix;
            IsForExport = false;
            Title = "";
            Column1Text = "";
            Column2Text = "";
            Column3Text = "";
            Column4Text = "";
            Column5Text = "";
            Column6Text = "";
            IsChecked = true;
            RowID = 0;
            RecType = ETreeRecordType.Repository;
            ExportTypeCode = 0;
            ControlType = EInfoControlType.VerticalGrid;
            TargetID = 0;
            SubjectID = 0;
            MediaID = 0;
            Level = 0;
            Editable1 = false;
            Editable2 = true;
            Editable3 = false;
            Editable4 = false;
            Editable5 = false;
            Editable6 = true;
            Selectable = true;
            NumPrincipals = 99;
            ToolTip = "";
            Children = new System.Collections.Generic.List<TreeGridRecord>();
            ParentRowID = parentRowID;
        }
    }
}
