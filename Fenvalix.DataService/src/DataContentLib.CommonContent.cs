/*
 * Moves a document's common field values between three forms: document columns, a list of
 * DOCUMENTCOMMONCONTENT records on the document model, and a dictionary keyed by the INFODESCCODE
 * string that becomes one dynamic data row. On load, GetCommonContent turns stored content rows
 * into records and row values. AddCommonItemsFromDocument derives records from the document's own
 * columns through the common layout. NewCommonContent builds blank or preset records for a new
 * document and adds the row. On save, UnloadCommonContent copies the edited row back into the
 * view-model records, then UpdateDocumentCommonData pushes column-backed values onto the current
 * document and flags the remaining changed records as content. GetPlaceFormatLevel fills a
 * place-format link's level and priority from the store.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Common;
using Fenvalix.Common;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using Fenvalix.DataAccess;
using LogUtil = Fenvalix.Common.LogUtil;
using DOCUMENTCOMMONCONTENT = Fenvalix.Models.DOCUMENTCOMMONCONTENT;
using PLACEFORMATINFOTYPELINK = Fenvalix.Models.PLACEFORMATINFOTYPELINK;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// Common Field Functions
        /// </summary>
        private void AddCommonItemsFromDocument(Dictionary<string, object> commons, DocumentDataModel docModel)
        {
            string value = "";
            FieldModelVM fmvm;

            // Each field of the common layout is matched by its INFOTYPECODE to a document column.
            // A field whose code has no case keeps an empty value and is skipped below.
            foreach (var item in _TemplateLib.GetCommonLayout().Fields)
            {
                fmvm = item;
                // Resetting here stops a field with no matching case from reusing the previous
                // field's value.
                value = "";

                switch (fmvm.INFOTYPECODE)
                {
                    case InfoTypeCodes.Event_Description:
                        value = docModel.DESCRIPTION;
                        break;
                    case InfoTypeCodes.Event_ID:
                        value = docModel.USERFILEID;
                        break;
                    case InfoTypeCodes.Date_Year:
                    // The when guard lets two extra year codes from Constants map to the same YEAR
                    // column as Date_Year. The month and day cases below do the same with their
                    // own codes.
                    case long yearCode when yearCode == Constants.DOC_EVENT_YEAR_INFOTYPECODE || yearCode == Constants.DOC_YEAR_INFOTYPECODE:
                        value = docModel.YEAR;
                        break;
                    case InfoTypeCodes.Date_Month:
                    case long monthCode when monthCode == Constants.DOC_EVENT_MONTH_INFOTYPECODE || monthCode == Constants.DOC_MONTH_INFOTYPECODE:
                        // Nullable numbers become "" when unset, so the empty check below drops
                        // them. For example, MONTH null gives "" and no record, while MONTH 3
                        // gives "3".
                        value = docModel.MONTH.HasValue ? docModel.MONTH.ToString() : "";
                        break;
                    case InfoTypeCodes.Date_Day:
                    case long dayCode when dayCode == Constants.DOC_DAY_INFOTYPECODE || dayCode == Constants.DOC_EVENT_DAY_INFOTYPECODE:
                        value = docModel.DAY;
                        break;
                    case InfoTypeCodes.Event_Type:
                        value = docModel.EVENTTYPECODE.HasValue? docModel.EVENTTYPECODE.ToString(): ""; 
                        break;
                    case InfoTypeCodes.Event_SubID:
                        value = docModel.SUBEVENTID.HasValue ? docModel.SUBEVENTID.ToString() : "";
                        break;
                    case InfoTypeCodes.Source_Date:
                        value = docModel.ACCESSDATE.HasValue ? docModel.ACCESSDATE.ToString() : "";
                        break;
                    case InfoTypeCodes.Source_Remarks:
                        value = docModel.REMARKS;
                        break;
                    case InfoTypeCodes.Source_Originality:
                        value = docModel.AUTHORED.HasValue ? docModel.AUTHORED.ToString() : "";
                        break;
                    case InfoTypeCodes.Source_Self_Rating:
                        value = docModel.ORIGINALITY.HasValue ? docModel.ORIGINALITY.ToString() : "";
                        break;
                    case InfoTypeCodes.Source_Online_Address:
                        value = docModel.URL?.ToString() ?? ""; 
                        break;
                    case InfoTypeCodes.Place_PlaceSummary:
                        value = docModel.PLACESUMMARY;
                        break;
                    case InfoTypeCodes.Place_Latitude:
                        value = docModel.PLACELATITUDE;
                        break;
                    case InfoTypeCodes.Place_Longitude:
                        value = docModel.PLACELONGITUDE;
                        break;
                    case InfoTypeCodes.Source_UserField1:
                        value = docModel.USERFIELD1;
                        break;
                    case InfoTypeCodes.Source_UserField2:
                        value = docModel.USERFIELD2;
                        break;
                    case InfoTypeCodes.Source_UserRating:
                        value = docModel.USERRATING.HasValue ? docModel.USERRATING.ToString() : "";
                        break;
                    case InfoTypeCodes.Source_Subject:
                        value = docModel.SUBJECT;
                        break;
                    case InfoTypeCodes.Source_FilePath:
                        value = docModel.FILEPATH;
                        break;
                    case InfoTypeCodes.Source_Informant:
                        value = docModel.INFORMANT;
                        break;
                    case InfoTypeCodes.Source_Recipient:
                        value = docModel.RECIPIENT;
                        break;
                    case InfoTypeCodes.Event_VenueName1ID:
                        value = docModel.VENUENAME1ID.HasValue ? docModel.VENUENAME1ID.ToString() : "";
                        break;
                    case InfoTypeCodes.Event_VenueName2ID:
                        value = docModel.VENUENAME2ID.HasValue ? docModel.VENUENAME2ID.ToString() : "";
                        break;
                    case InfoTypeCodes.Source_Subject2:
                        value = docModel.SUBJECT ?? "";
                        break;
                }

                // Only non-empty values produce a record and a dictionary entry, so a blank
                // document column leaves no trace in either.
                if (!string.IsNullOrEmpty(value))
                {
                    // CONTENTID -1 and ISCONTENT false mark a record derived from document columns
                    // rather than read from stored common content.
                    DOCUMENTCOMMONCONTENT rec = new DOCUMENTCOMMONCONTENT
                    {
                        CONTENTID = -1,
                        DOCUMENTID = docModel.DocumentID,
                        INFODESCCODE = fmvm.INFODESCCODE,
                        INFOTYPECODE = fmvm.INFOTYPECODE,
                        PRIMARYCLASSIFICATION = 0,
                        SORTVALUE = "",
                        VALUE = value,
                        VALUESTRING = "",
                        ISDETAIL = fmvm.ISDETAIL,
                        INPLACESUMMARY = fmvm.INPLACESUMMARY,
                        VALUETYPE = fmvm.VALUETYPE,
                        ISPLACETYPE = fmvm.ISPLACETYPE,
                        ISSOURCEDETAIL = fmvm.ISSOURCEDETAIL,
                        ISSOURCEFIELD = fmvm.ISSOURCEFIELD,
                        SORTABLE = fmvm.SORTABLE,
                        SORTTYPE = fmvm.SORTTYPE,
                        TABLENAMEID = fmvm.TABLENAMEID,
                        ISCONTENT = false
                    };

                    // For lookup-index fields, VALUE holds a numeric id. It is parsed into
                    // LOOKUPID, and the text from GetLookupFieldValue becomes both VALUESTRING and
                    // the row value. If VALUE is "12", LOOKUPID is 12 and the dictionary gets the
                    // looked-up text. If parsing fails, the raw text is used.
                    if (rec.VALUETYPE == EInfoValueType.LookupIndex)
                    {
                        if(long.TryParse(rec.VALUE, out long lookupId))
                        {
                            rec.LOOKUPID = lookupId;
                            value = GetLookupFieldValue(rec);
                            rec.VALUESTRING = value;
                        }
                    }
                    // Contains relies on whatever equality DOCUMENTCOMMONCONTENT defines to keep
                    // the same record from being listed twice.
                    if(!docModel.CommonContentRecs.Contains(rec))
                    {
                        docModel.CommonContentRecs.Add(rec);
                    }
                    // The first field with a given INFODESCCODE sets the row value. A later field
                    // with the same code can still add a record but leaves the dictionary as it
                    // is.
                    if (!commons.ContainsKey(rec.INFODESCCODE.ToString()))
                        commons.Add(rec.INFODESCCODE.ToString(), TextToObject(value, fmvm.VALUETYPE));
                }
            }
        }
        /// <summary>
        /// Reads the stored common content rows for the document and builds a record for each one.
        /// Every record gets its stored CONTENTID and ISCONTENT true. Returns the row values keyed
        /// by INFODESCCODE.
        /// </summary>
        private Dictionary<string, object> GetCommonContent(DocumentDataModel docModel)
        {
            Dictionary<string, object> commons = new Dictionary<string, object>();

            // ToList materialises the query once before the loop adds to
            // docModel.CommonContentRecs.
            List<DataContentModel> commonrecs = DataSvc.GetDataAccess().GetCommonContentItems(docModel.DocumentID).ToList();
            foreach (var r in commonrecs)
            {
                DOCUMENTCOMMONCONTENT rec = new DOCUMENTCOMMONCONTENT
                {
                    CONTENTID = r.CONTENTID,
                    DOCUMENTID = r.RECDOCID,
                    INFODESCCODE = r.INFODESCCODE.GetValueOrDefault(),
                    INFOTYPECODE = r.INFOTYPECODE.GetValueOrDefault(),
                    PRIMARYCLASSIFICATION = (int)r.PRIMARYCLASSIFICATION,
                    SORTVALUE = r.SORTVALUE,
                    VALUE = r.VALUE,
                    ISDETAIL = r.ISDETAIL,
                    INPLACESUMMARY = r.INPLACESUMMARY,
                    VALUETYPE = r.VALUETYPE,
                    ISPLACETYPE = r.ISPLACETYPE,
                    ISSOURCEDETAIL = r.ISSOURCEDETAIL,
                    ISSOURCEFIELD = r.ISSOURCEFIELD,
                    SORTABLE = r.SORTABLE,
                    SORTTYPE = r.SORTTYPE,
                    TABLENAMEID = r.TABLENAMEID,
                    ISCONTENT = true,
                    LOOKUPID = null
                };


                // string.Copy needs a non-null VALUE and throws ArgumentNullException when the
                // stored value is null. The copy is what gets replaced by lookup text, while
                // rec.VALUE keeps the stored id.
                string value = string.Copy(rec.VALUE);
                if (rec.VALUETYPE == EInfoValueType.LookupIndex)
                {
                    if (long.TryParse(rec.VALUE, out long lookupId))
                    {
                        rec.LOOKUPID = lookupId;
                        value = GetLookupFieldValue(rec);
                        rec.VALUESTRING = value;
                    }
                }
                docModel.CommonContentRecs.Add(rec);
                // Unlike AddCommonItemsFromDocument, this uses Dictionary.Add without a key check,
                // so two stored rows with the same INFODESCCODE throw ArgumentException.
                commons.Add(rec.INFODESCCODE.ToString(), TextToObject(value, rec.VALUETYPE));
            }

            return commons;
        }
        /// <summary>
        /// Creates one blank record per common definition for a new document, puts each field's
        /// preset (or "") into a dictionary, and adds that dictionary as a single new row to
        /// documentCommonData.
        /// </summary>
        private void NewCommonContent(DocumentDataModel docModel, DynDataSet documentCommonData)
        {
            Dictionary<string, object> commons = new Dictionary<string, object>();

            foreach (var kvp in _TemplateLib.GetCommonDefs())
            {
                // commons starts empty and gains one key per definition, so this only skips a key
                // that GetCommonDefs yields more than once.
                if(commons.ContainsKey(kvp.Key)) continue;

                DOCUMENTCOMMONCONTENT rec = new DOCUMENTCOMMONCONTENT();

                rec.CONTENTID = -1;

                // A key that does not parse as a long is skipped entirely, giving neither a record
                // nor a row value.
                if(long.TryParse(kvp.Key, out long res))
                {
                    rec.DOCUMENTID = docModel.DocumentID;
                    rec.INFODESCCODE = res;

                    FieldModel field = _TemplateLib.GetCommonFieldModel(res);
                    rec.INFOTYPECODE = field.INFOTYPECODE;
                    rec.PRIMARYCLASSIFICATION = 0;
                    rec.SORTVALUE = "";
                    rec.VALUE = "";
                    rec.ISDETAIL = false;
                    rec.INPLACESUMMARY = field.INPLACESUMMARY;
                    rec.VALUETYPE = field.VALUETYPE;
                    rec.ISPLACETYPE = field.ISPLACETYPE;
                    rec.ISSOURCEDETAIL = field.ISSOURCEDETAIL;
                    rec.ISSOURCEFIELD = field.ISSOURCEFIELD;
                    rec.SORTABLE = field.SORTABLE;
                    rec.SORTTYPE = field.SORTTYPE;
                    rec.TABLENAMEID = field.TABLENAMEID;
                    rec.LOOKUPID = null;
                    rec.ISCONTENT = true;

                    // The record is added with VALUE "" even when a preset exists. The preset only
                    // goes into the row and reaches VALUE later through UnloadCommonContent.
                    docModel.CommonContentRecs.Add(rec);

                    string presetValue = string.Copy(rec.VALUE);
                    if(!string.IsNullOrEmpty(field.PRESETVALUE))
                    {
                        // For lookup fields with TABLENAMEID 4, a numeric preset is turned into a
                        // name from Constants.MonthLookup. The template language and the two
                        // display options read next choose the name list.
                        if (field.VALUETYPE == EInfoValueType.LookupIndex && field.TABLENAMEID == 4)
                        {
                            bool isHyp = (DataSvc.ConfigService().GetOptions().MonthNameFormat == EDateNameFormat.NoHyphen);
                            bool isAllCaps = DataSvc.ConfigService().GetOptions().ShowMonthAllCaps;

                            if (int.TryParse(field.PRESETVALUE, out int idx))
                            {
                                string[] months = Constants.MonthLookup(
                                    (ELangType)DataSvc.GetCurrentTemplate().LANGUAGE, isHyp, isAllCaps);
                                // Only indexes 0 to 12 are used. A preset of "3" gives months[3],
                                // while "15" is numeric but out of range and leaves presetValue as
                                // "".
                                if (idx >= 0 && idx < 13)
                                {
                                    presetValue = months[idx];
                                }
                            }
                            else
                            {
                                // A non-numeric preset for this lookup field is used exactly as
                                // written.
                                presetValue = field.PRESETVALUE;
                            }
                        }
                        else
                        {
                            presetValue = field.PRESETVALUE;
                        }
                        // Runs after either branch above. A Place_Country preset longer than one
                        // character is replaced by the name GetDefaultCountryName returns for it.
                        if (rec.INFOTYPECODE == InfoTypeCodes.Place_Country && field.PRESETVALUE.Length > 1)
                        {
                            presetValue = DataSvc.ConfigService().GetDefaultCountryName(presetValue);
                        }
                    }
                    // TextToObject turns the text into the object form the row column expects for
                    // the field's value type.
                    commons.Add(rec.INFODESCCODE.ToString(), TextToObject(presetValue, rec.VALUETYPE));
                }
            }
            // Add a new row to the data set with the common fields
            documentCommonData.AddNewRecord(commons);
        }
        /// <summary>
        /// Linear search comparing each record's INFODESCCODE, as a string, with the row key.
        /// Returns the first match's index, or -1 when none matches.
        /// </summary>
        private int FindCommonField(List<DOCUMENTCOMMONCONTENT> commonRecs, string fieldname)
        {
            for (int i = 0; i < commonRecs.Count; i++)
            {
                if (commonRecs[i].INFODESCCODE.ToString() == fieldname) return i;
            }
            return -1;
        }

        /// <summary>
        /// Reads the first record of CommonContent, so at least one row must exist. The index is
        /// found in docModelVM.Model.CommonContentRecs but used on docModelVM.CommonContentRecs, so
        /// both lists must hold the records in the same order. The check below only skips indexes
        /// that are -1 or past the end of the view-model list.
        /// </summary>
        internal void UnloadCommonContent(DocumentDataModelVM docModelVM)
        {
            // Get the row with the common fields
            dynamic commonRecord = docModelVM.CommonContent.Records[0];

            foreach (var kvp in _TemplateLib.GetCommonDefs())
            {
                int index = FindCommonField(docModelVM.Model.CommonContentRecs, kvp.Key);
                if (index == -1 || index + 1 > docModelVM.CommonContentRecs.Count)
                {
                    LogUtil.Log("DynCommonData: Key not found: ", kvp.Key);
                    continue;
                }

                // unloading to DOCUMENTCOMMONCONTENTVM collection
                object value = commonRecord[kvp.Key];
                // ObjectToText converts the row's object value back to text using the record's
                // value type, the reverse of TextToObject.
                string newVal = ObjectToText(value, docModelVM.CommonContentRecs[index].VALUETYPE);

                // Check if the value is a LookUpId
                if (docModelVM.CommonContentRecs[index].LOOKUPID.HasValue
                    || docModelVM.CommonContentRecs[index].VALUETYPE == EInfoValueType.LookupIndex)
                {
                    // For any record with a lookup id or lookup type, the displayed text is kept
                    // in VALUESTRING.
                    docModelVM.CommonContentRecs[index].VALUESTRING = newVal;
                }

                // Lookup-index records hand the text to UpdateLookupIndex instead of writing it
                // into VALUE, because VALUE holds the lookup id there.
                if (docModelVM.CommonContentRecs[index].VALUETYPE == EInfoValueType.LookupIndex)
                {
                    UpdateLookupIndex(newVal, docModelVM.CommonContentRecs[index]);
                }
                else
                {
                    docModelVM.CommonContentRecs[index].VALUE = newVal;
                }

                // The sort value is recomputed only when VALUE changed. A sort type of stNone
                // clears it, and any other type derives it from the new text through GetSortValue.
                if(docModelVM.CommonContentRecs[index].VALUEIsChanged)
                {
                    // Deal with Sort date, etc.
                    ESortType sType = docModelVM.CommonContentRecs[index].SORTTYPE;
                    if (sType != ESortType.stNone)
                    {
                        docModelVM.CommonContentRecs[index].SORTVALUE = GetSortValue(newVal, sType);
                    }
                    else
                    {
                        docModelVM.CommonContentRecs[index].SORTVALUE = string.Empty;
                    }
                }
                
            }
            // Accepting changes on the row and on the record collection clears their change
            // tracking, so the same edits are not seen as pending again.
            if (commonRecord.IsChanged)
            {
                commonRecord.AcceptChanges();
            }
            if (docModelVM.CommonContent.Records.IsChanged)
            {
                docModelVM.CommonContent.Records.AcceptChanges();
            }
        }
        /// <summary>
        /// Writes common values onto the document returned by GetCurrentDocument; the parameter
        /// only supplies the records. Every record starts with ISCONTENT false. Codes tied to a
        /// document column copy their text there and accept their changes. Any other record is
        /// flagged ISCONTENT only if it changed, which marks it as stored content to save.
        /// </summary>
        internal void UpdateDocumentCommonData(DocumentDataModelVM docModelVM)
        {
            DocumentDataModelVM rec = GetCurrentDocument();

            foreach (var dr in docModelVM.CommonContentRecs)
            {
                string val = dr.VALUE;
                dr.ISCONTENT = false;

                switch (dr.INFOTYPECODE)
                {
                    case InfoTypeCodes.Event_Description:
                        rec.DESCRIPTION = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Event_ID:
                        rec.USERFILEID = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Date_Year:
                    case long yearCode when yearCode == Constants.DOC_EVENT_YEAR_INFOTYPECODE || yearCode == Constants.DOC_YEAR_INFOTYPECODE:
                        rec.YEAR = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Date_Month:
                    case long monthCode when monthCode == Constants.DOC_EVENT_MONTH_INFOTYPECODE || monthCode == Constants.DOC_MONTH_INFOTYPECODE:
                        // Empty or non-numeric text clears MONTH to null, while "7" sets it to 7.
                        short res = 0;
                        if (short.TryParse(val, out res))
                            rec.MONTH = res;
                        else
                            rec.MONTH = null;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Date_Day:
                    case long dayCode when dayCode == Constants.DOC_DAY_INFOTYPECODE || dayCode == Constants.DOC_EVENT_DAY_INFOTYPECODE:
                        rec.DAY = val;
                        dr.AcceptChanges();
                        break;
                    // The check sees rec.YEAR as it stands at this point in the loop, so a year
                    // record earlier in the list blocks the date parse and a later one overwrites
                    // its result. This case calls no AcceptChanges and leaves ISCONTENT false.
                    case InfoTypeCodes.Date_DateValue:
                        {
                            // Only want to Sort this one if the YEAR field is blank
                            if(!string.IsNullOrEmpty(val) && string.IsNullOrEmpty(rec.YEAR))
                            {
                                rec.DAY = string.Empty;
                                rec.MONTH = null;
                                rec.YEAR = string.Empty;

                                if (string.IsNullOrEmpty(val)) break;

                                // Parse this thing
                                DateField dfield = new DateField(val, DataSvc.ConfigService(),
                                    DataSvc.DialogService(), false);
                                // Only the first parsed date is used to fill DAY, MONTH and YEAR.
                                if (dfield != null && dfield.Dates.Count > 0)
                                {
                                    // Only positive parts are written, so a parsed date with no
                                    // day keeps DAY as the empty string set above.
                                    if (dfield.Dates[0].Day > 0) rec.DAY = Convert.ToString(dfield.Dates[0].Day);
                                    if (dfield.Dates[0].Month > 0) rec.MONTH = (short)dfield.Dates[0].Month;
                                    if (dfield.Dates[0].Year > 0) rec.YEAR = Convert.ToString(dfield.Dates[0].Year);
                                }
                            }
                        }
                        break;
                    case InfoTypeCodes.Event_Type:
                        {
                            // Numeric columns follow one pattern: parse the text, or store null
                            // when it is empty or not a number.
                            long evRes = 0;
                            if (long.TryParse(val, out evRes))
                            {
                                rec.EVENTTYPECODE = evRes;
                            }
                            else
                            {
                                rec.EVENTTYPECODE = null;
                            }
                        }
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Event_SubID:
                        {
                            long evRes = 0;
                            if (long.TryParse(val, out evRes))
                            {
                                rec.SUBEVENTID = evRes;
                            }
                            else
                            {
                                rec.SUBEVENTID = null;
                            }
                        }
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_Date:
                        {
                            long evRes = 0;
                            if (long.TryParse(val, out evRes))
                            {
                                rec.ACCESSDATE = evRes;
                            }
                            else
                            {
                                rec.ACCESSDATE = null;
                            }
                        }
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_Remarks:
                        rec.REMARKS = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_Originality:
                        {
                            int evRes = 0;
                            if (int.TryParse(val, out evRes))
                            {
                                rec.AUTHORED = evRes;
                            }
                            else
                            {
                                rec.AUTHORED = null;
                            }
                        }
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_Self_Rating:
                        {
                            int evRes = 0;
                            if (int.TryParse(val, out evRes))
                            {
                                rec.ORIGINALITY = evRes;
                            }
                            else
                            {
                                rec.ORIGINALITY = null;
                            }
                        }
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Place_PlaceSummary:
                        rec.PLACESUMMARY = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Place_Latitude:
                        rec.PLACELATITUDE = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Place_Longitude:
                        rec.PLACELONGITUDE = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_UserField1:
                        rec.USERFIELD1 = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_UserField2:
                        rec.USERFIELD2 = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_UserRating:
                        {
                            int evRes = 0;
                            if (int.TryParse(val, out evRes))
                            {
                                // The text is parsed as an int before widening to long, so a
                                // number outside the int range stores null.
                                rec.USERRATING = Convert.ToInt64(evRes);
                            }
                            else
                            {
                                rec.USERRATING = null;
                            }
                        }
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_Online_Address:
                        rec.URL = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_Subject:
                        rec.SUBJECT = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_FilePath:
                        rec.FILEPATH = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_Informant:
                        rec.INFORMANT = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_Recipient:
                        rec.RECIPIENT = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Event_VenueName1ID:
                        {
                            long venueRes = 0;
                            if (long.TryParse(val, out venueRes))
                            {
                                rec.VENUENAME1ID = venueRes;
                            }
                            else
                            {
                                rec.VENUENAME1ID = null;
                            }
                        }
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Source_Subject2:
                        // Source_Subject and Source_Subject2 both write SUBJECT, so whichever
                        // record comes later in the list decides the value.
                        rec.SUBJECT = val;
                        dr.AcceptChanges();
                        break;
                    case InfoTypeCodes.Event_VenueName2ID:
                        {
                            long venueRes = 0;
                            if (long.TryParse(val, out venueRes))
                            {
                                rec.VENUENAME2ID = venueRes;
                            }
                            else
                            {
                                rec.VENUENAME2ID = null;
                            }
                        }
                        dr.AcceptChanges();
                        break;
                    default:
                        // common_content record updates to be collected.
                        if (dr.IsChanged) dr.ISCONTENT = true;
                        break;
                }
            }
            // The sort date is built from the final DAY, MONTH and YEAR, passing 0 when MONTH is
            // null.
            rec.SORTDATE = GetSortDate3(rec.DAY, rec.MONTH.GetValueOrDefault(), rec.YEAR);
        }

        /// <summary>
        /// Looks up the stored link for the place-format and info-type codes, treating a missing
        /// code as -1. A found link copies its LEVEL (0 when null) and PRIORITY. No link sets both
        /// to -1.
        /// </summary>
        public void GetPlaceFormatLevel(PLACEFORMATINFOTYPELINK pf)
        {
            long tid = pf.PLACEFORMATCODE.GetValueOrDefault(-1);
            long did = pf.INFOTYPECODE.GetValueOrDefault(-1);

            DataAccess.PLACEFORMATINFOTYPELINK link = DataSvc.GetDataAccess().GetPlaceTypeLinkByCodes(tid, did);
            if (link != null)
            {
                pf.LEVEL = link.LEVEL.GetValueOrDefault();
                pf.PRIORITY = link.PRIORITY;
            }
            else
            {
                pf.LEVEL = -1;
                pf.PRIORITY = -1;
            }
        }

    }
}
