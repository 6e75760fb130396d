/*
 * Builds the view model that a document editor works from, either as a blank document for a
 * template or by loading an existing document record. GetDocumentModel starts from a default
 * DocumentDataModel and then takes one of two paths. A missing documentID makes a new document
 * from the template. Otherwise the stored fields are copied in and the source, common content,
 * subjects, media links, events and families are filled. Both paths share the _TemplateLib cache,
 * which is reloaded when it no longer matches the document's template. The result is wrapped in a
 * DocumentDataModelVM and given its content sets, last-used source and, when a current subject is
 * set, that subject's latest details.
 */
#nullable disable
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows;
using System.Windows.Threading;
using DOCUMENT = Fenvalix.DataAccess.DOCUMENT;
using DOCUMENTCOMMONCONTENT = Fenvalix.Models.DOCUMENTCOMMONCONTENT;
using TEMPLATE = Fenvalix.DataAccess.TEMPLATE;

namespace Fenvalix.DataService
{
  public partial class DataContentLib
  {
    /// <summary>
    /// Returns null when neither id is given or when a new document's template cannot be loaded;
    /// otherwise it always returns a model, even when loading the stored record fails.
    /// </summary>
    private DocumentDataModelVM GetDocumentModel(long? templateCode, long? documentID)
    {
      // These three sets travel separately from doc and are attached to the view model and its
      // source at the end; in the new-document path detailContent stays empty.
      DynDataSet commonContent = new DynDataSet();
      DynDataSet detailContent = new DynDataSet();
      DynDataSet extraContent = new DynDataSet();
      // Because this check rejects the both-null case, the new-document path below can read
      // templateCode.Value without a null check.
      if (!templateCode.HasValue && !documentID.HasValue)
      {
        LogUtil.Log("DataService.GetDocumentModel: Failed because both template and document id's were null.", ELogPriority.Error);
        return null;
      }
      // Defaults describe an unsaved document: DocumentID -1 when no id was passed, SOURCEID -1,
      // and created/updated stamped with the current researcher and the current UTC time. The
      // loading path overwrites most of these from the record.
      DocumentDataModel doc = new DocumentDataModel()
      {
        DocumentID = documentID.GetValueOrDefault(-1),
        TEMPLATECODE = templateCode,
        SOURCEID = new long?(-1),
        DESCRIPTION = "",
        USERFILEID = "",
        YEAR = "",
        MONTH = new short?(),
        DAY = "",
        SORTDATE = "",
        EVENTTYPECODE = new long?(),
        SUBEVENTID = new long?(),
        ADM0PLACEPARTID = new long?(),
        ADM1PLACEPARTID = new long?(),
        ADM2PLACEPARTID = new long?(),
        ADM3PLACEPARTID = new long?(),
        ADM4PLACEPARTID = new long?(),
        ADM5PLACEPARTID = new long?(),
        PRIMARYMEDIAID = new long?(),
        DISPLAYONEDIT = new long?(),
        REMARKS = "",
        AUTHORED = new int?(),
        ORIGINALITY = new int?(),
        PLACESUMMARY = "",
        PLACESUMMARYLOCKED = 0,
        PLACELATITUDE = "",
        PLACELONGITUDE = "",
        USERFIELD1 = "",
        USERFIELD2 = "",
        SUBJECT = "",
        INFORMANT = "",
        RECIPIENT = "",
        FILEPATH = "",
        CUSTOMCOLUMNS = null,
        ACCESSDATE = new long?(),
        USERRATING = new long?(0L),
        VENUENAME1ID = new long?(),
        VENUENAME2ID = new long?(),
        URL = "",
        CREATEDBYID = new long?(DataSvc.GetCurrentResearcher().RESEARCHERID),
        CREATEDDATE = new DateTime?(DateTime.Now.ToUniversalTime()),
        UPDATEDBYID = new long?(DataSvc.GetCurrentResearcher().RESEARCHERID),
        UPDATEDDATE = new DateTime?(DateTime.Now.ToUniversalTime()),
        CommonContentRecs = new List<DOCUMENTCOMMONCONTENT>(),
        DocSubjects = new List<DocumentSubjectModel>(),
        MediaLinks = new List<MediaLinkModel>(),
        Events = new List<AssertedTargetModel>(),
        Families = new List<AssertedTargetModel>(),
        Groups = new List<AssertedTargetModel>(),
        Tasks = new List<TaskPanelRecord>()
      };
      // A null documentID means a new document built from templateCode alone.
      if (!documentID.HasValue)
      {
        // Defaults to now, so a template that cannot be found yields a date that almost surely
        // differs from the cached one and forces a reload below.
        DateTime? templateUpdatedDate = doc.UPDATEDDATE;
        TEMPLATE templateByCode = DataSvc.GetDataAccess().GetTemplateByCode(doc.TEMPLATECODE.Value);
        if (templateByCode != null)
          templateUpdatedDate = templateByCode.UPDATEDDATE;
        // The cached template is reloaded when it is absent, belongs to another template code, or
        // carries a different UPDATEDDATE, so an edited template is picked up.
        if (this._TemplateLib == null || this._TemplateLib.GetTemplateVM() == null)
          this._TemplateLib.ResetTemplate(doc.TEMPLATECODE.Value, 0L, true);
        else if (this._TemplateLib.GetTemplateVM().TEMPLATECODE != doc.TEMPLATECODE.Value || this._TemplateLib.GetTemplateVM().UPDATEDDATE != templateUpdatedDate)
          this._TemplateLib.ResetTemplate(doc.TEMPLATECODE.Value, 0L, true);
        // A TEMPLATECODE of 0 after the reset is taken as a template that failed to load, and no
        // model is built.
        if (this._TemplateLib.GetTemplateVM().TEMPLATECODE == 0L)
          return null;
        // A new document gets a fresh, unsaved source; extraContent receives that source's content
        // set and is attached at the end.
        doc.SOURCE = this.CreateNewSourceModel(new long?(), out extraContent);
        // EVENTTYPECODE was initialised to an empty value above, so in this path the template's
        // event type is always used.
        if (!doc.EVENTTYPECODE.HasValue)
          doc.EVENTTYPECODE = this._TemplateLib.GetTemplateVM().EVENTTYPECODE;
        // New documents carry an empty string here rather than the null default.
        doc.CUSTOMCOLUMNS = "";
        // Task data is fetched with DocumentID -1 in this path.
        doc.Tasks = this.GetTaskPanelData(doc.DocumentID, EEditorContext.DETAIL, EResearchTargetType.Unspecified);
        this.NewCommonContent(doc, commonContent);
      }
      else
      {
        // Only the record lookup and field copy are guarded; a null record copies nothing and
        // leaves the defaults in place.
        try
        {
          DOCUMENT record = DataSvc.GetDataAccess().GetRecord<DOCUMENT>(documentID.Value);
          if (record != null)
          {
            // TEMPLATECODE comes from the stored record, so the template reset below follows the
            // document rather than the templateCode argument.
            doc.TEMPLATECODE = record.TEMPLATECODE;
            doc.SOURCEID = record.SOURCEID;
            doc.DESCRIPTION = record.DESCRIPTION;
            doc.USERFILEID = record.USERFILEID;
            doc.YEAR = record.YEAR;
            doc.MONTH = record.MONTH;
            doc.DAY = record.DAY;
            doc.SORTDATE = record.SORTDATE;
            doc.EVENTTYPECODE = record.EVENTTYPECODE;
            doc.SUBEVENTID = record.SUBEVENTID;
            doc.ADM0PLACEPARTID = record.ADM0PLACEPARTID;
            doc.ADM1PLACEPARTID = record.ADM1PLACEPARTID;
            doc.ADM2PLACEPARTID = record.ADM2PLACEPARTID;
            doc.ADM3PLACEPARTID = record.ADM3PLACEPARTID;
            doc.ADM4PLACEPARTID = record.ADM4PLACEPARTID;
            doc.ADM5PLACEPARTID = record.ADM5PLACEPARTID;
            doc.PRIMARYMEDIAID = record.PRIMARYMEDIAID;
            doc.DISPLAYONEDIT = record.DISPLAYONEDIT;
            doc.USERFIELD1 = record.USERFIELD1;
            doc.USERFIELD2 = record.USERFIELD2;
            doc.SUBJECT = record.SUBJECT;
            doc.INFORMANT = record.INFORMANT;
            doc.RECIPIENT = record.RECIPIENT;
            doc.FILEPATH = record.FILEPATH;
            doc.REMARKS = record.REMARKS;
            doc.AUTHORED = record.AUTHORED;
            doc.ORIGINALITY = record.ORIGINALITY;
            doc.VENUENAME1ID = record.VENUENAME1ID;
            doc.VENUENAME2ID = record.VENUENAME2ID;
            doc.PLACESUMMARY = record.PLACESUMMARY;
            doc.PLACESUMMARYLOCKED = record.PLACESUMMARYLOCKED;
            doc.PLACELATITUDE = record.PLACELATITUDE;
            doc.PLACELONGITUDE = record.PLACELONGITUDE;
            doc.ACCESSDATE = record.ACCESSDATE;
            doc.USERRATING = record.USERRATING;
            doc.CUSTOMCOLUMNS = record.CUSTOMCOLUMNS;
            doc.CREATEDBYID = record.CREATEDBYID;
            doc.CREATEDDATE = record.CREATEDDATE;
            doc.UPDATEDBYID = record.UPDATEDBYID;
            doc.UPDATEDDATE = record.UPDATEDDATE;
            doc.URL = record.URL;
          }
        }
        catch (Exception ex)
        {
          LogUtil.LogException(ex);
          // After the error is shown, loading continues with the default values and DocumentID set
          // to -1.
          DataSvc.DialogService().ShowExceptionMessage("Selected Document is missing from the database", "Contact Fenvalix support.  Database may be corrupt.", ex.Message);
          doc.DocumentID = -1L;
        }
        // Unlike the new-document path, this path reloads a cached template only on a code
        // mismatch, not on a changed UPDATEDDATE. A null TEMPLATECODE resets with code 0.
        if (this._TemplateLib == null || this._TemplateLib.GetTemplateVM() == null)
        {
          this._TemplateLib.ResetTemplate(doc.TEMPLATECODE.GetValueOrDefault(), 0L, true);
        }
        else if (doc.TEMPLATECODE.HasValue && this._TemplateLib.GetTemplateVM().TEMPLATECODE != doc.TEMPLATECODE.Value)
        {
          this._TemplateLib.ResetTemplate(doc.TEMPLATECODE.Value, 0L, true);
        }
        // A missing or non-positive SOURCEID, including the -1 default, is cleared to null and
        // replaced by a fresh source; a positive id loads the stored source and its content set.
        if (!doc.SOURCEID.HasValue || doc.SOURCEID.Value <= 0L)
        {
          doc.SOURCEID = new long?();
          doc.SOURCE = this.CreateNewSourceModel(new long?(), out extraContent);
        }
        else
        {
          doc.SOURCE = this.LoadSourceModel(doc.SOURCEID.Value, out extraContent);
        }
        if (!doc.EVENTTYPECODE.HasValue)
          doc.EVENTTYPECODE = this._TemplateLib.GetTemplateVM().EVENTTYPECODE;
        // Each fill is followed by AcceptChanges so the rows just read become the baseline, and
        // later edits on Records stand apart from the loaded values.
        this.FillCommonContent(doc, commonContent);
        commonContent.Records.AcceptChanges();
        this.FillDocSubjects(doc, detailContent);
        detailContent.Records.AcceptChanges();
        // Media links must be filled before the DISPLAYONEDIT and PRIMARYMEDIAID checks below,
        // which search doc.MediaLinks.
        this.FillMediaLinks(doc);
        // Both ids are checked on local copies and written back to doc afterwards, so a stale id
        // is cleared rather than kept.
        long? displayOnEditId = doc.DISPLAYONEDIT;
        long? primaryMediaId = doc.PRIMARYMEDIAID;
        bool foundPrimary = false;
        bool foundDisplayOnEdit = false;
        long templateCodeValue = doc.TEMPLATECODE.GetValueOrDefault();
        // Primary-media handling applies only to the photo, map and video templates; for other
        // templates PRIMARYMEDIAID is written back unchanged.
        bool hasIdentities = templateCodeValue == Constants.PHOTO_TEMPLATE || templateCodeValue == Constants.MAP_TEMPLATE || templateCodeValue == Constants.VIDEO_TEMPLATE;
        // Marks the first link whose Media id equals DISPLAYONEDIT; links with no Media loaded are
        // skipped.
        if (displayOnEditId.HasValue)
        {
          foreach (MediaLinkModel mediaLink in doc.MediaLinks)
          {
            if (mediaLink != null && mediaLink.Media != null)
            {
              long mediaid = mediaLink.Media.MEDIAID;
              if (mediaid == displayOnEditId.Value)
              {
                mediaLink.DisplayOnEdit = true;
                foundDisplayOnEdit = true;
                break;
              }
            }
          }
          // Example: DISPLAYONEDIT 17 with linked media ids 12 and 15 matches nothing, so the
          // stored value becomes null.
          if (!foundDisplayOnEdit)
            displayOnEditId = new long?();
        }
        if (hasIdentities)
        {
          // Same search for the stored primary media id; an unmatched id is cleared, so the
          // fallback below can pick another.
          if (primaryMediaId.HasValue)
          {
            foreach (MediaLinkModel mediaLink in doc.MediaLinks)
            {
              if (mediaLink != null && mediaLink.Media != null)
              {
                long mediaid = mediaLink.Media.MEDIAID;
                if (mediaid == primaryMediaId.Value)
                {
                  mediaLink.IsPrimary = true;
                  foundPrimary = true;
                  break;
                }
              }
            }
            if (!foundPrimary)
              primaryMediaId = new long?();
          }
          if (!primaryMediaId.HasValue && doc.MediaLinks.Count > 0 && doc.MediaLinks[0] != null && doc.MediaLinks[0].Media != null)
          {
            // Falls back to the first media link when no stored primary matches, provided that
            // link has its Media loaded.
            primaryMediaId = new long?(doc.MediaLinks[0].Media.MEDIAID);
            doc.MediaLinks[0].IsPrimary = true;
          }
        }
        // Writes back the checked ids, so doc now refers only to media that is actually linked.
        doc.PRIMARYMEDIAID = primaryMediaId;
        doc.DISPLAYONEDIT = displayOnEditId;
        // Events and families are filled last, after the template and source are set up.
        this.FillDocEvents(doc);
        this.FillDocFamilies(doc);
        doc.Tasks = this.GetTaskPanelData(doc.DocumentID, EEditorContext.DETAIL, EResearchTargetType.Unspecified);
      }
      // The view model wraps doc and takes the separately built content sets; V3DocID is always 0
      // here.
      DocumentDataModelVM documentModel = new DocumentDataModelVM(doc)
      {
        V3DocID = 0L,
        CommonContent = commonContent,
        DetailContent = detailContent
      };
      // A null TEMPLATECODE looks up template 0; when nothing is found LastSourceIDUsed is null.
      LASTSOURCEUSED sourceUsedForTemplate = DataSvc.GetDataAccess().GetLastSourceForTemplate(documentModel.TEMPLATECODE.GetValueOrDefault());
      if (sourceUsedForTemplate != null)
      {
        documentModel.LastSourceIDUsed = sourceUsedForTemplate.SOURCEID;
      }
      else
      {
        documentModel.LastSourceIDUsed = new long?();
      }
      // extraContent comes from whichever of CreateNewSourceModel or LoadSourceModel ran, so the
      // source and its content set stay paired.
      documentModel.SOURCE.SourceContent = extraContent;
      // Sub-groups of each event, family and group are resequenced; only events also get their
      // PrimeSource flag, worked out against the whole document model.
      foreach (AssertedTargetModelVM eventM in documentModel.Events)
      {
        this.ResequenceCollection(eventM.SubGroups);
        eventM.PrimeSource = this.IsPrimeSource(documentModel, eventM);
      }
      foreach (AssertedTargetModelVM family in documentModel.Families)
        this.ResequenceCollection(family.SubGroups);
      foreach (AssertedTargetModelVM group in documentModel.Groups)
        this.ResequenceCollection(group.SubGroups);
      // When a subject is current, its stored details overwrite those in the loaded rows, so the
      // editor shows that subject's latest values instead of what the document content held.
      if (this.CurrentSubjectVM != null)
      {
        // cstr is built once and used for both NAME and the row header.
        string cstr = TextUtils.BuildFullName(this.CurrentSubjectVM.SUBJECT.Name1, this.CurrentSubjectVM.SUBJECT.Name2, this.CurrentSubjectVM.SUBJECT.Name3, this.CurrentSubjectVM.SUBJECT.Name4, (ESubjectType) this.CurrentSubjectVM.SUBJECT.SUBJECTTYPE);
        string altIDstr = this.CurrentSubjectVM.SUBJECT.SUBJECTID.ToString();
        foreach (dynamic detailRec in documentModel.DetailContent.Records)
        {
          // Rows are matched by comparing their SUBJECTID cell as a string with the current id,
          // e.g. "42" against SUBJECTID 42.
          if (string.Compare(detailRec["SUBJECTID"], altIDstr) == 0)
          {
            detailRec["ALTERNATEID"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ALTERNATEID);
            detailRec["NAME"] = this.TextToObject(cstr);
            detailRec["Name1"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.Name1);
            detailRec["Name2"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.Name2);
            detailRec["Name3"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.Name3);
            detailRec["Name4"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.Name4);
            detailRec["ALIAS"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ALIAS);
            detailRec["NICKNAME"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.NICKNAME);
            detailRec["ALTFIELD1"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ALTFIELD1);
            detailRec["ALTFIELD2"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ALTFIELD2);
            detailRec["EVENT1DATE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.EVENT1DATE);
            detailRec["EVENT1LOCATION"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.EVENT1LOCATION);
            detailRec["EVENT2DATE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.EVENT2DATE);
            detailRec["EVENT2LOCATION"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.EVENT2LOCATION);
            detailRec["EVENT3DATE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.EVENT3DATE);
            detailRec["EVENT3LOCATION"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.EVENT3LOCATION);
            detailRec["ADM0PLACE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ADM0PLACE);
            detailRec["ADM1PLACE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ADM1PLACE);
            detailRec["ADM2PLACE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ADM2PLACE);
            detailRec["ADM3PLACE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ADM3PLACE);
            detailRec["ADM4PLACE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ADM4PLACE);
            detailRec["ADM5PLACE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ADM5PLACE);
            detailRec["PLACELATITUDE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.PLACELATITUDE);
            detailRec["PLACELONGITUDE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.PLACELONGITUDE);
            detailRec["EXTRA1"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.EXTRA1);
            detailRec["EXTRA2"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.EXTRA2);
            detailRec["EXTRA3"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.EXTRA3);
            detailRec["ENTITYTYPE"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ENTITYTYPE);
            detailRec["DESCRIPTION"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.DESCRIPTION);
            detailRec["OTHERSURNAMES"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.OTHERSURNAMES);
            detailRec["MARRIEDNAMES"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.MARRIEDNAMES);
            detailRec["SEX"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.SEX);
            // ISLIVING is a boolean, so it is stored as "1" or "0" with the picker value type
            // rather than as free text.
            detailRec["ISLIVING"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.ISLIVING ? "1" : "0", EInfoValueType.DYNLIBPICKER);
            detailRec["REMARKS"] = this.TextToObject(this.CurrentSubjectVM.SUBJECT.REMARKS);
            // Example: a current subject with SUBJECTID 42 gets a header of its full name followed
            // by two spaces and "[42]".
            detailRec["ROWHEADER"] = this.TextToObject($"{cstr}  [{altIDstr}]");
            // COPYSOURCE and CopyFlag are both cleared for the refreshed row.
            detailRec["COPYSOURCE"] = false;
            // These properties are read back from the cells just set, so they match the row's
            // column values.
            detailRec.Surname = detailRec["Name1"].ToString();
            detailRec.GivenName = detailRec["Name2"].ToString();
            detailRec.Title = detailRec["Name3"].ToString();
            detailRec.Suffix = detailRec["Name4"].ToString();
            // NameLocked is true when either surname or given name is non-empty. Example: Name1
            // "Smith" with an empty Name2 gives true; both empty gives false.
            detailRec.NameLocked = !(string.IsNullOrEmpty(detailRec.Surname) && string.IsNullOrEmpty(detailRec.GivenName));
            detailRec.Sex = detailRec["SEX"].ToString();
            // SexLocked follows the same rule: any non-empty SEX value locks it.
            detailRec.SexLocked = !string.IsNullOrEmpty(detailRec.Sex);
            detailRec.CopyFlag = false;
          }
        }
        // The typed subject models get the same refresh, matched by numeric SUBJECTID; unlike the
        // rows, they also copy the three EVENTnSORTDATE fields and do not set the lock flags.
        foreach (DocumentSubjectModelVM docSubject in documentModel.DocSubjects)
        {
          if (docSubject.Subject.SUBJECTID == this.CurrentSubjectVM.SUBJECT.SUBJECTID)
          {
            docSubject.NAME = cstr;
            docSubject.Subject.Name1 = this.CurrentSubjectVM.SUBJECT.Name1;
            docSubject.Subject.Name2 = this.CurrentSubjectVM.SUBJECT.Name2;
            docSubject.Subject.Name3 = this.CurrentSubjectVM.SUBJECT.Name3;
            docSubject.Subject.Name4 = this.CurrentSubjectVM.SUBJECT.Name4;
            docSubject.Subject.ALTERNATEID = this.CurrentSubjectVM.SUBJECT.ALTERNATEID;
            docSubject.Subject.ALIAS = this.CurrentSubjectVM.SUBJECT.ALIAS;
            docSubject.Subject.NICKNAME = this.CurrentSubjectVM.SUBJECT.NICKNAME;
            docSubject.Subject.ALTFIELD1 = this.CurrentSubjectVM.SUBJECT.ALTFIELD1;
            docSubject.Subject.ALTFIELD2 = this.CurrentSubjectVM.SUBJECT.ALTFIELD2;
            docSubject.Subject.EVENT1DATE = this.CurrentSubjectVM.SUBJECT.EVENT1DATE;
            docSubject.Subject.EVENT1LOCATION = this.CurrentSubjectVM.SUBJECT.EVENT1LOCATION;
            docSubject.Subject.EVENT1SORTDATE = this.CurrentSubjectVM.SUBJECT.EVENT1SORTDATE;
            docSubject.Subject.EVENT2DATE = this.CurrentSubjectVM.SUBJECT.EVENT2DATE;
            docSubject.Subject.EVENT2LOCATION = this.CurrentSubjectVM.SUBJECT.EVENT2LOCATION;
            docSubject.Subject.EVENT2SORTDATE = this.CurrentSubjectVM.SUBJECT.EVENT2SORTDATE;
            docSubject.Subject.EVENT3DATE = this.CurrentSubjectVM.SUBJECT.EVENT3DATE;
            docSubject.Subject.EVENT3LOCATION = this.CurrentSubjectVM.SUBJECT.EVENT3LOCATION;
            docSubject.Subject.EVENT3SORTDATE = this.CurrentSubjectVM.SUBJECT.EVENT3SORTDATE;
            docSubject.Subject.PLACELATITUDE = this.CurrentSubjectVM.SUBJECT.PLACELATITUDE;
            docSubject.Subject.PLACELONGITUDE = this.CurrentSubjectVM.SUBJECT.PLACELONGITUDE;
            docSubject.Subject.ADM0PLACE = this.CurrentSubjectVM.SUBJECT.ADM0PLACE;
            docSubject.Subject.ADM1PLACE = this.CurrentSubjectVM.SUBJECT.ADM1PLACE;
            docSubject.Subject.ADM2PLACE = this.CurrentSubjectVM.SUBJECT.ADM2PLACE;
            docSubject.Subject.ADM3PLACE = this.CurrentSubjectVM.SUBJECT.ADM3PLACE;
            docSubject.Subject.ADM4PLACE = this.CurrentSubjectVM.SUBJECT.ADM4PLACE;
            docSubject.Subject.ADM5PLACE = this.CurrentSubjectVM.SUBJECT.ADM5PLACE;
            docSubject.Subject.OTHERSURNAMES = this.CurrentSubjectVM.SUBJECT.OTHERSURNAMES;
            docSubject.Subject.MARRIEDNAMES = this.CurrentSubjectVM.SUBJECT.MARRIEDNAMES;
            docSubject.Subject.SEX = this.CurrentSubjectVM.SUBJECT.SEX;
            docSubject.Subject.ISLIVING = this.CurrentSubjectVM.SUBJECT.ISLIVING;
            docSubject.Subject.REMARKS = this.CurrentSubjectVM.SUBJECT.REMARKS;
            docSubject.Subject.EXTRA1 = this.CurrentSubjectVM.SUBJECT.EXTRA1;
            docSubject.Subject.EXTRA2 = this.CurrentSubjectVM.SUBJECT.EXTRA2;
            docSubject.Subject.EXTRA3 = this.CurrentSubjectVM.SUBJECT.EXTRA3;
            docSubject.Subject.DESCRIPTION = this.CurrentSubjectVM.SUBJECT.DESCRIPTION;
            docSubject.Subject.ENTITYTYPE = this.CurrentSubjectVM.SUBJECT.ENTITYTYPE;
          }
        }
      }
      return documentModel;
    }
  }
}
