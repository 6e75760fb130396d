namespace Fenvalix.Common
{
    /// <summary>
    /// Asks the media panel of MediaOwnerType to add the file at FilePath (dropped, or copied
    /// from another record when IsCopy is set, then with its title, tags, description and filing
    /// reference).
    /// </summary>
    public class AddNewMediaFileMessage
    {
        public string FilePath { get; set; }
        public EMediaViewTypes MediaType { get; set; }
        public EMediaOwnerType MediaOwnerType { get; set; }
        public bool IsCopy { get; set; }
        public string Title { get; set; }
        public string Tags { get; set; }
        public string Description { get; set; }
        public string FileRef { get; set; }
    }
}
