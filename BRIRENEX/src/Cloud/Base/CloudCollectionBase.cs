/*
 * A list base class whose parameterless Add and Insert build each new element through a shared
 * CloudActivator, then link the element back to the list as its parent when it is an
 * ICloudComponent.
 */
namespace BRIRENEX.Cloud.Base
{
    using System.Collections.Generic;

    public abstract class CloudCollectionBase<T> : List<T>, ICloudLoadInfo where T : class
    {
        /// <summary>
        /// Explicit ICloudLoadInfo access forwards to the protected virtual property, so derived
        /// lists can override how the flag is stored.
        /// </summary>
        bool ICloudLoadInfo.LoadedFromServer
        {
            get { return LoadedFromServer; }
            set { LoadedFromServer = value; }
        }

        protected virtual bool LoadedFromServer { get; set; }


        public T Add()
        {
            T item = _cloudActivator.GetInstance();
            base.Add(item);
            if (item is ICloudComponent)
            {
                ((ICloudComponent)item).Parent = this;
            }
            return item;
        }

        public T Insert(int index)
        {
            T item = _cloudActivator.GetInstance();
            base.Insert(index, item);
            if (item is ICloudComponent)
            {
                ((ICloudComponent)item).Parent = this;
            }
            return item;
        }


        protected readonly CloudActivator<T> _cloudActivator = new CloudActivator<T>();

    }
}
