using System;
using System.Runtime.Serialization;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.GoogleCalendar
{
    /// <summary>
    /// Start or end of an event. Google sends either "date" (all day) or "dateTime", never both.
    /// </summary>
    [Serializable]
    [DataContract]
    public class StartEndTime
    {
        [DataMember(Name = "dateTime")]
        protected string _dateTime { get; set; }

        [DataMember(Name = "date")]
        protected string _date { get; set; }

        public DateTime DateTime
        {
            get
            {
                // IsAllDay is worked out from whichever field is filled, else from the stored flag.
                if (IsAllDay)
                {
                    return BRIRENEXBase.WLToDate(_date);
                }
                return BRIRENEXBase.WLToDateTime(_dateTime);
            }
            set
            {
                // Setting IsAllDay before the first DateTime assignment decides which field is
                // written, because the getter falls back to the stored flag.
                if (IsAllDay)
                {
                    _date = BRIRENEXBase.DateToWL(value);
                    _dateTime = null;
                }
                else
                {
                    _date = null;
                    _dateTime = BRIRENEXBase.DateTimeToWL(value);
                }
            }
        }

        private bool _isAllDay; 
        public bool IsAllDay 
        { 
            get
            {
                if (!string.IsNullOrEmpty(_date))
                {
                    _isAllDay = true;
                }
                else if (!string.IsNullOrEmpty(_dateTime))
                {
                    _isAllDay = false;
                }
                return _isAllDay;
            }
            set
            {
                _isAllDay = value;
            }
        }
    }


}
