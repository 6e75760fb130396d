/*
 * Sort key for one field, with its conversion to the service's model: Ascending becomes ASC and
 * Descending becomes DESC, and any other enum value throws ArgumentOutOfRangeException.
 */
using System;
using System.Collections.ObjectModel;
using BRIRENEX.Cloud.MyCloudData.Entities.Enumerations;
using BRIRENEX.Cloud.MyCloudData.ServiceModel.Entities;

namespace BRIRENEX.Cloud.MyCloudData.Entities
{
    public class MyCloudDataEntitySortDirection
    {
        public MyCloudDataEntitySortDirection(string fieldName, SortOrder sortOrder)
        {
            FieldName = fieldName;
            SortOrder = sortOrder;
        }

        public string FieldName { get; private set; }

        public SortOrder SortOrder { get; private set; }

        public static explicit operator EntitySortDirectionModel(MyCloudDataEntitySortDirection source)
        {
            var target = new EntitySortDirectionModel
                             {
                                 FieldName = source.FieldName
                             };

            switch (source.SortOrder)
            {
                case SortOrder.Ascending:
                    target.SortOrder = "ASC";
                    break;
                case SortOrder.Descending:
                    target.SortOrder = "DESC";
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }

            return target;
        }
    }

    /// <summary>
    /// Can be assigned to MyCloudDataEntityQuery.Sorting, where its items are converted in list
    /// order.
    /// </summary>
    public class MyCloudDataEntitySortDirectionCollection : Collection<MyCloudDataEntitySortDirection>
    {
        public void Add(string fieldName, SortOrder sortOrder)
        {
            Add(new MyCloudDataEntitySortDirection(fieldName, sortOrder));
        }
    }
}
