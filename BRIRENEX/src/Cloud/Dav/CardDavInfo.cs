/*
 * Parses a WebDAV multistatus reply about a CardDAV account and copies two properties onto the
 * owning CardDav object. The displayname becomes the parent's DisplayText. Each href inside
 * addressbook-home-set is stored in AddressBookHomeSet and also written to the parent's Url.
 * DispatchCardDavInfo walks fixed depths (root, response, propstat, prop, property) and ignores
 * elements found anywhere else. Matching uses LocalName only, so any namespace prefix is accepted.
 */
using System.Xml;

namespace BRIRENEX.Cloud.Dav
{
    /// <summary>
    /// Contains list of CardDav properties and DAV informations.
    /// </summary>
    public sealed class CardDavInfo
    {
        /// <summary>
        /// Constructs a new instance of the <see cref="CardDavInfo"/>.
        /// </summary>
        /// <param name="parent">Reference to the owning CardDav object.</param>
        public CardDavInfo(CardDav parent)
        {
            // The parent is required: DispatchCardDavInfo writes to it whenever a displayname or
            // home-set href appears.
            Parent = parent;
        }

        /// <summary>
        /// Url to address book home.
        /// </summary>
        public string AddressBookHomeSet { get; set; }

        internal CardDav Parent { get; set; }


        internal void DispatchCardDavInfo(string xmlData)
        {
            // A null or empty reply leaves both this object and the parent unchanged; malformed
            // XML makes LoadXml throw an XmlException.
            if (string.IsNullOrEmpty(xmlData)) return;
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xmlData);
            // Only direct children of the root are scanned, and the root element's own name is
            // never checked.
            for (int i = 0; i < doc.DocumentElement.ChildNodes.Count; i++)
            {
                switch (doc.DocumentElement.ChildNodes[i].LocalName)
                {
                    case "response":
                        for (int j = 0; j < doc.DocumentElement.ChildNodes[i].ChildNodes.Count; j++)
                        {
                            string tagName = doc.DocumentElement.ChildNodes[i].ChildNodes[j].LocalName;
                            switch (tagName)
                            {
                                case "propstat":
                                    for (int k = 0; k < doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes.Count; k++)
                                    {
                                        if (doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].LocalName == "prop")
                                        {
                                            for (int n = 0; n < doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].ChildNodes.Count; n++)
                                            {
                                                tagName = doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].ChildNodes[n].LocalName;
                                                switch (tagName)
                                                {
                                                    case "displayname":
                                                        // With several responses or displaynames, each one
                                                        // overwrites the last, so the final one in document
                                                        // order wins.
                                                        Parent.DisplayText = doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].ChildNodes[n].InnerText;
                                                        break;
                                                    case "addressbook-home-set":
                                                        for (int l = 0; l < doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].ChildNodes[n].ChildNodes.Count; l++)
                                                        {
                                                            if (doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].ChildNodes[n].ChildNodes[l].LocalName == "href")
                                                            {
                                                                // If more than one href is listed, the last one wins
                                                                // for both AddressBookHomeSet and the parent's Url.
                                                                AddressBookHomeSet = doc.DocumentElement.ChildNodes[i].ChildNodes[j].ChildNodes[k].ChildNodes[n].ChildNodes[l].InnerText;
                                                                Parent.Url = AddressBookHomeSet;
                                                            }
                                                        }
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
    }
}
