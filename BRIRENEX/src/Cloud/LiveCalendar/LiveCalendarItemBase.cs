/*
 * Gives LiveCalendar data objects a parent link, set through the interface, and finds the owning
 * LiveCalendar by walking those links upward.
 */
namespace BRIRENEX.Cloud.LiveCalendar {
	/// <summary>
	/// Abstract base class for the LiveCalendar items.
	/// </summary> 
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public abstract class LiveCalendarItemBase : ILiveCalendarComponent {
		#region Properties

		#region Property Parent

		protected object Parent { get; set; }

		#endregion

		#endregion
		#region ILiveCalendarComponent Members

		object ILiveCalendarComponent.Parent {
			get => Parent;
			set => Parent = value;
		}

		#endregion

		#region ILiveCalendarComponent Members

		/// <summary>
		/// Starts at Parent and follows each parent's own Parent until a LiveCalendar is found,
		/// returning null at the end of the chain; a parent that is neither LiveCalendar nor
		/// ILiveCalendarComponent makes the cast throw InvalidCastException.
		/// </summary>
		protected LiveCalendar LiveCalendar {
			get {
				object obj = Parent;

				while (obj != null) {
					if (obj is LiveCalendar) {
						return (LiveCalendar)obj;
					}
					obj = ((ILiveCalendarComponent)obj).Parent;
				}
				return null;
			}
		}

		LiveCalendar ILiveCalendarComponent.LiveCalendar => LiveCalendar;

		#endregion
	}

	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class ProfileBase : LiveCalendarItemBase {
		#region Properties

		#region Property Id

		[System.Runtime.Serialization.DataMember(Name = "id")]
		public string Id { get; set; }

		#endregion

		#endregion
	}
}
