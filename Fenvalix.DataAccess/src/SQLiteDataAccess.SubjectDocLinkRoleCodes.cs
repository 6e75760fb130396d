/*
 * Moves stored content values to a new information type for one descriptor, and moves subject role
 * codes on document links into a second column. The main method picks a conversion case from the
 * old and new INFORMATIONTYPE rows and rejects unsupported pairs. It then rewrites each matching
 * DOCUMENTDETAILSCONTENT row, turning its VALUE into plain text, a list lookup id or a role code
 * as the case needs. A second routine scans the links of documents with one template and shifts
 * subject roles from ROLECODE to ROLECODE2. Two private helpers find or insert a list lookup value
 * and test whether a template has a principal descriptor. Every write here passes _ClzTransaction
 * except the helper's insert.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using System.Linq;


namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Retypes the content rows of one descriptor from oldinfoTypeCode to newinfoTypeCode and
        /// converts each stored VALUE to fit the new type. The case is chosen once from the two
        /// types, and then each row is converted and written back in turn.
        /// </summary>
        public void UpdateRoleCodeInSubjectDocLink(long infoDescCode, long oldinfoTypeCode, long newinfoTypeCode)
        {
            // Only the first type row found for each code is used.
            var oldit = _ClzConnection.GetList<INFORMATIONTYPE>("where INFOTYPECODE = @itc", new { itc = oldinfoTypeCode }).FirstOrDefault();
            var newit = _ClzConnection.GetList<INFORMATIONTYPE>("where INFOTYPECODE = @itc", new { itc = newinfoTypeCode }).FirstOrDefault();

            // Stays Unhandled unless a branch below matches. The order of the branches matters:
            // the first test takes any same-type non-lookup pair, so the second only sees
            // non-lookup types that differ. Example: a table-3 lookup moving to String matches no
            // branch and stays Unhandled.
            ChangeCases caseOfChange = ChangeCases.Unhandled;

            if (oldit.VALUETYPE != (int)EInfoValueType.LookupIndex && oldit.VALUETYPE == newit.VALUETYPE) // VALUETYPE does not include ListValuesLookup
            {
                caseOfChange = ChangeCases.NoValueChange; // insert normal case:  return value unchanged.
            }
            else if (oldit.VALUETYPE != (int)EInfoValueType.LookupIndex && newit.VALUETYPE != (int)EInfoValueType.LookupIndex)
            {
                caseOfChange = ChangeCases.ValueTypeChange; // unusual case:  not handled
            }
            else if (oldit.VALUETYPE == (int)EInfoValueType.LookupIndex && oldit.TABLENAMEID == 1 && 
                newit.VALUETYPE == (int)EInfoValueType.LookupIndex && newit.TABLENAMEID == 1)
            {
                caseOfChange = ChangeCases.UpdateListLookupITC; // update normal case: find all corresponding
            }                                                   // DOCUMENTDETAILSCONTENT items and update their
                                                                // INFOTYPECODE to the newinfoTypeCode
            else if (oldit.VALUETYPE == (int)EInfoValueType.String && newit.VALUETYPE == (int)EInfoValueType.LookupIndex && newit.TABLENAMEID == 1)
            {
                caseOfChange = ChangeCases.AddtoListLookup; // add to list case:  add Value to ListValueLookup with infoTypeCode = new
            }
            else if (oldit.VALUETYPE == (int)EInfoValueType.String && newit.VALUETYPE == (int)EInfoValueType.LookupIndex && newit.TABLENAMEID == 3)
            {
                caseOfChange = ChangeCases.AddtoRoleLookup; // add to role case:  add Value to RoleLookup with infoTypeCode = new
            }
            else if (oldit.VALUETYPE == (int)EInfoValueType.LookupIndex && oldit.TABLENAMEID == 1 && newit.VALUETYPE == (int)EInfoValueType.String)
            {
                caseOfChange = ChangeCases.ExtractFromListLookup;       // extract normal case:  find all corresponding
            }                                                           // DOCUMENTDETAILSCONTENT items and replace the Value
                                                                        // with the ListValueLookup.Value
            if (caseOfChange == ChangeCases.Unhandled || caseOfChange == ChangeCases.ValueTypeChange)
            {
                throw new Exception("Type of attempt to update DOCUMENTDETAILSCONTENT is not yet implemented.");
            }

            // Only this descriptor's rows are retyped, but the usage counts below cover every
            // descriptor.
            var documentDetails = _ClzConnection.GetList<DOCUMENTDETAILSCONTENT>("where INFOTYPECODE = @itc AND INFODESCCODE = @idc",
                new { itc = oldinfoTypeCode, idc = infoDescCode });
            
            foreach (var dd in documentDetails)
            {
                // The new type code is set on every row in every case, including NoValueChange.
                // The VALUE conversion comes after.
                dd.INFOTYPECODE = newinfoTypeCode;
                // -1 means no lookup id. It is replaced only when the old type is a table-1
                // lookup, because the && stops before TryParse otherwise. So for String sources
                // the usage queries are skipped and usageCount stays 0.
                long tempLongVal = -1L;
                if (oldit.VALUETYPE == (int)EInfoValueType.LookupIndex && oldit.TABLENAMEID == 1 
                    && !long.TryParse(dd.VALUE, out tempLongVal))
                {
                    throw new Exception("DOCUMENTDETAILSCONTENT value could not be parsed.");
                }
                // The current row has not been written yet, so it normally counts itself. A count
                // of 0 therefore means no content row holds this id under the old type code.
                int usageCount = 0;
                if (tempLongVal > -1L)
                {
                    var detailUsageCount = _ClzConnection.GetList<DOCUMENTDETAILSCONTENT>("where INFOTYPECODE = @itc AND VALUE = @val",
                        new { itc = oldinfoTypeCode.ToString(), val = tempLongVal.ToString() });
                    if (detailUsageCount != null) { usageCount += detailUsageCount.Count(); }
                    var commonUsageCount = _ClzConnection.GetList<DOCUMENTCOMMONCONTENT>("where INFOTYPECODE = @itc AND VALUE = @val",
                        new { itc = oldinfoTypeCode.ToString(), val = tempLongVal.ToString() });
                    if (commonUsageCount != null) { usageCount += commonUsageCount.Count(); }
                }
                switch (caseOfChange)
                {
                    case ChangeCases.UpdateListLookupITC:
                        if (usageCount == 0) 
                        { 
                            throw new Exception("Null set of DOCUMENTDETAILSCONTENT usage of current lookup value."); 
                        }
                        // A single user means the lookup row can be retagged in place, and
                        // dd.VALUE keeps the same id. Example: id 42 used once becomes lookup 42
                        // under the new type.
                        if (usageCount == 1)
                        {
                            var updateLookupItem = _ClzConnection.Get<LISTVALUELOOKUP>(tempLongVal, _ClzTransaction);
                            updateLookupItem.INFOTYPECODE = newinfoTypeCode;
                            _ClzConnection.Update(updateLookupItem, _ClzTransaction);
                        }
                        else
                        {
                            // A shared id must stay valid for the other rows under the old type,
                            // so the text is copied instead. An existing new-type entry with the
                            // same VALUE is reused; otherwise the copy is inserted. Example: id 42
                            // holding 'Red' and used by 3 rows, where the new type already has
                            // 'Red' as id 77, gives dd.VALUE '77'.
                            var template = _ClzConnection.Get<LISTVALUELOOKUP>(tempLongVal, _ClzTransaction);
                            template.INFOTYPECODE = newinfoTypeCode;
                            // The key is cleared so the copy does not carry the old row's id into
                            // the insert.
                            template.LISTVALUEID = null;
                            var newLookupItem = _ClzConnection.GetList<LISTVALUELOOKUP>("where INFOTYPECODE = @newITC AND VALUE = @val",
                                new { newITC = newinfoTypeCode.ToString(), val = template.VALUE }).FirstOrDefault();
                            if (newLookupItem != null)
                            {
                                dd.VALUE = newLookupItem.LISTVALUEID.GetValueOrDefault().ToString();
                            }
                            else
                            {
                                // The value returned by Insert becomes the stored id text.
                                dd.VALUE = _ClzConnection.Insert(template, _ClzTransaction).ToString();
                            }
                        }
                        break;
                    case ChangeCases.ExtractFromListLookup:
                        // The stored id is replaced by the lookup's text, and the lookup row
                        // itself is kept.
                        var called = _ClzConnection.Get<LISTVALUELOOKUP>(tempLongVal, _ClzTransaction);
                        dd.VALUE = called.VALUE;
                        break;
                    case ChangeCases.AddtoListLookup:
                        // Find-or-insert, as in MoveValueToListLookup but inside the transaction:
                        // an existing entry with equal text under the new type is reused before a
                        // new one is added.
                        var newLookupVal = new LISTVALUELOOKUP() { INFOTYPECODE = newinfoTypeCode, VALUE = dd.VALUE };
                        var matchingLookup = _ClzConnection.GetList<LISTVALUELOOKUP>("where INFOTYPECODE = @newITC AND VALUE = @val", 
                            new { newITC = newinfoTypeCode.ToString(), val = dd.VALUE }).FirstOrDefault();
                        if (matchingLookup != null)
                        {
                            dd.VALUE = matchingLookup.LISTVALUEID.GetValueOrDefault().ToString();
                        }
                        else
                        {
                            dd.VALUE = _ClzConnection.Insert(newLookupVal, _ClzTransaction).ToString();
                        }
                        break;
                    case ChangeCases.AddtoRoleLookup:
                        var roleVal = GetRoleByDescCodes(dd.VALUE, newinfoTypeCode);
                        // An empty plain value gets no new role; if no role is found either,
                        // roleVal stays null and the value is left as it is.
                        if (roleVal == null && !String.IsNullOrEmpty(dd.VALUE))
                        {
                            // The new role takes the plain text as its descriptor, a fresh
                            // ROLECODE, STANDARD 0 and the current UTC time.
                            roleVal = new ROLELOOKUP()
                            {
                                ROLECODE = UniqueID.NewID(),
                                ROLEDESCRIPTOR = dd.VALUE ?? string.Empty,
                                INFOTYPECODE = newinfoTypeCode,
                                STANDARD = 0,
                                UPDATEDDATE = DateTime.Now.ToUniversalTime()
                            };
                            // The stored value is the key returned by Insert, or '0' when that key
                            // is null.
                            dd.VALUE = _ClzConnection.Insert(roleVal, _ClzTransaction).GetValueOrDefault().ToString();
                        }
                        else if (roleVal != null)
                        {
                            // An existing role's ROLECODE replaces the text.
                            dd.VALUE = roleVal.ROLECODE.ToString();
                        }
                        break;
                    case ChangeCases.NoValueChange:
                        break;
                    case ChangeCases.ValueTypeChange:
                        break;

                }

                // Every row is written back, so the new type code is saved even in NoValueChange.
                _ClzConnection.Update(dd, _ClzTransaction);
            }
        }

        public void UpdateSubjectDocLinkRoleCodes()
        {
            // This method is in response to the change in the SubjectDocLink Table where the Role Code value was moved from ROLECODE
            // to ROLECODE2 because ROLECODE had to be repurposed to hold Document Role Code instead of Subject Role Code to 
            // accommodate the need to track multiple involved parties when using a Document Manager.
            // Find all SubjectDocLinks that refer to documents created using the Document Manager Template 
            // document type ('Collection of Subject Documents'), move ROLECODE to ROLECODE2.
            var documents = _ClzConnection.GetList<DOCUMENT>("where TEMPLATECODE = @tmc",
                new { tmc = 50922030587102069L });
            if (documents != null)
            {
                foreach (var doc in documents)
                {
                    var sdLinks = _ClzConnection.GetList<SUBJECTDOCUMENTLINK>("where DOCUMENTID = @idid",
                        new { idid = doc.DOCUMENTID });
                    if (sdLinks != null)
                    {
                        foreach (var sdLink in sdLinks)
                        {
                            // A null ROLECODE is looked up as '0'. So links that were already
                            // moved find no role and are skipped, unless a role with code 0
                            // exists, and a rerun does not move them again.
                            var roleVal = _ClzConnection.GetList<ROLELOOKUP>("where ROLECODE = @rc",
                                new { rc = sdLink.ROLECODE.GetValueOrDefault().ToString() }).FirstOrDefault();

                            // Links whose role is missing or has an empty descriptor are left
                            // unwritten.
                            if (roleVal != null && !string.IsNullOrEmpty(roleVal.ROLEDESCRIPTOR))
                            {
                                if (roleVal.INFOTYPECODE == Constants.SUBJ_DOC_RELATION_INFOTYPECODE) //subject
                                {
                                    sdLink.ROLECODE2 = sdLink.ROLECODE;
                                    sdLink.ROLECODE = null;
                                }
                                // The update runs for every link with a described role, even when
                                // nothing was moved.
                                _ClzConnection.Update(sdLink, _ClzTransaction);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the list lookup id for valstr under infoType, reusing a matching entry or
        /// inserting a new one. This insert is made without _ClzTransaction, and a null key comes
        /// back as 0.
        /// </summary>
        private long MoveValueToListLookup(string valstr, long infoType)
        {
            var newLookupVal = new LISTVALUELOOKUP() { INFOTYPECODE = infoType, VALUE = valstr };
            var matchingLookup = _ClzConnection.GetList<LISTVALUELOOKUP>("where INFOTYPECODE = @newITC AND VALUE = @val",
                new { newITC = infoType.ToString(), val = valstr }).FirstOrDefault();
            if (matchingLookup != null)
            {
                return matchingLookup.LISTVALUEID.GetValueOrDefault();
            }
            else
            {
                return _ClzConnection.Insert(newLookupVal).GetValueOrDefault();
            }
        }

        /// <summary>
        /// Reports whether any descriptor of the template has the principal type code. A descriptor
        /// with no INFOTYPECODE is compared as 0, and an empty list gives false.
        /// </summary>
        private bool CheckForPrincipal(long templateCode)
        {
            var tdList = _ClzConnection.GetList<INFORMATIONDESCRIPTOR>("Where TEMPLATECODE = @tc", new { tc = templateCode });
            if (tdList != null) 
            { 
                foreach (var td in tdList) 
                { 
                    if (td.INFOTYPECODE.GetValueOrDefault() == Constants.SUBJ_DOC_PRINCIPAL_INFOTYPECODE) 
                    { 
                        return true; 
                    } 
                } 
            }
            return false;
        }
    }
}
