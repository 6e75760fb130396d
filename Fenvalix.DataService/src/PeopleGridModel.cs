/*
 * Describes one row of a tree grid that wraps a people-related source object. The constructor
 * gives the row a new Guid, stores the service and parent row ID, and sets fixed defaults for the
 * inherited TreeGridRecord display, export and editing fields.
 */
using System;
using System.Collections.Generic;
using Fenvalix.Common;
using Fenvalix.Models;


namespace Fenvalix.DataService
{
    public class PeopleGridModel : TreeGridRecord
    {
        public IPeopleService PeopleSvc { get; set; }

        public Guid Guid { get; set; }

        //source object for tree
        public object SourceObject { get; set; }

        public bool IsPrincipal { get; set; }

        public PeopleGridModel(IPeopleService peopleService, object srcObj, int? parentRowID)
        {
            // Each instance gets a new Guid, so two rows built from the same source object still
            // differ.
            this.Guid = System.Guid.NewGuid();
            PeopleSvc = peopleService;
            this.SourceType = ETreeSourceType.Research;

            this.IsForExport = false;
            this.Title = "";
            this.Column1Text = "";
            this.Column2Text = "";
            this.Column3Text = "";
            this.Column4Text = "";
            this.Column5Text = "";
            this.Column6Text = "";

            this.IsChecked = true;
            this.RowID = 0;
            this.RecType = ETreeRecordType.Grid;

            this.ExportTypeCode = 0;
            this.ControlType = EInfoControlType.Checkbox;
            this.TargetID = 0;
            this.SubjectID = 0;
            this.MediaID = 0;
            this.Level = 0;

            // Only the second and sixth columns start editable.
            this.Editable1 = false;
            this.Editable2 = true;
            this.Editable3 = false;
            this.Editable4 = false;
            this.Editable5 = false;
            this.Editable6 = true;
            this.Selectable = true;
            this.NumPrincipals = 99;
            this.ToolTip = "";
            // Starts with no child rows; the list is never null.
            this.Children = new List<TreeGridRecord>();
            this.ParentRowID = parentRowID;
            this.SourceObject = srcObj;
        }
    }
}
