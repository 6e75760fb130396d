/*
 * Dropbox account details from JSON: referral link, display name, uid, country and quota info.
 * Folders is built lazily on first read with a single "Dropbox" entry, then kept for the life of
 * the object.
 */
using System;
using System.Runtime.Serialization;
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.Dropbox
{
    [Serializable, DataContract]
    public class Account : DropboxItemBase
    {
        [DataMember(Name = "referral_link")]
        public string ReferralLink { get; set; }

        [DataMember(Name = "display_name")]
        public string DisplayName { get; set; }

        [DataMember(Name = "uid")]
        public string UId { get; set; }

        [DataMember(Name = "country")]
        public string Country { get; set; }

        [DataMember(Name = "quota_info")]
        public QuoteInfo QuoteInfo { get; set; }

        public DropboxFolderCollection _folders;
        public DropboxFolderCollection Folders
        {
            get
            {
                // Built on first access rather than in Init, so the collection exists even before
                // any parent is set.
                if (_folders == null)
                {
                    _folders = new DropboxFolderCollection(this);

                    _folders.Add("Dropbox");
                }

                return _folders;
            }
        }

        protected override void Init()
        {
            base.Init();
        }
    }
}
