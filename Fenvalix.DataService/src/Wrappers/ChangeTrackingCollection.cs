/*
 * Keeps an observable list of editable items and works out what changed since a baseline snapshot.
 * Each collection change compares the current items with the snapshot by reference to rebuild the
 * added, removed and modified lists. Between collection changes, handlers on each item's
 * PropertyChanged keep the modified list current. AcceptChanges takes a new snapshot.
 * RejectChanges undoes edits through Remove and Add, so the lists are rebuilt by the same path.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// Tracks wrapper items against the items it held at construction or at the last
    /// AcceptChanges: added and removed items come from comparing with that snapshot, modified
    /// items from each item's IsChanged.
    /// </summary>
    public class ChangeTrackingCollection<T> : ObservableCollection<T>, IValidatableTrackingObject
        where T : class, IValidatableTrackingObject
    {
        /// <summary>
        /// The baseline that added and removed items are measured against. Items are compared by
        /// reference, so an equal but separate instance counts as a different item.
        /// </summary>
        private IList<T> _originalCollection;
        private ObservableCollection<T> _addedItems;
        private ObservableCollection<T> _removedItems;
        private ObservableCollection<T> _modifiedItems;

        public ChangeTrackingCollection(IEnumerable<T> items) : base(items)
        {
            // ToList makes a separate list, so later Add and Remove calls on this collection leave
            // the baseline unchanged.
            _originalCollection = this.ToList();

            AttachItemPropertyChangedHandler(_originalCollection);

            _addedItems = new ObservableCollection<T>();
            _removedItems = new ObservableCollection<T>();
            _modifiedItems = new ObservableCollection<T>();

            // Callers get live views of the private lists: they see every update but cannot edit
            // the lists.
            this.AddedItems = new ReadOnlyObservableCollection<T>(_addedItems);
            this.RemovedItems = new ReadOnlyObservableCollection<T>(_removedItems);
            this.ModifiedItems = new ReadOnlyObservableCollection<T>(_modifiedItems);
        }

        public ReadOnlyObservableCollection<T> AddedItems { get; private set; }

        public ReadOnlyObservableCollection<T> RemovedItems { get; private set; }

        public ReadOnlyObservableCollection<T> ModifiedItems { get; private set; }

        public bool IsChanged
        {
            get { return AddedItems.Count > 0 || RemovedItems.Count > 0 || ModifiedItems.Count > 0; }
        }

        public bool IsValid
        {
            // An empty collection counts as valid, because All is true when there are no items.
            get { return this.All(t => t.IsValid); }
        }

        public void AcceptChanges()
        {
            _addedItems.Clear();
            _modifiedItems.Clear();
            _removedItems.Clear();
            // The lists are cleared before the items accept their changes. Any PropertyChanged
            // that an item raises here then finds nothing to remove from the modified list.
            foreach (var item in this)
            {
                item.AcceptChanges();
            }
            _originalCollection = this.ToList();
            OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsChanged)));
        }

        public void RejectChanges()
        {
            // Copies first: Remove and Add refill these lists through OnCollectionChanged.
            foreach (var addedItem in _addedItems.ToList())
            {
                Remove(addedItem);
            }
            foreach (var removedItem in _removedItems.ToList())
            {
                // The item is reverted before Add, so when OnCollectionChanged recomputes, this
                // item has IsChanged false and is not listed as modified.
                removedItem.RejectChanges();
                Add(removedItem);
            }
            foreach (var modifiedItem in _modifiedItems.ToList())
            {
                modifiedItem.RejectChanges();
            }
            OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsChanged)));
        }

        protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
        {
            // Example: snapshot [A, B] and current [B, C] give added [C] and removed [A]. Modified
            // is then [B] if B.IsChanged is true, or empty if it is not.
            var added = this.Where(current => _originalCollection.All(orig => orig != current)).ToList();
            var removed = _originalCollection.Where(orig => this.All(current => current != orig)).ToList();
            var modified = this.Except(added).Except(removed).Where(item => item.IsChanged).ToList();

            // All current items are resubscribed, so an item removed and re-added is tracked again.
            DetachItemPropertyChangedHandler(this);
            AttachItemPropertyChangedHandler(this);
            // Detaching everything before attaching stops any item from getting a second
            // subscription.
            DetachItemPropertyChangedHandler(removed);

            UpdateObservableCollection(_addedItems, added);
            UpdateObservableCollection(_removedItems, removed);
            UpdateObservableCollection(_modifiedItems, modified);

            // The lists are updated before the event is raised, so subscribers already see the new
            // added, removed and modified contents.
            base.OnCollectionChanged(e);
            OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsChanged)));
            OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsValid)));
        }

        private void ItemPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // A change in validity is only passed up to this collection and leaves the modified
            // list alone.
            if (e.PropertyName == nameof(IsValid))
            {
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsValid)));
                return;
            }

            var item = (T)sender;
            // Items that are already counted as added are never also listed as modified.
            if (_addedItems.Contains(item))
            {
                return;
            }

            if (item.IsChanged)
            {
                if (!_modifiedItems.Contains(item))
                {
                    _modifiedItems.Add(item);
                }
            }
            else if (_modifiedItems.Contains(item))
            {
                _modifiedItems.Remove(item);
            }
            OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsChanged)));
        }

        private void AttachItemPropertyChangedHandler(IEnumerable<T> items)
        {
            foreach (var item in items)
            {
                item.PropertyChanged += ItemPropertyChanged;
            }
        }

        private void DetachItemPropertyChangedHandler(IEnumerable<T> items)
        {
            foreach (var item in items)
            {
                item.PropertyChanged -= ItemPropertyChanged;
            }
        }

        private static void UpdateObservableCollection(ObservableCollection<T> collection, IEnumerable<T> items)
        {
            // Each rebuild raises a Reset and then one Add for every item on that list.
            collection.Clear();
            foreach (var item in items)
            {
                collection.Add(item);
            }
        }
    }
}
