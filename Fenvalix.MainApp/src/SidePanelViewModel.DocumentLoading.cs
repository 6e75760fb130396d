/*
 * When the main tracking editor reports that its data has loaded, the view model takes the current
 * document from the data service, rebuilds the event and family trees and clears both selections.
 * It calls AcceptChanges on the loaded collections, sends refresh messages for the asserted event
 * and family trees, and restores the subject overlay. It then rebuilds the autofill lookup lists
 * and updates command state.
 */
using System.Windows;
using System.Collections.Generic;
using System.Windows.Controls;


using DevExpress.Mvvm;                      // includes Commands

using CommonServiceLocator;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp
{
    public partial class SidePanelViewModel : FenvalixPanelViewModel
    {


        #region Data Member Loading

        /// <summary>
        /// Handles EditorDataLoadedMessage, but only for the main tracking editor context; it stops
        /// early if there is no current document.
        /// </summary>
        private void DocumentDataLoaded(EditorDataLoadedMessage obj)
        {

            if (obj.EditorContext != EEditorContext.MainTrackingEditor)
                return;

            _CurrentDocument = _DataService.GetCurrentDocument();
            if (_CurrentDocument == null)
                return;

            EventItemsSet = _EventService.GetDocEventTree(false, null);
            // The fresh flags stay true only until both refresh messages below have been sent,
            // then are reset to false.
            _eventItemsFresh = true;
            SelectedEvent = null;

            FamilyItemsSet = _FamilyService.GetFamilyTree(false, null, null);
            _familyItemsFresh = true;
            SelectedFamily = null;

            // Only documents with a DocumentID above zero get AcceptChanges on their families and
            // events; a document with an ID of zero or less skips this step.
            if (_CurrentDocument.DocumentID > 0)
            {
                _CurrentDocument.Families.AcceptChanges();
                _CurrentDocument.Events.AcceptChanges();
            }

            SetupSorting();
            
            // Participants point at the detail records of the document fetched again from the data
            // service.
            _Participants = _DataService.GetCurrentDocument().DetailContent.Records;

            MessengerExtensions.Send(Messenger.Default,
                         new RefreshAssertedTreesMessage { TargetClass = EAssertedTargetClass.Events } );
            MessengerExtensions.Send(Messenger.Default,
                         new RefreshAssertedTreesMessage { TargetClass = EAssertedTargetClass.Families } );

            _eventItemsFresh = false;
            _familyItemsFresh = false;

            
            
            // The overlay is turned on only when a subject is currently selected.
            Set_SubjectOverlay(_selectedSubject != null);


            ReloadLookupLists();

            // AcceptChanges runs on the records only when the collection is non-null and holds at
            // least one record.
            if (_CurrentDocument.DetailContent.Records != null && _CurrentDocument.DetailContent.Records.Count > 0)
            {
                _CurrentDocument.DetailContent.Records.AcceptChanges();
            }
            // Commands are updated last, after the trees, lists and records have all been
            // reloaded.
            UpdateCommands();
        }      // end Document Data Loaded


        /// <summary>
        /// Casts the IntValue of each subject type allowed by the current template to ESubjectType
        /// and asks the data service for autofill lists for those types.
        /// </summary>
        private void ReloadLookupLists()
        {
            // rebuild the autofill context for template subjects
            List<EnumLabelBinder> templatePerspectives = _DataService.GetCurrentTemplate().GetAllowedSubjectTypes();
            List<ESubjectType> subjectTypes = new List<ESubjectType>();
            foreach (EnumLabelBinder elb in templatePerspectives)
            {
                subjectTypes.Add((ESubjectType)elb.IntValue);
            }

            // The old inner lists are emptied in place before the outer collection is cleared and
            // replaced, so anything still holding an old list sees it empty.
            if (DropListCollection != null)
            {
                foreach (List<string> ls in DropListCollection)
                {
                    ls.Clear();
                }
                DropListCollection.Clear();
            }
            DropListCollection = null;
            DropListCollection = _DataService.GetSubjectAutoFillLists(subjectTypes);

            // also fill event type list
            _EventTypeFillList = new List<string>();
            // Keeps only the names of the event types returned for the argument true.
            var typeList = _EventService.GetEventTypeList(true);
            foreach (IndexedNameListItem inli in typeList)
            {
                _EventTypeFillList.Add(inli.Name);
            }

            // Each named drop-list property is raised separately so that controls bound to it
            // re-read the rebuilt lists.
            RaisePropertyChanged("DropListCollection");

            RaisePropertyChanged("DropListPersonSurname");
            RaisePropertyChanged("DropListPersonGiven");
            RaisePropertyChanged("DropListPersonPrefix");
            RaisePropertyChanged("DropListPersonSuffix");
            RaisePropertyChanged("DropListBusinessOwner");
            RaisePropertyChanged("DropListBusinessType");
            RaisePropertyChanged("DropListBuildingStreet");
            RaisePropertyChanged("DropListBuildingFormerSt");
            RaisePropertyChanged("DropListBuildingCountry");
            RaisePropertyChanged("DropListBuilding1stOrder");
            RaisePropertyChanged("DropListBuilding2ndOrder");
            RaisePropertyChanged("DropListBuildingParish");
            RaisePropertyChanged("DropListBuildingTownship");
            RaisePropertyChanged("DropListBuildingLocality");
            RaisePropertyChanged("DropListBuildingType");
            RaisePropertyChanged("DropListBuildingOwner");
            RaisePropertyChanged("DropListShipReg");
            RaisePropertyChanged("DropListShipType");
            RaisePropertyChanged("DropListShipLine");
            RaisePropertyChanged("DropListArtifactMaker");
            RaisePropertyChanged("DropListArtifactOrigOwner");
            RaisePropertyChanged("DropListArtifactCurOwner");
            RaisePropertyChanged("DropListArtifactType");
            RaisePropertyChanged("DropListPersonSex");
        }


        #endregion
    }       // end class SidePanelViewModel
}
