namespace Fenvalix.Common
{
    //	These tab types symbolize 7 different editor standby views, each
    //             screen level describing an editor context based for a different
    //             entity type or common subentity type.  There will also be views that
    //             are perhaps more like panels which describe relationship
    //             types for specific situations
    //	When adding a new item at the end, to map with the icon name.
    public enum EScreenTabTypes
    {
        /// <summary>
        /// Tab icons are matched by position, so add new tabs only at the end. The labels are the
        /// tab captions, written in capitals.
        /// </summary>
        [EnumLabel("HOME")]
        Home,
        [EnumLabel("PLANNING")]
        Planning,
        [EnumLabel("REPOSITORIES")]
        Repositories,
        [EnumLabel("SOURCES")]
        Sources,
        [EnumLabel("INFORMATION RECORDS")]
        Information_Records,
        [EnumLabel("SUBJECTS")]
        Subjects,
        [EnumLabel("REPORTS")]
        Reports
    }
}
