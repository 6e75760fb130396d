/*
 * Base for LiveContacts data objects: the parent link is set through ILiveContactsComponent and
 * used to find the owning LiveContacts.
 */
using BRIRENEX.Cloud.Authentication;

namespace BRIRENEX.Cloud.LiveContacts {
	/// <summary>
	/// Abstract base class for the LiveContacts items.
	/// </summary> 
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public abstract class LiveContactsItemBase : ILiveContactsComponent {
		#region Properties

		#region Property Parent

		protected object Parent { get; set; }

		#endregion

		#endregion
		#region ILiveContactsComponent Members

		object ILiveContactsComponent.Parent {
			get => Parent;
			set => Parent = value;
		}

		#endregion

		#region ILiveContactsComponent Members

		/// <summary>
		/// Follows Parent links upward until a LiveContacts is found and returns null at the end of
		/// the chain; a parent that does not implement ILiveContactsComponent throws
		/// InvalidCastException.
		/// </summary>
		protected LiveContacts LiveContacts {
			get {
				object obj = Parent;

				while (obj != null) {
					if (obj is LiveContacts) {
						return (LiveContacts)obj;
					}
					obj = ((ILiveContactsComponent)obj).Parent;
				}
				return null;
			}
		}

		LiveContacts ILiveContactsComponent.LiveContacts => LiveContacts;

		#endregion
	}

	/// <summary>
	/// Adds only the id member to the parent linking of LiveContactsItemBase.
	/// </summary>
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class ProfileBase : LiveContactsItemBase {
		#region Properties

		#region Property Id

		[System.Runtime.Serialization.DataMember(Name = "id")]
		public string Id { get; set; }

		#endregion

		#endregion
	}
}
