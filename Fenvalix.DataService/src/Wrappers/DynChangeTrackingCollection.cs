/*
 * Keeps an observable list of ExpandoVM rows, plus three read-only views of what changed since a
 * baseline snapshot: rows added, rows removed, and rows whose own IsChanged flag is set. Every
 * collection change recomputes the added and removed rows by comparing the current contents with
 * the snapshot. Between collection changes, each row's PropertyChanged events move it into or out
 * of the modified list. AcceptChanges makes the current contents the new baseline. RejectChanges
 * undoes additions and removals through ordinary Remove and Add calls, which run through the same
 * recomputation.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using Fenvalix.AccessSupport;



namespace Fenvalix.DataService.Wrappers
{
    public class DynChangeTrackingCollection<dynamic> : ObservableCollection<dynamic>
    {
        /// <summary>
        /// Baseline contents. Rows are matched against it by the != operator after casting to
        /// ExpandoVM, not by position.
        /// </summary>
        IList<dynamic> _originalCollection;
        ObservableCollection<dynamic> _addedItems;
        ObservableCollection<dynamic> _removedItems;
        ObservableCollection<dynamic> _modifiedItems;


        /// <summary>
        /// The base constructor copies the items, and the snapshot is then taken from this
        /// collection. The baseline therefore starts equal to the contents, with all three change
        /// lists empty.
        /// </summary>
        public DynChangeTrackingCollection(IEnumerable<dynamic> items) : base(items)
        {
            _originalCollection = this.ToList();

            AttachItemPropertyChangedHandler(_originalCollection);

            _addedItems = new ObservableCollection<dynamic>();
            _removedItems = new ObservableCollection<dynamic>();
            _modifiedItems = new ObservableCollection<dynamic>();

            // The wrappers expose the private lists live, so consumers see every later Clear and
            // Add without the lists being replaced.
            this.AddedItems = new ReadOnlyObservableCollection<dynamic>(_addedItems);
            this.RemovedItems = new ReadOnlyObservableCollection<dynamic>(_removedItems);
            this.ModifiedItems = new ReadOnlyObservableCollection<dynamic>(_modifiedItems);
        }

        public ReadOnlyObservableCollection<dynamic> AddedItems { get; private set; }

        public ReadOnlyObservableCollection<dynamic> RemovedItems { get; private set; }

        public ReadOnlyObservableCollection<dynamic> ModifiedItems { get; private set; }

    public bool IsChanged
    {
        get  
        {
            // True while any of the three lists holds a row; for example, one edited row with
            // nothing added or removed gives true.
            return AddedItems.Count > 0 || RemovedItems.Count > 0 || ModifiedItems.Count > 0;  
        }
    }


    public void AcceptChanges()
    {
        _addedItems.Clear();
        _modifiedItems.Clear();
        _removedItems.Clear();

        // Restablecer IsChanged en todos los elementos
        foreach (dynamic item in this)
            {

                ExpandoVM eVM = item as ExpandoVM;
                // Only rows whose flag is set are asked to accept their changes.
                if (eVM.IsChanged)
                {
                    eVM.AcceptChanges();
                }
            }
            // The snapshot is retaken after the lists are cleared, so the next collection change
            // compares against the accepted contents.
            _originalCollection = this.ToList();
        OnPropertyChanged(new PropertyChangedEventArgs("IsChanged"));
    }

        public void RejectChanges()
        {
            // Each Remove and Add below runs OnCollectionChanged, which rebuilds the private
            // lists, so each loop walks a ToList copy taken before it starts.
            foreach (dynamic added in _addedItems.ToList())
            {
                this.Remove(added);
            }
            foreach (dynamic removed in _removedItems.ToList())
            {
                (removed as ExpandoVM).RejectChanges();
                this.Add(removed);
            }
            foreach (dynamic modified in _modifiedItems.ToList())
            {
                (modified as ExpandoVM).RejectChanges();
            }
            OnPropertyChanged(new PropertyChangedEventArgs("IsChanged"));
        }


        protected override void OnCollectionChanged(System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            // Added rows are those with no match in the snapshot, and removed rows are snapshot
            // rows with no current match; each change scans both lists against each other.
            var added = this.Where(current => _originalCollection.All(orig => (orig as ExpandoVM) != (current as ExpandoVM)));
            var removed = _originalCollection.Where(orig => this.All(current => (current as ExpandoVM) != (orig as ExpandoVM)));
            // Rows that are neither new nor gone count as modified only if their own IsChanged is
            // set.
            var modified = this.Except(added).Except(removed).Where(item => (item as ExpandoVM).IsChanged).ToList();

            // Detaching before attaching leaves a row that stays in the collection across several
            // changes with only one subscription, and resubscribes rows that were removed and re-added.
            DetachItemPropertyChangedHandler(this);
            AttachItemPropertyChangedHandler(this);
            // Removed rows stop reporting edits, so editing one after removal leaves the modified
            // list alone.
            DetachItemPropertyChangedHandler(removed);

            UpdateObservableCollection(_addedItems, added);
            UpdateObservableCollection(_removedItems, removed);
            UpdateObservableCollection(_modifiedItems, modified);

            // The change lists are refreshed before CollectionChanged is raised, so its handlers
            // already see current AddedItems, RemovedItems and ModifiedItems.
            base.OnCollectionChanged(e);
            OnPropertyChanged(new PropertyChangedEventArgs("IsChanged"));
        }


        void ItemPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var item = (dynamic)sender;

            // New rows stay only in the added list; their edits never place them in the modified
            // list.
            if (_addedItems.Contains(item))
            {
                return;
            }

            // A row that reverts to unchanged is taken out again, so the modified list follows
            // each row's flag.
            if ((item as ExpandoVM).IsChanged)
            {
                if (!_modifiedItems.Contains(item))
                {
                    _modifiedItems.Add(item);
                }
            }
            else
            {
                if (_modifiedItems.Contains(item))
                {
                    _modifiedItems.Remove(item);
                }
            }

            this.OnPropertyChanged(new PropertyChangedEventArgs("IsChanged"));


        }

        void AttachItemPropertyChangedHandler(IEnumerable<dynamic> items)
        {
            foreach (var item in items)
            {
                (item as ExpandoVM).PropertyChanged += ItemPropertyChanged;

            }
        }

        void DetachItemPropertyChangedHandler(IEnumerable<dynamic> items)
        {
            foreach (var item in items)
            {
                (item as ExpandoVM).PropertyChanged -= ItemPropertyChanged;
            }
        }

        private void UpdateObservableCollection(ObservableCollection<dynamic> collection, IEnumerable<dynamic> items)
        {
            collection.Clear();
            foreach (var item in items)
            {
                collection.Add(item);
            }
        }
    }
}
