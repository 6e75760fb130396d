/*
 * Defines the data contracts that the live API's profile, permission and quota JSON is read into,
 * each field matched by its DataMember name. Types derived from LiveItemBase carry a Parent link
 * that is not serialized, so after reading it must be set before anything climbs the chain to the
 * OneDrive object. User is the hub: ReadDriveInfo asks its direct parent for quota by the user's
 * Id and caches the result that the DriveInfo property serves, and Init must run before Folders
 * holds anything. Date fields keep the raw string and are parsed through Iso8601ToDateTime each
 * time they are read.
 */
using System;
using System.Runtime.Serialization;
using BRIRENEX.Cloud.Base;
using System.Runtime.Serialization.Json;
using System.IO;
using BRIRENEX.Common;
namespace BRIRENEX.Cloud.OneDrive
{
    #region LiveItemBase
    /// <summary>
    /// Common base for the serializable data types read from the live API.
    /// </summary>
    [Serializable]
    [DataContract]
    public class LiveItemBase : ILiveComponent
    {
        public LiveItemBase() { }

        /// <summary>
        /// Has no DataMember, so it is null after deserialization until a caller assigns it.
        /// </summary>
        protected object Parent { get; set; }

        /// <summary>
        /// Both the interface and subclasses read and write the one protected property, so the link
        /// set through either is seen by both.
        /// </summary>
        object ICloudComponent.Parent
        {
            get { return Parent; }
            set { Parent = value; }
        }

        /// <summary>
        /// Not cached: the chain is walked again on every read.
        /// </summary>
        OneDrive ILiveComponent.OneDrive
        {
            get { return FindOneDrive(Parent); }
        }

        /// <summary>
        /// Walks up the parent links to the OneDrive; null when the chain ends first.
        /// </summary>
        internal static OneDrive FindOneDrive(object parent)
        {
            // Each link that is not a OneDrive is cast to ICloudComponent to step upward, so a
            // parent of any other type throws InvalidCastException instead of ending the walk.
            for (object p = parent; p != null; p = ((ICloudComponent)p).Parent)
                if (p is OneDrive)
                    return (OneDrive)p;
            return null;
        }
    }
    #endregion

    #region UserBase
    [Serializable]
    [DataContract]
    public class UserBase : LiveItemBase
    {
        [DataMember(Name = "name")]
        public string Name { get; set; }
        /// <summary>
        /// ReadDriveInfo passes this value to GetQuota to pick whose quota is read.
        /// </summary>
        [DataMember(Name = "id")]
        public string Id { get; set; }
        public UserBase() { }
    }
    #endregion

    #region Addresses
    /// <summary>
    /// Not derived from LiveItemBase, so it has no Parent link and never takes part in
    /// FindOneDrive.
    /// </summary>
    [Serializable]
    [DataContract]
    public sealed class Addresses
    {
        [DataMember(Name = "personal")]
        public AddressDetails Personal { get; set; }
        [DataMember(Name = "business")]
        public AddressDetails Business { get; set; }
    }
    #endregion

    #region Email
    [Serializable]
    [DataContract]
    public sealed class Email
    {
        /// <summary>
        /// One string per kind of address rather than a list.
        /// </summary>
        [DataMember(Name = "preferred")]
        public string Preferred { get; set; }
        [DataMember(Name = "account")]
        public string Account { get; set; }
        [DataMember(Name = "personal")]
        public string Personal { get; set; }
        [DataMember(Name = "business")]
        public string Business { get; set; }
    }
    #endregion

    #region Phones
    [Serializable]
    [DataContract]
    public sealed class Phones
    {
        [DataMember(Name = "personal")]
        public string Personal { get; set; }
        [DataMember(Name = "business")]
        public string Business { get; set; }
        /// <summary>
        /// The member name ends in a space and matches only a key spelled with that space.
        /// </summary>
        [DataMember(Name = "mobile ")]
        public string Mobile { get; set; }
    }
    #endregion

    #region Work

    /// <summary>
    /// Employer is again a collection of Work, so the type can nest inside itself.
    /// </summary>
    [Serializable]
    [DataContract]
    public class Work : LiveItemBase
    {
        [DataMember(Name = "employer")]
        public WorkCollection Employer { get; set; }
        [DataMember(Name = "name")]
        public string Name { get; set; }
        public Work() { }
    }

    public class WorkCollection : LiveCollectionBase<Work> { }
    #endregion

    #region User

    /// <summary>
    /// Signed-in user profile together with quota, granted access rights and root folders.
    /// </summary>
    [Serializable]
    [DataContract]
    public class User : UserBase
    {
        [DataMember(Name = "first_name")]
        public string FirstName { get; set; }
        [DataMember(Name = "last_name")]
        public string LastName { get; set; }
        [DataMember(Name = "link")]
        public string Link { get; set; }
        /// <summary>
        /// Nullable, so a missing or null birth part stays null instead of becoming 0.
        /// </summary>
        [DataMember(Name = "birth_day")]
        public int? BirthDay { get; set; }
        [DataMember(Name = "birth_month")]
        public int? BirthMonth { get; set; }
        [DataMember(Name = "birth_year")]
        public int? BirthYear { get; set; }
        [DataMember(Name = "work")]
        public WorkCollection Work { get; set; }
        [DataMember(Name = "emails")]
        public Email Emails { get; set; }
        [DataMember(Name = "addresses")]
        public Addresses Addresses { get; set; }
        [DataMember(Name = "phones")]
        public Phones Phones { get; set; }
        [DataMember(Name = "locale")]
        public string Locale { get; set; }
        [DataMember(Name = "updated_time")]
        public string UpdatedTimeString { get; set; }

        /// <summary>
        /// Parsed on each read: a string with Z or an offset gives a Utc value, one without gives
        /// Unspecified, and a null or empty string gives DateTime.MinValue.
        /// </summary>
        public DateTime UpdatedTime
        {
            get
            {
                // Parsing a null or badly formed string fails here, not during deserialization.
                return UpdatedTimeString.Iso8601ToDateTime();

            }
        }

        /// <summary>
        /// Neither this nor PermissionObjects is a DataMember, so reading a profile leaves both
        /// null until a caller sets them.
        /// </summary>
        public Permission Permission { get; set; }

        public PermissionObject PermissionObjects { get; set; }

        /// <summary>
        /// Shared by the DriveInfo property and ReadDriveInfo, so either one fills the cache for
        /// the other.
        /// </summary>
        private DriveInfo _driveInfo;

        /// <summary>
        /// Quota is read from the server on first access and cached afterwards; setting null makes
        /// the next read fetch it again.
        /// </summary>
        public DriveInfo DriveInfo
        {
            get
            {
                // If ReadDriveInfo returns null, the field stays null and the next read asks the
                // server again.
                _driveInfo = _driveInfo ?? ReadDriveInfo();
                return _driveInfo;
            }
            set
            {
                _driveInfo = value;
            }
        }

        /// <summary>
        /// Not serialized and null until Init runs.
        /// </summary>
        private CloudStorageFolderCollection<OneDriveFolder> _folders;
        public CloudStorageFolderCollection<OneDriveFolder> Folders
        {
            get { return _folders; }
            set { _folders = value; }
        }

        public void ReadPermissions()
        {
        }

        /// <summary>
        /// Base Parent must be the OneDrive instance, otherwise the cast throws.
        /// </summary>
        public DriveInfo ReadDriveInfo()
        {
            // Uses the direct parent rather than FindOneDrive, so a User attached deeper in the
            // chain fails here. The result replaces any value set earlier through the DriveInfo
            // setter.
            _driveInfo = ((OneDrive)base.Parent).GetQuota(base.Id);
            return _driveInfo;
        }

        /// <summary>
        /// Creates two root folders: the drive itself and the items shared with the user.
        /// </summary>
        public void Init()
        {

            // A second call replaces the collection, so folders gathered in an earlier one are
            // dropped.
            _folders = new OneDriveFolderCollection(this);
            // The drive root is added first and the shared folder second, which fixes their order
            // in the collection.
            _folders.Add("me/skydrive");
            _folders.Add("me/skydrive/shared");
        }

    }
    #endregion
    #region Permission
    /// <summary>
    /// Each scope comes back as a number; only 1 counts as granted.
    /// </summary>
    [Serializable]
    [DataContract]
    public class PermissionObject : LiveItemBase
    {
        [DataMember(Name = "wl.birthday")]
        public int? BirthDay { get; set; }
        [DataMember(Name = "wl.calendars")]
        public int? Calendars { get; set; }
        [DataMember(Name = "wl.calendars_update")]
        public int? CalendarsUpdate { get; set; }
        [DataMember(Name = "wl.contacts_birthday")]
        public int? ContactsBirthDay { get; set; }
        [DataMember(Name = "wl.contacts_create")]
        public int? ContactsCreate { get; set; }
        [DataMember(Name = "wl.contacts_calendars")]
        public int? ContactsCalendars { get; set; }
        [DataMember(Name = "wl.contacts_photos")]
        public int? ContactsPhotos { get; set; }
        [DataMember(Name = "wl.contacts_skydrive")]
        public int? ContactsSkydrive { get; set; }
        [DataMember(Name = "wl.emails")]
        public int? Emails { get; set; }
        [DataMember(Name = "wl.events_create")]
        public int? EventsCreate { get; set; }
        [DataMember(Name = "wl.imap")]
        public int? IMap { get; set; }
        [DataMember(Name = "wl.phone_numbers")]
        public int? PhoneNumbers { get; set; }
        [DataMember(Name = "wl.photos")]
        public int? Photos { get; set; }
        [DataMember(Name = "wl.postal_addresses")]
        public int? PostalAddresses { get; set; }
        [DataMember(Name = "wl.share")]
        public int? Share { get; set; }
        [DataMember(Name = "wl.skydrive")]
        public int? OneDrive { get; set; }
        [DataMember(Name = "wl.skydrive_update")]
        public int? OneDriveUpdate { get; set; }
        [DataMember(Name = "wl.work_profile")]
        public int? WorkProfile { get; set; }

        /// <summary>
        /// Combines the granted scopes into flags; for example BirthDay = 1 and Photos = 1 give
        /// BirthDay | Photos, while null or 0 adds nothing.
        /// </summary>
        public Permission Permission
        {
            get
            {
                return
                (
                   (BirthDay == 1 ? Permission.BirthDay : Permission.None) |
                   (Calendars == 1 ? Permission.Calendars : Permission.None) |
                   (CalendarsUpdate == 1 ? Permission.CalendarsUpdate : Permission.None) |
                   (ContactsBirthDay == 1 ? Permission.ContactsBirthDay : Permission.None) |
                   (ContactsCreate == 1 ? Permission.ContactsCreate : Permission.None) |
                   (ContactsCalendars == 1 ? Permission.ContactsCalendars : Permission.None) |
                   (ContactsPhotos == 1 ? Permission.ContactsPhotos : Permission.None) |
                   (ContactsSkydrive == 1 ? Permission.ContactsSkydrive : Permission.None) |
                   (Emails == 1 ? Permission.Emails : Permission.None) |
                   (EventsCreate == 1 ? Permission.EventsCreate : Permission.None) |
                  (IMap == 1 ? Permission.IMap : Permission.None) |
                  (PhoneNumbers == 1 ? Permission.PhoneNumbers : Permission.None) |
                   (Photos == 1 ? Permission.Photos : Permission.None) |
                   (PostalAddresses == 1 ? Permission.PostalAddresses : Permission.None) |
                   (Share == 1 ? Permission.Share : Permission.None) |
                   (OneDrive == 1 ? Permission.OneDrive : Permission.None) |
                   (OneDriveUpdate == 1 ? Permission.OneDriveUpdate : Permission.None) |
                   (WorkProfile == 1 ? Permission.WorkProfile : Permission.None)


                );
            }
        }
    }
    #endregion

    #region DriveInfo
    /// <summary>
    /// Storage quota in bytes; each figure also comes as a text version.
    /// </summary>
    [Serializable]
    [DataContract]
    public class DriveInfo : LiveItemBase
    {
        /// <summary>
        /// The server "id" field is mapped to Name.
        /// </summary>
        [DataMember(Name = "id")]
        public string Name { get; set; }

        /// <summary>
        /// Held as long, so byte counts above the int range still deserialize.
        /// </summary>
        [DataMember(Name = "quota")]
        public long Quota { get; set; }

        [DataMember(Name = "quota_text")]
        public string QuotaText { get; set; }

        [DataMember(Name = "available")]
        public long Available { get; set; }

        [DataMember(Name = "available_text")]
        public string AvailableText { get; set; }

        [DataMember(Name = "used")]
        public long Used { get; set; }

        [DataMember(Name = "used_text")]
        public string UsedText { get; set; }

        [DataMember(Name = "weekly")]
        public long Weekly { get; set; }

        [DataMember(Name = "weekly_text")]
        public string WeeklyText { get; set; }

        /// <summary>
        /// Kept as text so a missing or odd value does not fail deserialization; only reading
        /// FirstUploadAt parses it.
        /// </summary>
        [DataMember(Name = "first_upload_at")]
        public string FirstUploadAtString { get; set; }

        public DateTime FirstUploadAt
        {
            get
            {
                return FirstUploadAtString.Iso8601ToDateTime();
            }
        }
        [DataMember(Name = "last_upload_at")]
        public string LastUploadAtString { get; set; }

        /// <summary>
        /// Follows the same rules as FirstUploadAt: recomputed on each read, with MinValue for an
        /// empty string.
        /// </summary>
        public DateTime LastUploadAt
        {
            get
            {
                return LastUploadAtString.Iso8601ToDateTime();
            }
        }

    }
    #endregion
}
