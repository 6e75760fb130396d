/*
 * Holds a contacts response whose top-level "feed" object is read into Items.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.GoogleContacts
{
    [Serializable]
    [DataContract]
    public class Contacts : GoogleContactsItemBase
    {
        [DataMember(Name = "feed")]
        public Items Items { get; set; }
    }
}
