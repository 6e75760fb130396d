/*
 * Small data contracts, each derived from LiveItemBase, for request and response bodies. They
 * cover a move or copy destination, a name and description pair, a share link, and a tag with its
 * user and x/y position. Each property is bound to its JSON key by DataMember.
 */
using System;
using System.Runtime.Serialization;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.OneDrive
{
    #region RequestMoveOrCopy

    /// <summary>
    /// Carries only the "destination" value for a move or copy request, in addition to whatever
    /// LiveItemBase supplies.
    /// </summary>
    [Serializable]
    [DataContract]
    public class RequestMoveOrCopy : LiveItemBase
    {
        [DataMember(Name = "destination")]
        public string Destination { get; set; }
    }
    #endregion


    #region ResourceProperty

    [Serializable]
    [DataContract]
    public class ResourceProperty : LiveItemBase
    {
        [DataMember(Name = "name")]
        public string Name { get; set; }
        [DataMember(Name = "description")]
        public string Description { get; set; }
    }
    #endregion
    #region Sharing


    [Serializable]
    [DataContract]
    public sealed class ShareInfo : LiveItemBase
    {
        [DataMember(Name = "link")]
        public string Link { get; set; }
    }
    #endregion

    #region TagObject
    [Serializable]
    [DataContract]
    public sealed class TagObject : LiveItemBase
    {
        [DataMember(Name = "id")]
        public string Id { get; set; }
        /// <summary>
        /// The tagged user is deserialized as a nested UserBase object.
        /// </summary>
        [DataMember(Name = "user")]
        public UserBase User { get; set; }

        /// <summary>
        /// X and Y are nullable, so a tag whose payload has no position leaves them null rather
        /// than zero.
        /// </summary>
        [DataMember(Name = "x")]
        public double? X { get; set; }

        [DataMember(Name = "y")]
        public double? Y { get; set; }

        /// <summary>
        /// Read from CreatedTimeString through Iso8601ToDateTime on every access. The setter
        /// ignores its value.
        /// </summary>
        public DateTime CreatedTime
        {
            get
            {
                return CreatedTimeString.Iso8601ToDateTime();
            }
            set
            {

            }
        }

        [DataMember(Name = "created_time")]
        public string CreatedTimeString { get; set; }
    }
    #endregion
}
