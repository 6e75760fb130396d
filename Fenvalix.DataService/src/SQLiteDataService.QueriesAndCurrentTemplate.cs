/*
 * Builds a comma-separated place summary from a document's common content. For each of six place
 * levels it keeps the non-empty list value with the lowest priority number, and a partial variant
 * does the same over a chosen range of levels. Most other members pass straight through to
 * DataContentLib, TemplateLib or _SQLiteDataAccess. Several of them first check FenvalixDBReady
 * and only log the database path when it fails. Most document and source list queries turn a null
 * result into an empty list, and AddSupplementalData derives an age and four display columns for
 * each listed document.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Dynamic;
using System.Linq;
using System.Text;
using DevExpress.Mvvm.UI.Interactivity;
using DevExpress.XtraPrinting;
using Fenvalix.Common;
using Fenvalix.Models;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using NavTreeModelItem = Fenvalix.Common.NavTreeModel;
using Newtonsoft.Json.Serialization;
using Newtonsoft.Json;
using EVENTTYPELOOKUP = Fenvalix.Models.EVENTTYPELOOKUP;
using INFORMATIONTYPE = Fenvalix.Models.INFORMATIONTYPE;
using LISTVALUELOOKUP = Fenvalix.Models.LISTVALUELOOKUP;
using ROLELOOKUP = Fenvalix.Models.ROLELOOKUP;
using PLACEFORMATINFOTYPELINK = Fenvalix.Models.PLACEFORMATINFOTYPELINK;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Rebuilds PLACESUMMARY and AdmnPlaceList from the document's common content records. A
        /// positive PLACESUMMARYLOCKED value leaves both untouched.
        /// </summary>
        public void UpdatePlaceSummary(DocumentDataModelVM docModelVM)
        {
            if (docModelVM.PLACESUMMARYLOCKED > 0)
            {
                return; //place summary has been locked by user - don't update
            }
            TEMPLATEVM tmplatVM = TemplateLib.GetTemplateVM();
            // Stays 0 when there is no current template; otherwise it takes the template's place
            // format, or the classic code when the template has none.
            long placeFormatCode = 0;
            if (tmplatVM != null)
            {
                placeFormatCode = tmplatVM.PLACEFORMATCODE ?? Constants.CLASSIC_PLACEFORMATCODE;
            }
            // One link object is reused for every lookup. Only PLACEFORMATCODE and INFOTYPECODE
            // are set before each GetPlaceFormatLevel call, and the level and priority checks
            // below read what that call leaves in it.
            PLACEFORMATINFOTYPELINK linkModel = new PLACEFORMATINFOTYPELINK();
            List<PLACEFORMATINFOTYPELINK> admnPlaceList = new List<PLACEFORMATINFOTYPELINK>();
            // Builds six slots whose list index equals the level (0 to 5). PRIORITY 99 works as a
            // sentinel, so any looked-up priority below 99 can claim an empty slot, and an empty
            // InfoTypeName marks a level with no value.
            for (int lvl = 0; lvl < 6; lvl++)
            {
                admnPlaceList.Add(new PLACEFORMATINFOTYPELINK() { PLACEFORMATCODE = null, INFOTYPECODE = null, InfoTypeName = "", LEVEL = lvl, PRIORITY = 99 });
            }

            if (docModelVM != null && docModelVM.CommonContent != null)
            {
                // Each record is an ExpandoVM whose Model is an ExpandoObject. Enumerating that
                // object yields name/value pairs, and each name is used to find its common content
                // record.
                foreach (dynamic rec in docModelVM.CommonContent.Records)
                {
                    foreach (KeyValuePair<string, object> aProp in (ExpandoObject)((ExpandoVM)rec).Model)
                    {
                        string infoTypeName = aProp.Key; // "LABEL" for template or "#55555555555" for doc 
                        string DataTypeValue = "";

                        DOCUMENTCOMMONCONTENTVM datarec = docModelVM.GetCommonContentRec(infoTypeName);
                        if (datarec != null)
                        {
                            EValueLookupTable tableName = (EValueLookupTable)datarec.TABLENAMEID;
                            // Only place-type fields whose values come from the list-value lookup
                            // table can fill a slot; all other fields are ignored.
                            if (datarec.ISPLACETYPE && tableName == EValueLookupTable.LIST_VALUE_LOOKUP)
                            {
                                linkModel.PLACEFORMATCODE = placeFormatCode;
                                linkModel.INFOTYPECODE = datarec.INFOTYPECODE;
                                DataContentLib.GetPlaceFormatLevel(linkModel);  //returns the index of a valid level
                                // LEVEL is nullable. A null level makes both lifted comparisons
                                // false, so that record is skipped along with any level outside 0
                                // to 5.
                                if (linkModel.LEVEL >= 0 && linkModel.LEVEL < 6)
                                {
                                    DataTypeValue = aProp.Value.ToString();
                                    // The comparison is strict, so on equal priority the value
                                    // seen first keeps the slot. Example: at level 2, "A" with
                                    // priority 3 replaces the sentinel 99, then "B" with priority
                                    // 1 replaces "A", and a later value with priority 1 does not
                                    // replace "B".
                                    if (linkModel.PRIORITY < admnPlaceList[linkModel.LEVEL.Value].PRIORITY)
                                    {
                                        if (!String.IsNullOrEmpty(DataTypeValue)) // only allow lower priority item that is not empty
                                        {
                                            admnPlaceList[linkModel.LEVEL.Value].InfoTypeName = DataTypeValue;
                                            admnPlaceList[linkModel.LEVEL.Value].PRIORITY = linkModel.PRIORITY;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                StringBuilder sb = new StringBuilder("");
                // Walks from slot 5 down to slot 0 and skips empty slots. Example: slot 5 = "X",
                // slot 3 = "Y", all others empty gives "X, Y, " before trimming.
                for (int i = 5; i >= 0; i--)    //start with country and work down
                {
                    if (!String.IsNullOrEmpty(admnPlaceList[i].InfoTypeName))
                    {
                        sb.Append(admnPlaceList[i].InfoTypeName);
                        sb.Append(", ");
                    }
                }
                string newPlaceSummary = sb.ToString();
                // Removes the trailing separator. When no slot has a value, the summary becomes
                // the empty string.
                if (newPlaceSummary.EndsWith(", "))
                {
                    newPlaceSummary = newPlaceSummary.Remove(newPlaceSummary.Length - 2, 2);
                }
                docModelVM.PLACESUMMARY = newPlaceSummary;
                // The slot list is stored with the summary so callers can read the winning value
                // and priority for each level.
                docModelVM.AdmnPlaceList = admnPlaceList;
            }
        }

        /// <summary>
        /// Applies the same per-level selection as UpdatePlaceSummary but only over levels between
        /// startLevel and endLevel inclusive. It returns the joined string and does not change the
        /// document. Output order follows the direction from startLevel to endLevel.
        /// </summary>
        public string GetPartialPlaceSummary(DocumentDataModelVM docModelVM, int startLevel, int endLevel)
        {
            int lowLevel = startLevel;
            int highLevel = endLevel;
            // Normalises the range for the filter while keeping the requested order. Example:
            // start 5, end 2 gives lowLevel 2, highLevel 5 and reverse true, so output runs from
            // level 5 down to level 2.
            if (startLevel > endLevel)
            {
                lowLevel = endLevel;
                highLevel = startLevel;
            }
            bool reverse = startLevel > endLevel;
            // A bound outside 0 to 5 returns the empty string before the template or the records
            // are read.
            if (lowLevel < 0 || lowLevel > 5 || highLevel < 0 || highLevel > 5)
            {
                return "";
            }
            // Uses the current template's place format, falling back to the classic code when the
            // template has none.
            long placeFormatCode = TemplateLib.GetTemplateVM().PLACEFORMATCODE ?? Constants.CLASSIC_PLACEFORMATCODE;
            PLACEFORMATINFOTYPELINK linkModel = new PLACEFORMATINFOTYPELINK();
            List<PLACEFORMATINFOTYPELINK> admnPlaceList = new List<PLACEFORMATINFOTYPELINK>();
            for (int lvl = 0; lvl < 6; lvl++)
            {
                admnPlaceList.Add(new PLACEFORMATINFOTYPELINK() { PLACEFORMATCODE = null, INFOTYPECODE = null, InfoTypeName = "", LEVEL = lvl, PRIORITY = 99 });
            }
            foreach (dynamic rec in docModelVM.CommonContent.Records)
            {
                foreach (KeyValuePair<string, object> aProp in (ExpandoObject)((ExpandoVM)rec).Model)
                {
                    string infoTypeName = aProp.Key; // "LABEL" for template or "#55555555555" for doc 
                    string DataTypeValue = "";
                    DOCUMENTCOMMONCONTENTVM datarec = docModelVM.GetCommonContentRec(infoTypeName);
                    // As in UpdatePlaceSummary, keys with no matching common content record are
                    // skipped.
                    if (datarec == null)
                    {
                        continue;
                    }
                    EValueLookupTable tableName = (EValueLookupTable)datarec.TABLENAMEID;
                    if (datarec.ISPLACETYPE && tableName == EValueLookupTable.LIST_VALUE_LOOKUP)
                    {
                        linkModel.PLACEFORMATCODE = placeFormatCode;
                        linkModel.INFOTYPECODE = datarec.INFOTYPECODE;
                        DataContentLib.GetPlaceFormatLevel(linkModel);  //returns the index of a valid level
                        // Records whose level falls outside the requested range are ignored, so
                        // their slots stay empty and add nothing to the result.
                        if (linkModel.LEVEL >= lowLevel && linkModel.LEVEL <= highLevel)
                        {
                            DataTypeValue = aProp.Value.ToString();
                            if (linkModel.PRIORITY < admnPlaceList[linkModel.LEVEL.Value].PRIORITY)
                            {
                                if (!String.IsNullOrEmpty(DataTypeValue)) // only allow lower priority item that is not empty
                                {
                                    admnPlaceList[linkModel.LEVEL.Value].InfoTypeName = DataTypeValue;
                                    admnPlaceList[linkModel.LEVEL.Value].PRIORITY = linkModel.PRIORITY;
                                }
                            }
                        }
                    }
                }
            }
            StringBuilder sb = new StringBuilder("");
            // Only the slots from startLevel to endLevel are read; the rest of the list is never
            // used here.
            if (reverse)
            {
                for (int i = startLevel; i >= endLevel; i--)    //start with country and work down
                {
                    if (!String.IsNullOrEmpty(admnPlaceList[i].InfoTypeName))
                    {
                        sb.Append(admnPlaceList[i].InfoTypeName);
                        sb.Append(", ");
                    }
                }
            }
            else
            {
                // Ascending order is used when startLevel is at most endLevel. Equal bounds yield
                // at most the single value at that level.
                for (int i = startLevel; i <= endLevel; i++)
                {
                    if (!String.IsNullOrEmpty(admnPlaceList[i].InfoTypeName))
                    {
                        sb.Append(admnPlaceList[i].InfoTypeName);
                        sb.Append(", ");
                    }
                }
            }
            string newPlaceSummary = sb.ToString();
            if (newPlaceSummary.EndsWith(", "))
            {
                newPlaceSummary = newPlaceSummary.Remove(newPlaceSummary.Length - 2, 2);
            }
            return newPlaceSummary;
        }

        /// <summary>
        /// Returns null when the database is not ready, after writing the database path to the log.
        /// The other getters guarded by FenvalixDBReady do the same, and the save methods in this
        /// group only log.
        /// </summary>
        public EVENTTYPELOOKUP GetEventType(long eventTypeCode)
        {
            EVENTTYPELOOKUP evtLkup = null;
            if (FenvalixDBReady())
            {
                evtLkup = DataContentLib.GetEventType(eventTypeCode);
            }
            else
            {
                LogUtil.Log("DataService.GetEventType: Database not available. ", GetDbPath());
            }
            return evtLkup;
        }

        /// <summary>
        /// When the database is not ready this only logs. Nothing is saved, and the caller gets no
        /// error or return value that shows it.
        /// </summary>
        public void SaveEventTypes(EventTypesModelVM EventTypesModel)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.SaveEventTypes(EventTypesModel);
            }
            else
            {
                LogUtil.Log("DataService.SaveEventTypes: Database not available. ", GetDbPath());
            }
        }

        public LISTVALUELOOKUP GetListValue(long listValID)
        {
            LISTVALUELOOKUP listValLookup = null;
            if (FenvalixDBReady())
            {
                listValLookup = DataContentLib.GetListValue(listValID);
            }
            else
            {
                LogUtil.Log("DataService.GetListValue: Database not available. ", GetDbPath());
            }
            return listValLookup;
        }

        public void SaveRoles(RolesModelVM RolesModel)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.SaveRoles(RolesModel);
            }
            else
            {
                LogUtil.Log("DataService.SaveRoles: Database not available. ", GetDbPath());
            }
        }

        /// <summary>
        /// infotypecode defaults to 0 and is passed unchanged to DataContentLib. The result is null
        /// when the database is not ready.
        /// </summary>
        public RolesModelVM GetRolesModel(long infotypecode = 0)
        {
            RolesModelVM roleModel = null;
            if (FenvalixDBReady())
            {
                roleModel = DataContentLib.GetRolesModel(infotypecode);
            }
            else
            {
                LogUtil.Log("DataService.GetRolesModel: Database not available. ", GetDbPath());
            }
            return roleModel;
        }

        public void SaveRoleModel(ROLELOOKUPVM roleLookup)
        {
            if (FenvalixDBReady())
            {
                DataContentLib.SaveRoleModel(roleLookup);
            }
            else
            {
                LogUtil.Log("DataService.SaveRoleModel: Database not available. ", GetDbPath());
            }
        }
        /// <summary>
        /// Returns null both when the database is not ready and when DataContentLib finds no role
        /// for the code.
        /// </summary>
        public ROLELOOKUP GetRole(long roleCode)
        {
            ROLELOOKUP linkModel = null;
            if (FenvalixDBReady())
            {
                linkModel = DataContentLib.GetRole(roleCode);
            }
            else
            {
                LogUtil.Log("DataService.GetRole: Database not available. ", GetDbPath());
            }
            return linkModel;
        }

        /// <summary>
        /// A null result from the data access layer becomes an empty list, so callers can iterate
        /// without a null check.
        /// </summary>
        public List<DocListItemModel> GetDocumentsBySourceID(long sourceID)
        {
            return _SQLiteDataAccess.GetDocumentListForSourceID(sourceID) ?? new List<DocListItemModel>();
        }

        /// <summary>
        /// Wraps each source info record in its view model inside a change-tracking collection. A
        /// null query result yields an empty collection.
        /// </summary>
        public ChangeTrackingCollection<SourceInfoRecListModelVM> GetInfoRecListForSourceID(long sourceID)
        {
            return new ChangeTrackingCollection<SourceInfoRecListModelVM>(
                (_SQLiteDataAccess.GetInfoRecListForSourceID(sourceID) ?? new List<SourceInfoRecListModel>()).
                Select(e => new SourceInfoRecListModelVM(e)));
        }

        /// <summary>
        /// With addSupplementalData set, every returned document also gets AGE and COLUMN0 to
        /// COLUMN3. This costs up to six extra detail lookups per document.
        /// </summary>
        public List<DocListItemModel> GetDocumentsBySource(BaseListItemModel source, bool addSupplementalData = false)
        {
            List<DocListItemModel> docs;

            docs = _SQLiteDataAccess.GetDocumentListForSource(source) ?? new List<DocListItemModel>();
            if (addSupplementalData)
            {
                AddSupplementalData(docs);
            }
            return docs;
        }

        /// <summary>
        /// Returns the data access layer's list for the template code, or an empty list when it
        /// returns null.
        /// </summary>
        public List<DocListItemModel> GetDocumentIDsByTemplateCode(long templateCode)
        {
            List<DocListItemModel> recs;

            recs = _SQLiteDataAccess.GetDocumentIDListForTemplateCode(templateCode) ?? new List<DocListItemModel>();
            return recs;
        }

        /// <summary>
        /// Same flow as GetDocumentsBySource, using the document list for a subject.
        /// </summary>
        public List<DocListItemModel> GetDocumentLinksBySubject(BaseListItemModel subject, bool addSupplementalData = false)
        {
            List<DocListItemModel> docs;

            docs = _SQLiteDataAccess.GetDocumentListForSubject(subject) ?? new List<DocListItemModel>();
            if (addSupplementalData)
            {
                AddSupplementalData(docs);
            }
            return docs;
        }

        /// <summary>
        /// Tries the age sources in a fixed order and stops at the first non-empty one: exact age,
        /// age rounded to five, age at next birthday, then the years and months pair. The age must
        /// be filled before COLUMN2, which includes it for persons.
        /// </summary>
        private void AddSupplementalData(List<DocListItemModel> docList)
        {
            //add age to subject
            foreach (DocListItemModel item in docList)
            {
                item.AGE = _SQLiteDataAccess.GetDetailContentItem(Constants.SUBJ_DOC_AGE_INFOTYPECODE, item.SUBJECTDOCUMENTID);
                if (String.IsNullOrEmpty(item.AGE))
                {
                    item.AGE = _SQLiteDataAccess.GetDetailContentItem(Constants.SUBJ_DOC_AGERND5_INFOTYPECODE, item.SUBJECTDOCUMENTID);
                    // A numeric rounded age above 15 is shown as a five-year span: "40" becomes
                    // "40-44". Values of 15 or below, and text that does not parse, are kept as
                    // read.
                    if (!String.IsNullOrEmpty(item.AGE) && int.TryParse(item.AGE.Trim(), out int val) && val > 15)
                    {
                        item.AGE = String.Format("{0}-{1}", val.ToString(), (val + 4).ToString());
                    }
                }
                if (String.IsNullOrEmpty(item.AGE))
                {
                    item.AGE = _SQLiteDataAccess.GetDetailContentItem(Constants.SUBJ_DOC_AGENEXT_INFOTYPECODE, item.SUBJECTDOCUMENTID);
                    // Age at next birthday is shown as one less: "31" becomes "30", and "1"
                    // becomes "< 1". Text that does not parse as an integer is kept as read.
                    if (!String.IsNullOrEmpty(item.AGE) && int.TryParse(item.AGE.Trim(), out int val))
                    {
                        item.AGE = (val - 1).ToString();
                        if (val == 1)
                        {
                            item.AGE = "< 1";
                        }
                    }
                }
                if (String.IsNullOrEmpty(item.AGE))
                {
                    string yrValue = _SQLiteDataAccess.GetDetailContentItem(Constants.SUBJ_DOC_AGEYEAR_INFOTYPECODE, item.SUBJECTDOCUMENTID);
                    string moValue = _SQLiteDataAccess.GetDetailContentItem(Constants.SUBJ_DOC_AGEMONTHS_INFOTYPECODE, item.SUBJECTDOCUMENTID);
                    // "5" years and "3" months gives "5y 3m"; years alone gives "5"; months alone
                    // gives "3m". With neither, AGE keeps the empty value from the last lookup.
                    if (!String.IsNullOrEmpty(yrValue) && !String.IsNullOrEmpty(moValue))
                    {
                        item.AGE = yrValue + "y " + moValue + "m";
                    }
                    else if (!String.IsNullOrEmpty(yrValue))
                    {
                        item.AGE = yrValue;
                    }
                    else if (!String.IsNullOrEmpty(moValue))
                    {
                        item.AGE = moValue + "m";
                    }
                }

                item.COLUMN0 = StringBuilderHelpers.GetDocChildIDStr(item);
                // TEMPLATECODE is nullable and a missing code is passed as 0.
                item.COLUMN1 = StringBuilderHelpers.UpdateEventDesc(item.YEAR, item.EventType, item.SHORTLABEL, item.TEMPLATECODE ?? 0,
                    item.SUBJECT, item.SubEventType);

                // Only person subjects get the name string built with role and age. Other subjects
                // get the first actual name with the entity type, and their computed age is not
                // shown in any column.
                if (item.SUBJECTTYPE == EInfoEntityType.Person)
                {
                    item.COLUMN2 = StringBuilderHelpers.BuildActualNameStr(item.ACTUALNAME1, item.ACTUALNAME2, item.ACTUALNAME3,
                        item.ACTUALNAME4, item.ROLEDESC, item.AGE);
                }
                else
                {
                    item.COLUMN2 = StringBuilderHelpers.BuildNonPersonActualNameStr(item.ACTUALNAME1, item.ENTITYTYPE);
                }
                item.COLUMN3 = item.PLACESUMMARY;
            }
        }

        public List<DocListItemModel> GetDocumentsBySearchResult(PlanningListItemModel task)
        {
            return _SQLiteDataAccess.GetDocumentsBySearchResult(task) ?? new List<DocListItemModel>();
        }
        /// <summary>
        /// Goes through GetDataAccess rather than the field, and returns the result as is with no
        /// empty fallback.
        /// </summary>
        public DocListItemModel GetDocListItem(long documentID)
        {
            var docStruct = GetDataAccess().GetDocResultInfo(documentID);

            return docStruct;
        }
        public List<SourceListItemModel> GetSourcesBySearchResult(PlanningListItemModel srchResult)
        {
            return _SQLiteDataAccess.GetSourcesBySearchResult(srchResult) ?? new List<SourceListItemModel>();
        }

        public List<SourceListItemModel> GetSourcesByRepository(BaseListItemModel repository)
        {
            return _SQLiteDataAccess.GetSourceListForRepository(repository) ?? new List<SourceListItemModel>();
        }

        public List<MediaOwnerListModel> GetMediaOwnerItemList(long mediaID)
        {
            return _SQLiteDataAccess.GetMediaUseByID(mediaID) ?? new List<MediaOwnerListModel>();
        }

        /// <summary>
        /// The result is returned without the empty-list fallback used by its neighbours, so
        /// callers may receive null.
        /// </summary>
        public List<MediaLinkModel> GetMediaLinksForOwner(long ID, EMediaOwnerType ownerType)
        {
            return _SQLiteDataAccess.GetMediaLinks(ID, ownerType);
        }

        public List<MediaOwnerListModel> GetOwnerLinksForMedia(long mediaID, long attachID, EMediaOwnerType ownerType)
        {
            return _SQLiteDataAccess.GetOwnersByAttachMedia(mediaID, attachID, ownerType) ?? new List<MediaOwnerListModel>();
        }

        /// <summary>
        /// When the data access field is not set this logs and returns null, so callers must handle
        /// a null list.
        /// </summary>
        public List<ExtFileListItemModel> GetExternalLinksList()
        {
            if (_SQLiteDataAccess != null)
                return _SQLiteDataAccess.GetExternalLinksList();
            else
            {
                LogUtil.Log("CurrentDocument.GetExternalLinksList...   null sqlitedataaccess");
                return null;
            }
        }

        /// <summary>
        /// Returns the empty string when no column set exists for the id; otherwise returns that
        /// set's GRIDCOLUMNS text.
        /// </summary>
        public string GetSpecialCustomColumns(long id)
        {
            var SQLQuery = _SQLiteDataAccess.GetColumnSetByCode(id);
            if (SQLQuery == null)
                return "";
            else
                return SQLQuery.GRIDCOLUMNS;
        }

        /// <summary>
        /// Returns the count the data access layer reports for the given file id string.
        /// </summary>
        public long GetPersFileIDCount(string pfID)
        {
            return _SQLiteDataAccess.GetPersFileIDCount(pfID);
        }

        public bool IsPrimeSource(DocumentDataModelVM document, AssertedTargetModelVM evt)
        {
            return DataContentLib.IsPrimeSource(document, evt);
        }

        /// <summary>
        /// Loads every ALTERNATETARGETLINK row into a new list on each call.
        /// </summary>
        public List<ALTERNATETARGETLINK> GetAlternateTargetLinks()
        {
            return GetDataAccess().GetAllRecords<ALTERNATETARGETLINK>().ToList();
        }

        /// <summary>
        /// This method and the members that follow it read or change the current template state
        /// kept by TemplateLib.
        /// </summary>
        public long CurrentTemplateCode()
        {
            return TemplateLib.TemplateCode();
        }

        public long CurrentSourceTemplateCode()
        {
            return TemplateLib.SourceTemplateCode();
        }

        public ETemplateFormatType CurrentTemplateFormat()
        {
            return TemplateLib.TemplateFormat();
        }

        public bool CurrentTemplateIsChanged()
        {
            return TemplateLib.TemplateIsChanged();
        }

        /// <summary>
        /// Passes the accepted or rejected status to TemplateLib for the current template.
        /// </summary>
        public void SetTemplateStatus(bool Accepted)
        {
            TemplateLib.SetTemplateStatus(Accepted);
        }

        public void ClearCurrentTemplate()
        {
            TemplateLib.ClearTemplate();
        }

        /// <summary>
        /// Each flag chooses which of the common, details and source layouts TemplateLib clears.
        /// </summary>
        public void ClearCurrentLayouts(bool clearCommon, bool clearDetails, bool clearSource)
        {
            TemplateLib.ClearLayouts(clearCommon, clearDetails, clearSource);
        }

        public TEMPLATEVM GetCurrentTemplate()
        {
            return TemplateLib.GetTemplateVM();
        }
        /// <summary>
        /// Passes TemplateLib to the template so it can check its fields for a primary one.
        /// </summary>
        public bool GetTemplateHasPrimaryField()
        {
            var temp = GetCurrentTemplate();

            return temp.HasPrimaryField(TemplateLib);
        }
        /// <summary>
        /// Returns the common layout after putting the configured headers into the label, header
        /// label and reporting label of the two user-defined fields. Every other field is left as
        /// TemplateLib returned it. The result is null when the database is not ready.
        /// </summary>
        public FieldSetModelVM GetCurrentCommonLayout()
        {
            FieldSetModelVM fieldSetModel = null;
            if (FenvalixDBReady())
            {
                fieldSetModel = TemplateLib.GetCommonLayout();
                // The loop changes the field objects in the layout that TemplateLib returned, and
                // this is the object handed back to the caller.
                foreach (FieldModelVM fld in fieldSetModel.Fields)
                {
                    if (fld.INFOTYPECODE == Constants.DOC_USERFLD1_INFOTYPECODE)
                    {
                        fld.LABEL = _configService.GetOptions().IRUserField1Header;
                        fld.HEADERLABEL = _configService.GetOptions().IRUserField1Header;
                        fld.REPORTINGLABEL = _configService.GetOptions().IRUserField1Header;
                    }
                    if (fld.INFOTYPECODE == Constants.DOC_USERFLD2_INFOTYPECODE)
                    {
                        fld.LABEL = _configService.GetOptions().IRUserField2Header;
                        fld.HEADERLABEL = _configService.GetOptions().IRUserField2Header;
                        fld.REPORTINGLABEL = _configService.GetOptions().IRUserField2Header;
                    }
                }
            }
            else
            {
                LogUtil.Log("DataService.GetCurrentCommonLayout: Database not available. ", GetDbPath());
            }
            return fieldSetModel;
        }
        public FieldModel GetCommonFieldModel(long? infoDescCode)
        {
            return TemplateLib.GetCommonFieldModel(infoDescCode);
        }
        /// <summary>
        /// Returns null when the database is not ready; otherwise returns TemplateLib's source
        /// layout.
        /// </summary>
        public FieldSetModelVM GetCurrentSourceLayout()
        {
            FieldSetModelVM fieldSetModel = null;
            if (FenvalixDBReady())
            {
                fieldSetModel = TemplateLib.GetSourceLayout();
            }
            else
            {
                LogUtil.Log("DataService.GetCurrentCommonLayout: Database not available. ", GetDbPath());
            }
            return fieldSetModel;
        }
        /// <summary>
        /// Returns null when the database is not ready; otherwise returns the paged details layout.
        /// </summary>
        public FieldPagesSetModelVM GetCurrentDetailsLayout()
        {
            FieldPagesSetModelVM fieldPagesSetModel = null;
            if (FenvalixDBReady())
            {
                fieldPagesSetModel = TemplateLib.GetDetailsLayout();
            }
            else
            {
                LogUtil.Log("DataService.GetCurrentDetailsLayout: Database not available. ", GetDbPath());
            }
            return fieldPagesSetModel;
        }
        public FieldModel GetDetailsFieldModel(long? infoDescCode)
        {
            return TemplateLib.GetDetailsFieldModel(infoDescCode);
        }
        /// <summary>
        /// TemplateLib sets psnIdx to report the index of the new page; tabPsn is passed through
        /// unchanged.
        /// </summary>
        public void AddNewDetailsPage(int tabPsn, out int psnIdx)
        {
            TemplateLib.AddNewDetailsPage(tabPsn, out psnIdx);
        }
        /// <summary>
        /// When the database is not ready this only logs, and the layouts are not filled.
        /// </summary>
        private void FillFieldsLayouts()
        {
            if (FenvalixDBReady())
            {
                TemplateLib.FillFieldsLayouts();
            }
            else
            {
                LogUtil.Log("DataService.FillFieldsLayouts: Database not available. ", GetDbPath());
            }
        }

        /// <summary>
        /// fillLayouts is passed through, so TemplateLib decides whether the layouts are filled as
        /// part of the reset.
        /// </summary>
        public void ResetCurrentTemplate(long tId, long tgrpId, bool fillLayouts)
        {
            TemplateLib.ResetTemplate(tId, tgrpId, fillLayouts);
        }

        public void AddCurrentLayouts(long tId)
        {
            TemplateLib.AddLayouts(tId);
        }

        public void SaveCurrentTemplate()
        {
            TemplateLib.SaveTemplate();
        }

        public void CancelCurrentTemplateChanges()
        {
            TemplateLib.CancelTemplateChanges();
        }

        public void DeleteCurrentTemplate(long tID)
        {
            TemplateLib.DeleteTemplate(tID);
        }

        /// <summary>
        /// Calls SetEditorMode(true) before returning the template tree, so every request for these
        /// items has that side effect.
        /// </summary>
        public IEnumerable<NavTreeModelItem> GetTemplateNavTreeItems(bool IncludeGroups)
        {
            SetEditorMode(true);
            return TemplateLib.GetTemplateNavTreeItems(IncludeGroups);
        }

        public void UpdateICNavTreeOrder(IEnumerable<NavTreeViewModel> models)
        {
            TemplateLib.UpdateICNavTreeOrder(models);
        }

        public void DeleteInformationType(long itypeCode)
        {
            TemplateLib.DeleteInformationType(itypeCode);
        }

        /// <summary>
        /// All flags default to false and are passed unchanged, so TemplateLib decides how they
        /// affect the information type returned.
        /// </summary>
        public INFORMATIONTYPE GetInformationType(long itypeCode, long iclassCode, bool isPlacePart = false, bool isSourceDetail = false, bool isSourceField = false)
        {
            return TemplateLib.GetInformationType(itypeCode, iclassCode, isPlacePart, isSourceDetail, isSourceField);
        }

        public IEnumerable<NavTreeModelItem> GetInfoClassNavTreeItems(bool IncludeGroups = true)
        {
            return TemplateLib.GetInfoClassNavTreeItems(IncludeGroups);
        }

        public void AddInfoTypeToField(FieldModelVM Field, long infoTypeCode)
        {
            TemplateLib.AddInfoTypeToField(Field, infoTypeCode);
        }

        public FieldModelVM GetNewField(ETemplateLevelType Level, long templatecode, long infoTypeCode = 0)
        {
            return TemplateLib.GetNewField(Level, templatecode, infoTypeCode);
        }

        /// <summary>
        /// When the database is not ready this returns silently without logging, unlike the getters
        /// above.
        /// </summary>
        public void UpdateCustomColumnSet(NavTreeModel treeItem)
        {
            if (FenvalixDBReady())
            {
                TemplateLib.UpdateCustomColumnSet(treeItem);
            }
        }

        /// <summary>
        /// Same readiness guard as UpdateCustomColumnSet: it does nothing and logs nothing when the
        /// database is not ready.
        /// </summary>
        public void UpdateCustomColumns(NavTreeModel treeItem)
        {
            if (FenvalixDBReady())
            {
                TemplateLib.UpdateCustomColumns(treeItem);
            }
        }

        public void UpdateTPNavTreeOrder(IEnumerable<NavTreeViewModel> models)
        {
            TemplateLib.UpdateTPNavTreeOrder(models);
        }

        public void DeleteInformationClass(long iclassId)
        {
            TemplateLib.DeleteInformationClass(iclassId);
        }

        public void SaveTemplateGroup(TEMPLATEGROUPVM model)
        {
            TemplateLib.SaveTemplateGroup(model);
        }

        public void DeleteTemplateGroup(long tGrpId)
        {
            TemplateLib.DeleteTemplateGroup(tGrpId);
        }

        /// <summary>
        /// Returns the Models group type from TemplateLib. GetTemplateGroupByCode below returns the
        /// DataAccess group type straight from the data access layer.
        /// </summary>
        public Models.TEMPLATEGROUP GetTemplateGroup(long tgrpId, long ptgrpId)
        {
            return TemplateLib.GetTemplateGroup(tgrpId, ptgrpId);
        }

        public DataAccess.TEMPLATEGROUP GetTemplateGroupByCode(long idCode)
        {
            return _SQLiteDataAccess.GetTemplateGroupByCode(idCode);
        }

        /// <summary>
        /// Passes the information class view model to TemplateLib to save.
        /// </summary>
        public void SaveInformationClass(INFOCLASSLOOKUPVM model)
        {
            TemplateLib.SaveInformationClass(model);
        }
    }
}
