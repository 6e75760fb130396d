/*
 * Saves source template formats with their field descriptors, and manages the one subject view
 * model held in CurrentSubjectVM. SaveSourceTemplateFormat reads the change tracking on the
 * descriptor collection and hands each removed, added or modified item to a private delete, insert
 * or update helper. Each helper catches, logs and shows its own errors, so one failing row does
 * not stop the others. The subject methods clear CurrentSubjectVM before creating or loading a new
 * one. SaveCurrentSubject works inside a database transaction and uses the nullable
 * SaveFenvalixDBTransaction flag, shared with CancelSubjectSave, to choose between commit,
 * rollback or a plain failure report.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using SOURCEFIELDDESCRIPTOR = Fenvalix.Models.SOURCEFIELDDESCRIPTOR;
using SRDESCRIPTOR = Fenvalix.DataAccess.SOURCEFIELDDESCRIPTOR;

namespace Fenvalix.DataService
{
  public partial class DataContentLib
  {
    #region Source Templates methods

    /// <summary>
    /// Persists a template format screen: first the selected template itself, then the descriptor
    /// rows, then resets all change tracking on the format view model.
    /// </summary>
    public void SaveSourceTemplateFormat(SourceTemplateFormatModelVM SourceTemplateFormat)
    {
      // The user is asked only when no template is selected; answering No returns with nothing
      // saved, while Yes carries on and saves only the descriptor collection changes.
      if (SourceTemplateFormat.CurrentSourceTemplate == null && !DataSvc.DialogService().ShowYesNoMessage("Ensure the currently selected source template format changes have been saved.  If okay to proceed, select Yes",
        "Warning: Data not as expected.", MessageBoxButtonDefault.Button2)) { return; }

      // The template is written only when flagged as changed, so an unchanged selection causes no
      // database call.
      if (SourceTemplateFormat.CurrentSourceTemplate != null && SourceTemplateFormat.CurrentSourceTemplate.IsChanged)
      {
        SaveSourceTemplate(SourceTemplateFormat.CurrentSourceTemplate);

        //This prevents new SourceTemplate after insert from demanding an UPDATE when double saving (via another record selected before save executed)
        SourceTemplateFormat.CurrentSourceTemplate.AcceptChanges();
      }
      // Removals run before additions and modifications, and they are keyed by template and info
      // type codes rather than by row id, so a pair of codes that was removed and re-added is
      // deleted before its new row is inserted.
      if (SourceTemplateFormat.CFieldDescriptors.IsChanged)
      {
        foreach (SOURCEFIELDDESCRIPTORVM sfm in SourceTemplateFormat.CFieldDescriptors.RemovedItems)
        {
          // A null code becomes 0 through GetValueOrDefault, so the delete is still issued, with 0
          // in place of the missing code.
          DeleteSourceFieldDescriptor(sfm.Model.SOURCETEMPLATECODE.GetValueOrDefault(), sfm.Model.INFOTYPECODE.GetValueOrDefault());
        }

        foreach (SOURCEFIELDDESCRIPTORVM sfm in SourceTemplateFormat.CFieldDescriptors.AddedItems)
        {
          // The insert helper writes the new LINKID back into this model.
          InsertSourceFieldDescriptor(sfm.Model);
        }
        foreach (SOURCEFIELDDESCRIPTORVM sfm in SourceTemplateFormat.CFieldDescriptors.ModifiedItems)
        {
          // The update helper itself skips items whose IsChanged is false.
          SaveSourceFieldDescriptor(sfm);
        }
      }
      // Tracking is reset even if a helper failed, because the helpers swallow their exceptions
      // after reporting them.
      SourceTemplateFormat.AcceptChanges();
    }

    /// <summary>
    /// Returns a Source Field Descriptor from the database, given the src temp code and the infotype code.
    /// </summary>
    /// <param name="sourceTemplateCode">The source template code.</param>
    /// <param name="infoTypeCode">The info type code.</param>
    /// <param name="infoTypeLabel">The info type label.</param>
    /// <param name="IsNew">Whether the descriptor is new (no error is reported if it is missing).</param>
    /// <returns>SOURCEFIELDDESCRIPTOR.</returns>
    public SOURCEFIELDDESCRIPTOR GetSourceFieldDescriptor(long sourceTemplateCode, long infoTypeCode, string infoTypeLabel, bool IsNew = false)
    {
      // The defaults are what the caller gets when a code is not positive or the lookup fails: for
      // example label width 100, control width 250, sequence 99, visible, not required, and the
      // label used as both name and edit form label.
      SOURCEFIELDDESCRIPTOR sfd = new SOURCEFIELDDESCRIPTOR
      {
        LINKID = 0,
        FIELDDESCCODE = null,
        SOURCETEMPLATECODE = sourceTemplateCode,
        INFOTYPECODE = infoTypeCode,
        InfoTypeName = infoTypeLabel,
        EDITFORMLABEL = infoTypeLabel,
        LABELWIDTH = 100,
        CONTROLWIDTH = 250,
        C3FIELDID = null,
        SEQUENCENO = 99,
        COLUMNNO = 0,
        LANGUAGE = 1,
        ATTRIBUTE = "",
        CITATIONFORM = 0,
        HELPTEXT = "",
        LEFTDELIM = "",
        OPTIONALFLAG = 0,
        PRIVACYFLAG = 0,
        RIGHTDELIM = "",
        SAMPLETEXT = "",
        ISVISIBLE = true,
        ISREQUIRED = false,
        UPDATEDDATE = DateTime.Now.ToUniversalTime()
      };

      // Both codes must be positive; for example, a template code of 0 for an unsaved template
      // returns the defaults without touching the database.
      if (sourceTemplateCode > 0 && infoTypeCode > 0)
      {
        try
        {
          // A null result would throw at the first field copy, and that exception is handled by
          // the same catch as a failed lookup.
          SRDESCRIPTOR dbsfd = DataSvc.GetDataAccess().GetSrcFieldDescriptorByCodes(sourceTemplateCode, infoTypeCode);

          // LINKID and InfoTypeName are never copied from the row, so they keep 0 and the passed
          // label.
          sfd.FIELDDESCCODE = dbsfd.FIELDDESCCODE;
          sfd.SOURCETEMPLATECODE = dbsfd.SOURCETEMPLATECODE;
          sfd.INFOTYPECODE = dbsfd.INFOTYPECODE;
          sfd.CONTROLWIDTH = dbsfd.CONTROLWIDTH;
          sfd.LABELWIDTH = dbsfd.LABELWIDTH;
          sfd.EDITFORMLABEL = dbsfd.EDITFORMLABEL;
          sfd.C3FIELDID = dbsfd.C3FIELDID;
          sfd.SEQUENCENO = dbsfd.SEQUENCENO;
          sfd.ATTRIBUTE = dbsfd.ATTRIBUTE;
          sfd.CITATIONFORM = dbsfd.CITATIONFORM;
          sfd.HELPTEXT = dbsfd.HELPTEXT;
          sfd.COLUMNNO = dbsfd.COLUMNNO;
          sfd.LANGUAGE = dbsfd.LANGUAGE;
          sfd.LEFTDELIM = dbsfd.LEFTDELIM;
          // The flag values are cast to short to fit the model's field type.
          sfd.OPTIONALFLAG = (short)dbsfd.OPTIONALFLAG;
          sfd.PRIVACYFLAG = (short)dbsfd.PRIVACYFLAG;
          sfd.RIGHTDELIM = dbsfd.RIGHTDELIM;
          sfd.SAMPLETEXT = dbsfd.SAMPLETEXT;
          // The row stores the two booleans as numbers; only exactly 1 maps to true, so a stored 2
          // gives false.
          sfd.ISVISIBLE = dbsfd.ISVISIBLE == 1;
          sfd.ISREQUIRED = dbsfd.ISREQUIRED == 1;
          // The stored date replaces the current UTC time that was set as a default.
          sfd.UPDATEDDATE = dbsfd.UPDATEDDATE;
        }
        catch (Exception exc)
        {
          // When IsNew is set, a missing row is expected and nothing is logged or shown; in every
          // case the method still returns the descriptor, holding any fields copied before the
          // failure.
          if (!IsNew)
          {
            LogUtil.LogException(exc);
            DataSvc.DialogService().ShowExceptionMessage("Selected Source Field Descriptor is missing from the database", "Contact Fenvalix support.", exc.Message, true);
          }
        }
      }
      return sfd;
    }

    /// <summary>
    /// Inserts a new database row built from the model, generating a fresh FIELDDESCCODE with
    /// UniqueID.NewID instead of using the model's own code.
    /// </summary>
    private void InsertSourceFieldDescriptor(SOURCEFIELDDESCRIPTOR model)
    {
      try
      {
        // The booleans are stored as 1 or 0; comparing with false means any value other than
        // false, including null if the property allows it, is stored as 1. The model's UPDATEDDATE
        // is kept as is.
        SRDESCRIPTOR mod = new SRDESCRIPTOR
        {
          FIELDDESCCODE = UniqueID.NewID(),
          SOURCETEMPLATECODE = model.SOURCETEMPLATECODE,
          INFOTYPECODE = model.INFOTYPECODE,
          EDITFORMLABEL = model.EDITFORMLABEL,
          CONTROLWIDTH = model.CONTROLWIDTH,
          LABELWIDTH = model.LABELWIDTH,
          C3FIELDID = model.C3FIELDID,
          SEQUENCENO = model.SEQUENCENO,
          ATTRIBUTE = model.ATTRIBUTE,
          CITATIONFORM = model.CITATIONFORM,
          HELPTEXT = model.HELPTEXT,
          COLUMNNO = model.COLUMNNO,
          LANGUAGE = model.LANGUAGE,
          LEFTDELIM = model.LEFTDELIM,
          OPTIONALFLAG = (short)model.OPTIONALFLAG,
          PRIVACYFLAG = (short)model.PRIVACYFLAG,
          RIGHTDELIM = model.RIGHTDELIM,
          SAMPLETEXT = model.SAMPLETEXT,
          ISVISIBLE = (short)(model.ISVISIBLE != false ? 1 : 0),
          ISREQUIRED = (short)(model.ISREQUIRED != false ? 1 : 0),
          UPDATEDDATE = model.UPDATEDDATE
        };

        // Only the LINKID returned by the insert is written back; the generated FIELDDESCCODE does
        // not reach the model.
        model.LINKID = DataSvc.GetDataAccess().InsertRecord(mod);
      }
      catch (Exception exc)
      {
        // The inner exception message, when present and not empty, is appended on a new line so
        // the dialog shows the underlying database error as well.
        string msg = exc.Message;
        if (exc.InnerException != null && (!string.IsNullOrEmpty(exc.InnerException.Message)))
          msg += (Environment.NewLine + exc.InnerException.Message);
        LogUtil.LogException(exc);
        DataSvc.DialogService().ShowExceptionMessage("The new Source Field Descriptor could not be added to the database.", "Contact Fenvalix support.", msg, true);
      }
    }
    /// <summary>
    /// Updates an existing row from the view model, keeping its LINKID and FIELDDESCCODE so the
    /// update targets the same record. Unlike the insert, UPDATEDDATE is set to the current UTC
    /// time.
    /// </summary>
    private void SaveSourceFieldDescriptor(SOURCEFIELDDESCRIPTORVM srcFieldDesc)
    {
      if (srcFieldDesc.IsChanged)
      {
        try
        {
          SRDESCRIPTOR mod = new SRDESCRIPTOR
          {
            LINKID = srcFieldDesc.LINKID,
            FIELDDESCCODE = srcFieldDesc.FIELDDESCCODE,
            SOURCETEMPLATECODE = srcFieldDesc.SOURCETEMPLATECODE,
            INFOTYPECODE = srcFieldDesc.INFOTYPECODE,
            CONTROLWIDTH = srcFieldDesc.CONTROLWIDTH,
            LABELWIDTH = srcFieldDesc.LABELWIDTH,
            EDITFORMLABEL = srcFieldDesc.EDITFORMLABEL,
            C3FIELDID = srcFieldDesc.C3FIELDID,
            SEQUENCENO = srcFieldDesc.SEQUENCENO,
            ATTRIBUTE = srcFieldDesc.ATTRIBUTE,
            CITATIONFORM = srcFieldDesc.CITATIONFORM,
            HELPTEXT = srcFieldDesc.HELPTEXT,
            COLUMNNO = srcFieldDesc.COLUMNNO,
            LANGUAGE = srcFieldDesc.LANGUAGE,
            LEFTDELIM = srcFieldDesc.LEFTDELIM,
            OPTIONALFLAG = (short)srcFieldDesc.OPTIONALFLAG,
            PRIVACYFLAG = (short)srcFieldDesc.PRIVACYFLAG,
            RIGHTDELIM = srcFieldDesc.RIGHTDELIM,
            SAMPLETEXT = srcFieldDesc.SAMPLETEXT,
            ISVISIBLE = (short)(srcFieldDesc.ISVISIBLE != false ? 1 : 0),
            ISREQUIRED = (short)(srcFieldDesc.ISREQUIRED != false ? 1 : 0),
            UPDATEDDATE = DateTime.Now.ToUniversalTime()
          };

          // A failing update is logged and reported, and the remaining modified items in the
          // caller's loop are still processed.
          DataSvc.GetDataAccess().UpdateRecord(mod);
        }
        catch (Exception exc)
        {
          LogUtil.LogException(exc);
          DataSvc.DialogService().ShowExceptionMessage("The modified Source Field Descriptor is missing from the database.", "Contact Fenvalix support.", exc.Message, true);
        }
      }
    }

    /// <summary>
    /// Deletes by the pair of template and info type codes, not by LINKID.
    /// </summary>
    private void DeleteSourceFieldDescriptor(long sourceTemplateCode, long infoTypeCode)
    {
      try
      {
        DataSvc.GetDataAccess().DeleteSrcFieldDescriptorByCodes(sourceTemplateCode, infoTypeCode);
      }
      catch (Exception exc)
      {
        LogUtil.LogException(exc);
        DataSvc.DialogService().ShowExceptionMessage("The Source Field Descriptor is missing from the database.", "Contact Fenvalix support.", exc.Message, true);
      }
    }

    /// <summary>
    /// Returns an InfoType List that is valid for source fields (cast as source defining or primary role)
    /// </summary>
    /// <returns>ObservableCollection&lt;IndexedNameListItem&gt;.</returns>
    public ObservableCollection<IndexedNameListItem> SourceFieldInfoTypeList()
    {
      // The list is filtered to info types flagged as source defining or primary role.
      return DataSvc.InfoTypeList(EInfoTypeFlag.SourceDefiningOrPrimaryRole);
    }

    #endregion




    #region Subject (Source) WPF Model Handling


    /// <summary>
    /// Clears the current subject.
    /// </summary>
    public void ClearCurrentSubject()
    {
      // Each collection is emptied before its reference is dropped, so any other holder of the
      // same collection instance, such as a bound view, sees it empty too.
      if (CurrentSubjectVM != null)
      {
        if (CurrentSubjectVM.CensusDocuments != null) { CurrentSubjectVM.CensusDocuments.Clear(); }
        CurrentSubjectVM.CensusDocuments = null;
        if (CurrentSubjectVM.Directories != null) { CurrentSubjectVM.Directories.Clear(); }
        CurrentSubjectVM.Directories = null;
        if (CurrentSubjectVM.CivilRecs != null) { CurrentSubjectVM.CivilRecs.Clear(); }
        CurrentSubjectVM.CivilRecs = null;
        if (CurrentSubjectVM.GenericRecs != null) { CurrentSubjectVM.GenericRecs.Clear(); }
        CurrentSubjectVM.GenericRecs = null;
        if (CurrentSubjectVM.CommunicationRecs != null) { CurrentSubjectVM.CommunicationRecs.Clear(); }
        CurrentSubjectVM.CommunicationRecs = null;
        if (CurrentSubjectVM.ReligiousRecs != null) { CurrentSubjectVM.ReligiousRecs.Clear(); }
        CurrentSubjectVM.ReligiousRecs = null;
        if (CurrentSubjectVM.LandRecords != null) { CurrentSubjectVM.LandRecords.Clear(); }
        CurrentSubjectVM.LandRecords = null;
        if (CurrentSubjectVM.NewsRecords != null) { CurrentSubjectVM.NewsRecords.Clear(); }
        CurrentSubjectVM.NewsRecords = null;
        if (CurrentSubjectVM.BusinessRecs != null) { CurrentSubjectVM.BusinessRecs.Clear(); }
        CurrentSubjectVM.BusinessRecs = null;
        if (CurrentSubjectVM.HistoricalRecs != null) { CurrentSubjectVM.HistoricalRecs.Clear(); }
        CurrentSubjectVM.HistoricalRecs = null;
        if (CurrentSubjectVM.OtherRecords != null) { CurrentSubjectVM.OtherRecords.Clear(); }
        CurrentSubjectVM.OtherRecords = null;
        if (CurrentSubjectVM.ImageDocuments != null) { CurrentSubjectVM.ImageDocuments.Clear(); }
        CurrentSubjectVM.ImageDocuments = null;
        if (CurrentSubjectVM.Events != null) { CurrentSubjectVM.Events.Clear(); }
        CurrentSubjectVM.Events = null;
        if (CurrentSubjectVM.Families != null) { CurrentSubjectVM.Families.Clear(); }
        CurrentSubjectVM.Families = null;
        if (CurrentSubjectVM.Groups != null) { CurrentSubjectVM.Groups.Clear(); }
        CurrentSubjectVM.Groups = null;
        if (CurrentSubjectVM.Tasks != null) { CurrentSubjectVM.Tasks.Clear(); }
        CurrentSubjectVM.Tasks = null;
        if (CurrentSubjectVM.Links != null) { CurrentSubjectVM.Links.Clear(); }
        CurrentSubjectVM.Links = null;
      }

      // The property is set to null even when it already was, so callers can rely on it being null
      // afterwards.
      CurrentSubjectVM = null;
    }


    /// <summary>
    /// Determines whether the current subject has changes.
    /// </summary>
    /// <returns><c>true</c> if the current subject or any of its collections changed, <c>false</c> otherwise</returns>
    public bool CurrentSubjectIsChanged()
    {
      // Returns false when there is no current subject. Otherwise it ORs together the subject view
      // model, its SUBJECT model, the add or remove flags of each collection and every item's
      // IsChanged. Only census documents, events, families, groups and links are checked; the
      // other record collections are not. Once the result is true, the short circuit of || means
      // later item flags are not read.
      bool isChanged = false;
      if (CurrentSubjectVM != null)
      {
        //FYI:  Rapid clicks of either previous doc/source or next doc source can cause isChanged = true (if not loaded yet)
        isChanged = CurrentSubjectVM.IsChanged || CurrentSubjectVM.SUBJECT.IsChanged;

        if (CurrentSubjectVM.CensusDocuments != null)
        {
          isChanged = isChanged || CurrentSubjectVM.CensusDocuments.IsChanged;
          foreach (SubjectDocDataModelVM cdvm in CurrentSubjectVM.CensusDocuments)
          {
            isChanged = isChanged || cdvm.IsChanged;
          }
        }
        if (CurrentSubjectVM.Events != null)
        {
          isChanged = isChanged || CurrentSubjectVM.Events.IsChanged;
          foreach (AssertedTargetModelVM cpm in CurrentSubjectVM.Events)
          {
            // For events, families and groups, a change inside an item's SubGroups collection also
            // counts.
            isChanged = isChanged || cpm.IsChanged || cpm.SubGroups.IsChanged;
          }
        }
        if (CurrentSubjectVM.Families != null)
        {
          isChanged = isChanged || CurrentSubjectVM.Families.IsChanged;
          foreach (AssertedTargetModelVM cpm in CurrentSubjectVM.Families)
          {
            isChanged = isChanged || cpm.IsChanged || cpm.SubGroups.IsChanged;
          }
        }
        if (CurrentSubjectVM.Groups != null)
        {
          isChanged = isChanged || CurrentSubjectVM.Groups.IsChanged;
          foreach (AssertedTargetModelVM cpm in CurrentSubjectVM.Groups)
          {
            isChanged = isChanged || cpm.IsChanged || cpm.SubGroups.IsChanged;
          }
        }
        if (CurrentSubjectVM.Links != null)
        {
          isChanged = isChanged || CurrentSubjectVM.Links.IsChanged;
          foreach (EXTERNALSYNCVM ilm in CurrentSubjectVM.Links)
          {
            isChanged = isChanged || ilm.IsChanged;
          }
        }
      }

      return isChanged;
    }

    public SubjectDataModelVM GetCurrentSubject()
    {
      return CurrentSubjectVM;
    }

    /// <summary>
    /// Creates the new subject VM and models.
    /// </summary>
    /// <param name="subjType">The subject type.</param>
    /// <param name="immediateSave">Whether the new subject is saved right away.</param>
    /// <returns>SubjectDataModelVM.</returns>
    public SubjectDataModelVM CreateNewSubject(ESubjectType subjType, bool immediateSave)
    {
      //Clear current models regardless
      ClearCurrentSubject();

      // Any type not above Unknown is logged as an error, and the subject cleared above means the
      // method returns null.
      if (subjType > ESubjectType.Unknown)
      {
        // A null ID is passed here, whereas LoadCurrentSubject passes the requested ID.
        CurrentSubjectVM = GetSubjectModel(null, (int)subjType);

        if (immediateSave)
        {
          // This saves only the SUBJECT model through SaveSubject, outside the transaction used by
          // SaveCurrentSubject.
          this.SaveSubject(CurrentSubjectVM.SUBJECT);
        }
      }
      else
      {
        LogUtil.Log("DataService.CreateNewSource:  No subject type was specified.", ELogPriority.Error);
      }
      return CurrentSubjectVM;
    }

    /// <summary>
    /// Returns a complete subject model given the subject ID.
    /// </summary>
    /// <param name="subjectID">The subject identifier.</param>
    /// <param name="subjType">The subject type.</param>
    /// <returns>SubjectDataModelVM.</returns>
    public SubjectDataModelVM LoadCurrentSubject(long subjectID, ESubjectType subjType)
    {
      // The status message is sent before clearing, so the UI shows loading while the old subject
      // is discarded.
      DevExpress.Mvvm.Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "Loading Subject Model" });

      //Clear current models regardless
      ClearCurrentSubject();

      // If the database is not ready the failure is only logged and the method returns null,
      // because the current subject has already been cleared.
      if (DataSvc.FenvalixDBReady())
      {
        CurrentSubjectVM = GetSubjectModel(subjectID, (int)subjType);
      }
      else
      {
        LogUtil.Log("DataService.LoadCurrentSubject: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Error);
      }

      return CurrentSubjectVM;
    }

    /// <summary>
    /// Saves the current subject.  Also called for external merges 
    /// </summary>
    /// <returns><c>true</c> if the subject was saved and committed, <c>false</c> otherwise</returns>
    public bool SaveCurrentSubject(EAssertedTargetClass? targetClass, long? MergeSrcSubjectID = null)
    {
      // Returns true only on the commit path; a rollback, a plain failure report, a missing
      // current subject or an exception all return false.
      bool isSaved = false;
      try
      {
        if (CurrentSubjectVM != null)
        {
          //this can be empty for IND or FG subjects
          UpdateSubjectNameFields(CurrentSubjectVM.SUBJECT);

          // The flag is set to true before the transaction begins; a relink or later step may turn
          // it false, and CancelSubjectSave resets it to null.
          SaveFenvalixDBTransaction = true;

          this.DataSvc.GetDataAccess().BeginTransaction();

          // Audit fields are stamped only when something changed; a SUBJECTID of 0 or less marks a
          // subject never inserted, so its created fields are stamped as well.
          if (CurrentSubjectIsChanged())
          {
            CurrentSubjectVM.SUBJECT.UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
            CurrentSubjectVM.SUBJECT.UPDATEDDATE = DateTime.Now.ToUniversalTime();

            if (CurrentSubjectVM.SUBJECT.SUBJECTID <= 0)
            {
              //insert
              CurrentSubjectVM.SUBJECT.CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
              CurrentSubjectVM.SUBJECT.CREATEDDATE = DateTime.Now.ToUniversalTime();
            }
          }

          DevExpress.Mvvm.Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "Saving Subject..." });

          // For a merge, the relink result replaces the flag, so a failed relink (false) skips
          // SaveSubjectModel and leads to the rollback branch.
          if (MergeSrcSubjectID != null)
          {
            SaveFenvalixDBTransaction = DataSvc.RelinkSubject((long)MergeSrcSubjectID, CurrentSubjectVM.SUBJECT.SUBJECTID, (ESubjectType)CurrentSubjectVM.SUBJECT.SUBJECTTYPE);
          }

          // The model save runs unless the flag is false at this point.
          if (SaveFenvalixDBTransaction != false)
          {
            this.SaveSubjectModel(CurrentSubjectVM, targetClass);
          }

          //Finalize transaction and inform UI thread
          if (SaveFenvalixDBTransaction == null)
          {
            DevExpress.Mvvm.Messenger.Default.Send<UserMessage>(new UserMessage() { Message = string.Empty });
            DataSvc.DialogService().ShowInfoMessage("The subject data was not saved.", "Subject Save Failure");
            LogUtil.Log("DataService: Subject Save apparently aborted.", ELogPriority.Warning);
          }
          else if (SaveFenvalixDBTransaction == true)
          {
            DevExpress.Mvvm.Messenger.Default.Send<UserMessage>(new UserMessage() { Message = "Subject Saved" });
            // True commits the transaction and is the only path that sets the return value.
            DataSvc.GetDataAccess().CloseTransaction(true);
            LogUtil.Log("DataService: Subject Save Committed", ELogPriority.Warning);
            isSaved = true;
          }
          else
          {
            DevExpress.Mvvm.Messenger.Default.Send<UserMessage>(new UserMessage() { Message = string.Empty });
            // False rolls back, restoring any rows changed inside the transaction.
            DataSvc.GetDataAccess().CloseTransaction(false);
            DataSvc.DialogService().ShowInfoMessage("The subject was not saved, and any items changed in the database were restored.", "Subject Save Failure");
            LogUtil.Log("DataService: Subject Save Rolled back.", ELogPriority.Warning);
          }

          // Resetting to null leaves the flag ready for the next save.
          SaveFenvalixDBTransaction = null;
        }
        else
        {
          DevExpress.Mvvm.Messenger.Default.Send<UserMessage>(new UserMessage() { Message = string.Empty });
          LogUtil.Log("DataService.SaveCurrentSubject: CurrentSubject was null.", ELogPriority.Error);
        }
      }
      catch (Exception exc)
      {
        // Rolls back if a transaction is still open, then clears the flag again, because
        // CancelSubjectSave resets it only when it rolls back.
        CancelSubjectSave();
        SaveFenvalixDBTransaction = null;
        LogUtil.LogException(exc);
        DevExpress.Mvvm.Messenger.Default.Send<UserMessage>(new UserMessage() { Message = string.Empty });
        DataSvc.DialogService().ShowExceptionMessage("Unable to save subject to the database.", "Contact Fenvalix support.", exc.Message, true);
      }

      return isSaved;
    }

    /// <summary>
    /// Cancels the subject save.
    /// </summary>
    /// <returns>Always <c>false</c></returns>
    public bool CancelSubjectSave()
    {
      //Cancels in between informs and begins of a transaction
      if (SaveFenvalixDBTransaction != null && DataSvc.GetDataAccess().HasTransaction())
      {
        // The rollback happens only when a save is in progress (flag not null) and the data access
        // layer reports an open transaction; in every case the method returns false.
        DataSvc.GetDataAccess().CloseTransaction(false);
        SaveFenvalixDBTransaction = null;
      }
      return false;
    }

    /// <summary>
    /// Deletes the current subject.  Must be confirmed by the UI. 
    /// </summary>
    public void DeleteCurrentSubject()
    {
      //must be confirmed by the UI
      if (CurrentSubjectVM != null && CurrentSubjectVM.SUBJECT != null)
      {
        long id = CurrentSubjectVM.SUBJECT.SUBJECTID;       //Need to store offline for cleanup after delete.

        // The subject is deleted by the stored ID, then the in-memory view model is cleared so
        // nothing refers to the deleted subject.
        DeleteSubject(id);

        ClearCurrentSubject();
      }
    }

    /// <summary>
    /// Returns the grid column list of a custom column set, or its composite list when the grid
    /// list is null or empty. A set that is not found is treated as having both lists empty, so the
    /// method returns an empty string. For example, an empty grid list and a composite list of
    /// "a,b" return "a,b".
    /// </summary>
    internal string GetCustomColumns(long id)
    {
      CUSTOMCOLUMNSET cs = DataSvc.GetDataAccess().GetColumnSetByCode(id);
      if (cs == null) { cs = new CUSTOMCOLUMNSET() { COLUMNSETCODE = id, GRIDCOLUMNS = "", COMPOSITECOLUMNS = "" }; }
      return (string.IsNullOrEmpty(cs.GRIDCOLUMNS) ? cs.COMPOSITECOLUMNS : cs.GRIDCOLUMNS);
    }

    #endregion



  }
}
