/*
 * Home screen sections, each with a caption; Recent at 0 is the default, and Help is last at 5.
 */
namespace Fenvalix.Common
{
    public enum EHomeScreenTypes
    {
        [EnumLabel("Recent Databases")]
        Recent,
        [EnumLabel("Data Overview")]
        Info,
        [EnumLabel("External Links")]
        ExtLinks,
        [EnumLabel("Program Options")]
        Options,
        [EnumLabel("Program Tools")]
        Tools,
        [EnumLabel("Help")]
        Help
    }
}
