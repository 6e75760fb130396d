/*
 * Builds the detail values shown for one document subject, and turns stored lookup ids into
 * display text. GetDetailContentRecs copies stored detail rows into DOCUMENTDETAILSCONTENT
 * records. GetDetailContent walks those records, resolves lookup ids through GetLookupFieldValue
 * and keys each value by its INFODESCCODE string, adding sort-date keys for date fields.
 * AddDetailItemsFromSubjDocLink builds extra records for the first layout page's fields from the
 * subject-document link's names, roles and position values, resolving lookups the same way and
 * sometimes writing the resolved text back into the link. FindDetailField finds a record in such a
 * list by the same string key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Diagnostics.CodeAnalysis;

using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.AccessSupport;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using DOCUMENTDETAILSCONTENT = Fenvalix.Models.DOCUMENTDETAILSCONTENT;
using LISTVALUELOOKUP = Fenvalix.Models.LISTVALUELOOKUP;
using PLACEPART = Fenvalix.Models.PLACEPART;


namespace Fenvalix.DataService
{
   public partial class DataContentLib
   {
      /// <summary>
      /// Given a field value, see if it is a lookup. If so, return the correct lookup text.
      /// If the value entered does not correspond to any lookup entry field, set display text to empty.
      /// </summary>
      /// <param name="detailItem"></param>
      /// <returns></returns>
      private string GetLookupFieldValue(DOCUMENTDETAILSCONTENT detailItem)
      {
         // string.Copy throws on null, so VALUE must be non-null here; the copy is what comes back
         // unchanged when no branch below replaces it.
         string strRetVal = string.Copy(detailItem.VALUE);
         // An empty value skips every lookup and comes back empty.
         if (strRetVal != "")
         {
            // TABLENAMEID picks the lookup table. A table id with no matching branch leaves the
            // raw value as the result.
            EValueLookupTable LookupID = (EValueLookupTable)detailItem.TABLENAMEID;
            // Fields whose value type is not LookupValue come back with their stored text as is.
            if (detailItem.VALUETYPE == EInfoValueType.LookupValue)
            {
               try
               {
                  // Every branch follows one pattern: parse the value as a long id, replace the
                  // text with the looked-up record's text and record the id in LOOKUPID. Text that
                  // does not parse gives an empty string and leaves LOOKUPID unchanged.
                  if (detailItem.ISPLACETYPE && LookupID == EValueLookupTable.PLACE_PART)
                  {
                     long pID;
                     if (long.TryParse(strRetVal, out pID))
                     {
                        // A place-part lookup needs both the place-type flag and the PLACE_PART
                        // table. A PLACE_PART table id without the flag falls through the other
                        // checks and keeps its raw text.
                        strRetVal = DataSvc.GetDataAccess().GetRecord<PLACEPART>(pID).PLACENAME;
                        detailItem.LOOKUPID = pID;
                     }
                     else
                        strRetVal = "";
                  }
                  else if (LookupID == EValueLookupTable.Role)
                  {
                     long rID;
                     if (long.TryParse(strRetVal, out rID))
                     {
                        // A role id of 0 gives empty text without a database call, and LOOKUPID is
                        // not set.
                        if (rID == 0)
                        {
                           strRetVal = "";
                        }
                        else
                        {
                           strRetVal = DataSvc.GetDataAccess().GetRoleByCode(rID).ROLEDESCRIPTOR;
                           detailItem.LOOKUPID = rID;
                        }
                     }
                     else
                        strRetVal = "";
                  }
                  else if (LookupID == EValueLookupTable.LOOKUPVALUE)
                  {
                     long luID;
                     if (long.TryParse(strRetVal, out luID))
                     {
                        // For example, a value "42" on the LOOKUPVALUE table returns the VALUE
                        // text of LISTVALUELOOKUP record 42 and sets LOOKUPID to 42.
                        strRetVal = DataSvc.GetDataAccess().GetRecord<LISTVALUELOOKUP>(luID).VALUE;
                        detailItem.LOOKUPID = luID;
                     }
                     else
                        strRetVal = "";
                  }
                  else if (LookupID == EValueLookupTable.MONTHS)
                  {
                     // The month-name style comes from the user options, but the current
                     // template's format type below can force full names.
                     bool full = DataSvc.ConfigService().GetOptions().MonthNameFormat == EDateNameFormat.Full;
                     bool allCaps = DataSvc.ConfigService().GetOptions().ShowMonthAllCaps;
                     // When the template format is LookupAbbrev, full stays true even if the
                     // options ask for short month names.
                     if (DataSvc.GetCurrentTemplate().FORMATTYPE == EBirthDateFieldType.LookupAbbrev)
                     {
                        full = true;
                     }
                     long luID;
                     if (long.TryParse(strRetVal, out luID))
                     {
                        ELangType lang = (ELangType)DataSvc.GetCurrentTemplate().LANGUAGE;
                        // The parsed id indexes the month table built for the template's language,
                        // name length and capitals setting, so the id must be a valid index into
                        // that table.
                        strRetVal = Fenvalix.Common.Constants.MonthLookup(lang, full, allCaps)[luID];
                        detailItem.LOOKUPID = luID;
                     }
                     else
                        strRetVal = "";
                  }
                  else if (LookupID == EValueLookupTable.NAME1)
                  {
                     long luID;
                     if (long.TryParse(strRetVal, out luID))
                     {
                        // The four NAME branches differ only in which name lookup record type
                        // supplies NAMETEXT.
                        strRetVal = DataSvc.GetDataAccess().GetRecord<NAME1LOOKUP>(luID).NAMETEXT;
                        detailItem.LOOKUPID = luID;
                     }
                     else
                        strRetVal = "";
                  }
                  else if (LookupID == EValueLookupTable.NAME2)
                  {
                     long luID;
                     if (long.TryParse(strRetVal, out luID))
                     {
                        strRetVal = DataSvc.GetDataAccess().GetRecord<NAME2LOOKUP>(luID).NAMETEXT;
                        detailItem.LOOKUPID = luID;
                     }
                     else
                        strRetVal = "";
                  }
                  else if (LookupID == EValueLookupTable.NAME3)
                  {
                     long luID;
                     if (long.TryParse(strRetVal, out luID))
                     {
                        strRetVal = DataSvc.GetDataAccess().GetRecord<NAME3LOOKUP>(luID).NAMETEXT;
                        detailItem.LOOKUPID = luID;
                     }
                     else
                        strRetVal = "";
                  }
                  else if (LookupID == EValueLookupTable.NAME4)
                  {
                     long luID;
                     if (long.TryParse(strRetVal, out luID))
                     {
                        strRetVal = DataSvc.GetDataAccess().GetRecord<NAME4LOOKUP>(luID).NAMETEXT;
                        detailItem.LOOKUPID = luID;
                     }
                     else
                        strRetVal = "";
                  }
               }
               catch (Exception ex)
               {
                  // The assignment that failed never completed, so the logged text is still the
                  // raw id that could not be resolved.
                  LogUtil.Log(string.Format("DataService.DynDetailData: Text value {0} not found in database.", strRetVal), ELogPriority.Warning);
                  LogUtil.LogException(ex);
                  // Any exception from a lookup, such as a missing record or a bad month index,
                  // gives this marker text instead of reaching the caller.
                  strRetVal = "<Err: Missing>";
               }
            }
         }
         // The detailItem argument is changed as well: each successful parse writes the id into
         // its LOOKUPID.
         return strRetVal;
      }

      /// <summary>
      /// Create detail content items from the subject document link of a document subject,
      /// adding them to the subject's detail content records and to the details dictionary.
      /// </summary>
      /// <param name="details"></param>
      /// <param name="subjDocItem"></param>
      private void AddDetailItemsFromSubjDocLink(Dictionary<string, object> details, DocumentSubjectModel subjDocItem)
      {
         // If the ACTUALNAME is not directly stored, get similar values from diff fields.
         string fieldVal = "";

         // Only the fields of the first page of the details layout are looked at. fieldVal is
         // reset for each field so values do not carry over between fields.
         foreach (FieldModelVM fld in _TemplateLib.GetDetailsLayout().Pages[0].Fields)
         {
            fieldVal = "";
            int nameIdx = 0;
            // Name slots are mapped only for fields with no role code (null or 0). nameIdx records
            // which ACTUALNAME slot supplied the value, so a resolved lookup can be written back
            // into it later.
            if (subjDocItem.Subject != null && (fld.ROLECODE == null || fld.ROLECODE == 0))
            {
               switch (subjDocItem.Subject.SUBJECTTYPE)
               {
                  // Source subjects get no name-based values, only the shared position and role
                  // values from the second switch.
                  case (int)ESubjectType.Source:
                     break;
                  case (int)ESubjectType.Person:
                     switch (fld.INFOTYPECODE)
                     {
                        // Person names take values but leave nameIdx at 0, so a Person link's name
                        // slots are never overwritten below.
                        case Constants.SUBJ_DOC_SURNAME_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME1;
                           break;
                        case Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME2;
                           break;
                        case Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME3;
                           break;
                        case Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME4;
                           break;
                     }
                     break;
                  case (int)ESubjectType.Business:
                     switch (fld.INFOTYPECODE)
                     {
                        case Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME1;
                           nameIdx = 1;
                           break;
                        case Constants.SUBJ_DOC_SURNAME_INFOTYPECODE:
                        // For a business, two type codes share the second name slot.
                        case Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME2;
                           nameIdx = 2;
                           break;
                        case Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME3;
                           nameIdx = 3;
                           break;
                        case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                           // Only these two description codes read the fourth name slot for a
                           // business; any other field with this type code reads the first slot.
                           if (fld.INFODESCCODE == 50923311288518178L ||
                              fld.INFODESCCODE == 80465058912122584L)
                           {
                              fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME4;
                              nameIdx = 4;
                           }
                           else
                           {
                              fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME1;
                              nameIdx = 1;
                           }
                           break;
                     }
                     break;
                  case (int)ESubjectType.Building:
                     switch (fld.INFOTYPECODE)
                     {
                        case Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE:
                        case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                        case Constants.SUBJ_DOC_PLACE_HABITATION_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME1;
                           nameIdx = 1;
                           break;
                        case Constants.SUBJ_DOC_HOUSENUM_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME2;
                           nameIdx = 2;
                           break;
                        case Constants.SUBJ_DOC_STREET_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME3;
                           nameIdx = 3;
                           break;
                        case Constants.SUBJ_DOC_FORMERLY_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME4;
                           nameIdx = 4;
                           break;
                     }
                     break;
                  case (int)ESubjectType.Ship:
                     switch (fld.INFOTYPECODE)
                     {
                        case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                        case Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME1;
                           nameIdx = 1;
                           break;
                        case Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME2;
                           nameIdx = 2;
                           break;
                        case Constants.SUBJ_DOC_SHIPCALLSIGN_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME3;
                           nameIdx = 3;
                           break;
                        case Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME4;
                           nameIdx = 4;
                           break;
                     }
                     break;
                  case (int)ESubjectType.EventIndex:
                     switch (fld.INFOTYPECODE)
                     {
                        case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                        case Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME1;
                           nameIdx = 1;
                           break;
                        case Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME2;
                           nameIdx = 2;
                           break;
                        case Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME3;
                           nameIdx = 3;
                           break;
                        case Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE:
                           fieldVal = subjDocItem.SUBJDOCLINK.ACTUALNAME4;
                           nameIdx = 4;
                           break;
                     }
                     break;
               }
            }

            // This switch runs whether or not a Subject is set, and for a field whose type code
            // matches it replaces any name value chosen above.
            switch (fld.INFOTYPECODE)
            {
               case Constants.SUBJ_DOC_PRINCIPAL_INFOTYPECODE:
                  fieldVal = subjDocItem.SUBJDOCLINK.ISPRINCIPALSUBJECT ? "1" : "0";
                  break;
               case Constants.SUBJ_DOC_ROLE_INFOTYPECODE:
                  fieldVal = subjDocItem.SUBJDOCLINK.ROLECODE != null ? subjDocItem.SUBJDOCLINK.ROLECODE.ToString() : "";
                  break;
               case Constants.SUBJ_DOC_RELATION_INFOTYPECODE:
                  // With two or more role columns on the layout page, the relation field shows the
                  // second role code; otherwise it reuses the first role code.
                  if (_TemplateLib.GetDetailsLayout().Pages[0].RoleCount >= 2)
                     fieldVal = subjDocItem.SUBJDOCLINK.ROLECODE2 != null ? subjDocItem.SUBJDOCLINK.ROLECODE2.ToString() : "";
                  else
                     fieldVal = subjDocItem.SUBJDOCLINK.ROLECODE != null ? subjDocItem.SUBJDOCLINK.ROLECODE.ToString() : "";
                  break;
               case Constants.SUBJ_DOC_PAGE_INFOTYPECODE:
                  fieldVal = subjDocItem.SUBJDOCLINK.PAGE;
                  break;
               case Constants.SUBJ_DOC_LINE_INFOTYPECODE:
                  fieldVal = subjDocItem.SUBJDOCLINK.LINE;
                  break;
               case Constants.SUBJ_DOC_COLUMN_INFOTYPECODE:
                  fieldVal = subjDocItem.SUBJDOCLINK.COLNUMBER;
                  break;
            }

            // Fields that produced no text (null or empty) get no record and no dictionary entry.
            if (!string.IsNullOrEmpty(fieldVal))
            {
               // The new record takes its flags and types from the layout field. CONTENTID -1 sets
               // it apart from records loaded from storage, which carry their stored id.
               DOCUMENTDETAILSCONTENT tgtDetailItem = new DOCUMENTDETAILSCONTENT()
               {
                  CONTENTID = -1,
                  SUBJECTDOCUMENTID = subjDocItem.SUBJDOCLINK.SUBJECTDOCUMENTID,
                  INFODESCCODE = fld.INFODESCCODE,
                  INFOTYPECODE = fld.INFOTYPECODE,
                  PRIMARYCLASSIFICATION = 0,
                  SORTVALUE = "",
                  VALUE = fieldVal,
                  SUBJECTTYPE = subjDocItem.Subject.SUBJECTTYPE,
                  ISDETAIL = fld.ISDETAIL,
                  INPLACESUMMARY = fld.INPLACESUMMARY,
                  VALUETYPE = fld.VALUETYPE,
                  ISPLACETYPE = fld.ISPLACETYPE,
                  ISSOURCEDETAIL = fld.ISSOURCEDETAIL,
                  ISSOURCEFIELD = fld.ISSOURCEFIELD,
                  SORTABLE = fld.SORTABLE,
                  SORTTYPE = fld.SORTTYPE,
                  ROLECODE = fld.ROLECODE,
                  TABLENAMEID = fld.TABLENAMEID
               };
               // Lookup the field value from the appropriate lookup table.
               long lookupId;
               // A lookup-typed value that does not parse as a long is kept as raw text.
               // VALUESTRING and LOOKUPID are then left unset.
               if ((tgtDetailItem.VALUETYPE == EInfoValueType.LookupValue) &&
                  long.TryParse(tgtDetailItem.VALUE, out lookupId))
               {
                  tgtDetailItem.LOOKUPID = lookupId;
                  // GetLookupFieldValue parses the value again and sets LOOKUPID itself, so this
                  // gives the display text or the error marker.
                  fieldVal = GetLookupFieldValue(tgtDetailItem);
                  tgtDetailItem.VALUESTRING = fieldVal;
                  // Only subject types numbered above Person write the resolved text back into
                  // their name slot, so a Person link keeps the raw stored name, while a business,
                  // building, ship or artifact name slot that held a lookup id ends up holding its
                  // display text.
                  if (tgtDetailItem.SUBJECTTYPE > (long)ESubjectType.Person && nameIdx > 0)
                  {
                     switch (nameIdx)
                     {
                        case 1:
                           subjDocItem.SUBJDOCLINK.ACTUALNAME1 = fieldVal;
                           break;
                        case 2:
                           subjDocItem.SUBJDOCLINK.ACTUALNAME2 = fieldVal;
                           break;
                        case 3:
                           subjDocItem.SUBJDOCLINK.ACTUALNAME3 = fieldVal;
                           break;
                        case 4:
                           subjDocItem.SUBJDOCLINK.ACTUALNAME4 = fieldVal;
                           break;
                     }
                  }
               }
               // The record is added to the subject's list even when its key turns out to be a
               // duplicate below.
               subjDocItem.DetailContentRecs.Add(tgtDetailItem);
               // Keys are the description code as a string. For a duplicate code, the first value
               // stays and later ones are only logged.
               if (!details.ContainsKey(tgtDetailItem.INFODESCCODE.ToString()))
               {
                  details.Add(tgtDetailItem.INFODESCCODE.ToString(), TextToObject(fieldVal, fld.VALUETYPE));
               }
               else
               {
                  LogUtil.Log(string.Format("DynDetailsData.AddDetailItemsFromSubjDocLink key already existed: {0}", tgtDetailItem.INFODESCCODE.ToString()), ELogPriority.Error);
               }
            }
         }
      }
      /// <summary>
      /// Copies the stored detail rows for one subject-document id into new DOCUMENTDETAILSCONTENT
      /// records. They are appended to the given list, or to a new one when none is passed, and
      /// that list is returned. Nothing is removed, so a list that already holds these rows gets
      /// them a second time. Lookup text is not resolved here; LOOKUPID starts null and VALUESTRING
      /// empty until a caller such as GetDetailContent fills them.
      /// </summary>
      internal List<DOCUMENTDETAILSCONTENT> GetDetailContentRecs(long subjDocID, List<DOCUMENTDETAILSCONTENT> detailsContentRecs = null)
      {
         if (detailsContentRecs == null)
         {
            detailsContentRecs = new List<DOCUMENTDETAILSCONTENT>();
         }

         // INFODESCCODE and INFOTYPECODE are nullable on the stored row and become 0 when missing.
         foreach (DataContentModel detail in DataSvc.GetDataAccess().GetDetailContentItems(subjDocID))
         {
            DOCUMENTDETAILSCONTENT dDC;
            dDC = new DOCUMENTDETAILSCONTENT()
            {
               CONTENTID = detail.CONTENTID,
               SUBJECTDOCUMENTID = detail.RECDOCID,
               INFODESCCODE = detail.INFODESCCODE ?? 0,
               INFOTYPECODE = detail.INFOTYPECODE ?? 0,
               PRIMARYCLASSIFICATION = (int)detail.PRIMARYCLASSIFICATION,
               SORTVALUE = detail.SORTVALUE,
               VALUE = detail.VALUE,
               SUBJECTTYPE = detail.SUBJECTTYPE,
               ISDETAIL = detail.ISDETAIL,
               INPLACESUMMARY = detail.INPLACESUMMARY,
               VALUETYPE = detail.VALUETYPE,
               ISPLACETYPE = detail.ISPLACETYPE,
               ISSOURCEDETAIL = detail.ISSOURCEDETAIL,
               ISSOURCEFIELD = detail.ISSOURCEFIELD,
               SORTABLE = detail.SORTABLE,
               SORTTYPE = detail.SORTTYPE,
               TABLENAMEID = detail.TABLENAMEID,
               ROLECODE = detail.ROLECODE,
               LOOKUPID = null,
               VALUESTRING = "",
               ISCONTENT = true
            };
            // ISCONTENT is set to true on each copied row; records built by
            // AddDetailItemsFromSubjDocLink never set it.
            detailsContentRecs.Add(dDC);
         }

         return detailsContentRecs;
      }

      /// <summary>
      /// Build a Dictionary of Detail Info values from the document subject detail info
      /// </summary>
      /// <param name="subjDocItem"></param>
      /// <returns></returns>
      private Dictionary<string, object> GetDetailContent(DocumentSubjectModel subjDocItem)
      {
         // If the database is not ready, this empty dictionary is returned and the subject's
         // record list is left unchanged.
         Dictionary<string, object> dict = new Dictionary<string, object>();

         // Always add detail items for attached document info.
         if (DataSvc.FenvalixDBReady())
         {
            // The loaded rows are appended to the subject's own list, so the loop below works
            // through every record in that list, including any that were already there.
            GetDetailContentRecs(subjDocItem.SUBJDOCLINK.SUBJECTDOCUMENTID, subjDocItem.DetailContentRecs);
            foreach (DOCUMENTDETAILSCONTENT detail in subjDocItem.DetailContentRecs)
            {
               // fieldVal starts as the raw value and changes only when a lookup id parses, the
               // same rule AddDetailItemsFromSubjDocLink uses.
               string fieldVal = string.Copy(detail.VALUE);
               long lookupID;
               // Lookup the field value from the appropriate lookup table.
               if ((detail.VALUETYPE == EInfoValueType.LookupValue) &&
                  long.TryParse(detail.VALUE, out lookupID))
               {
                  detail.LOOKUPID = lookupID;
                  // GetLookupFieldValue writes the id into LOOKUPID again and returns the display
                  // text, or the error marker if the lookup failed.
                  fieldVal = GetLookupFieldValue(detail);
                  detail.VALUESTRING = fieldVal;
               }
               // Both Add calls here throw on a duplicate key, and the catch below decides whether
               // that error goes on to the caller.
               try
               {
                  dict.Add(detail.INFODESCCODE.ToString(), TextToObject(fieldVal, detail.VALUETYPE));
                  // Sort-date keys are built from the raw stored VALUE, not from the resolved
                  // display text.
                  if (detail.SORTTYPE == ESortType.Birthdate)
                  {
                     switch (detail.INFOTYPECODE)
                     {
                        case Constants.SUBJ_DOC_BIRTHDATE_INFOTYPECODE:
                           dict.Add("BIRTHDATESORTVALUE", GetSortDate(detail.VALUE));
                           break;
                        // Three date types share the EVENTDATESORTVALUE key, so when more than one
                        // is present only the first gets stored. The later Add fails, but its
                        // description key is already in the dictionary, so the catch below ignores
                        // it.
                        case Constants.DOC_EVENT_DATE_INFOTYPECODE:
                        case Constants.SUBJ_DOC_BURIALDATE_INFOTYPECODE:
                        case Constants.SUBJ_DOC_ENUMDATE_INFOTYPECODE:
                           dict.Add("EVENTDATESORTVALUE", GetSortDate(detail.VALUE));
                           break;
                        case Constants.SUBJ_DOC_DEATHDATE_INFOTYPECODE:
                           dict.Add("DEATHDATESORTVALUE", GetSortDate(detail.VALUE));
                           break;
                     }
                  }
               }
               catch (Exception ex)
               {
                  // The error is thrown again only when the field's own key is still missing. A
                  // failure after that key was added, such as a duplicate sort-date key, is
                  // ignored, and for a duplicate description code the first value is kept.
                  if (!dict.ContainsKey(detail.INFODESCCODE.ToString()))
                  {
                     throw ex;
                  }
               }
            }
         }

         return dict;
      }
      /// <summary>
      /// Find a specified detail field within a grid detail list
      /// </summary>
      /// <param name="detailsRecs"></param>
      /// <param name="fieldname"></param>
      /// <returns></returns>
      private int FindDetailField(List<DOCUMENTDETAILSCONTENT> detailsRecs, string fieldname)
      {
         // Linear search that returns the index of the first match, so with duplicate codes the
         // later ones are never found.
         for (int i = 0; i < detailsRecs.Count; i++)
         {
            // Matching uses the code's decimal string, so a fieldname of "1234" matches code 1234
            // but "01234" does not, and no match returns -1.
            if (detailsRecs[i].INFODESCCODE.ToString() == fieldname)
            {
               return i;
            }
         }
         return -1;
      }
   }
}
