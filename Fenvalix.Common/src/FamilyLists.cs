/*
 * A bindable list of Family objects, built on the same pattern one level above Family. The
 * CollectionBase hooks set or clear each family's Parent and raise ListChanged. When a member of a
 * family changes, Family calls FamilyChanged, and this list reports that family as an ItemChanged
 * row. Sorting and searching members throw NotSupportedException.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;

namespace Fenvalix.Common
{
    public class FamilyLists : System.Collections.CollectionBase, IBindingList, IList, ICollection, IEnumerable
    {
        /// <summary>
        /// Shared Reset argument, raised after every Clear.
        /// </summary>
        private ListChangedEventArgs resetEvent;
        private ListChangedEventHandler onListChanged1;

        public event ListChangedEventHandler ListChanged
        {
            add { onListChanged1 += value; }
            remove { onListChanged1 -= value; }
        }

        public bool AllowEdit { get { return true; } }

        public bool AllowNew { get { return true; } }

        public bool AllowRemove { get { return true; } }

        public bool IsSorted { get { throw new NotSupportedException(); } }

        public Family this[int index] { get { return (Family) List[index]; } set { List[index] = value; } }

        public ListSortDirection SortDirection { get { throw new NotSupportedException(); } }

        public PropertyDescriptor SortProperty { get { throw new NotSupportedException(); } }

        public bool SupportsChangeNotification { get { return true; } }

        public bool SupportsSearching { get { return false; } }

        public bool SupportsSorting { get { return false; } }

        public FamilyLists()
            : base()
        {
            this.resetEvent = new ListChangedEventArgs(ListChangedType.Reset, -1);
        }

        /// <summary>
        /// Setting Parent lets Family.FamilyMemberChanged reach this list; OnInsertComplete sets it
        /// again and raises ItemAdded.
        /// </summary>
        public int Add(Family value)
        {
            value.Parent = this;
            return List.Add(value);
        }

        public void AddIndex(PropertyDescriptor prop)
        {
            throw new NotSupportedException();
        }

        public object AddNew()
        {
            // A new family gets the default name 'Unknown / Unknown [New]' and MRIN -1.
            Family newFamily = new Family();
            newFamily.Parent = this;
            List.Add(newFamily);
            return newFamily;
        }

        public Family AddNew2()
        {
            return (Family) this.AddNew();
        }

        public void ApplySort(PropertyDescriptor prop, ListSortDirection direction)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The index is looked up on every call and is -1 if the family is not in this list.
        /// </summary>
        internal void FamilyChanged(Family member)
        {
            int itemIndex = List.IndexOf(member);
            OnListChanged(new ListChangedEventArgs(ListChangedType.ItemChanged, itemIndex));
        }

        public int Find(PropertyDescriptor prop, object key)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Parents are cleared while the items are still present, because the list is empty
        /// afterwards; OnClearComplete then raises one Reset.
        /// </summary>
        protected override void OnClear()
        {
            foreach (Family eventItem in List)
            {
                eventItem.Parent = null;
            }
        }

        protected override void OnClearComplete()
        {
            base.OnClearComplete();
            OnListChanged(this.resetEvent);
        }

        protected override void OnInsertComplete(int index, object value)
        {
            ((Family)value).Parent = this;
            OnListChanged(new ListChangedEventArgs(ListChangedType.ItemAdded, index));
        }

        protected virtual void OnListChanged(ListChangedEventArgs ev)
        {
            if (this.onListChanged1 != null)
            {
                this.onListChanged1(this, ev);
            }
        }

        protected override void OnRemoveComplete(int index, object value)
        {
            ((Family)value).Parent = null;
            OnListChanged(new ListChangedEventArgs(ListChangedType.ItemDeleted, index));
        }

        /// <summary>
        /// Parent is swapped and an event raised only when a different reference is stored.
        /// </summary>
        protected override void OnSetComplete(int index, object oldValue, object newValue)
        {
            if (oldValue != newValue)
            {
                Family oldItem = (Family)oldValue;
                Family newItem = (Family)newValue;
                oldItem.Parent = null;
                newItem.Parent = this;
                OnListChanged(new ListChangedEventArgs(ListChangedType.ItemAdded, index));
            }
        }

        public void Remove(Family value)
        {
            List.Remove(value);
        }

        public void RemoveIndex(PropertyDescriptor prop)
        {
            throw new NotSupportedException();
        }

        public void RemoveSort()
        {
            throw new NotSupportedException();
        }

    }
}
