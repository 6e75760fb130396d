/*
 * Declares the operations of a cloud data store: tables, their field metadata, entities, blob
 * fields, shares and the current user. Tables are addressed by int ids and entities by long ids,
 * so every entity-level call takes both.
 */
using System.Collections.Generic;
using System.IO;
using BRIRENEX.Cloud.MyCloudData.Entities;
using BRIRENEX.Cloud.MyCloudData.MetaData;
using BRIRENEX.Cloud.MyCloudData.Shares;
using BRIRENEX.Cloud.MyCloudData.Tables;
using BRIRENEX.Cloud.MyCloudData.Users;
using BRIRENEX.Cloud.MyCloudData.Blobs;

namespace BRIRENEX.Cloud.MyCloudData
{
    public interface IMyCloudDataService
    {
        MyCloudDataTableCollection GetTables();

		MyCloudDataTable CreateTable(string tableName);

        void DeleteTable(int tableId);

        void UpdateTable(MyCloudDataTable table);

        void TruncateTable(int tableId);

		MyCloudDataTableMetaData GetTableMetaData(int tableId);

		void AddMetaDataField(MyCloudDataFieldMetaData fieldToAdd);

		void DeleteMetaDataField(int tableId, string fieldName);

        void UpdateMetaDataField(MyCloudDataFieldMetaData metaData);

        MyCloudDataEntityQueryResult Query(MyCloudDataEntityQuery query);

        /// <summary>
        /// Returns the new entity's id as a long, the same type DeleteEntities and
        /// UpdateMultipleEntities take.
        /// </summary>
        long AddEntity(MyCloudDataEntity entity);

		void DeleteEntities(int tableId, IEnumerable<long> entityIds);

		void UpdateEntity(MyCloudDataEntity entity);

        /// <summary>
        /// Applies one dictionary of field names to new values to each listed entity;
        /// UpdateAllEntities does the same without an id list.
        /// </summary>
        void UpdateMultipleEntities(int tableId, IEnumerable<long> entityIds, IDictionary<string, object> fieldsToUpdate);

        void UpdateAllEntities(int tableId, IDictionary<string, object> fieldsToUpdate);

		/// <summary>
		/// Blob content moves as a Stream, returned by GetBlob and passed in to SaveBlob, keyed by
		/// table, entity and field name.
		/// </summary>
		Stream GetBlob(int tableId, long entityId, string blobFieldName);

		void SaveBlob(int tableId, long entityId, string blobFieldName, Stream fileStream);

        void SaveShare(int tableId, MyCloudDataTableShare share);

        IEnumerable<MyCloudDataTableShare> GetTableShares(int tableId);

        MyCloudDataUser GetCurrentUser();

        int GetQueryCount(MyCloudDataEntityQuery query);
    }
}
