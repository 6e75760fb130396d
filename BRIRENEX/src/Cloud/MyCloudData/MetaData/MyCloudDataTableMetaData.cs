namespace BRIRENEX.Cloud.MyCloudData.MetaData
{
    using System.Collections.Generic;
    using System.Linq;
    using BRIRENEX.Cloud.MyCloudData.FieldValues;
    using BRIRENEX.Common.ObjectComparison;
    /// <summary>
    /// Contains meta information about the current database structure.
    /// </summary>
    public class MyCloudDataTableMetaData
    {
        public MyCloudDataTableMetaData(int tableId)
        {
            TableId = tableId;
            Fields = new MyCloudDataFieldMetaDataCollection(tableId);
        }

        public MyCloudDataFieldMetaDataCollection Fields { get; private set; }

        public int TableId { get; private set; }

        /// <summary>
        /// A new dictionary is built on each read. Add throws if two fields share the exact same
        /// name.
        /// </summary>
        public Dictionary<string, MyCloudDataFieldDataType> DataTypeLookupList
        {
            get
            {
                var dictionary = new Dictionary<string, MyCloudDataFieldDataType>();
                foreach (var metaData in Fields)
                {
                    dictionary.Add(metaData.FieldName, metaData.DataType);
                }
                return dictionary;
            }
        }

        /// <summary>
        /// Gets the field.
        /// </summary>
        /// <param name="fieldName">Name of the field.</param>
        /// <returns></returns>
        public MyCloudDataFieldMetaData GetField(string fieldName)
        {
            return Fields.GetField(fieldName);
        }

        /// <summary>
        /// Checks for the existing of a MyCloudDataFieldMetaData with the specified fieldName.
        /// </summary>
        /// <param name="fieldName">Name of the field.</param>
        /// <returns></returns>
        public bool ContainsField(string fieldName)
        {
            return Fields.ContainsField(fieldName);
        }

        /// <summary>
        /// Adds a new MyCloudDataFieldMetaData.
        /// </summary>
        /// <param name="fieldName">Name of the field.</param>
        /// <param name="dataType">Type of the data.</param>
        /// <returns></returns>
        public MyCloudDataFieldMetaData AddField(string fieldName, MyCloudDataFieldDataType dataType, int? fieldSize = null)
        {
            return Fields.AddField(fieldName, dataType, fieldSize);
        }

        /// <summary>
        /// Adds or updates a new MyCloudDataFieldMetaData.
        /// </summary>
        /// <param name="email">The email.</param>
        /// <param name="dataType">Type of the data.</param>
        /// <returns></returns>
        public MyCloudDataFieldMetaData AddOrUpdateField(string email, MyCloudDataFieldDataType dataType, int? fieldSize = null)
        {
            return Fields.AddOrUpdateField(email, dataType, fieldSize);
        }

        /// <summary>
        /// Saves this instance.
        /// </summary>
        public void Save()
        {
            //first we delete any fields that have been removed
            var newFieldCollection = Fields;
            // Reads the stored definition from the service rather than the cache, so the
            // comparison is against what is saved now.
            var previousFieldCollection = MyCloudDataContext.Service.GetTableMetaData(TableId).Fields;
            // Stored fields whose name is no longer any field's original name are deleted. A
            // renamed field keeps its original name, so it is not deleted here.
            foreach(var pmd in previousFieldCollection.Where(pmd=> newFieldCollection.All(nmd=> nmd.OriginalFieldName != pmd.FieldName)))
            {
                MyCloudDataContext.Service.DeleteMetaDataField(TableId, pmd.FieldName);
            }
            // Fields whose current name is not stored yet are added. Here a renamed field's new
            // name also counts as new.
            foreach(var nmd in newFieldCollection.Where(nmd=> previousFieldCollection.All(pmd=> pmd.FieldName != nmd.FieldName)))
            {
                MyCloudDataContext.Service.AddMetaDataField(nmd);
            }
            //now look for any changed fields
            foreach (var newFieldValue in newFieldCollection)
            {
                // Changes are matched by original name, so a renamed field is also sent as an
                // update. These name comparisons are case-sensitive, unlike GetField.
                var previousFieldValue = previousFieldCollection.FirstOrDefault(pmd=>pmd.FieldName == newFieldValue.OriginalFieldName);
                if (previousFieldValue != null && newFieldValue.DetailedCompare(previousFieldValue).Any())
                {
                    MyCloudDataContext.Service.UpdateMetaDataField(newFieldValue);
                }
            }
        }
    }
}
