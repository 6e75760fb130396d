/*
 * Carries optional source and repository IDs, an optional parent research task view model and an
 * IsNewDoc flag.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.DataService.Wrappers;

    public class SetInitialSourceMessage
    {
        public long? SourceID { get; set; }
        public long? RepositoryID { get; set; }
        public RESEARCHTASKVM ParentTask { get; set; }
        public bool IsNewDoc { get; set; }
    }
}
