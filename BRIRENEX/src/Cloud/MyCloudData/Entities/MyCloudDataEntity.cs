/*
 * In-memory row of one table: field values live in a name-keyed dictionary, and every typed read
 * or write is checked against the table's field metadata from MetaDataCache. An Id of 0 marks an
 * entity not yet stored, which MyCloudDataEntityCollection.Save uses to choose between add and
 * update, and SetValue raises HasChanged so Save knows which stored entities to update.
 */
using System;
using System.Collections.Generic;
using BRIRENEX.Cloud.MyCloudData.Blobs;
using BRIRENEX.Cloud.MyCloudData.FieldValues;
using BRIRENEX.Cloud.MyCloudData.MetaData;
using BRIRENEX.Cloud.MyCloudData.MetaData.MetaDataCache;
using BRIRENEX.Cloud.MyCloudData.ServiceModel.Entities;

namespace BRIRENEX.Cloud.MyCloudData.Entities
{
    public class MyCloudDataEntity : IMyCloudDataEntity
    {
        internal MyCloudDataEntity(int tableId)
        {
            TableId = tableId;
            Id = 0;
            values = new Dictionary<string, object>();
        }

        /// <summary>
        /// Keeps the given dictionary itself, so later SetValue calls write into the caller's
        /// dictionary.
        /// </summary>
        internal MyCloudDataEntity(int tableId, long entityid, IDictionary<string, object> values)
        {
            TableId = tableId;
            Id = entityid;
            this.values = values;
        }

        /// <summary>
        /// Looked up in the cache on every access rather than held in a field.
        /// </summary>
        private MyCloudDataTableMetaData TableMetaData
        {
            get { return MetaDataCache.GetMetaData(TableId); }
        }

        internal readonly IDictionary<string, object> values;
        public int TableId { get; private set; }
        public long Id { get; internal set; }
        public bool HasChanged { get; private set; }

        public MyCloudDataBlob GetBlobField(string fieldName)
        {
            return GetValue<MyCloudDataBlob>(fieldName);
        }

        /// <summary>
        /// Checks run in order: a blank name, the reserved _id in any casing, a field missing from
        /// the metadata, then type compatibility; the value is stored and HasChanged set only after
        /// all of them pass. Setting the same value again still marks the entity as changed.
        /// </summary>
        public void SetValue<T>(string fieldName, T value)
        {
            if (string.IsNullOrWhiteSpace(fieldName)) throw new ArgumentException("Please provide a valid fieldName", "fieldName");
            if (string.Equals(fieldName, "_id", StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("You cannot change the ID of an entity", "fieldName");

            MyCloudDataFieldMetaData field = TableMetaData.GetField(fieldName);
            if (field == null) throw new ArgumentException("Field not found in the metadata of this table", "fieldName");
            if (!typeof (T).IsCompatibleWith(field.DataType)) throw new ArgumentException(String.Format("A value of type {0} cannot be assigned to a field of type {1}", typeof(T), field.DataType), "value");

            if (values.ContainsKey(fieldName))
            {
                values[fieldName] = value;
            }
            else
            {
                values.Add(fieldName, value);
            }

            HasChanged = true;
        }

        /// <summary>
        /// After the metadata checks, a missing key or a stored null gives default(T), for example
        /// 0 for int; a stored value that cannot be cast to T is rethrown as Type mismatch, with
        /// the cast error inside.
        /// </summary>
        public T GetValue<T>(string fieldName)
        {
            MyCloudDataFieldMetaData field = TableMetaData.GetField(fieldName);
            if (field == null) throw new ArgumentException("Field not found in the metadata of this table", "fieldName");
            if (!typeof(T).IsCompatibleWith(field.DataType)) throw new ArgumentException(String.Format("A field of type {0} cannot be converted to type {1}", field.DataType, typeof(T)));

            try
            {
                var value = GetValue(fieldName);
                if (value != null)
                    return (T) value;
            }
            catch (Exception ex)
            {
                throw new Exception("Type mismatch", ex);
            }

            return default(T);
        }

        /// <summary>
        /// Untyped read with no metadata check: an unknown field returns null instead of throwing.
        /// </summary>
        public object GetValue(string fieldName)
        {
            if (string.IsNullOrWhiteSpace(fieldName)) throw new ArgumentException("Please provide a valid fieldName", "fieldName");
            return values.ContainsKey(fieldName) ? values[fieldName] : null;
        }
    }
}
