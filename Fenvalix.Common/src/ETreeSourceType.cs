/*
 * Tree source kinds; Undefined is 0, while None sits at 8.
 */
namespace Fenvalix.Common
{
    public enum ETreeSourceType
    {
        Undefined,
        AssertedTargetModel,
        MediaLinkModel,
        ATM,
        EventTree,
        Family,
        Fenvalix,
        Media,
        None,
        Research,
        SubjectBeh,
        Table
    }
}
