using System;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Box
{
    /// <summary>
    /// Base class to provide a number of internal base methods.
    /// </summary>
    [Serializable, System.Runtime.Serialization.DataContract]
    public class BoxItembase : IBoxComponent
    {
        /// <summary>
        /// Parameterless so DataContract and Serializable types deriving from it can be created
        /// empty.
        /// </summary>
        public BoxItembase() { }

        #region ICloudComponent

        protected object Parent
        {
            get;
            set;
        }

        object ICloudComponent.Parent
        {
            get
            {
                return Parent;
            }
            set
            {
                // Setting Parent through the interface also runs Init, so subclasses can build
                // child state once the parent is known.
                Parent = value;

                // execute logic in set_Parent
                SetParent();
            }
        }

        /// <summary>
        /// logic to execute after the Parent property is set
        /// </summary>
        private void SetParent()
        {
            Init();
        }

        #endregion

        #region Utility

        /// <summary>
        /// Returns the root asset node
        /// </summary>
        protected BoxDrive Box
        {
            get
            {
                // Climbs the Parent chain until it finds a BoxDrive; every parent on the way must
                // implement ICloudComponent or the cast throws. Returns null when there is none.
                for (object p = Parent; p != null; p = ((ICloudComponent)p).Parent)
                {
                    if (p is BoxDrive)
                    {
                        return (BoxDrive)p;
                    }
                }

                return null;
            }
        }

        BoxDrive IBoxComponent.Box
        {
            get
            {
                return Box;
            }
        }


        protected virtual void Init() { }

        void ICloudInitSupport.Init()
        {
            Init();
        }

        #endregion
    }
}
