/*
 * Rewrites stored records in place as one-off data conversions: it fills empty event titles from
 * name assertions, re-codes or removes certain document detail rows by subject type, renumbers
 * sequence numbers per document, moves URL content onto documents, keeps pivot layouts in step
 * with template groups, and turns name-table references in detail contents into list-value
 * lookups. Each routine reads rows through GetAllRecords, GetList or a raw Dapper query and writes
 * each changed row back through _ClzConnection. ConvertDetailContents resets the shared
 * deletesDict, then runs UpdateDetailContents per info type code, which calls
 * NameLookupToListValue and AddListValueLookup. The dictionary collects the old name IDs and is
 * returned to the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Fills SUBJECTTITLE and TITLE2 only on events where they are null or empty, so existing
        /// titles are kept, and writes an event back only when at least one of the two was filled.
        /// </summary>
        public void UpdateEventSubjNames()
        {
            var allEventTypes = GetAllRecords<EVENTTYPELOOKUP>();
            //Take out the Deputy clerks and others from the name assertions for events.
            var evtNumPrinc = new Dictionary<long, int>();
            // Events with a null type code look up key 0 through GetValueOrDefault, so this entry
            // makes them count every assertion; the lookup table itself must not hold a code 0,
            // since Add throws on a duplicate key.
            evtNumPrinc.Add(0, 0);
            foreach (EVENTTYPELOOKUP evtType in allEventTypes)
            {
                evtNumPrinc.Add(evtType.EVENTTYPECODE, (int)evtType.NUMPRINCIPALS);
            }                                        
            foreach (EVENT evt in GetAllRecords<EVENT>())
            {
                bool updateEvent = false;
                string altTitle;
                // The indexer throws if the event's type code is missing from the lookup table;
                // both titles are built even when only one of them will be used.
                string subjTitle = GetEventSubjTitle(evt.EVENTID.GetValueOrDefault(), evtNumPrinc[evt.EVENTTYPECODE.GetValueOrDefault()], out altTitle);
                if (string.IsNullOrEmpty(evt.SUBJECTTITLE))
                {
                    evt.SUBJECTTITLE = subjTitle;
                    updateEvent = true;
                }
                if (string.IsNullOrEmpty(evt.TITLE2))
                {
                    evt.TITLE2 = altTitle;
                    updateEvent = true;
                }
                if (updateEvent)
                    _ClzConnection.Update(evt);
            }

        }

        /// <summary>
        /// When NumPrincipals is 0, every assertion counts; otherwise only those flagged
        /// ISPRINCIPAL do. The first two counted names are joined with " &amp; ", and past two the
        /// subject title gets a count suffix while the reverse title does not; for four principals
        /// A, B, C, D the result is "A &amp; B + 2 others.". With no counted assertions both
        /// strings are empty.
        /// </summary>
        private string GetEventSubjTitle(long EventID, int NumPrincipals, out string ReverseName)
        {
            StringBuilder subjTitle = new StringBuilder();
            StringBuilder reverseTitle = new StringBuilder();
            IEnumerable<AssertedTargetModel> assertions = GetEventAssertionsForEvent(EventID);

            int nameCount = 0;
            foreach (AssertedTargetModel assertion in assertions)
            {
                // Built for every assertion, including those skipped below; only the first two
                // counted ones reach reverseTitle.
                string lastFirstName = TextUtils.BuildLastFirstName(assertion.Surname, assertion.GivenName, assertion.Prefix, assertion.Suffix, (ESubjectType)(int)assertion.SUBJECT1TYPE.GetValueOrDefault());
                if (NumPrincipals == 0 || assertion.ISPRINCIPAL)
                {
                    nameCount++;
                    if (nameCount < 3)
                    {
                        if (nameCount > 1)
                        {
                            subjTitle.Append(" & ");
                            reverseTitle.Append(" & ");
                        }
                        subjTitle.Append(assertion.SubjectName);
                        reverseTitle.Append(lastFirstName);
                    }
                }
            }

            string others = "";
            // For five counted names this gives " + 3 others.".
            if (nameCount > 2)
                others = string.Format(" + {0} others.", nameCount - 2);
            subjTitle.Append(others);

            ReverseName = reverseTitle.ToString();
            return subjTitle.ToString();
        }


        /// <summary>
        /// Finds detail rows with one fixed descriptor code on documents with one fixed template,
        /// where the linked subject type is above 1, and moves each row to a descriptor code chosen
        /// by subject type. Subject types not listed in the switch leave grantorvalue at 0, and
        /// those rows stay untouched.
        /// </summary>
        public void UpdateDeedTownshipIDs()
        {
            //TownshipName is now a listvalue in v4.4.2 - this routine removes old township content with the error.
            string sql = "SELECT ddc.CONTENTID as CONTENTID, ddc.INFODESCCODE as DESCCODE, ddc.SUBJECTDOCUMENTID as SUBJDOCID, subj.SUBJECTTYPE as SUBJECTTYPE FROM DOCUMENTDETAILSCONTENT ddc INNER JOIN SUBJECTDOCUMENTLINK sdk ON sdk.SUBJECTDOCUMENTID = ddc.SUBJECTDOCUMENTID INNER JOIN SUBJECT subj ON subj.SUBJECTID = sdk.SUBJECTID INNER JOIN DOCUMENT doc ON doc.DOCUMENTID = sdk.DOCUMENTID " +
                         "WHERE ddc.INFODESCCODE = 50923311275717266 AND doc.TEMPLATECODE = 50922030588797220 AND subj.SUBJECTTYPE > 1;";

            // buffered: true loads every row into memory before the loop, so the deletes and
            // updates below do not run against an open reader.
            var returnVals = _ClzConnection.Query<dynamic>(sql, buffered: true);
            if (returnVals != null)
            {
                foreach (var altValList in returnVals)
                {
                    long grantorvalue = 0;
                    long subjDocID = altValList.SUBJDOCID;
                    long contentID = altValList.CONTENTID;
                    long subjectType = altValList.SUBJECTTYPE;
                    switch (subjectType)
                    {
                        case (long)ESubjectType.Business:
                            grantorvalue = 205735319889079464;
                            break;
                        case (long)ESubjectType.Building:
                            grantorvalue = 205735320974635560;
                            break;
                        case (long)ESubjectType.Ship:
                            grantorvalue = 205735322159158886;
                            break;
                        case (long)ESubjectType.Artifact:
                            grantorvalue = 205735325225073696;
                            break;
                    }

                    if (grantorvalue > 0)
                    {
                        string whereClauseD = "where SUBJECTDOCUMENTID = @sdID  AND INFODESCCODE = @idC";
                        var param3 = new { sdID = subjDocID.ToString(), idC = grantorvalue };
                        // If the subject-document already holds a row under the target code, the
                        // old row is deleted instead of re-coded, which leaves one row per code.
                        if (SimpleCRUD.GetList<DOCUMENTDETAILSCONTENT>(_ClzConnection, whereClauseD, param3).FirstOrDefault() != null)
                        {
                            SimpleCRUD.Delete<DOCUMENTDETAILSCONTENT>(_ClzConnection, (object)contentID);
                        }
                        else
                        {
                            var tnContent = SimpleCRUD.Get<DOCUMENTDETAILSCONTENT>(_ClzConnection, (object)contentID);
                            tnContent.INFODESCCODE = grantorvalue;
                            SimpleCRUD.Update<DOCUMENTDETAILSCONTENT>(_ClzConnection, tnContent);
                        }
                    }


                }
            }
        }

        /// <summary>
        /// Numbers events, then families, as 1, 2, 3… within each DOCUMENTID, in the order
        /// GetAllRecords returns them; a null document ID groups under 0. For events on documents
        /// 7, 7, 9, 7 the numbers are 1, 2, 1, 3. Every row is written back, changed or not.
        /// </summary>
        public void UpdateSequenceNo()
        {
            IEnumerable<EVENT> allEvents = GetAllRecords<EVENT>();
            Dictionary<long, long> dictDocEvts = new Dictionary<long, long>();
            //Update the SequenceNumber for Events
            foreach (EVENT evt in allEvents)
            {
                long thisDocumentID = evt.DOCUMENTID.GetValueOrDefault();
                long seqNo = 1;
                if (dictDocEvts.ContainsKey(thisDocumentID))
                {
                    seqNo = dictDocEvts[thisDocumentID];
                    seqNo++;
                    dictDocEvts[thisDocumentID] = seqNo;
                }
                else
                {
                    dictDocEvts.Add(thisDocumentID, seqNo);
                }

                evt.SEQUENCENO = seqNo;
                _ClzConnection.Update(evt);
            }
            //Update the SequenceNumber for Families
            IEnumerable<FAMILYGROUP> allFamilies = GetAllRecords<FAMILYGROUP>();
            // Clearing the counters makes family numbering restart at 1 per document instead of
            // carrying on from the event counts.
            dictDocEvts.Clear();
            foreach (FAMILYGROUP fam in allFamilies)
            {
                long thisDocumentID = fam.DOCUMENTID.GetValueOrDefault();
                long seqNo = 1;
                if (dictDocEvts.ContainsKey(thisDocumentID))
                {
                    seqNo = dictDocEvts[thisDocumentID];
                    seqNo++;
                    dictDocEvts[thisDocumentID] = seqNo;
                }
                else
                {
                    dictDocEvts.Add(thisDocumentID, seqNo);
                }

                fam.SEQUENCENO = seqNo;
                _ClzConnection.Update(fam);

            }
        }

        public void UpdateEventTypeCodebyDocTemplateCode(long dTemplateCode)
        {

        }


        /// <summary>
        /// Moves each non-empty DOC_URL common-content value into its document's URL field, then
        /// deletes that content row; rows with an empty value or no matching document are kept. If
        /// a document has several such rows, the last one processed wins.
        /// </summary>
        public void UpdateDocURL()
        {
            long infoCode = Constants.DOC_URL;
            IEnumerable<DOCUMENTCOMMONCONTENT> returnVals = SimpleCRUD.GetList<DOCUMENTCOMMONCONTENT>(_ClzConnection, "where INFOTYPECODE = @itc", new { itc = infoCode });
            if (returnVals != null)
            {
                foreach (var contentRecord in returnVals)
                {
                    DOCUMENT aDoc = SimpleCRUD.Get<DOCUMENT>(_ClzConnection, contentRecord.DOCUMENTID.GetValueOrDefault());
                    if (aDoc != null && !string.IsNullOrEmpty(contentRecord.VALUE))
                    {
                        aDoc.URL = contentRecord.VALUE;
                        _ClzConnection.Update(aDoc);
                        SimpleCRUD.Delete<DOCUMENTCOMMONCONTENT>(_ClzConnection, contentRecord);
                    }
                }
            }
        }

        /// <summary>
        /// Makes sure each template group with navigation class 6 has a pivot layout, then removes
        /// non-user-defined class-6 layouts whose group no longer exists. Layouts are created
        /// before the cleanup pass, so new ones always have a group and survive it.
        /// </summary>
        public void UpdatePivotLayouts()
        {
            var templateGroups = SimpleCRUD.GetList<TEMPLATEGROUP>(_ClzConnection, "where NAVIGATIONCLASS = @nc", new { nc = 6 });
            if (templateGroups != null)
            {
                foreach (var tg in templateGroups)
                {
                    var pLayout = SimpleCRUD.GetList<PIVOTLAYOUT>(_ClzConnection, "where TEMPLATEGROUPCODE = @TC ", new { TC = tg.TEMPLATEGROUPCODE }).FirstOrDefault();
                    if (pLayout != null)
                    {
                        //Update the LoanMort PIVOTLAYOUT DefaultColumns if it is empty
                        if (pLayout.DEFAULTCOLUMNS == "{\"Columns\":[],\"SortDescriptions\":[]}")
                        {
                            pLayout.DEFAULTCOLUMNS = tg.DEFAULTCOLUMNS;
                            SimpleCRUD.Update<PIVOTLAYOUT>(_ClzConnection, pLayout);
                        }
                    }
                    else
                    {
                        //create the pivotLayout list
                        pLayout = new PIVOTLAYOUT();
                        // The key is left null for the insert; the other fields are copied one for
                        // one from the template group.
                        pLayout.ID = null;
                        pLayout.UPDATEDDATE = tg.UPDATEDDATE;
                        pLayout.IMAGEINDEX = tg.IMAGEINDEX;
                        pLayout.HELPTEXT = tg.HELPTEXT;
                        pLayout.DEFAULTCOLUMNS = tg.DEFAULTCOLUMNS;
                        pLayout.GROUPCLASS = tg.GROUPCLASS;
                        pLayout.NAVIGATIONCLASS = tg.NAVIGATIONCLASS;
                        pLayout.SHORTLABEL = tg.SHORTLABEL;
                        pLayout.GROUPTITLE = tg.GROUPTITLE;
                        pLayout.LEVEL = tg.LEVEL;
                        pLayout.IMAGENAME = tg.IMAGENAME;
                        pLayout.PARENTGROUPCODE = tg.PARENTGROUPCODE;
                        pLayout.SHOW = tg.SHOW;
                        pLayout.SORTORDER = tg.SORTORDER;
                        pLayout.TEMPLATEGROUPCODE = tg.TEMPLATEGROUPCODE;
                        pLayout.USERDEFINED = tg.USERDEFINED;

                        SimpleCRUD.Insert<PIVOTLAYOUT>(_ClzConnection, pLayout);
                    }
                }
            }

            //Delete orphaned PIVOTLAYOUTS
            var pivotLayouts = SimpleCRUD.GetList<PIVOTLAYOUT>(_ClzConnection, "where NAVIGATIONCLASS = @nc AND USERDEFINED = 0 ", new { nc = 6 });
            if (pivotLayouts != null)
            {
                foreach (var pl in pivotLayouts)
                {
                    var templateGroup = SimpleCRUD.GetList<TEMPLATEGROUP>(_ClzConnection, "where TEMPLATEGROUPCODE = @TC ", new { TC = pl.TEMPLATEGROUPCODE }).FirstOrDefault();
                    if (templateGroup == null)
                    {
                        _ClzConnection.Delete(pl);
                    }
                }
            }
        }

        /// <summary>
        /// Returns null for a null or empty value; otherwise returns the ID of the LISTVALUELOOKUP
        /// row with the same value and info type, inserting one if none exists. Any exception is
        /// logged, shown to the user and turned into null, which callers read as 0 through
        /// GetValueOrDefault.
        /// </summary>
        private long? AddListValueLookup(string listvalue, long infoTypeCode)
        {
            long? rtn;

            try
            {
                if (string.IsNullOrEmpty(listvalue))
                    return rtn = null;

                //Look up value in LISTVALLUELOOKUP
                LISTVALUELOOKUP lvl = GetListValueByValueandTypeCode(listvalue, infoTypeCode);

                long? lvCode = null;

                if (lvl == null && !string.IsNullOrEmpty(listvalue))
                {
                    //Insert a new one and return unique ID
                    LISTVALUELOOKUP newLVL = new LISTVALUELOOKUP() { VALUE = listvalue, INFOTYPECODE = infoTypeCode };
                    newLVL.LISTVALUEID = InsertRecord<LISTVALUELOOKUP>(newLVL);
                    lvCode = newLVL.LISTVALUEID;
                }
                else
                {
                    lvCode = lvl.LISTVALUEID;
                }
                return lvCode;
            }
            catch (Exception exp)
            {
                LogUtil.LogException(exp);
                this._DialogService.ShowExceptionMessage("A List Value could not be added to the database", "Contact Fenvalix support.", exp.Message, true, null);
                return rtn = null;
            }
        }

        /// <summary>
        /// TryParse leaves 0 for text that does not parse, so that case and any ID of 0 or below
        /// are returned unchanged. A positive ID is recorded in deletesDict, keyed by ID alone and
        /// not by table, before conversion, so it is recorded even if the conversion then yields 0.
        /// Example: "42" with table 2 reads NAME2LOOKUP 42; if its text already exists as list
        /// value 1003, the result is 1003 and 42 is recorded. A tableNo outside 1–4 returns the
        /// parsed ID as is.
        /// </summary>
        private long NameLookupToListValue(string nameID, int tableNo, long infoTypeCode)
        {
            long.TryParse(nameID, out long lvCode);
            //Returns a 0 if nothing found
            if (lvCode <= 0)
                return lvCode;

            //Add every non zero value found to a collection of ID's to delete (after processing)
            if (!deletesDict.ContainsKey(lvCode))
                deletesDict.Add(lvCode, "");

            switch (tableNo)
            {
                case 1:
                    var n1 = GetRecord<NAME1LOOKUP>(lvCode);
                    lvCode = AddListValueLookup(n1.NAMETEXT, infoTypeCode).GetValueOrDefault();
                    break;
                case 2:
                    var n2 = GetRecord<NAME2LOOKUP>(lvCode);
                    lvCode = AddListValueLookup(n2.NAMETEXT, infoTypeCode).GetValueOrDefault();
                    break;
                case 3:
                    var n3 = GetRecord<NAME3LOOKUP>(lvCode);
                    lvCode = AddListValueLookup(n3.NAMETEXT, infoTypeCode).GetValueOrDefault();
                    break;
                case 4:
                    var n4 = GetRecord<NAME4LOOKUP>(lvCode);
                    lvCode = AddListValueLookup(n4.NAMETEXT, infoTypeCode).GetValueOrDefault();
                    break;
                default:
                    break;
            }

            return lvCode;
        }

        /// <summary>
        /// Maps the info type code to one of four name tables; codes not listed leave tblNo at 0,
        /// and their rows are skipped.
        /// </summary>
        private void UpdateDetailContents(long infoTypeCode)
        {
            var contentList = GetFilteredRecords<DOCUMENTDETAILSCONTENT>(infoTypeCode, "INFOTYPECODE");

            foreach (DOCUMENTDETAILSCONTENT ddContent in contentList)
            {
                string newValStr = ddContent.VALUE;
                int tblNo = 0;

                switch (infoTypeCode)
                {
                    case Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE:
                        tblNo = 1;
                        break;

                    case Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE:
                    case Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE:
                    case Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE:
                        tblNo = 2;
                        break;
                    case Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE:
                        tblNo = 3;
                        break;
                    case Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE:
                    case Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE:
                        tblNo = 4;
                        break;
                    default:
                        break;
                }

                if (tblNo > 0)
                {
                    long lValue = NameLookupToListValue(newValStr, tblNo, infoTypeCode);
                    // A result of 0, whether from empty text, a parse failure or a failed insert,
                    // leaves VALUE as it was.
                    if (lValue > 0)
                    {
                        //Update the document with the listvalue and save
                        ddContent.VALUE = lValue.ToString();
                        SimpleCRUD.Update(_ClzConnection, ddContent);
                    }
                }
            }
        }

        /// <summary>
        /// Each call starts a new deletesDict, so the returned map holds only the old name IDs met
        /// in this run; its values are all empty strings. NameLookupToListValue writes into this
        /// field, so it must run only after the reset here.
        /// </summary>
        public Dictionary<long, string> ConvertDetailContents()
        {
            //Convert the Values in the DOCUMENTDETAILSCONTENT for the following InfoTypeFields to ListValues -
            //And return a string of old values to delete from the the Name tables assuming no other document contains them.
            deletesDict = new Dictionary<long, string>();

            UpdateDetailContents(Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE);
            UpdateDetailContents(Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE);
            UpdateDetailContents(Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE);
            UpdateDetailContents(Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE);
            UpdateDetailContents(Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE);
            UpdateDetailContents(Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE);
            UpdateDetailContents(Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE);
            UpdateDetailContents(Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE);
            UpdateDetailContents(Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE);
            UpdateDetailContents(Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE);
            UpdateDetailContents(Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE);


            return deletesDict;
        }

        /// <summary>
        /// Returns the INFODESCCODE of the descriptor with the given info type on the document's
        /// template, taking the first row if several match, or 0 when none does.
        /// </summary>
        private long HasInfoTypeField(long documentID, long infoTypeCode)
        {
            long returnInfoDescCode = 0;

            string sql = "SELECT doc.DOCUMENTID, id.INFODESCCODE " +
                "FROM   INFORMATIONDESCRIPTOR id " +
                "INNER JOIN DOCUMENT doc ON doc.TEMPLATECODE = id.TEMPLATECODE " +
                "WHERE  id.INFOTYPECODE = @itc AND doc.DOCUMENTID = @docID;";

            var param = new { itc = infoTypeCode, docID = documentID };
            var rset = _ClzConnection.Query<dynamic>(sql, param, buffered: true).FirstOrDefault();

            if (rset != null)
            {
                // The dynamic column value is converted to long on assignment.
                returnInfoDescCode = rset.INFODESCCODE;
            }


            return returnInfoDescCode;
        }

    }
}
