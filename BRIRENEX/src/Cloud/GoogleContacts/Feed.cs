/*
 * Maps a feed's "entry" array to a list of Group objects; Items stays null when the key is absent.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.GoogleContacts {
    [Serializable]
    [DataContract]
    public class Feed {
        [DataMember(Name = "entry")]
        public List<Group> Items { get; set; }
    }
}
