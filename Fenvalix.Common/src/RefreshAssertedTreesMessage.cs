
/*
 * Names the asserted target class to refresh; ScreenTypes defaults to Information_Records.
 */
namespace Fenvalix.Common
{
    public class RefreshAssertedTreesMessage
    {
        public EAssertedTargetClass TargetClass { get; set; }
        public EClzScreenTypes ScreenTypes { get; set; } = EClzScreenTypes.Information_Records;
    }
}
