using System;
using System.Text;
using BRIRENEX.Cloud.Base;
using BRIRENEX.vFormats;

namespace BRIRENEX.Cloud.Dav
{
    /// <summary>
    /// Represents an item of the vCard Dav folder.
    /// </summary>
    public sealed class CardDavItem : DavItem<vCard, CardDavItem>
    {
        /// <summary>
        /// Specifies the vCard component.
        /// </summary>
        public vCard vCard
        {
            get { return vFormat; }
            set { vFormat = value; }
        }

        /// <summary>
        /// Constructs a new instance of the <see cref="CardDavItem"/>.
        /// </summary>
        /// <param name="parent">Reference to the parent object.</param>
        public CardDavItem(object parent)
            : base(parent)
        {
            _vFormat = new vCard();
            _contentStream = new CloudStringStream();
        }

        /// <summary>
        /// Specifies a link to the CloudObject entity.
        /// </summary>
        protected internal override CloudBase CloudObject
        {
            // Walks item, collection, folder, folder collection to the owner; each cast throws if
            // the item sits in another kind of parent.
            get { return (CloudBase)((CardCollection)((CardDavCard)((CardDavItemCollection)this.Parent).Parent).Collection).Parent; }
            set { ((CardCollection)((CardDavCard)((CardDavItemCollection)this.Parent).Parent).Collection).Parent = value; }
        }

        /// <summary>
        /// Not currently supported.
        /// </summary>
        protected override object ItemsObject
        {
            get { throw new NotSupportedException(); }
        }

        /// <summary>
        /// Not currently supported.
        /// </summary>
        public override void Cleanup()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Returns the item caption.
        /// </summary>
        public override string DisplayText
        {
            get
            {
                // An explicit caption takes precedence; otherwise one is built from the contacts.
                if (!string.IsNullOrEmpty(base.DisplayText)) return base.DisplayText;
                StringBuilder text = new StringBuilder();
                foreach (vContact contact in this.vCard.Contacts)
                {
                    // Each name ends with a line break, so two contacts give "Ann Lee\r\n,Bob
                    // Roe\r\n" on Windows.
                    if (text.Length > 0)
                        text.Append(",");
                    if (!string.IsNullOrEmpty(contact.FullName))
                        text.AppendLine(contact.FullName);
                    else
                        text.AppendLine(contact.FirstName + " " + contact.LastName);
                }
                // Reached only when the card holds no contacts; a contact with no names still adds
                // a space and line break.
                if (text.Length == 0)
                    return "Empty item";
                return text.ToString();
            }
            set
            {
                base.DisplayText = value;
            }
        }

        /// <summary>
        /// Saves the vCard to the content stream and assigns a file name when none is set.
        /// </summary>
        protected override void SaveToStream()
        {
            // Storing needs at least one contact, because the default file name below is taken
            // from the first one.
            if (this.vCard.Contacts.Count == 0)
                throw new NotSupportedException("Cannot store empty vCard");
            base.SaveToStream();
            // The name is assigned after the base save, so an existing Referer is kept; a first
            // contact with Id "42" yields "42.vcf".
            if (string.IsNullOrEmpty(base.Referer))
                base.Referer = vCard.Contacts[0].Id + ".vcf";
        }
    }
}
