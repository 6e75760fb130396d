/*
 * Loads, saves and deletes template and template group records, and builds the flat NavTreeModel
 * lists behind the navigation menus. Readers turn database rows into models: short 0/1 flags
 * become booleans, nullable codes become 0, and band header XML becomes BandHeaderBlock objects.
 * Savers reverse those conversions and choose insert when the model's ID is 0 and update
 * otherwise. Errors inside the database calls are logged and shown in a dialog rather than thrown,
 * and the template and group readers mark a failed load by setting the code to 0. The nav list
 * builders add group rows first and item rows after, link each item to its group through
 * ParentItemID, and use the shared _InEditorMode field to decide whether hidden rows appear.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Xml.Serialization;

using Fenvalix.Common;
using Fenvalix.Models;
using Fenvalix.AccessSupport;

using Fenvalix.DataService.Wrappers;
using Fenvalix.DataService;

using dbAccess = Fenvalix.DataAccess;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Handle the response of user's commands
    /// </summary>
    public partial class TemplateLib : ITemplateLib
    {

        #region Template Record CRUD



        /// <summary>
        /// get Template Data for a specified template
        /// </summary>
        /// <param name="templateCode">TEMPLATECODE</param>
        /// <returns></returns>
        private TEMPLATE GetTemplate(long templateCode, long tmplGroupCode)
        {


            // Starts from a blank template with a freshly generated TEMPLATECODE, ID 0, and both
            // audit ids set to the current researcher. This object is returned unchanged when
            // templateCode is 0 or negative, which gives the caller a new unsaved record under
            // tmplGroupCode. Because ID stays 0, SaveTemplate will later insert it rather than
            // update it.
            var tmpl = new TEMPLATE()
            {
                ID = 0,

                TEMPLATECODE = UniqueID.NewID(),
                TITLE = "",
                EVENTTYPECODE = null,
                FORMATTYPE = 0,
                USERDEFINED = false,
                SHORTLABEL = "",
                HELPTEXT ="",
                SHOW = true,
                HEADERROWHEIGHT = 73,
                PAGES = 0,
                SORTORDER = 0,
                CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                CREATEDDATE = DateTime.Now.ToUniversalTime(),
                UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                PLACEFORMATCODE = null,
                TEMPLATEGROUPCODE = tmplGroupCode,
                C3DOCTYPE = 0,
                LANGUAGE = (long)ELangType.English,
                ISMULTISUBJTYPE = false,
                SUBJECTTYPE = SUBJTYPE.SINGLE,
                BANDHEADERS = new BandHeaderBlock(),
                ClearOldCommonOnSave = false,
                ClearOldDetailsOnSave = false,
                DEFAULTCITETEMPLATE = null,
                DEFAULTCOLUMNS = ""
            };


            // Only positive codes are looked up. Both failure paths below keep the defaults but
            // reset TEMPLATECODE to 0, so a returned code of 0 is the sign that the requested
            // template could not be loaded.
            if (templateCode > 0)
                try
                {
                    // The lookup is by TEMPLATECODE; the database ID is then taken from the
                    // returned row.
                    var tRec = DataSvc.GetDataAccess().GetTemplateByCode(templateCode);

                    if (tRec != null)   //avoid proceeding if there's no data
                    {
                        // A null ID falls back to 0, which SaveTemplate would treat as a record
                        // still to be inserted.
                        tmpl.ID = tRec.ID.GetValueOrDefault();
                        tmpl.TEMPLATECODE = tRec.TEMPLATECODE;
                        tmpl.TITLE = tRec.TITLE;
                        // A null event type becomes 0 here, and SaveTemplate turns 0 back into
                        // null on both insert and update. Example: a row with EVENTTYPECODE null
                        // loads as 0 and is saved as null again.
                        tmpl.EVENTTYPECODE = tRec.EVENTTYPECODE.GetValueOrDefault();
                        tmpl.FORMATTYPE = tRec.FORMATTYPE;
                        // The database stores flags as short values and only 1 means true, so any
                        // other stored value, such as 2, loads as false.
                        tmpl.USERDEFINED = tRec.USERDEFINED == 1;
                        tmpl.SHORTLABEL = tRec.SHORTLABEL;
                        tmpl.HELPTEXT = tRec.HELPTEXT;
                        tmpl.SHOW = tRec.SHOW == 1;
                        tmpl.HEADERROWHEIGHT = tRec.HEADERROWHEIGHT;
                        tmpl.PAGES = tRec.PAGES;
                        tmpl.SORTORDER = tRec.SORTORDER;
                        tmpl.CREATEDBYID = (int)tRec.CREATEDBYID;
                        // A missing created or updated date is filled with the current UTC time,
                        // so the model always carries a date for both fields.
                        tmpl.CREATEDDATE = tRec.CREATEDDATE ?? DateTime.Now.ToUniversalTime();
                        tmpl.UPDATEDBYID = (int)tRec.UPDATEDBYID;
                        tmpl.UPDATEDDATE = tRec.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();
                        // A null place format becomes 0, which the update branch of SaveTemplate
                        // maps back to null.
                        tmpl.PLACEFORMATCODE = tRec.PLACEFORMATCODE.GetValueOrDefault();
                        tmpl.TEMPLATEGROUPCODE = tRec.TEMPLATEGROUPCODE;
                        tmpl.C3DOCTYPE = tRec.C3DOCTYPE;
                        tmpl.LANGUAGE = tRec.LANGUAGE;
                        tmpl.ISMULTISUBJTYPE = tRec.ISMULTISUBJTYPE == 1;
                        tmpl.SUBJECTTYPE = tRec.SUBJECTTYPE;
                        // Band header layout is stored as XML text and turned into a
                        // BandHeaderBlock here. SaveTemplate writes it back through
                        // BandHeadersToXML, so these two conversions must stay in step.
                        tmpl.BANDHEADERS = XMLToBandHeaders(tRec.BANDHEADERS);
                        tmpl.DEFAULTCITETEMPLATE = tRec.DEFAULTCITETEMPLATE;
                        // Both null and empty column lists become an empty string. The loop that
                        // follows gives each band page whose BaseHeaderHeight is 0 the template's
                        // HEADERROWHEIGHT: with a loaded height of 73, a page at 0 becomes 73
                        // while a page already at 40 keeps 40.
                        tmpl.DEFAULTCOLUMNS = String.IsNullOrEmpty(tRec.DEFAULTCOLUMNS) ? "" : tRec.DEFAULTCOLUMNS;

                        //. make sure that all band headers have a page header height
                        foreach (GridBandedPage page in tmpl.BANDHEADERS.BandedPages)
                            if (page.BaseHeaderHeight == 0)
                                page.BaseHeaderHeight = tmpl.HEADERROWHEIGHT;
                    }
                    else
                    {
                        // A null lookup result is treated as a missing row: the user is warned and
                        // the event is logged, and no exception leaves the method.
                        DataSvc.DialogService().ShowWarningMessage("Something went wrong here!  Template missing from database.  Contact Fenvalix support.", "Missing Template", null);
                        LogUtil.Log("TemplatePanelData: TemplateCode not found in database!", ELogPriority.Information);
                        tmpl.TEMPLATECODE = 0; //make sure record is null; don't throw exception
                    }

                }
                catch (Exception ex)
                {
                    // Any exception during the lookup or the field copying lands here, including
                    // one raised by XMLToBandHeaders, and is shown with its message and the fixed
                    // advice text.
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Selected Template is missing from the database",
                                                                  "Contact Fenvalix support.  Database may be corrupt.",
                                                                   ex.Message, true);
                    tmpl.TEMPLATECODE = 0; //make sure record is null; don't throw exception
                }
            return tmpl;
        }

        /// <summary>
        /// Save the changes to an existing Template record (alter on db to allow null for PLACEFORMATCODE).
        /// </summary>
        /// <param name="template">Template DataObject</param>
        private void SaveTemplate(TEMPLATEVM template)
        {
            // Field values come from the wrapped TEMPLATE model, but band headers are read from
            // the view model's own BANDHEADERS property, so edits made there are what get saved.
            var tmpl = template.Model;


            {
                // ID 0 is the marker GetTemplate leaves on a template that has never been stored,
                // so it selects the insert path. A record with any other ID is written only when
                // the view model reports changes.
                if (tmpl.ID == 0)
                {
                    //RecID of zero means we have to add it to the database
                    try
                    {
                        // For a new row the creation date is stamped now rather than taken from
                        // the model, while CREATEDBYID keeps the model's value and UPDATEDBYID is
                        // the current researcher. Null text fields are written as empty strings,
                        // and an event type of 0 is written as null.
                        var recToSave = new dbAccess.TEMPLATE()
                        {
                            TEMPLATECODE = tmpl.TEMPLATECODE,
                            TITLE = tmpl.TITLE ?? string.Empty,
                            EVENTTYPECODE = tmpl.EVENTTYPECODE == 0 ? null : tmpl.EVENTTYPECODE,
                            FORMATTYPE = tmpl.FORMATTYPE,
                            USERDEFINED = (short)(tmpl.USERDEFINED ? 1 : 0),
                            SHORTLABEL = tmpl.SHORTLABEL ?? string.Empty,
                            HELPTEXT = tmpl.HELPTEXT ?? string.Empty,
                            SHOW = (short)(tmpl.SHOW ? 1 : 0),
                            HEADERROWHEIGHT = tmpl.HEADERROWHEIGHT,
                            PAGES = tmpl.PAGES,
                            SORTORDER = tmpl.SORTORDER,
                            CREATEDBYID = tmpl.CREATEDBYID,
                            CREATEDDATE = DateTime.Now.ToUniversalTime(),
                            UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                            UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                            PLACEFORMATCODE = tmpl.PLACEFORMATCODE,
                            TEMPLATEGROUPCODE = tmpl.TEMPLATEGROUPCODE,
                            C3DOCTYPE = tmpl.C3DOCTYPE,
                            LANGUAGE = tmpl.LANGUAGE,
                            ISMULTISUBJTYPE = (short)(tmpl.ISMULTISUBJTYPE ? 1 : 0),
                            SUBJECTTYPE = tmpl.SUBJECTTYPE,
                            BANDHEADERS = BandHeadersToXML(template.BANDHEADERS),
                            DEFAULTCITETEMPLATE = tmpl.DEFAULTCITETEMPLATE,
                            DEFAULTCOLUMNS = tmpl.DEFAULTCOLUMNS ?? string.Empty
                        };

                        // InsertRecord returns the new database ID. Storing it on the model makes
                        // later saves of the same object take the update path.
                        tmpl.ID = DataSvc.GetDataAccess().InsertRecord<dbAccess.TEMPLATE>(recToSave);

                        // The stamped dates are copied back so the model matches what was written.
                        tmpl.CREATEDDATE = recToSave.CREATEDDATE ?? DateTime.Now.ToUniversalTime();
                        tmpl.UPDATEDDATE = recToSave.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();
                    }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        // Records the failure in SaveTemplateTransaction; this method only ever
                        // sets that flag to false.
                        SaveTemplateTransaction = false;
                        DataSvc.DialogService().ShowExceptionMessage("The new Template could not be added to the database.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true);
                    }
                }
                else if (template.IsChanged)
                {
                    // Reached only for an existing row whose view model reports changes; an
                    // unchanged existing record causes no database call.
                    try
                    {
                        // The update keeps the original CREATEDBYID and CREATEDDATE from the model
                        // and restamps only the updated fields, and passing ID lets UpdateRecord
                        // address the existing row. A place format of 0 is written as null,
                        // matching the 0 that GetTemplate substitutes for a null column.
                        dbAccess.TEMPLATE recToSave = new dbAccess.TEMPLATE()
                        {
                            ID = tmpl.ID,
                            TEMPLATECODE = tmpl.TEMPLATECODE,
                            TITLE = tmpl.TITLE ?? string.Empty,
                            EVENTTYPECODE = tmpl.EVENTTYPECODE == 0 ? null : tmpl.EVENTTYPECODE,
                            FORMATTYPE = tmpl.FORMATTYPE,
                            USERDEFINED = (short)(tmpl.USERDEFINED ? 1 : 0),
                            SHORTLABEL = tmpl.SHORTLABEL ?? string.Empty,
                            HELPTEXT = tmpl.HELPTEXT ?? string.Empty,
                            SHOW = (short)(tmpl.SHOW ? 1 : 0),
                            HEADERROWHEIGHT = tmpl.HEADERROWHEIGHT,
                            PAGES = tmpl.PAGES,
                            SORTORDER = tmpl.SORTORDER,
                            CREATEDBYID = tmpl.CREATEDBYID,
                            CREATEDDATE = tmpl.CREATEDDATE,
                            UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                            UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                            PLACEFORMATCODE = tmpl.PLACEFORMATCODE == 0 ? null : tmpl.PLACEFORMATCODE,
                            TEMPLATEGROUPCODE = tmpl.TEMPLATEGROUPCODE,
                            C3DOCTYPE = tmpl.C3DOCTYPE,
                            LANGUAGE = tmpl.LANGUAGE,
                            ISMULTISUBJTYPE = (short)(tmpl.ISMULTISUBJTYPE ? 1 : 0),
                            SUBJECTTYPE = tmpl.SUBJECTTYPE,
                            BANDHEADERS = BandHeadersToXML(template.BANDHEADERS),
                            DEFAULTCITETEMPLATE = tmpl.DEFAULTCITETEMPLATE,
                            DEFAULTCOLUMNS = tmpl.DEFAULTCOLUMNS ?? string.Empty
                        };

                        DataSvc.GetDataAccess().UpdateRecord<dbAccess.TEMPLATE>(recToSave);

                    }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        SaveTemplateTransaction = false;
                        DataSvc.DialogService().ShowExceptionMessage("The modified Template is missing from the database.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true);
                    }
                }

                // Runs after whichever branch ran, and also after a handled failure, so IsChanged
                // is cleared once this call returns. The outcome of the write is visible only
                // through the dialog and SaveTemplateTransaction.
                template.AcceptChanges();

            }
        }




        /// <summary>
        /// Delete Template record
        /// </summary>
        /// <param name="templateCode">mydb.TEMPLATE.TEMPLATECODE</param>
        private void DeleteTemplateRec(long templateCode)
        {
            try
            {
                // Removal is by TEMPLATECODE, not by database ID. Errors are logged and shown but
                // not rethrown, so the method gives its caller no sign of failure.
                DataSvc.GetDataAccess().DeleteTemplateByCode(templateCode);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("There was a problem when deleting the template from the database.", "Contact Fenvalix support. ", ex.Message, true);
            }
        }

        #endregion

        #region Template Group CRUD

        /// <summary>
        /// Get Template Group Datarow from database EntityObject.
        /// </summary>
        /// <param name="tmplGroupCode">TEMPLATEGROUPCODE</param>
        /// <returns></returns>
        public TEMPLATEGROUP GetTemplateGroup(long tmplGroupCode, long parentTmplGroupCode)
        {
            // Builds a new level 1 group with the user navigation class, a fresh
            // TEMPLATEGROUPCODE, ID 0 and the given parent code. It is returned as is when
            // tmplGroupCode is 0 or negative or the database is not ready.
            var tmpl = new TEMPLATEGROUP()
            {
                ID = 0,
                TEMPLATEGROUPCODE = UniqueID.NewID(),
                GROUPTITLE ="",
                USERDEFINED = false,
                SHORTLABEL = "",
                HELPTEXT = "",
                SHOW = true,
                NAVIGATIONCLASS = (long)ENavigation_Class.eNavUser,
                IMAGENAME = "",
                LEVEL = EGroup_Level.eNavLevel1,
                SORTORDER = 0,
                GROUPCLASS = (long)ETemplateGroupClass.Group,
                PARENTGROUPCODE = parentTmplGroupCode,
                DEFAULTCOLUMNS = "",
                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };

            

            // Unlike GetTemplate, the lookup also depends on FenvalixDBReady, and there is no
            // separate branch for an absent row, so any failure goes to the catch below.
            if (tmplGroupCode > 0 && DataSvc.FenvalixDBReady())
                try
                {
                    var tmplGroup = DataSvc.GetDataAccess().GetTemplateGroupByCode(tmplGroupCode);


                    // A null ID falls back to 0, and null text columns become empty strings, so
                    // these text properties never hold null after a load.
                    tmpl.ID = tmplGroup.ID.GetValueOrDefault();
                    tmpl.TEMPLATEGROUPCODE = tmplGroup.TEMPLATEGROUPCODE;
                    tmpl.GROUPTITLE = tmplGroup.GROUPTITLE ?? string.Empty;
                    tmpl.USERDEFINED = tmplGroup.USERDEFINED == 1;
                    tmpl.SHORTLABEL = tmplGroup.SHORTLABEL ?? string.Empty;
                    tmpl.HELPTEXT = tmplGroup.HELPTEXT ?? string.Empty;
                    tmpl.SHOW = tmplGroup.SHOW == 1;
                    tmpl.NAVIGATIONCLASS = tmplGroup.NAVIGATIONCLASS;
                    tmpl.IMAGENAME = tmplGroup.IMAGENAME ?? string.Empty;
                    tmpl.LEVEL = tmplGroup.LEVEL;
                    tmpl.SORTORDER = tmplGroup.SORTORDER;
                    tmpl.GROUPCLASS = tmplGroup.GROUPCLASS;
                    tmpl.PARENTGROUPCODE = tmplGroup.PARENTGROUPCODE;
                    tmpl.DEFAULTCOLUMNS = tmplGroup.DEFAULTCOLUMNS ?? String.Empty;
                    // Unlike the text fields, PARENTGROUPCODE and UPDATEDDATE are copied without
                    // any fallback.
                    tmpl.UPDATEDDATE = tmplGroup.UPDATEDDATE;
                }
                catch (Exception ex)
                {
                    // Exceptions are logged and shown, and the code reset below is the only way a
                    // caller can tell that the load failed.
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Selected Template Group is missing from the database", 
                                                                  "Contact Fenvalix support.  Database may be corrupt.", 
                                                                  ex.Message, true);
                    tmpl.TEMPLATEGROUPCODE = 0; //make sure record is null; don't throw exception
                }


            return tmpl;
        }


        /// <summary>
        /// Writes a template group view model to the database: it inserts when ID is 0, updates
        /// when the view model reports changes, and does nothing while the database is not ready.
        /// Unlike SaveTemplate, it neither calls AcceptChanges nor touches SaveTemplateTransaction,
        /// and each write stamps UPDATEDDATE with the current UTC time.
        /// </summary>
        public void SaveTemplateGroup(TEMPLATEGROUPVM model)
        {
            // This readiness check governs the whole if/else chain below, which has no braces of
            // its own.
            if (DataSvc.FenvalixDBReady())
                if (model.ID == 0)
                {
                    //RecID of zero means we have to add it to the database
                    try
                    {
                        // Null text fields are stored as empty strings and booleans as short 0 or
                        // 1, the inverse of the conversions in GetTemplateGroup.
                        dbAccess.TEMPLATEGROUP recToSave = new dbAccess.TEMPLATEGROUP()
                        {
                            TEMPLATEGROUPCODE = model.TEMPLATEGROUPCODE,
                            GROUPTITLE = model.GROUPTITLE ?? string.Empty,
                            USERDEFINED = (short)(model.USERDEFINED ? 1 : 0),
                            SHORTLABEL = model.SHORTLABEL ?? string.Empty,
                            HELPTEXT = model.HELPTEXT ?? string.Empty,
                            SHOW = (short)(model.SHOW ? 1 : 0),
                            NAVIGATIONCLASS = model.NAVIGATIONCLASS,
                            IMAGENAME = model.IMAGENAME ?? string.Empty,
                            LEVEL = model.LEVEL,
                            SORTORDER = model.SORTORDER,
                            GROUPCLASS = model.GROUPCLASS,
                            PARENTGROUPCODE = model.PARENTGROUPCODE,
                            DEFAULTCOLUMNS = model.DEFAULTCOLUMNS ?? string.Empty,
                            UPDATEDDATE = DateTime.Now.ToUniversalTime()
                        };


                        // The returned ID is stored on the view model so the next save takes the
                        // update branch.
                        model.ID = DataSvc.GetDataAccess().InsertRecord<dbAccess.TEMPLATEGROUP>(recToSave);

                    }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        DataSvc.DialogService().ShowExceptionMessage("The new Template Group could not be added to the database.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true);

                    }
                }
                else if (model.IsChanged)
                {
                    try
                    {
                        // Passing ID lets UpdateRecord address the existing row; otherwise the
                        // fields match the insert.
                        dbAccess.TEMPLATEGROUP recToSave = new dbAccess.TEMPLATEGROUP()
                        {
                            ID = model.ID,
                            TEMPLATEGROUPCODE = model.TEMPLATEGROUPCODE,
                            GROUPTITLE = model.GROUPTITLE ?? string.Empty,
                            USERDEFINED = (short)(model.USERDEFINED ? 1 : 0),
                            SHORTLABEL = model.SHORTLABEL ?? string.Empty,
                            HELPTEXT = model.HELPTEXT ?? string.Empty,
                            SHOW = (short)(model.SHOW ? 1 : 0),
                            NAVIGATIONCLASS = model.NAVIGATIONCLASS,
                            IMAGENAME = model.IMAGENAME ?? string.Empty,
                            LEVEL = model.LEVEL,
                            SORTORDER = model.SORTORDER,
                            PARENTGROUPCODE = model.PARENTGROUPCODE,
                            DEFAULTCOLUMNS = model.DEFAULTCOLUMNS ?? string.Empty,
                            GROUPCLASS = model.GROUPCLASS,
                            UPDATEDDATE = DateTime.Now.ToUniversalTime()
                        };

                        DataSvc.GetDataAccess().UpdateRecord<dbAccess.TEMPLATEGROUP>(recToSave);

                    }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        DataSvc.DialogService().ShowExceptionMessage("The modified Template Group is missing from the database.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true);

                    }
                }
        }

        /// <summary>
        /// Deletes a group by its code when the database is ready; while it is not, the call does
        /// nothing. Errors are logged and shown rather than thrown, and what happens to templates
        /// or child groups under the group is left to DeleteTemplateGroupByCode.
        /// </summary>
        public void DeleteTemplateGroup(long tmplGroupCode)
        {
            if (DataSvc.FenvalixDBReady())
                try
                {
                    DataSvc.GetDataAccess().DeleteTemplateGroupByCode(tmplGroupCode);

                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The Template Group is missing from the database.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true);

                }
        }
        #endregion

        /// <summary>
        /// Returns the file name exactly as given; both nav list builders pass group image names
        /// through it.
        /// </summary>
        private string FullImageURI(string imageFilename)
        {
            return imageFilename;

        }

        /// <summary>
        /// Get List of Template Groups used as popup menu and navigation tree
        /// </summary>
        /// <returns></returns>
        public IEnumerable<NavTreeModel> GetTemplateNavTreeItems(bool IncludeGroups = true)
        {
            // Groups are added first and templates after, into one flat list in which ParentItemID
            // links each template to its group, with 0 where the template has no group code. When
            // the database is not ready the list is returned empty.
            var tmpltGroups = new List<NavTreeModel>();


            if (DataSvc.FenvalixDBReady())
            {
                // With IncludeGroups false, only template rows are returned. Each section has its
                // own try, so a failure while reading groups still lets the templates load.
                if (IncludeGroups)
                    try
                    { 
                        foreach (var grp in DataSvc.GetDataAccess().GetTemplateGroups())
                        {
                            // Hidden groups, whose SHOW is not 1, are skipped unless _InEditorMode
                            // is set, in which case every group is listed.
                            if (_InEditorMode || grp.SHOW == 1)
                                tmpltGroups.Add(new NavTreeModel()
                                                    {
                                                        Caption = grp.GROUPTITLE,
                                                        IsGroupItem = true,
                                                        ImageFilename = FullImageURI(grp.IMAGENAME),
                                                        ItemID = grp.TEMPLATEGROUPCODE,
                                                        Level = grp.LEVEL,
                                                        ParentItemID = grp.PARENTGROUPCODE ?? 0,
                                                        NavClass = (ENavigation_Class)grp.NAVIGATIONCLASS,
                                                        GroupClass = (ETemplateGroupClass)grp.GROUPCLASS,
                                                        SortOrder = grp.SORTORDER,
                                                        CustomGridColumns = grp.DEFAULTCOLUMNS,
                                                        OrigGridColumns = grp.DEFAULTCOLUMNS,
                                                        TemplateUpdatedDate = grp.UPDATEDDATE
                                                    });

                        }
                     }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        DataSvc.DialogService().ShowExceptionMessage("An error occured while reading Template Groups from the database", "Contact Fenvalix support.", ex.Message, true);

                    }
                    
                

                //Get templates now

                try
                {
                    // Template rows get Level -1, an empty image name and IsGroupItem false, which
                    // set them apart from group rows. The same SHOW and editor mode filter applies
                    // as for groups.
                    foreach (var tmpl in DataSvc.GetDataAccess().GetTemplates())

                        if (_InEditorMode || tmpl.SHOW == 1)
                            tmpltGroups.Add(new NavTreeModel()
                                {
                                    Caption = tmpl.TITLE,
                                    IsGroupItem = false,
                                    ImageFilename = "",
                                    ItemID = tmpl.TEMPLATECODE,
                                    Level = -1,
                                    ParentItemID = tmpl.TEMPLATEGROUPCODE ?? 0,
                                    SortOrder = tmpl.SORTORDER,
                                    CustomGridColumns = tmpl.DEFAULTCOLUMNS,
                                    OrigGridColumns = tmpl.DEFAULTCOLUMNS
                                });

                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("An error occured while reading list of Templates from the database", "Contact Fenvalix support.", ex.Message, true);

                }

            }
           
            // Templates follow groups in the returned list, and each section keeps the order in
            // which the data layer returned it.
            return tmpltGroups;
        }

        /// <summary>
        /// Get List of Template Groups used as popup menu and navigation tree
        /// </summary>
        /// <returns></returns>
        public IEnumerable<NavTreeModel> GetNavTreeModels(bool IncludeGroups = true)
        {
            // Builds the same kind of flat list as GetTemplateNavTreeItems, adding column data,
            // hint text and Show flags, plus a third section of source template items. The three
            // column strings start empty and are filled from the source template group while the
            // groups are read.
            var tmpltGroups = new List<NavTreeModel>();
                       
            string templateColList = "";
            string compColList = "";
            string defSourceColList = "";


            if (DataSvc.FenvalixDBReady())
            {
                if (IncludeGroups)
                    try
                    {
                        // Groups are added whether or not they are shown: their SHOW value goes
                        // into Show instead of filtering them out, unlike the template rows below.
                        foreach (var grp in DataSvc.GetDataAccess().GetNavTreeItemGroups())
                        {
                            // Custom and original grid columns both start from GRIDCOLUMNS, while
                            // the default comes from DEFAULTCOLUMNS; all three composite values
                            // start from COMPOSITECOLUMNS. Both Updated flags start false, so a
                            // freshly loaded row counts as unedited.
                            tmpltGroups.Add(new NavTreeModel()
                                                {
                                                    dbRecID = grp.ID,
                                                    Caption = grp.GROUPTITLE,
                                                    IsGroupItem = true,
                                                    ImageFilename = FullImageURI(grp.IMAGENAME),
                                                    ItemID = grp.TEMPLATEGROUPCODE,
                                                    HintText = grp.HELPTEXT,
                                                    Level = grp.LEVEL,
                                                    ParentItemID = grp.PARENTGROUPCODE ?? 0,
                                                    NavClass = (ENavigation_Class) grp.NAVIGATIONCLASS,
                                                    GroupClass = (ETemplateGroupClass) grp.GROUPCLASS,
                                                    SortOrder = grp.SORTORDER,
                                                    CustomGridColumns = grp.GRIDCOLUMNS ?? "",
                                                    OrigGridColumns = grp.GRIDCOLUMNS ?? "",
                                                    DefaultGridColumns = grp.DEFAULTCOLUMNS ?? "",
                                                    CustomCompositeColumns = grp.COMPOSITECOLUMNS ?? "",
                                                    OrigCompositeColumns = grp.COMPOSITECOLUMNS ?? "",
                                                    DefaultCompositeColumns = grp.COMPOSITECOLUMNS ?? "",
                                                    TemplateUpdatedDate = grp.UPDATEDDATE,
                                                    Show = grp.SHOW == 1,
                                                    UpdatedGridColumns =  false,
                                                    UpdatedCompColumns =  false
                                                });

                            // The group with the source template navigation class supplies the
                            // column lists that the source items below inherit. If several groups
                            // have that class the last one read wins, and if none does, or
                            // IncludeGroups is false, the lists stay empty; this is why groups
                            // must be read before source items.
                            if (grp.NAVIGATIONCLASS == (long)ENavigation_Class.eNavSourceTemplate)
                             {
                                 defSourceColList = grp.DEFAULTCOLUMNS ?? string.Empty;
                                 templateColList = grp.GRIDCOLUMNS ?? string.Empty;
                                 compColList = grp.COMPOSITECOLUMNS ?? string.Empty;
                             }
                        }
                     }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        DataSvc.DialogService().ShowExceptionMessage("An error occured while reading Template Groups from the database", "Contact Fenvalix support.", ex.Message, true);

                    }
                    
                

                //Get templates now

                try
                {
                    // Templates keep the SHOW and editor mode filter, and their default composite
                    // columns are always empty rather than copied from the row.
                    foreach (var tmpl in DataSvc.GetDataAccess().GetNavTreeItems())
                        if (_InEditorMode || tmpl.SHOW == 1)
                            tmpltGroups.Add(new NavTreeModel()
                                                {
                                                    Caption = tmpl.TITLE,
                                                    IsGroupItem = false,
                                                    ImageFilename = "",
                                                    ItemID = tmpl.TEMPLATECODE,
                                                    Level = -1,
                                                    HintText = tmpl.HELPTEXT,
                                                    ParentItemID = tmpl.TEMPLATEGROUPCODE ?? 0,
                                                    SortOrder = tmpl.SORTORDER,
                                                    Show = tmpl.SHOW == 1,
                                                    CustomGridColumns = tmpl.GRIDCOLUMNS ?? "",
                                                    OrigGridColumns = tmpl.GRIDCOLUMNS ?? "",
                                                    DefaultGridColumns = tmpl.DEFAULTCOLUMNS ?? "",
                                                    CustomCompositeColumns = tmpl.COMPOSITECOLUMNS ?? "",
                                                    OrigCompositeColumns = tmpl.COMPOSITECOLUMNS ?? "",
                                                    DefaultCompositeColumns = string.Empty,
                                                    UpdatedGridColumns =  false,
                                                    UpdatedCompColumns = false
                                                });

                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("An error occured while reading list of Templates from the database", "Contact Fenvalix support.", ex.Message, true);

                }


                //. Add the nav items for the source templates
                try
                {
                    // Source template items are appended last, all placed under
                    // Constants.SOURCES_SCREEN, with SortOrder numbered 1, 2, 3 in the order the
                    // data layer returns them.
                    var sourceItems = DataSvc.GetDataAccess().GetSourceNavTreeItems();
                    int indx = 1;
                    foreach (var sourceItem in sourceItems)
                    {
                        // Forcing SHOW to 1 means every source item passes the visibility test
                        // below, in or out of editor mode, and is added with Show true.
                        sourceItem.SHOW = 1;
                        string url = "";
                        // Picks an icon path by template code; a code not listed here leaves the
                        // item with an empty ImageFilename.
                        switch (sourceItem.TEMPLATECODE)
                        {
                            case Constants.SOURCE_TEMPLATE_BOOK:
                                url = @"\Resources\book@32px.png";
                                break;
                            case Constants.SOURCE_TEMPLATE_CERTIFICATE:
                                url = @"\Resources\certificate@32px.png";
                                break;
                            case Constants.SOURCE_TEMPLATE_DOCUMENT:
                                url = @"\Resources\documentSrc@32px.png";
                                break;
                            case Constants.SOURCE_TEMPLATE_IMAGE:
                                url = @"\Resources\image@32px.png";
                                break;
                            case Constants.SOURCE_TEMPLATE_JOURNAL:
                                url = @"\Resources\journal@32px.png";
                                break;
                            case Constants.SOURCE_TEMPLATE_NEWSPAPER:
                                url = @"\Resources\news@32px.png";
                                break;
                            case Constants.SOURCE_TEMPLATE_REGISTER:
                                url = @"\Resources\register@32px.png";
                                break;
                            case Constants.SOURCE_TEMPLATE_WEBSITE:
                                url = @"\Resources\internet@32px.png";
                                break;
                            case Constants.SOURCE_TEMPLATE_COMMUNICATIONS:
                                url = @"\Resources\mail@32px.png";
                                break;
                            default:
                                break;
                        }

                        if (_InEditorMode || sourceItem.SHOW == 1)
                        {
                            // Custom grid columns always take the source group's list, Orig
                            // prefers the item's own GRIDCOLUMNS and falls back to the group's,
                            // and Default is the group's DEFAULTCOLUMNS. Example: an item with
                            // GRIDCOLUMNS null under a group list of A,B gets A,B for both Custom
                            // and Orig, while an item with its own list C gets Custom A,B and Orig
                            // C. Composite columns follow the same pattern, except that Default
                            // also prefers the item's own value.
                            tmpltGroups.Add(new NavTreeModel()
                                                {
                                                    Caption = sourceItem.TITLE,
                                                    IsGroupItem = false,
                                                    ImageFilename = url,
                                                    ItemID = sourceItem.TEMPLATECODE,
                                                    Level = -1,
                                                    ParentItemID = Constants.SOURCES_SCREEN,
                                                    SortOrder = indx,
                                                    Show = sourceItem.SHOW == 1,
                                                    CustomGridColumns = templateColList,
                                                    OrigGridColumns = sourceItem.GRIDCOLUMNS ?? templateColList,
                                                    DefaultGridColumns = defSourceColList,
                                                    OrigCompositeColumns = sourceItem.COMPOSITECOLUMNS ?? compColList,
                                                    DefaultCompositeColumns = sourceItem.COMPOSITECOLUMNS ?? compColList,
                                                    CustomCompositeColumns = compColList,
                                                    UpdatedGridColumns =  false,
                                                    UpdatedCompColumns =  false
                                                });
                            // The counter advances only when an item is added, so sort orders stay
                            // consecutive.
                            indx += 1;
                        }
                    }
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("An error occured while reading list of Source Templates from the database", "Contact Fenvalix support.", ex.Message, true);
                }
                                
                
            }
            // Returns groups, templates and source items together, or an empty list when the
            // database is not ready.
            return tmpltGroups;
        }
    }
}
