/*
 * Migrates stored field values when their information type or storage location changes.
 * UpdateDetailsInfoTypeCodeInDescriptor sorts an old-to-new information type pair into a change
 * case, then rewrites each matching detail row, converting its value between free text,
 * list-lookup keys and role codes. The other public methods move values out of generic content
 * rows (source field content, document common content) into dedicated columns on SOURCE,
 * SUBJECTBEFORE103 or DOCUMENT, and usually delete the generic row after moving its value. All
 * work goes through the shared _ClzConnection, and many writes also pass the shared
 * _ClzTransaction, so both must be ready before any of these methods is called.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Devart.Data.SQLite;
using Dapper;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Moves every DOCUMENTDETAILSCONTENT row under descriptor infoDescCode from
        /// oldinfoTypeCode to newinfoTypeCode, and converts each stored VALUE to fit the new type.
        /// The change case is chosen once from the two INFORMATIONTYPE rows and then applied to
        /// each row in turn.
        /// </summary>
        public void UpdateDetailsInfoTypeCodeInDescriptor(long infoDescCode, long oldinfoTypeCode, long newinfoTypeCode)
        {
            // Is the old value an list lookup value or a text value?
            INFORMATIONTYPE oldinfoType = _ClzConnection.GetList<INFORMATIONTYPE>("where INFOTYPECODE = @itc", new { itc = oldinfoTypeCode }).FirstOrDefault();

            // Both types are read before any row is touched, because the change case depends on
            // the VALUETYPE and TABLENAMEID of the pair.
            INFORMATIONTYPE newinfoType = _ClzConnection.GetList<INFORMATIONTYPE>("where INFOTYPECODE = @itc", new { itc = newinfoTypeCode }).FirstOrDefault();

            // Stays Unhandled when no branch matches, for example an old lookup into a table other
            // than 1. In that case, and in NoValueChange, the switch below has no case, so only
            // INFOTYPECODE is rewritten and VALUE is kept as it is.
            ChangeCases thisCase = ChangeCases.Unhandled;

            // The branches are tested in order. Any pair of non-lookup types is taken by the first
            // two branches, so the String branches further down only ever see a lookup as the new
            // type. For example, old String with new String gives NoValueChange, and old String
            // with another non-lookup type gives ValueTypeChange.
            if (oldinfoType.VALUETYPE != (int)EInfoValueType.LookupIndex && oldinfoType.VALUETYPE == newinfoType.VALUETYPE)
            {
                // Just a text change from old to new, no valuetype change
                thisCase = ChangeCases.NoValueChange;
            }
            else if (oldinfoType.VALUETYPE != (int)EInfoValueType.LookupIndex && newinfoType.VALUETYPE != (int)EInfoValueType.LookupIndex)
            {
                // This is a change in value type from textbox to something
                thisCase = ChangeCases.ValueTypeChange;
                
            }
            else if (oldinfoType.VALUETYPE == (int)EInfoValueType.LookupIndex && oldinfoType.TABLENAMEID == 1 &&
                     newinfoType.VALUETYPE == (int)EInfoValueType.LookupIndex && newinfoType.TABLENAMEID == 1)
            {
                // Old and New are each set to the ListValueLookup Table
                thisCase = ChangeCases.UpdateListLookupITC;
            }
            else if (oldinfoType.VALUETYPE == (int)EInfoValueType.String && newinfoType.VALUETYPE == (int)EInfoValueType.LookupIndex &&
                    newinfoType.TABLENAMEID == 1)
            {
                // Old is textbox and new could be ListValuelookup
                thisCase = ChangeCases.AddtoListLookup;
            }
            else if (oldinfoType.VALUETYPE == (int)EInfoValueType.String && newinfoType.VALUETYPE == (int)EInfoValueType.LookupIndex &&
                    newinfoType.TABLENAMEID == 3)
            {
                // Old is a textbox and new could be a RoleLookup
                thisCase = ChangeCases.AddtoRoleLookup;
            }
            else if (oldinfoType.VALUETYPE == (int)EInfoValueType.LookupIndex && oldinfoType.TABLENAMEID == 1 &&
                     newinfoType.VALUETYPE == (int)EInfoValueType.String)
            {
                // Old was ListValueLookup and new is a  textbox
                thisCase = ChangeCases.ExtractFromListLookup;
            }

            // Stops before any row is changed when the pair needs a conversion between value types
            // that is not handled here.
            if (thisCase == ChangeCases.Enumeration || thisCase == ChangeCases.ValueTypeChange)
            {
                throw new Exception($"Type of attempt to update DOCUMENTDETAILSCONTENT is not yet implemented.");
            }

            // Is this in a DOCUMENTDETAILSCONTNENT set?
            foreach (DOCUMENTDETAILSCONTENT dataItem in _ClzConnection.GetList<DOCUMENTDETAILSCONTENT>("where INFOTYPECODE = @itc AND INFODESCCODE = @idc", new { itc = oldinfoTypeCode, idc = infoDescCode  }))
            {
                // The new code is set in memory first. The row is written back only at the end of
                // the loop body, after its VALUE has been converted.
                dataItem.INFOTYPECODE = newinfoTypeCode;
                // -1 marks "no lookup key". The key is parsed only when the old type points at the
                // list-lookup table (TABLENAMEID 1).
                long lvlKey = -1;

                if(oldinfoType.VALUETYPE == (int)EInfoValueType.LookupIndex && oldinfoType.TABLENAMEID == 1)
                {
                    // old type was a list lookup so get the text value 
                    if(!long.TryParse(dataItem.VALUE, out lvlKey))
                    {
                        // A list-lookup row whose VALUE is not a whole number aborts the whole
                        // migration. Rows updated in earlier iterations have already been written
                        // by then.
                        throw new Exception("DOCUMENTDETAILSCONTENT value could not be parsed.");
                    }
                }

                // Counts how many detail rows and common rows still reference this lookup key
                // under the old code. The current row is not yet saved, so it is included. Rows
                // handled in earlier iterations already carry the new code, so they drop out of
                // the count.
                int howmanyUsed = 0;

                // Counting only happens when a key was parsed, so text-based cases leave
                // howmanyUsed at 0 and never reach the lookup branches.
                if (lvlKey > -1)
                {
                    // Count DOCUMENTDETAILSCONTENT that are using this lookup value
                    List<DOCUMENTDETAILSCONTENT>? matchingETDDetails = _ClzConnection.GetList<DOCUMENTDETAILSCONTENT>("where INFOTYPECODE = @itc AND VALUE = @val", new { itc = oldinfoTypeCode.ToString(), val = lvlKey.ToString() })?.ToList();
                    
                    // Null results from GetList are treated as zero matches.
                    if (matchingETDDetails != null) howmanyUsed += matchingETDDetails.Count;

                    // Common content rows count as well, because they can share the same lookup
                    // entry as detail rows.
                    List<DOCUMENTCOMMONCONTENT>? matchingETDCommons = _ClzConnection.GetList<DOCUMENTCOMMONCONTENT>("where INFOTYPECODE = @itc AND VALUE = @val", new { itc = oldinfoTypeCode.ToString(), val = lvlKey.ToString() })?.ToList();
                   
                    if (matchingETDCommons != null) howmanyUsed += matchingETDCommons.Count;
                }

                // Each case converts dataItem.VALUE. The shared Update after the switch then saves
                // the new code and the new value together.
                switch (thisCase)
                {
                    case ChangeCases.UpdateListLookupITC:
                        // A parsed key with no references at all points to inconsistent data, so
                        // the migration stops.
                        if(howmanyUsed == 0)
                        {
                            // This is raised when both counts come back empty, even though the
                            // current row was expected to match.
                            throw new Exception("Null set of DOCUMENTDETAILSCONTENT usage of current lookup value.");
                        }
                        else if (howmanyUsed == 1)
                        {
                            // If the only use is in this DOCUMENTDETAILSCONTENT, just change the ITC of this value
                            LISTVALUELOOKUP? updateItem = _ClzConnection.Get<LISTVALUELOOKUP?>(lvlKey, _ClzTransaction);
                        
                            // With one user, the existing lookup entry is moved to the new code in
                            // place, and the row keeps its key. For example, key 42 used only here
                            // keeps VALUE "42".
                            updateItem.INFOTYPECODE = newinfoTypeCode;

                            // The lookup row is rewritten inside the shared transaction.
                            _ClzConnection.Update<LISTVALUELOOKUP>(updateItem, _ClzTransaction);
                        }
                        else
                        {
                            // Add a new ListValueLookup with the new ITC and set the DOCUMENTDETAILSCONTENT value to the new value
                            LISTVALUELOOKUP? updateItem = _ClzConnection.Get<LISTVALUELOOKUP?>(lvlKey, _ClzTransaction);

                            // With more than one user, the entry is copied rather than changed, so
                            // other rows that still point at the old code keep a valid lookup.
                            updateItem.INFOTYPECODE = newinfoTypeCode;
                            // The key is cleared so the copy is inserted as a new row instead of
                            // carrying the original key.
                            updateItem.LISTVALUEID = null;

                            // But, does the new update value already exist, then just use that;
                            LISTVALUELOOKUP? exists = _ClzConnection.GetList<LISTVALUELOOKUP>("where INFOTYPECODE = @newITC AND VALUE = @val", new { newITC = newinfoTypeCode.ToString(), val = updateItem.VALUE} ).FirstOrDefault();

                            // Reuses a lookup entry that already holds the same text under the new
                            // code, so repeated conversions do not create duplicates.
                            if (exists != null)
                            {
                                // The reused entry's key becomes the row value. A missing key
                                // turns into "0".
                                dataItem.VALUE = exists.LISTVALUEID.GetValueOrDefault().ToString();
                            }
                            else
                            {
                                // Otherwise the key returned by Insert for the new copy is stored
                                // as text.
                                dataItem.VALUE = _ClzConnection.Insert<LISTVALUELOOKUP>(updateItem, _ClzTransaction).ToString();
                            }
                        }
                        break;

                    // Turns a list-lookup key back into its text, so the row holds the literal
                    // value after the type change.
                    case ChangeCases.ExtractFromListLookup:
                        // This reads the lookup row that lvlKey, parsed above, points to.
                        LISTVALUELOOKUP? getLVL = _ClzConnection.Get<LISTVALUELOOKUP?>(lvlKey, _ClzTransaction);
                        dataItem.VALUE = getLVL.VALUE;
                        break;

                    // Turns free text into a list-lookup key under the new code, for example "Oak"
                    // becoming the key of an "Oak" entry.
                    case ChangeCases.AddtoListLookup:
                        // Is a DOCUMENTDETAILSCONTENT

                        LISTVALUELOOKUP insertTemplate = new LISTVALUELOOKUP()
                        {
                            INFOTYPECODE = newinfoTypeCode,
                            VALUE = dataItem.VALUE   
                        };

                        // The new entry is only inserted when no entry with the same text exists
                        // under the new code.
                        LISTVALUELOOKUP? exists2 = _ClzConnection.GetList<LISTVALUELOOKUP>("where INFOTYPECODE = @newITC AND VALUE = @val", new { newITC = newinfoTypeCode.ToString(), val = dataItem.VALUE }).FirstOrDefault();

                        // An existing entry is reused, and its key is written as the row value.
                        if (exists2 != null)
                        {
                            dataItem.VALUE = exists2.LISTVALUEID.GetValueOrDefault().ToString();
                        }
                        else
                        {
                            // When no entry exists, the template is inserted and its returned key
                            // becomes the row value.
                            dataItem.VALUE = _ClzConnection.Insert<LISTVALUELOOKUP>(insertTemplate, _ClzTransaction).ToString();
                        }
                        break;

                    // Turns free text into a role code under the new information type.
                    case ChangeCases.AddtoRoleLookup:

                        // Looks for an existing role using the row's text and the new code.
                        ROLELOOKUP? role = GetRoleByDescCodes(dataItem.VALUE, newinfoTypeCode);

                        // A new role is only created when there is text to describe it. An empty
                        // VALUE with no matching role leaves the row value unchanged.
                        if (role is null && !string.IsNullOrEmpty(dataItem.VALUE))
                        {
                            // The new role gets a fresh UniqueID code, is marked non-standard
                            // (STANDARD 0) and is stamped with the current UTC time.
                            role = new ROLELOOKUP()
                            {
                                ROLECODE = UniqueID.NewID(),
                                ROLEDESCRIPTOR = dataItem.VALUE ?? string.Empty,
                                INFOTYPECODE = newinfoTypeCode,
                                STANDARD = 0,
                                UPDATEDDATE = DateTime.Now.ToUniversalTime()
                            };

                            // The role is inserted before its code is copied into the row, so the
                            // row never points at a role that was not saved.
                            _ClzConnection.Insert<ROLELOOKUP>(role, _ClzTransaction);
                            
                            // The row now stores the role code, not the original text.
                            dataItem.VALUE = role.ROLECODE.ToString();
                        }
                        else if (role is not null)
                        {
                            // An existing role's code replaces the text.
                            dataItem.VALUE = role.ROLECODE.ToString();
                        }

                        break;
                }

                // Every matched row is saved, including the NoValueChange and Unhandled cases,
                // where only INFOTYPECODE changed.
                _ClzConnection.Update<DOCUMENTDETAILSCONTENT>(dataItem, _ClzTransaction);
            }
        }

        /// <summary>
        /// Returns the first SOURCEFIELDCONTENT row for the source and information type, or null
        /// when there is none. Any further matches are ignored.
        /// </summary>
        private SOURCEFIELDCONTENT? GetSourceFieldContent(long sourceID, long infoTypeCode)
        {
            // The result is copied to a list so it can be checked for null and indexed.
            List<SOURCEFIELDCONTENT> records = _ClzConnection.GetList<SOURCEFIELDCONTENT>("where SOURCEID = @srcID AND INFOTYPECODE = @itc", new{ srcID = sourceID, itc = infoTypeCode })?.ToList();

            return records is not null && records.Count() > 0 ? records[0] : null;
        }

        /// <summary>
        /// Moves the URL, article title and file or collection name from separate source field rows
        /// into columns on each SOURCE, and deletes each field row it moves.
        /// </summary>
        public void UpdateSourceFields96()
        {
            // All sources are loaded first, and each one is then written back on its own.
            List<SOURCE> sourceList = GetAllRecords<SOURCE>().ToList();

            foreach (SOURCE source in sourceList)
            {
                long sID = source.SOURCEID.GetValueOrDefault();

                // Sources with a missing or zero id are skipped, because their field rows cannot
                // be looked up.
                if (sID > 0)
                {
                    SOURCEFIELDCONTENT? urlField = GetSourceFieldContent(sID, Constants.SOURCE_SRCURL_INFOTYPECODE);

                    if (urlField is not null)
                    {
                        // The column is set from the field's value, and the field row is then
                        // deleted so the value is held in only one place.
                        source.URL = urlField.FIELDVALUE.ToString();
                        DeleteRecord<SOURCEFIELDCONTENT>(urlField.FIELDID.GetValueOrDefault());
                    }

                    // Each field is moved on its own, so a source can gain some columns and not
                    // others.
                    SOURCEFIELDCONTENT? articleTitleField = GetSourceFieldContent(sID, Constants.SOURCE_ARTICLETITLE_INFOTYPECODE);

                    if (articleTitleField is not null)
                    {
                        source.ARTICLETITLE = articleTitleField.FIELDVALUE.ToString();
                        DeleteRecord<SOURCEFIELDCONTENT>(articleTitleField.FIELDID.GetValueOrDefault());
                    }

                    // The file-or-collection-name field fills the COLLECTIONNAME column.
                    SOURCEFIELDCONTENT? collectionNameField = GetSourceFieldContent(sID, Constants.SOURCE_FILEORCOLLECTIONNAME_INFOTYPECODE);  

                    if (collectionNameField is not null)
                    {
                        source.COLLECTIONNAME = collectionNameField.FIELDVALUE.ToString();
                        DeleteRecord<SOURCEFIELDCONTENT>(collectionNameField.FIELDID.GetValueOrDefault());
                    }

                    // The source is saved even when none of the three fields was found.
                    UpdateRecord<SOURCE>(source);
                }
            }
        }

        // Find all SUBJECTBEFORE103 where:
        // - ENTITYTYPEID is null or zero
        // - SUBJECTTYPE is not one
        // - ENTITYTYPE is not null nor an empty string
        // then use SUBJECTTYPE to determine the INFOTYPECODE and update
        //  - ENTITYTYPEID = (Indexed Value of ENTITYTYPE from that INFOTYPECODE ListValueLookup table set)
        public void UpdateSubjectFields103()
        {
            // The query applies the filters listed above. The database does all of the selection.
            foreach (SUBJECTBEFORE103 subject in _ClzConnection.GetList<SUBJECTBEFORE103>("where (ENTITYTYPEID = 0 OR ENTITYTYPEID IS NULL) AND (SUBJECTTYPE <> 1) AND (ENTITYTYPE IS NOT NULL AND ENTITYTYPE <> '')"))
            {
                // This repeats the ENTITYTYPE check from the query before the value is used as
                // lookup text.
                if (!string.IsNullOrEmpty(subject.ENTITYTYPE))
                {
                    // 0 means the subject type has no matching entity-type list.
                    long infotypecode = 0;

                    // Maps the subject type to the list-lookup code that holds its entity types.
                    // For example, a Ship subject uses SUBJ_SHIPTYPE_INFOTYPECODE.
                    switch (subject.SUBJECTTYPE)
                    {
                        // Business subjects use the business-type list.
                        case (int)ESubjectType.Business:
                            infotypecode = Constants.SUBJ_BUSINESSTYPE_INFOTYPECODE;
                            break;
                        // Building subjects use the building-type list.
                        case (int)ESubjectType.Building:
                            infotypecode = Constants.SUBJ_BUILDINGTYPE_INFOTYPECODE;
                            break;
                        // Ship subjects use the ship-type list.
                        case (int)ESubjectType.Ship:
                            infotypecode = Constants.SUBJ_SHIPTYPE_INFOTYPECODE;
                            break;
                        // Artifact subjects use the artifact-type list.
                        case (int)ESubjectType.Artifact:
                            infotypecode = Constants.SUBJ_ARTIFACTTYPE_INFOTYPECODE;
                            break;
                    }

                    // Subjects of any other type keep infotypecode at 0 and are left unchanged.
                    if (infotypecode > 0)
                    {
                        // Looks for a list entry whose text equals ENTITYTYPE under the chosen
                        // code.
                        LISTVALUELOOKUP? lvl = GetListValueByValueandTypeCode(subject.ENTITYTYPE, infotypecode);

                        // The text is non-empty here, so a new entry is created whenever none is
                        // found.
                        if (lvl is null && !string.IsNullOrEmpty(subject.ENTITYTYPE))
                        {
                            lvl = new LISTVALUELOOKUP { VALUE = subject.ENTITYTYPE, INFOTYPECODE = infotypecode };
                            // The key returned by InsertRecord becomes the subject's ENTITYTYPEID.
                            // For example, "Schooner" with no entry yet gets a new key.
                            subject.ENTITYTYPEID = InsertRecord<LISTVALUELOOKUP>(lvl);
                        }
                        else
                        {
                            // An existing entry's key is reused, so subjects with the same type
                            // text share one entry.
                            subject.ENTITYTYPEID = lvl.LISTVALUEID;
                        }

                        // The subject is saved with its new ENTITYTYPEID.
                        UpdateRecord<SUBJECTBEFORE103>(subject);
                    }
                }
            }
        }

        /// <summary>
        /// Moves the media type id and the source location from source field rows into columns on
        /// each SOURCE.
        /// </summary>
        public void UpdateSourceFields99()
        {
            List<SOURCE> sourceList = GetAllRecords<SOURCE>().ToList();

            foreach (SOURCE source in sourceList)
            {
                // Sources without a positive id are skipped.
                long sID = source.SOURCEID.GetValueOrDefault();

                if (sID > 0)
                {
                    // The media type is stored as text in the field row and must parse as a
                    // number.
                    SOURCEFIELDCONTENT sfc = GetSourceFieldContent(sID, Constants.SOURCE_MEDIATYPEID_INFOTYPECODE);

                    if(sfc != null)
                    {
                        // An empty media type value clears MEDIATYPEID and keeps the field row.
                        if(!string.IsNullOrEmpty(sfc.FIELDVALUE.ToString()))
                        {
                            // Only a value that parses is moved, and only then is its field row
                            // deleted.
                            if(long.TryParse(sfc.FIELDVALUE.ToString(), out long mediaTypeID))
                            {
                                source.MEDIATYPEID = mediaTypeID;
                                DeleteRecord<SOURCEFIELDCONTENT>(sfc.FIELDID.GetValueOrDefault());
                            }
                            else
                            {
                                // A value that does not parse clears MEDIATYPEID, but its field
                                // row stays in place.
                                source.MEDIATYPEID = null;
                            }
                        }
                        else
                        {
                            // An empty value also clears MEDIATYPEID.
                            source.MEDIATYPEID = null;
                        }
                    }  

                    // The source location is moved as plain text, without any check.
                    SOURCEFIELDCONTENT sourceLocationField = GetSourceFieldContent(sID, Constants.SOURCE_SOURCELOCATION_INFOTYPECODE);

                    if (sourceLocationField != null)
                    {
                        // The text is copied to SOURCELOCATION.
                        source.SOURCELOCATION = sourceLocationField.FIELDVALUE.ToString();
                        // The field row is deleted after its text is copied.
                        DeleteRecord<SOURCEFIELDCONTENT>(sourceLocationField.FIELDID.GetValueOrDefault());
                    }

                    // Every source with a positive id is saved, whether or not a field was found.
                    UpdateRecord<SOURCE>(source);
                }
            }
        }

        // This updates all existing Document records with SubEvent value and removes the common element.
        public void UpdateSubEventID()
        {
            // Only common content rows under this sub-event code are migrated.
            long infotype = Constants.DOC_SUBEVENTID_INFOTYPECODE;

            // GetList is given the sub-event code as a parameter.
            IEnumerable<DOCUMENTCOMMONCONTENT>? list = _ClzConnection.GetList<DOCUMENTCOMMONCONTENT>("where INFOTYPECODE = @itc", new { itc = infotype});
            
            // A null result means there is nothing to migrate.
            if(list != null)
            {
                // Each common content row is handled on its own.
                foreach (DOCUMENTCOMMONCONTENT commonObject in list)
                {
                    // Loads the document that owns the common content row.
                    DOCUMENT? document = _ClzConnection.Get<DOCUMENT?>(commonObject.DOCUMENTID.GetValueOrDefault());

                    // Rows with an empty value, or whose document cannot be loaded, are left in
                    // place.
                    if (document is not null && !string.IsNullOrEmpty(commonObject.VALUE))
                    {
                        // Only numeric values are moved. Rows that do not parse are kept, so
                        // nothing is lost.
                        if (long.TryParse(commonObject.VALUE, out var value))
                        {
                            // The parsed number is copied into SUBEVENTID.
                            document.SUBEVENTID = value;
                            // The document is saved before the common row is deleted, so the value
                            // always exists in at least one place.
                            _ClzConnection.Update<DOCUMENT>(document); 

                            // The common content row is then removed.
                            _ClzConnection.Delete<DOCUMENTCOMMONCONTENT>(commonObject);
                        }
                    }
                }
            }
        }

        // This updates all existing Document records with SubEvent value and removes the common element.
        public void ConvertDeedTypeToSubEventID()
        {
            // This updates the SubEventID (formerly called Deed Type)
            long infotype = 258009893692693878L;

            // Follows the same steps as UpdateSubEventID, but selects common content by this fixed
            // code.
            IEnumerable<DOCUMENTCOMMONCONTENT>? list = _ClzConnection.GetList<DOCUMENTCOMMONCONTENT>("where INFOTYPECODE = @itc", new { itc = infotype });

            // A null result means there is nothing to migrate.
            if (list != null)
            {
                // Each common content row is handled on its own.
                foreach (DOCUMENTCOMMONCONTENT commonObject in list)
                {
                    // Loads the document that owns the common content row.
                    DOCUMENT? document = _ClzConnection.Get<DOCUMENT?>(commonObject.DOCUMENTID.GetValueOrDefault());

                    // Empty values and rows with no matching document are skipped and kept.
                    if (document is not null && !string.IsNullOrEmpty(commonObject.VALUE))
                    {
                        // Only values that parse as a number are moved.
                        if (long.TryParse(commonObject.VALUE, out var value))
                        {
                            // The parsed number becomes the document's SUBEVENTID.
                            document.SUBEVENTID = value;
                            // The document is saved before its common row is deleted.
                            _ClzConnection.Update<DOCUMENT>(document);

                            // The common content row is removed once its value has moved.
                            _ClzConnection.Delete<DOCUMENTCOMMONCONTENT>(commonObject);
                        }
                    }
                }
            }
        }

        // infoType of 50922524721152629L = Venue1, 50922524714527011L = Venue2
        public void UpdateCommonVenueContent(long oldInfoType, long newInfoType, long templatecode)
        {
            // Is this in a DOCUMENTCOMMONCONTENT set?
            List<INFORMATIONDESCRIPTOR>? infoDescList = _ClzConnection.GetList<INFORMATIONDESCRIPTOR>("where INFOTYPECODE = @itc AND ISDETAIL = 0 AND TEMPLATECODE = @tmc", new { itc = newInfoType, tmc = templatecode }).ToList();

            // Descriptors are selected by the new code, the template and ISDETAIL 0. Content under
            // each descriptor is then selected by the old code.
            if (infoDescList != null)
            {
                // Each selected descriptor is handled on its own.
                foreach (INFORMATIONDESCRIPTOR desc in infoDescList)
                {
                    // Finds the common content rows that still carry the old code for this
                    // descriptor.
                    List<DOCUMENTCOMMONCONTENT>? dataItemList = _ClzConnection.GetList<DOCUMENTCOMMONCONTENT>("where INFOTYPECODE = @itc AND INFODESCCODE = @idc", new { itc = oldInfoType, idc = desc.INFODESCCODE }).ToList();

                    // Each matching common row is handled below.
                    if (dataItemList != null)
                    {
                        // Each common row is handled on its own.
                        foreach (DOCUMENTCOMMONCONTENT commonObject in dataItemList)
                        {
                            // Loads the document whose venue column will receive the key.
                            DOCUMENT? document = _ClzConnection.Get<DOCUMENT?>(commonObject.DOCUMENTID.GetValueOrDefault());

                            // The stored value is expected to be a list-lookup key.
                            string value = commonObject.VALUE;

                            // Rows with an empty value skip the conversion but are still deleted
                            // below.
                            if (!string.IsNullOrEmpty(value))
                            {
                                // -1 marks a value that has not been parsed yet.
                                long lvlKey = -1;

                                // A value that does not parse stops the migration.
                                if (!long.TryParse(value, out lvlKey))
                                {
                                    // This is raised for a non-numeric VALUE.
                                    throw new Exception("DOCUMENTCOMMONCONTENT value could not be parsed.");
                                }

                                // Uses the same reference count as the detail-row migration, over
                                // both content tables, under the old code.
                                int howmanyUsed = 0;

                                // Only non-negative keys are counted.
                                if (lvlKey > -1)
                                {
                                    // Count DOCUMENTCOMMONCONTNENT
                                    List<DOCUMENTDETAILSCONTENT>? matchingETDDetails = _ClzConnection.GetList<DOCUMENTDETAILSCONTENT>("where INFOTYPECODE = @itc AND VALUE = @val", new { itc = oldInfoType.ToString(), val = lvlKey.ToString() })?.ToList();

                                    // The number of detail rows using this key is added.
                                    if (matchingETDDetails != null) howmanyUsed += matchingETDDetails.Count;

                                    // Common rows using this key are counted as well, including
                                    // the current one.
                                    List<DOCUMENTCOMMONCONTENT>? matchingETDCommons = _ClzConnection.GetList<DOCUMENTCOMMONCONTENT>("where INFOTYPECODE = @itc AND VALUE = @val", new { itc = oldInfoType.ToString(), val = lvlKey.ToString() })?.ToList();

                                    // The number of common rows using this key is added.
                                    if (matchingETDCommons != null) howmanyUsed += matchingETDCommons.Count;
                                }

                                // Receives the lookup key that the document will store.
                                long newValue = 0;

                                // No references at all stops the migration.
                                if (howmanyUsed == 0)
                                {
                                    // This is raised when neither table references the key.
                                    throw new Exception("Null set of DOCUMENTDETAILSCONTENT usage of current lookup value.");
                                }
                                else if (howmanyUsed == 1)
                                {
                                    // If the only use is in this DOCUMENTDETAILSCONTENT, just change the ITC of this value
                                    LISTVALUELOOKUP? updateItem = _ClzConnection.Get<LISTVALUELOOKUP?>(lvlKey, _ClzTransaction);

                                    // With a single user, the entry is moved to the new code and
                                    // keeps its key.
                                    updateItem.INFOTYPECODE = newInfoType;

                                    // The key of the moved entry is kept for the document.
                                    newValue = updateItem.LISTVALUEID.GetValueOrDefault();

                                    // The entry is updated in place inside the transaction.
                                    _ClzConnection.Update<LISTVALUELOOKUP>(updateItem, _ClzTransaction);
                                }
                                else
                                {
                                    // Add a new ListValueLookup with the new ITC and set the DOCUMENTDETAILSCONTENT value to the new value
                                    LISTVALUELOOKUP? updateItem = _ClzConnection.Get<LISTVALUELOOKUP?>(lvlKey, _ClzTransaction);

                                    // With several users, a copy under the new code is used
                                    // instead.
                                    updateItem.INFOTYPECODE = newInfoType;
                                    // The key is cleared so the copy is inserted as a new row.
                                    updateItem.LISTVALUEID = null;

                                    // But, does the new update value already exist, then just use that;
                                    LISTVALUELOOKUP? exists = _ClzConnection.GetList<LISTVALUELOOKUP>("where INFOTYPECODE = @newITC AND VALUE = @val", new { newITC = newInfoType.ToString(), val = updateItem.VALUE }).FirstOrDefault();

                                    // An entry that already holds the same text under the new code
                                    // is reused.
                                    if (exists != null)
                                    {
                                        // The existing entry's key is used.
                                        newValue = exists.LISTVALUEID.GetValueOrDefault();
                                    }
                                    else
                                    {
                                        // Otherwise the copy is inserted and its returned key is
                                        // used, with 0 if Insert gives no key.
                                        newValue = _ClzConnection.Insert<LISTVALUELOOKUP>(updateItem, _ClzTransaction).GetValueOrDefault();
                                    }
                                }

                                // The new code decides which venue column receives the key. Any
                                // other code leaves both columns unchanged.
                                if(newInfoType == Constants.SUBJ_DOC_NAMECHURCH_INFOTYPECODE)
                                {
                                    // The church-name code fills VENUENAME1ID.
                                    document.VENUENAME1ID = newValue;
                                }
                                else if (newInfoType == Constants.SUBJ_DOC_NAMEBURIALPLACE_INFOTYPECODE)
                                {
                                    // The burial-place code fills VENUENAME2ID.
                                    document.VENUENAME2ID = newValue;
                                }

                                // The document is saved inside the transaction.
                                _ClzConnection.Update<DOCUMENT>(document, _ClzTransaction);
                            };

                            // Every selected common row is deleted, including rows with an empty
                            // value.
                            _ClzConnection.Delete<DOCUMENTCOMMONCONTENT>(commonObject, _ClzTransaction);
                        }
                    }
                }
            }
        }

        // infoType of 50922524721152629L = Venue1, 50922524714527011L = Venue2
        public void UpdateCommonVenueContent(long InfoType, long templatecode)
        {
            // Is this in a DOCUMENTCOMMONCONTENT set?
            List<INFORMATIONDESCRIPTOR>? infoDescList = _ClzConnection.GetList<INFORMATIONDESCRIPTOR>("where INFOTYPECODE = @itc AND ISDETAIL = 0 AND TEMPLATECODE = @tmc",  new { itc = InfoType, tmc = templatecode }).ToList();

            // Same selection as the overload above, but one code selects both descriptors and
            // content, and the value is used as a key without being retyped.
            if (infoDescList != null)
            {
                // Each descriptor is handled on its own.
                foreach (INFORMATIONDESCRIPTOR desc in infoDescList)
                {
                    // Finds the common content rows for this descriptor under the same code.
                    List<DOCUMENTCOMMONCONTENT>? dataItemList = _ClzConnection.GetList<DOCUMENTCOMMONCONTENT>("where INFOTYPECODE = @itc AND INFODESCCODE = @idc", new { itc = InfoType, idc = desc.INFODESCCODE }).ToList();

                    // Each matching common row is handled below.
                    if (dataItemList != null)
                    {
                        // Each common row is handled on its own.
                        foreach (DOCUMENTCOMMONCONTENT commonObject in dataItemList)
                        {
                            // Loads the document that will receive the venue key.
                            DOCUMENT? document = _ClzConnection.Get<DOCUMENT?>(commonObject.DOCUMENTID.GetValueOrDefault());

                            // The value is expected to be a list-lookup key already.
                            string value = commonObject.VALUE;

                            // Empty values skip the copy, but the row is still deleted.
                            if (!string.IsNullOrEmpty(value))
                            {
                                // -1 marks a value that has not been parsed yet.
                                long lvlKey = -1;

                                // A non-numeric value stops the migration.
                                if (!long.TryParse(value, out lvlKey))
                                {
                                    // This is raised for a VALUE that does not parse.
                                    throw new Exception("DOCUMENTCOMMONCONTENT value could not be parsed.");
                                }
                                
                                // The parsed key is copied directly. No lookup entry is changed or
                                // counted.
                                if (InfoType == Constants.SUBJ_DOC_NAMECHURCH_INFOTYPECODE)
                                {
                                    // The church-name code fills VENUENAME1ID.
                                    document.VENUENAME1ID = lvlKey;
                                }
                                else if (InfoType == Constants.SUBJ_DOC_NAMEBURIALPLACE_INFOTYPECODE)
                                {
                                    // The burial-place code fills VENUENAME2ID.
                                    document.VENUENAME2ID = lvlKey;
                                }

                                // The document is saved inside the transaction.
                                _ClzConnection.Update<DOCUMENT>(document, _ClzTransaction);
                            };

                            // Each selected common row is removed after it has been handled.
                            _ClzConnection.Delete<DOCUMENTCOMMONCONTENT>(commonObject, _ClzTransaction);
                        }
                    }
                }
            }
        }
    }
}
