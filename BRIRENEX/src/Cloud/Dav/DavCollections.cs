/*
 * Turns WebDAV multistatus XML into objects for a CalDav account. DavXml reduces each response to
 * its href and a map of properties keyed by local name, and the other classes read only those
 * maps. CalendarCollection rebuilds the calendar list from a listing of the calendar home, and
 * CalDavInfo takes the principal's home, inbox and outbox paths. CalDavItemCollection first lists
 * resources, as a full listing or a sync merge, which sets their referers and ETags. Its
 * DispatchListData then fills in calendar data by matching hrefs, so it only reaches items that an
 * earlier DispatchList created.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Xml;
using BRIRENEX.Cloud.Base;
using BRIRENEX.vFormats;

namespace BRIRENEX.Cloud.Dav
{
    /// <summary>
    /// Reads a DAV multistatus answer: for each response its href and the properties of its
    /// propstat elements, by local name, with the response's own status under "status".
    /// </summary>
    internal static class DavXml
    {
        /// <summary>
        /// Keys are local names, so namespace prefixes make no difference. A later property with
        /// the same name overwrites an earlier one, even across propstat blocks. The href is null
        /// when a response has none. An empty string gives an empty list, and malformed XML makes
        /// LoadXml throw.
        /// </summary>
        public static List<KeyValuePair<string, Dictionary<string, XmlNode>>> Responses(string xmlData)
        {
            var result = new List<KeyValuePair<string, Dictionary<string, XmlNode>>>();
            if (string.IsNullOrEmpty(xmlData)) return result;
            var doc = new XmlDocument();
            doc.LoadXml(xmlData);
            // Only direct children of the root are read, so nested response elements are not seen.
            foreach (XmlNode response in doc.DocumentElement.ChildNodes)
            {
                if (response.LocalName != "response") continue;
                string href = null;
                var props = new Dictionary<string, XmlNode>();
                foreach (XmlNode node in response.ChildNodes)
                {
                    if (node.LocalName == "href") href = node.InnerText;
                    // The response's own status is stored here, and only prop children are taken
                    // from propstat. The status inside a propstat is therefore never read.
                    if (node.LocalName == "status") props[node.LocalName] = node;
                    if (node.LocalName != "propstat") continue;
                    foreach (XmlNode prop in node.ChildNodes)
                        if (prop.LocalName == "prop")
                            foreach (XmlNode value in prop.ChildNodes)
                                props[value.LocalName] = value;
                }
                result.Add(new KeyValuePair<string, Dictionary<string, XmlNode>>(href, props));
            }
            return result;
        }

        /// <summary>
        /// Gives the text of the property's first href child, or null when the property is missing
        /// or has no href child.
        /// </summary>
        public static string Href(Dictionary<string, XmlNode> props, string name)
        {
            XmlNode node;
            return props.TryGetValue(name, out node) ? node.ChildNodes.Cast<XmlNode>().Where(n => n.LocalName == "href").Select(n => n.InnerText).FirstOrDefault() : null;
        }

        /// <summary>
        /// Searches every descendant, not only direct children. For example, a resourcetype holding
        /// &lt;collection/&gt; and &lt;C:calendar/&gt; gives true for "calendar".
        /// </summary>
        public static bool Contains(Dictionary<string, XmlNode> props, string name, string childName)
        {
            XmlNode node;
            return props.TryGetValue(name, out node) && ((XmlElement)node).GetElementsByTagName("*").Cast<XmlNode>().Any(n => n.LocalName == childName);
        }

        public static string Text(Dictionary<string, XmlNode> props, string name)
        {
            XmlNode node;
            // InnerText joins all descendant text, and a missing property gives null.
            return props.TryGetValue(name, out node) ? node.InnerText : null;
        }
    }

    /// <summary>
    /// The calendar collections of a CalDav account.
    /// </summary>
    public class CalendarCollection : CloudStorageFolderCollection<CalDavCalendar>
    {
        public CalendarCollection(CalDav parent)
            : base(parent)
        {
        }

        public override CalDavCalendar Add(string referer)
        {
            var calendar = new CalDavCalendar(this) { Referer = referer };
            Add(calendar);
            return calendar;
        }

        /// <summary>
        /// Takes the collections of a PROPFIND (Depth 1) on the calendar home whose resource type
        /// is calendar.
        /// </summary>
        internal override void DispatchFolderList(string xmlData)
        {
            // Each listing replaces the calendar objects from the previous one, so any state held
            // on them is lost.
            Clear();
            foreach (var response in DavXml.Responses(xmlData))
            {
                // Skips the home itself and every collection that is not a calendar.
                if (!DavXml.Contains(response.Value, "resourcetype", "calendar")) continue;
                CalDavCalendar calendar = Add(response.Key);
                calendar.IsCalendarFolder = true;
                calendar.DisplayText = DavXml.Text(response.Value, "displayname");
                calendar.SupportSync = DavXml.Contains(response.Value, "supported-report-set", "sync-collection");
                XmlNode components;
                if (response.Value.TryGetValue("supported-calendar-component-set", out components))
                    foreach (XmlNode comp in components.ChildNodes)
                    {
                        vComponents kind;
                        // Names are parsed without regard to case, and each match is ORed in. For
                        // example, "VEVENT" and "VTODO" set both flags, and a name that does not
                        // parse is ignored.
                        if (comp.Attributes?["name"] != null && Enum.TryParse(comp.Attributes["name"].Value, true, out kind))
                            calendar.SupportedComponents |= kind;
                    }
            }
        }

        public override void Refresh(bool synchronizing)
        {
            // Only calendars marked Selected are refreshed.
            foreach (CalDavCalendar calendar in this)
                if (calendar.Selected)
                    calendar.Refresh(synchronizing);
        }
    }

    /// <summary>
    /// The principal's calendar home, inbox and outbox, from a PROPFIND on the principal.
    /// </summary>
    public sealed class CalDavInfo
    {
        public CalDavInfo(CalDav parent)
        {
            Parent = parent;
        }

        internal CalDav Parent { get; set; }

        public string HomeSetPath { get; set; }

        public string InboxPath { get; set; }

        public string OutboxPath { get; set; }

        internal void DispatchInfo(string xmlData)
        {
            // The ?? keeps an earlier value when a later response lacks the property, so the last
            // response that carries a path wins.
            foreach (var response in DavXml.Responses(xmlData))
            {
                HomeSetPath = DavXml.Href(response.Value, "calendar-home-set") ?? HomeSetPath;
                InboxPath = DavXml.Href(response.Value, "schedule-inbox-URL") ?? InboxPath;
                OutboxPath = DavXml.Href(response.Value, "schedule-outbox-URL") ?? OutboxPath;
                string name = DavXml.Text(response.Value, "displayname");
                // A non-empty display name is copied onto the account.
                if (!string.IsNullOrEmpty(name)) Parent.DisplayText = name;
            }
        }
    }

    /// <summary>
    /// A calendar resource (.ics) of a calendar collection.
    /// </summary>
    public sealed class CalDavItem : DavItem<VCalendar, CalDavItem>
    {
        public CalDavItem(object parent)
            : base(parent)
        {
            _vFormat = new VCalendar();
            _contentStream = new CloudStringStream();
        }

        public VCalendar VCalendar
        {
            get { return vFormat; }
            set { vFormat = value; }
        }

        protected internal override CloudBase CloudObject
        {
            // Climbs item, item collection, calendar, calendar collection, then account. An item
            // outside that chain makes the casts throw InvalidCastException.
            get { return (CloudBase)((CalendarCollection)((CalDavCalendar)((CalDavItemCollection)Parent).Parent).Collection).Parent; }
            set { ((CalendarCollection)((CalDavCalendar)((CalDavItemCollection)Parent).Parent).Collection).Parent = value; }
        }

        protected override object ItemsObject
        {
            get { throw new NotSupportedException(); }
        }

        /// <summary>
        /// A new resource is named after its first event (or to-do), e.g. "42.ics".
        /// </summary>
        protected override void SaveToStream()
        {
            base.SaveToStream();
            // An existing Referer is kept. A new one takes the first event's Id, then the first
            // to-do's, then a new GUID, and appends ".ics".
            if (string.IsNullOrEmpty(Referer))
                Referer = (VCalendar.VEvents.Count > 0 ? VCalendar.VEvents[0].Id : VCalendar.VTodos.Count > 0 ? VCalendar.VTodos[0].Id : Guid.NewGuid().ToString()) + ".ics";
        }
    }

    /// <summary>
    /// The resources of one calendar: listed by PROPFIND or sync REPORT, their data read by a
    /// calendar-multiget REPORT.
    /// </summary>
    public sealed class CalDavItemCollection : DavItemCollection<CalDavItem, VCalendar>
    {
        public CalDavItemCollection(object parent)
            : base(parent)
        {
        }

        public override CalDavItem GetNew(string referer)
        {
            return new CalDavItem(this) { Referer = referer };
        }

        protected internal override void DispatchList(string xmlData, bool synchronizing)
        {
            // A full listing starts empty, while a sync listing merges into the items already
            // held.
            if (!synchronizing) Clear();
            if (string.IsNullOrEmpty(xmlData)) return;
            var doc = new XmlDocument();
            doc.LoadXml(xmlData);
            // The token is stored on the calendar for its next sync REPORT.
            foreach (XmlNode node in doc.DocumentElement.ChildNodes)
                if (node.LocalName == "sync-token")
                    ((CalDavCalendar)Parent).SyncToken = node.InnerText;
            foreach (var response in DavXml.Responses(xmlData))
            {
                // Responses whose href yields no file name from CloudBase.GetFileName are skipped.
                if (string.IsNullOrEmpty(CloudBase.GetFileName(response.Key))) continue;
                // Only a sync looks for an existing item, comparing referers without regard to
                // case. After Clear, every response makes a new item.
                int index = synchronizing ? FindIndex(i => string.Equals(i.Referer, response.Key, StringComparison.OrdinalIgnoreCase)) : -1;
                CalDavItem item = index < 0 ? null : this[index];
                // A member the server removed (404 Not Found) marks its item deleted, which
                // CleanUp drops, and makes none.
                CloudStatus status = CloudBase.SeparateStatus(DavXml.Text(response.Value, "status"));
                if (status != null && status.StatusCode == HttpStatusCode.NotFound)
                {
                    if (item != null) item.ItemState = ItemState.DeletedInServer;
                    continue;
                }
                if (item != null)
                    item.ItemState = ItemState.UpdatedInServer;
                else
                {
                    // Added with an empty referer, which is set from the href below.
                    item = AddItem("");
                    item.ItemState = ItemState.InsertedInServer;
                }
                item.Referer = response.Key;
                // The ETag is null when the server sends none.
                item.ETag = DavXml.Text(response.Value, "getetag");
            }
        }

        protected internal override void DispatchListData(string xmlData)
        {
            foreach (var response in DavXml.Responses(xmlData))
            {
                // Responses whose href matches no item, or that lack calendar-data, are ignored.
                int index = FindIndex(i => string.Equals(i.Referer, response.Key, StringComparison.OrdinalIgnoreCase));
                string data = DavXml.Text(response.Value, "calendar-data");
                if (index >= 0 && data != null)
                    this[index].StringData = data;
            }
        }
    }
}
