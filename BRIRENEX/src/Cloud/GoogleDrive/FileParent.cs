/*
 * Describes one parent reference of a Drive item as a data contract, binding serialized keys such
 * as id, selfLink, parentLink and isRoot to properties.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.GoogleDrive
{
    [Serializable]
    [DataContract]
    public class FileParent : GoogleItemBase
    {
        [DataMember(Name = "Kind")]
        public string Kind { get; set; }

        [DataMember(Name = "id")]
        public string Id { get; set; }

        [DataMember(Name = "selfLink")]
        public string SelfLinks { get; set; }

        [DataMember(Name = "parentLink")]
        public string ParentLink { get; set; }

        /// <summary>
        /// Nullable, so a payload without isRoot stays null rather than false.
        /// </summary>
        [DataMember(Name = "isRoot")]
        public bool? IsRoot { get; set; }

    }
}
