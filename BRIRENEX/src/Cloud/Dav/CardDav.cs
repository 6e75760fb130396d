/*
 * Discovers a CardDAV account's address books and keeps their contacts in memory. Opening resets
 * Url to UrlAddress, resolves the principal, asks it for the address book home, lists that home's
 * address book collections at Depth 1 and refreshes them. Each refresh reloads only the selected
 * address books and then rebuilds the flat Items list from them. Sync runs the same refresh with
 * Synchronizing set, so books that support sync-collection send their stored token.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.Dav
{
    /// <summary>
    /// CardDAV client: finds the principal and its address book home, lists the address books and
    /// reads their vCards.
    /// </summary>
    [DesignTimeVisible(true)]
    public class CardDav : DavBase<CardDavItem>, ISynchronizable
    {
        /// <summary>
        /// Close sets this to null, and the Cards getter then builds an empty collection on its
        /// next use.
        /// </summary>
        private CardCollection _cards;
        private readonly CardDavInfo _cardDavInfo;

        public CardDav()
        {
            SupportedHttpMethods = HttpRequestMethods.Get | HttpRequestMethods.Put | HttpRequestMethods.Delete | HttpRequestMethods.PropFind | HttpRequestMethods.Report;
            _cards = new CardCollection(this);
            _cardDavInfo = new CardDavInfo(this);
            // UploadTo sends this content type on PUT, so uploaded contacts go out as vCard text.
            DavContentType = "text/vcard; charset=utf-8";
        }

        [Browsable(false)]
        public CardCollection Cards
        {
            get { return _cards = _cards ?? new CardCollection(this); }
        }

        [Browsable(false)]
        public CardDavInfo CardDavInfo
        {
            get { return _cardDavInfo; }
        }

        protected override void Reset()
        {
            // Discovery restarts from the configured address each time, because OpenInit later
            // moves Url to the principal and then to the address book home.
            Url = UrlAddress;
            Cards.Clear();
        }

        protected override bool OpenInit()
        {
            OnBeginWork();
            try
            {
                // If the base open fails, this returns false before any discovery request, and the
                // finally block still ends the work bracket.
                if (!base.OpenInit()) return false;
                Reset();
                // This must come after Reset so the principal query goes to UrlAddress; if the
                // reply has no principal, PrincipalAddress stays at that address.
                LoadPricipalAddress();
                Url = PrincipalAddress;
                // Sets Url to the address book home.
                CardDavInfo.DispatchCardDavInfo(PropFind(Url, "<?xml version=\"1.0\" encoding=\"utf-8\"?><D:propfind xmlns:D=\"DAV:\"><D:prop><D:displayname /><addressbook-home-set xmlns=\"urn:ietf:params:xml:ns:carddav\" /></D:prop></D:propfind>", HttpDepth.Zero));
                // Depth one returns the home and its members, and only responses whose
                // resourcetype names an addressbook become folders.
                Cards.DispatchFolderList(PropFind(Url, "<?xml version=\"1.0\" encoding=\"utf-8\"?><D:propfind xmlns:D=\"DAV:\"><D:prop><D:displayname /><D:resourcetype /><D:supported-report-set /></D:prop></D:propfind>", HttpDepth.One));
                Refresh();
                return true;
            }
            finally
            {
                OnEndWork();
            }
        }

        protected internal override void FillItems()
        {
            Items.Clear();
            // Unselected address books add nothing, so Items holds just the contacts of the
            // selected books, in collection order.
            foreach (CardDavCard card in Cards)
                if (card.Selected)
                    Items.AddRange(card.Items);
        }

        public override void Sync()
        {
            // Refresh reads this flag: while it is true, books that support sync-collection send
            // their stored token and merge the changes instead of reloading.
            Synchronizing = true;
            try
            {
                Refresh();
            }
            finally
            {
                // The flag is cleared in finally so that a failed sync does not leave later plain
                // refreshes in sync mode.
                Synchronizing = false;
            }
        }

        public override void Refresh()
        {
            Cards.Refresh(Synchronizing);
            FillItems();
        }

        public override void Close()
        {
            base.Close();
            _cards = null;
            Items.Clear();
        }

        public override void CleanUp()
        {
            // FillItems puts the folders' own item objects into this list, so both lists must be
            // pruned, or the flat list would keep entries its folders dropped.
            Items.RemoveAll(item => item.ItemState == ItemState.DeletedInServer);
            foreach (CardDavCard card in Cards)
                card.Items.RemoveAll(item => item.ItemState == ItemState.DeletedInServer);
        }
    }

    /// <summary>
    /// The address books of a CardDav account.
    /// </summary>
    public class CardCollection : CloudStorageFolderCollection<CardDavCard>
    {
        public CardCollection(CardDav parent)
            : base(parent)
        {
        }

        public override CardDavCard Add(string referer)
        {
            var card = new CardDavCard(this) { Referer = referer };
            Add(card);
            return card;
        }

        internal override void DispatchFolderList(string xmlData)
        {
            // Any books found earlier are discarded, along with their selection and items.
            Clear();
            foreach (var response in DavXml.Responses(xmlData))
            {
                if (!DavXml.Contains(response.Value, "resourcetype", "addressbook")) continue;
                CardDavCard card = Add(response.Key);
                card.IsCardFolder = true;
                card.DisplayText = DavXml.Text(response.Value, "displayname");
                // This turns on the sync-collection REPORT path for the book in its Refresh.
                card.SupportSync = DavXml.Contains(response.Value, "supported-report-set", "sync-collection");
            }
        }

        public override void Refresh(bool synchronizing)
        {
            foreach (CardDavCard card in this)
                if (card.Selected)
                    card.Refresh(synchronizing);
        }
    }
}
