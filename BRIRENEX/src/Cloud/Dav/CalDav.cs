/*
 * Connects to a CalDAV server, discovers the user's calendar home through a chain of PROPFIND
 * requests, and keeps a flat item list built from the selected calendars. Opening runs discovery
 * in a fixed order: principal address, then the CalDavInfo paths, then the calendar list under the
 * home set, then the default calendar from the inbox, and finally a refresh. Refresh reloads
 * Calendars and then rebuilds Items from the selected calendars. Sync does the same with
 * Synchronizing raised, and that flag reaches each calendar's refresh. IsSystemFolder and the
 * later requests all read the InboxPath, OutboxPath and HomeSetPath held by CalDavInfo.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Xml;
using BRIRENEX.Cloud.Base;
using BRIRENEX.vFormats;

namespace BRIRENEX.Cloud.Dav
{
    /// <summary>
    /// A design-time component whose calendar work goes through the inherited PropFind and Report
    /// requests, with CalDavCalendar folders held in Calendars.
    /// </summary>
    [DesignTimeVisible(true)]
    [ToolboxBitmap(typeof(CalDav))]
    public class CalDav : DavBase<CalDavItem>, ISynchronizable
    {
        #region Constructor

        public CalDav()
            : base()
        {
            // Only these HTTP methods are declared supported; they are flags combined with bitwise
            // OR, so supporting another method means OR-ing in one more flag here.
            SupportedHttpMethods = HttpRequestMethods.Get | HttpRequestMethods.Put | HttpRequestMethods.MkCol | HttpRequestMethods.PropFind | HttpRequestMethods.Report;
            _calendars = new CalendarCollection(this);
            _calDavInfo = new CalDavInfo(this);
            // The item list starts empty and is filled only when a refresh flattens the selected
            // calendars.
            _items = new List<CalDavItem>();
            // Calendar bodies are declared as iCalendar text in UTF-8.
            DavContentType = "text/calendar; charset=utf-8";
        }

        #endregion

        #region Properties

        private CalendarCollection _calendars;
        private CalDavInfo _calDavInfo;

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public CalendarCollection Calendars
        {
            // After Close sets the field to null, this getter creates an empty collection, so
            // callers never get null here.
            get
            {
                _calendars = _calendars ?? new CalendarCollection(this);
                return _calendars;
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public CalDavInfo CalDavInfo
        {
            get { return _calDavInfo; }
        }

        /// <summary>
        /// Re-declares the inherited property as a plain pass-through; UrlAddress switches on its
        /// value.
        /// </summary>
        public new DavServiceProvider DavServiceProvider
        {
            get { return base.DavServiceProvider; }
            set { base.DavServiceProvider = value; }
        }
        #endregion
        #region Internal methods

        /// <summary>
        /// Sends a depth-0 PROPFIND to the current Url, which OpenInit has pointed at the principal
        /// address. It asks for the display name, scheduling inbox and outbox, user address set and
        /// home sets, and hands the response to CalDavInfo. It must run before any step that reads
        /// CalDavInfo paths.
        /// </summary>
        protected void LoadCalDavInfo()
        {
            CalDavInfo.DispatchInfo(PropFind(Url, "<?xml version=\"1.0\" encoding=\"utf-8\"?><D:propfind xmlns:D=\"DAV:\"><D:prop><D:displayname /><schedule-inbox-URL xmlns=\"urn:ietf:params:xml:ns:caldav\" /><schedule-outbox-URL xmlns=\"urn:ietf:params:xml:ns:caldav\" /><calendar-user-address-set xmlns=\"urn:ietf:params:xml:ns:caldav\" /><default-calendar-URL xmlns=\"http://icewarp.com/ns/\" /><default-tasks-URL xmlns=\"http://icewarp.com/ns/\" /><default-contacts-URL xmlns=\"http://icewarp.com/ns/\" /><calendar-home-set xmlns=\"urn:ietf:params:xml:ns:caldav\" /><addressbook-home-set xmlns=\"urn:ietf:params:xml:ns:carddav\" /></D:prop></D:propfind>", 0));
        }

        /// <summary>
        /// Sends a depth-1 PROPFIND to HomeSetPath, so the response covers the home folder and its
        /// direct children with etag, resource type and supported components. CalendarCollection
        /// builds the calendars from that response. HomeSetPath must already be set by
        /// LoadCalDavInfo.
        /// </summary>
        protected void LoadCalendarsList()
        {
            Calendars.DispatchFolderList(PropFind(CalDavInfo.HomeSetPath, "<?xml version=\"1.0\" encoding=\"utf-8\"?><D:propfind xmlns:D=\"DAV:\"><D:prop><D:getetag /><D:displayname /><D:resourcetype /><supported-calendar-component-set xmlns=\"urn:ietf:params:xml:ns:caldav\" /><supported-address-data xmlns=\"urn:ietf:params:xml:ns:carddav\" /><xmpp-uri xmlns=\"http://calendarserver.org/ns/\" /><calendar-color xmlns=\"http://apple.com/ns/ical/\" /><D:supported-report-set /></D:prop></D:propfind>", 1));
        }

        /// <summary>
        /// Walks multistatus, then response, then propstat, then prop, matching by local name so
        /// namespace prefixes don't matter. The text of each schedule-default-calendar-URL becomes
        /// the default folder, and with several matches the last one wins. Null or empty input
        /// leaves the default unchanged, and malformed XML makes LoadXml throw.
        /// </summary>
        protected override void DispatchDefaults(string xmlData)
        {
            if (string.IsNullOrEmpty(xmlData))
            {
                return;
            }

            var doc = new XmlDocument();
            doc.LoadXml(xmlData);
            //get root node
            for (int i = 0; i < doc.DocumentElement.ChildNodes.Count; i++)
            {
                if (doc.DocumentElement.ChildNodes[i].LocalName == "response")
                {
                    for (int n = 0; n < doc.DocumentElement.ChildNodes[i].ChildNodes.Count; n++)
                    {
                        if (doc.DocumentElement.ChildNodes[i].ChildNodes[n].LocalName == "propstat")
                        {
                            for (int r = 0; r < doc.DocumentElement.ChildNodes[i].ChildNodes[n].ChildNodes.Count; r++)
                            {
                                if (doc.DocumentElement.ChildNodes[i].ChildNodes[n].ChildNodes[r].LocalName == "prop")
                                {
                                    for (int y = 0; y < doc.DocumentElement.ChildNodes[i].ChildNodes[n].ChildNodes[r].ChildNodes.Count; y++)
                                    {
                                        if (doc.DocumentElement.ChildNodes[i].ChildNodes[n].ChildNodes[r].ChildNodes[y].LocalName == "schedule-default-calendar-URL")
                                        {
                                            Calendars.DefaultFolderReferer = doc.DocumentElement.ChildNodes[i].ChildNodes[n].ChildNodes[r].ChildNodes[y].InnerText;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Asks the scheduling inbox, at depth 0, for its default calendar URL; this depends on
        /// InboxPath from LoadCalDavInfo.
        /// </summary>
        protected void LoadDefaultCalendar()
        {
            DispatchDefaults(PropFind(CalDavInfo.InboxPath, "<?xml version=\"1.0\" encoding=\"utf-8\"?><D:propfind xmlns:D=\"DAV:\"><D:prop><schedule-default-calendar-URL xmlns=\"urn:ietf:params:xml:ns:caldav\" /></D:prop></D:propfind>", 0));
        }

        /// <summary>
        /// Picks the server root by provider. Url returns the address the caller set, the two fixed
        /// providers return built-in hosts, and any other enum value throws
        /// ArgumentOutOfRangeException, which surfaces through Reset and OpenInit.
        /// </summary>
        public new string UrlAddress
        {
            get
            {
                switch (DavServiceProvider)
                {
                    case DavServiceProvider.Url:
                        return base.UrlAddress;
                    case DavServiceProvider.Yahoo:
                        return "https://caldav.calendar.yahoo.com";
                    case DavServiceProvider.Apple:
                        return "https://caldav.icloud.com";
                    default:
                        throw new System.ArgumentOutOfRangeException();
                }
            }
            set
            {
                base.UrlAddress = value;
            }
        }

        /// <summary>
        /// Points Url back at the provider root and drops all known calendars, so a reopen starts
        /// discovery from scratch.
        /// </summary>
        protected override void Reset()
        {
            Url = UrlAddress;
            Calendars.Clear();
        }

        /// <summary>
        /// Each step reads what the step before it stored. Url moves from the root to the principal
        /// address, then to the principal merged with HomeSetPath. The calendar list and default
        /// calendar need CalDavInfo paths, and Refresh needs the calendar list. OnEndWork runs in
        /// the finally block whether the open succeeds, returns false or throws.
        /// </summary>
        protected override bool OpenInit()
        {
            OnBeginWork();
            try
            {
                if (base.OpenInit())
                {
                    OnBeforeOpen();
                    Reset();
                    LoadPricipalAddress();
                    Url = PrincipalAddress;
                    LoadCalDavInfo();
                    Url = CloudBase.MergerPath(Url, CalDavInfo.HomeSetPath);
                    LoadCalendarsList();
                    LoadDefaultCalendar();
                    Refresh();
                    OnAfterOpen();

                    return true;
                }

                return false;
            }
            finally
            {
                OnEndWork();
            }
        }

        #endregion

        /// <summary>
        /// Rebuilds Items as the items of every selected calendar, in calendar order. Clearing
        /// first stops repeated calls from adding duplicates, and with no calendar selected Items
        /// ends up empty.
        /// </summary>
        protected internal override void FillItems()
        {
            Items.Clear();
            foreach (CalDavCalendar calendar in Calendars)
            {
                if (calendar.Selected)
                {
                    foreach (CalDavItem item in calendar.Items)
                    {
                        Items.Add(item);
                    }
                }
            }
        }

        #region ICalDav Members

        /// <summary>
        /// Synchronizing is raised only for this Refresh; the finally block lowers it again even
        /// when a request throws.
        /// </summary>
        public override void Sync()
        {
            Synchronizing = true;
            try
            {
                Refresh();
            }
            finally
            { Synchronizing = false; }
        }

        /// <summary>
        /// Calendars must reload before FillItems, because FillItems copies whatever each calendar
        /// holds at that moment.
        /// </summary>
        public override void Refresh()
        {
            Calendars.Refresh(Synchronizing);
            FillItems();
        }

        public void SyncToServer()
        {
            throw new System.NotImplementedException();
        }

        public void LoadFromSynchronizer()
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Matches referer case-insensitively against the inbox, outbox and home-set paths. A null
        /// referer or an unset path never matches. Whole strings are compared, so "/cal/" and
        /// "/cal" do not match.
        /// </summary>
        public bool IsSystemFolder(string referer)
        {
            if (referer != null && ((CalDavInfo.InboxPath != null && referer.ToLower() == CalDavInfo.InboxPath.ToLower()) || (CalDavInfo.OutboxPath != null && referer.ToLower() == CalDavInfo.OutboxPath.ToLower()) || (CalDavInfo.HomeSetPath != null && referer.ToLower() == CalDavInfo.HomeSetPath.ToLower()))) return true;
            return false;
        }

        #endregion

        /// <summary>
        /// After base.Close the calendars field is nulled, so the Calendars getter then returns a
        /// fresh empty collection.
        /// </summary>
        public override void Close()
        {
            base.Close();
            _calendars = null;
            Items.Clear();
        }

        /// <summary>
        /// Drops items whose state is exactly DeletedInServer, both from Items and from each
        /// calendar's own list. Each list is copied and then refilled, because a list can't be
        /// changed while it is being enumerated.
        /// </summary>
        public override void CleanUp()
        {
            List<CalDavItem> currItems = Items.ToList();
            Items.Clear();
            foreach (var item in currItems)
            {
                if (item.ItemState != ItemState.DeletedInServer)
                {
                    Items.Add(item);
                }
            }
            foreach (var folder in Calendars)
            { 
                List<CalDavItem> currFolderItems = folder.Items.ToList();
                folder.Items.Clear();
                foreach (var item in currFolderItems)
                {
                    if (item.ItemState != ItemState.DeletedInServer)
                    {
                        folder.Items.Add(item);
                    }
                }

            }
        }
    }
}
