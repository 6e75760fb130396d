/*
 * A family-sourced tree-grid row that sends each edit back to its service: SetColumn1 to
 * SetColumn4 pass the row, the new text and the column number to UpdateATMvalue, and SetSequenceNo
 * passes the row and value to UpdateATMSequence. The constructor stores the service and source
 * object and gives each inherited field a starting value.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.Models;
using System;
using System.Collections.Generic;

namespace Fenvalix.DataService
{
	public class FamilyGridModel : TreeGridRecord
	{
		public IFamilyService FamilySvc { get; set; }
		public object SourceObject { get; set; }
		public Guid Guid { get; set; }
		public long MRIN { get; set; }


		public override void SetColumn1(string value)
		{
			// Every setter calls FamilySvc directly, so it must be non-null before any edit.
			FamilySvc.UpdateATMvalue(this, value, 1);
		}
		public override void SetColumn2(string value)
		{
			FamilySvc.UpdateATMvalue(this, value, 2);
		}
		public override void SetColumn3(string value)
		{
			FamilySvc.UpdateATMvalue(this, value, 3);
		}
		public override void SetColumn4(string value)
		{
			FamilySvc.UpdateATMvalue(this, value, 4);
		}
		public override void SetSequenceNo(long value)
		{
			FamilySvc.UpdateATMSequence(this, value);
		}

		public FamilyGridModel(IFamilyService familyService, object srcObj, int? parentRowID = null)
		{
			// Each instance gets a fresh Guid, so two rows built from the same source object still
			// differ.
			Guid = Guid.NewGuid();
			FamilySvc = familyService;
			SourceObject = srcObj;
			SourceType = ETreeSourceType.Family;
			IsForExport = false;
			MRIN = 0;
			Title = "";
			Column1Text = "";
			Column2Text = "";
			Column3Text = "";
			Column4Text = "";
			Column5Text = "";
			Column6Text = "";
			IsChecked = true;
			RowID = 0;
			RecType = ETreeRecordType.Null;
			ExportTypeCode = 0;
			ControlType = EInfoControlType.Text;
			TargetID = 0;
			SubjectID = 0;
			MediaID = 0;
			Level = 0;
			Editable1 = false;
			// Only columns 2 and 6 start out editable.
			Editable2 = true;
			Editable3 = false;
			Editable4 = false;
			Editable5 = false;
			Editable6 = true;
			Selectable = true;
			NumPrincipals = 99;
			ToolTip = "";
			Children = new List<Fenvalix.Models.TreeGridRecord>();
			ParentRowID = parentRowID;
		}		
	}
}
