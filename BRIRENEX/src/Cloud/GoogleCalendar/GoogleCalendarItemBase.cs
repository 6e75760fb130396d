/*
 * Base for Google Calendar objects that need to reach their owning GoogleCalendar. SetParentFor
 * sets the parent link through the interface. The GoogleCalendar property climbs Parent links
 * until it meets a GoogleCalendar and returns null when the chain ends.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.GoogleCalendar
{
    [Serializable]
    [DataContract]
    public abstract class GoogleCalendarItemBase : IGoogleCalendarComponent
    {
        #region Properties

        protected object Parent { get; set; }

        object IGoogleCalendarComponent.Parent
        {
            get{return this.Parent;}
            set{this.Parent = value; }
        }

        protected GoogleCalendar GoogleCalendar
        {
            get
            {
                object currParent = Parent;
                // Every parent in between must implement IGoogleCalendarComponent, or the cast
                // throws InvalidCastException.
                while (currParent != null)
                {
                    if (currParent is GoogleCalendar)
                    {
                        return (GoogleCalendar)currParent;
                    }
                    else
                    {
                        currParent = ((IGoogleCalendarComponent)currParent).Parent;
                    }
                }
                return null;
            }
        }

        GoogleCalendar IGoogleCalendarComponent.GoogleCalendar{get{ return this.GoogleCalendar;}}

        #endregion
    }
}
