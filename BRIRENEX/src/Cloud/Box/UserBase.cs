/*
 * Minimal user reference used for creator, modifier, owner and enterprise fields: type, id, name
 * and login, all as raw strings.
 */
using System;
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public class UserBase : BoxItembase
    {
        [System.Runtime.Serialization.DataMember(Name = "type")]
        public string UserType { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "id")]
        public string Id { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "name")]
        public string Name { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "login")]
        public string Login { get; set; }
    }
}
