using System.Text;
using BRIRENEX.Cloud.Base;
using BRIRENEX.vFormats;

namespace BRIRENEX.Cloud.Dav
{
    /// <summary>
    /// Represents a card folder on a CardDAV server.
    /// </summary>
    public sealed class CardDavCard : DavFolder<CardDavItem, CardDavCard, vCard>
    {
        /// <summary>
        /// Constructs a new instance of the <see cref="CardDavCard"/>.
        /// </summary>
        /// <param name="collection">Collection that the instance will be stored.</param>
        public CardDavCard(CloudStorageFolderCollection<CardDavCard> collection)
            : base(collection)
        {
            // The base property is assigned because the new Options below has only a getter and
            // casts this value back.
            base.Options = new CardDavOptions();
            this.Items = new CardDavItemCollection(this);
            // Keeps the base class's item reference pointing at the same collection, so base logic
            // and this class see one list.
            this._internalItems = Items;
        }

        /// <summary>
        /// Specifies the options for this folder. Only valid for folders stored 
        /// in the root folder or root subfolders
        /// </summary>
        public new CardDavOptions Options
        {
            get { return (CardDavOptions)base.Options; }
        }
        internal bool IsCardFolder { get; set; }

        /// <summary>
        /// Builds a sync-collection body when the server supports sync, else a depth-one PROPFIND
        /// asking only for entry tags and content types.
        /// </summary>
        private string ProvideListRequest(bool synchronizing)
        {
            if (this.SupportSync)
            {
                StringBuilder sb = new StringBuilder();
                sb.Append(@"<?xml version=""1.0"" encoding=""utf-8""?><D:sync-collection xmlns:D=""DAV:"">");
                // A stored token is sent only when synchronizing; otherwise an empty token asks
                // the server for the full listing.
                if (!string.IsNullOrEmpty(this.SyncToken) && synchronizing)
                {
                    sb.Append(@"<D:sync-token>" + SyncToken + "</D:sync-token>");
                }
                else
                {
                    sb.Append(@"<D:sync-token />");
                }
                sb.Append(@"<D:prop><D:getetag/></D:prop></D:sync-collection>");
                return sb.ToString();
            }
            else
            {
                return @"<?xml version=""1.0"" encoding=""utf-8""?>" +
                        @"<D:propfind xmlns:D=""DAV:"">" +
                        @"<D:prop><D:getetag/><D:getcontenttype /></D:prop></D:propfind>";
            }
        }
        /// <summary>
        /// Builds an addressbook-multiget body listing the href of every item the server listed or
        /// the client changed.
        /// </summary>
        private string ProvideItemDataRequest()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(@"<?xml version=""1.0"" encoding=""utf-8""?>" +
                  "<C:addressbook-multiget xmlns:C=\"urn:ietf:params:xml:ns:carddav\"><D:prop xmlns:D=\"DAV:\"><D:getetag /><C:address-data/></D:prop>");

            for (int i = 0; i < Items.Count; i++)
            {
                if ((Items[i].ItemState & ItemState.UpdatedInClient) > 0 || (Items[i].ItemState & ItemState.UpdatedInServer) > 0
                    || (Items[i].ItemState & ItemState.InsertedInServer) > 0)
                    sb.Append(@"<D:href xmlns:D=""DAV:"">" + Items[i].Referer + "</D:href>");
            }

            sb.Append("</C:addressbook-multiget>");
            return sb.ToString();
        }

        /// <summary>
        /// Refreshes the folder
        /// </summary>
        /// <param name="synchronizing">Determines whether the folder should synchronize.</param>
        public override void Refresh(bool synchronizing)
        {
            try
            {
                // Order matters: local state is loaded, local changes pushed, the listing read,
                // then contents fetched for the entries that listing marked.
                LoadFromSynchronizer();

                SyncToServer();

                // Both branches send the same body builder's output; only the verb differs, and
                // sync-mode merging applies only when the server supports sync and the caller
                // asked for it.
                if (SupportSync)
                    Items.DispatchList(((CardDav)((CardCollection)this.Collection).Parent).
                      Report(Referer, ProvideListRequest(synchronizing), 1), SupportSync & synchronizing);
                else
                    Items.DispatchList(((CardDav)((CardCollection)this.Collection).Parent).
                       PropFind(Referer, ProvideListRequest(synchronizing), 1), SupportSync & synchronizing);

                Items.DispatchListData(((CardDav)((CardCollection)this.Collection).Parent).
                  Report(Referer, ProvideItemDataRequest(), 1));
            }
            finally
            {
                // Runs even when a request or XML parse throws, so whatever state was reached is
                // still saved.
                SaveToSynchronizer();
            }
        }
    }
}
