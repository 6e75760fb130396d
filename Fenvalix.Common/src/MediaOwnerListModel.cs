/*
 * A property-only row describing one media link. It carries the link and attachment IDs, a
 * sequence number, an attachment type, a description, a short external-viewer flag and audit
 * fields, with each audit date held both as DateTime? and as a separate string.
 */
using System;

namespace Fenvalix.Common {
	public class MediaOwnerListModel {
		public long LINKID {
			get; set;
		}
		public long? ATTACHID {
			get; set;
		}

		public long SEQUENCENO {
			get; set;
		}
		public long ATTACHTYPE {
			get; set;
		}
		public string DESCRIPTION {
			get; set;
		}
		public short USEEXTERNALVIEWER {
			get; set;
		}
		public long? CREATEDBYID {
			get; set;
		}
		public string CreatedDateStr {
			get; set;
		}
		public long? UPDATEDBYID {
			get; set;
		}
		public string UpdatedDateStr {
			get; set;
		}
		public DateTime? CREATEDDATE {
			get; set;
		}
		public DateTime? UPDATEDDATE {
			get; set;
		}
	}
}
