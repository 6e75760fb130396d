namespace Fenvalix.Common
{
    /// <summary>
    /// NONE is 0; the table members run on to SUBJECT = 16.
    /// </summary>
    public enum EContentListTable : int
    {
        NONE = 0,
        NAME1LOOKUP,
        NAME2LOOKUP,
        NAME3LOOKUP,
        NAME4LOOKUP,
        LISTVALUELOOKUP,
        PLACEPART,
        ROLELOOKUP,
        EVENTTYPELOOKUP,
        GROUPTYPELOOKUP,
        SOURCEFIELDCONTENT,
        DOCUMENTCOMMONCONTENT,
        DOCUMENTDETAILSCONTENT,
        SOURCE,
        REPOSITORY,
        DOCUMENT,
        SUBJECT
    }
}
