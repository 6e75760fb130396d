namespace BRIRENEX.Cloud.GoogleDrive {
	/// <summary>
	/// Metadata about file system feature availability.
	/// </summary>
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public sealed class Features: GoogleItemBase {

		/// <summary>
		/// The name of the feature.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "featureName")]
		public string FeatureName { get; set; }

		/// <summary>
		/// The request limit rate for this feature, in queries per second.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "featureRate")]
		public double FeatureRate { get; set; }
	}

	/// <summary>
	/// Collection of Features.
	/// </summary>
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public sealed class FeaturesCollection: GoogleCollectionBase<Features> { }
}
