/*
 * Data contract for a field's settings, keyed by table id and field name. It carries the label,
 * default value, width, order, mask, numeric and date bounds, and visibility, enabled and required
 * flags as strings. It also carries a description, lookup table, field and key field, a
 * typed-field number and a list of TypedValue pairs. Every member sets EmitDefaultValue true, so a
 * member left unset is still written, as null.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.MetaData
{
	[DataContract]
	[Serializable]
	internal class UpdateExtraMetaDataModel
	{
		/// <summary>
		/// Order values fix the output sequence. Members that share an Order value are written
		/// alphabetically by their serialized name.
		/// </summary>
		[DataMember(Name = "tableid", EmitDefaultValue = true, Order = 0)]
		public string TableId { get; set; }

		[DataMember(Name = "fieldname", EmitDefaultValue = true, Order = 1)]
		public string Fieldname { get; set; }

		[DataMember(Name = "fieldlabel", EmitDefaultValue = true, Order = 2)]
		public string Fieldlabel { get; set; }

		/// <summary>
		/// This member shares Order 2 with fieldlabel, so the alphabetical tie-break writes
		/// "fielddefaultvalue" before "fieldlabel".
		/// </summary>
		[DataMember(Name = "fielddefaultvalue", EmitDefaultValue = true, Order = 2)]
		public string FieldDefaultValue { get; set; }

		/// <summary>
		/// Nullable numbers stay null when unset and are written as null, not as 0, because
		/// EmitDefaultValue is true.
		/// </summary>
		[DataMember(Name = "fieldwidth", EmitDefaultValue = true, Order = 3)]
		public int? Fieldwidth { get; set; }

		[DataMember(Name = "fieldorder", EmitDefaultValue = true, Order = 4)]
		public int? Fieldorder { get; set; }

		[DataMember(Name = "fieldmask", EmitDefaultValue = true, Order = 5)]
		public string Fieldmask { get; set; }

		[DataMember(Name = "fieldmin", EmitDefaultValue=true, Order = 6)]
		public float? Fieldmin { get; set; }

		[DataMember(Name = "fieldmax", EmitDefaultValue=true, Order = 7)]
		public float? Fieldmax { get; set; }

		/// <summary>
		/// Date bounds are plain strings, so no date parsing or formatting happens in this model.
		/// </summary>
		[DataMember(Name = "fieldmindate", EmitDefaultValue = true, Order = 8)]
		public string Fieldmindate { get; set; }

		[DataMember(Name = "fieldmaxdate", EmitDefaultValue = true, Order = 9)]
		public string Fieldmaxdate { get; set; }

		[DataMember(Name = "fieldvisible", EmitDefaultValue = true, Order = 10)]
		public string Fieldvisible { get; set; }

		[DataMember(Name = "fieldenabled", EmitDefaultValue = true, Order = 11)]
		public string Fieldenabled { get; set; }

		/// <summary>
		/// This member shares Order 11 with fieldenabled, so "fieldenabled" is written first and
		/// "fieldrequired" after it.
		/// </summary>
		[DataMember(Name = "fieldrequired", EmitDefaultValue = true, Order = 11)]
		public string Fieldrequired { get; set; }

		[DataMember(Name = "fielddescription", EmitDefaultValue = true, Order = 12)]
		public string Fielddescription { get; set; }

		[DataMember(Name = "fieldlookuptable", EmitDefaultValue = true, Order = 13)]
		public long? Fieldlookuptable { get; set; }

		[DataMember(Name = "fieldlookupfield", EmitDefaultValue = true, Order = 14)]
		public string Fieldlookupfield { get; set; }

		[DataMember(Name = "fieldlookupkeyfield", EmitDefaultValue = true, Order = 15)]
		public string Fieldlookupkeyfield { get; set; }

		[DataMember(Name = "fieldtypedfield", EmitDefaultValue = true, Order = 16)]
		public int? Fieldtypedfield { get; set; }

		/// <summary>
		/// This member shares Order 16 with fieldtypedfield, which sorts first alphabetically, so
		/// this list follows it.
		/// </summary>
		[DataMember(Name = "fieldtypedvalues", EmitDefaultValue = true, Order = 16)]
		public List<TypedValue> Fieldtypedvalues { get; set; }
	}

	/// <summary>
	/// One entry of a typed-value list, pairing a stored data value with the value shown for it. A
	/// null member is still written as null.
	/// </summary>
	[DataContract]
	[Serializable]
	public class TypedValue
	{
		[DataMember(Name = "datavalue", EmitDefaultValue = true)]
		public string DataValue { get; set; }

		[DataMember(Name = "displayvalue", EmitDefaultValue = true)]
		public string DisplayValue { get; set; }
	}
}
