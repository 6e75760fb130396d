/*
 * Holds one field value for a source. It is keyed by FIELDID and tied to a source through the
 * nullable SOURCEID, with field description and info type codes. It shares many of the
 * non-editable type, sort and lookup properties of DOCUMENTCOMMONCONTENT, but has no ISDETAIL or
 * INPLACESUMMARY.
 */
using Fenvalix.Common;
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class SOURCEFIELDCONTENT
	{
		[Key]
		public long FIELDID { get; set; }

		public long? SOURCEID { get; set; }
		public long? FIELDDESCCODE { get; set; }
		public string FIELDVALUE { get; set; }
		public long INFOTYPECODE { get; set; }
		[Editable(false)]
		public EInfoValueType VALUETYPE { get; set; }
		[Editable(false)]
		public EInfoControlType CONTROLTYPE { get; set; }
		[Editable(false)]
		public Boolean ISPLACETYPE { get; set; }
		[Editable(false)]
		public Boolean ISSOURCEDETAIL { get; set; }
		[Editable(false)]
		public Boolean ISSOURCEFIELD { get; set; }
		[Editable(false)]
		public Boolean SORTABLE { get; set; }
		/// <summary>
		/// SORTVALUE is non-editable here, while in DOCUMENTCOMMONCONTENT it is editable.
		/// </summary>
		[Editable(false)]
		public string SORTVALUE { get; set; }
		[Editable(false)]
		public ESortType SORTTYPE { get; set; }
		[Editable(false)]
		public long? LOOKUPID { get; set; }
		[Editable(false)]
		public long TABLENAMEID { get; set; }
		[Editable(false)]
		public Boolean ISCONTENT { get; set; }
		/// <summary>
		/// FIELDVALUESTRING carries no Editable(false), unlike VALUESTRING in
		/// DOCUMENTCOMMONCONTENT.
		/// </summary>
		public string FIELDVALUESTRING { get; set; }
	}
}
