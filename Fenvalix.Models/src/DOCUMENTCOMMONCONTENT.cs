/*
 * Holds one content value for a document. It is keyed by CONTENTID and tied to a document through
 * the nullable DOCUMENTID, with description and type codes. Properties marked Editable(false)
 * carry type, control, sort and lookup details next to the stored VALUE.
 */
using Fenvalix.Common;
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
	public class DOCUMENTCOMMONCONTENT
	{
		[Key]
		public long CONTENTID { get; set; }

		public long INFODESCCODE { get; set; }
		public long INFOTYPECODE { get; set; }
		public long? DOCUMENTID { get; set; }
		public string VALUE { get; set; }
		public string SORTVALUE { get; set; }
		public Int32 PRIMARYCLASSIFICATION { get; set; }

		/// <summary>
		/// Every property from here down is marked Editable(false) through DataAnnotations.
		/// </summary>
		[Editable(false)]
		public bool ISDETAIL { get; set; }

		[Editable(false)]
		public Boolean INPLACESUMMARY { get; set; }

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

		[Editable(false)]
		public ESortType SORTTYPE { get; set; }

		[Editable(false)]
		public long? LOOKUPID { get; set; }

		[Editable(false)]
		public long TABLENAMEID { get; set; }

		[Editable(false)]
		public Boolean ISCONTENT { get; set; }

		/// <summary>
		/// VALUESTRING sits beside VALUE, but it is non-editable while VALUE is not.
		/// </summary>
		[Editable(false)]
		public string VALUESTRING { get; set; }
	}
}
