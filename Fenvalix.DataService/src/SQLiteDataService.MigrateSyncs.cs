/*
 * Migrates V3 external sync data into V4 storage. Each V3 sync file is first saved as a new
 * external file record, and its V3 id is mapped to the new V4 id in XRefSyncFile. Each V3 sync
 * link is then saved as an external link, and its file id is resolved through that map, so files
 * must be processed before links. Progress is reported through a single conversion task sized to
 * both lists together.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;

namespace Fenvalix.DataService 
{
    /// <summary>
    /// SQLite Data service provides data access layer so that the objects used by presenters are independet of 
    /// data access code.
    /// </summary>
    public partial class SQLiteDataService : IDataService                        
    {
        #region V3 Migration Support

        private void ProcessSyncs(V3Migration v3Data)
        {
            List<v3SyncFile> syncFiles = v3Data.SyncFiles;
            List<v3SyncLink> syncLinks = v3Data.SyncLinks;                   

            // The task total is files plus links, so 3 files and 5 links give 8; currentCount
            // keeps counting across both loops, running 1 to 3 for the files and 4 to 8 for the
            // links.
            BeginConversionTask("Processing external file links...", syncFiles.Count + syncLinks.Count);

            // First, we add external disk files
            int currentCount = 0;
            foreach (var syncFile in syncFiles)
            {
                long migrateSyncId = syncFile.FileID;

                currentCount++;

                EXTERNALSYNCFILEVM esfvm = new(NewExternalFile());
                esfvm.V3FileID = migrateSyncId;
                esfvm.SYNCFILEPATH = syncFile.SyncFilePath;
                esfvm.SYNCFILETYPE = syncFile.SyncFileType;
                esfvm.CREATEDBYID = V4ResearcherID(syncFile.UpdatedBy);
                esfvm.CREATEDDATE = V4UpdateDate(syncFile.UpdateDate);
                esfvm.UPDATEDBYID = V4ResearcherID(syncFile.UpdatedBy);
                esfvm.UPDATEDDATE = V4UpdateDate(syncFile.UpdateDate);

                SaveExternalFile(esfvm);
               
                // The link loop below reads this map to turn each link's V3 file id into the V4
                // SYNCFILEID that SaveExternalFile gave the record.
                XRefSyncFile.Add(migrateSyncId, esfvm.SYNCFILEID);

                EndRowConversion(currentCount);

                // If there is only one external sync, we'll make it the primary external id.
                if (syncFiles.Count == 1)
                {
                    SetPrimaryExternalID(esfvm.SYNCFILEID);
                }
            }

            // Now, we create sync links for the attachments attached to external files
            foreach (var syncLink in syncLinks)
            {
                currentCount++;

                EXTERNALSYNCVM esvm = new (NewExternalLink());               
                esvm.SYNCFILEID = XRefSyncFile[syncLink.SyncFileID];
                // A null or empty V3 unique id is stored as an empty string, so SYNCUNIQUEID never
                // receives null.
                esvm.SYNCUNIQUEID = !String.IsNullOrEmpty(syncLink.SyncUniqueID) ? syncLink.SyncUniqueID : "";
                esvm.SYNCID1 = syncLink.SyncID;
                esvm.SYNCID2 = syncLink.SyncID2;
                esvm.SYNCID3 = syncLink.SyncID3;
                esvm.SYNCID4 = syncLink.SyncID4;
                esvm.CLOOZID = syncLink.FenvalixID;
                // The link is skipped in three cases: the V3 event type id is not in
                // EventTypesDict, its name is empty, or no V4 event type has that name. A skipped
                // link is not saved and EndRowConversion is not called for it. Otherwise the V3 id
                // in CLOOZID is replaced by the V4 EVENTTYPECODE.
                if (syncLink.FenvalixRecType == 4) // Event Type, translate V3 to V4 EventTypeCode
                {
                    if (!v3Data.EventTypesDict.ContainsKey(syncLink.FenvalixID))
                    {
                        continue;
                    }
                    string eventTypeName = v3Data.EventTypesDict[syncLink.FenvalixID];
                    if (String.IsNullOrEmpty(eventTypeName))
                    {
                        continue;
                    }
                    EVENTTYPELOOKUP eventType = _SQLiteDataAccess.GetEventTypeByName(eventTypeName);
                    if (eventType == null)
                    {
                        continue;
                    }
                    esvm.CLOOZID = eventType.EVENTTYPECODE;
                }
                // The record type is copied as is; only the id is translated for event types.
                esvm.CLOOZRECTYPE = syncLink.FenvalixRecType;
                esvm.CREATEDBYID = V4ResearcherID(syncLink.UpdatedBy);
                esvm.CREATEDDATE = V4UpdateDate(syncLink.UpdateDate);
                esvm.UPDATEDBYID = V4ResearcherID(syncLink.UpdatedBy);
                esvm.UPDATEDDATE = V4UpdateDate(syncLink.UpdateDate);

                SaveSyncLink(esvm);

                EndRowConversion(currentCount);
            }


            // The task is closed once, after both loops have finished.
            EndConversionTask();
            ConversionLogMessage($"Conversion of {XRefMedia.Count} external file links completed.", ELogPriority.Information, true);
        }
        #endregion
    }
}
