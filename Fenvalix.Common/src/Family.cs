/*
 * A bindable list of FamilyMember objects that also carries one family's display name, MRIN and
 * existing-family flag. The CollectionBase hooks set or clear each member's Parent as members are
 * inserted, replaced or removed, and raise ListChanged for bound controls. A member change
 * reported through FamilyMemberChanged is passed up to the owning FamilyLists before this list
 * raises its own ItemChanged, so both levels see it. Sorting and searching members throw
 * NotSupportedException.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;

namespace Fenvalix.Common
{
    public class Family : System.Collections.CollectionBase, IBindingList, IList, ICollection, IEnumerable
    {
        /// <summary>
        /// Family-level values kept together in one struct: the display name, MRIN and existing
        /// flag.
        /// </summary>
        public struct FamilyData
        {
            internal String famName;
            internal long MRIN;
            internal bool ExistingFamily;
        }

        /// <summary>
        /// A single Reset argument, reused for every clear and for SetupFamily.
        /// </summary>
        private ListChangedEventArgs resetEvent;
        private ListChangedEventHandler onListChanged1;
        //onListChanged1 is the private backing store of 
        //the event 
        public event ListChangedEventHandler ListChanged
        {
            add { onListChanged1 += value; }
            remove { onListChanged1 -= value; }
        }
        //event triggers when a property is changed
        //this is how changed item's notify all interested 
        //subscribers associated with the overarching List
        //that is implemented within a CollectionBase-derived 
        //type

        private FamilyLists _parent;
        private FamilyData _famdata;

        public bool AllowEdit
        {
            get
            {
                return true;
            }
        }

        public bool AllowNew
        {
            get
            {
                return true;
            }
        }

        public bool AllowRemove
        {
            get
            {
                return true;
            }
        }

        public bool ExistingFamily
        {
            get
            {
                return _famdata.ExistingFamily;
            }

            set
            {
                _famdata.ExistingFamily = value;
            }
        }

        public string FamilyName
        {
            get
            {
                return _famdata.famName;
            }

            set
            {
                _famdata.famName = value;
            }
        }

        public bool IsSorted
        {
            get { throw new NotSupportedException(); }
        }

        /// <summary>
        /// Setting an item goes through List, so OnSetComplete rewires Parent on both the old and
        /// the new member.
        /// </summary>
        public FamilyMember this[int index]
        {
            get
            {
                return (FamilyMember)List[index];
            }

            set
            {
                List[index] = value;
            }
        }

        public long MRIN
        {

            get
            {
                return _famdata.MRIN;
            }

            set
            {
                _famdata.MRIN = value;
            }
        }

        public FamilyLists Parent
        {
            get
            {
                return _parent;
            }
            set
            {
                _parent = value;
            }
        }

        public ListSortDirection SortDirection
        {
            get { throw new NotSupportedException(); }
        }

        public PropertyDescriptor SortProperty
        {
            get { throw new NotSupportedException(); }
        }

        public bool SupportsChangeNotification
        {
            get
            {
                return true;
            }
        }

        public bool SupportsSearching
        {
            get
            {
                return false;
            }
        }

        public bool SupportsSorting
        {
            get
            {
                return false;
            }
        }

        public Family()
            : base()
        {
            // The default family is named 'Unknown / Unknown [New]', because SetFamName turns an
            // MRIN of -1 into 'New'.
            this.resetEvent = new ListChangedEventArgs(ListChangedType.Reset, -1);
            this.SetFamName("Unknown", "Unknown", -1);
            _famdata.MRIN = -1;
            _famdata.ExistingFamily = false;
        }

        public Family(String HSurname, String WSurname, int MRIN)
            :base()
        {
            this.resetEvent = new ListChangedEventArgs(ListChangedType.Reset, -1);
            // SetFamName only builds the display text, so the MRIN is also stored on the next
            // line.
            this.SetFamName(HSurname, WSurname, MRIN);
            _famdata.MRIN = MRIN;
            _famdata.ExistingFamily = false;
        }

        public int Add(FamilyMember value)
        {
            // Parent is set before adding; List.Add then runs OnInsertComplete, which sets it
            // again and raises ItemAdded.
            value.Parent = this;
            return List.Add(value);
        }

        public void AddIndex(PropertyDescriptor prop)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// IBindingList entry point that bound grids call to create a row. The new member is
        /// already attached, and OnInsertComplete raises ItemAdded for it.
        /// </summary>
        public object AddNew()
        {
            FamilyMember newMember = new FamilyMember();
            newMember.Parent = this;
            List.Add(newMember);
            return newMember;
        }

        public FamilyMember AddNew2()
        {
            return (FamilyMember)this.AddNew();
        }

        public void ApplySort(PropertyDescriptor prop, ListSortDirection direction)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The owning list is told first, and then this list raises ItemChanged at the member's
        /// index, which is -1 if the member is not in the list.
        /// </summary>
        internal void FamilyMemberChanged(FamilyMember member)
        {
            int itemIndex = List.IndexOf(member);
            if (_parent != null) _parent.FamilyChanged(this);
            OnListChanged(new ListChangedEventArgs(ListChangedType.ItemChanged, itemIndex));
        }

        public int Find(PropertyDescriptor prop, object key)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Runs before the items are removed, the last point where List still holds them so their
        /// Parent can be cleared; OnClearComplete then raises one Reset.
        /// </summary>
        protected override void OnClear()
        {
            foreach (FamilyMember famitem in List)
            {
                famitem.Parent = null;
            }
        }

        protected override void OnClearComplete()
        {
            base.OnClearComplete();
            OnListChanged(this.resetEvent);
        }

        protected override void OnInsertComplete(int index, object value)
        {
            ((FamilyMember)value).Parent = this;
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
            ((FamilyMember)value).Parent = null;
            OnListChanged(new ListChangedEventArgs(ListChangedType.ItemDeleted, index));
        }

        /// <summary>
        /// Assigning the same reference again changes nothing and raises no event.
        /// </summary>
        protected override void OnSetComplete(int index, object oldValue, object newValue)
        {
            if (oldValue != newValue)
            {
                FamilyMember oldItem = (FamilyMember)oldValue;
                FamilyMember newItem = (FamilyMember)newValue;
                oldItem.Parent = null;
                newItem.Parent = this;
                OnListChanged(new ListChangedEventArgs(ListChangedType.ItemAdded, index));
            }
        }

        public void Remove(FamilyMember value)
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

        /// <summary>
        /// Builds 'husband / wife [MRIN]', using 'Unknown' for a null or empty surname and 'New'
        /// for an MRIN of zero or less; ('Smith', '', 12) gives 'Smith / Unknown [12]'.
        /// </summary>
        public void SetFamName(String HSurname, string WSurname, int MRIN)
        {
            if (string.IsNullOrEmpty(HSurname)) HSurname = "Unknown";
            if (string.IsNullOrEmpty(WSurname)) WSurname = "Unknown";
            string strMRIN = (MRIN > 0) ? MRIN.ToString() : "New";
            _famdata.famName = string.Format("{0} / {1} [{2}]", HSurname, WSurname, strMRIN);
        }

        /// <summary>
        /// Raises Reset without changing the list, so bound views reload every row.
        /// </summary>
        public void SetupFamily()
        {
            OnListChanged(this.resetEvent);
        }

    }
}
