/*
 * Keeps a card folder's CardDavItem list in step with a CardDAV server by parsing two multistatus
 * replies. DispatchList reads the listing that CardDavCard.Refresh gets from a PROPFIND or a
 * sync-collection REPORT. It creates or reuses items by href, marks them InsertedInServer,
 * UpdatedInServer or DeletedInServer, stores the new sync token, and copies etag, dates and size.
 * DispatchListData then reads the addressbook-multiget reply and fills StringData of items already
 * present. Refresh calls DispatchList first, so the items named in the multiget body exist when
 * their data arrives.
 */
using System.Net;
using System.Xml;
using BRIRENEX.Cloud.Base;
using BRIRENEX.vFormats;

namespace BRIRENEX.Cloud.Dav
{
    /// <summary>
    /// Represents a card folder item collectrion
    /// </summary>
    public sealed class CardDavItemCollection : DavItemCollection<CardDavItem, vCard>
    {
        /// <summary>
        /// Constructs a new instance of the <see cref="CardDavItemCollection"/>.
        /// </summary>
        /// <param name="parent">Reference to the parent object.</param>
        public CardDavItemCollection(object parent)
            : base(parent)
        {
        }

        /// <summary>
        /// Constructs a new instance of the <see cref="CardDavItemCollection"/>.
        /// </summary>
        public CardDavItemCollection()
            : base()
        {
        }
        /// <summary>
        /// Gets a new object of <see cref="CardDavItem"/>.
        /// </summary>
        /// <param name="referer">An unique URI name.</param>
        /// <returns>A CardDavItem object.</returns>
        public override CardDavItem GetNew(string referer)
        {
            // The item is parented to this collection, and its CloudObject getter casts back
            // through this collection and its card folder to reach the account.
            return new CardDavItem(this) { Referer = referer };
        }

        /// <summary>
        /// Internal.
        /// </summary>
        /// <param name="xmlData">XML response of the list request.</param>
        /// <param name="synchronizing">Determines whether existing items are updated.</param>
        protected internal override void DispatchList(string xmlData, bool synchronizing)
        {
            // A full listing replaces the items; a sync reply lists only the changes since the
            // folder's token, so the items already read stay.
            if (!synchronizing) Clear();
            // This check comes after Clear, so an empty reply to a full listing leaves the
            // collection empty, while in sync mode it changes nothing.
            if (string.IsNullOrEmpty(xmlData)) return;
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xmlData);
            // Each direct child of the root is either a sync-token, present only in a
            // sync-collection reply, or a response; all other elements are ignored.
            for (int i = 0; i < doc.DocumentElement.ChildNodes.Count; i++)
            {
                CardDavItem item = null;

                switch (doc.DocumentElement.ChildNodes[i].LocalName)
                {
                    // The token is stored on the owning CardDavCard, and ProvideListRequest sends
                    // it back on the next synchronizing refresh so the server lists only later
                    // changes.
                    case "sync-token":
                        ((CardDavCard)this.Parent).SyncToken = doc.DocumentElement.ChildNodes[i].InnerText;
                        break;
                    case "response":
                        item = null;
                        // Children are read in document order, and the item is chosen at the href.
                        // Status or propstat children placed before the href are therefore
                        // skipped, because item is still null for them.
                        for (int j = 0; j < doc.DocumentElement.ChildNodes[i].ChildNodes.Count; j++)
                        {
                            if (doc.DocumentElement.ChildNodes[i].ChildNodes[j].LocalName == "href")
                            {
                                // When GetFileName gives an empty name for the href, break leaves
                                // the child loop and the whole response yields no item.
                                if (string.IsNullOrEmpty(
                                    CloudBase.GetFileName(doc.DocumentElement.ChildNodes[i].ChildNodes[j].InnerText)))
                                    break;
                                // A member the server removed (a sync reply lists it as 404 Not
                                // Found) marks its item deleted, which CleanUp drops, and makes none.
                                CloudStatus status = ResponseStatus(doc.DocumentElement.ChildNodes[i]);
                                // ResponseStatus scans every child of the response, so a
                                // member-level status placed after the href is still seen here.
                                if (status != null && status.StatusCode == HttpStatusCode.NotFound)
                                {
                                    // A 404 for an href not in the collection changes nothing, and
                                    // break leaves the response, so its propstat is never read.
                                    if (Exists(doc.DocumentElement.ChildNodes[i].ChildNodes[j].InnerText))
                                        this[doc.DocumentElement.ChildNodes[i].ChildNodes[j].InnerText].ItemState = Base.ItemState.DeletedInServer;
                                    break;
                                }
                                // In sync mode an href already present is reused and marked
                                // UpdatedInServer, keeping its current data until the multiget
                                // refills it. An unseen href gets a new item marked
                                // InsertedInServer.
                                if (synchronizing)
                                {
                                    item = Exists(doc.DocumentElement.ChildNodes[i].ChildNodes[j].InnerText) ? this[doc.DocumentElement.ChildNodes[i].ChildNodes[j].InnerText] : null;
                                    if (item != null)
                                        item.ItemState = Base.ItemState.UpdatedInServer;
                                    else
                                    {
                                        // The item starts with an empty referer; the same href
                                        // child then falls into the switch below, which sets the
                                        // real Referer.
                                        item = AddItem("");
                                        item.ItemState = Base.ItemState.InsertedInServer;
                                    }
                                }
                                else
                                {
                                    // A full listing has already cleared the collection, so every
                                    // listed href becomes a new item.
                                    item = AddItem("");
                                    item.ItemState = Base.ItemState.InsertedInServer;
                                }
                            }
                            // Skips children until the href has produced an item, and skips the
                            // whole response after a break above.
                            if (item == null) continue;

                            switch (doc.DocumentElement.ChildNodes[i].ChildNodes[j].LocalName)
                            {
                                case "href":
                                    // Runs for the same href child that just created or found the
                                    // item, so the item is addressable by that href from here on.
                                    item.Referer = doc.DocumentElement.ChildNodes[i].ChildNodes[j].InnerText;
                                    break;
                                case "status":
                                    // The status line is kept as raw text; only ResponseStatus
                                    // parses it, and only to detect 404.
                                    item.Status = doc.DocumentElement.ChildNodes[i].ChildNodes[j].InnerText;
                                    break;
                                case "propstat":
                                    for (int k = 0; k < doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes.Count; k++)
                                    {
                                        if (doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].LocalName ==
                                            "prop")
                                        {
                                            for (int l = 0; l < doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].ChildNodes.Count; l++)
                                            {
                                                switch (
                                                  doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].ChildNodes[
                                                    l].LocalName)
                                                {
                                                    // ProvideListRequest asks only for getetag and
                                                    // getcontenttype, so this runs only if a server
                                                    // sends address-data in the listing anyway; normally
                                                    // DispatchListData fills it.
                                                    case "address-data":
                                                        item.StringData =
                                                          doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].
                                                            ChildNodes[l].InnerText;
                                                        break;
                                                    case "creationdate":
                                                        // An empty value gives null. Convert.ToDateTime
                                                        // parses with the current culture, and text it
                                                        // cannot parse throws FormatException, ending the
                                                        // dispatch partway through.
                                                        item.CreationDateTime = string.IsNullOrEmpty(
                                                                                  doc.DocumentElement.ChildNodes[i].ChildNodes
                                                                                    [j].ChildNodes[k].ChildNodes[l].InnerText)
                                                                                  ? (System.DateTime?)null
                                                                                  : System.Convert.ToDateTime(
                                                                                    doc.DocumentElement.ChildNodes[i].
                                                                                      ChildNodes[j].ChildNodes[k].ChildNodes[
                                                                                        l].InnerText);
                                                        break;
                                                    case "getetag":
                                                        // The ETag is stored exactly as the element's text,
                                                        // including any quotes the server wraps around it.
                                                        item.ETag = doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes
                                                                      [k].ChildNodes[l].InnerText;
                                                        break;
                                                    case "getlastmodified":
                                                        item.LastModifiedDateTime = string.IsNullOrEmpty(
                                                                                      doc.DocumentElement.ChildNodes[i].
                                                                                        ChildNodes[j].ChildNodes[k].ChildNodes[l].InnerText)
                                                                                      ? (System.DateTime?)null
                                                                                      : System.Convert.ToDateTime(
                                                                                        doc.DocumentElement.ChildNodes[i].
                                                                                          ChildNodes[j].ChildNodes[k].
                                                                                          ChildNodes[l].InnerText);
                                                        break;
                                                    case "displayname":
                                                        // Value on an element is null, so
                                                        // this clears the caption and the getter falls back
                                                        // to contact names.
                                                        item.DisplayText =
                                                          doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].
                                                            ChildNodes[l].Value;
                                                        break;
                                                    case "getcontentlength":
                                                        // An empty length gives 0; text that is not an
                                                        // integer throws FormatException, and a value beyond
                                                        // long range throws OverflowException.
                                                        item.Size = (string.IsNullOrEmpty(
                                                                                    doc.DocumentElement.ChildNodes[i].ChildNodes
                                                                                      [j].ChildNodes[k].ChildNodes[l].InnerText) ? 0 : System.Convert.ToInt64(
                                                                                    doc.DocumentElement.ChildNodes[i].
                                                                                      ChildNodes[j].ChildNodes[k].
                                                                                      ChildNodes[l].InnerText));
                                                        break;
                                                }
                                            }
                                        }
                                    }
                                    break;
                            }
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// The status a response gives for the member itself (not one of a propstat), or null.
        /// </summary>
        private static CloudStatus ResponseStatus(XmlNode response)
        {
            // Only direct children are checked, so statuses nested inside propstat elements are
            // ignored. The first status found is the one returned.
            foreach (XmlNode node in response.ChildNodes)
                if (node.LocalName == "status")
                    return CloudBase.SeparateStatus(node.InnerText);
            // Null means the response carried no member-level status, which DispatchList treats as
            // not deleted.
            return null;
        }

        protected internal override void DispatchListData(string xmlData)
        {
            // An empty reply leaves every item's data as it was.
            if (string.IsNullOrEmpty(xmlData)) return;
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xmlData);
            // The multiget reply has one response per href that ProvideItemDataRequest listed:
            // items changed in the client, updated in the server or inserted from the server.
            for (int i = 0; i < doc.DocumentElement.ChildNodes.Count; i++)
            {
                if (doc.DocumentElement.ChildNodes[i].LocalName == "response")
                {
                    CardDavItem item = null;
                    for (int j = 0; j < doc.DocumentElement.ChildNodes[i].ChildNodes.Count; j++)
                    {
                        string tagName = doc.DocumentElement.ChildNodes[i].ChildNodes[j].LocalName;
                        switch (tagName)
                        {
                            case "href":
                                // The indexer resolves the href to the item DispatchList created
                                // or reused; a propstat that comes before the href is skipped
                                // because item is still null.
                                item = this[doc.DocumentElement.ChildNodes[i].ChildNodes[j].InnerText];
                                break;
                            case "propstat":
                                if (item != null)
                                    for (int k = 0; k < doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes.Count; k++)
                                    {
                                        if (doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].LocalName == "prop")
                                        {
                                            for (int l = 0; l < doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].ChildNodes.Count; l++)
                                            {
                                                // Only address-data is read here; the getetag the
                                                // multiget also asks for is not stored, so ETag
                                                // keeps the value from the listing.
                                                if (doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].ChildNodes[l].LocalName == "address-data")
                                                    item.StringData = doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].ChildNodes[l].InnerText;
                                            }
                                        }
                                    }
                                break;
                        }
                    }
                }
            }
        }
    }
}
