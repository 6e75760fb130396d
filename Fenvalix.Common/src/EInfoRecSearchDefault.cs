/*
 * Default search field for information records: record ID or personal file ID.
 */
namespace Fenvalix.Common
{
    public enum EInfoRecSearchDefault
    {
        InfoRecordID,
        PersonalFileID
    }
}
