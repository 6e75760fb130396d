/*
 * Reads one subject-document link record through the data access layer and copies its fields into
 * a new service-layer model, turning the stored numeric principal-subject flag into a bool.
 */
using Fenvalix.DataAccess;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Content Library 所有資料服務均存取於此
    /// </summary>
    public partial class DataContentLib
    {
        #region SUBJECTDOCUMENTLINK

        /// <summary>
        /// Looks the record up by the given id, then builds the model from it field by field.
        /// </summary>
        internal Models.SUBJECTDOCUMENTLINK GetSubjectDocumentLink(long subjectDocID)
        {
            var linkItem = DataSvc.GetDataAccess().GetRecord<SUBJECTDOCUMENTLINK>(subjectDocID);

            // ISPRINCIPALSUBJECT is true only when the stored value is 1, so 0 or 2 both give
            // false. SUBJECTDOCUMENTID is unwrapped with .Value, so the record must carry that id.
            Models.SUBJECTDOCUMENTLINK modelLink = new Models.SUBJECTDOCUMENTLINK()
            {
                ACTUALNAME1 = linkItem.ACTUALNAME1,
                ACTUALNAME2 = linkItem.ACTUALNAME2,
                ACTUALNAME3 = linkItem.ACTUALNAME3,
                ACTUALNAME4 = linkItem.ACTUALNAME4,
                DETAILLINEID = linkItem.DETAILLINEID,
                DOCUMENTID = linkItem.DOCUMENTID,
                ISPRINCIPALSUBJECT = linkItem.ISPRINCIPALSUBJECT == 1,
                SUBJECTID = linkItem.SUBJECTID,
                LINE = linkItem.LINE,
                PAGE = linkItem.PAGE,
                COLNUMBER = linkItem.COLNUMBER,
                ROLECODE = linkItem.ROLECODE,
                ROLECODE2 = linkItem.ROLECODE2,
                SUBJECTDOCUMENTID = linkItem.SUBJECTDOCUMENTID.Value,
                CREATEDBYID = linkItem.CREATEDBYID,
                CREATEDDATE = linkItem.CREATEDDATE,
                UPDATEDBYID = linkItem.UPDATEDBYID,
                UPDATEDDATE = linkItem.UPDATEDDATE,
            };

            return modelLink;
        }

        #endregion
    }
}
