/*
 * Data contracts for media metadata. Photo extends FileObject with tag, image, location, camera
 * and exposure fields, and Video extends Photo with duration and bit rate. Most numeric fields are
 * nullable, so keys missing from the payload stay null.
 */
using System;
using System.Runtime.Serialization;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.OneDrive
{
    #region Photo
    [Serializable]
    [DataContract]
    public class Photo : FileObject
    {

        [DataMember(Name = "tags_count")]
        public int? TagsCount { get; set; }
        [DataMember(Name = "tags_enabled")]
        public bool? TagsEnabled { get; set; }
        [DataMember(Name = "picture")]
        public string Picture { get; set; }
        /// <summary>
        /// "images" is deserialized as a nested ImageCollection.
        /// </summary>
        [DataMember(Name = "images")]
        public ImageCollection Images { get; set; }


        /// <summary>
        /// Parsed from WhenTakenString through Iso8601ToDateTime on every read. Assigning a value
        /// does nothing.
        /// </summary>
        public DateTime WhenTaken
        {
            get
            {
                return WhenTakenString.Iso8601ToDateTime();
            }
            set
            {

            }
        }


        [DataMember(Name = "when_taken")]
        public string WhenTakenString { get; set; }

        /// <summary>
        /// Heiht is the property that receives the "height" key.
        /// </summary>
        [DataMember(Name = "height")]
        public int? Heiht { get; set; }
        [DataMember(Name = "width")]
        public int? Width { get; set; }
        [DataMember(Name = "location")]
        public Location Location { get; set; }
        [DataMember(Name = "camera_make")]
        public string CameraMake { get; set; }
        [DataMember(Name = "camera_model")]
        public string CameaModel { get; set; }
        [DataMember(Name = "focal_ratio")]
        public double? FocalRatio { get; set; }
        [DataMember(Name = "focal_length")]
        public double? FocalLength { get; set; }
        /// <summary>
        /// The numerator and denominator are stored as separate values. No ratio is computed from
        /// them here.
        /// </summary>
        [DataMember(Name = "exposure_numerator")]
        public double? ExposureNumerator { get; set; }
        [DataMember(Name = "exposure_denominator")]
        public double? ExposureDonominator { get; set; }

    }
    #endregion

    #region Video

    [Serializable]
    [DataContract]
    public class Video : Photo
    {
        [DataMember(Name = "duration")]
        public double? Duration { get; set; }

        /// <summary>
        /// BitRate is not nullable, unlike Duration, so a payload without "bitrate" leaves 0 here,
        /// while Duration stays null.
        /// </summary>
        [DataMember(Name = "bitrate")]
        public double BitRate { get; set; }

    }
    #endregion
}
