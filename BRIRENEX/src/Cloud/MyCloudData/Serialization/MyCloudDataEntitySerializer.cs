/*
 * Turns a JSON array of row objects into MyCloudDataEntity instances for one table. Each row's
 * "_ID" property becomes the entity id, and every other property is converted through the value
 * conversion provider using the table's field metadata. Properties with no matching field are
 * dropped, null values are kept as null, and rows without a nonzero parsed id are skipped.
 */
using System.Collections;
using System.Collections.Generic;
using BRIRENEX.Cloud.MyCloudData.Entities;
using BRIRENEX.Cloud.MyCloudData.FieldValues;
using BRIRENEX.Cloud.MyCloudData.MetaData;

namespace BRIRENEX.Cloud.MyCloudData.Serialization
{
    /// <summary>
    /// Handles serialization and deserialization of MyCloudData entities.
    /// </summary>
    public class MyCloudDataEntitySerializer
    {
        public MyCloudDataEntitySerializer()
        {
            // FromString returns null for unparsable values instead of throwing, which Deserialize
            // relies on.
            ValueConversionProvider = new MyCloudDataFieldValueConversionProvider();
        }

        private IMyCloudDataFieldValueConversionProvider ValueConversionProvider
        {
            get;
            set;
        }

        /// <summary>
        /// Deserializes the provided JSON <paramref name="input" />.
        /// </summary>
        /// <param name="tableMetaData">The table meta data.</param>
        /// <param name="input">The input.</param>
        /// <returns></returns>
        public IEnumerable<MyCloudDataEntity> Deserialize(MyCloudDataTableMetaData tableMetaData, string input)
        {
            // The top-level JSON must be an array and each element an object, or the casts here
            // and in the foreach throw InvalidCastException.
            var rawEntities = (ArrayList) JSonDeserializer.Deserialize(input, 5);
            var results = new List<MyCloudDataEntity>();

            foreach (Dictionary<string, object> rawEntity in rawEntities)
            {
                var fields = new Dictionary<string, object>();

                long entityId = 0;
                foreach (var rawField in rawEntity)
                {
                    if (rawField.Key == "_ID")
                    {
                        // A failed parse leaves entityId at 0, so a row whose "_ID" is "abc" is
                        // dropped below. A null "_ID" throws on ToString.
                        long.TryParse(rawField.Value.ToString(), out entityId);
                    }
                    else
                    {
                        if (rawField.Value == null)
                        {
                            // Nulls are stored without consulting metadata, so a null property
                            // keeps its key even when no such field exists.
                            fields.Add(rawField.Key, null);
                        }
                        else
                        {
                            // GetField ignores case, but the stored key keeps the JSON spelling.
                            var fieldMetaData = tableMetaData.GetField(rawField.Key);
                            if (fieldMetaData != null)
                            {
                                // FromString returns null when parsing fails, so a null field can
                                // mean an absent value or an unparsable one.
                                fields.Add(rawField.Key, ValueConversionProvider.FromString(fieldMetaData, rawField.Value));
                            }
                        }
                    }
                }

                // Only 0 is rejected; negative ids are kept.
                if (entityId != 0)
                {
                    results.Add(new MyCloudDataEntity(tableMetaData.TableId, entityId, fields));
                }
            }

            return results;
        }
    }
}
