using System;
using System.Collections.ObjectModel;
using System.Linq;
using BRIRENEX.Cloud.MyCloudData.FieldValues;

namespace BRIRENEX.Cloud.MyCloudData.MetaData
{
    /// <summary>
    /// A collection of MyCloudDataFieldMetaData.
    /// </summary>
    public class MyCloudDataFieldMetaDataCollection : Collection<MyCloudDataFieldMetaData>
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="MyCloudDataFieldMetaDataCollection"/> class.
        /// </summary>
        /// <param name="tableId">The table identifier.</param>
        internal MyCloudDataFieldMetaDataCollection(int tableId)
        {
            TableId = tableId;
        }

        public int TableId { get; private set; }

        /// <summary>
        /// Gets the field.
        /// </summary>
        /// <param name="fieldName">Name of the field.</param>
        /// <returns></returns>
        public MyCloudDataFieldMetaData GetField(string fieldName)
        {
            // Names compare case-insensitively; the first match wins.
            return this.FirstOrDefault(i => string.Equals(i.FieldName, fieldName, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Checks for the existing of a MyCloudDataFieldMetaData with the specified fieldName.
        /// </summary>
        /// <param name="fieldName">Name of the field.</param>
        /// <returns></returns>
        public bool ContainsField(string fieldName)
        {
            return this.Any(i => string.Equals(i.FieldName, fieldName, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Adds a new MyCloudDataFieldMetaData.
        /// </summary>
        /// <param name="fieldName">Name of the field.</param>
        /// <param name="dataType">Type of the data.</param>
        /// <param name="size">The size.</param>
        /// <returns></returns>
        /// <exception cref="System.ArgumentException">There is already a field with the name;fieldName</exception>
        public MyCloudDataFieldMetaData AddField(string fieldName, MyCloudDataFieldDataType dataType, int? size = null)
        {
            // The duplicate check is case-insensitive, so "Email" and "email" count as the same
            // field.
            if (ContainsField(fieldName))
            {
                throw new ArgumentException(string.Format("there is already a field with the name: {0}", fieldName), "fieldName");
            }

            Add(new MyCloudDataFieldMetaData(TableId, fieldName, dataType, size));
            // Looked up again rather than returning the new object; because names are unique, this
            // finds the item just added.
            return GetField(fieldName);
        }

        /// <summary>
        /// Adds or updates a new MyCloudDataFieldMetaData.
        /// </summary>
        /// <param name="fieldName">Name of the field.</param>
        /// <param name="dataType">Type of the data.</param>
        /// <param name="size">The size.</param>
        /// <returns></returns>
        public MyCloudDataFieldMetaData AddOrUpdateField(string fieldName, MyCloudDataFieldDataType dataType, int? size = null)
        {
            // An existing item keeps its other settings; only the type and size are replaced.
            var item = GetField(fieldName);
            if (ContainsField(fieldName))
            {
                item.DataType = dataType;
                // A null size clears any earlier length.
                item.MaxSize = size;
            }
            else
            {
                AddField(fieldName, dataType, size);
            }
            return GetField(fieldName);
        }
    }
}
