/********************* DataContentLib/ UnloadDetailContent ************************\
*   Set values from the form to fields of the Detail tables.                       *
*   Get values for fields from the Detail tables and put in form.                   *
*********************************************************************************/
using System;
using System.Collections.Generic;
using System.Linq;
using Fenvalix.DataAccess;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.AccessSupport;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// Copies each detail field of the record into the matching form item, using the field list
        /// from the template. Each value is turned into text by its value type. Index-type items
        /// are resolved to a lookup id through UpdateDetailLookups, and other types keep the text
        /// as VALUE. A sort value is then computed and stored either on the record or on the item,
        /// depending on the info type code.
        /// </summary>
        private void UnloadDetailContent(DocumentSubjectModelVM subjDocModelVM, dynamic detailRec, ESubjectType subjType)
        {
            // Map the fields of detailRec to the VM items by type.
            foreach (var subjFieldKeyValue in _TemplateLib.GetDetailDefs())   // KeyValuePair<string, object>
            {
                string key = subjFieldKeyValue.Key;
                // SUBJECTID is never mapped onto a form item.
                if (key == "SUBJECTID") continue;

                if(subjDocModelVM.SUBJDOCLINK.DOCUMENTID == 21)
                {
                    LogUtil.Log("Month item");
                }

                // FindDetailField searches the model's list, but the returned index is used on the
                // VM's list below. The range check skips keys that are not found (-1) and any
                // index past the end of the VM list. For example, index 5 with Count 5 gives 6 >
                // 5, so the field is skipped.
                int index = FindDetailField(subjDocModelVM.Model.DetailContentRecs, key);
                if (index == -1 || index + 1 > subjDocModelVM.DetailContentRecs.Count)
                {
                    LogUtil.Log("DynDetailData: Key not found: ", subjFieldKeyValue.Key);
                    continue;
                }

                dynamic obj2 = detailRec[key];
                // The record's column is read dynamically by key and turned into text according to
                // the item's VALUETYPE.
                string fieldValue = ObjectToText(obj2, subjDocModelVM.DetailContentRecs[index].VALUETYPE);
                // The info type code is read before any update and later decides where the sort
                // value is stored.
                var code = subjDocModelVM.DetailContentRecs[index].INFOTYPECODE;
                // VALUESTRING always keeps the display text, even for index types whose VALUE
                // becomes an id string.
                subjDocModelVM.DetailContentRecs[index].VALUESTRING = fieldValue;
                if (subjDocModelVM.DetailContentRecs[index].VALUETYPE == EInfoValueType.InfoTypeIndex)
                {
                    UpdateDetailLookups(fieldValue, subjDocModelVM.DetailContentRecs[index], subjType);
                }
                else
                    subjDocModelVM.DetailContentRecs[index].VALUE = fieldValue;

                // The sort value is built from VALUE, which for index types is the resolved id
                // string rather than the display text.
                ESortType sortType = subjDocModelVM.DetailContentRecs[index].SORTTYPE;
                if (subjDocModelVM.DetailContentRecs[index].VALUEIsChanged || sortType == ESortType.DateSort)               // Only if the value has changed, or it's a date sort value.
                {
                    // Birth and death dates have their own record columns. Event, entry and
                    // reported dates all share EVENTDATESORTVALUE, so the last of them processed
                    // in this loop is the one kept. Every other code stores its sort value on the
                    // item.
                    if (code == TemplateLibStatic.BIRTHDATEInfoTypeCode)
                        detailRec["BIRTHDATESORTVALUE"] = GetSortValue(subjDocModelVM.DetailContentRecs[index].VALUE, sortType);
                    else if (code == TemplateLibStatic.DEATHDATEInfoTypeCode)
                        detailRec["DEATHDATESORTVALUE"] = GetSortValue(subjDocModelVM.DetailContentRecs[index].VALUE, sortType);
                    else if (code == TemplateLibStatic.EVENTDATEInfoTypeCode || code == TemplateLibStatic.ENTRYDATEInfoTypeCode || code == TemplateLibStatic.REPORTEDDATEInfoTypeCode)
                        detailRec["EVENTDATESORTVALUE"] = GetSortValue(subjDocModelVM.DetailContentRecs[index].VALUE, sortType);
                    else
                        subjDocModelVM.DetailContentRecs[index].SORTVALUE = GetSortValue(subjDocModelVM.DetailContentRecs[index].VALUE, sortType);
                }
            }

            // This runs once after the loop, so every sort-value write made to the record above is
            // covered by a single AcceptChanges call.
            if (detailRec.IsChanged)  
                detailRec.AcceptChanges();   
        }  //End void UnloadDetailContent

        // common code for place holders in documents and places
        private void UpdateSubjDocLinkData(DOCUMENTDETAILSCONTENTVM contentItem, DocumentSubjectModelVM subjDocModelVM)
        {
            // Copies one content item's value into the subject-document link after
            // UnloadDetailContent has filled it. VALUE carries the lookup id for index-type items
            // and the plain text otherwise, while VALUESTRING always holds the display text. The
            // first part runs only for items without a role code and, by subject type and info
            // type code, picks one of the ACTUALNAME1 to ACTUALNAME4 slots. Matched items get
            // ISCONTENT false, and unmatched ones are marked as content. The second switch then
            // handles line, page, column, principal flag and role for every item.
            string fieldValue = contentItem.VALUE;    // updated in UnloadDetailsContent, the value is the lookup id.
            string valueString = contentItem.VALUESTRING;   // the text string for display. 
            long? lookupId = contentItem.LOOKUPID;
            // A null ROLECODE and a zero ROLECODE are treated alike, as an item with no role. Any
            // other code skips the name mapping and marks the item as content in the else branch
            // below.
            if (contentItem.ROLECODE == null || contentItem.ROLECODE == 0) 
            {
                // SUBJECTTYPE is stored as an int, so each case casts the ESubjectType member to
                // int for the comparison.
                switch (subjDocModelVM.Subject.SUBJECTTYPE)
                {
                    // For a person, surname, given name, prefix and suffix fill slots 1 to 4 in
                    // that order. Every other info type stays as content.
                    case (int)ESubjectType.Person:  
                        switch (contentItem.INFOTYPECODE)  // Look for specific index: type
                        {
                            case Constants.SUBJ_DOC_SURNAME_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME1 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME2 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME3 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME4 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            default:
                                contentItem.ISCONTENT = true; // should generally be the case.
                                break;
                        }
                        break;

                    // For a cluster, surname and owner name both write ACTUALNAME2, so if both
                    // items are present, the one processed later leaves its value there.
                    case (int)ESubjectType.Cluster:  
                        switch (contentItem.INFOTYPECODE)  // Look for specific index: type
                        {
                            case Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME1 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_SURNAME_INFOTYPECODE:
                            case Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME2 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME3 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                                // Only the two listed INFODESCCODE values send the combined name
                                // code to ACTUALNAME4. Any other description code puts it in
                                // ACTUALNAME1, and both paths clear ISCONTENT.
                                if (contentItem.INFODESCCODE == 50923311288518178L ||
                                    contentItem.INFODESCCODE == 80465058912122584L)

                                    subjDocModelVM.SUBJDOCLINK.ACTUALNAME4 = fieldValue;
                                else
                                    subjDocModelVM.SUBJDOCLINK.ACTUALNAME1 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            default:
                                contentItem.ISCONTENT = true;
                                break;
                        }
                        break;

                    // For a building, three different name-like codes all land in ACTUALNAME1,
                    // while house number, street and the former name take slots 2, 3 and 4.
                    case (int)ESubjectType.Building:  
                        switch (contentItem.INFOTYPECODE)  // Look for specific index: type
                        {
                            case Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE:
                            case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                            case Constants.SUBJ_DOC_PLACE_HABITATION_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME1 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_HOUSENUM_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME2 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_STREET_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME3 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_FORMERLY_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME4 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            default:
                                contentItem.ISCONTENT = true;
                                break;
                        }
                        break;

                    // The Note subject type fills its four slots from the ship-related codes. The
                    // combined name code and the ship name code share ACTUALNAME1.
                    case (int)ESubjectType.Note:  
                        switch (contentItem.INFOTYPECODE)  // Look for specific index: type
                        {
                            case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                            case Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME1 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME2 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_SHIPCALLSIGN_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME3 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME4 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            default:
                                contentItem.ISCONTENT = true;
                                break;
                        }
                        break;

                    // The Artifact subject type maps its name, maker, original owner and current
                    // owner to slots 1 to 4. The combined name code also goes to slot 1.
                    case (int)ESubjectType.Artifact:
                        switch (contentItem.INFOTYPECODE)  // Look for specific index: type
                        {
                            case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                            case Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME1 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME2 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME3 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            case Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE:
                                subjDocModelVM.SUBJDOCLINK.ACTUALNAME4 = fieldValue;
                                contentItem.ISCONTENT = false;
                                break;
                            default:
                                contentItem.ISCONTENT = true;
                                break;
                        }
                        break;

                    // Document and unlisted subject types write no name slot and leave ISCONTENT
                    // at whatever value the item already had.
                    case (int)ESubjectType.Document:
                        break;

                    default:
                        break;
                }
            }
            else
                contentItem.ISCONTENT = true;  // Person roles.

            // non-subject fields parts: 
            switch (contentItem.INFOTYPECODE){

                // This switch runs for every item, role items included, so line, page, column and
                // principal-flag items end with ISCONTENT false even when the first part set it
                // true.
                case TemplateLibStatic.ATSLINEINFOTYPECODE:
                    subjDocModelVM.SUBJDOCLINK.LINE = fieldValue;
                    contentItem.ISCONTENT = false;
                    break;
                case TemplateLibStatic.ATSPAGEINFOTYPECODE:
                    subjDocModelVM.SUBJDOCLINK.PAGE = fieldValue;
                    contentItem.ISCONTENT = false;
                    break;

                case TemplateLibStatic.DOCCOLPGEINFOTYPECODE:
                    subjDocModelVM.SUBJDOCLINK.COLNUMBER = fieldValue;
                    contentItem.ISCONTENT = false;
                    break;

                case TemplateLibStatic.NAMEUNIQUEInfoTypeCode:
                    // Only the exact string "1" marks the principal subject. Null, empty, "0" or
                    // any other text gives false.
                    subjDocModelVM.SUBJDOCLINK.ISPRINCIPALSUBJECT = (fieldValue == "1")? true: false;
                    contentItem.ISCONTENT = false;
                    break;
                case TemplateLibStatic.ROLEINFOTYPECODE:
                    // Role values are copied only for items without their own role code. An item
                    // with a role code keeps ISCONTENT true from the first part.
                    if (contentItem.ROLECODE == null || contentItem.ROLECODE == 0)
                    {
                        // The role count is read from the first layout page, so the layout must
                        // have at least one page. With two or more role sets the lookup id goes to
                        // ROLECODE2, otherwise to ROLECODE. In both cases the display text goes to
                        // ROLE.
                        if (_TemplateLib.GetDetailsLayout().Pages[0].RoleCount >= 2)       // Normally TWO data role sets are used.
                        {
                            subjDocModelVM.ROLE = valueString;
                            subjDocModelVM.SUBJDOCLINK.ROLECODE2 = lookupId;
                            contentItem.ISCONTENT = false;
                        }
                        else
                        {
                            subjDocModelVM.ROLE = valueString;
                            subjDocModelVM.SUBJDOCLINK.ROLECODE = lookupId;
                            contentItem.ISCONTENT = false;
                        }
                    }
                    break;
                case TemplateLibStatic.PERSONANCESTRALINFOTYPECODE:
                    // The ancestral-person code always writes ROLECODE, whatever the layout's role
                    // count, and it likewise needs an item with no role code.
                    if (contentItem.ROLECODE == null || contentItem.ROLECODE == 0)
                    {
                        subjDocModelVM.ROLE = valueString;
                        subjDocModelVM.SUBJDOCLINK.ROLECODE = lookupId;
                        contentItem.ISCONTENT = false;
                    }
                    break;

                default:
                    break;

            } //end switch (contentItem.INFOTYPECODE)
            
        }  //end void UpdateSubjDocLinkData(DOCUMENTDETAILSCONTENTVM contentItem)

        /********************* UpdateDetailLookups ************************\
        *   Get the LOOKUPCATEGORIES TABLENAME and set the VALUETYPE field. * 
        *********************************************************************/
        private void UpdateDetailLookups(string fieldValue, DOCUMENTDETAILSCONTENTVM contentItem, ESubjectType subjType)
        {
            // Resolves the text of an index-type item to a row id in the lookup table named by
            // TABLENAMEID. On success it stores the id both in LOOKUPID and, as a string, in
            // VALUE. For every table except MONTH, empty text or a failed resolve sets VALUE to ""
            // and LOOKUPID to null. Items with TABLENAMEID zero or below are left unchanged.
            if (contentItem.TABLENAMEID > 0 && contentItem.VALUETYPE == EInfoValueType.InfoTypeIndex) 
            {
                // Nothing to do if there is no value and no lookup id.
                if (fieldValue == "" && contentItem.LOOKUPID == null) return;

                // The marker text is compared case-insensitively. If it matches, the item keeps
                // its previous VALUE and LOOKUPID untouched.
                if (string.Compare(fieldValue, "<Err:Missing>", true) != 0)
                {
                    // TABLENAMEID is cast directly to the enum, so a number with no matching
                    // branch below ends at the exception at the bottom.
                    EValueLookupTable tableName = (EValueLookupTable)contentItem.TABLENAMEID;

                    // LOCATIONS is handled only for place-type items. A LOCATIONS item without
                    // ISPLACETYPE matches none of the later branches and reaches the exception.
                    if (contentItem.ISPLACETYPE &&tableName == EValueLookupTable.LOCATIONS)
                    {
                        long? lookupId = null;
                        if (!string.IsNullOrEmpty(fieldValue))
                            lookupId = SavePlacePart(fieldValue, contentItem.INFOTYPECODE);

                        if (lookupId != null)
                        {
                            contentItem.LOOKUPID = lookupId;
                            contentItem.VALUE = (lookupId).ToString();
                        }
                        else
                        {
                            contentItem.VALUE = "";                //just set it, as empty. Relational database allows an empty place name.
                            contentItem.LOOKUPID = null;
                        }
                    }
                    else if (tableName == EValueLookupTable.PERSONROLE)
                    {
                        long? lookupId = null;
                        if (!string.IsNullOrEmpty(fieldValue))
                            lookupId = SaveRole(fieldValue, contentItem.INFOTYPECODE, false);

                        if (lookupId != null)
                        {
                            contentItem.LOOKUPID = lookupId;
                            contentItem.VALUE = (lookupId).ToString();
                        }
                        else
                        {
                            contentItem.VALUE = "";                //just set it, as empty.
                            contentItem.LOOKUPID = null;
                        }
                    }
                    else if (tableName == EValueLookupTable.LISTCATEGORYVALUES)
                    {
                        long? lookupId = null;
                        if (!string.IsNullOrEmpty(fieldValue))
                            lookupId = SaveListValue(fieldValue, contentItem.INFOTYPECODE);

                        if (lookupId != null)
                        {
                            contentItem.LOOKUPID = lookupId;
                            contentItem.VALUE = (lookupId).ToString();
                        }
                        else
                        {
                            contentItem.VALUE = "";                //just set it, as empty.
                            contentItem.LOOKUPID = null;
                        }
                    }
                    else if (tableName == EValueLookupTable.MONTH)
                    {
                        // Month names are used when the configured month format is the default.
                        // RTF templates force names regardless, and the all-caps option only
                        // shapes the first list.
                        bool isMonthNames = DataSvc.ConfigService().GetOptions().MonthNameFormat == EDateNameFormat.Default ? true : false;
                        bool isAllCaps = DataSvc.ConfigService().GetOptions().ShowMonthAllCaps;
                        if (DataSvc.GetCurrentTemplate().FORMATTYPE == EFormatType.Rtf)
                            isMonthNames = true; // always names.

                        ELangType langCode = (ELangType)DataSvc.GetCurrentTemplate().LANGUAGE;
                      
                        // The lookup array is indexed by month, and both loops read entries 0 to
                        // 12, so it must hold at least 13 entries. The matched index itself
                        // becomes the lookup id.
                        string[] monthList = Constants.MonthLookup(
                                                langCode,
                                                isMonthNames, isAllCaps);
                        // LOOKUPID is reset to 0 on each pass, so after a full loop with no match
                        // it is 0. For example, text equal to entry 3 ignoring case stops the loop
                        // with LOOKUPID 3 and VALUE "3". On a miss, VALUE keeps the text set by
                        // the caller.
                        for (int i = 0; i < 13; i++)
                        {
                            contentItem.LOOKUPID = 0;
                            if (string.Compare(fieldValue, monthList[i], true) == 0)
                            {
                                contentItem.LOOKUPID = i;
                                contentItem.VALUE = i.ToString();
                                break;
                            }
                        }
                        // Empty text never tries the second list, so it keeps whatever the first
                        // pass left: 0 or the index it matched.
                        if (!string.IsNullOrEmpty(fieldValue))
                        {
                            // A zero id, whether from a miss or from a match at entry 0, retries
                            // with the opposite form, names or otherwise, without all caps. Text
                            // typed in the other form can therefore still resolve to its month
                            // index.
                            if (contentItem.LOOKUPID == 0)  // try the other list
                            {
                                monthList = Constants.MonthLookup(langCode, !isMonthNames, false);
                                for (int i = 0; i < 13; i++)
                                {
                                    contentItem.LOOKUPID = 0;
                                    if (string.Compare(fieldValue, monthList[i], true) == 0)
                                    {
                                        contentItem.LOOKUPID = i;
                                        contentItem.VALUE = i.ToString();
                                        break;
                                    }
                                }
                            }
                        }
                        
                    }
                    else if (tableName == EValueLookupTable.NAMEINDEX)
                    {
                        // The NAMEINDEX branch and the three list-value branches below all call
                        // NameIndexIsChanging with the subject type and list numbers 1 to 4 in
                        // order. The id comes back through the ref argument and stays null when
                        // nothing is set.
                        long? lookupId = null;
                        if (!string.IsNullOrEmpty(fieldValue))
                            NameIndexIsChanging(fieldValue, (int)subjType, 1, ref lookupId);

                        if (lookupId != null)
                        {
                            contentItem.LOOKUPID = lookupId;
                            contentItem.VALUE = (lookupId).ToString();
                        }
                        else
                        {
                            contentItem.VALUE = "";                //just set it, as empty.
                            contentItem.LOOKUPID = null;
                        }
                    }
                    else if (tableName == EValueLookupTable.NAMEINDEXLISTVALUE1) 
                    {
                        // Here list number 2 is passed. default(long?) is null, so this starts
                        // exactly like the other branches.
                        long? lookupId = default(long?);
                        if (!string.IsNullOrEmpty(fieldValue))
                            NameIndexIsChanging(fieldValue, (int)subjType, 2, ref lookupId);

                        if (lookupId != null)
                        {
                            contentItem.LOOKUPID = lookupId;
                            contentItem.VALUE = (lookupId).ToString();
                        }
                        else
                        {
                            contentItem.VALUE = "";                //just set it, as empty.
                            contentItem.LOOKUPID = null;
                        }
                    }
                    else if (tableName == EValueLookupTable.NAMEINDEXLISTVALUE2)
                    {
                        // List number 3 is passed, with the same clear-on-null result as the
                        // branches above.
                        long? lookupId = null;  
                        if (!string.IsNullOrEmpty(fieldValue))
                            NameIndexIsChanging(fieldValue, (int)subjType, 3, ref lookupId);

                        if (lookupId != null)
                        {
                            contentItem.LOOKUPID = lookupId;
                            contentItem.VALUE = (lookupId).ToString();
                        }
                        else
                        {
                            contentItem.VALUE = "";                
                            contentItem.LOOKUPID = null;
                        }
                    }
                    else if (tableName == EValueLookupTable.NAMEINDEXLISTVALUE3)
                    {
                        // List number 4 is passed, and empty text skips the call, so the id stays
                        // null and the item is cleared.
                        long? lookupId = null;  
                        if (!string.IsNullOrEmpty(fieldValue))
                            NameIndexIsChanging(fieldValue, (int)subjType, 4, ref lookupId);

                        if (lookupId != null)
                        {
                            contentItem.LOOKUPID = lookupId;
                            contentItem.VALUE = (lookupId).ToString();
                        }
                        else
                        {
                            contentItem.VALUE = "";                
                            contentItem.LOOKUPID = null;
                        }
                    }
                    else
                        throw new Exception("Attempting to process unknown lookup type when updating detail lookups.");
                }
            }
        }
    }
}
