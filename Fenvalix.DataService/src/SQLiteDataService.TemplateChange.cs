/*
 * Moves the current document onto a newly chosen template while keeping as much of its content as
 * possible. ApplyTemplateChange reloads the unchanged document into DataContentLib1 to read the
 * old values, and takes the document already built for the new template from DataContentLib2. It
 * swaps the current document's common and per-subject detail records for the new ones, then copies
 * each old value across through the description-code mapping dictionaries. Old values with no
 * place in the new template are gathered into text and written into a description or remarks
 * column. It relies on the mapping dictionaries and the unmapped-field collections being filled
 * before it runs; it reads them but never changes them.
 */
namespace Fenvalix.DataService
{
    using System;
    using System.Collections.Generic;
    using System.Text;
    using System.Data.SqlClient;
    using Devart.Data.SQLite;
    using System.Windows;
    using System.Windows.Controls;
    using System.ComponentModel;
    using System.Linq;
    using Fenvalix.Common;
    using Fenvalix.Models;
    using Fenvalix.DataService.Wrappers;
    using System.Collections;
    using System.Dynamic;

   

  
    public partial class SQLiteDataService : IDataService
    {

        #region Private Methods
        /// <summary>
        /// The result is oCurDoc edited in place: new template code, new record objects, and values
        /// carried over from oDoc1. The oDoc1 records are written to as a scratch area (preset
        /// values and unmapped text go into them) before being copied.
        /// </summary>
        private void ApplyTemplateChange()
        {
            // Any exception is logged and rethrown, and nothing is rolled back, so a failure part
            // way through leaves the document partly converted.
            try
            {
                // oCurDoc is the document this service holds, and it is the one that ends up on
                // the new template.
                DocumentDataModelVM oCurDoc = GetCurrentDocument();

                //Go get the same document from a different template code.

                //************************************************************************************************
                //******   THIS IS A TEMPORARY KLUDGE.    The current design of template changing does not     ***
                //******   allow for the current document to be the same TemplateCode as the new current doc ***
                //******   SO we have to get the ORIGINAL unchanged (as far as the template) content later.                ***
                //************************************************************************************************

                DataContentLib1.LoadCurrentDocument(oCurDoc.DocumentID);
                // After the reload, oDoc1 holds the values as they were under the old template,
                // and it is the source of every value copied below (oldRecords and oldDetailRec).
                DocumentDataModelVM oDoc1 = DataContentLib1.GetCurrentDocument();
                //Get the old template format type.
                ETemplateFormatType iOldTemplateID = (ETemplateFormatType)TemplateLib1.GetTemplateVM().FORMATTYPE;

                //Back to where we were
                DocumentDataModelVM oDoc2 = DataContentLib2.GetCurrentDocument();

                //This is set in the DataContentLib, but that is different than where we are
                //So set it also here.
                oCurDoc.WasConverted = true;
                // The label comes from TemplateLib1, which still describes the old template at
                // this point.
                oCurDoc.PrevTemplateLabel = TemplateLib1.GetTemplateVM().SHORTLABEL;

                //Set to current template code
                //This is not a good idea, but the TEMPLATECODE is now shared with the model VM
                //And we need to keep this the way it is to work with the new template.
                oCurDoc.TEMPLATECODE = DataContentLib2.GetCurrentDocument().TEMPLATECODE;
                // Custom columns follow the new template, because the content records below are
                // also taken from oDoc2.
                oCurDoc.CUSTOMCOLUMNS = oDoc2.CUSTOMCOLUMNS;

                // The old template is cleared before the new one is loaded by code. A null
                // TEMPLATECODE becomes 0 through GetValueOrDefault.
                ClearCurrentTemplate();

                ResetCurrentTemplate(oCurDoc.TEMPLATECODE.GetValueOrDefault(), 
                    0,      //lDefaultCode.., is not used at all
                    true);

                //Reset the fields in the case of an MPE templatecode
                long? lSourceTemplateCode = oCurDoc.SOURCE.SOURCETEMPLATECODE;

                //This is a trick.  The descriptions of these fields is set 
                //in the tbl_infoDEsc and alters the source fields
                //As far as their descriptions are concerned
                //This resets them back to the MPE values
                if (lSourceTemplateCode != TemplateLib.SourceTemplateCode())
                {
                    // Runs only when the document's source template code differs from the one
                    // TemplateLib reports now.
                    TemplateLib.ResetSourceFieldSet(lSourceTemplateCode);
                }

                //Clear the filled fields
                for (int iCounter = oCurDoc.CommonContentRecs.Count - 1; iCounter >= 0; iCounter--)
                {
                    // Removing from the end keeps the indexes of the records still to be removed
                    // valid.
                    oCurDoc.CommonContentRecs.RemoveAt(iCounter);
                }

                //NOTE:  We are getting the document in DataContentLib2, so use the CommonContentRecs from there.
                for (int iCounter = 0; iCounter < oDoc2.CommonContentRecs.Count; iCounter++)
                {
                    // Content records are added in oDoc2's order, so the new template's layout
                    // decides which records exist.
                    oCurDoc.CommonContentRecs.Add(oDoc2.CommonContentRecs[iCounter]);
                }

                //This is HIGHLY dangerous.  It is against every methodology I have ever written
                //It completely breaks the pattern.  DO NOT DO ANYWHERE ELSE!!
                //we don't want that record at all.
                oCurDoc.CommonContent.Records.RemoveAt(0);

                // After the removal, Records[0] is this added record only when the list held
                // exactly one record before.
                oCurDoc.CommonContent.Records.Add(oDoc2.CommonContent.Records[0]);
                // newRecords is the record that receives values, and oldRecords is the original
                // record they are read from.
                dynamic newRecords = oCurDoc.CommonContent.Records[0];
                dynamic oldRecords = oDoc1.CommonContent.Records[0];
                // Both records wrap ExpandoObjects, and these dictionary views give their column
                // names as keys: srcDict is enumerated, and dstDict is used to test which columns
                // the new record has.
                IDictionary<string, object> srcDict = (ExpandoObject)((ExpandoVM)oldRecords).Model;
                IDictionary<string, object> dstDict = (ExpandoObject)((ExpandoVM)newRecords).Model;
                //NO TOUCHIE.  end

                StringBuilder unmappedInfo = new StringBuilder();
                // Each unmapped common field contributes its old value and header label to
                // unmappedInfo. Common fields get no band labels.
                foreach(MappedFieldModel mField in _CommonUnmappedFieldsCollection)
                {
                    string column = mField.FieldModel.INFODESCCODE.ToString();
                    // The column name is the field's INFODESCCODE as text. A null value here
                    // throws, and the outer handler logs and rethrows it.
                    string value = oldRecords[column].ToString();
                    string bandLabels = "";
                    //Use those labels
                    AppendUnmappedValueString(unmappedInfo, bandLabels, mField.FieldModel.HEADERLABEL, value);
                }
                //Get the description code that relates to an account number (50922524713898100L).
                string oldAccountNum = string.Empty;
                // CommonContentRecs now holds the new template's records, so oldAccountNum is a
                // new-template code. It is later compared with keys that have already been mapped.
                foreach (DOCUMENTCOMMONCONTENTVM curContent in oCurDoc.CommonContentRecs)
                {
                    // Only the first record with the description info type is used. If none
                    // matches, oldAccountNum stays empty and no column receives the unmapped text.
                    if (curContent.INFOTYPECODE == Constants.DOC_DESC_INFOTYPECODE)
                    {
                        oldAccountNum = curContent.INFODESCCODE.ToString();
                        break;
                    }
                }
                // For each old-to-new code pair, a preset value on the target field overwrites the
                // old column, so the copy loop below carries the preset into the new record.
                foreach (KeyValuePair<long, long> infoCode in _CommonDescCodeMapping)
                {
                    long srcDescCode = infoCode.Key;
                    long targetDescCode = infoCode.Value;
                    foreach (Fenvalix.Models.FieldModel fModel in _TargetFieldsCollection)
                    {
                        if (fModel.INFODESCCODE == targetDescCode)
                        {
                            // A target field with no preset leaves the old value alone. Only the
                            // first target field with the matching code is looked at.
                            if(string.IsNullOrEmpty(fModel.PRESETVALUE))
                            {
                                break;
                            }
                            //We have a match in info desc codes!  So put the preset value of the target
                            //into the column of the source desc code.
                            foreach (Fenvalix.Models.FieldModel srcModel in _SrcFieldsCollection)
                            {
                                if (srcDescCode == srcModel.INFODESCCODE)
                                {
                                    // The old value is reported only when the source field had no
                                    // preset of its own, so it was data the user entered.
                                    if(string.IsNullOrEmpty(srcModel.PRESETVALUE))
                                    {
                                        
                                        string column = srcDescCode.ToString();
                                        string oldValue = oldRecords[column].ToString();
                                        // Case-insensitive: an old "OPEN" against a preset "open"
                                        // is not reported, but "Closed" against "open" is appended
                                        // under the source field's header label.
                                        if(string.Compare(oldValue,fModel.PRESETVALUE, true) != 0)
                                        {
                                            AppendUnmappedValueString(unmappedInfo, "", srcModel.HEADERLABEL, oldValue);
                                        }
                                    }
                                    // The preset is written into oDoc1's record, under the source
                                    // code, so the mapping step below moves it to the target
                                    // column.
                                    oldRecords[srcDescCode.ToString()] = fModel.PRESETVALUE;
                                    break;
                                }
                            }
                            break;
                        }
                    }
                }
                // The keys are copied to a list first, so the loop does not enumerate the record's
                // key set while assigning into that same record.
                foreach(string key in srcDict.Keys.ToList())
                {
                    string fieldType = string.Empty;
                    long fTypeTemp;
                    // Numeric keys are description codes and are translated through
                    // _CommonDescCodeMapping; for example, with a pair 101→205, key "101" becomes
                    // fieldType "205". Numeric keys without an entry keep an empty fieldType.
                    if(long.TryParse(key, out fTypeTemp))
                    {
                        if (_CommonDescCodeMapping.ContainsKey(fTypeTemp))
                        {
                            fTypeTemp = _CommonDescCodeMapping[fTypeTemp];
                            fieldType = fTypeTemp.ToString();
                        }
                    }
                    else if (!string.IsNullOrEmpty(key) && System.Char.IsLetter(key[0]))
                    {
                        fieldType = key;
                    }
                    // The column that matches the description code gets the unmapped text, a
                    // heading and the original value, and these are written even when unmappedInfo
                    // is empty.
                    if(!string.IsNullOrEmpty(oldAccountNum) && string.Compare(fieldType, oldAccountNum) == 0)
                    {
                        oldRecords[key] = "Field content that could not be converted:" + Environment.NewLine + unmappedInfo.ToString() + Environment.NewLine
                            + "Original Description:" + Environment.NewLine + oldRecords[key].ToString();
                    }
                    // Only columns that exist in the new record receive a value, so anything
                    // without a target column is dropped here.
                    if(dstDict.ContainsKey(fieldType))
                    {
                        newRecords[fieldType] = oldRecords[key];
                    }
                }
                // The new-template document's subjects are rebuilt below, one for each subject of
                // oCurDoc and in the same order.
                oDoc2.DocSubjects.Clear();

                //In next loop, '.Remove' will clear fields from updated record 1... We are trying to copy all.
                oCurDoc.DetailContent.Records.Clear();
                // iCounter indexes oCurDoc's subjects, oDoc2's subjects, oDoc2's detail records
                // and oDoc1's detail records at once, so all four must follow the same subject
                // order.
                for (int iCounter = 0; iCounter < oCurDoc.DocSubjects.Count; iCounter++)
                {
                    DocumentSubjectModelVM vmSub = oCurDoc.DocSubjects[iCounter];
                    //We need to clear the contents in case of changes of subject types.
                    for (int jCount = vmSub.DetailContentRecs.Count - 1; jCount >= 0; jCount--)
                    {
                        vmSub.DetailContentRecs.RemoveAt(jCount);
                    }
                    // lSubjIndex is how many subjects the new-template document holds now, so each
                    // new subject document takes the next position.
                    long lSubjIndex = DataContentLib2.GetCurrentDocument().DocSubjects.Count;
                    ESubjectType type = (ESubjectType)vmSub.Subject.SUBJECTTYPE;
                    // Only the five listed subject types get a new subject document built for the
                    // new template.
                    switch (type)
                    {
                        case ESubjectType.Person:
                            DataContentLib2.GetCurrentDocument().DocSubjects.Add(
                                DataContentLib2.NewSubjDocument(lSubjIndex, (int)ESubjectType.Person, null));
                            break;
                        case ESubjectType.Business:
                            DataContentLib2.GetCurrentDocument().DocSubjects.Add(
                                DataContentLib2.NewSubjDocument(lSubjIndex, (int)ESubjectType.Business, null));
                            break;
                        case ESubjectType.Building:
                            DataContentLib2.GetCurrentDocument().DocSubjects.Add(
                                DataContentLib2.NewSubjDocument(lSubjIndex, (int)ESubjectType.Building, null));
                            break;
                        case ESubjectType.Ship:
                            DataContentLib2.GetCurrentDocument().DocSubjects.Add(
                                DataContentLib2.NewSubjDocument(lSubjIndex, (int)ESubjectType.Ship, null));
                            break;
                        case ESubjectType.Artifact:
                            DataContentLib2.GetCurrentDocument().DocSubjects.Add(
                                DataContentLib2.NewSubjDocument(lSubjIndex, (int)ESubjectType.Artifact, null));
                            break;
                    }

                    // The detail records of the freshly built subject replace the ones just
                    // removed from vmSub.
                    ChangeTrackingCollection<DOCUMENTDETAILSCONTENTVM> detailRecs = oDoc2.DocSubjects[iCounter].DetailContentRecs;
                  
                    for (int iCount = 0; iCount < detailRecs.Count; iCount++)
                    {
                       vmSub.DetailContentRecs.Add(detailRecs[iCount]);
                    }

                    // DetailContent.Records was cleared before the loop, so the record added here
                    // sits at index iCounter and lines up with the subject.
                    oCurDoc.DetailContent.Records.Add(oDoc2.DetailContent.Records[iCounter]);
                    dynamic oldDetailRec = oDoc1.DetailContent.Records[iCounter];
                    dynamic newDetailRec = oCurDoc.DetailContent.Records[iCounter];

                    //These need to be updated to the new detail record.
                    newDetailRec.LinkedIndex = vmSub.SUBJDOCLINK.SUBJECTDOCUMENTID; 
                    // The new detail record takes its link, subject ID and type from the existing
                    // subject, not from the record the new template built.
                    newDetailRec.SubjectID = vmSub.SUBJDOCLINK.SUBJECTID; 
                    newDetailRec.SubjectType = vmSub.Subject.SUBJECTTYPE;
                   
                    // Name parts come from the old record's fixed Name1 to Name4 columns, whatever
                    // the description-code mapping says.
                    newDetailRec.Surname = oldDetailRec["Name1"].ToString();
                    newDetailRec.GivenName = oldDetailRec["Name2"].ToString();
                    newDetailRec.Title = oldDetailRec["Name3"].ToString();
                    newDetailRec.Suffix = oldDetailRec["Name4"].ToString();

                    newDetailRec.Sex = oldDetailRec["SEX"].ToString();

                    // A name counts as locked when the old record had a surname or a given name;
                    // for example, an empty surname with given name "Ann" gives true.
                    newDetailRec.NameLocked = !(string.IsNullOrEmpty(oldDetailRec.Surname) && string.IsNullOrEmpty(oldDetailRec.GivenName));
                    newDetailRec.SexLocked = !string.IsNullOrEmpty(oldDetailRec.Sex);

                    // From here on the dictionaries point at the detail records, and the unmapped
                    // text and target code start fresh, so text from one subject never reaches
                    // another.
                    srcDict = (ExpandoObject)((ExpandoVM)oldDetailRec).Model;
                    dstDict = (ExpandoObject)((ExpandoVM)newDetailRec).Model;
                    //Clear out the field labels so we don't confuse the issue
                    unmappedInfo = new StringBuilder();                   
                    oldAccountNum = string.Empty;
                    ESubjectType subjectType = (ESubjectType)vmSub.Subject.SUBJECTTYPE;


                    // The subject type chooses which unmapped-field collection is reported. The
                    // remarks column is the first detail record whose info type is the remarks
                    // grid or the remarks memo.
                    switch (subjectType)
                    {
                        case ESubjectType.Person:
                            foreach (MappedFieldModel mField in _UnmappedPersonFieldsCollection)
                            {
                                string column = mField.FieldModel.INFODESCCODE.ToString();
                                string value = oldDetailRec[column].ToString();
                                string bandLabels = string.Empty;
                                if (iOldTemplateID == ETemplateFormatType.MPE)
                                {
                                    // Band labels are added only when the old template used the
                                    // MPE format; they are looked up in the old template by code
                                    // and page.
                                    bandLabels = TemplateLib1.GetBandLabelsForColumn(mField.FieldModel.INFODESCCODE, mField.FieldModel.PAGE);
                                }
                                AppendUnmappedValueString(unmappedInfo, bandLabels, mField.FieldModel.HEADERLABEL, value);
                            }
                            foreach (DOCUMENTDETAILSCONTENTVM curContent in vmSub.DetailContentRecs)
                            {
                                //This is true for English and Russian
                                if (curContent.INFOTYPECODE == Constants.DOC_REMARKS_GRID_INFOTYPECODE || curContent.INFOTYPECODE == Constants.DOC_REMARKS_MEMO_INFOTYPECODE)
                                {
                                    oldAccountNum = curContent.INFODESCCODE.ToString();
                                    break;
                                }
                            }

                            break;
                        // Same steps as for a person, using the business unmapped fields.
                        case ESubjectType.Business:

                            foreach (MappedFieldModel mField in _UnmappedBusFieldsCollection)
                            {
                                string column = mField.FieldModel.INFODESCCODE.ToString();
                                string value = oldDetailRec[column].ToString();
                                string bandLabels = string.Empty;
                                if (iOldTemplateID == ETemplateFormatType.MPE)
                                {
                                    bandLabels = TemplateLib1.GetBandLabelsForColumn(mField.FieldModel.INFODESCCODE, mField.FieldModel.PAGE);
                                }
                                AppendUnmappedValueString(unmappedInfo, bandLabels, mField.FieldModel.HEADERLABEL, value);
                            }
                            foreach (DOCUMENTDETAILSCONTENTVM curContent in vmSub.DetailContentRecs)
                            {
                                //This is true for English and Russian
                                if (curContent.INFOTYPECODE == Constants.DOC_REMARKS_GRID_INFOTYPECODE || curContent.INFOTYPECODE == Constants.DOC_REMARKS_MEMO_INFOTYPECODE)
                                {
                                    oldAccountNum = curContent.INFODESCCODE.ToString();
                                    break;
                                }
                            }
                            break;
                        // Same steps as for a person, using the building unmapped fields.
                        case ESubjectType.Building:

                            foreach (MappedFieldModel mField in _UnmappedBldgFieldsCollection)
                            {
                                string column = mField.FieldModel.INFODESCCODE.ToString();
                                string value = oldDetailRec[column].ToString();
                                string bandLabels = string.Empty;
                                if (iOldTemplateID == ETemplateFormatType.MPE)
                                {
                                    bandLabels = TemplateLib1.GetBandLabelsForColumn(mField.FieldModel.INFODESCCODE, mField.FieldModel.PAGE);
                                }
                                AppendUnmappedValueString(unmappedInfo, bandLabels, mField.FieldModel.HEADERLABEL, value);
                            }
                            foreach (DOCUMENTDETAILSCONTENTVM curContent in vmSub.DetailContentRecs)
                            {
                                //This is true for English and Russian
                                if (curContent.INFOTYPECODE == Constants.DOC_REMARKS_GRID_INFOTYPECODE || curContent.INFOTYPECODE == Constants.DOC_REMARKS_MEMO_INFOTYPECODE)
                                {
                                    oldAccountNum = curContent.INFODESCCODE.ToString();
                                    break;
                                }
                            }
                            break;
                        // Same steps as for a person, using the ship unmapped fields.
                        case ESubjectType.Ship:

                            foreach (MappedFieldModel mField in _UnmappedShipFieldsCollection)
                            {
                                string column = mField.FieldModel.INFODESCCODE.ToString();
                                string value = oldDetailRec[column].ToString();
                                string bandLabels = string.Empty;
                                if (iOldTemplateID == ETemplateFormatType.MPE)
                                {
                                    bandLabels = TemplateLib1.GetBandLabelsForColumn(mField.FieldModel.INFODESCCODE, mField.FieldModel.PAGE);
                                }
                                AppendUnmappedValueString(unmappedInfo, bandLabels, mField.FieldModel.HEADERLABEL, value);
                            }
                            foreach (DOCUMENTDETAILSCONTENTVM curContent in vmSub.DetailContentRecs)
                            {
                                //This is true for English and Russian
                                if (curContent.INFOTYPECODE == Constants.DOC_REMARKS_GRID_INFOTYPECODE || curContent.INFOTYPECODE == Constants.DOC_REMARKS_MEMO_INFOTYPECODE)
                                {
                                    oldAccountNum = curContent.INFODESCCODE.ToString();
                                    break;
                                }
                            }
                            break;
                        // Same steps as for a person, using the artifact unmapped fields.
                        case ESubjectType.Artifact:

                            foreach (MappedFieldModel mField in _UnmappedArtifactFieldsCollection)
                            {
                                string column = mField.FieldModel.INFODESCCODE.ToString();
                                string value = oldDetailRec[column].ToString();
                                string bandLabels = string.Empty;
                                if (iOldTemplateID == ETemplateFormatType.MPE)
                                {
                                    bandLabels = TemplateLib1.GetBandLabelsForColumn(mField.FieldModel.INFODESCCODE, mField.FieldModel.PAGE);
                                }
                                AppendUnmappedValueString(unmappedInfo, bandLabels, mField.FieldModel.HEADERLABEL, value);
                            }
                            foreach (DOCUMENTDETAILSCONTENTVM curContent in vmSub.DetailContentRecs)
                            {
                                //This is true for English and Russian
                                if (curContent.INFOTYPECODE == Constants.DOC_REMARKS_GRID_INFOTYPECODE || curContent.INFOTYPECODE == Constants.DOC_REMARKS_MEMO_INFOTYPECODE)
                                {
                                    oldAccountNum = curContent.INFODESCCODE.ToString();
                                    break;
                                }
                            }
                    
                            break;
                    }
                    // Same key translation as for the common record, but the mapping dictionary is
                    // chosen by subject type. A subject type outside the five cases leaves every
                    // numeric key unmapped.
                    foreach (string key in srcDict.Keys.ToList())
                    {
                        string fieldType = string.Empty;
                        long fTypeTemp;
                        if(long.TryParse(key, out fTypeTemp))
                        {
                            switch (subjectType)
                            {
                                case ESubjectType.Person:
                                    if (_PersonDescCodeMapping.ContainsKey(fTypeTemp))
                                    {
                                        fTypeTemp = _PersonDescCodeMapping[fTypeTemp];
                                        fieldType = fTypeTemp.ToString();
                                    }
                                    break;
                                case ESubjectType.Business:
                                    if (_BusinessDescCodeMapping.ContainsKey(fTypeTemp))
                                    {
                                        fTypeTemp = _BusinessDescCodeMapping[fTypeTemp];
                                        fieldType = fTypeTemp.ToString();
                                    }
                                    break;
                                case ESubjectType.Building:
                                    if (_BuildingDescCodeMapping.ContainsKey(fTypeTemp))
                                    {
                                        fTypeTemp = _BuildingDescCodeMapping[fTypeTemp];
                                        fieldType = fTypeTemp.ToString();
                                    }
                                    break;
                                case ESubjectType.Ship:
                                    if (_ShipDescCodeMapping.ContainsKey(fTypeTemp))
                                    {
                                        fTypeTemp = _ShipDescCodeMapping[fTypeTemp];
                                        fieldType = fTypeTemp.ToString();
                                    }
                                    break;
                                case ESubjectType.Artifact:
                                    if (_ArtifactDescCodeMapping.ContainsKey(fTypeTemp))
                                    {
                                        fTypeTemp = _ArtifactDescCodeMapping[fTypeTemp];
                                        fieldType = fTypeTemp.ToString();
                                    }
                                    break;
                            }
                        }
                        else if (!string.IsNullOrEmpty(key) && System.Char.IsLetter(key[0]))
                        {
                            fieldType = key;
                        }
                        // Unlike the common record, the remarks column gets only the unmapped
                        // text, a blank line and the old value, with no headings.
                        if (!string.IsNullOrEmpty(oldAccountNum) && string.Compare(fieldType, oldAccountNum) == 0)
                        {
                            oldDetailRec[key] = unmappedInfo.ToString() + Environment.NewLine + Environment.NewLine + oldDetailRec[key].ToString();
                        }
                        if (dstDict.ContainsKey(fieldType))
                        {
                            // Values move only into columns the new detail record has. Keys with
                            // no mapping or no target column are not copied.
                            newDetailRec[fieldType] = oldDetailRec[key];
                        }
                    }
                }

            }
            catch (Exception ex)
            {

                // The failure is logged first as a message and then with the exception itself.
                LogUtil.Log("Error in ApplyTemplateChange.", ELogPriority.Error);
                LogUtil.LogException(ex);
                // The exception goes on to the caller after logging, so the template change is
                // reported as failed.
                throw ex;

            }
        }
        #endregion
    }
}
