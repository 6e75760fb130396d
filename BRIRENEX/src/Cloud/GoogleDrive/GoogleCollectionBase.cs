/*
 * An abstract typed collection of Google Drive items that links into a chain of parents. Setting
 * Parent stores the value and then runs the SetParent hook. The GoogleDrive lookup climbs that
 * chain.
 */
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.GoogleDrive
{
    /// <summary>
    /// Representa uma coleção tipada de Itens do Google Drive.
    /// </summary>
    public abstract class GoogleCollectionBase<T> : CloudCollectionBase<T>, IGoogleComponent, ICloudComponent where T : GoogleItemBase
    {
        #region ICloudComponent Members

        private object _parent;
        protected object Parent
        {
            get { return _parent; }
            set
            {
                _parent = value;
                // This runs after the field is assigned, so overrides already see the new parent.
                SetParent();
            }
        }

        object ICloudComponent.Parent
        {
            get
            {
                return Parent;
            }
            set
            {
                Parent = value;
            }
        }

        #endregion

        #region IGoogleComponent Members

        GoogleDrive IGoogleComponent.GoogleDrive
        {
            get
            {
                var currentParent = Parent;
                while (currentParent != default(object))
                {
                    if (currentParent is GoogleDrive)
                        return (GoogleDrive)currentParent;

                    // Each ancestor that is not a GoogleDrive must implement IGoogleComponent, or
                    // this cast throws. A null parent ends the walk and yields null.
                    currentParent = ((IGoogleComponent)currentParent).Parent;
                }
                return default(GoogleDrive);
            }
        }
        #endregion

        public virtual void SetParent()
        {

        }

    }
}
