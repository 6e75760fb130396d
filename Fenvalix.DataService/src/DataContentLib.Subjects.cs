/*
 * Loads, inserts, updates and deletes subject records, and adds subject-document links. It
 * converts between the data-access SUBJECT row and the working Fenvalix.Models.SUBJECT model or
 * its SUBJECTVM wrapper. GetSubject builds a model with empty defaults; for a positive id it fills
 * the model from the stored row and resolves names, entity type and place-part names through
 * lookup helpers. SaveSubject is the write path: it resolves the entity-type list value and the
 * place-part ids, then inserts a subject with a negative id or updates a changed one, and for a
 * new subject it remaps asserted subject ids from the temporary id to the stored one. Database
 * failures are logged and shown in a dialog rather than rethrown. The current research project is
 * held in _currentProject, set by SetupCurrentResearchProject and read back by
 * CurrentResearchProject.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.XtraPrinting;
using SUBJECTDOCUMENTLINK = Fenvalix.DataAccess.SUBJECTDOCUMENTLINK;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        // Additional partial classes are defined for fact and reference tables:
        // Create, Update, Delete, and query support.  Some custom support that
        // involves multi-table reads and caching is in this class.

        #region SubjectDocumentLink

        public void InsertDocSubjectRec(SubjectDocDataModel sddm, long DetailLine)
        {
            // The link row takes only the names, subject, document and the given detail line from
            // the caller. The line, page and column fields are blank, both role codes are null and
            // the row is not flagged principal. Creator and updater are the current researcher,
            // and each stamp is a separate read of the current UTC time.
            try
            {
                SUBJECTDOCUMENTLINK insertRec = new SUBJECTDOCUMENTLINK()
                {
                    ACTUALNAME1 = sddm.ACTUALNAME1,
                    ACTUALNAME2 = sddm.ACTUALNAME2,
                    ACTUALNAME3 = sddm.ACTUALNAME3,
                    ACTUALNAME4 = sddm.ACTUALNAME4,
                    DETAILLINEID = DetailLine,
                    DOCUMENTID = sddm.DOCUMENTID,
                    ISPRINCIPALSUBJECT = 0,
                    LINE = "",
                    PAGE = "",
                    COLNUMBER = "",
                    ROLECODE = null,
                    ROLECODE2 = null,
                    SUBJECTID = sddm.SUBJECTID,
                    CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                    CREATEDDATE = DateTime.Now.ToUniversalTime(),
                    UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime()
                };
                // The id returned by InsertRecord is written back to the caller's model, so after
                // a successful call sddm.SUBJECTDOCUMENTID holds the new row's id; on failure it
                // keeps its previous value.
                sddm.SUBJECTDOCUMENTID = DataSvc.GetDataAccess().InsertRecord<SUBJECTDOCUMENTLINK>(insertRec);
            }
            catch (Exception ex)
            {
                // The exception is logged and shown to the user but not rethrown, so the method
                // returns normally either way.
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The new subject-document link could not be added to the database.", "Contact Fenvalix support.",
                    ex.Message, true);
            }
        }
        #endregion

        #region Subject
        /// <summary>
        /// Gets a working subject model
        /// </summary>
        /// <param name="subjectId"></param>
        /// <returns></returns>
        internal Fenvalix.Models.SUBJECT GetSubject(long? subjectId, int SubjectType = 0)
        {
            // Every text field starts as an empty string and every id as null, so a model for a
            // new subject can be bound and saved without null checks. The created and updated
            // stamps are the current researcher and the current UTC time, and they are replaced if
            // a stored row is found.
            Fenvalix.Models.SUBJECT subject = new Fenvalix.Models.SUBJECT()
            {
                SUBJECTTYPE = SubjectType,
                Name1 = "",
                Name2 = "",
                Name3 = "",
                Name4 = "",
                NAMEID1 = null,
                NAMEID2 = null,
                NAMEID3 = null,
                NAMEID4 = null,
                ALIAS = "",
                NICKNAME = "",
                ALTERNATEID = "",
                ALTFIELD1 = "",
                ALTFIELD2 = "",
                EVENT1DATE = "",
                EVENT1LOCATION = "",
                EVENT1SORTDATE = "",
                EVENT2DATE = "",
                EVENT2LOCATION = "",
                EVENT2SORTDATE = "",
                EVENT3DATE = "",
                EVENT3LOCATION = "",
                EVENT3SORTDATE = "",
                
                ADM0PLACEPARTID = null,
                ADM1PLACEPARTID = null,
                ADM2PLACEPARTID = null,
                ADM3PLACEPARTID = null,
                ADM4PLACEPARTID = null,
                ADM5PLACEPARTID = null,
                ADM0PLACE = "",
                ADM1PLACE = "",
                ADM2PLACE = "",
                ADM3PLACE = "",
                ADM4PLACE = "",
                ADM5PLACE = "",
   
                PLACELATITUDE = "",
                PLACELONGITUDE = "",
                OTHERSURNAMES = "",
                MARRIEDNAMES = "",
                SEX = "",
                ISLIVING = false,
                REMARKS = "",
                EXTRA1 = "",
                EXTRA2 = "",
                EXTRA3 = "",
                DESCRIPTION = "",
                ENTITYTYPE = "",
                ENTITYTYPEID = null,
                FSFTID = "",
                UIDLIST = "",
                URL = "",
                CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                CREATEDDATE = DateTime.Now.ToUniversalTime(),
                UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };

            // Null, zero and negative ids mean no stored row is read. A null id becomes -1 and any
            // other id is kept: GetSubject(null, 2) yields SUBJECTID -1 with SUBJECTTYPE 2,
            // GetSubject(-5) keeps -5 and GetSubject(0) keeps 0. SaveSubject treats only ids below
            // zero as new.
            if (subjectId == null || subjectId <= 0)
            {
                subject.SUBJECTID = subjectId ?? -1;  // requires a negative test id
            }
            else
            {
                subject.SUBJECTID = subjectId ?? -1;
                try
                {
                    // subjectId is known to be positive here, so the ?? 0 fallback is never used.
                    // If GetRecord returns null, the model keeps its defaults but carries the
                    // requested id.
                    Fenvalix.DataAccess.SUBJECT sub = DataSvc.GetDataAccess().GetRecord<Fenvalix.DataAccess.SUBJECT>(subjectId ?? 0);
                    if (sub != null)
                    {
                        subject.SUBJECTTYPE = sub.SUBJECTTYPE;
                        subject.NAMEID1 = sub.NAMEID1;
                        subject.NAMEID2 = sub.NAMEID2;
                        subject.NAMEID3 = sub.NAMEID3;
                        subject.NAMEID4 = sub.NAMEID4;
                        subject.ALIAS = sub.ALIAS;
                        subject.NICKNAME = sub.NICKNAME;
                        subject.ALTERNATEID = sub.ALTERNATEID;
                        subject.ALTFIELD1 = sub.ALTFIELD1;
                        subject.ALTFIELD2 = sub.ALTFIELD2;

                        subject.EVENT1DATE = sub.EVENT1DATE;
                        subject.EVENT1LOCATION = sub.EVENT1LOCATION;
                        subject.EVENT1SORTDATE = sub.EVENT1SORTDATE;
                        subject.EVENT2DATE = sub.EVENT2DATE;
                        subject.EVENT2LOCATION = sub.EVENT2LOCATION;
                        subject.EVENT2SORTDATE = sub.EVENT2SORTDATE;
                        subject.EVENT3DATE = sub.EVENT3DATE;
                        subject.EVENT3LOCATION = sub.EVENT3LOCATION;
                        subject.EVENT3SORTDATE = sub.EVENT3SORTDATE;

                        subject.ADM0PLACEPARTID = sub.ADM0PLACEPARTID;
                        subject.ADM1PLACEPARTID = sub.ADM1PLACEPARTID;
                        subject.ADM2PLACEPARTID = sub.ADM2PLACEPARTID;
                        subject.ADM3PLACEPARTID = sub.ADM3PLACEPARTID;
                        subject.ADM4PLACEPARTID = sub.ADM4PLACEPARTID;
                        subject.ADM5PLACEPARTID = sub.ADM5PLACEPARTID;

                        subject.PLACELATITUDE = sub.PLACELATITUDE;
                        subject.PLACELONGITUDE = sub.PLACELONGITUDE;
                        subject.OTHERSURNAMES = sub.OTHERSURNAMES;
                        subject.MARRIEDNAMES = sub.MARRIEDNAMES;
                        // SEX and URL are the only copied text fields given an empty-string
                        // fallback; the other fields take whatever the row holds, null included.
                        subject.SEX = sub.SEX ?? string.Empty;
                        // The stored flag is numeric and any non-zero value reads as living.
                        // InsertSubject and SaveSubject write it back as 1 or 0.
                        subject.ISLIVING = sub.ISLIVING != 0;
                        subject.REMARKS = sub.REMARKS;
                        subject.EXTRA1 = sub.EXTRA1;
                        subject.EXTRA2 = sub.EXTRA2;
                        subject.EXTRA3 = sub.EXTRA3;
                        subject.DESCRIPTION = sub.DESCRIPTION;
                        subject.ENTITYTYPEID = sub.ENTITYTYPEID;
                        subject.FSFTID = sub.FSFTID;
                        subject.UIDLIST = sub.UIDLIST;
                        subject.URL = sub.URL ?? string.Empty;
                        subject.CREATEDBYID = sub.CREATEDBYID;
                        subject.CREATEDDATE = sub.CREATEDDATE;
                        subject.UPDATEDBYID = sub.UPDATEDBYID;
                        subject.UPDATEDDATE = sub.UPDATEDDATE;

                        // Display names are looked up only for name ids that are set, and the
                        // second argument is the name slot from 1 to 4. After the null check the
                        // ?? -1 fallback is never reached.
                        subject.Name1 = subject.NAMEID1 != null ? GetName(subject.NAMEID1 ?? -1, 1) : "";
                        subject.Name2 = subject.NAMEID2 != null ? GetName(subject.NAMEID2 ?? -1, 2) : "";
                        subject.Name3 = subject.NAMEID3 != null ? GetName(subject.NAMEID3 ?? -1, 3) : "";
                        subject.Name4 = subject.NAMEID4 != null ? GetName(subject.NAMEID4 ?? -1, 4) : "";
                        // With no entity-type id, ENTITYTYPE keeps its empty default. Otherwise
                        // the list value's text is shown.
                        if (subject.ENTITYTYPEID != null)
                        {
                            subject.ENTITYTYPE = GetListValue(subject.ENTITYTYPEID ?? -1).VALUE;
                        }
                        // Place names are resolved from the stored row's place-part ids, so
                        // GetPlacePartName also receives the levels whose id is null.
                        subject.ADM0PLACE = GetPlacePartName(sub.ADM0PLACEPARTID);
                        subject.ADM1PLACE = GetPlacePartName(sub.ADM1PLACEPARTID);
                        subject.ADM2PLACE = GetPlacePartName(sub.ADM2PLACEPARTID);
                        subject.ADM3PLACE = GetPlacePartName(sub.ADM3PLACEPARTID);
                        subject.ADM4PLACE = GetPlacePartName(sub.ADM4PLACEPARTID);
                        subject.ADM5PLACE = GetPlacePartName(sub.ADM5PLACEPARTID);
                    }
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Selected Subject is missing from the database", "Contact Fenvalix support.",
                        ex.Message, true);
                    // On any lookup failure the id is reset to -1, so SaveSubject later treats
                    // this model as a new subject and inserts it.
                    subject.SUBJECTID = -1;
                }
            }

            return subject;
        }

        /// <summary>
        /// When entity-type text is present but has no list id yet, the text is stored as a list
        /// value under an info type code chosen by subject type, and the returned id is kept.
        /// Unlike SaveSubject, this does nothing when the text was edited but an id already exists.
        /// </summary>
        internal void UpdateEntityID(Fenvalix.Models.SUBJECT subject)
        {
            if (!string.IsNullOrEmpty(subject.ENTITYTYPE) && subject.ENTITYTYPEID == null)
            {
                long type = 0;
                // Only subject types 2, 4, 8 and 16 select an info type code. Any other value,
                // such as 1 or 6, leaves type at 0, and the entity-type id then stays null.
                switch (subject.SUBJECTTYPE)
                {
                    case 2:
                        type = Constants.SUBJ_BUSINESSTYPE_INFOTYPECODE;
                        break;
                    case 4:
                        type = Constants.SUBJ_BUILDINGTYPE_INFOTYPECODE;
                        break;
                    case 8:
                        type = Constants.SUBJ_SHIPTYPE_INFOTYPECODE;
                        break;
                    case 16:
                        type = Constants.SUBJ_ARTIFACTTYPE_INFOTYPECODE;
                        break;
                }
                if (type > 0)
                {
                    subject.ENTITYTYPEID = SaveListValue(subject.ENTITYTYPE, type);
                }
                else
                {
                    subject.ENTITYTYPEID = null;
                }
            }
        }
        /// <summary>
        /// Writes a model as a new SUBJECT row. Null text fields become empty strings, a zero
        /// ENTITYTYPEID is stored as null, and null creator or date stamps fall back to the current
        /// researcher and the current UTC time.
        /// </summary>
        internal void InsertSubject(Fenvalix.Models.SUBJECT subject)
        {
            try
            {
                // An id of zero or below is sent as null. Each sort date is recomputed with
                // GetSortDate only when its date text is non-empty; otherwise the model's existing
                // sort date is passed through unchanged.
                Fenvalix.DataAccess.SUBJECT sub = new Fenvalix.DataAccess.SUBJECT()
                {
                    SUBJECTID = subject.SUBJECTID <= 0 ? null : subject.SUBJECTID,
                    SUBJECTTYPE = subject.SUBJECTTYPE,
                    NAMEID1 = subject.NAMEID1,
                    NAMEID2 = subject.NAMEID2,
                    NAMEID3 = subject.NAMEID3,
                    NAMEID4 = subject.NAMEID4,
                    ALIAS = subject.ALIAS ?? string.Empty,
                    NICKNAME = subject.NICKNAME ?? string.Empty,
                    ALTERNATEID = subject.ALTERNATEID ?? string.Empty,
                    ALTFIELD1 = subject.ALTFIELD1 ?? string.Empty,
                    ALTFIELD2 = subject.ALTFIELD2 ?? string.Empty,

                    // all "date" types must be valid, and the sortdate will be calculated. 
                    EVENT1DATE = subject.EVENT1DATE ?? string.Empty,
                    EVENT1LOCATION = subject.EVENT1LOCATION ?? string.Empty,
                    EVENT1SORTDATE = !string.IsNullOrEmpty(subject.EVENT1DATE) ? this.GetSortDate(subject.EVENT1DATE) : subject.EVENT1SORTDATE,

                    EVENT2DATE = subject.EVENT2DATE ?? string.Empty,
                    EVENT2LOCATION = subject.EVENT2LOCATION ?? string.Empty,
                    EVENT2SORTDATE = !string.IsNullOrEmpty(subject.EVENT2DATE) ? this.GetSortDate(subject.EVENT2DATE) : subject.EVENT2SORTDATE,

                    EVENT3DATE = subject.EVENT3DATE ?? string.Empty,
                    EVENT3LOCATION = subject.EVENT3LOCATION ?? string.Empty,
                    EVENT3SORTDATE = !string.IsNullOrEmpty(subject.EVENT3DATE) ? this.GetSortDate(subject.EVENT3DATE) : subject.EVENT3SORTDATE,

                    ADM0PLACEPARTID = subject.ADM0PLACEPARTID,
                    ADM1PLACEPARTID = subject.ADM1PLACEPARTID,
                    ADM2PLACEPARTID = subject.ADM2PLACEPARTID,
                    ADM3PLACEPARTID = subject.ADM3PLACEPARTID,
                    ADM4PLACEPARTID = subject.ADM4PLACEPARTID,
                    ADM5PLACEPARTID = subject.ADM5PLACEPARTID,

                    PLACELATITUDE = subject.PLACELATITUDE ?? string.Empty,
                    PLACELONGITUDE = subject.PLACELONGITUDE ?? string.Empty,
                    OTHERSURNAMES = subject.OTHERSURNAMES ?? string.Empty,
                    MARRIEDNAMES = subject.MARRIEDNAMES ?? string.Empty,
                    SEX = subject.SEX ?? string.Empty,
                    ISLIVING = (short)(subject.ISLIVING ? 1 : 0),
                    REMARKS = subject.REMARKS ?? string.Empty,
                    EXTRA1 = subject.EXTRA1 ?? string.Empty,
                    EXTRA2 = subject.EXTRA2 ?? string.Empty,
                    EXTRA3 = subject.EXTRA3 ?? string.Empty,
                    DESCRIPTION = subject.DESCRIPTION ?? string.Empty,
                    ENTITYTYPEID = subject.ENTITYTYPEID == 0 ? null : subject.ENTITYTYPEID,
                    FSFTID = subject.FSFTID ?? string.Empty,
                    UIDLIST = subject.UIDLIST ?? string.Empty,
                    URL = subject.URL ?? string.Empty,
                    CREATEDBYID = subject.CREATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,
                    CREATEDDATE = subject.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
                    UPDATEDBYID = subject.UPDATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,
                    UPDATEDDATE = subject.UPDATEDDATE ?? DateTime.Now.ToUniversalTime(),
                };
                // The id returned by the insert replaces the temporary id on the model. The stamps
                // copied back are the values actually sent, so the model and the row agree.
                subject.SUBJECTID = DataSvc.GetDataAccess().InsertRecord<Fenvalix.DataAccess.SUBJECT>(sub);
                subject.CREATEDDATE = sub.CREATEDDATE;
                subject.UPDATEDDATE = sub.UPDATEDDATE;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                // Clearing SaveFenvalixDBTransaction and showing the dialog are the only signs of
                // failure, because the exception is not rethrown.
                this.SaveFenvalixDBTransaction = false;
                DataSvc.DialogService().ShowExceptionMessage("The new subject could not be added to the database.", "Contact Fenvalix support.",
                    ex.Message, true);
            }
        }

        /// <summary>
        /// Joins the non-empty place names from the narrowest level (ADM5) up to ADM0, separated by
        /// a comma and a space. For example, with ADM0 "Country", ADM1 "County", ADM2 empty and
        /// ADM3 "Town", the result is "Town, County, Country". A view model that is not changed
        /// returns its stored EVENT1LOCATION instead.
        /// </summary>
        private string BuildLocationSummary (SUBJECTVM subject)
        {
            // ability to rebuild the event1location display.
            if (!subject.IsChanged)
            {
                return subject.EVENT1LOCATION;
            }

            List<string> places = new List<string>();
            places.Add(subject.ADM0PLACE);
            places.Add(subject.ADM1PLACE);
            places.Add(subject.ADM2PLACE);
            places.Add(subject.ADM3PLACE);
            places.Add(subject.ADM4PLACE);
            places.Add(subject.ADM5PLACE);

            StringBuilder sb = new StringBuilder("");
            // Counting i down from 5 to 0 puts the most specific place first in the text.
            for (int i = 5; i >= 0; i--)
            {
                if (!string.IsNullOrEmpty(places[i]))
                {
                    sb.Append(places[i]);
                    sb.Append(", ");
                }
            }
            var ret = sb.ToString();
            // Each appended place is followed by a separator, so the final one is trimmed. If all
            // six names are empty, the result is an empty string.
            if (ret.EndsWith(", "))
            {
                ret = ret.Substring(0, ret.Length - 2);
            }
            return ret;
        }
        internal void SaveSubject(SUBJECTVM subject)
        {
            // The id is taken before any insert, because the insert replaces a negative id and the
            // remapping at the end needs both the old and the new id.
            long oldSubId = subject.SUBJECTID;
            // handle classifications
            if (subject.ENTITYTYPEIsChanged || (!string.IsNullOrEmpty(subject.ENTITYTYPE) && subject.ENTITYTYPEID == null))
            {
                // The entity type is stored as a list value when its text changed or when it has
                // no id yet. A subject type other than 2, 4, 8 or 16 ends with a null ENTITYTYPEID
                // even if text was entered.
                long type = 0;
                switch (subject.SUBJECTTYPE)
                {
                    case 2:
                        type = Constants.SUBJ_BUSINESSTYPE_INFOTYPECODE;
                        break;
                    case 4:
                        type = Constants.SUBJ_BUILDINGTYPE_INFOTYPECODE;
                        break;
                    case 8:
                        type = Constants.SUBJ_SHIPTYPE_INFOTYPECODE;
                        break;
                    case 16:
                        type = Constants.SUBJ_ARTIFACTTYPE_INFOTYPECODE;
                        break;
                }
                if (type > 0)
                {
                    subject.ENTITYTYPEID = SaveListValue(subject.ENTITYTYPE, type);
                }
                else
                {
                    subject.ENTITYTYPEID = null;
                }
            }

            // if this is an event subject, you will need to store the constructed display in Event1Location
            if (subject.SUBJECTTYPE == 4)
            {
                // For SUBJECTTYPE 4 the location text is rebuilt from the place names before the
                // row is written; an unchanged view model keeps its stored text.
                subject.EVENT1LOCATION = BuildLocationSummary(subject);
            }

            // A negative id means the subject was never stored. All six place levels are saved
            // regardless of change flags, each with its own fixed second argument, and the
            // resulting ids are set before InsertSubject so they go into the new row.
            if (subject.SUBJECTID < 0)
            {
                // associate place parts if new
                subject.ADM0PLACEPARTID = SavePlacePart(subject.ADM0PLACE, 50922524710717917);
                subject.ADM1PLACEPARTID = SavePlacePart(subject.ADM1PLACE, 50922524721441076);
                subject.ADM2PLACEPARTID = SavePlacePart(subject.ADM2PLACE, 50922524721093122);
                subject.ADM3PLACEPARTID = SavePlacePart(subject.ADM3PLACE, 50922524713265689);
                subject.ADM4PLACEPARTID = SavePlacePart(subject.ADM4PLACE, 50922524713647603);
                subject.ADM5PLACEPARTID = SavePlacePart(subject.ADM5PLACE, 50922524713571722);
                // InsertSubject receives the wrapped model and sets its SUBJECTID from the insert.
                InsertSubject(subject.Model);
            }
            else if (subject.IsChanged)
            {
                // must be update
                try
                {
                    // UpdateOtherSurnames runs only when the married names, the first name id or
                    // the first name changed. It runs before the row below is built from the view
                    // model.
                    if (subject.MARRIEDNAMESIsChanged || subject.NAMEID1IsChanged || subject.Name1IsChanged)
                    {
                        UpdateOtherSurnames(subject, null);
                    }

                    // associate place parts if new
                    if (subject.ADM0PLACEIsChanged)
                    {
                        // On update only the place levels whose text changed are saved again,
                        // using the same per-level second arguments as for a new subject, so
                        // unchanged levels keep their ids.
                        subject.ADM0PLACEPARTID = SavePlacePart(subject.ADM0PLACE, 50922524710717917);
                    }
                    if (subject.ADM1PLACEIsChanged)
                    {
                        subject.ADM1PLACEPARTID = SavePlacePart(subject.ADM1PLACE, 50922524721441076);
                    }
                    if (subject.ADM2PLACEIsChanged)
                    {
                        subject.ADM2PLACEPARTID = SavePlacePart(subject.ADM2PLACE, 50922524721093122);
                    }
                    if (subject.ADM3PLACEIsChanged)
                    {
                        subject.ADM3PLACEPARTID = SavePlacePart(subject.ADM3PLACE, 50922524713265689);
                    }
                    if (subject.ADM4PLACEIsChanged)
                    {
                        subject.ADM4PLACEPARTID = SavePlacePart(subject.ADM4PLACE, 50922524713647603);
                    }
                    if (subject.ADM5PLACEIsChanged)
                    {
                        subject.ADM5PLACEPARTID = SavePlacePart(subject.ADM5PLACE, 50922524713571722);
                    }
                    // The whole row is rewritten from the view model. Sort dates are recomputed
                    // only for dates flagged as changed, the created stamps are kept, and the
                    // updated stamps are set to the current researcher and the current UTC time.
                    Fenvalix.DataAccess.SUBJECT sub = new Fenvalix.DataAccess.SUBJECT()
                    {
                        SUBJECTID = subject.SUBJECTID,
                        SUBJECTTYPE = subject.SUBJECTTYPE,
                        NAMEID1 = subject.NAMEID1,
                        NAMEID2 = subject.NAMEID2,
                        NAMEID3 = subject.NAMEID3,
                        NAMEID4 = subject.NAMEID4,
                        ALIAS = subject.ALIAS ?? string.Empty,
                        NICKNAME = subject.NICKNAME ?? string.Empty,
                        ALTERNATEID = subject.ALTERNATEID ?? string.Empty,
                        ALTFIELD1 = subject.ALTFIELD1 ?? string.Empty,
                        ALTFIELD2 = subject.ALTFIELD2 ?? string.Empty,

                        EVENT1DATE = subject.EVENT1DATE ?? string.Empty,
                        EVENT1LOCATION = subject.EVENT1LOCATION ?? string.Empty,
                        EVENT1SORTDATE = subject.EVENT1DATEIsChanged ? this.GetSortDate(subject.EVENT1DATE) : subject.EVENT1SORTDATE,

                        EVENT2DATE = subject.EVENT2DATE ?? string.Empty,
                        EVENT2LOCATION = subject.EVENT2LOCATION ?? string.Empty,
                        EVENT2SORTDATE = subject.EVENT2DATEIsChanged ? this.GetSortDate(subject.EVENT2DATE) : subject.EVENT2SORTDATE,

                        EVENT3DATE = subject.EVENT3DATE ?? string.Empty,
                        EVENT3LOCATION = subject.EVENT3LOCATION ?? string.Empty,
                        EVENT3SORTDATE = subject.EVENT3DATEIsChanged ? this.GetSortDate(subject.EVENT3DATE) : subject.EVENT3SORTDATE,

                        ADM0PLACEPARTID = subject.ADM0PLACEPARTID,
                        ADM1PLACEPARTID = subject.ADM1PLACEPARTID,
                        ADM2PLACEPARTID = subject.ADM2PLACEPARTID,
                        ADM3PLACEPARTID = subject.ADM3PLACEPARTID,
                        ADM4PLACEPARTID = subject.ADM4PLACEPARTID,
                        ADM5PLACEPARTID = subject.ADM5PLACEPARTID,

                        PLACELATITUDE = subject.PLACELATITUDE ?? string.Empty,
                        PLACELONGITUDE = subject.PLACELONGITUDE ?? string.Empty,
                        MARRIEDNAMES = subject.MARRIEDNAMES ?? string.Empty,
                        OTHERSURNAMES = subject.OTHERSURNAMES ?? string.Empty,
                        SEX = subject.SEX ?? string.Empty,
                        ISLIVING = (short)(subject.ISLIVING ? 1 : 0),
                        REMARKS = subject.REMARKS ?? string.Empty,
                        EXTRA1 = subject.EXTRA1 ?? string.Empty,
                        EXTRA2 = subject.EXTRA2 ?? string.Empty,
                        EXTRA3 = subject.EXTRA3 ?? string.Empty,
                        DESCRIPTION = subject.DESCRIPTION ?? string.Empty,
                        ENTITYTYPEID = subject.ENTITYTYPEID == 0 ? null : subject.ENTITYTYPEID,
                        FSFTID = subject.FSFTID ?? string.Empty,
                        UIDLIST = subject.UIDLIST ?? string.Empty,
                        URL = subject.URL ?? string.Empty,
                        CREATEDBYID = subject.CREATEDBYID,
                        CREATEDDATE = subject.CREATEDDATE,
                        UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    DataSvc.GetDataAccess().UpdateRecord<Fenvalix.DataAccess.SUBJECT>(sub);
                    // Only the updated stamp is copied back to the view model after the write.
                    subject.UPDATEDDATE = sub.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    // As on insert, the failure clears SaveFenvalixDBTransaction and is shown in a
                    // dialog but not rethrown.
                    this.SaveFenvalixDBTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("The modified subject is missing from the database.", "Contact Fenvalix support.",
                        ex.Message, true);
                }
            }

            // The remapping runs only while a document is open and only for a subject that started
            // with a negative id. It passes the old temporary id and the id now on the view model,
            // for events, families and groups in turn.
            if (CurrentDocumentVM != null && oldSubId < 0)
            {
                // if the subject id assigned changed, the local asserted subject id will need to have been changed as well
                this.UpdateAssertedSubjectIDs(EAssertedTargetClass.Events, oldSubId, subject.SUBJECTID);
                this.UpdateAssertedSubjectIDs(EAssertedTargetClass.Families, oldSubId, subject.SUBJECTID);
                this.UpdateAssertedSubjectIDs(EAssertedTargetClass.Groups, oldSubId, subject.SUBJECTID);
              
            }
        }

        /// <summary>
        /// Removes research links that point at the subject for target kinds 1, 2 and 3, then
        /// deletes the row. Sync links are cleared afterwards, outside the try block, so they are
        /// cleared even when a delete fails.
        /// </summary>
        internal void DeleteSubject(long subjectId)
        {
            // delete all links to this subject (to person, location, etc.)
            try
            {
                // The links are deleted before the row, so none is left pointing at a deleted
                // subject. An exception at any step skips the remaining deletes.
                DataSvc.GetDataAccess().DeleteResearchLinksToTarget(subjectId, 1);
                DataSvc.GetDataAccess().DeleteResearchLinksToTarget(subjectId, 2);
                DataSvc.GetDataAccess().DeleteResearchLinksToTarget(subjectId, 3);

                DataSvc.GetDataAccess().DeleteRecord<Fenvalix.DataAccess.SUBJECT>(subjectId);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The subject is missing from the database.", "Contact Fenvalix support.",
                    ex.Message, true);
            }
            // remove any synccontrol links
            ClearSyncLinks(subjectId, ESyncType.Subject);
        }
        #endregion


        /// <summary>
        /// Stores the current research project.  If 'set current' is called with an id, it will look that up first. Default is to just return the currently stored project.
        /// </summary>
        /// <returns></returns>
        public PROJECTVM CurrentResearchProject()
        {
            // this just returns the project that was stored.
            return this._currentProject;
        }

        /// <summary>
        /// Sets the researh project
        /// </summary>
        /// <param name="projectID"></param>
        /// <returns></returns>
        public PROJECTVM SetupCurrentResearchProject(long? projectID = null)
        {
            // The stored project is replaced with whatever GetProjectModel returns for the id, a
            // null id included, and that same object is returned. CurrentResearchProject later
            // returns it without a lookup.
            this._currentProject = GetProjectModel(projectID);
            return this._currentProject;
        }
    }
}
