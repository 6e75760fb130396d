/*
 * Defines support types for the cloud layer. These include a holder that keeps a web request and
 * its two streams together, two state-requirement exceptions, a share result record, shared
 * regular-expression patterns for JSON and email text, and ViewObject, a recursive key/value node
 * serialized by DataContract with lazily created child lists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Serialization;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Base
{
    #region Internal

    /// <summary>
    /// Groups an HttpWebRequest with its request and response streams so they can be passed around
    /// as one object.
    /// </summary>
    internal class RequestState
    {
        #region Properties

        public Stream RequestSteream { get; set; }
        public Stream ResponseSteream { get; set; }
        public HttpWebRequest Request { get; set; }

        #endregion
    }

    #endregion

    public class RequiredActiveStateException : ExceptionBase
    {
        #region Constructors

        public RequiredActiveStateException()
        {
        }

        #endregion
    }

    public class RequiredNonActiveStateException : ExceptionBase
    {
        #region Constructors

        public RequiredNonActiveStateException()
        {
        }

        #endregion
    }

    public class ShareResult
    {
        #region Properties

        public DateTime? Expiry { get; set; }
        public string Link { get; set; }
        public ShareVisibility Visibility { get; set; }

        #endregion
    }

    #region Classes

    #region UtilityRegExp

    public class UtilityRegExp
    {
        /// <summary>
        /// Matches a quoted key whose value is null, with trailing spaces and an optional comma,
        /// e.g. "name":null ,
        /// </summary>
        public static string JsonNullRegEx              = "[\"][a-zA-Z0-9_]*[\"]:null[ ]*[,]?";
        /// <summary>
        /// Matches arrays holding only nulls, e.g. [null, null], and also the empty array []
        /// through zero repetitions.
        /// </summary>
        public static string JsonNullArrayRegEx         = @"\[( *null *,? *)*]";
        /// <summary>
        /// The local part and each domain label must start and end with a letter or digit, and the
        /// final label must be 2 to 9 letters.
        /// </summary>
        public static string ValidEmailRegEx            = @"^([0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$";

        public UtilityRegExp()
        {
        }
    }

    #endregion

    [Serializable]
    [DataContract]
    public class ViewObject
    {
        private List<ViewObject> _items;
        private List<ViewObject> _viewState;

        [DataMember(Name = "key")]
        public object Key { get; set; }

        [DataMember(Name = "items")]
        public List<ViewObject> Items
        {
            // The getter stores the new list, so items added through it persist. This also covers
            // DataContract deserialization, which skips constructors and can leave the field null;
            // setting null gives a fresh empty list on the next read.
            get => _items = _items ?? new List<ViewObject>();
            set => _items   = value;
        }

        [DataMember(Name = "viewstates")]
        public List<ViewObject> ViewState
        {
            get => _viewState = _viewState ?? new List<ViewObject>();
            set => _viewState = value;
        }

        [DataMember(Name = "value")]
        public object Value { get; set; }
    }

    #endregion
}
