/*
 * Models an alarm component whose typed accessors read and write entries in the shared vProperties
 * list. Each entry is looked up by a name that InitProperties registers between the BEGIN:VALARM
 * and END:VALARM markers.
 */
using BRIRENEX.Common;

namespace BRIRENEX.vFormats
{
    public class vAlarm : vComponentBase
    {
        /// <summary>
        /// A new alarm defaults to a DISPLAY action whose description text is Reminder.
        /// </summary>
        public vAlarm()
        {
            Action = "DISPLAY";
            Description.Text = "Reminder";
        }

        public vTrigger Trigger
        {
            get
            {
                return vProperties.GetProperty<vTrigger>("TRIGGER");
            }
        }

        public string Id
        {
            get
            {
                return vProperties.GetProperty<vTextString>("UID").Value;
            }
            set
            {
                vProperties.GetProperty<vTextString>("UID").Value = value;
            }
        }

        public string Action
        {
            get
            {
                return vProperties.GetProperty<vTextString>("ACTION").Value;
            }
            set
            {
                vProperties.GetProperty<vTextString>("ACTION").Value = value;
            }
        }

        public StringList Description
        {
            get
            {
                return vProperties.GetProperty<vTextMemo>("DESCRIPTION").Value;
            }
        }

        /// <summary>
        /// All four entries are single, not required, not filled when empty, and share order 0. The
        /// accessors above fetch them by these exact names, so renaming one here breaks its
        /// matching accessor.
        /// </summary>
        public override void InitProperties()
        {
            vProperties.vComponentBegin = "BEGIN:VALARM";
            vProperties.Add("UID", vValueType.Text, false, false, false, 0);
            vProperties.Add("TRIGGER", vValueType.Trigger, false, false, false, 0);
            vProperties.Add("ACTION", vValueType.Text, false, false, false, 0);
            vProperties.Add("DESCRIPTION", vValueType.TextMemo, false, false, false, 0);
            vProperties.vComponentEnd = "END:VALARM";
        }
    }
}
