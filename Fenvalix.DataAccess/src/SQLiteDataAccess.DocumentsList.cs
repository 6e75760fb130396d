/*
 * Builds the top-level document list for either one template code or one template group. A
 * positive templateCode picks one of three SQL texts by code. Otherwise templateGroup is tested in
 * a fixed order (ALL_DOCUMENTS, the literal 2, IMAGES_GROUP, MIGRATION_TRAVEL_GROUP,
 * FAVORITE_RECS_GROUP, then any other group), and the first match chooses the SQL. Favorites hand
 * off to GetFavoriteDocsList; every other path runs one query with the primary external ID bound
 * as @PRIMEID and maps each row into a DocListItemModel. Each SQL text groups by
 * DOCUMENT.DOCUMENTID and counts subject links as SDCount, which becomes CHILDCOUNT. The
 * templateGroup variable drives branch selection, some branches overwrite it, and its final value
 * is stamped on every row as TemplateGroup.
 */
using Fenvalix.Common;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.Linq;


namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        /// <summary>
        /// templateCode defaults to 0, so a caller passing only a group takes the group path. Any
        /// value above 0 matches DOCUMENT.TEMPLATECODE exactly and does not affect which SQL runs
        /// through templateGroup, though templateGroup is still copied into each row's
        /// TemplateGroup. templateGroup normally holds a group code, but the value 2 is read as a
        /// group class. The favorites path returns whatever GetFavoriteDocsList gives.
        /// </summary>
        public IEnumerable<DocListItemModel> GetDocumentsList(long templateGroup, long templateCode = 0)
        {
            // Every path that reaches the Query call assigns this: the switch has a default
            // section and the group chain ends in a plain else, while the favorites branch returns
            // before the query runs.
            var query = string.Empty;

            // With no primary external ID this becomes 0. The EXTERNALSYNC join then matches only
            // sync rows whose SYNCFILEID is 0, and ExpDate comes back null for every other
            // document.
            long registrationID = GetPrimaryExternalID() ?? default(long);



            // A positive template code takes precedence: templateGroup is then ignored completely.
            if (templateCode > 0)
            {
                // Exactly one section runs per call, and codes not named in any label take the
                // default query. All three sections interpolate templateCode straight into the
                // WHERE clause. It is a positive long here, so the text is plain digits; for
                // example, 1234 gives "WHERE DOCUMENT.TEMPLATECODE = 1234". Only documents with
                // exactly that code are listed, and no template-group subtree is consulted.
                switch (templateCode)
                {
                    // These template codes are the ones that get the primary media thumbnail and
                    // filing reference. Sub-event and venue names are null for them.
                    case Constants.MAP_TEMPLATE:
                    // Empty stacked labels share the section that follows. C# forbids falling out
                    // of a section that has statements, so another code can join this group only
                    // by adding one more label here.
                    case Constants.PHOTO_TEMPLATE:
                    case Constants.VIDEO_TEMPLATE:
                    case Constants.AUDIO_TEMPLATE:
                        // The SYNCFILEID and CLOOZRECTYPE tests sit in the ON clause, not in
                        // WHERE. That keeps the left join from dropping documents that have no
                        // export record; those rows just get a null ExpDate.
                        query = $"SELECT DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5, etl.EVENTTYPENAME, SY.UPDATEDDATE as ExpDate, md.THUMBNAIL AS THUMBNAIL, md.FILINGREF as FILINGREF, null AS SubEventName, null as VenueName1, null as VenueName2, rpos.REPOSITORYNAME AS RName, src.SOURCELABEL as SLabel, src.SOURCETITLE as STitle, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, tpl.SHORTLABEL as TEMPLATETITLE,  COUNT(sd.SUBJECTDOCUMENTID) as SDCount FROM DOCUMENT LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE LEFT JOIN SOURCE src ON DOCUMENT.SOURCEID = src.SOURCEID LEFT JOIN REPOSITORY rpos ON src.REPOSITORYID = rpos.REPOSITORYID LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID LEFT JOIN RESEARCHER rschr1 ON DOCUMENT.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON DOCUMENT.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN MEDIA md ON DOCUMENT.PRIMARYMEDIAID = md.MEDIAID LEFT JOIN SUBJECTDOCUMENTLINK sd ON DOCUMENT.DOCUMENTID = sd.DOCUMENTID LEFT JOIN EXTERNALSYNC SY ON(DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) WHERE DOCUMENT.TEMPLATECODE = {templateCode} GROUP BY DOCUMENT.DOCUMENTID; ";
                        // break leaves the switch with the media query chosen. SubEventName and
                        // both venue names are SQL NULL in that query, so SubEventType, VenueName1
                        // and VenueName2 map to empty strings. A document with no PRIMARYMEDIAID
                        // finds no MEDIA row and gets a null THUMBNAIL and an empty FILINGREF.
                        break;
                    // These template codes also select ShipName through the same
                    // DOCUMENTCOMMONCONTENT lookup used by the group query further down.
                    case Constants.EARLYSHIP_TEMPLATE:
                    // These five codes share the ship query. A code cannot appear both here and
                    // under the media labels, because duplicate case labels do not compile.
                    case Constants.LATERSHIP_TEMPLATE:
                    case Constants.LATERSHIPTAB_TEMPLATE:
                    case Constants.EARLYSHIPTAB_TEMPLATE:
                    case Constants.GENERIC_SHIP_TEMPLATE:
                        // The ship lookup keeps its INFOTYPECODE test in the ON clause, so a
                        // document with no ship entry still appears. lvlship then does not match
                        // and ShipName is null, which the mapping turns into an empty string.
                        // dcc.VALUE is matched against LISTVALUEID, so the stored value is read as
                        // a list value ID. Thumbnails and filing references are selected as NULL
                        // here, so THUMBNAIL maps to null and FILINGREF to an empty string.
                        query = $"SELECT DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5, etl.EVENTTYPENAME, NULL AS THUMBNAIL, NULL AS FILINGREF, lvl.VALUE AS SubEventName, rpos.REPOSITORYNAME AS RName, src.SOURCELABEL as SLabel, src.SOURCETITLE as STitle, lvl1.VALUE as VenueName1, lvl2.VALUE as VenueName2, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, tpl.SHORTLABEL as TEMPLATETITLE,  SY.UPDATEDDATE as ExpDate, lvlship.VALUE as ShipName, COUNT(sd.SUBJECTDOCUMENTID) as SDCount FROM DOCUMENT LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE LEFT JOIN LISTVALUELOOKUP lvl ON DOCUMENT.SUBEVENTID = lvl.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl1 ON DOCUMENT.VENUENAME1ID = lvl1.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl2 ON DOCUMENT.VENUENAME2ID = lvl2.LISTVALUEID LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE LEFT JOIN SOURCE src ON DOCUMENT.SOURCEID = src.SOURCEID LEFT JOIN REPOSITORY rpos ON src.REPOSITORYID = rpos.REPOSITORYID LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID LEFT JOIN RESEARCHER rschr1 ON DOCUMENT.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON DOCUMENT.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN DOCUMENTCOMMONCONTENT dcc ON DOCUMENT.DOCUMENTID = dcc.DOCUMENTID AND dcc.INFOTYPECODE = 60483484773791206 LEFT JOIN LISTVALUELOOKUP lvlship ON dcc.VALUE = lvlship.LISTVALUEID LEFT JOIN SUBJECTDOCUMENTLINK sd ON DOCUMENT.DOCUMENTID = sd.DOCUMENTID LEFT JOIN EXTERNALSYNC SY ON(DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) WHERE DOCUMENT.TEMPLATECODE = {templateCode} GROUP BY DOCUMENT.DOCUMENTID; ";
                        // break ends the ship section; control continues at the shared Query call
                        // with the ship SQL in place.
                        break;
                    // Any other template code gets the plain column set, with thumbnail, filing
                    // reference and ShipName left out or null.
                    default:
                        // ShipName is not among the selected columns, and the dynamic row reads a
                        // missing column as null, so ShipName maps to an empty string. Sub-event
                        // and venue names come from LISTVALUELOOKUP here, unlike in the media
                        // query. THUMBNAIL and FILINGREF are selected as NULL, so these rows carry
                        // no image data.
                        query = $"SELECT DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5, etl.EVENTTYPENAME, NULL AS THUMBNAIL, NULL AS FILINGREF, lvl.VALUE AS SubEventName, rpos.REPOSITORYNAME AS RName, src.SOURCELABEL as SLabel, src.SOURCETITLE as STitle, lvl1.VALUE as VenueName1, lvl2.VALUE as VenueName2, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, tpl.SHORTLABEL as TEMPLATETITLE,  SY.UPDATEDDATE as ExpDate, COUNT(sd.SUBJECTDOCUMENTID) as SDCount FROM DOCUMENT LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE LEFT JOIN LISTVALUELOOKUP lvl ON DOCUMENT.SUBEVENTID = lvl.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl1 ON DOCUMENT.VENUENAME1ID = lvl1.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl2 ON DOCUMENT.VENUENAME2ID = lvl2.LISTVALUEID LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE LEFT JOIN SOURCE src ON DOCUMENT.SOURCEID = src.SOURCEID LEFT JOIN REPOSITORY rpos ON src.REPOSITORYID = rpos.REPOSITORYID LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID LEFT JOIN RESEARCHER rschr1 ON DOCUMENT.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON DOCUMENT.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN SUBJECTDOCUMENTLINK sd ON DOCUMENT.DOCUMENTID = sd.DOCUMENTID LEFT JOIN EXTERNALSYNC SY ON(DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) WHERE DOCUMENT.TEMPLATECODE = {templateCode} GROUP BY DOCUMENT.DOCUMENTID; ";
                        // Whichever section ran, query now holds a complete SQL text that filters
                        // on templateCode alone.
                        break;
                }
                    
                    
            }
            else
            {
                // All-registrations lists documents whose template group has any of three group
                // classes. It does not use the group tree.
                if (templateGroup == Constants.ALL_DOCUMENTS)
                {
                    // templateGroup already equals ALL_DOCUMENTS in this branch, so this
                    // assignment leaves it unchanged and each row's TemplateGroup is
                    // ALL_DOCUMENTS.
                    templateGroup = Constants.ALL_DOCUMENTS;
                    // Every join is LEFT, but the WHERE test on TEMPLATEGROUP.GROUPCLASS compares
                    // against NULL for a document whose template or template group is missing.
                    // That comparison is never true, so such documents are left out. A document
                    // whose group has any class other than the three given is excluded as well.
                    // The enum values are cast to long and turned into plain digit strings before
                    // being placed into the text.
                    var queryFormat = "SELECT TEMPLATEGROUP.GROUPCLASS, TEMPLATE.SHORTLABEL AS TEMPLATETITLE, DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, NULL AS THUMBNAIL, NULL AS FILINGREF, SY.UPDATEDDATE as ExpDate, pp5.PLACENAME as PName5, etl.EVENTTYPENAME, lvl.VALUE AS SubEventName, lvl1.VALUE as VenueName1, lvl2.VALUE as VenueName2, rpos.REPOSITORYNAME AS RName, src.SOURCELABEL as SLabel, src.SOURCETITLE as STitle, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(sd.SUBJECTDOCUMENTID) as SDCount FROM DOCUMENT LEFT JOIN TEMPLATE ON TEMPLATE.TEMPLATECODE = DOCUMENT.TEMPLATECODE LEFT JOIN TEMPLATEGROUP ON TEMPLATEGROUP.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE LEFT JOIN LISTVALUELOOKUP lvl ON DOCUMENT.SUBEVENTID = lvl.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl1 ON DOCUMENT.VENUENAME1ID = lvl1.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl2 ON DOCUMENT.VENUENAME2ID = lvl2.LISTVALUEID LEFT JOIN SOURCE src ON DOCUMENT.SOURCEID = src.SOURCEID LEFT JOIN REPOSITORY rpos ON src.REPOSITORYID = rpos.REPOSITORYID LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID LEFT JOIN RESEARCHER rschr1 ON DOCUMENT.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON DOCUMENT.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN SUBJECTDOCUMENTLINK sd ON DOCUMENT.DOCUMENTID = sd.DOCUMENTID LEFT JOIN EXTERNALSYNC SY ON(DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) WHERE (TEMPLATEGROUP.GROUPCLASS = {0} OR TEMPLATEGROUP.GROUPCLASS = {1} OR TEMPLATEGROUP.GROUPCLASS = {2}) GROUP BY DOCUMENT.DOCUMENTID ; ";
                    // The three class codes fill {0}, {1} and {2} in that order. The order does
                    // not matter, because they are OR'ed together.
                    query = string.Format(queryFormat, ((long)ETemplateGroupClass.Census).ToString(), ((long)ETemplateGroupClass.NonCensusDoc).ToString(), ((long)ETemplateGroupClass.ImageMap).ToString());
                }
                else if (templateGroup == 2)
                {
                    // The copy has to be taken before templateGroup is overwritten on the next
                    // line, because the WHERE clause below is built from this copy. Built from
                    // templateGroup instead, the clause would test the ALL_DOCUMENTS value rather
                    // than class 2.
                    var actualGroupClassCode = templateGroup; // Revert back to the groupclasscode that was passed in...
                    // From here on templateGroup holds ALL_DOCUMENTS, so rows from this branch
                    // carry TemplateGroup ALL_DOCUMENTS rather than 2. As in the branch above, a
                    // document whose template or template group is missing fails the WHERE test
                    // and is dropped.
                    templateGroup = Constants.ALL_DOCUMENTS;
                    // This filters on the group class itself rather than on a template group code,
                    // so every template group with class 2 is included.
                    query = $"SELECT TEMPLATEGROUP.GROUPCLASS, TEMPLATE.SHORTLABEL As TEMPLATETITLE, DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, NULL AS THUMBNAIL, NULL AS FILINGREF, SY.UPDATEDDATE as ExpDate, pp5.PLACENAME as PName5, etl.EVENTTYPENAME, lvl.VALUE AS SubEventName, lvl1.VALUE as VenueName1, lvl2.VALUE as VenueName2, rpos.REPOSITORYNAME AS RName, src.SOURCELABEL as SLabel, src.SOURCETITLE as STitle, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(sd.SUBJECTDOCUMENTID) as SDCount FROM DOCUMENT LEFT JOIN TEMPLATE ON TEMPLATE.TEMPLATECODE = DOCUMENT.TEMPLATECODE LEFT JOIN TEMPLATEGROUP ON TEMPLATEGROUP.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE LEFT JOIN LISTVALUELOOKUP lvl ON DOCUMENT.SUBEVENTID = lvl.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl1 ON DOCUMENT.VENUENAME1ID = lvl1.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl2 ON DOCUMENT.VENUENAME2ID = lvl2.LISTVALUEID LEFT JOIN SOURCE src ON DOCUMENT.SOURCEID = src.SOURCEID LEFT JOIN REPOSITORY rpos ON src.REPOSITORYID = rpos.REPOSITORYID LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID LEFT JOIN RESEARCHER rschr1 ON DOCUMENT.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON DOCUMENT.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN SUBJECTDOCUMENTLINK sd ON DOCUMENT.DOCUMENTID = sd.DOCUMENTID LEFT JOIN EXTERNALSYNC SY ON(DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) WHERE TEMPLATEGROUP.GROUPCLASS = {actualGroupClassCode.ToString()} GROUP BY DOCUMENT.DOCUMENTID; ";
                }
                else if (templateGroup == Constants.IMAGES_GROUP)
                {
                    // The recursive CTE starts from the requested group and keeps adding every
                    // group whose PARENTGROUPCODE is already collected, so the whole subtree is
                    // covered. UNION discards rows already present, which stops the recursion once
                    // no new group appears. The INNER JOIN to TEMPLATE then keeps only documents
                    // whose template belongs to one of those groups. Documents with no template
                    // code are never returned here.
                    query = string.Format("SELECT DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5, etl.EVENTTYPENAME, md.THUMBNAIL AS THUMBNAIL, md.FILINGREF as FILINGREF, null AS SubEventName, null as VenueName1, null as VenueName2, rpos.REPOSITORYNAME AS RName, src.SOURCELABEL as SLabel, src.SOURCETITLE as STitle, tpl.SHORTLABEL as TEMPLATETITLE, SY.UPDATEDDATE as ExpDate, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(sd.SUBJECTDOCUMENTID) as SDCount FROM (DOCUMENT INNER JOIN (SELECT TEMPLATECODE FROM (WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP ), groupsused(tgc) AS (SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = {0}   UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc) SELECT TEMPLATEGROUPCODE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE) LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE LEFT JOIN SOURCE src ON DOCUMENT.SOURCEID = src.SOURCEID LEFT JOIN REPOSITORY rpos ON src.REPOSITORYID = rpos.REPOSITORYID LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID LEFT JOIN RESEARCHER rschr1 ON DOCUMENT.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON DOCUMENT.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN MEDIA md ON DOCUMENT.PRIMARYMEDIAID = md.MEDIAID LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID  LEFT JOIN SUBJECTDOCUMENTLINK sd ON DOCUMENT.DOCUMENTID = sd.DOCUMENTID LEFT JOIN EXTERNALSYNC SY ON(DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) GROUP BY DOCUMENT.DOCUMENTID;", templateGroup.ToString());
                }
                else if (templateGroup == Constants.MIGRATION_TRAVEL_GROUP)
                {
                    // This group uses the same subtree filter and adds ShipName. The ship name is
                    // read from the DOCUMENTCOMMONCONTENT row of the fixed info type and then
                    // looked up in LISTVALUELOOKUP.
                    query = string.Format("SELECT DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5, etl.EVENTTYPENAME, NULL AS THUMBNAIL, NULL AS FILINGREF, lvl.VALUE AS SubEventName, lvl1.VALUE as VenueName1, lvl2.VALUE as VenueName2, rpos.REPOSITORYNAME AS RName, src.SOURCELABEL as SLabel, src.SOURCETITLE as STitle, tpl.SHORTLABEL as TEMPLATETITLE, SY.UPDATEDDATE as ExpDate, lvlship.VALUE AS ShipName, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(sd.SUBJECTDOCUMENTID) as SDCount FROM (DOCUMENT INNER JOIN (SELECT TEMPLATECODE FROM (WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP ), groupsused(tgc) AS (SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = {0}   UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc) SELECT TEMPLATEGROUPCODE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE) LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE LEFT JOIN LISTVALUELOOKUP lvl ON DOCUMENT.SUBEVENTID = lvl.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl1 ON DOCUMENT.VENUENAME1ID = lvl1.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl2 ON DOCUMENT.VENUENAME2ID = lvl2.LISTVALUEID LEFT JOIN SOURCE src ON DOCUMENT.SOURCEID = src.SOURCEID LEFT JOIN REPOSITORY rpos ON src.REPOSITORYID = rpos.REPOSITORYID LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID LEFT JOIN RESEARCHER rschr1 ON DOCUMENT.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON DOCUMENT.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID  LEFT JOIN DOCUMENTCOMMONCONTENT dcc ON DOCUMENT.DOCUMENTID = dcc.DOCUMENTID AND dcc.INFOTYPECODE = 60483484773791206 LEFT JOIN LISTVALUELOOKUP lvlship ON dcc.VALUE = lvlship.LISTVALUEID LEFT JOIN SUBJECTDOCUMENTLINK sd ON DOCUMENT.DOCUMENTID = sd.DOCUMENTID LEFT JOIN EXTERNALSYNC SY ON (DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) GROUP BY DOCUMENT.DOCUMENTID;", templateGroup.ToString());
                }
                else if (templateGroup == Constants.FAVORITE_RECS_GROUP) // Favorites call it's own  function 
                {
                    // Favorites returns early with its own list, so none of the row mapping below
                    // applies to it.
                    return GetFavoriteDocsList();
                }
                else
                {
                    // Any other group falls through to the subtree query without media or ship
                    // columns. {0} is the group code formatted by string.Format.
                    var queryFormat = "SELECT DOCUMENT.*, pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5, etl.EVENTTYPENAME, NULL AS THUMBNAIL, NULL AS FILINGREF, lvl.VALUE AS SubEventName, lvl1.VALUE as VenueName1, lvl2.VALUE as VenueName2, rpos.REPOSITORYNAME AS RName, src.SOURCELABEL as SLabel, src.SOURCETITLE as STitle, tpl.SHORTLABEL as TEMPLATETITLE, SY.UPDATEDDATE as ExpDate, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(sd.SUBJECTDOCUMENTID) as SDCount FROM (DOCUMENT INNER JOIN (SELECT TEMPLATECODE FROM (WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP ), groupsused(tgc) AS (SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = {0}   UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc) SELECT TEMPLATEGROUPCODE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE) LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE LEFT JOIN EVENTTYPELOOKUP etl ON DOCUMENT.EVENTTYPECODE = etl.EVENTTYPECODE LEFT JOIN LISTVALUELOOKUP lvl ON DOCUMENT.SUBEVENTID = lvl.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl1 ON DOCUMENT.VENUENAME1ID = lvl1.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lvl2 ON DOCUMENT.VENUENAME2ID = lvl2.LISTVALUEID LEFT JOIN SOURCE src ON DOCUMENT.SOURCEID = src.SOURCEID LEFT JOIN REPOSITORY rpos ON src.REPOSITORYID = rpos.REPOSITORYID LEFT JOIN PLACEPART pp0 ON DOCUMENT.ADM0PLACEPARTID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON DOCUMENT.ADM1PLACEPARTID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON DOCUMENT.ADM2PLACEPARTID = pp2.PLACEPARTID LEFT JOIN PLACEPART pp3 ON DOCUMENT.ADM3PLACEPARTID = pp3.PLACEPARTID LEFT JOIN PLACEPART pp4 ON DOCUMENT.ADM4PLACEPARTID = pp4.PLACEPARTID LEFT JOIN RESEARCHER rschr1 ON DOCUMENT.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON DOCUMENT.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN PLACEPART pp5 ON DOCUMENT.ADM5PLACEPARTID = pp5.PLACEPARTID  LEFT JOIN SUBJECTDOCUMENTLINK sd ON DOCUMENT.DOCUMENTID = sd.DOCUMENTID LEFT JOIN EXTERNALSYNC SY ON (DOCUMENT.DOCUMENTID = SY.CLOOZID AND 3 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) GROUP BY DOCUMENT.DOCUMENTID;";
                    // Worked example: group 10 has children 11 and 12, and 12 has child 13. The
                    // CTE seeds {10}, then adds 11 and 12, then 13, then finds nothing new and
                    // stops. Documents whose template has TEMPLATEGROUPCODE 10, 11, 12 or 13 are
                    // listed, including those of the requested group itself. A code with no
                    // TEMPLATEGROUP row seeds nothing, so the result is empty. Here sub-event and
                    // venue names come from LISTVALUELOOKUP, while THUMBNAIL and FILINGREF are
                    // NULL.
                    query = string.Format(queryFormat, templateGroup.ToString());
                }
            }

            // @PRIMEID is the only bound parameter. Every other value is a long that has already
            // been formatted into the SQL text. Dapper buffers the rows here, but the Select below
            // is lazy, so the mapping runs again each time the returned sequence is enumerated.
            var results = _ClzConnection.Query(query, new { PRIMEID = registrationID }, commandTimeout: 60);
            // The query has already run by this point, with a 60-second command timeout. In every
            // SQL text TEMPLATETITLE is the template's SHORTLABEL, so TEMPLATETITLE, SHORTLABEL,
            // DISPLAYNAME and COLUMN2 are all built from the short label, not from TEMPLATE.TITLE.
            // When that label is empty, SHORTLABEL and COLUMN2 fall back to the event type plus "
            // (Generic)"; for example, "Census" gives "Census (Generic)". MonthName passes the
            // zero value of EDateLanguage rather than naming a language. USERFILEID is copied to
            // ALTERNATEID and COLUMN1.
            var r = results.Select(t =>
            {
                // Every row is a top-level document node: Level is 1, Parent is null, and ID is
                // the same as DOCUMENTID.
                var item = new DocListItemModel()
                {
                    ID = t.DOCUMENTID,
                    DOCUMENTID = t.DOCUMENTID,
                    Parent = null,
                    Level = 1,
                    ModelType = (long)EListModelType.document,
                    TEMPLATECODE = t.TEMPLATECODE ?? 0,
                    TemplateGroup = templateGroup,
                    TEMPLATETITLE = TextUtils.UpdateEventDesc(t.EVENTTYPENAME ?? "", t.TEMPLATETITLE ?? "", t.SubEventName ?? "").Trim(),
                    SOURCEID = t.SOURCEID ?? 0,
                    SourceTitle = t.STitle ?? String.Empty,
                    SourceLabel = t.SLabel ?? String.Empty,
                    RepositoryName = t.RName ?? String.Empty,
                    REPOSITORYID = t.REPOSITORYID,
                    DESCRIPTION = TrimtoFirstLine((string)t.DESCRIPTION),
                    YEAR = t.YEAR,
                    DAY = t.DAY,
                    MonthName = t.MONTH != null && t.MONTH > 0 ? ClzDateResources.GetMonthAbbr(t.MONTH, default(EDateLanguage)) : string.Empty,
                    DocumentDate = TextUtils.BuildDateStr(t.YEAR, t.MONTH, t.DAY),
                    SORTDATE = t.SORTDATE,                                    
                    EventType = t.EVENTTYPENAME ?? string.Empty,
                    SubEventType = t.SubEventName ?? string.Empty,
                    Country = t.PName0 ?? string.Empty,
                    AdminDiv1 = t.PName1 ?? string.Empty,
                    AdminDiv2 = t.PName2 ?? string.Empty,
                    AdminDiv3 = t.PName3 ?? string.Empty,
                    AdminDiv4 = t.PName4 ?? string.Empty,
                    AdminDiv5 = t.PName5 ?? string.Empty,
                    Adm0ID = (long)(t.ADM0PLACEPARTID ?? 0),
                    Adm1ID = (long)(t.ADM1PLACEPARTID ?? 0),
                    Adm2ID = (long)(t.ADM2PLACEPARTID ?? 0),
                    Adm3ID = (long)(t.ADM3PLACEPARTID ?? 0),
                    Adm4ID = (long)(t.ADM4PLACEPARTID ?? 0),
                    Adm5ID = (long)(t.ADM5PLACEPARTID ?? 0),
                    USERFIELD1 = t.USERFIELD1,
                    USERFIELD2 = t.USERFIELD2,
                    SUBJECT = t.SUBJECT,
                    INFORMANT = t.INFORMANT,
                    RECIPIENT = t.RECIPIENT,
                    FILEPATH = t.FILEPATH,
                    ALTERNATEID = t.USERFILEID,
                    USERRATING = t.USERRATING ?? 0,
                    AUTHORED = t.AUTHORED,
                    ORIGINALITY = t.ORIGINALITY,

                    VenueName1 = t.VenueName1 ?? string.Empty,
                    VenueName2 = t.VenueName2 ?? string.Empty,

                    DISPLAYNAME = GetDocumentTitle(t.DOCUMENTID.ToString(), (t.USERFILEID ?? "").ToString(), (t.YEAR ?? "").ToString(), (t.TEMPLATETITLE ?? "").ToString().Trim(), (t.EVENTTYPENAME ?? "").ToString(), (t.SubEventName ?? "").ToString(), (t.PLACESUMMARY ?? "").ToString()),

                    ExportDate = t.ExpDate,
                    ExportDateStr = DateTimeUtils.DateTimeString(t.ExpDate),
                    AccessDateStr = DateTimeUtils.DateStringFromLong(t.ACCESSDATE),
                    ACCESSDATE = t.ACCESSDATE,

                    THUMBNAIL = (byte[])(Convert.IsDBNull(t.THUMBNAIL) ? null : t.THUMBNAIL),
                    FILINGREF = t.FILINGREF ?? string.Empty,
                    URL = t.URL ?? string.Empty,
                    CreatedBy = t.CrByName ?? string.Empty,
                    CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                    UpdatedBy = t.UpdByName ?? string.Empty,
                    UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                    CREATEDDATE = t.CREATEDDATE,
                    UPDATEDDATE = t.UPDATEDDATE,
                    PLACESUMMARY = t.PLACESUMMARY,
                    ShipName = t.ShipName ?? string.Empty,
                    SHORTLABEL = String.IsNullOrEmpty(t.TEMPLATETITLE) ? t.EVENTTYPENAME + " (Generic)" : TextUtils.UpdateEventDesc(t.EVENTTYPENAME ?? "", t.TEMPLATETITLE ?? "", t.SubEventName ?? "").Trim(),
                    
                    CHILDCOUNT = t.SDCount ?? 0,

                    COLUMN0 = t.DOCUMENTID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture), // DOCUMENT ID
                    COLUMN1 = t.USERFILEID,

                    COLUMN2 = StringBuilderHelpers.UpdateEventDesc(t.YEAR, t.EVENTTYPENAME ?? string.Empty, String.IsNullOrEmpty(t.TEMPLATETITLE) ? t.EVENTTYPENAME + " (Generic)" : t.TEMPLATETITLE.Trim(), t.TEMPLATECODE ?? 0, t.SUBJECT, t.SubEventName),

                    COLUMN3 = t.PLACESUMMARY,
                    FILENAME = System.IO.Path.GetFileName(t.FILEPATH)
                };
                // RepositoryName is reached through the document's source, from SOURCE to
                // REPOSITORY. CreatedBy and UpdatedBy come from the RESEARCHER rows for
                // CREATEDBYID and UPDATEDBYID. A missing source or researcher leaves these as
                // empty strings. PLACESUMMARY and COLUMN3 are copied with no null default, so
                // unlike most text fields they can be null. FILENAME keeps only the last segment
                // of FILEPATH.
                return item;
            });
            // The result is returned as a deferred sequence. Callers that enumerate it twice build
            // new model objects each time.
            return r;
        }
    }
}
