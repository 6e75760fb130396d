/*
 * Loads, saves, deletes and lists researcher records, converting between the data-access
 * RESEARCHER entity and the model RESEARCHER and RESEARCHERVM types. It also keeps a
 * current-researcher selection in _CurrentResearcher, which can be set directly or by id.
 * GetResearcher is the central step: selection by id and lookup by name both go through it, and a
 * RESEARCHERID of -1 marks a record that is not in the database. Errors from the data layer are
 * logged and shown through the dialog service instead of being thrown, so callers get a default
 * object, an empty collection or null.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// Returns whatever either SetCurrentResearcher overload last stored; no database lookup
        /// happens here.
        /// </summary>
        public RESEARCHER GetCurrentResearcher()
        {
            return _CurrentResearcher;
        }
        public void SetCurrentResearcher(RESEARCHER researcher)
        {
            _CurrentResearcher = researcher;
        }
        /// <summary>
        /// Because this goes through GetResearcher, a zero or negative id, an unknown id or a
        /// failed read still stores a non-null object, with RESEARCHERID -1.
        /// </summary>
        public void SetCurrentResearcher(Int64 researcherID)
        {
            _CurrentResearcher = GetResearcher(researcherID);
        }

        #region Researcher

        /// <summary>
        /// Starts from a blank researcher (empty strings, zero location ids, current UTC times) and
        /// overlays the stored row when one is found, so the result is never null. For example,
        /// GetResearcher(null) and GetResearcher(0) both return the blank with id -1, while
        /// GetResearcher(42) returns the stored fields with id 42 if that row exists.
        /// </summary>
        public RESEARCHER GetResearcher(Int64? researcherId)
        {
            RESEARCHER objResearcher = new RESEARCHER()
            {
                NAME = "", ADDRESS1 = "", ADDRESS2 = "", CITYID = 0, STATEID = 0, POSTALCODE = "", COUNTRYID = 0, PHONE1 = "", PHONE2 = "",
                EMAIL = "", HOMEPAGEURL = "", ADDRNOTES = "", COMMENTS = "", CREATEDDATE = DateTime.Now.ToUniversalTime(), UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };

            // Null and non-positive ids are treated as a new record, and the database is not
            // queried.
            if (researcherId == null || researcherId <= 0)
                objResearcher.RESEARCHERID = -1;
            else
            {
                // The requested id survives only if the read finds a row; both the not-found
                // branch and the catch reset it to -1.
                objResearcher.RESEARCHERID = (Int64)researcherId;
                try
                {
                    Fenvalix.DataAccess.RESEARCHER researcher = DataSvc.GetDataAccess().GetRecord<Fenvalix.DataAccess.RESEARCHER>((Int64)researcherId);

                    if (researcher != null)
                    {
                        // String fields are copied exactly as stored, so a null column replaces
                        // the empty-string default.
                        objResearcher.NAME = researcher.NAME;
                        objResearcher.ADDRESS1 = researcher.ADDRESS1;
                        objResearcher.ADDRESS2 = researcher.ADDRESS2;
                        // Nullable location ids become 0, which matches the blank defaults.
                        objResearcher.CITYID = researcher.CITYID ?? 0;
                        objResearcher.STATEID = researcher.STATEID ?? 0;
                        objResearcher.POSTALCODE = researcher.POSTALCODE;
                        objResearcher.COUNTRYID = researcher.COUNTRYID ?? 0;
                        objResearcher.PHONE1 = researcher.PHONE1;
                        objResearcher.PHONE2 = researcher.PHONE2;
                        objResearcher.EMAIL = researcher.EMAIL;
                        objResearcher.HOMEPAGEURL = researcher.HOMEPAGEURL;
                        objResearcher.ADDRNOTES = researcher.ADDRNOTES;
                        objResearcher.COMMENTS = researcher.COMMENTS;
                        // Stored dates replace the current-time defaults set above.
                        objResearcher.CREATEDDATE = researcher.CREATEDDATE;
                        objResearcher.UPDATEDDATE = researcher.UPDATEDDATE;
                    }
                    else
                    {
                        objResearcher.RESEARCHERID = -1;
                    }
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    // The error is shown and swallowed; the caller still receives the blank object
                    // with id -1.
                    DataSvc.DialogService().ShowExceptionMessage("Selected Researcher is missing from the database", "Contact Fenvalix support.",
                        ex.Message, true, null);
                    objResearcher.RESEARCHERID = -1;
                }
            }
            
            return objResearcher;
        }
        /// <summary>
        /// A name match is reloaded in full by id through GetResearcher. Without a match, this
        /// returns a new view model with only NAME filled and id -1, and inserts it first when
        /// saveNew is true.
        /// </summary>
        public RESEARCHERVM GetResearcherByName(string researcherName, bool saveNew)
        {
            Fenvalix.DataAccess.RESEARCHER researcher = DataSvc.GetDataAccess().GetResearcherByName(researcherName);
            if (researcher == null)
            {
                RESEARCHERVM newResearcher = new RESEARCHERVM(GetResearcher(-1)) { NAME = researcherName };
                // A successful insert writes the new id and dates back into newResearcher, so the
                // returned object refers to the stored row; if the insert fails, it keeps id -1.
                if (saveNew)
                    SaveResearcher(newResearcher);
                return newResearcher;
            }
            else
                return new RESEARCHERVM(GetResearcher(researcher.RESEARCHERID));
        }
        /// <summary>
        /// A negative id means insert. Otherwise an update is written only when IsChanged is set,
        /// so an unchanged existing record is left alone.
        /// </summary>
        private void SaveResearcher(RESEARCHERVM researcher)
        {
            if (researcher.RESEARCHERID < 0)
            {
                //This is a new record being added to the database
                try
                {
                    // Null dates on the view model are replaced by the current UTC time. Those
                    // values are copied back after the insert, so the view model and the stored
                    // row agree.
                    Fenvalix.DataAccess.RESEARCHER newResearcher = new Fenvalix.DataAccess.RESEARCHER()
                    {
                        NAME = researcher.NAME,
                        ADDRESS1 = researcher.ADDRESS1,
                        ADDRESS2 = researcher.ADDRESS2,
                        CITYID = researcher.CITYID,
                        STATEID = researcher.STATEID,
                        POSTALCODE = researcher.POSTALCODE,
                        COUNTRYID = researcher.COUNTRYID,
                        PHONE1 = researcher.PHONE1,
                        PHONE2 = researcher.PHONE2,
                        EMAIL = researcher.EMAIL,
                        HOMEPAGEURL = researcher.HOMEPAGEURL,
                        ADDRNOTES = researcher.ADDRNOTES,
                        COMMENTS = researcher.COMMENTS,
                        CREATEDDATE = researcher.CREATEDDATE == null ? DateTime.Now.ToUniversalTime() : researcher.CREATEDDATE,
                        UPDATEDDATE = researcher.UPDATEDDATE == null ? DateTime.Now.ToUniversalTime() : researcher.UPDATEDDATE
                    };

                    // The id from InsertRecord replaces -1, so calling SaveResearcher again with
                    // the same object takes the update path and does not insert a second row.
                    researcher.RESEARCHERID = DataSvc.GetDataAccess().InsertRecord(newResearcher);
                    researcher.CREATEDDATE = newResearcher.CREATEDDATE;
                    researcher.UPDATEDDATE = newResearcher.UPDATEDDATE;

                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The new researcher could not be added to the database.", "Contact Fenvalix support.",
                        ex.Message, true, null);
                }
            }
            else if (researcher.IsChanged)
            {
                try
                {
                    // UPDATEDDATE is stamped with the current UTC time on every update;
                    // CREATEDDATE passes through unchanged.
                    Fenvalix.DataAccess.RESEARCHER updatedResearcher = new Fenvalix.DataAccess.RESEARCHER()
                    {
                        RESEARCHERID = researcher.RESEARCHERID,
                        NAME = researcher.NAME,
                        ADDRESS1 = researcher.ADDRESS1,
                        ADDRESS2 = researcher.ADDRESS2,
                        CITYID = researcher.CITYID,
                        STATEID = researcher.STATEID,
                        POSTALCODE = researcher.POSTALCODE,
                        COUNTRYID = researcher.COUNTRYID,
                        PHONE1 = researcher.PHONE1,
                        PHONE2 = researcher.PHONE2,
                        EMAIL = researcher.EMAIL,
                        HOMEPAGEURL = researcher.HOMEPAGEURL,
                        ADDRNOTES = researcher.ADDRNOTES,
                        COMMENTS = researcher.COMMENTS,
                        CREATEDDATE = researcher.CREATEDDATE,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    DataSvc.GetDataAccess().UpdateRecord(updatedResearcher);
                    // Copies the new timestamp back to the view model so it matches what was
                    // written.
                    researcher.UPDATEDDATE = updatedResearcher.UPDATEDDATE == null ? DateTime.Now.ToUniversalTime() : updatedResearcher.UPDATEDDATE;

                }
                catch (Exception ex)
                {
                    // On failure nothing is rethrown, so the view model keeps its previous
                    // UPDATEDDATE.
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The modified researcher is missing from the database.", "Contact Fenvalix support.",
                        ex.Message, true, null);
                }
            }
        }
        /// <summary>
        /// Deletes by id; any failure is logged and shown to the user, not rethrown.
        /// </summary>
        private void DeleteResearcher(Int64 researcherId)
        {
            try
            {
                DataSvc.GetDataAccess().DeleteRecord<Fenvalix.DataAccess.RESEARCHER>(researcherId);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The researcher is missing from the database.", "Contact Fenvalix support.",
                    ex.Message, true, null);
            }
        }

        #region CheckBox Picker Lists Methods
        /// <summary>
        /// Produces id and name pairs sorted by NAME for picker lists. When the database is not
        /// ready or the read fails, an empty collection is returned.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> ResearcherNameList()
        {
            if (DataSvc.FenvalixDBReady())
            {
                try
                {
                    List<IndexedNameListItem> rNames = (from r in DataSvc.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.RESEARCHER>().OrderBy(item => item.NAME)
                                        select new IndexedNameListItem
                                        {
                                            // A missing id becomes 0 in the list item.
                                            ID = r.RESEARCHERID ?? 0,
                                            Name = r.NAME
                                        })
                                       .ToList<IndexedNameListItem>();

                    return new ObservableCollection<IndexedNameListItem>(rNames);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Error while generating the list of Researchers.", "Contact Fenvalix support.",
                        ex.Message, true, null);
                }
            }
            return new ObservableCollection<IndexedNameListItem>();
        }
        #endregion

        /// <summary>
        /// Builds model objects sorted by NAME, with nullable ids mapped to 0. CREATEDDATE and
        /// UPDATEDDATE are not copied, so they keep the model's own defaults. Unlike
        /// ResearcherNameList, this does not check FenvalixDBReady, and on an exception it returns
        /// null rather than an empty list.
        /// </summary>
        public List<RESEARCHER> GetAllResearchers()
        {
            try
            {
                var activeRecs = from d in DataSvc.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.RESEARCHER>().OrderBy(item => item.NAME) select d;
                List<RESEARCHER> rObj= (from r in activeRecs
                                        select new RESEARCHER
                                        {
                                            RESEARCHERID = r.RESEARCHERID ?? 0, NAME = r.NAME,
                                            ADDRESS1 = r.ADDRESS1, ADDRESS2 = r.ADDRESS2, 
                                            CITYID = r.CITYID ?? 0, STATEID = r.STATEID ?? 0, POSTALCODE = r.POSTALCODE,
                                            COUNTRYID = r.COUNTRYID ?? 0, PHONE1 = r.PHONE1, PHONE2 = r.PHONE2,
                                            EMAIL = r.EMAIL, HOMEPAGEURL = r.HOMEPAGEURL, ADDRNOTES = r.ADDRNOTES, COMMENTS=r.COMMENTS
                                        }).ToList<RESEARCHER>();
                if (rObj == null) rObj = new List<RESEARCHER>(); 
                return rObj;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("Error while generating the list of Researchers.", "Contact Fenvalix support.",
                    ex.Message, true, null);
            }
            return null;
        }

        #endregion

        public void SaveResearcherModel()
        {

        }
    }
}
