using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using DevExpress.Data.Filtering;

using Fenvalix.Common;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// Create the data model wrapper for the CVM by populating all of the data collections
        /// for the currrent subject.  If no existing subject is found, create an empty structure
        /// that allows the new subject to be saved.
        /// </summary>
        public SubjectDataModelVM GetSubjectModel(long? subjectId, int SubjectType)
        {
            var subjDataModel = new SubjectDataModel();
            
            // Retrieve subject data from the DB
            subjDataModel.SUBJECT = GetSubject(subjectId, SubjectType);

            // A negative SUBJECTID is the not-found signal, so GetSubject must always return an
            // object, never null. Every collection is still created here as an empty list, so
            // later code and the view model can count and bind without null checks.
            if(subjDataModel.SUBJECT.SUBJECTID < 0)
            { // not found -- create empty collections for new subject
                // New subjects get empty record lists, but their custom column definitions are
                // still loaded so the grids show the right columns before anything is saved.
                subjDataModel.CensusDocuments = new List<SubjectDocDataModel>();
                subjDataModel.CustomCensusColumns = GetCustomColumns(ECustomColTableMapping.CustomCensus);

                subjDataModel.Directories = new List<SubjectDocDataModel>();
                subjDataModel.CustomDirColumns = GetCustomColumns(ECustomColTableMapping.CustomDirectory);

                subjDataModel.CivilRecs = new List<SubjectDocDataModel>();
                subjDataModel.CustomCivilColumns = GetCustomColumns(ECustomColTableMapping.CustomCivil);

                subjDataModel.GenericRecs = new List<SubjectDocDataModel>();
                subjDataModel.CustomGenericColumns = GetCustomColumns(ECustomColTableMapping.CustomGeneric);

                subjDataModel.CommunicationRecs = new List<SubjectDocDataModel>();
                subjDataModel.CustomCommunicationColumns = GetCustomColumns(ECustomColTableMapping.CustomCommunication);

                subjDataModel.ReligiousRecs = new List<SubjectDocDataModel>();
                subjDataModel.CustomReligiousColumns = GetCustomColumns(ECustomColTableMapping.CustomReligious);

                subjDataModel.LandRecords = new List<SubjectDocDataModel>();
                subjDataModel.CustomLandColumns = GetCustomColumns(ECustomColTableMapping.CustomLandRecords);

                subjDataModel.NewsRecords = new List<SubjectDocDataModel>();
                subjDataModel.CustomNewsColumns = GetCustomColumns(ECustomColTableMapping.CustomNews);

                subjDataModel.BusinessRecs = new List<SubjectDocDataModel>();
                subjDataModel.CustomBusinessColumns = GetCustomColumns(ECustomColTableMapping.CustomBusiness);

                subjDataModel.HistoricalRecs = new List<SubjectDocDataModel>();
                subjDataModel.CustomHistColumns = GetCustomColumns(ECustomColTableMapping.CustomHistorical);

                // OtherRecords starts empty for a new subject. Only its column set depends on the
                // subject type.
                subjDataModel.OtherRecords = new List<SubjectDocDataModel>();
                switch ((ESubjectType)SubjectType)
                {
                    case ESubjectType.Person:
                        subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherIndividual);
                        break;
                    case ESubjectType.HISTEVENT:
                        subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherHistEvent);
                        break;
                    case ESubjectType.HOUSEHOLD:
                        subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherHousehold);
                        break;
                    case ESubjectType.BUSINESSHOUSEHOLD:
                        subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherBusinessHousehold);
                        break;
                    case ESubjectType.HOUSE:
                        subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherHouse);
                        break;
                    // Unknown subject types fall back to the individual column set, matching the
                    // existing-subject branch below.
                    default:
                        subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherIndividual);
                        break;
                }

                subjDataModel.ImageDocuments = new List<SubjectDocDataModel>();
                subjDataModel.CustomImageColumns = GetCustomColumns(ECustomColTableMapping.CustomImage);

                subjDataModel.Events = new List<AssertedTargetModel>();
                subjDataModel.CustomEventColumns = GetCustomColumns(ECustomColTableMapping.CustomEvent);
                subjDataModel.Families = new List<AssertedTargetModel>();
                subjDataModel.CustomFamilyColumns = GetCustomColumns(ECustomColTableMapping.CustomFamily);
                subjDataModel.Groups = new List<AssertedTargetModel>();
                subjDataModel.CustomGroupColumns = GetCustomColumns(ECustomColTableMapping.CustomGroup);

                subjDataModel.Tasks = new List<TaskPanelRecord>();
                subjDataModel.CustomResearchColumns = GetCustomColumns(ECustomColTableMapping.CustomResearchPlan);

                subjDataModel.Links = new List<EXTERNALSYNC>();
                subjDataModel.CustomLinkColumns = GetCustomColumns(ECustomColTableMapping.CustomLinkedFile);
            }
            else
            { // subject exists, so get all related data
                subjDataModel.CensusDocuments = GetDocumentsForSubject(EDocTableType.Census, subjDataModel.SUBJECT.SUBJECTID);
                subjDataModel.Directories = GetDocumentsForSubject(EDocTableType.Directory, subjDataModel.SUBJECT.SUBJECTID);
                subjDataModel.CivilRecs = GetDocumentsForSubject(EDocTableType.Civil, subjDataModel.SUBJECT.SUBJECTID);
                subjDataModel.GenericRecs = GetDocumentsForSubject(EDocTableType.Generic, subjDataModel.SUBJECT.SUBJECTID);
                subjDataModel.CommunicationRecs = GetDocumentsForSubject(EDocTableType.Communication, subjDataModel.SUBJECT.SUBJECTID);
                subjDataModel.ReligiousRecs = GetDocumentsForSubject(EDocTableType.Religious, subjDataModel.SUBJECT.SUBJECTID);
                subjDataModel.LandRecords = GetDocumentsForSubject(EDocTableType.LandRecord, subjDataModel.SUBJECT.SUBJECTID);
                subjDataModel.NewsRecords = GetDocumentsForSubject(EDocTableType.News, subjDataModel.SUBJECT.SUBJECTID);
                subjDataModel.BusinessRecs = GetDocumentsForSubject(EDocTableType.Business, subjDataModel.SUBJECT.SUBJECTID);
                subjDataModel.HistoricalRecs = GetDocumentsForSubject(EDocTableType.Historical, subjDataModel.SUBJECT.SUBJECTID);

                // OtherRecords is rebuilt from other document tables, and which tables it uses
                // depends on the subject type. A document already in a type-specific list such as
                // BusinessRecs can appear here as well.
                subjDataModel.OtherRecords = new List<SubjectDocDataModel>();
                switch ((ESubjectType)SubjectType)
                {
                    // Each case appends its extra documents and then jumps to default with goto,
                    // because C# does not allow falling through from one case to the next. Without
                    // the goto, none of the images, columns, events, tasks or links below would
                    // load for that type.
                    case ESubjectType.Person:
                        foreach (SubjectDocDataModel doc in GetDocumentsForSubject(EDocTableType.Business, subjDataModel.SUBJECT.SUBJECTID))
                        {
                            subjDataModel.OtherRecords.Add(doc);
                        }
                        foreach (SubjectDocDataModel doc in GetDocumentsForSubject(EDocTableType.Historical, subjDataModel.SUBJECT.SUBJECTID))
                        {
                            subjDataModel.OtherRecords.Add(doc);
                        }
                        // The goto carries on into the shared loading in default once OtherRecords
                        // is complete.
                        goto default;
                    case ESubjectType.HISTEVENT:
                        foreach (SubjectDocDataModel doc in GetDocumentsForSubject(EDocTableType.Religious, subjDataModel.SUBJECT.SUBJECTID))
                        {
                            subjDataModel.OtherRecords.Add(doc);
                        }
                        foreach (SubjectDocDataModel doc in GetDocumentsForSubject(EDocTableType.Historical, subjDataModel.SUBJECT.SUBJECTID))
                        {
                            subjDataModel.OtherRecords.Add(doc);
                        }
                        goto default;
                    case ESubjectType.HOUSEHOLD:
                        foreach (SubjectDocDataModel doc in GetDocumentsForSubject(EDocTableType.Census, subjDataModel.SUBJECT.SUBJECTID))
                        {
                            subjDataModel.OtherRecords.Add(doc);
                        }
                        foreach (SubjectDocDataModel doc in GetDocumentsForSubject(EDocTableType.Religious, subjDataModel.SUBJECT.SUBJECTID))
                        {
                            subjDataModel.OtherRecords.Add(doc);
                        }
                        foreach (SubjectDocDataModel doc in GetDocumentsForSubject(EDocTableType.Business, subjDataModel.SUBJECT.SUBJECTID))
                        {
                            subjDataModel.OtherRecords.Add(doc);
                        }
                        goto default;
                    case ESubjectType.BUSINESSHOUSEHOLD:
                        foreach (SubjectDocDataModel doc in GetDocumentsForSubject(EDocTableType.Historical, subjDataModel.SUBJECT.SUBJECTID))
                        {
                            subjDataModel.OtherRecords.Add(doc);
                        }
                        foreach (SubjectDocDataModel doc in GetDocumentsForSubject(EDocTableType.Business, subjDataModel.SUBJECT.SUBJECTID))
                        {
                            subjDataModel.OtherRecords.Add(doc);
                        }
                        goto default;
                    case ESubjectType.HOUSE:
                        foreach (SubjectDocDataModel doc in GetDocumentsForSubject(EDocTableType.Historical, subjDataModel.SUBJECT.SUBJECTID))
                        {
                            subjDataModel.OtherRecords.Add(doc);
                        }
                        foreach (SubjectDocDataModel doc in GetDocumentsForSubject(EDocTableType.Business, subjDataModel.SUBJECT.SUBJECTID))
                        {
                            subjDataModel.OtherRecords.Add(doc);
                        }
                        goto default;
                    // This is reached by every subject type, either directly or through the goto
                    // in each case. An unrecognised type arrives with OtherRecords left empty.
                    default:
                        subjDataModel.ImageDocuments = GetDocumentsForSubject(EDocTableType.Image, subjDataModel.SUBJECT.SUBJECTID);
                        subjDataModel.CustomCensusColumns = GetCustomColumns(ECustomColTableMapping.CustomCensus);
                        subjDataModel.CustomDirColumns = GetCustomColumns(ECustomColTableMapping.CustomDirectory);
                        subjDataModel.CustomGenericColumns = GetCustomColumns(ECustomColTableMapping.CustomGeneric);
                        subjDataModel.CustomCommunicationColumns = GetCustomColumns(ECustomColTableMapping.CustomCommunication);
                        subjDataModel.CustomCivilColumns = GetCustomColumns(ECustomColTableMapping.CustomCivil);
                        subjDataModel.CustomReligiousColumns = GetCustomColumns(ECustomColTableMapping.CustomReligious);
                        subjDataModel.CustomLandColumns = GetCustomColumns(ECustomColTableMapping.CustomLandRecords);
                        subjDataModel.CustomNewsColumns = GetCustomColumns(ECustomColTableMapping.CustomNews);
                        subjDataModel.CustomBusinessColumns = GetCustomColumns(ECustomColTableMapping.CustomBusiness);
                        subjDataModel.CustomHistColumns = GetCustomColumns(ECustomColTableMapping.CustomHistorical);
                        // The column set for OtherRecords follows the requested SubjectType
                        // argument, as in the new-subject branch.
                        switch ((ESubjectType)SubjectType)
                        {
                            case ESubjectType.Person:
                                subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherIndividual);
                                break;
                            case ESubjectType.HISTEVENT:
                                subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherHistEvent);
                                break;
                            case ESubjectType.HOUSEHOLD:
                                subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherHousehold);
                                break;
                            case ESubjectType.BUSINESSHOUSEHOLD:
                                subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherBusinessHousehold);
                                break;
                            case ESubjectType.HOUSE:
                                subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherHouse);
                                break;
                            default:
                                subjDataModel.CustomOtherColumns = GetCustomColumns(ECustomColTableMapping.CustomOtherIndividual);
                                break;
                        }
                        subjDataModel.CustomImageColumns = GetCustomColumns(ECustomColTableMapping.CustomImage);
                        subjDataModel.CustomEventColumns = GetCustomColumns(ECustomColTableMapping.CustomEvent);
                        subjDataModel.CustomFamilyColumns = GetCustomColumns(ECustomColTableMapping.CustomFamily);
                        subjDataModel.CustomGroupColumns = GetCustomColumns(ECustomColTableMapping.CustomGroup);
                        subjDataModel.CustomResearchColumns = GetCustomColumns(ECustomColTableMapping.CustomResearchPlan);
                        subjDataModel.CustomLinkColumns = GetCustomColumns(ECustomColTableMapping.CustomLinkedFile);

                        // Events, families and groups are filled here and purged of obsolete
                        // entries after the view model is built. The true argument is passed to
                        // all three fills.
                        FillSubjectEvents(subjDataModel, true);
                        FillSubjectFamilies(subjDataModel, true);
                        FillSubjectGroups(subjDataModel, true);

                        //
                        //  Added for V2.92 -- starting with a researchtargettype and creating a new plan
                        //  task undelete will compare the task recordtype to EEditorContext.NewResearchPlan
                        //  which is 3  (the plan table is a combination of research and problem types) and if 
                        //  the recordtype is below 3 the query for undeleted records simply returns nothing
                        //  leading to a large number of duplicate tasks
                        //
                        EResearchTargetType RecType = EResearchTargetType.Unspecified;
                        // This switch uses the stored SUBJECTTYPE, not the SubjectType argument.
                        // An unrecognised stored type leaves RecType as NA.
                        switch ((ESubjectType)subjDataModel.SUBJECT.SUBJECTTYPE)
                        {
                            case ESubjectType.Person:
                                RecType = EResearchTargetType.Person;
                                break;
                            case ESubjectType.HISTEVENT:
                                RecType = EResearchTargetType.Event;
                                break;
                            case ESubjectType.HOUSEHOLD:
                                RecType = EResearchTargetType.Household;
                                break;
                            case ESubjectType.BUSINESSHOUSEHOLD:
                                RecType = EResearchTargetType.Business;
                                break;
                            case ESubjectType.HOUSE:
                                RecType = EResearchTargetType.House;
                                break;
                        }
                        subjDataModel.Tasks = GetTaskPanelData(subjDataModel.SUBJECT.SUBJECTID, EEditorContext.NewResearchPlan, RecType);

                        // Links come back with only a numeric SYNCFILETYPE. The readable enum name
                        // is filled in so the grid can display it.
                        subjDataModel.Links = GetSubjectLinks(subjDataModel.SUBJECT.SUBJECTID);
                        foreach (EXTERNALSYNC linked in subjDataModel.Links)
                        {
                            // The cast assumes every stored SYNCFILETYPE value is defined in
                            // EFileInterfaceType. An undefined value makes ToString produce
                            // digits.
                            linked.ExternalFileType = ((EFileInterfaceType)linked.SYNCFILETYPE).MemberName();
                        }
                        break;
                }  // end document types
            } // end subject exists

            // create the data viewmodel
            SubjectDataModelVM dataVM = new SubjectDataModelVM(subjDataModel);

            //
            // Before attempt to bind the ViewModel to the view to allow images to be loaded and displayed, 
            // we must fill in the thumbnail rowdata for local files
            //
            for (int i = 0; i < subjDataModel.ImageDocuments.Count; i++)
                dataVM.ImageDocuments[i].THUMBNAIL = subjDataModel.ImageDocuments[i].THUMBNAIL;

            // Purge obsolete AssertedTargetsXX records (already removed from AssertedGroupPath)
            for (int i = dataVM.Events.Count-1; i >= 0; i--)
            {
                // better not to add obsolete ones in the first place, but this should catch any that for
                // some reason got pushed onto the list, i.e. record was merged
                AssertedTargetModelVM targetRecord = dataVM.Events[i];
                // The loop runs backwards so that RemoveAt does not shift the entries still to be
                // visited. A forward loop would skip the item after each removal.
                if (targetRecord.IsObsolete)
                {
                    // Removing the entry marks the collection as changed, which triggers the save
                    // below.
                    dataVM.Events.RemoveAt(i);
                }
                else
                {
                    // Entries that are kept have their SubGroups resequenced. This can also set
                    // IsChanged even when nothing was removed.
                    ResequenceCollection(targetRecord.SubGroups);
                }
            }
            // after purge, check IsChanged to determine if any updates needed to be committed
            if(dataVM.Events.IsChanged)
            {
                // IsChanged is only true when the purge or the resequencing altered something.
                // Opening an unchanged subject therefore writes nothing back.
                SaveSubjectEvents(dataVM);
                // AcceptChanges is required to avoid double deletion when subsequently saved from checklist
                dataVM.Events.AcceptChanges();
            }

            //
            // For V1.16 purge Obsolete records frpm the Families viewmodel as well
            //
            for (int i = dataVM.Families.Count-1; i >= 0; i--)
            {
                // better not to add obsolete ones in the first place, but this should catch any that for
                // some reason got pushed onto the list, i.e. record was merged
                // Note: if obsolete record is found, purge it (do not write it back to DB -- it's already deleted)
                //       Only Save collection back to DB if there are remaining items.
                AssertedTargetModelVM targetRecord = dataVM.Families[i];
                // Obsolete families are dropped in memory only. The save below writes out whatever
                // remains after the purge.
                if (targetRecord.IsObsolete)
                {
                    dataVM.Families.RemoveAt(i);
                }
                else
                {
                    ResequenceCollection(targetRecord.SubGroups);
                }
            }
            // As with events, the save runs only when the purge or the resequencing changed the
            // collection. AcceptChanges then clears the pending removals.
            if(dataVM.Families.IsChanged)
            {
                SaveSubjectFamilies(dataVM);
                // AcceptChanges is required to avoid double deletion when subsequently saved from checklist
                dataVM.Families.AcceptChanges();
            }

            //
            // purge Obsolete records from the Groups viewmodel as well
            //
            for (int i = dataVM.Groups.Count-1; i >= 0; i--)
            {
                // better not to add obsolete ones in the first place, but this should catch any that for
                // some reason got pushed onto the list, i.e. record was merged
                AssertedTargetModelVM targetRecord = dataVM.Groups[i];
                // Groups follow the same backward purge and resequence as events and families.
                if (targetRecord.IsObsolete)
                {
                    dataVM.Groups.RemoveAt(i);
                }
                else
                {
                    ResequenceCollection(targetRecord.SubGroups);
                }
            }
            // Clearing the change state after saving keeps the removed groups from being deleted a
            // second time on a later save.
            if(dataVM.Groups.IsChanged)
            {
                SaveSubjectGroups(dataVM);
                // AcceptChanges is required to avoid double deletion when subsequently saved from checklist
                dataVM.Groups.AcceptChanges();
            }

            // The returned view model has already persisted its obsolete-record cleanup, so
            // callers start from a clean change state for these three collections.
            return dataVM;
        }

        /// <summary>
        /// Save all collections related to the current subject where changes were made.
        /// </summary>
        /// <param name="targetClass">EAssertedTargetClass or null to save all collections</param>
        private void SaveSubjectModel(SubjectDataModelVM subjModel, EAssertedTargetClass? targetClass = null)
        {
            // The null subject check also covers a model whose SUBJECT was never set. In both
            // cases the call is logged and nothing is saved.
            if(subjModel == null || subjModel.SUBJECT == null)
            {
                LogUtil.Log("SaveSubjectModel: Received null subjModel", ELogPriority.Warning);
                return;
            }

            // A null targetClass means a full save. Only this path writes the subject, tasks and
            // links and accepts all changes on the model.
            if(targetClass == null)
            {
                // save all collections 

                // first save Individual
                // ** BUG AR#16471 ** lack of this save leads to missing PLACE records resulting from 
                //    newly added events ...
                SaveSubject(subjModel.SUBJECT);

                // save complete models from TaskPanel (Tasks), EventsPanel (Events/SubGroups)
                SaveSubjectTasks(subjModel.Tasks);
                // Events, families and groups are saved after the subject record and the tasks.
                SaveSubjectEvents(subjModel);
                SaveSubjectFamilies(subjModel);
                SaveSubjectGroups(subjModel);
                // Links are saved through DataSvc instead of a local method.
                DataSvc.SaveExternalLinks(subjModel.Links);
                // AcceptChanges runs only after every collection has been saved. If any save
                // throws, the change state is kept so the edits are not silently marked as
                // committed.
                subjModel.AcceptChanges();
            }
            else
            {
                // A targeted save writes a single collection and does not call AcceptChanges, so
                // that collection's change state is left to the caller.
                switch ((EAssertedTargetClass)targetClass)
                {
                    case EAssertedTargetClass.Events:
                        SaveSubjectEvents(subjModel);
                        break;
                    case EAssertedTargetClass.Families:
                        SaveSubjectFamilies(subjModel);
                        break;
                    case EAssertedTargetClass.Groups:
                        SaveSubjectGroups(subjModel);
                        break;
                    // Any other target class saves nothing and is not logged.
                    default:
                        break;
                }
            }
        }
    }
}
