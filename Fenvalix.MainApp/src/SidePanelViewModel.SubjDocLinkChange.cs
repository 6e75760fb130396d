/*
 * When a subject's document link changes, this method gets the subject's vital events from the
 * event service and copies each event's date and place into both the subject record and the main
 * record. The event type code chooses the field group: birth maps to EVENT1, marriage to EVENT2
 * and death to EVENT3. The matching AskToOverwrite option from the current configuration is passed
 * along with each field. The subject's sex is updated from the same content data at the end.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System.Collections.Generic;

namespace Fenvalix.MainApp
{
    public partial class SidePanelViewModel : FenvalixPanelViewModel
    {
        //------------------------------------------------------------------------------------------
        // EVENT SERVICE
        //------------------------------------------------------------------------------------------

        // PROCESS WHEN A SUBJECT DOCUMENT LINK CHANGES
        private void ProcessSubjDocLinkChange(long subjectID, dynamic contentData)
        {
            //------------------------------------------------------------------------------------
            // VITAL DATA PROCESSING
            // DATE LOCATION
            //------------------------------------------------------------------------------------
            
            List<AssertedTargetModelVM> evList = _EventService.VitalEventCheck(subjectID);

            // The lookup lists are reloaded only when DropListCollection is empty, so existing
            // entries are not refreshed. This check runs before the loop, so any reload happens
            // before the first update call.
            if (DropListCollection.Count == 0)
            {
                // Reload lookuplists
                this.ReloadLookupLists();
            };

            foreach (AssertedTargetModelVM et in evList)
            {
                // Date and place are checked separately, so one event can lead to two pairs of
                // calls. For example, a marriage with both a date and a place produces four calls
                // in this order: EVENT2DATE for the subject, then for main, then EVENT2LOCATION
                // for the subject, then for main.
                if (!string.IsNullOrEmpty(et.TargetDATE))
                {
                    // The type code picks the field number and the label passed to the update
                    // calls, and a different AskToOverwrite option is read from the configuration
                    // for each case.
                    switch (et.TargetTypeCode)
                    {
                        // In every case the subject update is called before the main update, with
                        // the same field name and arguments.
                        case BirthTypeCode:     // BIRTH

                            // Subject
                            UpdateSubjectEvent(et, "EVENT1DATE", et.PrimeSource, "birth", contentData, _ConfigService.GetOptions().AskToOverwriteBirth);
                            // Main
                            UpdateMainEvent(et, "EVENT1DATE", et.PrimeSource, "birth", contentData, _ConfigService.GetOptions().AskToOverwriteBirth);

                            break;
                        case MarriageTypeCode:     // MARRIAGE

                            // Subject
                            UpdateSubjectEvent(et, "EVENT2DATE", et.PrimeSource, "marriage", contentData, _ConfigService.GetOptions().AskToOverwriteMarriage);
                            // Main
                            UpdateMainEvent(et, "EVENT2DATE", et.PrimeSource, "marriage", contentData, _ConfigService.GetOptions().AskToOverwriteMarriage);

                            break;
                        case DeathTypeCode:     // DEATH

                            // Subject
                            UpdateSubjectEvent(et, "EVENT3DATE", et.PrimeSource, "death", contentData, _ConfigService.GetOptions().AskToOverwriteDeath);
                            // Main
                            UpdateMainEvent(et, "EVENT3DATE", et.PrimeSource, "death", contentData, _ConfigService.GetOptions().AskToOverwriteDeath);

                            break;
                        // An event with any other type code makes no calls here, even when its
                        // date is set.
                        default:
                            break;
                    }
                }

                // The place is tested on its own, so it is used whether or not the date was empty.
                if (!string.IsNullOrEmpty(et.PLACESUMMARY))
                {
                    switch (et.TargetTypeCode)
                    {
                        case BirthTypeCode:     // BIRTH

                            // Subject
                            UpdateSubjectEvent(et, "EVENT1LOCATION", et.PrimeSource, "birth", contentData, _ConfigService.GetOptions().AskToOverwriteBirth);
                            // Main
                            UpdateMainEvent(et, "EVENT1LOCATION", et.PrimeSource, "birth", contentData, _ConfigService.GetOptions().AskToOverwriteBirth);

                            break;
                        case MarriageTypeCode:     // MARRIAGE

                            // Subject
                            UpdateSubjectEvent(et, "EVENT2LOCATION", et.PrimeSource, "marriage", contentData, _ConfigService.GetOptions().AskToOverwriteMarriage);
                            // Main
                            UpdateMainEvent(et, "EVENT2LOCATION", et.PrimeSource, "marriage", contentData, _ConfigService.GetOptions().AskToOverwriteMarriage);

                            break;
                        case DeathTypeCode:     // DEATH

                            // Subject
                            UpdateSubjectEvent(et, "EVENT3LOCATION", et.PrimeSource, "death", contentData, _ConfigService.GetOptions().AskToOverwriteDeath);
                            // Main
                            UpdateMainEvent(et, "EVENT3LOCATION", et.PrimeSource, "death", contentData, _ConfigService.GetOptions().AskToOverwriteDeath);

                            break;
                        default:
                            break;
                    }
                }
            };

            // This runs once after the loop, even when no events come back. It reads contentData
            // directly rather than the events.
            _DataService.UpdateSubjectSex(contentData);

        }
    }
}
