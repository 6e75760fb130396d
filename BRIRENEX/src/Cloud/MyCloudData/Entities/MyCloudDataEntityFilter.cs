/*
 * Describes conditions on entity fields and turns them into the service's filter model. A filter
 * holds a field, a data type, a value and two operators, which default to Equal and And; the
 * explicit conversion renders the value as text according to its data type and maps each operator
 * to a token. MyCloudDataEntityFilterCollection fills in the data type from a field-name table, so
 * callers pass only names, operators and values.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using BRIRENEX.Cloud.MyCloudData.Entities.Enumerations;
using BRIRENEX.Cloud.MyCloudData.FieldValues;
using BRIRENEX.Cloud.MyCloudData.ServiceModel.Entities;

namespace BRIRENEX.Cloud.MyCloudData.Entities
{
    public class MyCloudDataEntityFilter
    {
        /// <summary>
        /// Shorthand for an equality test joined to earlier filters with And.
        /// </summary>
        public MyCloudDataEntityFilter(string fieldName, MyCloudDataFieldDataType dataType, object value)
            : this(fieldName, dataType, value, ComparisonOperator.Equal)
        {}

        public MyCloudDataEntityFilter(string fieldName, MyCloudDataFieldDataType dataType, object value, ComparisonOperator comparisonOperator)
            : this(fieldName, dataType, value, comparisonOperator, LogicalOperator.And)
        {}

        public MyCloudDataEntityFilter(string fieldName, MyCloudDataFieldDataType dataType, object value, ComparisonOperator comparisonOperator, LogicalOperator logicalOperator)
        {
            FieldName = fieldName;
            DataType = dataType;
            Value = value;
            ComparisonOperator = comparisonOperator;
            LogicalOperator = logicalOperator;
        }


        public string FieldName { get; private set; }
        public MyCloudDataFieldDataType DataType { get; private set; }
        public object Value { get; private set; }
        public ComparisonOperator ComparisonOperator { get; private set; }
        public LogicalOperator LogicalOperator { get; private set; }

        /// <summary>
        /// Used by the query conversion for each filter; the value goes through the conversion
        /// provider with DataType, so it reaches the service as text.
        /// </summary>
        public static explicit operator EntityFilterModel(MyCloudDataEntityFilter source)
        {
            var target = new EntityFilterModel
                          {
                              FieldName = source.FieldName,
                              Value = new MyCloudDataFieldValueConversionProvider().ToString(source.DataType, source.Value)
                          };

            // Each comparison maps to a fixed token, for example GreaterOrEqual to >= and
            // StartsWith to STARTSWITH; a value outside the enum throws
            // ArgumentOutOfRangeException.
            switch (source.ComparisonOperator)
            {
                case ComparisonOperator.Equal:
                    target.ComparisonOperator = "=";
                    break;
                case ComparisonOperator.NotEqual:
                    target.ComparisonOperator = "<>";
                    break;
                case ComparisonOperator.Like:
                    target.ComparisonOperator = "LIKE";
                    break;
                case ComparisonOperator.Greater:
                    target.ComparisonOperator = ">";
                    break;
                case ComparisonOperator.GreaterOrEqual:
                    target.ComparisonOperator = ">=";
                    break;
                case ComparisonOperator.Less:
                    target.ComparisonOperator = "<";
                    break;
                case ComparisonOperator.LessOrEqual:
                    target.ComparisonOperator = "<=";
                    break;
                case ComparisonOperator.StartsWith:
                    target.ComparisonOperator = "STARTSWITH";
                    break;
                case ComparisonOperator.EndsWith:
                    target.ComparisonOperator = "ENDSWITH";
                    break;
                case ComparisonOperator.Null:
                    target.ComparisonOperator = "ISNULL";
                    break;
                case ComparisonOperator.NotNull:
                    target.ComparisonOperator = "ISNOTNULL";
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }

            switch (source.LogicalOperator)
            {
                case LogicalOperator.And:
                    target.LogicalOperator = "AND";
                    break;
                case LogicalOperator.Or:
                    target.LogicalOperator = "OR";
                    break;
                // None leaves the model's LogicalOperator unassigned instead of sending a token.
                case LogicalOperator.None:
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }

            return target;
        }
    }

    public class MyCloudDataEntityFilterCollection : Collection<MyCloudDataEntityFilter>
    {
        /// <summary>
        /// Maps each field name to its data type; may be null.
        /// </summary>
        private Dictionary<string, MyCloudDataFieldDataType> _datatypeLookupTable;

        internal MyCloudDataEntityFilterCollection(Dictionary<string, MyCloudDataFieldDataType> datatypeLookupTable)
        {
            _datatypeLookupTable = datatypeLookupTable;
        }

        /// <summary>
        /// With no table, every field is treated as String; with a table, a name missing from it
        /// makes the indexer throw KeyNotFoundException before any filter is added.
        /// </summary>
        private MyCloudDataFieldDataType GetDataType(string fieldName)
        {
            if (_datatypeLookupTable == null)
                return MyCloudDataFieldDataType.String;

            return _datatypeLookupTable[fieldName];
        }

        public void Add(string fieldName, object value)
        {
            Add(new MyCloudDataEntityFilter(fieldName, GetDataType(fieldName), value));
        }

        /// <summary>
        /// Example: with Age mapped to a numeric type, Add("Age", ComparisonOperator.Greater, 30)
        /// gives a filter that converts to field Age, operator &gt; and logical operator AND.
        /// </summary>
        public void Add(string fieldName, ComparisonOperator comparisonOperator, object value)
        {
            Add(new MyCloudDataEntityFilter(fieldName, GetDataType(fieldName), value, comparisonOperator));
        }

        public void Add(string fieldName, ComparisonOperator comparisonOperator, object value, LogicalOperator logicaloperator)
        {
            Add(new MyCloudDataEntityFilter(fieldName, GetDataType(fieldName), value, comparisonOperator, logicaloperator));
        }
    }
}
