/*
 * Describes one person attached to an event. It holds the recorded names, the actual names, the
 * role, source detail and per-field include flags. The constructor fills every property, including
 * a fresh SourceDetailModel, so a new instance has no null members. Clone copies the instance so
 * that it can be edited without touching the original.
 */
namespace Fenvalix.Common {
	/// <summary>
	/// A person named in an event; -1 in FenvalixPersonID and RoleID means no person or role has been
	/// linked yet.
	/// </summary>
	public class EventPersonModel {
		/// <summary>
		/// IncRemarks, IncFilingRef, Include and ActivePerson start true; IncAltName, IncAKANote,
		/// Primary and LockRole start false.
		/// </summary>
		public EventPersonModel() {
			// Define and set default values.
			FenvalixPersonID = -1;
			Given = "";
			Surname = "";
			Prefix = "";
			Suffix = "";
			ActualGiven = "";
			ActualSurname = "";
			ActualPrefix = "";
			ActualSuffix = "";
			Role = "";
			LockRole = false;
			RoleID = -1;
			RelationalRole = false;
			AKANote = "";
			FilingRef = "";
			Remarks = "";
			IncAltName = false;
			IncAKANote = false;
			IncRemarks = true;
			SrcDetail = new SourceDetailModel();
			IncFilingRef = true;
			Include = true;
			Primary = false;
			EventGroup = 0;
			Sex = "";
			Page = "";
			Line = "";
			ActivePerson = true;
			OccupationID = "";
			Age = "";
		}

		public bool ActivePerson {
			get; set;
		}

		public string ActualGiven {
			get; set;
		}

		public string ActualPrefix {
			get; set;
		}

		public string ActualSuffix {
			get; set;
		}

		public string ActualSurname {
			get; set;
		}
		public string Age {
			get; set;
		}

		public string AKANote {
			get; set;
		}

		public long FenvalixPersonID {
			get; set;
		}
		public long EventGroup {
			get; set;
		}
		public string FilingRef {
			get; set;
		}

		public string Given {
			get; set;
		}

		public bool IncAKANote {
			get; set;
		}
		public bool IncAltName {
			get; set;
		}
		public bool IncFilingRef {
			get; set;
		}
		public bool Include {
			get; set;
		}
		public bool IncRemarks {
			get; set;
		}
		public string Line {
			get; set;
		}
		public bool LockRole {
			get; set;
		}
		public string OccupationID {
			get; set;
		}
		public string Page {
			get; set;
		}
		public string Prefix {
			get; set;
		}

		public bool Primary {
			get; set;
		}

		public bool RelationalRole {
			get; set;
		}
		public string Remarks {
			get; set;
		}
		public string Role {
			get; set;
		}
		public int RoleID {
			get; set;
		}
		public string Sex {
			get; set;
		}
		public SourceDetailModel SrcDetail {
			get; set;
		}
		public string Suffix {
			get; set;
		}
		public string Surname {
			get; set;
		}
		/// <summary>
		/// The clone is created with new(), which first runs the constructor's defaults and then
		/// overwrites them with every property of this instance. Strings are immutable, so sharing
		/// them is harmless. SrcDetail is duplicated through its own Clone instead of being shared,
		/// so editing the copy's source detail leaves this one alone. If SrcDetail has been set to
		/// null, that call throws.
		/// </summary>
		public EventPersonModel Clone() {
			EventPersonModel ep = new();

			ep.FenvalixPersonID = FenvalixPersonID;
			ep.Given = Given;
			ep.Surname = Surname;
			ep.Prefix = Prefix;
			ep.Suffix = Suffix;
			ep.FilingRef = FilingRef;
			ep.ActualGiven = ActualGiven;
			ep.ActualSurname = ActualSurname;
			ep.ActualPrefix = ActualPrefix;
			ep.ActualSuffix = ActualSuffix;
			ep.RoleID = RoleID;
			ep.RelationalRole = RelationalRole;
			ep.FilingRef = FilingRef;
			ep.SrcDetail = (SourceDetailModel)SrcDetail.Clone();
			ep.Role = Role;
			ep.LockRole = LockRole;
			ep.Primary = Primary;
			ep.AKANote = AKANote;
			ep.Remarks = Remarks;
			ep.IncAltName = IncAltName;
			ep.IncAKANote = IncAKANote;
			ep.IncRemarks = IncRemarks;
			ep.IncFilingRef = IncFilingRef;
			ep.Include = Include;
			ep.EventGroup = EventGroup;
			ep.Sex = Sex;
			ep.Page = Page;
			ep.Line = Line;
			ep.ActivePerson = ActivePerson;
			ep.OccupationID = OccupationID;
			ep.Age = Age;

			return ep;
		}
	}
}
