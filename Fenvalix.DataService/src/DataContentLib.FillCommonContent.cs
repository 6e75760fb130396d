/*
 * Supplies name-list choices by info type code, reloads the current subject's child lists for one
 * tab, builds a document's common-content row, and turns lookup-coded field values into display
 * text. ReLoadCurrentSubjectLinks gets fresh data either from GetDocumentsForSubject or from
 * FillSubjectEvents, FillSubjectFamilies and FillSubjectGroups. It then refills the collections
 * already held by CurrentSubjectVM through UpdateSubjDocDataModels or UpdateAssertedTargetModels.
 * FillCommonContent merges stored common items with blank placeholders for every numerically keyed
 * common definition before adding the row to the dataset. GetLookupFieldValue resolves a value
 * and, as a side effect, writes LOOKUPID and VALUESTRING back onto the item it is given.
 */
namespace Fenvalix.DataService
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;

    using System.Xml.Serialization;
    using System.Data;
    using System.Collections;
    using System.Dynamic;

    using Fenvalix.Common;
    using Fenvalix.DataAccess;
    using Fenvalix.DataService.Wrappers;
    using Fenvalix.AccessSupport;
    using Fenvalix.Models;
    using DOCUMENTCOMMONCONTENT = Fenvalix.Models.DOCUMENTCOMMONCONTENT;

    public partial class DataContentLib
    {
        /// <summary>
        /// Maps an info type code to one of four indexed name slots (1 to 4) and fetches that
        /// slot's values. For example, SUBJ_DOC_STREET_INFOTYPECODE falls in the third group and
        /// calls GetIndexedNameValues(3). A code that matches no case, or a fetch that throws, ends
        /// at the final return with an empty list; a thrown exception is first logged and shown in
        /// a dialog.
        /// </summary>
        public IEnumerable<IndexedNameListItem> ActualNameList(long infotypecode)
        {
            try
            {
                // Codes from different record kinds share a slot number, so surname, building
                // name, business name, artifact name and ship name all read slot 1.
                switch(infotypecode)
                {
                    case Constants.SUBJ_DOC_SURNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE:
                        return DataSvc.GetDataAccess().GetIndexedNameValues(1);

                    case Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE:
                    case Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE:
                        return DataSvc.GetDataAccess().GetIndexedNameValues(2);

                    case Constants.SUBJ_DOC_STREET_INFOTYPECODE:
                    case Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE:
                    case Constants.SUBJ_DOC_SHIPCALLSIGN_INFOTYPECODE:
                        return DataSvc.GetDataAccess().GetIndexedNameValues(3);

                    case Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_FORMERLY_INFOTYPECODE:
                    case Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE:
                    case Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE:
                        return DataSvc.GetDataAccess().GetIndexedNameValues(4);
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("Error while generating the list of name values.", "Contact Fenvalix support.", ex.Message);
            }

            // Callers get an empty, non-null list both for unmatched codes and after an error.
            return new List<IndexedNameListItem>();
        }

        /// <summary>
        /// Refills the existing collection in place rather than replacing it, so whatever holds a
        /// reference to origSDDMColl sees the new items. The collection is cleared before the null
        /// or empty check, so a null or empty source leaves it empty, and that early return skips
        /// AcceptChanges.
        /// </summary>
        private void UpdateSubjDocDataModels(ChangeTrackingCollection<SubjectDocDataModelVM> origSDDMColl, ChangeTrackingCollection<SubjectDocDataModelVM> newSDDMColl)
        {
            origSDDMColl.Clear();
            if (newSDDMColl == null || newSDDMColl.Count == 0)
                return;
            foreach (SubjectDocDataModelVM docLink in newSDDMColl)
                origSDDMColl.Add(docLink);
            // Reached only after every item from the new collection has been added.
            origSDDMColl.AcceptChanges();
        }

        /// <summary>
        /// Same clear-then-refill pattern as UpdateSubjDocDataModels, applied to event, family or
        /// group target view models. A null or empty source leaves the collection cleared, with
        /// AcceptChanges not called.
        /// </summary>
        private void UpdateAssertedTargetModels(ChangeTrackingCollection<AssertedTargetModelVM> origATMColl, ChangeTrackingCollection<AssertedTargetModelVM> newATMColl)
        {
            origATMColl.Clear();
            if (newATMColl == null || newATMColl.Count == 0)
                return;
            foreach (AssertedTargetModelVM group in newATMColl)
                origATMColl.Add(group);
            origATMColl.AcceptChanges();
        }

        /// <summary>
        /// Reloads the one child list of the current subject that belongs to the given tab type and
        /// leaves the others untouched. Does nothing when no subject is current or when the tab
        /// type matches no case. Document tabs pass a group constant and the subject's SUBJECTID to
        /// GetDocumentsForSubject and wrap each result in SubjectDocDataModelVM.
        /// </summary>
        internal void ReLoadCurrentSubjectLinks(EChildListTabType listType)
        {
            if (CurrentSubjectVM == null)
                return;

            // Used only by the Images case.
            List<SubjectDocDataModelVM> docList;

            switch (listType)
            {
                case EChildListTabType.Person:
                    UpdateSubjDocDataModels(CurrentSubjectVM.GenericRecs,
                        new ChangeTrackingCollection<SubjectDocDataModelVM>(GetDocumentsForSubject(Constants.GENERIC_GROUP, CurrentSubjectVM.SUBJECT.SUBJECTID).Select(sdl => { return new SubjectDocDataModelVM(sdl); })));
                    break;

                case EChildListTabType.Censuses:
                    UpdateSubjDocDataModels(CurrentSubjectVM.CensusDocuments,
                        new ChangeTrackingCollection<SubjectDocDataModelVM>(GetDocumentsForSubject(Constants.ALL_CENSUSES, CurrentSubjectVM.SUBJECT.SUBJECTID).Select(sdl => { return new SubjectDocDataModelVM(sdl); })));
                    break;

                case EChildListTabType.Civil:
                    UpdateSubjDocDataModels(CurrentSubjectVM.CivilRecs,
                        new ChangeTrackingCollection<SubjectDocDataModelVM>(GetDocumentsForSubject(Constants.CIVIL_RECORDS_GROUP, CurrentSubjectVM.SUBJECT.SUBJECTID).Select(sdl => { return new SubjectDocDataModelVM(sdl); })));
                    break;

                case EChildListTabType.Religious:
                    UpdateSubjDocDataModels(CurrentSubjectVM.ReligiousRecs,
                        new ChangeTrackingCollection<SubjectDocDataModelVM>(GetDocumentsForSubject(Constants.RELIGIOUS_RECS_GROUP, CurrentSubjectVM.SUBJECT.SUBJECTID).Select(sdl => { return new SubjectDocDataModelVM(sdl); })));
                    break;

                case EChildListTabType.Directories:
                    UpdateSubjDocDataModels(CurrentSubjectVM.Directories,
                        new ChangeTrackingCollection<SubjectDocDataModelVM>(GetDocumentsForSubject(Constants.DIRECTORIES_GROUP, CurrentSubjectVM.SUBJECT.SUBJECTID).Select(sdl => { return new SubjectDocDataModelVM(sdl); })));
                    break;

                case EChildListTabType.Land:
                    UpdateSubjDocDataModels(CurrentSubjectVM.LandRecords,
                        new ChangeTrackingCollection<SubjectDocDataModelVM>(GetDocumentsForSubject(Constants.LAND_PROP_GROUP, CurrentSubjectVM.SUBJECT.SUBJECTID).Select(sdl => { return new SubjectDocDataModelVM(sdl); })));
                    break;

                case EChildListTabType.News:
                    UpdateSubjDocDataModels(CurrentSubjectVM.NewsRecords,
                        new ChangeTrackingCollection<SubjectDocDataModelVM>(GetDocumentsForSubject(Constants.NEWSPAPERS_GROUP, CurrentSubjectVM.SUBJECT.SUBJECTID).Select(sdl => { return new SubjectDocDataModelVM(sdl); })));
                    break;

                case EChildListTabType.Communications:
                    UpdateSubjDocDataModels(CurrentSubjectVM.CommunicationRecs,
                        new ChangeTrackingCollection<SubjectDocDataModelVM>(GetDocumentsForSubject(Constants.CORRESPONDENCE_GROUP, CurrentSubjectVM.SUBJECT.SUBJECTID).Select(sdl => { return new SubjectDocDataModelVM(sdl); })));
                    break;

                case EChildListTabType.Business:
                    UpdateSubjDocDataModels(CurrentSubjectVM.BusinessRecs,
                        new ChangeTrackingCollection<SubjectDocDataModelVM>(GetDocumentsForSubject(Constants.BUSINESS_RECS_GROUP, CurrentSubjectVM.SUBJECT.SUBJECTID).Select(sdl => { return new SubjectDocDataModelVM(sdl); })));
                    break;

                case EChildListTabType.Historical:
                    UpdateSubjDocDataModels(CurrentSubjectVM.HistoricalRecs,
                        new ChangeTrackingCollection<SubjectDocDataModelVM>(GetDocumentsForSubject(Constants.HISTORICAL_RECS_GROUP, CurrentSubjectVM.SUBJECT.SUBJECTID).Select(sdl => { return new SubjectDocDataModelVM(sdl); })));
                    break;
                // Images differ from the other document tabs because THUMBNAIL is copied from each
                // model onto its view model after construction, before the list is handed to
                // UpdateSubjDocDataModels.
                case EChildListTabType.Images:
                    docList = new List<SubjectDocDataModelVM>();
                    foreach (SubjectDocDataModel docModel in GetDocumentsForSubject(Constants.IMAGES_GROUP, CurrentSubjectVM.SUBJECT.SUBJECTID))
                    {
                        SubjectDocDataModelVM thumbDocModel = new SubjectDocDataModelVM(docModel);
                        thumbDocModel.THUMBNAIL = docModel.THUMBNAIL;
                        docList.Add(thumbDocModel);
                    }
                    UpdateSubjDocDataModels(CurrentSubjectVM.ImageDocuments,
                        new ChangeTrackingCollection<SubjectDocDataModelVM>(docList));
                    break;
                // Builds a separate SubjectDataModel whose subject and record lists are the
                // current model's own references, not copies. FillSubjectEvents, called with true,
                // then fills Events on this temporary model. OtherRecords is passed along too,
                // although no tab case reloads it.
                case EChildListTabType.Events:
                    SubjectDataModel newSubj = new SubjectDataModel();
                    newSubj.SUBJECT = CurrentSubjectVM.Model.SUBJECT;
                    newSubj.GenericRecs = CurrentSubjectVM.Model.GenericRecs;
                    newSubj.CensusDocuments = CurrentSubjectVM.Model.CensusDocuments;
                    newSubj.CivilRecs = CurrentSubjectVM.Model.CivilRecs;
                    newSubj.ReligiousRecs = CurrentSubjectVM.Model.ReligiousRecs;
                    newSubj.Directories = CurrentSubjectVM.Model.Directories;
                    newSubj.LandRecords = CurrentSubjectVM.Model.LandRecords;
                    newSubj.NewsRecords = CurrentSubjectVM.Model.NewsRecords;
                    newSubj.CommunicationRecs = CurrentSubjectVM.Model.CommunicationRecs;
                    newSubj.BusinessRecs = CurrentSubjectVM.Model.BusinessRecs;
                    newSubj.HistoricalRecs = CurrentSubjectVM.Model.HistoricalRecs;
                    newSubj.OtherRecords = CurrentSubjectVM.Model.OtherRecords;
                    newSubj.ImageDocuments = CurrentSubjectVM.Model.ImageDocuments;

                    FillSubjectEvents(newSubj, true);
                    // The events computed on the temporary model are wrapped as view models and
                    // replace the contents of CurrentSubjectVM.Events.
                    UpdateAssertedTargetModels(CurrentSubjectVM.Events,new ChangeTrackingCollection<AssertedTargetModelVM>(newSubj.Events.Select(e => { return new AssertedTargetModelVM(e); })));

                    // Walks backwards so RemoveAt does not shift items that have not been visited
                    // yet. With 3 events where index 1 is obsolete, indexes 2, 1 and 0 are
                    // checked, and removing 1 leaves index 0 in place. Items that are kept have
                    // their SubGroups resequenced.
                    for (int i = CurrentSubjectVM.Events.Count - 1; i >= 0; i--)
                    {
                        AssertedTargetModelVM etvm = CurrentSubjectVM.Events[i];
                        if (etvm.IsObsolete)
                            // remove it.
                            CurrentSubjectVM.Events.RemoveAt(i);
                        else
                            // resequence the subgroups.
                            ResequenceCollection(etvm.SubGroups);
                    }

                    break;
                // Family tab follows the same temporary-model pattern as Events, using
                // FillSubjectFamilies and the Families collections.
                case EChildListTabType.Family:
                    SubjectDataModel newFamilySubj = new SubjectDataModel();
                    newFamilySubj.SUBJECT = CurrentSubjectVM.Model.SUBJECT;
                    newFamilySubj.GenericRecs = CurrentSubjectVM.Model.GenericRecs;
                    newFamilySubj.CensusDocuments = CurrentSubjectVM.Model.CensusDocuments;
                    newFamilySubj.CivilRecs = CurrentSubjectVM.Model.CivilRecs;
                    newFamilySubj.ReligiousRecs = CurrentSubjectVM.Model.ReligiousRecs;
                    newFamilySubj.Directories = CurrentSubjectVM.Model.Directories;
                    newFamilySubj.LandRecords = CurrentSubjectVM.Model.LandRecords;
                    newFamilySubj.NewsRecords = CurrentSubjectVM.Model.NewsRecords;
                    newFamilySubj.CommunicationRecs = CurrentSubjectVM.Model.CommunicationRecs;
                    newFamilySubj.BusinessRecs = CurrentSubjectVM.Model.BusinessRecs;
                    newFamilySubj.HistoricalRecs = CurrentSubjectVM.Model.HistoricalRecs;
                    newFamilySubj.OtherRecords = CurrentSubjectVM.Model.OtherRecords;
                    newFamilySubj.ImageDocuments = CurrentSubjectVM.Model.ImageDocuments;

                    FillSubjectFamilies(newFamilySubj, true);
                    UpdateAssertedTargetModels(CurrentSubjectVM.Families, new ChangeTrackingCollection<AssertedTargetModelVM>(newFamilySubj.Families.Select(e => { return new AssertedTargetModelVM(e); })));

                    // Same backward removal of obsolete entries and resequencing of the remaining
                    // entries' SubGroups as in the Events case.
                    for (int i = CurrentSubjectVM.Families.Count - 1; i >= 0; i--)
                    {
                        AssertedTargetModelVM gtvm = CurrentSubjectVM.Families[i];
                        if (gtvm.IsObsolete)
                            // remove it.
                            CurrentSubjectVM.Families.RemoveAt(i);
                        else
                            // resequence the subgroups.
                            ResequenceCollection(gtvm.SubGroups);

                    }
                    break;
                // Group tab follows the same temporary-model pattern, using FillSubjectGroups and
                // the Groups collections.
                case EChildListTabType.Groups:
                    SubjectDataModel newSubj1 = new SubjectDataModel();
                    newSubj1.SUBJECT = CurrentSubjectVM.Model.SUBJECT;
                    newSubj1.GenericRecs = CurrentSubjectVM.Model.GenericRecs;
                    newSubj1.CensusDocuments = CurrentSubjectVM.Model.CensusDocuments;
                    newSubj1.CivilRecs = CurrentSubjectVM.Model.CivilRecs;
                    newSubj1.ReligiousRecs = CurrentSubjectVM.Model.ReligiousRecs;
                    newSubj1.Directories = CurrentSubjectVM.Model.Directories;
                    newSubj1.LandRecords = CurrentSubjectVM.Model.LandRecords;
                    newSubj1.NewsRecords = CurrentSubjectVM.Model.NewsRecords;
                    newSubj1.CommunicationRecs = CurrentSubjectVM.Model.CommunicationRecs;
                    newSubj1.BusinessRecs = CurrentSubjectVM.Model.BusinessRecs;
                    newSubj1.HistoricalRecs = CurrentSubjectVM.Model.HistoricalRecs;
                    newSubj1.OtherRecords = CurrentSubjectVM.Model.OtherRecords;
                    newSubj1.ImageDocuments = CurrentSubjectVM.Model.ImageDocuments;

                    FillSubjectGroups(newSubj1, true);
                    UpdateAssertedTargetModels(CurrentSubjectVM.Groups, new ChangeTrackingCollection<AssertedTargetModelVM>(newSubj1.Groups.Select(g => { return new AssertedTargetModelVM(g); })));

                    // Counts from Count down to 1 and indexes with i - 1, which covers the same
                    // range as the other loops. With a count of 2 it visits index 1 and then index
                    // 0.
                    for (int i = CurrentSubjectVM.Groups.Count; i > 0; i--)
                    {
                        AssertedTargetModelVM gtvm = CurrentSubjectVM.Groups[i - 1];
                        if (gtvm.IsObsolete)
                            // remove it.
                            CurrentSubjectVM.Groups.RemoveAt(i - 1);
                        else
                            // resequence the subgroups.
                            ResequenceCollection(gtvm.SubGroups);

                    }
                    break;
            }
        }

        /// <summary>
        /// Builds one dataset row for a document's common content. The row starts from
        /// GetCommonContent, and AddCommonItemsFromDocument then adds the document's own items.
        /// Every common definition still absent after that gets a placeholder record, which is
        /// appended to docModel.CommonContentRecs and given a value in the row. The row is added to
        /// documentCommonData only once, after all definitions have been checked.
        /// </summary>
        private void FillCommonContent(DocumentDataModel docModel, DynDataSet documentCommonData)
        {
            Dictionary<string, object> rowData = GetCommonContent(docModel);

            AddCommonItemsFromDocument(rowData, docModel);

            // Add blank values for the common definitions that are not yet in the record.
            foreach (KeyValuePair<string, object> defpair in _TemplateLib.GetCommonDefs())
            {
                // Keys already present from stored content keep their loaded values and are not
                // overwritten by defaults.
                if (!rowData.ContainsKey(defpair.Key))
                {
                    // Add new record set.
                    DOCUMENTCOMMONCONTENT docContent = new DOCUMENTCOMMONCONTENT() { CONTENTID = -1 };

                    long descCodekey;
                    // Definitions whose key does not parse as a long are skipped: they go neither
                    // into CommonContentRecs nor into the row.
                    if (long.TryParse(defpair.Key, out descCodekey))
                    {
                        docContent.DOCUMENTID = docModel.DocumentID;
                        docContent.INFODESCCODE = descCodekey;

                        // get field model for this entry
                        FieldModel commonFieldModel = _TemplateLib.GetCommonFieldModel(descCodekey);

                        // Type, flags, sort settings and lookup table all come from the template's
                        // field model, while value, sort value and classification start empty or
                        // zero.
                        docContent.INFOTYPECODE = commonFieldModel.INFOTYPECODE;
                        docContent.PRIMARYCLASSIFICATION = 0;
                        docContent.SORTVALUE = "";
                        docContent.VALUE = "";
                        docContent.VALUESTRING = "";
                        docContent.ISDETAIL = false;
                        docContent.INPLACESUMMARY = commonFieldModel.INPLACESUMMARY;
                        docContent.VALUETYPE = commonFieldModel.VALUETYPE;
                        docContent.ISPLACETYPE = commonFieldModel.ISPLACETYPE;
                        docContent.ISSOURCEDETAIL = commonFieldModel.ISSOURCEDETAIL;
                        docContent.ISSOURCEFIELD = commonFieldModel.ISSOURCEFIELD;
                        docContent.SORTABLE = commonFieldModel.SORTABLE;
                        docContent.SORTTYPE = commonFieldModel.SORTTYPE;
                        docContent.TABLENAMEID = commonFieldModel.TABLENAMEID;
                        docContent.ISCONTENT = true;

                        // A Boolean field takes the definition's default value as text. When that
                        // default is null, VALUE stays "".
                        if (docContent.VALUETYPE == EInfoValueType.Boolean)
                        {
                            if (defpair.Value != null)
                                docContent.VALUE = defpair.Value.ToString();
                        }
                        // VALUE is still "" here for every non-Boolean type, so each Integer field
                        // starts with "0" in both VALUE and VALUESTRING.
                        if (docContent.VALUETYPE == EInfoValueType.Integer)
                        {
                            if (string.IsNullOrEmpty(docContent.VALUE))
                            {
                                // set defaults
                                docContent.VALUE = "0";
                                docContent.VALUESTRING = "0";
                            }
                        }

                        docModel.CommonContentRecs.Add(docContent);

                        // The row key is the parsed code turned back into a string, and the value
                        // is converted by TextToObject according to VALUETYPE, so an Integer field
                        // enters the row from the text "0".
                        rowData.Add(docContent.INFODESCCODE.ToString(), TextToObject(docContent.VALUE, docContent.VALUETYPE));
                    }                    
                }
            }
            documentCommonData.AddNewRecord(rowData);
        }

        /// <summary>
        /// Returns display text for a common item whose VALUE holds a numeric id in the table named
        /// by TABLENAMEID. An empty VALUE returns "". A value that does not parse as a long returns
        /// "" and leaves the item unchanged. Tables with no branch here return the VALUE text
        /// unchanged. On a successful parse, LOOKUPID and VALUESTRING on the item are set to the id
        /// and the resolved text.
        /// </summary>
        private string GetLookupFieldValue(DOCUMENTCOMMONCONTENT commonItem)
        {
            string foundValue = string.Copy(commonItem.VALUE);
            if (foundValue != "")
            {
                // some values need more lookup and assignment...
                EValueLookupTable lookupTable = (EValueLookupTable)commonItem.TABLENAMEID;
                // Place parts need both ISPLACETYPE and the PLACE_PART table, while the other
                // tables are matched on TABLENAMEID alone.
                if (commonItem.ISPLACETYPE && lookupTable == EValueLookupTable.PLACE_PART)
                {
                    try
                    {
                        long lookupValue;
                        if (long.TryParse(foundValue, out lookupValue))
                        {
                            DataAccess.PLACEPART pp = DataSvc.GetDataAccess().GetRecord<DataAccess.PLACEPART>(lookupValue);
                            // A missing record still stores the parsed id in LOOKUPID, but
                            // VALUESTRING and the result become "".
                            if (pp == null)
                                foundValue = "";
                            else
                                foundValue = pp.PLACENAME;

                            commonItem.LOOKUPID = lookupValue;
                            commonItem.VALUESTRING = foundValue;
                        }
                        else
                            foundValue = "";
                    }
                    catch (Exception)
                    {
                        // Any exception from the fetch is logged as a warning and the result
                        // becomes "". If the fetch itself threw, LOOKUPID and VALUESTRING on the
                        // item are not set.
                        LogUtil.Log(string.Format("DataService.DynCommonData: Place Part {0} not found in database.", foundValue), ELogPriority.Warning);
                        foundValue = "";
                    }
                }
                else if (lookupTable == EValueLookupTable.LIST_VALUE_LOOKUP)
                {
                    // This branch has no try block, so an exception from the fetch reaches the
                    // caller instead of being logged here.
                    long lookupValue;
                    if (long.TryParse(foundValue, out lookupValue))
                    {
                        DataAccess.LISTVALUELOOKUP lvl = DataSvc.GetDataAccess().GetRecord<DataAccess.LISTVALUELOOKUP>(lookupValue);
                        if (lvl == null)
                            foundValue = "";
                        else
                            foundValue = lvl.VALUE;

                        commonItem.LOOKUPID = lookupValue;
                        commonItem.VALUESTRING = foundValue;
                    }
                    else
                        foundValue = "";
                }
                else if (lookupTable == EValueLookupTable.EVENT_TYPE_LOOKUP)
                {
                    try
                    {
                        long lookupValue;
                        if (long.TryParse(foundValue, out lookupValue))
                        {
                            // Event types are fetched by code through GetEventTypeByCode, not
                            // through GetRecord by id as for the other tables.
                            DataAccess.EVENTTYPELOOKUP etl = DataSvc.GetDataAccess().GetEventTypeByCode(lookupValue);
                            if (etl == null)
                                foundValue = "";
                            else
                                foundValue = etl.EVENTTYPENAME;

                            commonItem.LOOKUPID = lookupValue;
                            commonItem.VALUESTRING = foundValue;
                        }
                        else
                            foundValue = "";
                    }
                    catch (Exception)
                    {
                        LogUtil.Log(string.Format("DataService.DynCommonData: Event {0} not found in database.", foundValue), ELogPriority.Warning);
                        foundValue = "";
                    }
                }
                else if (lookupTable == EValueLookupTable.MONTHS)
                {
                    // Month text format is read from the options on every call, so a change to the
                    // month name format or all-caps setting affects the next lookup.
                    bool toAbbrev = (DataSvc.ConfigService().GetOptions().MonthNameFormat == EDateNameFormat.Abbreviated);
                    bool toUpper = DataSvc.ConfigService().GetOptions().ShowMonthAllCaps;
                    long lookupValue;
                    if (long.TryParse(foundValue, out lookupValue))
                    {
                        // The parsed number indexes the month table for the current template's
                        // language, built with the abbreviation and case flags. For example, a
                        // VALUE of "3" indexes that table with 3.
                        foundValue = Constants.MonthLookup((ELangType)DataSvc.GetCurrentTemplate().LANGUAGE, toAbbrev, toUpper)[lookupValue];
                        commonItem.LOOKUPID = lookupValue;
                        commonItem.VALUESTRING = foundValue;
                    }
                    else
                        foundValue = "";
                }
            }
            // Holds the resolved text, "" on a failed or empty lookup, or the copied VALUE for
            // tables with no branch above.
            return foundValue;
        }
    }
}
