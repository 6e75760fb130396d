using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Fenvalix.DataService.Wrappers;
using SOURCE = Fenvalix.Models.SOURCE;

namespace Fenvalix.DataService
{
  public partial class DataContentLib
  {

    #region Document Actions

    /// <summary>
    /// Saves the current document inside one database transaction. SaveFenvalixDBTransaction is the
    /// shared outcome flag: true means keep going, false means roll back, and null means the save
    /// was aborted before it reached a commit or rollback.
    /// </summary>
    public bool SaveCurrentDocument(long? MergeSrcDocumentID = null)
    {
      bool saveDocSucceeded = false;
      try
      {
        // merge docID would never be available when this DataSvc is calling, always from the UI (document editor)!
        // CustomDocumentData is not part of the business logic, only display
        SaveCustomDocSettings();

        if (CurrentDocumentVM != null)
        {
          SaveFenvalixDBTransaction = true;

          //***Important - save transaction start to close when the document save, delete, or duplicate/merge***
          DataSvc.GetDataAccess().BeginTransaction();

          if (CurrentDocumentIsChanged())
          {
            CurrentDocumentVM.UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
            CurrentDocumentVM.UPDATEDDATE = (DateTime.Now).ToUniversalTime();
            if (CurrentDocumentVM.DocumentID <= 0)
            {
              // needs created by and created date since it didn't have an ID set
              CurrentDocumentVM.CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
              CurrentDocumentVM.CREATEDDATE = (DateTime.Now).ToUniversalTime();
            }
          }

          //Tell App the activity is happening
          Messenger.Default.Send(new UserMessage() { Message = "Saving Document..." });

          // If the document was created from another document, and replaces it, we need to track the link usage from
          // all documents that may have pointed at the old ID
          if (MergeSrcDocumentID != null)
          {
            // A false result from relinking skips SaveDocumentModel and goes to rollback. A null
            // result goes to the aborted branch, which closes no transaction.
            SaveFenvalixDBTransaction = DataSvc.RelinkDocumentLinks((long)MergeSrcDocumentID, CurrentDocumentVM.DocumentID);
          }
          // Sequencing of other processing according to the SaveFenvalixDBTransaction value:

          // SaveDocumentModel
          if (SaveFenvalixDBTransaction ?? true)
          {
            // SaveDocumentModel may set SaveFenvalixDBTransaction to false or null, and the checks
            // below read it again after this call.
            SaveDocumentModel(CurrentDocumentVM);
          }
          // fail...
          if (!SaveFenvalixDBTransaction.HasValue)
          {
            // For now, treat as a failure...
            Messenger.Default.Send(new UserMessage() { Message = "" });   // Clear the activity message
            DataSvc.DialogService().ShowInfoMessage(@"The document was not saved.", @"Document Save Failure");
            LogUtil.Log("DataService: Document Save apparently aborted.", ELogPriority.Information);
          }
          else
          {
            // This is only reached with a non-null flag, so the "?? true" fallback never applies
            // here. The document is committed only when the flag is still true.
            if (SaveFenvalixDBTransaction ?? true)
            {
              Messenger.Default.Send(new UserMessage() { Message = "Document Saved" });   // Tell the app the save is done
              DataSvc.GetDataAccess().CloseTransaction(true);   // commit document save transaction
              LogUtil.Log("DataService: Document Save Committed", ELogPriority.Information);
              // This runs after the commit, so the tracking-table writes are outside the document
              // transaction and a failure here cannot undo the saved document.
              UpdateAlternateTargetLinks(CurrentDocumentVM);
              // Only this path returns true. The rollback, abort, null-document and exception
              // paths all fall through and return saveDocSucceeded, which stays false.
              return true;
            }

            // Rolled back somewhere, so recording an error message?
            Messenger.Default.Send(new UserMessage() { Message = "" });   // Clear the activity message
            DataSvc.GetDataAccess().CloseTransaction(false);   // roll back document save transaction
            DataSvc.DialogService().ShowInfoMessage("The document was not saved, and any items changed in the database were restored.", @"Document Save Failure");
            LogUtil.Log("DataService: Document Save Rolled back.", ELogPriority.Information);
            // Clearing the flag lets a later save begin from a fresh state.
            SaveFenvalixDBTransaction = null;
          }
        }
        else
        {
          Messenger.Default.Send(new UserMessage() { Message = "" });   // Clear the activity message
          LogUtil.Log("DataService.SaveCurrentDocument: CurrentDocument was null.", ELogPriority.Information);
        }
      }
      catch (Exception ex)
      {
        // An exception rolls back the open transaction and resets the flag.
        LogUtil.LogException(ex);
        CancelDocumentSave();
        Messenger.Default.Send(new UserMessage() { Message = "" });   // Clear the activity message
        DataSvc.DialogService().ShowExceptionMessage(@"Unable to save document to the database.",
          @"This could be temporary due to conflicts with other system backup software. Contact Fenvalix support if this continues to happen.", ex.Message);
      }
      return saveDocSucceeded;
    }

    // Calling service needs to call this from the catch() on receiving an exception after calling SaveDocument()
    public bool CancelDocumentSave()
    {
      // reset transaction condition so that the caller can try again
      if (SaveFenvalixDBTransaction != null && DataSvc.GetDataAccess() != null && DataSvc.GetDataAccess().HasTransaction())
      {
        // Rolls back only when a save is in progress, with a non-null flag and an open
        // transaction. Otherwise this call does nothing and leaves the flag alone.
        DataSvc.GetDataAccess().CloseTransaction(false);     // cancel any save in progress
        SaveFenvalixDBTransaction = null;
      }
      // Always returns false, so a caller can return this result directly as the failed save
      // outcome.
      return false;
    }

    public void DeleteCurrentDocument()
    {
      // DocumentID is read before the null check, so a null CurrentDocumentVM gives 0 here and
      // the delete is skipped.
      long docID = CurrentDocumentVM?.DocumentID ?? 0;
      if (CurrentDocumentVM != null)
      {
        DeleteDocument(docID);
      }
      // Sync links and the current document are cleared whatever the delete outcome was, even
      // after a rollback.
      ClearSyncLinks(docID, ESyncType.Document);
      ClearCurrentDocument();
    }

    public void DeleteDocument(long docID)
    {
      if (DataSvc.FenvalixDBReady())
      {
        //Tell App the activity is happening
        Messenger.Default.Send(new UserMessage() { Message = "Deleting Document..." });

        // The flag is set to true before the transaction begins, so DeleteDocumentModel can set it
        // to false or null to signal failure.
        SaveFenvalixDBTransaction = true;

        //***Important - save transaction start to close when the document save, delete, or duplicate/merge***
        DataSvc.GetDataAccess().BeginTransaction();

        // Do the deletes in the backend datamodel ORM since Backup defines the table structure
        DeleteDocumentModel(docID);

        // fail...
        if (!SaveFenvalixDBTransaction.HasValue)
        {
          DataSvc.DialogService().ShowInfoMessage(@"The document was not deleted.", @"Document Deletion Failure");
          LogUtil.Log("DataService: Document Deletion apparently aborted.", ELogPriority.Information);
          Messenger.Default.Send(new UserMessage() { Message = "" });
        }
        else
        {
          if (SaveFenvalixDBTransaction ?? true)
          {
            DataSvc.GetDataAccess().CloseTransaction(true);   // commit document delete transaction
            Messenger.Default.Send(new UserMessage() { Message = "Document deleted." });   // Tell the app the delete is done
            LogUtil.Log("DataService: Document Deletion Committed", ELogPriority.Information);
          }
          else
          {
            // Rolled back somewhere, so recording an error message?
            DataSvc.GetDataAccess().CloseTransaction(false);   // roll back document delete transaction
            DataSvc.DialogService().ShowInfoMessage("The document was not deleted, and any items changed in the database were restored.", @"Document Deletion Failure");
            LogUtil.Log("DataService: Document Deletion Rolled back.", ELogPriority.Information);
            Messenger.Default.Send(new UserMessage() { Message = "" });   // Clear the activity message
          }
        }
        // Reset after both the commit and the rollback so the next save or delete starts clean. In
        // the aborted branch no transaction is closed here.
        SaveFenvalixDBTransaction = null;
      }
      else
      {
        LogUtil.Log("DataService.DeleteCurrentDocument: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Information);
        Messenger.Default.Send(new UserMessage() { Message = "" });
      }
    }

    public DocumentSubjectModelVM NewSubjDocument(long detailLineID, int SubjectType, DocumentDataModelVM docDataModelVM = null)
    {
      if (DataSvc.FenvalixDBReady())
      {
        // For new docs generated INSIDE the search results list with no current document, the detail line ID is the key (these get a temp doc id assigned in model - unique combo)
        // Otherwise, it's a new doc we're adding subjs to (via Selector dialog) so generate a temp doc ID from the detail ID
        if (docDataModelVM == null)
        {
          // With no target document, the temp document ID is the negated detail line ID. For
          // example, detail line 42 gives -42, so each search-result line gets its own key.
          return CreateNewSubjDocument(CurrentDocumentVM, detailLineID, SubjectType, -1L * detailLineID);
        }
        // When a target document is given, the temp ID is always -1.
        return CreateNewSubjDocument(docDataModelVM, detailLineID, SubjectType, -1);
      }
      else
      {
        LogUtil.Log("DataService.LoadCurrentDocument: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Information);
        return null;
      }
    }

    /// <summary>
    /// Returns null when no document ID is given, the database is unavailable, or the subject is
    /// already linked. Only the duplicate case shows the user a warning.
    /// </summary>
    public DocumentSubjectModelVM LinkExistingSubjDocument(long? documentID, long detailLineID, long SubjectID)
    {
      if (documentID != null)
      {
        if (DataSvc.FenvalixDBReady())
        {
          bool existingLinkFound = false;
          // Duplicates are checked against CurrentDocumentVM, not the documentID argument.
          foreach (DocumentSubjectModelVM docSubj in CurrentDocumentVM.DocSubjects)
          {
            if (docSubj.Subject.SUBJECTID == SubjectID)
            {
              existingLinkFound = true; break;
            }
          }

          if (existingLinkFound)
          {
            DataSvc.DialogService().ShowWarningMessage("The selected person is already linked to this document.", "Invalid Request");
            return null;
          }
          // Passing 0 as the subject type links an existing subject by its ID, where a new subject
          // would get a negative temp ID instead.
          return CreateNewSubjDocument(CurrentDocumentVM, detailLineID, 0, SubjectID);
        }
        else
        {
          LogUtil.Log("DataService.LoadCurrentDocument: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Information);
        }
      }
      return null;
    }

    public void UnlinkSubjDocument(long subjectID)
    {
      DeleteSubjDocumentLinks(CurrentDocumentVM.DocumentID, subjectID);
    }

    #endregion

    #region Source Actions

    /// <summary>
    /// srcContentData is always assigned, even when the database is unavailable. In that case it is
    /// returned empty and the method returns null.
    /// </summary>
    public Fenvalix.Models.SOURCE CreateNewSourceModel(long? srcTemplateCode, out DynDataSet srcContentData)
    {
      srcContentData = new DynDataSet();
      SOURCE newSourceModel = null;
      if (DataSvc.FenvalixDBReady())
      {
        // -1 is passed as the source ID to request a new, unsaved source.
        newSourceModel = GetSource(-1, srcTemplateCode);
        // a new SOURCE from a  template may or may not have system info to populate common columns - new source content relational info won't
        NewSourceContent(newSourceModel, srcContentData);
      }
      else
      {
        LogUtil.Log("DataService.CreateNewSource: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Information);
      }

      return newSourceModel;
    }

    public SOURCEVM CreateNewSource(long? srcTemplateCode)
    {
      SOURCEVM newSourceVM = null;
      if (DataSvc.FenvalixDBReady())
      {
        // The database check here is repeated inside CreateNewSourceModel. This outer check keeps
        // newSourceModel from being null when Tasks is set below.
        SOURCE newSourceModel = CreateNewSourceModel(srcTemplateCode, out DynDataSet sourceContentData);
        // a new SOURCE from a  template may or may not have system info to populate common columns - new source content relational info won't
        newSourceModel.Tasks = GetTaskPanelData(newSourceModel.SOURCEID, EEditorContext.Source);
        // make the view model for SOURCE
        newSourceVM = new SOURCEVM(newSourceModel);
        newSourceVM.SourceContent = sourceContentData;
        // V3SourceID is reset to 0 on a new source.
        newSourceVM.V3SourceID = 0;           // GetSource? only sets this on load
      }
      else
      {
        LogUtil.Log("DataService.CreateNewSource: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Information);
      }
      return newSourceVM;
    }

    public Fenvalix.Models.SOURCE LoadSourceModel(long sourceID, out DynDataSet sourceContentData)
    {
      sourceContentData = new DynDataSet();
      SOURCE newSourceModel = null;
      if (DataSvc.FenvalixDBReady())
      {
        newSourceModel = GetSource(sourceID);
        // fill sourceContentData
        FillSourceContent(newSourceModel, sourceContentData);
        newSourceModel.Tasks = GetTaskPanelData(newSourceModel.SOURCEID, EEditorContext.Source);
      }
      else
      {
        LogUtil.Log("DataService.LoadSource: Database not available. ", ELogPriority.Information);
      }
      return newSourceModel;
    }
    public SOURCEVM LoadSourceVM(long sourceID)
    {
      DynDataSet sourceContentData = new DynDataSet();
      SOURCEVM newSourceVM = null;
      if (DataSvc.FenvalixDBReady())
      {
        SOURCE newSourceModel = GetSource(sourceID);
        // fill sourceContentData
        FillSourceContent(newSourceModel, sourceContentData);
        // make the view model for SOURCE
        newSourceVM = new SOURCEVM(newSourceModel);
        newSourceVM.SourceContent = sourceContentData;
      }
      else
      {
        LogUtil.Log("DataService.LoadSource: Database not available. ", ELogPriority.Information);
      }
      return newSourceVM;
    }

    public void SaveCurrentSource(SOURCEVM sourceVM)
    {
      if (sourceVM != null)
      {
        if (DataSvc.FenvalixDBReady())
        {
          SaveSourceModel(sourceVM);
        }
        else
        {
          LogUtil.Log("DataService.SaveCurrentSource: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Information);
        }
      }
      else
      { 
        LogUtil.Log("DataService.SaveCurrentSource: Current Source was null.", ELogPriority.Information);
      }
    }
    public bool CancelSourceSave()
    {
      // reset transaction condition so that the caller can try again
      if (SaveFenvalixDBTransaction != null && DataSvc.GetDataAccess().HasTransaction())
      {
        DataSvc.GetDataAccess().CloseTransaction(false);     // cancel any save in progress
        SaveFenvalixDBTransaction = null;
      }
      return false;
    }
    public void DeleteCurrentSource(SOURCEVM sourceVM)
    { 
      if(sourceVM != null)
      {
        DeleteSource(sourceVM.SOURCEID);
      }
      else if(CurrentSourceVM != null)
      {
        DeleteSource(CurrentSourceVM.SOURCEID);
      }
    }

    public void DeleteSource(long srcID)
    {
      if (DataSvc.FenvalixDBReady())
      {
        // Make a complete copy of the source VM data for checking after the user action
        SOURCEVM srcVM = LoadSourceVM(srcID);
        if (srcVM != null)
          {
            DeleteSourceData(srcVM);
          }
      }
      else
      {
        LogUtil.Log("DataService.DeleteCurrentSource: Database not available. ", DataSvc.GetDbPath(), ELogPriority.Information);
      }
    }

    #endregion

    #region Document and Source Helper functions

    /// <summary>
    /// Null or empty input returns an empty string without creating the date helper.
    /// </summary>
    public string GetSortDate(string aDate)
    {
      if (string.IsNullOrEmpty(aDate))
      {
        return string.Empty;
      }
      // The DateField helper is created on first use and then reused by both GetSortDate methods.
      if (dateHelper == null)
      {
        // right now we must pass a bogus string since using the constructor without a driver error.
        dateHelper = new DateField("", DataSvc.ConfigService(), DataSvc.DialogService());
      }

      return dateHelper.ParseDate(aDate);
    }

    public string GetSortDate3(string aDay, long aMonth, string aYear)
    {
      if (dateHelper == null)
      {
        // right now we must pass a bogus string since using the constructor without a driver error.
        dateHelper = new DateField("", DataSvc.ConfigService(), DataSvc.DialogService());
      }

      return dateHelper.ParseDate(aDay, aMonth, aYear);
    }

    /// <summary>
    /// Keeps a table of recently used link targets, grouped by GROUPID, where group 1 holds the
    /// subjects of the document just saved. It also records the last source used for this
    /// document's template.
    /// </summary>
    public void UpdateAlternateTargetLinks(DocumentDataModelVM documentDataModelVM)
    {
      // avoid rewriting the whole table as much as we can
      List<ALTERNATETARGETLINK> altTargLinks = DataSvc.GetDataAccess().GetAllRecords<ALTERNATETARGETLINK>().ToList();

      // if we are not tracking alts, get rid of the table and bail out of this logic
      if(DataSvc.ConfigService().GetOptions().NumberRecentEditsToTrackSubjLinks == 0)
      {
        if(altTargLinks.Count > 0)
        {
          DataSvc.GetDataAccess().DeleteAll<ALTERNATETARGETLINK>();
        }
        return;
      }
      
      long numTrackGroupsPerUser = DataSvc.ConfigService().GetOptions().NumberRecentEditsToTrackSubjLinks;
      Dictionary<long, long> groupDocMapping = new Dictionary<long, long>();
      List <long> allSubjectCurrLinkIDs = new List<long>();
      foreach (DocumentSubjectModelVM usedSubjVM in documentDataModelVM.DocSubjects)
      { 
        allSubjectCurrLinkIDs.Add(usedSubjVM.Subject.SUBJECTID);
      }
      foreach (ALTERNATETARGETLINK aTarg in altTargLinks)
      {
        if(!groupDocMapping.ContainsKey(aTarg.GROUPID))
        {
            // Only the first row seen for each group decides which document that group belongs to.
            groupDocMapping.Add(aTarg.GROUPID, aTarg.DOCUMENTID);
            if(documentDataModelVM.DocumentID == aTarg.DOCUMENTID)
            {
              // If this document already owns a group, its number becomes the cutoff. That group
              // is dropped because it is rebuilt as group 1, and only the groups below it move up
              // by one.
              numTrackGroupsPerUser = Math.Min(aTarg.GROUPID, numTrackGroupsPerUser);
            }
        }
      }

      List<ALTERNATETARGETLINK> updatedTargLinks = new List<ALTERNATETARGETLINK>();

      foreach (ALTERNATETARGETLINK aTarg in altTargLinks)
      {
        // Groups at or above the configured limit are dropped. For example, with a limit of 3 and
        // no existing group for this document, groups 1 and 2 move to 2 and 3.
        if (aTarg.GROUPID < DataSvc.ConfigService().GetOptions().NumberRecentEditsToTrackSubjLinks &&
                    aTarg.GROUPID != numTrackGroupsPerUser)
        {
          if (aTarg.GROUPID < numTrackGroupsPerUser)
          {
            // replace this row below the one we've still got as a current subject on the doc
            aTarg.GROUPID++;
          }
          aTarg.ALTERNATETARGETID = null;
          // A target already in the current subject list, or already kept from an earlier row, is
          // not added again.
          if (!allSubjectCurrLinkIDs.Contains(aTarg.TARGETID))
          {
            updatedTargLinks.Add(aTarg);
          }
          allSubjectCurrLinkIDs.Add(aTarg.TARGETID);
        }
      }
      // add the current doc subjects with group ID of one
      foreach (DocumentSubjectModelVM usedSubjVM in documentDataModelVM.DocSubjects)
      {
        ALTERNATETARGETLINK altTarg = new ALTERNATETARGETLINK();
        // handle nulls
        altTarg.ALTERNATETARGETID = null;
        altTarg.TARGETID = usedSubjVM.Subject.SUBJECTID;
        altTarg.TARGETTYPE = usedSubjVM.Subject.SUBJECTTYPE;
        altTarg.GROUPID = 1;
        altTarg.DOCUMENTID = documentDataModelVM.DocumentID;
        altTarg.DETAILNOTES = "";
        updatedTargLinks.Add(altTarg);
        allSubjectCurrLinkIDs.Add(altTarg.TARGETID);
      }
      // update the tracking table
      DataSvc.GetDataAccess().DeleteAll<ALTERNATETARGETLINK>();
      // Rows are inserted in ascending group order so the newer groups get the lower new IDs.
      foreach(ALTERNATETARGETLINK saveTarg in updatedTargLinks.OrderBy(t => t.GROUPID))
      {
        saveTarg.ALTERNATETARGETID = DataSvc.GetDataAccess().InsertRecord(saveTarg);
      }

      // Save the source during doc save, a bit more effecient than recordsourceused each time when saving a doc that loads other source data before overwriting the source ID
      long templateCode = documentDataModelVM.TEMPLATECODE.GetValueOrDefault();
      long? sourceID = documentDataModelVM.SOURCEID;
      // Do a decent last source save analog, not tracking 
      LASTSOURCEUSED lastSource = DataSvc.GetDataAccess().GetLastSourceForTemplate(templateCode);
      if (lastSource == null)
      {
        lastSource = new LASTSOURCEUSED();
        lastSource.TEMPLATECODE = templateCode;
        lastSource.SOURCEID = sourceID;
        DataSvc.GetDataAccess().InsertRecord(lastSource);
      }
      else
      {
        lastSource.SOURCEID = sourceID;
        DataSvc.GetDataAccess().UpdateRecord(lastSource);
      }
    }

    // Generic search value sortable pull function to get sortable values from 
    // various strings that need to stay unprocessed except to convert to a sortable format
    internal string GetSortValue(string value, ESortType stype)
    {
      string val = "";

      switch (stype)
      {
        case ESortType.NoSort:
          val = "";
          break;
        case ESortType.DateSort:
          val = GetSortDate(value);
          break;
        case ESortType.eStringSort:
          val = value;
          break;
        case ESortType.eNumberSort:
          // Number sorting produces no sort value, the same as eNoSort.
          val = "";
          break;
        default:
          val = "";
          break;
      }
      return val;
    }

    internal object TextToObject(string str, EInfoValueType valueType = EInfoValueType.String)
    {
      object obj = null;
      switch (valueType)
      {
        case EInfoValueType.String:
        case EInfoValueType.Memo:
        case EInfoValueType.eLongText:
        case EInfoValueType.ePhone:
        case EInfoValueType.eEmail:
          obj = str ?? string.Empty;
          break;
        case EInfoValueType.Boolean:
          // Only "0", "F", or an empty string give false. Null and any other text, such as "no",
          // give true.
          obj = str != null && (str.Equals("0") || str.Equals("") || str.Equals("F")) ? false : true;
          break;
        case EInfoValueType.Date:
          // A null or empty date string gives no value; an unparseable one throws here. RoundtripKind
          // keeps the DateTimeKind shown in the text, such as a trailing Z for UTC.
          obj = string.IsNullOrEmpty(str) ? null : DateTime.Parse(str, null, System.Globalization.DateTimeStyles.RoundtripKind);
          break;
        default:
          obj = null;
          break;
      }
      return obj;
    }
    internal string ObjectToText(object valueObject, EInfoValueType valueType)
    {
      string value = string.Empty;
      if (valueObject != null)
      {
        switch (valueType)
        {
          case EInfoValueType.String:
          case EInfoValueType.Memo:
          case EInfoValueType.eLongText:
          case EInfoValueType.ePhone:
          case EInfoValueType.eEmail:
            // Text values are trimmed on the way out but not on the way in through TextToObject.
            value = valueObject.ToString().Trim();
            break;
          case EInfoValueType.Boolean:
            // allow the "string <-> object" conversion to be called repeatedly (on text features etc)
            if (valueObject.GetType() == typeof(string))
            {
              // A string "0" or "1" is passed through unchanged, so converting it twice gives the
              // same result.
              if(valueObject.ToString() == "0" || valueObject.ToString() == "1")
              {
                value = valueObject.ToString();
              }
              else
              {
                // Any other string value reaches this cast and throws InvalidCastException.
                value = (bool)valueObject == true ? "1" : "0";
              }
            }
            else
            {
              value = (bool)valueObject == true ? "1" : "0";
            }
            break;
          case EInfoValueType.Date:
            // This uses the current culture's default format, which does not match the round-trip
            // format that TextToObject expects.
            value = ((DateTime)valueObject).ToString();
            break;
          default:
            // assume it's text when we don't know about another type (html?)
            value = valueObject.ToString();
            break;
        }

      }
      return value;
    }
    #endregion

  }
}
