/*
 * Keeps a collection and its items in a parent chain. Adding or inserting an item, or setting the
 * collection's own parent, points each component item back at the collection, so items can walk up
 * to the owning LiveContacts.
 */
namespace BRIRENEX.Cloud.LiveContacts {
	public abstract class LiveContactsCollectionBase<T> : Cloud.Base.CloudCollectionBase<T>, ILiveContactsComponent where T : class {
		/// <summary>
		/// new hides the base method, so an Add called through a base-class reference does not set
		/// the parent.
		/// </summary>
		public new void Add(T item) {
			base.Add(item);

			if (item is ILiveContactsComponent t) {
				t.Parent = this;
			}
		}

		public new void Insert(int index, T item) {
			base.Insert(index, item);

			if (item is ILiveContactsComponent t) {
				t.Parent = this;
			}
		}

		#region ILiveContactsComponent Members

		private object _parent;
		protected object Parent {
			get { return _parent; }

			// Every assignment re-links all current items, not only newly added ones.
			set {
				_parent = value;
				SetParent();
			}
		}

		#region ILiveContactsComponent Members

		object ILiveContactsComponent.Parent {
			get => Parent;
			set => Parent = value;
		}

		#endregion 

		private void SetParent() {
			foreach (T i in this) {
				if (i is ILiveContactsComponent) {
					((ILiveContactsComponent)i).Parent = this;
				}
			}
		}

		protected LiveContacts LiveContacts {
			get {
				object obj = Parent;
				while (obj != null) {
					if (obj is LiveContacts) {
						return (LiveContacts)obj;
					} else {
						obj = ((ILiveContactsComponent)obj).Parent;
					}
				}

				return null;
			}
		}

		/// <summary>
		/// Same walk as LiveContacts, but it stops at the first ContactCollection.
		/// </summary>
		protected ContactCollection Contacts {
			get {
				object obj = Parent;

				while (obj != null) {
					if (obj is ContactCollection) {
						return (ContactCollection)obj;
					}

					obj = ((ILiveContactsComponent)obj).Parent;
				}

				return null;
			}
		}

		LiveContacts ILiveContactsComponent.LiveContacts => LiveContacts;

		#endregion
	}
}
