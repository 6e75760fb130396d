/*
 * Manages place-related data and the repository being edited, as one part of the shared
 * DataContentLib class. Links between a place format and its info types are read into a
 * PlaceTypeLinksModelVM wrapper, edited by the caller, and written back as a batch of deletes,
 * inserts and updates driven by the wrapper's change tracking. Place parts are looked up or
 * created by name and info type. CheckPlaceFormat compares the current template's place format
 * links against the place-type fields of its common layout before a save. The repository half
 * keeps one REPOSITORYVM in CurrentRepositoryVM and saves it inside a database transaction steered
 * by the nullable SaveFenvalixDBTransaction flag, and many methods log failures and show a dialog
 * instead of throwing.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Windows;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /*  Place Type Link   */
        // Link ALL Place Types (infotypecode) to a place part detail (PlaceFormat)
        public void InsertPlaceTypeLink(PLACEFORMATINFOTYPELINKVM model )
        {
            try
            {
                // The link is built with a fresh UTC timestamp and without LINKID; the ID returned
                // by InsertRecord is then written back to model.LINKID, and on failure LINKID
                // keeps its old value.
                var iPTL = new Fenvalix.DataAccess.PLACEFORMATINFOTYPELINK()
                {
                    PLACEFORMATCODE = model.PLACEFORMATCODE,
                    INFOTYPECODE = model.INFOTYPECODE,
                    LEVEL = model.LEVEL,
                    PRIORITY = model.PRIORITY,
                    SORTORDER = model.SORTORDER,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                };
                model.LINKID = DataSvc.GetDataAccess().InsertRecord<Fenvalix.DataAccess.PLACEFORMATINFOTYPELINK>(iPTL);
            }
            catch (Exception ex)
            {
                // When the inner exception has a non-empty message, it is appended on a new line
                // so the dialog shows the database cause as well as the outer message.
                string exmsg = ex.Message;
                if ((ex.InnerException != null) && (!string.IsNullOrEmpty(ex.InnerException.Message)))
                { exmsg += Environment.NewLine + ex.InnerException.Message; }

                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The new Place Format-Type link could not be added to the database.",
                                                    "Contact Fenvalix support.",
                                                    exmsg, true, null);
            }
        }

        public void SavePlaceTypeLink(PLACEFORMATINFOTYPELINKVM placeTypeLink)
        {
            // Unchanged links are skipped, so they get no update and no new timestamp.
            if (placeTypeLink.IsChanged)
            {
                try
                {
                    // Unlike the insert, LINKID is copied so that UpdateRecord targets the
                    // existing row; every other column is overwritten from the view model and
                    // UPDATEDDATE is reset to the current UTC time.
                    var sPTL = new Fenvalix.DataAccess.PLACEFORMATINFOTYPELINK()
                    {
                        LINKID = placeTypeLink.LINKID,
                        PLACEFORMATCODE = placeTypeLink.PLACEFORMATCODE,
                        INFOTYPECODE = placeTypeLink.INFOTYPECODE,
                        LEVEL = placeTypeLink.LEVEL,
                        PRIORITY = placeTypeLink.PRIORITY,
                        SORTORDER = placeTypeLink.SORTORDER,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    DataSvc.GetDataAccess().UpdateRecord<Fenvalix.DataAccess.PLACEFORMATINFOTYPELINK>(sPTL);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The modified Place Format-Type Link is missing from the database.",
                                                    "Contact Fenvalix support.",
                                                    ex.Message, true, null);
                }
            }
        }

        public void DeletePlaceTypeLink(long pFormatCode, long pInfoTypeCode)
        {
            try
            {
                // The row is matched by its format code and info type code pair, so the caller
                // needs no LINKID.
                DataSvc.GetDataAccess().DeletePlaceTypeLinkByCodes(pFormatCode, pInfoTypeCode);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The Place Format-Type Link is missing from the database.",
                                                    "Contact Fenvalix support.",
                                                    ex.Message, true, null);
            }
        }


        public PlaceTypeLinksModelVM GetPlaceTypeLinks(long placeFormatCode, string placeFormatName)
        {
            List<Fenvalix.Models.PLACEFORMATINFOTYPELINK> pList = new List<Fenvalix.Models.PLACEFORMATINFOTYPELINK>();
            // A code of zero or below, or the PLACE_FORMAT_NONE value, skips the query and yields
            // a wrapper around an empty list.
            if ((placeFormatCode > 0) && (placeFormatCode != Constants.PLACE_FORMAT_NONE)) //Default tlReferences link for new PlaceFormat
            {
                // The query returns dynamic rows whose columns lkID, fCode, itID, label, level,
                // priority, sortorder and uDate are cast onto the model. The non-nullable casts
                // for LINKID, LEVEL, PRIORITY and SORTORDER throw if a row holds null there, and
                // nothing here catches that.
                IEnumerable<dynamic> placeTypesQry = DataSvc.GetDataAccess().GetPlaceTypeLinks(placeFormatCode);
                if (placeTypesQry != null)
                {
                    // A null or empty result leaves pList as the empty list created above.
                    if (placeTypesQry.Count() > 0)
                    { pList = placeTypesQry.Select(s => new Fenvalix.Models.PLACEFORMATINFOTYPELINK
                            {   LINKID = (long)s.lkID,
                                PLACEFORMATCODE = (long?)s.fCode,
                                INFOTYPECODE = (long?)s.itID,
                                InfoTypeName = (string)s.label,
                                LEVEL = (int)s.level,
                                PRIORITY = (int)s.priority,
                                SORTORDER = (int)s.sortorder,
                                UPDATEDDATE = (DateTime?)s.uDate
                             }).ToList();
                    }
                }
            }
            // The wrapper is built even for an empty list and carries the format code and name
            // exactly as passed in.
            return new PlaceTypeLinksModelVM(new PlaceTypeLinksModel
                { PlaceTypeLinks = pList, PlaceFormatCode = placeFormatCode, PlaceFormatName = placeFormatName });
        }

        /// <summary>
        /// Writes back the edits recorded by the wrapper's PlaceTypeLinks collection.
        /// </summary>
        public void SavePlaceTypeLinks(PlaceTypeLinksModelVM PlaceTypeLinksModel)
        {
            if (PlaceTypeLinksModel.PlaceTypeLinks.IsChanged)
            {
                // Deletes run first because they match rows by format and info type codes. A link
                // removed and then re-added with the same codes is therefore deleted before its
                // new row is inserted, not after. Null codes are passed as 0.
                foreach (PLACEFORMATINFOTYPELINKVM RemoveMrg in PlaceTypeLinksModel.PlaceTypeLinks.RemovedItems)
                {
                    DeletePlaceTypeLink(RemoveMrg.Model.PLACEFORMATCODE.GetValueOrDefault(), RemoveMrg.Model.INFOTYPECODE.GetValueOrDefault());
                }
                // Each insert writes the new LINKID back onto the added view model.
                foreach (PLACEFORMATINFOTYPELINKVM AddMrg in PlaceTypeLinksModel.PlaceTypeLinks.AddedItems)
                {
                    InsertPlaceTypeLink(AddMrg);
                }
                // SavePlaceTypeLink still checks IsChanged on each item before updating it.
                foreach (PLACEFORMATINFOTYPELINKVM ModifyMrg in PlaceTypeLinksModel.PlaceTypeLinks.ModifiedItems)
                {
                    SavePlaceTypeLink(ModifyMrg);
                }
            }
            // AcceptChanges runs whether or not anything changed. Each helper above catches and
            // reports its own errors, so one failed item does not stop the rest, and the tracked
            // changes are still accepted afterwards.
            PlaceTypeLinksModel.AcceptChanges();
        }

        public ObservableCollection<IndexedNameListItem> PlaceInfoTypeList()
        {
            // Returns only the info types that carry the place flag.
            return DataSvc.InfoTypeList(EInfoTypeFlag.m_bIsPlace);
        }

        public ObservableCollection<IndexedNameListItem> PlacePartsList( long infotypecode)
        {
            ObservableCollection<IndexedNameListItem> _itemList = new ObservableCollection<IndexedNameListItem>();
            try
            {
                // If this throws, the empty collection created above is returned, so the caller
                // gets a non-null collection either way.
                _itemList = new ObservableCollection<IndexedNameListItem>(DataSvc.GetDataAccess().GetIndexedPlaceNames(infotypecode)
                                                             .ToList<IndexedNameListItem>());
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("Error while generating the list of Place parts.",
                                                    "Contact Fenvalix support.",
                                                    ex.Message, true);
            }
            return _itemList;
        }

        public string GetPlacePartName(long? ppID)
        {
            try
            {
                // A null ID, a missing record and a caught error all end in an empty string.
                if (!ppID.HasValue) { return ""; }
                else
                {
                    Fenvalix.DataAccess.PLACEPART part = DataSvc.GetDataAccess().GetRecord<Fenvalix.DataAccess.PLACEPART>(ppID.GetValueOrDefault());
                    if (part != null) { return part.PLACENAME; }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("Error retrieving place part from the database",
                                                    "Contact Fenvalix support.",
                                                    ex.Message, true, null);
            }
            return "";
        }

        public long? InsertPlacePart(string placename, long infoTypeCode)
        {
            try
            {
                var iPP = new Fenvalix.DataAccess.PLACEPART() { PLACENAME = placename, INFOTYPECODE = infoTypeCode };
                // Returns the new record's ID; null comes back only when the insert throws and the
                // error is reported below.
                return DataSvc.GetDataAccess().InsertRecord<Fenvalix.DataAccess.PLACEPART>(iPP);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("Place part failed to be added to the database",
                                                    "Contact Fenvalix support.",
                                                    ex.Message, true, null);
            }
            return null;
        }

        public long? SavePlacePart(string placename, long infoTypeCode)
        {
            try
            {
                // Example: SavePlacePart("Ohio", 5) returns the existing PLACEPARTID when a part
                // named "Ohio" with info type 5 exists, and inserts one and returns its new ID
                // when none does. SavePlacePart("", 5) with no match returns null without
                // inserting, and a failed insert also yields null.
                Fenvalix.DataAccess.PLACEPART pp = DataSvc.GetDataAccess().GetPlacePartWithCode(placename, infoTypeCode);
                long? newPlacePartId = null;
                if ((pp == null) && (!string.IsNullOrEmpty(placename)))
                { newPlacePartId = InsertPlacePart(placename, infoTypeCode); }
                else if (pp != null)
                { newPlacePartId = pp.PLACEPARTID; }
                return newPlacePartId;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("Place part name could not be added to the database",
                                                    "Contact Fenvalix support.",
                                                    ex.Message, true, null);
            }
            return null;
        }

        /// <summary>
        /// Returns true, letting the save go ahead, in four cases: the database is not ready, the
        /// template has no place format, there is no common layout, or no level lacks a place part.
        /// Otherwise the user's yes/no answer decides.
        /// </summary>
        public bool CheckPlaceFormat()
        {
            bool checkDone = true;
            // The prefix stays at the start of the message, and level numbers are appended after
            // it.
            StringBuilder misses = new StringBuilder("Missing PlaceParts for level(s): ");
            if (DataSvc.FenvalixDBReady())
            {
                if ((_TemplateLib.GetTemplateVM().PLACEFORMATCODE.HasValue) && (_TemplateLib.GetCommonLayout() != null))
                {
                    // Links are processed in the order GetPlaceTypeLinks returns them. A new level
                    // starts only when its value is greater than the current one, so a lower-level
                    // link arriving later is counted under the current level.
                    PlaceTypeLinksModelVM placelinks = GetPlaceTypeLinks(_TemplateLib.GetTemplateVM().PLACEFORMATCODE.GetValueOrDefault(), "");
                    bool missingPart = false, haveLevelPart = false;
                    long currentLevel = 0, cntPartsThisLevel = 0;

                    foreach (PLACEFORMATINFOTYPELINKVM pfl in placelinks.PlaceTypeLinks)
                    {
                        long plLevel = pfl.LEVEL.GetValueOrDefault();
                        long plinfotype = pfl.INFOTYPECODE.GetValueOrDefault();

                        // Example: links at level 1 (type 10), level 1 (type 11) and level 2 (type
                        // 20), with one place-type layout field of type 10. Level 1 matches on its
                        // first link, so moving to level 2 reports nothing. Level 2 never matches,
                        // and the final check below appends "2", giving "Missing PlaceParts for
                        // level(s): 2".
                        if (plLevel > currentLevel)
                        {
                            //New Level, Check if level counted is missing its parts
                            if ((cntPartsThisLevel > 0) && (!haveLevelPart) && (!missingPart))
                            {
                                // Because this check requires missingPart to be false, only the
                                // first level found missing is appended, and later levels are not
                                // listed.
                                missingPart = true;
                                misses.Append(currentLevel.ToString());
                                misses.Append(",");
                            }

                            //Initialize search for Level without PlaceParts
                            cntPartsThisLevel = 0;
                            currentLevel = plLevel;
                            haveLevelPart = false;
                        }
                        // Every layout field is scanned for each link. A field counts as a match
                        // only when it is a place-type field with the link's info type.
                        foreach (FieldModelVM cef in _TemplateLib.GetCommonLayout().Fields)
                        {
                            if ((cef.ISPLACETYPE && (cef.INFOTYPECODE == plinfotype)))
                            { haveLevelPart = true; }
                            // The counter grows for every field scanned, matching or not, so it is
                            // above zero once any link of the level has been checked against a
                            // non-empty layout.
                            cntPartsThisLevel++;
                        }
                    }
                    // Check the placelink levels after the last level (misses parts for last level)
                    if ((cntPartsThisLevel > 0) && (!haveLevelPart) && (!missingPart))
                    {
                        // This covers the last level, which has no following higher level to
                        // trigger the check inside the loop.
                        missingPart = true;
                        misses.Append(currentLevel.ToString());
                    }
                    string messageFinal = misses.ToString();
                    // Removes the comma left by an entry appended inside the loop.
                    messageFinal = messageFinal.TrimEnd(new Char[] { ',' }); // Remove trailing comma
                    if (missingPart)
                    {
                        // Button2 is passed as the default button, and the user's yes/no answer
                        // becomes the method's result.
                        checkDone = DataSvc.DialogService().ShowYesNoMessage(messageFinal + "  Continue to save?", "Place Part Warning", MessageBoxButtonDefault.Button2, null);
                    }
                }
            }
            return checkDone;
        }

        // *** Repository Support *** //

        public void ClearCurrentRepository()
        {
            // The media link collection is emptied before the reference is dropped, and then the
            // view model itself is dropped; this also works when nothing is loaded.
            if (CurrentRepositoryVM != null)
            {
                if (CurrentRepositoryVM.ReposMediaLinks != null)
                { CurrentRepositoryVM.ReposMediaLinks.Clear(); }
                CurrentRepositoryVM.ReposMediaLinks = null;
            }
            CurrentRepositoryVM = null;
        }

        public bool CurrentRepositoryIsChanged()
        {
            bool isChanged = false;
            if (CurrentRepositoryVM != null)
            {
                // An edit to either the repository fields or its media links counts as a change.
                isChanged = CurrentRepositoryVM.IsChanged || CurrentRepositoryVM.ReposMediaLinks.IsChanged;
            }
            return isChanged;
        }

        public REPOSITORYVM GetCurrentRepository()
        {
            // Returns null after ClearCurrentRepository, or after a load attempted while the
            // database was not ready.
            return CurrentRepositoryVM;
        }

        public REPOSITORYVM CreateNewRepository()
        {
            ClearCurrentRepository();
            // Any previous repository is discarded first; the new view model wraps the record
            // GetRepository returns for the default ID.
            CurrentRepositoryVM = new REPOSITORYVM(GetRepository(default));
            return CurrentRepositoryVM;
        }

        public REPOSITORYVM LoadCurrentRepository(long reposID)
        {
            // The status message is sent before the load, so listeners can show it while the data
            // is fetched.
            Messenger.Default.Send(new UserMessage() { Message = "Loading Repository Data" });

            // The previous repository is cleared even when the database turns out not to be ready,
            // in which case null is returned below.
            ClearCurrentRepository();
            if (DataSvc.FenvalixDBReady())
            {
                CurrentRepositoryVM = new REPOSITORYVM(GetRepository(reposID));
            }
            else
            {
                LogUtil.Log("DataService.LoadCurrentRepository: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Warning);
            }
            return CurrentRepositoryVM;
        }

        /// <summary>
        /// When MergeSrcReposID is given, RelinkReposLinks runs with that source ID and the current
        /// REPOSITORYID inside the same transaction, before the repository itself is saved.
        /// </summary>
        public bool SaveCurrentRepository(long? MergeSrcReposID = default)
        {
            bool saved = false;
            try
            {
                if (CurrentRepositoryVM != null)
                {
                    // The flag is set to true before the transaction opens, so the save proceeds
                    // unless a later step sets it to false or null.
                    SaveFenvalixDBTransaction = true;
                    DataSvc.GetDataAccess().BeginTransaction();
                    // The audit fields are touched only when something changed, but SaveRepository
                    // below still runs for an unchanged repository.
                    if (CurrentRepositoryIsChanged())
                    {
                        CurrentRepositoryVM.UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
                        CurrentRepositoryVM.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                        // A REPOSITORYID of zero or below is treated as new, so the creator and
                        // creation date are also set.
                        if (CurrentRepositoryVM.REPOSITORYID <= 0)
                        {
                            CurrentRepositoryVM.CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
                            CurrentRepositoryVM.CREATEDDATE = DateTime.Now.ToUniversalTime();
                        }
                    }
                    Messenger.Default.Send(new UserMessage() { Message = "Saving Repository..." });
                    if (MergeSrcReposID != null)
                    { SaveFenvalixDBTransaction = DataSvc.RelinkReposLinks((long)MergeSrcReposID, CurrentRepositoryVM.REPOSITORYID); }
                    // SaveFenvalixDBTransaction is three-valued. True means go on and commit,
                    // false means roll back, and null means neither CloseTransaction call is made
                    // here. A false result from RelinkReposLinks skips SaveRepository and ends in
                    // the rollback branch.
                    if (SaveFenvalixDBTransaction ?? false)
                    { SaveRepository(CurrentRepositoryVM); }
                    if (SaveFenvalixDBTransaction == null)
                    {
                        Messenger.Default.Send(new UserMessage() { Message = "" });
                        DataSvc.DialogService().ShowInfoMessage("The repository data was not saved.", "Repository Save Failure");
                        LogUtil.Log("DataService: Repository Save apparently aborted.", ELogPriority.Information);
                    }
                    else if (SaveFenvalixDBTransaction ?? false)
                    {
                        Messenger.Default.Send(new UserMessage() { Message = "Repository Saved" });
                        DataSvc.GetDataAccess().CloseTransaction(true);
                        LogUtil.Log("DataService: Repository Save Committed", ELogPriority.Information);
                        saved = true;
                    }
                    else
                    {
                        Messenger.Default.Send(new UserMessage() { Message = "" });
                        DataSvc.GetDataAccess().CloseTransaction(false);
                        DataSvc.DialogService().ShowInfoMessage("The repository was not saved, and any items changed in the database " +
                                                                "were restored.", "Repository Save Failure");
                        LogUtil.Log("DataService: Repository Save Rolled back.", ELogPriority.Information);
                    }
                    // The flag is reset to null after every branch, so it is null between saves.
                    SaveFenvalixDBTransaction = null;
                }
                else
                {
                    // With no repository loaded, nothing is saved, the status is cleared and false
                    // is returned.
                    Messenger.Default.Send(new UserMessage() { Message = "" });
                    LogUtil.Log("DataService.SaveCurrentRepository: CurrentRepository was null.", ELogPriority.Warning);
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                // The status message is cleared here. A transaction still open from above is
                // rolled back in this path.
                CancelRepositorySave();
                SaveFenvalixDBTransaction = null;
                Messenger.Default.Send(new UserMessage() { Message = "" });
                DataSvc.DialogService().ShowExceptionMessage("Unable to save repository to the database.",
                                                    "Contact Fenvalix support.",
                                                    ex.Message, true);
            }
            // Saved is true only when the commit branch ran.
            return saved;
        }
    }
}
