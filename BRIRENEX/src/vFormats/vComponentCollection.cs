/*
 * A list of sub-components that the serializer can treat as one iterative property.
 * ICloudIterative lets generic code add, remove and clear entries without knowing the element
 * type, and AppendToStringBuilder renders each component in list order.
 */
using System;
using System.Collections.Generic;
using System.Text;
using BRIRENEX.Cloud;

namespace BRIRENEX.vFormats
{
    public class vComponentCollection<TvComponentType> : List<TvComponentType>, ICloudIterative, IvStreamWriter, IvType
        where TvComponentType : vComponentBase
    {
        private readonly CloudActivator<TvComponentType> _cloudActivator = new CloudActivator<TvComponentType>();

        private CloudActivator<TvComponentType> CloudActivator
        {
            get { return _cloudActivator; }
        }

        /// <summary>
        /// Explicit interface members forward to the List methods. Remove casts its argument, so a
        /// non-null object of another type throws InvalidCastException.
        /// </summary>
        object ICloudIterative.Add()
        {
            return Add();
        }

        void ICloudIterative.Remove(object item)
        {
            Remove((TvComponentType)item);
        }

        void ICloudIterative.Clear()
        {
            Clear();
        }

        void ICloudIterative.RemoveAt(int index)
        {
            RemoveAt(index);
        }

        /// <summary>
        /// Adds a subcomponet of Type TvComponentType
        /// </summary>
        public TvComponentType Add()
        {
            // New components come from CloudActivator and are appended before being returned, so
            // the caller fills in an item that is already in the list.
            TvComponentType tvComponentType = CloudActivator.GetInstance();
            Add(tvComponentType);
            return tvComponentType;
        }

        public void AppendToStringBuilder(StringBuilder sb, vFormatType formatType, int formatVersion)
        {
            for (int i = 0; i < Count; i ++)
            {
                this[i].AppendToStringBuilder(sb, formatType, formatVersion);
            }
        }

        public bool IsComponent()
        {
            return true;
        }

        #region Implementation of IvType

        bool IvType.Required { get; set; }
        bool IvType.FillIfEmpty { get; set; }
        int IvType.Order { get; set; }

        bool IvType.IsIterative
        {
            get { return true; }
        }

        string IvType.Text { get; set; }

        bool IvType.IsMultiLine { get; set; }

        string IvType.PropertyName { get; set; }

        #endregion
    }
}
