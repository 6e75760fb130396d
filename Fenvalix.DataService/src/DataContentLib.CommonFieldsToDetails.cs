/*
 * Copies place values from the current document's shared record into a new detail record. The
 * method first walks the template's non-detail fields, reading each place-type field's value from
 * the first common record into one of ten slots by place category. It then walks every field of
 * the details layout and writes the matching slot into newRec. Only detail fields that are still
 * empty receive a value, so anything already entered in newRec is kept.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.DataService
{
    /// <summary>
    /// library functions available for use with DataContent and other data retrieval services
    /// </summary>
    public partial class DataContentLib
    {
		/// <summary>
		/// newRec is indexed by the decimal string of a field's INFODESCCODE, the same key form
		/// used on the common record; it is changed in place and nothing is returned.
		/// </summary>
		public void CommonFieldsToDetails(dynamic newRec)
		{
			// One slot per place category, in the order country, first admin, second admin,
			// parish, township or third admin, locality, church, marriage, funeral, burial; a slot
			// left empty leads to no write in the second loop.
			string str1 = "";
			string str2 = "";
			string str3 = "";
			string str4 = "";
			string str5 = "";
			string str6 = "";
			string str7 = "";
			string str8 = "";
			string str9 = "";
			string str10 = "";
			DocumentDataModelVM currentDocument = GetCurrentDocument();
			// Only the first common record is read, so the document must have at least one common
			// record.
			dynamic record = currentDocument.CommonContent.Records[0];
			SQLiteDataAccess dataAccess = DataSvc.GetDataAccess();
			// When TEMPLATECODE is null, template code 0 is passed.
			foreach (CommonFieldModel commonField in dataAccess.GetTemplateV3FieldsInfoDescriptors(currentDocument.TEMPLATECODE.GetValueOrDefault()).ToList())
			{
				// Fields with ISDETAIL 0 are read here; detail fields are handled by the layout
				// loop below. Fields with no INFOTYPECODE, or with a type not listed in the
				// switch, are skipped.
				if (commonField.ISDETAIL == 0)
				{
					long infoDescCode = commonField.INFODESCCODE.GetValueOrDefault();
					long? infoTypeCode = commonField.INFOTYPECODE;
					if (infoTypeCode.HasValue)
					{
						long typeCode = infoTypeCode.GetValueOrDefault();
						string text;
						switch (typeCode)
						{
							case Constants.PLACE_INFOTYPE_COUNTRY:
								text = "";
								// Example: a field with INFODESCCODE 1203 is read as
								// record["1203"]; a null value leaves the slot as it was.
								if (record[infoDescCode.ToString()] != null)
								{
									text = ObjectToText(record[infoDescCode.ToString()], default(EInfoValueType));
									// Empty text does not clear a slot, so if two common fields
									// share a category the last one with text wins.
									if (string.IsNullOrEmpty(text))
									{
										continue;
									}
									str1 = text;
									continue;
								}
								continue;
							case Constants.PLACE_INFOTYPE_1STADMIN:
								text = "";
								if (record[infoDescCode.ToString()] != null)
								{
									text = ObjectToText(record[infoDescCode.ToString()], default(EInfoValueType));
									if (string.IsNullOrEmpty(text))
									{
										continue;
									}
									str2 = text;
									continue;
								}
								continue;
							case Constants.PLACE_INFOTYPE_2NDADMIN:
								text = "";
								if (record[infoDescCode.ToString()] != null)
								{
									text = ObjectToText(record[infoDescCode.ToString()], default(EInfoValueType));
									if (string.IsNullOrEmpty(text))
									{
										continue;
									}
									str3 = text;
									continue;
								}
								continue;
							case Constants.PLACE_INFOTYPE_PARISH:
								text = "";
								if (record[infoDescCode.ToString()] != null)
								{
									text = ObjectToText(record[infoDescCode.ToString()], default(EInfoValueType));
									if (string.IsNullOrEmpty(text))
									{
										continue;
									}
									str4 = text;
									continue;
								}
								continue;
							case Constants.PLACE_INFOTYPE_TOWNSHIP:
							// Township and third admin fill the same slot.
							case Constants.PLACE_INFOTYPE_3RDADMIN:
								text = "";
								if (record[infoDescCode.ToString()] != null)
								{
									text = ObjectToText(record[infoDescCode.ToString()], default(EInfoValueType));
									if (string.IsNullOrEmpty(text))
									{
										continue;
									}
									str5 = text;
									continue;
								}
								continue;
							case Constants.PLACE_INFOTYPE_LOCALITY:
								text = "";
								if (record[infoDescCode.ToString()] != null)
								{
									text = ObjectToText(record[infoDescCode.ToString()], default(EInfoValueType));
									if (string.IsNullOrEmpty(text))
									{
										continue;
									}
									str6 = text;
									continue;
								}
								continue;
							case Constants.PLACE_CHURCH:
								text = "";
								if (record[infoDescCode.ToString()] != null)
								{
									text = ObjectToText(record[infoDescCode.ToString()], default(EInfoValueType));
									if (string.IsNullOrEmpty(text))
									{
										continue;
									}
									str7 = text;
									continue;
								}
								continue;
							case Constants.PLACE_MARRIAGE:
								text = "";
								if (record[infoDescCode.ToString()] != null)
								{
									text = ObjectToText(record[infoDescCode.ToString()], default(EInfoValueType));
									if (string.IsNullOrEmpty(text))
									{
										continue;
									}
									str8 = text;
									continue;
								}
								continue;
							case Constants.PLACE_FUNERAL:
								text = "";
								if (record[infoDescCode.ToString()] != null)
								{
									text = ObjectToText(record[infoDescCode.ToString()], default(EInfoValueType));
									if (string.IsNullOrEmpty(text))
									{
										continue;
									}
									str9 = text;
									continue;
								}
								continue;
							case Constants.PLACE_BURIAL:
								text = "";
								if (record[infoDescCode.ToString()] != null)
								{
									text = ObjectToText(record[infoDescCode.ToString()], default(EInfoValueType));
									if (string.IsNullOrEmpty(text))
									{
										continue;
									}
									str10 = text;
									continue;
								}
								continue;
						}
					}
				}
			}
            // This loop needs the slots from the first loop to be complete, since any detail field
            // may draw on a value from any common field.
            foreach (var page in _TemplateLib.GetDetailsLayout().Pages)
            {
                foreach (var field in page.Fields)
                {
					// Both the lookup and the write use key as a string, so it must match how
					// newRec names its fields.
					long key = field.INFODESCCODE;

					switch (field.INFOTYPECODE)
					{
						case Constants.PLACE_INFOTYPE_COUNTRY:
							// The current value is turned to text with ToString; it is replaced
							// only when that text is empty and the slot holds text, so existing
							// detail entries are never overwritten.
							if (string.IsNullOrEmpty(newRec[key.ToString()].ToString()) && !string.IsNullOrEmpty(str1))
							{
								newRec[key.ToString()] = str1;
							}
							break;
						// On the detail side State shares the first admin slot and County shares
						// the second admin slot, although the first loop collects only the first
						// and second admin types.
						case Constants.PLACE_INFOTYPE_STATE:
						case Constants.PLACE_INFOTYPE_1STADMIN:
							if (string.IsNullOrEmpty(newRec[key.ToString()].ToString()) && !string.IsNullOrEmpty(str2))
							{
								newRec[key.ToString()] = str2;
							}
							break;
						case Constants.PLACE_INFOTYPE_COUNTY:
						case Constants.PLACE_INFOTYPE_2NDADMIN:
							if (string.IsNullOrEmpty(newRec[key.ToString()].ToString()) && !string.IsNullOrEmpty(str3))
							{
								newRec[key.ToString()] = str3;
							}
							break;
						case Constants.PLACE_INFOTYPE_PARISH:
							if (string.IsNullOrEmpty(newRec[key.ToString()].ToString()) && !string.IsNullOrEmpty(str4))
							{
								newRec[key.ToString()] = str4;
							}
							break;
						// Township and third admin both take the shared slot filled above.
						case Constants.PLACE_INFOTYPE_TOWNSHIP:
						case Constants.PLACE_INFOTYPE_3RDADMIN:
							if (string.IsNullOrEmpty(newRec[key.ToString()].ToString()) && !string.IsNullOrEmpty(str5))
							{
								newRec[key.ToString()] = str5;
							}
							break;
						case Constants.PLACE_INFOTYPE_LOCALITY:
							if (string.IsNullOrEmpty(newRec[key.ToString()].ToString()) && !string.IsNullOrEmpty(str6))
							{
								newRec[key.ToString()] = str6;
							}
							break;
						case Constants.PLACE_CHURCH:
							if (string.IsNullOrEmpty(newRec[key.ToString()].ToString()) && !string.IsNullOrEmpty(str7))
							{
								newRec[key.ToString()] = str7;
							}
							break;
						case Constants.PLACE_MARRIAGE:
							if (string.IsNullOrEmpty(newRec[key.ToString()].ToString()) && !string.IsNullOrEmpty(str8))
							{
								newRec[key.ToString()] = str8;
							}
							break;
						case Constants.PLACE_FUNERAL:
							if (string.IsNullOrEmpty(newRec[key.ToString()].ToString()) && !string.IsNullOrEmpty(str9))
							{
								newRec[key.ToString()] = str9;
							}
							break;
						case Constants.PLACE_BURIAL:
							// Detail fields of types not listed in this switch are left untouched.
							if (string.IsNullOrEmpty(newRec[key.ToString()].ToString()) && !string.IsNullOrEmpty(str10))
							{
								newRec[key.ToString()] = str10;
							}
							break;
					}
				}
            }
		}
	}
}
