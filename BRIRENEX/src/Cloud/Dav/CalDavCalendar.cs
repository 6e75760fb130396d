/*
 * Represents one CalDAV calendar folder and reloads its items in two requests: a listing of hrefs
 * and etags, then a multiget of calendar data for the listed items. The listing uses a
 * sync-collection REPORT when the folder supports sync and a PROPFIND otherwise. Local sync state
 * is loaded before the requests and saved after them, even when they fail.
 */
using System.Text;
using BRIRENEX.Cloud.Base;
using BRIRENEX.vFormats;

namespace BRIRENEX.Cloud.Dav
{
    public sealed class CalDavCalendar : DavFolder<CalDavItem, CalDavCalendar, VCalendar>
    {
        /// <summary>
        /// Items and the base field _internalItems hold the same collection instance.
        /// </summary>
        public CalDavCalendar(CloudStorageFolderCollection<CalDavCalendar> parent)
          : base(parent)
        {
            Items = new CalDavItemCollection(this);
            _internalItems = Items;
        }

        public override bool IsSystemFolder
        {
            get { return ((CalDav)CloudBase).IsSystemFolder(Referer); }
        }

        public bool IsCalendarFolder { get; set; }

        public vComponents SupportedComponents { get; set; }

        /// <summary>
        /// Local state is loaded and pushed first, then the list is fetched, and only then the data
        /// multiget, whose hrefs come from the items the list has just produced. SupportSync &amp;
        /// synchronizing marks the list as incremental only when both are true.
        /// </summary>
        public override void Refresh(bool synchronizing)
        {
            try
            {
                LoadFromSynchronizer();
                SyncToServer();
                if (SupportSync)
                {
                    Items.DispatchList(((CalDav)((CalendarCollection)Collection).Parent).Report(Referer, ProvideListRequest(synchronizing), HttpDepth.One), SupportSync & synchronizing);
                }
                else
                {
                    Items.DispatchList(((CalDav)((CalendarCollection)Collection).Parent).PropFind(Referer, ProvideListRequest(synchronizing), HttpDepth.One), SupportSync & synchronizing);

                }
                Items.DispatchListData(((CalDav)((CalendarCollection)Collection).Parent).Report(Referer, ProvideItemDataRequest(), HttpDepth.One));
            }
            finally
            {
                SaveToSynchronizer();
            }

        }

        /// <summary>
        /// Adds the href of each item that has none of the New, Deleted or DeletedInServer flags;
        /// an item flagged New, for example, is left out.
        /// </summary>
        string ProvideItemDataRequest()
        {
            StringBuilder request = new StringBuilder();
            request.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?><C:calendar-multiget xmlns:C=\"urn:ietf:params:xml:ns:caldav\"><D:prop xmlns:D=\"DAV:\"><D:getetag /><C:calendar-data /></D:prop>");
            for (int i = 0; i < Items.Count; i++)
            {
                if (((Items[i].ItemState & Base.ItemState.New) > 0
                    | (Items[i].ItemState & Base.ItemState.Deleted) > 0
                    | (Items[i].ItemState & Base.ItemState.DeletedInServer) > 0) == false)
                {
                    request.Append(@"<D:href xmlns:D=""DAV:"">" + Items[i].Referer + "</D:href>");
                }
            }
            request.Append("</C:calendar-multiget>");
            return request.ToString();
        }

        /// <summary>
        /// The stored sync token is sent only when synchronizing and the token is non-empty;
        /// otherwise an empty sync-token element asks for the full initial listing.
        /// </summary>
        string ProvideListRequest(bool synchronizing)
        {
            if (!SupportSync)
            {
               return "<?xml version=\"1.0\" encoding=\"utf-8\"?><D:propfind xmlns:D=\"DAV:\"><D:prop><D:getetag /><D:getcontenttype /></D:prop></D:propfind>";
            }


            StringBuilder request = new StringBuilder();
            request.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?><D:sync-collection xmlns:D=\"DAV:\">");
            if (synchronizing && !string.IsNullOrEmpty(SyncToken))
            {
                request.Append("<D:sync-token>" + SyncToken + "</D:sync-token>");
            }
            else 
            {
                request.Append("<D:sync-token />");
            }
            request.Append("<D:prop><D:getetag /><D:getcontenttype /></D:prop></D:sync-collection>");
            return request.ToString();
        }
    }
}
