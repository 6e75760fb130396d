/*
 * Saves a subject-document link model to the database. A SUBJECTDOCUMENTID of zero or less means
 * the link is inserted; any other value means the existing row is updated. Both paths copy the
 * model's fields into a data-access record, setting the subject from the separate subjectID
 * argument. On insert, the new ID and the audit stamps are written back to the model. Errors are
 * logged and shown to the user, not thrown to the caller.
 */
using System;
using System.Linq;
using DA = Fenvalix.DataAccess;
using Cmn = Fenvalix.Common;
using System.Windows;
using System.Windows.Controls;
using Devart.Data.SQLite;
using System.Dynamic;
using System.Windows.Markup;
using System.Windows.Media.Media3D;

namespace Fenvalix.DataService
{
  public partial class DataContentLib
  {
    #region SUBJECTDOCUMENTLINK Methods

    // SAVE SUBJECTDOCUMENTLINK
    internal void SaveSubjectDocumentLink(Models.SUBJECTDOCUMENTLINK subjDocLink, long subjectID)
    {

      // The stored state is read from the ID alone: 0 or -1 takes the insert path, 15 takes the
      // update path.
      if (subjDocLink.SUBJECTDOCUMENTID <= 0)
      {
        try
        {
          // Each audit stamp the model leaves null is filled here, with the current researcher's
          // ID or the current UTC time; stamps already set are kept. ISPRINCIPALSUBJECT becomes 1
          // only for true, and both false and null become 0.
          var newSubjDocLink = new DA.SUBJECTDOCUMENTLINK()
          {
            ACTUALNAME1 = subjDocLink.ACTUALNAME1,
            ACTUALNAME2 = subjDocLink.ACTUALNAME2,
            ACTUALNAME3 = subjDocLink.ACTUALNAME3,
            ACTUALNAME4 = subjDocLink.ACTUALNAME4,
            DETAILLINEID = subjDocLink.DETAILLINEID,
            DOCUMENTID = subjDocLink.DOCUMENTID,
            ISPRINCIPALSUBJECT = (short)(subjDocLink.ISPRINCIPALSUBJECT == true ? 1 : 0),
            LINE = subjDocLink.LINE,
            PAGE = subjDocLink.PAGE,
            COLNUMBER = subjDocLink.COLNUMBER,
            ROLECODE = subjDocLink.ROLECODE,
            ROLECODE2 = subjDocLink.ROLECODE2,
            SUBJECTID = subjectID,
            CREATEDBYID = subjDocLink.CREATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,
            CREATEDDATE = subjDocLink.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
            UPDATEDBYID = subjDocLink.UPDATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,
            UPDATEDDATE = subjDocLink.UPDATEDDATE ?? DateTime.Now.ToUniversalTime()
          };

          // The ID returned by the insert is stored on the model, so saving the same model again
          // takes the update branch.
          subjDocLink.SUBJECTDOCUMENTID = DataSvc.GetDataAccess().InsertRecord<DA.SUBJECTDOCUMENTLINK>(newSubjDocLink);

          // The stamps are back-filled on the model. These are the values written by the insert.
          subjDocLink.CREATEDBYID = newSubjDocLink.CREATEDBYID;
          subjDocLink.CREATEDDATE = newSubjDocLink.CREATEDDATE;
          subjDocLink.UPDATEDBYID = newSubjDocLink.UPDATEDBYID;
          subjDocLink.UPDATEDDATE = newSubjDocLink.UPDATEDDATE;
        }
        catch (Exception x)
        {
          // The exception is logged and reported in a dialog, then the method returns normally, so
          // the model's ID is left unchanged.
          Cmn.LogUtil.LogException(x);
          DataSvc.DialogService().ShowExceptionMessage("The new subject-document link could not be added to the database.", "Contact Fenvalix support.", x.Message);
        }
      }
      else
      {
        try
        {
          // The creation stamps come from the model unchanged. The updater and update date are
          // always replaced with the current researcher and the current UTC time, whatever the
          // model held.
          var mSubjDoc = new DA.SUBJECTDOCUMENTLINK()
          {
            SUBJECTDOCUMENTID = subjDocLink.SUBJECTDOCUMENTID,
            ACTUALNAME1 = subjDocLink.ACTUALNAME1,
            ACTUALNAME2 = subjDocLink.ACTUALNAME2,
            ACTUALNAME3 = subjDocLink.ACTUALNAME3,
            ACTUALNAME4 = subjDocLink.ACTUALNAME4,
            DETAILLINEID = subjDocLink.DETAILLINEID,
            DOCUMENTID = subjDocLink.DOCUMENTID,
            ISPRINCIPALSUBJECT = (short)(subjDocLink.ISPRINCIPALSUBJECT == true ? 1 : 0),
            LINE = subjDocLink.LINE,
            PAGE = subjDocLink.PAGE,
            COLNUMBER = subjDocLink.COLNUMBER,
            ROLECODE = subjDocLink.ROLECODE,
            ROLECODE2 = subjDocLink.ROLECODE2,
            SUBJECTID = subjectID,
            CREATEDBYID = subjDocLink.CREATEDBYID,
            CREATEDDATE = subjDocLink.CREATEDDATE,
            UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
            UPDATEDDATE = DateTime.Now.ToUniversalTime()
          };

          DataSvc.GetDataAccess().UpdateRecord<DA.SUBJECTDOCUMENTLINK>(mSubjDoc);
        }
        catch (Exception x)
        {
          // The update path handles failures the same way: it logs, shows a dialog and returns.
          Cmn.LogUtil.LogException(x);
          DataSvc.DialogService().ShowExceptionMessage("The modified Subject-Document Link is missing from the database.", "Contact Fenvalix support.", x.Message);
        }
      }

    }

    #endregion

  }
}
