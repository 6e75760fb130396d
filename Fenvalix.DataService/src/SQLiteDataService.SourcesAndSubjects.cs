/*
 * Gives callers one entry point for source, source-template, subject and source-subject link
 * operations, mostly by forwarding each call to DataContentLib or, in the process wizard editor
 * context, to DataContentLib3. Many getters and savers first check FenvalixDBReady(); when it
 * fails they log the failure and return null or do nothing, so callers must cope with null
 * results. The save and delete methods for the current source and subject record an activity
 * through AddActivity and broadcast Messenger string messages so other lists reload. The link
 * analysis methods query GetDataAccess() directly, and FindDocSubjSex reads a sex value from the
 * current details layout and normalizes it.
 */
using System.Windows;
using System.Collections.ObjectModel;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Fenvalix.Models;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using DevExpress.Mvvm;
using Fenvalix.DataService.Wrappers;
using Fenvalix.AccessSupport;
using DevExpress.XtraPrinting;
using RESEARCHTARGETLINK = Fenvalix.DataAccess.RESEARCHTARGETLINK;
using SOURCECATEGORYFORMLOOKUP = Fenvalix.Models.SOURCECATEGORYFORMLOOKUP;
using SOURCECATEGORYLOOKUP = Fenvalix.Models.SOURCECATEGORYLOOKUP;
using SOURCEFIELDDESCRIPTOR = Fenvalix.Models.SOURCEFIELDDESCRIPTOR;
using SOURCETEMPLATE = Fenvalix.Models.SOURCETEMPLATE;
using SOURCETYPELOOKUP = Fenvalix.Models.SOURCETYPELOOKUP;
using SUBJECT = Fenvalix.Models.SUBJECT;

namespace Fenvalix.DataService
{
    // <summary>
    // Implementation of IDataService
    // </summary>
    public partial class SQLiteDataService : IDataService
    {
        #region Source Methods

        /// <summary>
        /// Delegates to DataContentLib.LoadCurrentSource. When the database check fails it logs
        /// without the database path, unlike most guarded methods below, which also pass
        /// GetDbPath().
        /// </summary>
        public SOURCEVM LoadCurrentSource(long sourceID)
        {            
            // This stays null when the database is not ready, so callers must handle null. The
            // same pattern holds for every getter below that checks FenvalixDBReady.
            SOURCEVM CurrentSourceInLib = null;
            if (FenvalixDBReady())
            {
                CurrentSourceInLib = DataContentLib.LoadCurrentSource(sourceID);
            }
            else
                LogUtil.Log("DataService.LoadCurrentSource: Database not available. ");

            return CurrentSourceInLib;
        }
        /// <summary>
        /// Forwards a single field value into the source model with no database check, so it relies
        /// on DataContentLib already holding a loaded source.
        /// </summary>
        public void PostToSourceModel(long infoTypeCode, object value, EInfoValueType valueType)
        {
            DataContentLib.PostToSourceModel(infoTypeCode, value, valueType);
        }

        public void SaveCurrentSource()
        {
            // The change flag and IsNew are read before DataContentLib.SaveCurrentSource runs, so
            // the recorded activity reflects the source's state before the save.
            bool IsChanged = CurrentSourceIsChanged();
            EActivityAction action = EActivityAction.Modified;
            if (GetCurrentSource().IsNew)
                action = EActivityAction.Added;
            
            // There is no FenvalixDBReady check here. This relies on a current source already
            // being loaded, because GetCurrentSource().IsNew is dereferenced above.
            DataContentLib.SaveCurrentSource();

            // An activity is recorded only if something changed, but the three refresh messages
            // below are sent on every save.
            if (IsChanged)
                AddActivity(action, GetCurrentSource());

            //notify other lists to refresh
            Messenger.Default.Send("REFRESH THE SOURCES LIST");
            // Documents and repositories lists are told to refresh as well as sources, so any of
            // those views showing source data picks up the save.
            Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
            Messenger.Default.Send("REFRESH THE REPOSITORIES LIST");
        }

        public bool CancelSourceSave()
        {
            return DataContentLib.CancelSourceSave();
        }

        public void DeleteSource(long sourceID, EEditorContext editorContext)
        {
            if (FenvalixDBReady())
            {
                // Only the process wizard context deletes through DataContentLib3. Every other
                // EEditorContext value goes to DataContentLib.
                if (editorContext == EEditorContext.ProcessWizard)
                    DataContentLib3.DeleteSource(sourceID);
                else
                    DataContentLib.DeleteSource(sourceID);

                // The refresh message is sent only when the delete was attempted; the not-ready
                // branch just logs.
                Messenger.Default.Send("REFRESH THE SOURCES LIST");
            }
            else
                LogUtil.Log("DataService.DeleteSource: Database not available. ", GetDbPath());
        }

        /// <summary>
        /// A sourceID of zero or less means create: for example, GetSource(0, 12) builds a new
        /// source from template code 12, while GetSource(45) loads source 45. No database check is
        /// made on either path.
        /// </summary>
        public SOURCEVM GetSource(long sourceID, long? srcTemplateCode = null, EEditorContext editorContext = EEditorContext.Source)
        {
            if (editorContext == EEditorContext.ProcessWizard)
            {
                if (sourceID <= 0)
                    return DataContentLib3.CreateNewSource(srcTemplateCode);
                else
                    return DataContentLib3.LoadSourceVM(sourceID);
            }
            else
            {
                if (sourceID <= 0)
                    return DataContentLib.CreateNewSource(srcTemplateCode);
                else
                    return DataContentLib.LoadSourceVM(sourceID);
            }
        }

        /// <summary>
        /// Routes the save by editor context, the same way as GetSource, so a view model should be
        /// saved with the same context it was obtained with.
        /// </summary>
        public void SaveSourceModel(SOURCEVM sourceVM, EEditorContext editorContext)
        {
            if (editorContext == EEditorContext.ProcessWizard)
                DataContentLib3.SaveSourceModel(sourceVM);
            else
                DataContentLib.SaveSourceModel(sourceVM);
        }

        /// <summary>
        /// Returns null after showing an error dialog when the template code is missing or
        /// negative; zero is accepted.
        /// </summary>
        public SOURCEVM ChangeSourceType(long? newCiteTemplateCode, SOURCEVM sourceVM, EEditorContext editorContext)
        {
            //check if source actually has new type code first
            if (!newCiteTemplateCode.HasValue || newCiteTemplateCode < 0)
            {
                LogUtil.Log("Attempted to change source type using an invalid template code");
                // The error is surfaced to the user through _dialogService as well as logged, so
                // callers only need to handle the null return.
                _dialogService.ShowErrorMessage("Source type change cannot be properly completed due to invalid source template code.", "Invalid Operation");
                return null;
            }
            else
                sourceVM.SOURCETEMPLATECODE = newCiteTemplateCode;

            if (editorContext == EEditorContext.ProcessWizard)
                return DataContentLib3.ChangeOfSourceType(newCiteTemplateCode, sourceVM, editorContext);
            else
                return DataContentLib.ChangeOfSourceType(newCiteTemplateCode, sourceVM, editorContext);
        }

        /// <summary>
        /// Copies content from the previous source view model into the new one, using the library
        /// chosen by editor context. It has no database check.
        /// </summary>
        public void TransferSourceContent(SOURCEVM prevSource, SOURCEVM newSource, EEditorContext editorContext)
        {
            if (editorContext == EEditorContext.ProcessWizard)
                DataContentLib3.TransferSourceContent(prevSource, newSource);
            else
                DataContentLib.TransferSourceContent(prevSource, newSource);
        }

        public void SaveSourceTemplates(SourceTemplatesModelVM sourceTemplatesModel)
        {
            // The save is skipped, not deferred, when the database is not ready; only a log entry
            // records that it did not happen.
            if (FenvalixDBReady())
                DataContentLib.SaveSourceTemplates(sourceTemplatesModel);
            else
                LogUtil.Log("DataService.SaveSourceTemplates: Database not available. ", GetDbPath());
        }

        public SourceCategoryFormsVM GetSourceCategoryForms()
        {
            SourceCategoryFormsVM categoryForms = null;
            if (FenvalixDBReady())
            {
                categoryForms = DataContentLib.GetSourceCategoryForms();
            }
            else
                LogUtil.Log("DataService.GetSourceCategoryTypes: Database not available. ", GetDbPath());

            return categoryForms;
        }

        public SourceCategoriesVM GetSourceCategories()
        {
            SourceCategoriesVM sourceCategories = null;
            if (FenvalixDBReady())
            {
                sourceCategories = DataContentLib.GetSourceCategories();
            }
            else
                LogUtil.Log("DataService.GetSourceCategories: Database not available. ", GetDbPath());

            return sourceCategories;
        }

        /// <summary>
        /// Returns the library's list directly, with no database check.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> SourceFieldInfoTypeList()
        {
            return DataContentLib.SourceFieldInfoTypeList();
        }

        public SourceTypesModelVM GetSourceTypes()
        {
            SourceTypesModelVM sourceTypes = null;
            if (FenvalixDBReady())
            {
                sourceTypes = DataContentLib.GetSourceTypes();
            }
            else
                LogUtil.Log("DataService.GetSourceTypes: Database not available. ", GetDbPath());

            return sourceTypes;
        }

        public SourceTemplatesModelVM GetSourceTemplates()
        {
            SourceTemplatesModelVM sourceTemplate = null;
            if (FenvalixDBReady())
            {
                sourceTemplate = DataContentLib.GetSourceTemplates();
            }
            else
                LogUtil.Log("DataService.GetSourceTemplates: Database not available. ", GetDbPath());

            return sourceTemplate;
        }

        public SourceTemplateFormatModelVM GetSourceTemplateFormat(long sourceTypeCode, string sourceTypeName)
        {
            SourceTemplateFormatModelVM sourceTemFormat = null;
            if (FenvalixDBReady())
            {
                sourceTemFormat = DataContentLib.GetSourceTemplateFormat(sourceTypeCode, sourceTypeName);
            }
            else
                LogUtil.Log("DataService.GetSourceTemplateFormat: Database not available. ", GetDbPath());

            return sourceTemFormat;
        }

        public SOURCECATEGORYFORMLOOKUP GetSourceCategoryForm(long categoryFormCode)
        {
            SOURCECATEGORYFORMLOOKUP sourceCategory = null;
            if (FenvalixDBReady())
            {
                sourceCategory = DataContentLib.GetSourceCategoryForm(categoryFormCode);
            }
            else
                LogUtil.Log("DataService.GetSourceCategoryType: Database not available. ", GetDbPath());

            return sourceCategory;
        }

        /// <summary>
        /// infoTypeLabel and IsNew are optional and are forwarded unchanged to
        /// DataContentLib.GetSourceFieldDescriptor.
        /// </summary>
        public SOURCEFIELDDESCRIPTOR GetSourceFieldDescriptor(long sourceTypeCode, long infoTypeCode, string infoTypeLabel = null, bool IsNew = false)
        {
            SOURCEFIELDDESCRIPTOR srcDescriptor = null;
            if (FenvalixDBReady())
            {
                srcDescriptor = DataContentLib.GetSourceFieldDescriptor(sourceTypeCode, infoTypeCode, infoTypeLabel, IsNew);
            }
            else
                LogUtil.Log("DataService.GetSourceFieldDescriptor: Database not available. ", GetDbPath());

            return srcDescriptor;
        }

        public void SaveSourceCategoryForms(SourceCategoryFormsVM sourceCategoryFormsModel)
        {
            if (FenvalixDBReady())
                DataContentLib.SaveSourceCategoryForms(sourceCategoryFormsModel);
            else
                LogUtil.Log("DataService.SaveSourceCategoryTypes: Database not available. ", GetDbPath());
        }

        public void SaveSourceCategories(SourceCategoriesVM sourceCategoriesModel)
        {
            if (FenvalixDBReady())
                DataContentLib.SaveSourceCategories(sourceCategoriesModel);
            else
                LogUtil.Log("DataService.SaveSourceCategories: Database not available. ", GetDbPath());
        }

        public void SaveSourceTypes(SourceTypesModelVM sourceTypesModel)
        {
            if (FenvalixDBReady())
                DataContentLib.SaveSourceTypes(sourceTypesModel);
            else
                LogUtil.Log("DataService.SaveSourceTypes: Database not available. ", GetDbPath());
        }

        public SOURCETYPELOOKUP GetSourceType(long sourceTypeCode)
        {            
            SOURCETYPELOOKUP sourceType = null;
            if (FenvalixDBReady())
            {
                sourceType = DataContentLib.GetSourceType(sourceTypeCode);
            }
            else
                LogUtil.Log("DataService.GetSourceType: Database not available. ", GetDbPath());

            return sourceType;
        }

        public SOURCECATEGORYLOOKUP GetSourceCategory(long categoryCode)
        {
            SOURCECATEGORYLOOKUP sourceCategory = null;
            if (FenvalixDBReady())
            {
                sourceCategory = DataContentLib.GetSourceCategory(categoryCode);
            }
            else
                LogUtil.Log("DataService.GetSourceCategory: Database not available. ", GetDbPath());

            return sourceCategory;
        }

        public SOURCETEMPLATE GetSourceTemplate(long sourceTypeCode)
        {
            SOURCETEMPLATE sourceTemplate = null;
            if (FenvalixDBReady())
            {
                sourceTemplate = DataContentLib.GetSourceTemplate(sourceTypeCode);
            }
            else
                LogUtil.Log("DataService.GetSourceTemplate: Database not available. ", GetDbPath());

            return sourceTemplate;
        }

        public void SaveSourceTemplateFormat(SourceTemplateFormatModelVM SourceTypeLinksModel)
        {
            if (FenvalixDBReady())
                DataContentLib.SaveSourceTemplateFormat(SourceTypeLinksModel);
            else
                LogUtil.Log("DataService.SaveSourceTemplateFormat: Database not available. ", GetDbPath());
        }

        /// <summary>
        /// Adds one field value to the given content records and dynamic data object through
        /// DataContentLib, but only when the database is ready.
        /// </summary>
        public void AddValueToSourceContentData(long fieldID, string fieldValue, long infoTypeCode, ChangeTrackingCollection<SOURCEFIELDCONTENTVM> ContentRecs, dynamic dynData)
        {
            if (FenvalixDBReady())
                DataContentLib.AddValueToSourceContentData(fieldID, fieldValue, infoTypeCode, ContentRecs, dynData);
            else
                LogUtil.Log("DataService.SaveSourceTemplateFormat: Database not available. ", GetDbPath());
        }

        #endregion
        #region Link Analysis Methods

        /// <summary>
        /// Returns true only when every subject in impSubjects has its LinkID among the subject IDs
        /// attached to the source. For example, attached IDs {5, 7} with LinkIDs {5} give true, and
        /// LinkIDs {5, 9} give false. An empty impSubjects list gives true, a null one throws, and
        /// an unready database gives false.
        /// </summary>
        public bool IsFullyDocumented(long impSourceID, List<TLinkModel> impSubjects)
        {
            if (FenvalixDBReady())
            {
                // Return true iff each item in Subjects is attached to the Source
                // Get subjects attached to the source                
                List<long> SrcSubjects = GetDataAccess().GetSubjectsForSource(impSourceID); //subject IDs
                // Any performs a linear scan of SrcSubjects for each impSubjects item, so the cost
                // grows with the product of the two list sizes.
                IEnumerable<TLinkModel> unmatched = impSubjects.Where(i => !SrcSubjects.Any(s=> s == i.LinkID));
                return (unmatched == null || (unmatched.Count() <= 0));
            }
            else
                LogUtil.Log("DataService.SaveSourceTemplateFormat: Database not available. ", GetDbPath());

            return false;
        }

        public List<RESEARCHTARGETLINK> GetTargetLinksForObjective(long objectiveID)
        {
            // ToList materializes the query result, so the caller gets a list detached from the
            // data access layer. There is no database check here or in GetExistingObjectives.
            return GetDataAccess().GetResearchTargetLinksByObj(objectiveID).ToList();
        }
        public List<long> GetExistingObjectives(long sourceID, long projectID)
        {
            return GetDataAccess().GetObjectiveIDsForSource(sourceID, projectID);
        }
        #endregion

        #region Subject Detail Methods

        public void ClearCurrentSubject()
        {
            // This is the only method here that guards against a null DataContentLib. The others
            // assume it has been created.
            if (DataContentLib != null)
            {
                DataContentLib.ClearCurrentSubject();
            }
        }

        public bool CurrentSubjectIsChanged()
        {
            return DataContentLib.CurrentSubjectIsChanged();
        }

        public SubjectDataModelVM GetCurrentSubject()
        {
            return DataContentLib.GetCurrentSubject();
        }

        /// <summary>
        /// immediateSave is passed through to the library. The returned model is then forced to
        /// IsNew = true, which SaveCurrentSubject later reads to log the activity as Added rather
        /// than Modified.
        /// </summary>
        public SubjectDataModelVM CreateNewSubject(ESubjectType subjType, bool immediateSave = false)
        {
            SubjectDataModelVM NewSubjDataModel = null;
            if (FenvalixDBReady())
            {
                NewSubjDataModel = DataContentLib.CreateNewSubject(subjType, immediateSave);
                NewSubjDataModel.IsNew = true;
            }
            else
                LogUtil.Log("DataService.CreateNewSubject: Database not available. ");

            return NewSubjDataModel;
        }

        public SubjectDataModelVM LoadCurrentSubject(long subjectID, ESubjectType subjType)
        {
            SubjectDataModelVM CurrentSubjectInLib = null;
            if (FenvalixDBReady())
            {
                CurrentSubjectInLib = DataContentLib.LoadCurrentSubject(subjectID, subjType);
            }
            else
                LogUtil.Log("DataService.LoadCurrentSubject: Database not available. ");

            return CurrentSubjectInLib;
        }

        /// <summary>
        /// Reloads only the link list for the given tab type on the current subject.
        /// </summary>
        public void ReloadCurrentSubjectLinks(EChildListTabType listType)
        {
            DataContentLib.ReLoadCurrentSubjectLinks(listType);
        }

        public void SaveCurrentSubject(EAssertedTargetClass? targetClass = null)
        {
            // As in SaveCurrentSource, the change flag and IsNew are captured before the save so
            // the activity reflects the pre-save state.
            bool IsChanged = CurrentSubjectIsChanged();
            EActivityAction action = EActivityAction.Modified;
            if (GetCurrentSubject().IsNew)
                action = EActivityAction.Added;
            
            // The optional target class is passed through unchanged; null is an allowed value.
            DataContentLib.SaveCurrentSubject(targetClass);

            // The activity is recorded against the inner SUBJECT of the data model, not the
            // wrapper itself.
            if (IsChanged)
                AddActivity(action, GetCurrentSubject().SUBJECT);

            //notify other lists to refresh
            Messenger.Default.Send("REFRESH THE SUBJECTS LIST");
        }

        public bool CancelSubjectSave()
        {
            return DataContentLib.CancelSubjectSave();
        }

        public void DeleteCurrentSubject()
        {
            // The activity is logged before deletion, while GetCurrentSubject() still returns the
            // subject being deleted. It is recorded even if the delete later fails.
            AddActivity(EActivityAction.Deleted, GetCurrentSubject());
            DataContentLib.DeleteCurrentSubject();

            //notify other lists to refresh
            Messenger.Default.Send("REFRESH THE SUBJECTS LIST");
        }

        public SUBJECTVM GetSubject(long? subjectID, int subjectType = 0)
        {
            // Wraps the library result in a new SUBJECTVM on every call, so two calls for the same
            // ID give distinct wrapper objects. subjectType defaults to 0.
            return new SUBJECTVM(DataContentLib.GetSubject(subjectID,subjectType));
        }

        public void SaveSubject(SUBJECTVM subjectVM)
        {
            // Name fields are updated before the save so the stored record includes them.
            DataContentLib.UpdateSubjectNameFields(subjectVM);

            EActivityAction action = EActivityAction.Modified;
            // IsNew is read before SaveSubject runs. Unlike SaveCurrentSubject, an activity is
            // recorded on every call whether or not anything changed, and no refresh message is
            // sent.
            if (subjectVM.IsNew)
                action = EActivityAction.Added;

            DataContentLib.SaveSubject(subjectVM);

            AddActivity(action, subjectVM);
        }

        #endregion

        #region Subject Documents

        /// <summary>
        /// Links the document directly to the subject and returns the resulting subject-document
        /// model from DataContentLib.
        /// </summary>
        public SubjectDocDataModelVM DirectLinkSubjDocument(long documentID, SUBJECT subject)
        {
            return DataContentLib.DirectLinkSubjDocument(documentID, subject);
        }

        /// <summary>
        /// Returns true as soon as the first field on the first layout page with the sex info type
        /// code is found, even if its value is empty. It returns false, with docSex set to "", when
        /// there is no layout, no pages or no matching field.
        /// </summary>
        public bool FindDocSubjSex(dynamic subjectDetail, out string docSex)
        {
            FieldPagesSetModelVM vm = GetCurrentDetailsLayout();
            docSex = "";
            // Only the first page's fields are searched; fields with the same info type code on
            // later pages are ignored.
            if (vm != null && vm.Pages != null && vm.Pages.Count > 0)
            {
                foreach (FieldModelVM fld in vm.Pages[0].Fields)
                {
                    if (fld.INFOTYPECODE == Constants.SUBJ_DOC_SEX_INFOTYPECODE) 
                    {
                        // subjectDetail must be an ExpandoVM, or the cast throws. Its Model must
                        // hold a key equal to the field's INFODESCCODE as text, or the dictionary
                        // indexer throws.
                        ExpandoVM sd = (ExpandoVM)subjectDetail;
                        IDictionary<string, object> expandoDso = sd.Model as IDictionary<string, object>;
                        // A null stored value becomes an empty string, so the prefix tests below
                        // never see null.
                        docSex = (string)(expandoDso[fld.INFODESCCODE.ToString()] ?? string.Empty);
                        
                        // independent of type (subject onomastic), if the sex value is F or K or W (doc uses K for women), use F
                        if (docSex.ToUpper().StartsWith("K") || docSex.ToUpper().StartsWith("W"))
                            docSex = "F";
                        else if (docSex.StartsWith("!"))
                            docSex = "U";

                        return true;
                    }
                }
            }
            return false;
        }
        #endregion
    }

}
