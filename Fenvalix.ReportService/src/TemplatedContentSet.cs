/*
 * Turns a report template and one data record into measured label/value fields and packs them into
 * report rows. LoadFormFields picks the record and template fields for the content set type, reads
 * each value by the string form of its INFODESCCODE, folds place parts that share a role into one
 * summary field via _PlaceFields, and groups fields by template row into RowFieldsList.
 * LoadTemplatedRows then drops blanks, sizes each row with ResizeFormFields and fills ContentRows,
 * adding rows on overflow and narrowing rows beside an image. SetupTableColumns lays the first row
 * out as a table instead, so both need LoadFormFields to run first.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.XtraReports.UI;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Linq;
using System.Text;

namespace Fenvalix.ReportService;

public class TemplatedContentSet
{
  /// <summary>
  /// Place-part fields grouped by role string, in the order they were added; the field that opened
  /// a group carries HasPlaceSummary, and GetSummaryString joins the group's values. Created in the
  /// constructor and not reset by LoadFormFields, so groups persist across loads on one instance.
  /// </summary>
  private Dictionary<string, List<FieldModelVM>> _PlaceFields;

  /// <summary>
  /// One list of FormFields per distinct template row that had a kept field, filled by
  /// LoadFormFields; it is appended to, not cleared, and LoadTemplatedRows removes blank fields
  /// from these lists in place.
  /// </summary>
  public List<List<FormField>> RowFieldsList { get; set; }


  /// <summary>
  /// Last positive SUBJECTTYPE seen by AddPlacePart; while it is zero, a role without its own
  /// subject type may still open a new place group.
  /// </summary>
  private long LastSubjectType;

  [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
  public List<TemplatedContentRow> ContentRows { get; set; }

  [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
  public RptImage Thumbnail { get; set; } = null;

  public int ContentSetIndex { get; set; }

  /// <summary>
  /// Room reserved beside a field in ResizeFormFields: a value wider than the row minus this
  /// spacing is capped to it. Defaults to zero and the constructor leaves it there.
  /// </summary>
  public float HorizontalSpacing { get; set; } = 0;

  [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
  public EReportContentSetTypes ContentSetType { get; set; }

  /// <summary>
  /// Passed to ReduceWidth, where NarrowPage loosens the ratio limit and lowers the saving needed
  /// to shrink a field. The constructor resets it to zero.
  /// </summary>
  public EReportSubjDetailFormat SubjectDetailFormat { get; set; } = 0;

  /// <summary>
  /// When false, LoadTemplatedRows removes fields with empty text, and SetupTableRowLayout hides
  /// blank fields when its include rules apply.
  /// </summary>
  public bool IncludeBlankFields { get; set; }

  /// <summary>
  /// When true, LoadFormFields merges main-event place fields by role into one summary field, and
  /// SetupTableRowLayout keeps its two listed type codes in the layout instead of hiding them.
  /// </summary>
  public bool CombinePlaceFields { get; set; }

  /// <summary>
  /// Used only by LoadFormFields, to look up the role descriptor for fields with a positive
  /// ROLECODE.
  /// </summary>
  public IDataService _DataService { get; set; }

  [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
  public long ParentRecordID { get; set; }
  [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
  public long TemplateCode { get; set; }
  [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
  public long ContentRecordID { get; set; }

  [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
  public string ContentSetTitle { get; set; } = string.Empty;

  #region Constructor
  [DevExpress.DataAccess.ObjectBinding.HighlightedMember]
  public TemplatedContentSet(EReportContentSetTypes contentSetType, long parentRecordID, long contentRecordID, long templateCode, int setIndex, string setTitle, RptImage thumbnail, bool includeBlankFields, bool combinePlaceFields, IDataService dataService)
  {
    ContentRows = new List<TemplatedContentRow>();
    RowFieldsList = new List<List<FormField>>();
    ContentSetType = contentSetType;
    ParentRecordID = parentRecordID;
    ContentRecordID = contentRecordID;
    TemplateCode = templateCode;
    SubjectDetailFormat = 0;
    ContentSetTitle = setTitle;
    IncludeBlankFields = includeBlankFields;
    CombinePlaceFields = combinePlaceFields;
    _DataService = dataService;
    if (thumbnail != null)
    {
      Thumbnail = thumbnail;
    }
    // setIndex is also the index of the detail record read for InformationRecordDetails sets, so
    // it has to lie within DetailContent.Records.
    ContentSetIndex = setIndex;

    _PlaceFields = new Dictionary<string, List<FieldModelVM>>();
  }
  #endregion

  #region Rows\Fields methods
  //*****************************************************************************************
  //***************************************************************************************** 
  private bool PlacePartInSummary(FieldModelVM fModel)
  {
    // Tells whether the role group of fModel already holds a field with the same INFOTYPECODE; a
    // role with no group gives false.
    if (_PlaceFields.ContainsKey(fModel.RoleStr))
    {
      foreach (var f in _PlaceFields[fModel.RoleStr]) {
        if (f.INFOTYPECODE == fModel.INFOTYPECODE) {
          return true;
        }
      }
    }
    return false;
  }

  //*****************************************************************************************
  //*****************************************************************************************
  private void AddPlacePart(FieldModelVM fModel)
  {
    // Remembers the latest positive subject type. LoadFormFields only sends models with
    // SUBJECTTYPE 0 here, so from that caller this value stays as it was.
    if (fModel.SUBJECTTYPE > 0)
    {
      LastSubjectType = fModel.SUBJECTTYPE;
    }

    // The first model for a role opens its group and becomes the one that prints the summary, but
    // only when it has its own subject type or none has been seen yet.
    if (_PlaceFields.ContainsKey(fModel.RoleStr) == false)
    {
      if (fModel.SUBJECTTYPE > 0 || LastSubjectType == 0)
      {
        var fieldModels = new List<FieldModelVM>();
        fieldModels.Add(fModel);

        _PlaceFields.Add(fModel.RoleStr, fieldModels);
        fModel.HasPlaceSummary = true;
      }
    }
    else
    {
      // Later models for the same role join the group and print nothing themselves; their values
      // appear in the summary instead.
      _PlaceFields[fModel.RoleStr].Add(fModel);
      fModel.HasPlaceSummary = false;
    }

    // Set on every path, including the one where no group was opened; such a model then gets
    // neither its own FormField nor a summary in LoadFormFields.
    fModel.ConsumedByPlaceSummary = true;
  }

  //*****************************************************************************************
  //*****************************************************************************************
  private string GetSummaryString(string roleStr, dynamic contentData)
  {
    string strText;
    StringBuilder sb = new StringBuilder();

    // The dictionary indexer throws for a role without a group; LoadFormFields calls this only for
    // models flagged HasPlaceSummary, which are the ones that opened a group.
    var flist = _PlaceFields[roleStr];

    if (flist.Count > 1)
    {
      // When the first part has the type code marked as place, parts are joined from last to
      // first. A separator follows each non-empty value except the one at index 0. Example: parts
      // holding "Town", "", "Shire" give "Shire, Town".
      if (flist[0].INFOTYPECODE == 50922524710717917)// place
      {
        for (int i = flist.Count - 1; i >= 0; i--)
        {
          strText = flist[i].INFODESCCODE.ToString();
          if (!string.IsNullOrEmpty(contentData[strText].ToString()))
          {
            sb.Append(contentData[strText].ToString());
            if (i > 0 && sb.Length > 0) sb.Append(", ");
          }
        }
      }
      else
      {
        // Otherwise parts are joined first to last, with a separator after each non-empty value
        // except the one at the last index. Example: "a", "", "c" give "a, c".
        for (int i = 0; i < flist.Count; i++)
        {
          strText = flist[i].INFODESCCODE.ToString();
          if (!string.IsNullOrEmpty(contentData[strText].ToString()))
          {
            sb.Append(contentData[strText].ToString());
            if (i < (flist.Count - 1) && sb.Length > 0) sb.Append(", ");
          }
        }
      }
      return sb.ToString();
    }
    else if (flist.Count == 1)
    {
      // A single part is returned as stored, with no empty check.
      strText = flist[0].INFODESCCODE.ToString();
      return contentData[strText].ToString();
    }
    // An empty group gives an empty string.
    return "";
  }

  //*****************************************************************************************
  //*****************************************************************************************
  public void LoadFormFields(dynamic dataModelVM, TEMPLATEVM templateVM, ESubjectType detailSubjType = default(ESubjectType), string eventType = null, RptImage rptImage = null)
  {
    // Rows from an earlier layout are discarded here, while RowFieldsList keeps its earlier rows.
    ContentRows.Clear();

    // rowFields collects one row at a time at the end; fields is the flat list of kept fields in
    // template order; rowList counts kept fields per Row number, and only its keys are read.
    List<FormField> rowFields = new List<FormField>();
    List<FormField> fields = new List<FormField>();
    Dictionary<int, int> rowList = new Dictionary<int, int>();

    // These three persist across loop iterations, so that consecutive template fields can build
    // one composite text or carry a caption; see the first switch below.
    string dataAsText = string.Empty;
    string dataAsDateText = string.Empty;
    string captionLabel = string.Empty;

    // The selected record, indexed by the decimal string of a field's INFODESCCODE. It stays null
    // in the default case, where no fields are collected and the loop does not run.
    dynamic contentData = null;

    List<FieldModelVM> DesignerFields = new List<FieldModelVM>();
    string documentID = string.Empty;

    switch (this.ContentSetType)
    {
      case EReportContentSetTypes.InformationRecordGeneral:
        {
          var hdrModelVM = (DocumentDataModelVM)dataModelVM;

          documentID = hdrModelVM.DocumentID.ToString();

          // A synthetic field with type and description code -1 is put first, so the record's ID
          // prints at the top-left position; both switches below special-case -1 and never read
          // the record for it.
          FieldModelVM idField = new FieldModelVM(new FieldModel
          {
            CONTROLTYPE = EInfoControlType.Label,
            HEADERLABEL = "Fenvalix ID",
            VALUETYPE = EInfoValueType.String,
            CONTENTTYPE = 0,
            LABEL = "Fenvalix ID",
            CONTROLWIDTH = 75,
            CONTROLHEIGHT = 26,
            ISDETAIL = false,
            REPORTINGLABEL = "Fenvalix ID",
            REPORTINGPRIORITY = 3,
            INFODESCCODE = -1,
            INFOTYPECODE = -1,
            XPOSITION = 0,
            YPOSITION = 0
          });

          DesignerFields.Add(idField);

          // General sets read the first common record and take every field of the template's field
          // set.
          contentData = hdrModelVM.CommonContent.Records[0];

          foreach (FieldModelVM fvm in templateVM.FieldSetModelVM.Fields)
          {
            DesignerFields.Add(fvm);
          }
          break;
        }
      case EReportContentSetTypes.InformationRecordDetails:
        {
          var hdrModelVM = (DocumentDataModelVM)dataModelVM;

          documentID = hdrModelVM.DocumentID.ToString();

          // Detail sets read the record at ContentSetIndex and walk all pages of the template.
          contentData = hdrModelVM.DetailContent.Records[ContentSetIndex];

          foreach (FieldSetModelVM fs in templateVM.FieldPagesSetModelVM.Pages)
          {
            foreach (FieldModelVM fvm in fs.Fields)
            {
              string roleTypeStr = string.Empty;

              // Fields tied to a role get the role descriptor in their reporting label. It becomes
              // the label when none is set, or is appended in parentheses when the label does not
              // already contain it, compared case-insensitively. Example: "Name" with role "Owner"
              // becomes "Name (Owner)", and a second load leaves it unchanged. These edits change
              // the template's own field models on every page.
              if (fvm.ROLECODE is not null && fvm.ROLECODE > 0)
              {
                roleTypeStr = _DataService.GetRole(fvm.ROLECODE.GetValueOrDefault()).ROLEDESCRIPTOR;

                if (string.IsNullOrEmpty(fvm.REPORTINGLABEL))
                {
                  fvm.REPORTINGLABEL = roleTypeStr;
                }
                else if (!fvm.REPORTINGLABEL.ToUpper().Contains(roleTypeStr.ToUpper()))
                {
                  fvm.REPORTINGLABEL = $"{fvm.REPORTINGLABEL} ({roleTypeStr})";
                }
              }

              // Only fields on page 0, or marked for all pages, are kept; the label edit above has
              // already been applied to the others.
              if (fs.Page == 0 || fvm.ALLPAGES ) {
                if (fvm.SUBJECTTYPE == 0 && CombinePlaceFields ) //main event
                {
                  // A main-event field counts as a place part when it is flagged as a place type,
                  // or has the listed type code with a positive role.
                  if ( ((fvm.ISPLACETYPE) || (fvm.INFOTYPECODE == 50922524713732858 && fvm.ROLECODE > 0)) )
                  {
                    // Place parts without a role are all keyed by the same location caption, which
                    // names eventType when one is given, so they fall into one group.
                    if (string.IsNullOrEmpty(roleTypeStr))
                    {
                      roleTypeStr = "Location Main Event";
                      if (!string.IsNullOrEmpty(eventType)) {
                        roleTypeStr = $"Location of {eventType}";
                      }
                    }
                    fvm.RoleStr = roleTypeStr;
                    fvm.REPORTINGLABEL = roleTypeStr;
                    AddPlacePart(fvm);
                  }
                }
                // Grouped parts are still added here; the flags set by AddPlacePart decide later
                // whether and how they print.
                DesignerFields.Add(fvm);
              }
            }
          }
          break;
        }
      case EReportContentSetTypes.Source:
        {
          var hdrModelVM = (SOURCEVM)dataModelVM;

          documentID = hdrModelVM.SOURCEID.ToString();

          contentData = hdrModelVM.SourceContent.Records[0];

          foreach (FieldModelVM fvm in templateVM.FieldSetModelVM.Fields)
          {
            DesignerFields.Add(fvm);
          }
          break;
        }
      case EReportContentSetTypes.ResearchProject:
        {
          var hdrModelVM = (PROJECTVM)dataModelVM;

          documentID = hdrModelVM.PROJECTID.ToString();

          contentData = hdrModelVM.ProjectContent.Records[0];

          foreach (FieldModelVM fvm in templateVM.FieldSetModelVM.Fields)
          {
            DesignerFields.Add(fvm);
          }
          break;
        }
      case EReportContentSetTypes.ResearchObjective:
        {
          var hdrModelVM = (RESEARCHOBJECTIVEVM)dataModelVM;

          documentID = hdrModelVM.RESEARCHOBJECTIVEID.ToString();

          contentData = hdrModelVM.ObjectiveContent.Records[0];

          foreach (FieldModelVM fvm in templateVM.FieldSetModelVM.Fields)
          {
            DesignerFields.Add(fvm);
          }
          break;
        }
      case EReportContentSetTypes.ResearchTask:
        {
          var hdrModelVM = (RESEARCHTASKVM)dataModelVM;

          documentID = hdrModelVM.TASKID.ToString();

          contentData = hdrModelVM.TaskContent.Records[0];

          foreach (FieldModelVM fvm in templateVM.FieldSetModelVM.Fields)
          {
            DesignerFields.Add(fvm);
          }
          break;
        }
      default:
        break;
    }


    // Builds FormFields in template order, and that order decides how the composite texts below
    // are put together.
    for (int i = 0; i < DesignerFields.Count; i++)
    {
      FieldModelVM fModel = DesignerFields[i];

      bool visible = fModel.ISVISIBLE;
      string fieldCodeStr = fModel.INFODESCCODE.ToString();

      // This first switch only gathers context: it fixes caption and visibility, and builds two
      // running texts from consecutive fields.
      switch (fModel.INFOTYPECODE)
      {
        case -1: // Document ID
          visible = true;
          captionLabel = string.Empty;
          break;
        // This type code is hidden, and it passes its header label on as the caption used by the
        // date labels below.
        case 50922524720682173:
          visible = false;
          captionLabel = fModel.HEADERLABEL;
          break;
        // Starts the document date text with this value; this code and the next print only if they
        // have a header label. Example: values "a" and "b", then the Document Date value "c", give
        // "a b c"; an empty first value gives " b c".
        case 50922524714065293:
          dataAsText = contentData[fieldCodeStr].ToString();
          visible &= !String.IsNullOrEmpty(fModel.HEADERLABEL);
          break;
        case 50922524713768157:
          dataAsText += " " + contentData[fieldCodeStr].ToString();
          visible &= !String.IsNullOrEmpty(fModel.HEADERLABEL);
          break;
        // Adds its own value and keeps its own visibility, so it prints the whole combined text.
        case 50922524713979081: // Document Date
          dataAsText += " " + contentData[fieldCodeStr].ToString();
          break;
        // Same scheme for the event date text, which the Event Date field finishes and prints.
        case 50922524714202988:
          dataAsDateText = contentData[fieldCodeStr].ToString();
          visible &= !String.IsNullOrEmpty(fModel.HEADERLABEL);
          break;
        case 50922524713693617:
          dataAsDateText += " " + contentData[fieldCodeStr].ToString();
          visible &= !String.IsNullOrEmpty(fModel.HEADERLABEL);
          break;
        case 50922524713957059: // Event Date
          dataAsDateText += " " + contentData[fieldCodeStr].ToString();
          break;
        // Any other type clears the caption, so a caption reaches only the composite fields right
        // after it.
        default:
          captionLabel = string.Empty;
          break;
      }

      // A detail subject filter hides fields whose non-zero SUBJECTTYPE shares no bit with it,
      // while fields with SUBJECTTYPE 0 pass. Example: filter 2 keeps SUBJECTTYPE 6 (6 & 2 = 2)
      // and hides 5 (5 & 2 = 0).
      if ((int)detailSubjType > 0 && fModel.SUBJECTTYPE != 0 && (fModel.SUBJECTTYPE & (int)detailSubjType) == 0)
      {
        visible = false;
      }

      if (visible)
      {
        string outputText = string.Empty;
        string labelText = fModel.HEADERLABEL.Trim();

        switch (fModel.INFOTYPECODE)
        {
          case -1:
            outputText = documentID;
            break;
          // These type codes hold a number that is parsed as a long and formatted by
          // DateTimeUtils.DateStringFromLong; an empty or unparsable value prints as empty text.
          case 77446841385181009:
          case 130149578016484238:
          case 130149591038041269:
            long dateValue = 0;
            if (!string.IsNullOrEmpty(contentData[fieldCodeStr]))
            {
              if (long.TryParse(contentData[fieldCodeStr], out dateValue))
              {
                outputText = DateTimeUtils.DateStringFromLong(dateValue, false);
                break;
              }
            }
            outputText = string.Empty;
            break;
          // Prints the combined document date text. Without a caption, the label is a year label
          // when the header mentions "Year(s)" and a document date label otherwise; with a
          // caption, it is the document date label. The reporting label on the template model is
          // overwritten as well.
          case 50922524713979081: // Document Date
            outputText = dataAsText;
            if (string.IsNullOrEmpty(captionLabel))
            {
              if (labelText.Contains("Year(s)"))
              {
                labelText = "Year(s):";
                fModel.REPORTINGLABEL = "Year(s)";
              }
              else
              {
                labelText = "Document Date:";
                fModel.REPORTINGLABEL = "Document Date";
              }
            }
            else
            {
              labelText = "Document Date:";
              fModel.REPORTINGLABEL = "Document Date";
            }
            break;
          // Prints the combined event date text, labelled with the caption carried from the hidden
          // field, or with a plain date label.
          case 50922524713957059: // Event Date
            outputText = dataAsDateText;
            labelText = string.IsNullOrEmpty(captionLabel) ? "Date" : captionLabel;
            fModel.REPORTINGLABEL = "Event Date";
            break;
          default:
            outputText = contentData[fieldCodeStr].ToString();
            break;
        }

        // The field that opened a place group prints the joined group text under its role, using
        // REPORTINGLABEL, which was set to the role string earlier.
        if (fModel.HasPlaceSummary) {
          string strPlaceText = GetSummaryString(fModel.RoleStr, contentData);
          FormField ff = new FormField(fModel.XPOSITION, fModel.YPOSITION,
            strPlaceText, labelText, (EReportPriority)fModel.REPORTINGPRIORITY, fModel.RoleStr);
          ff.InfoTypeCode = fModel.INFOTYPECODE;
          ff.InfoValueType = fModel.VALUETYPE;
          ff.ControlWidth = fModel.CONTROLWIDTH;
          ff.IsMemoField = IsMemoField(ff);
          // Summary memo fields get a fixed 750 width limit and others 200, unlike the
          // ControlWidth limit used for ordinary memo fields below.
          ff.MaxWidth = (ff.IsMemoField ? 750 : 200);

          ff.Label = fModel.REPORTINGLABEL;
          ff.ReportingLabel = fModel.REPORTINGLABEL;

          // Non-memo labels lose a trailing colon, so "Place:" becomes "Place".
          if (ff.Label.EndsWith(":") && (ff.IsMemoField != true))
          {
            ff.Label = ff.Label.Substring(0, ff.Label.Length - 1);
          }

          // Only fields whose Row and Column are not negative are kept and counted for their row.
          if (ff.Column > -1 && ff.Row > -1)
          {
            fields.Add(ff);
            if (!rowList.ContainsKey(ff.Row))
            {
              rowList.Add(ff.Row, 0);
            }
            rowList[ff.Row] += 1;
          }
        }

        // Grouped place parts skip this; the one carrying the summary was already emitted above.
        if (fModel.ConsumedByPlaceSummary == false)
        {
          FormField ff = new FormField(fModel.XPOSITION, fModel.YPOSITION,
            outputText, labelText, (EReportPriority)fModel.REPORTINGPRIORITY, fModel.REPORTINGLABEL);
          ff.InfoTypeCode = fModel.INFOTYPECODE;
          ff.InfoValueType = fModel.VALUETYPE;
          ff.ControlWidth = fModel.CONTROLWIDTH;
          ff.IsMemoField = IsMemoField(ff);
          ff.MaxWidth = (ff.IsMemoField ? (float)ff.ControlWidth : 200);

          // Memo fields show the reporting label rather than the header label.
          if (ff.IsMemoField == true && !string.IsNullOrEmpty(ff.ReportingLabel))
          {
            ff.Label = ff.ReportingLabel;
          }

          if (ff.Label.EndsWith(":") && (ff.IsMemoField != true))
          {
            ff.Label = ff.Label.Substring(0, ff.Label.Length - 1);
          }

          if (ff.Column > -1 && ff.Row > -1)
          {
            fields.Add(ff);
            if (!rowList.ContainsKey(ff.Row))
            {
              rowList.Add(ff.Row, 0);
            }
            rowList[ff.Row] += 1;
          }
        }
      }
    }

    // Regroups the flat list by Row: each distinct row number yields one list of its fields in
    // template order, appended to RowFieldsList. A fresh list is made after each row, so the
    // stored lists are not shared.
    foreach (KeyValuePair<int, int> k in rowList)
    {
      int displayRow = k.Key;

      foreach (var fvm in fields)
      {
        if (fvm.Row == displayRow)
        {
          rowFields.Add(fvm);
        }
      }

      RowFieldsList.Add(rowFields);
      rowFields = new List<FormField>();
    }
  }

  //*****************************************************************************************
  //*****************************************************************************************
  internal void ResizeFormFields(List<FormField> formFields, float availableRowWidth, DevExpress.XtraReports.UI.XRControlStyleSheet StyleSheet)
  {
    // Sizes each field of one template row for the given width, setting fonts, styles, widths and
    // heights on the FormFields themselves; measurements go through BestSizeEstimator at the
    // report DPI.
    float dpi = ReportService.Instance.GetDpi();

    // A missing "Normal" or "Label" style falls back to a new empty style.
    XRControlStyle valueStyle = new XRControlStyle();
    if (StyleSheet is not null && StyleSheet["Normal"] is not null)
    {
      valueStyle = StyleSheet["Normal"];
    }

    XRControlStyle labelStyle = new XRControlStyle();
    if (StyleSheet is not null && StyleSheet["Label"] is not null)
    {
      labelStyle = StyleSheet["Label"];
    }

    for (int i = 0; i < formFields.Count; i++)
    {
      FormField ff = formFields[i];

      ff.LabelFont = (Font)labelStyle.Font;
      ff.TextFont = (Font)valueStyle.Font;
      ff.LabelBrush = (SolidBrush)Brushes.Black;
      ff.TextBrush = (SolidBrush)Brushes.Black;
      ff.LabelStyle = labelStyle;
      ff.TextStyle = valueStyle;
      // The first wrap limit is 60 below the row width and is used only for the initial
      // measurements.
      ff.MaxWidth = availableRowWidth - 60;

      // The reporting label becomes the shown label, falling back to Label when it is empty;
      // LoadTemplatedRows may already have added a colon to it for memo fields.
      if (string.IsNullOrEmpty(ff.ReportingLabel))
      {
        ff.ReportingLabel = ff.Label;
      }
      ff.Label = ff.ReportingLabel;

      // Blank values are measured as "X" so they still get one line of height. MinWidth becomes
      // the widest single word of value or label, the narrowest width that wraps without breaking
      // a word.
      SizeF textSize = GetTextSize(string.IsNullOrEmpty(ff.Text) ? "X" : ff.Text, valueStyle, dpi, ff.MaxWidth, out var tMinWidth);
      SizeF labelSize = GetTextSize(ff.ReportingLabel, labelStyle, dpi, ff.MaxWidth, out var lMinWidth);
      ff.MinWidth = Math.Max(tMinWidth, lMinWidth);

      // lineHeight keeps the value height at the first limit; the loop below allows a wrapped
      // label or value at most three times this height.
      ff.FieldWidth = textSize.Width;
      float lineHeight = textSize.Height;
      float pefectHeightAtWidthLimit = textSize.Height;

      float columnWidth = Math.Max(textSize.Width, labelSize.Width);
      ff.MaxWidth = ff.FieldWidth;

      // A value too wide for the row is capped at the row width minus HorizontalSpacing.
      if (ff.FieldWidth + this.HorizontalSpacing > availableRowWidth)
      {
        ff.FieldWidth = availableRowWidth - this.HorizontalSpacing;
        ff.MaxWidth = ff.FieldWidth;
        columnWidth = ff.FieldWidth;
      }

      switch (ff.InfoValueType)
      {
        // Boolean and Integer values get a fixed box 18 high, and a column at least 75 or 18 wide,
        // or the label width if that is larger.
        case EInfoValueType.Boolean:
          ff.TextBoxHeight = 18;
          columnWidth = Math.Max(labelSize.Width, 75);
          ff.MinWidth = 75;
          break;

        case EInfoValueType.Integer:

          ff.TextBoxHeight = 18;
          columnWidth = Math.Max(labelSize.Width, 18);
          ff.MinWidth = 18;
          break;

        case EInfoValueType.String:
          switch (ff.InfoTypeCode)
          {
            case 50922524714162516: // Record Layout
            case 50922524713898100: // Summary
            case 50922524713898680: // Details
            case 79769288290518896: // Processing Memo
            case 118969086846357294: // Apperance
            case 119166288842598246: // Other Contributing -11
            case 80885580334866181: // Contribution Acknowledgements
            case 119174612385654485: // Storage Conditions
            case 119245636484868673: // Treatments
            case 119245699087927050: // RussianSoilQuality
            case 119245710137088691: // OtherReasons-11
            case 119245721541638989: // OriginalMTPO
            case 119245733027761462: // Conclusion
            case 130149200491573633: // MaterialFeatures
            case 130149239476454840: // Migrations
            case 130149252175074644: // Comments
            case 130149387297795389: // ObjectConditionTreatments
            case 130149401593291340: // Sources
            case 130149412972962956: // ObjectConditionDetails
            case 130149422459603305: // ConservationHistory
            case 130149555423680286: // Internal Comments
            case 77446893406756347: // Document Text
              // Memo types may use their control width, but no more than the row, minus the label
              // width. Example: ControlWidth 500, row 700 and label 80 give MaxWidth 420 and
              // FieldWidth 620. MinWidth is pinned to MaxWidth, and IsMemoField keeps the field
              // out of the expand loop.
              ff.MaxWidth = (float)Math.Min(ff.ControlWidth, availableRowWidth) - labelSize.Width;
              if (ff.FieldWidth > 0.1f)
              {
                ff.FieldWidth = ff.MaxWidth;
                ff.MinWidth = ff.MaxWidth;
              }
              ff.ColumnWidth = labelSize.Width;
              ff.FieldWidth = availableRowWidth - labelSize.Width;
              SizeF memoSize = BestSizeEstimator.GetBoundsToFitText(string.IsNullOrEmpty(ff.Text) ? "X" : ff.Text, valueStyle, ff.MaxWidth, dpi).Size;
              ff.TextBoxHeight = memoSize.Height;
              ff.MinWidth = ff.MaxWidth;
              ff.IsMemoField = true;
              break;

            case 119174669407506267: // Other Treatment- original
            case 62454807022302365: // Creation Details - !Historical Family Stories
            case 80885592360910500: // Tasking Memo
            case 79700168046006645: // Document Creation
            case 118969111420205288: // Instructions
            case 119166352108311352: // Creation Acknowledgements
              // Same rules after forcing ControlWidth to 750. Example: row 600 and label 100 give
              // MaxWidth 500.
              ff.ControlWidth = 750;
              ff.MaxWidth = (float)Math.Min(ff.ControlWidth, availableRowWidth) - labelSize.Width;
              if (ff.FieldWidth > 0.1f)
              {
                ff.FieldWidth = ff.MaxWidth;
                ff.MinWidth = ff.MaxWidth;
              }
              ff.ColumnWidth = labelSize.Width;
              ff.FieldWidth = availableRowWidth - labelSize.Width;
              SizeF memo750Size = BestSizeEstimator.GetBoundsToFitText(string.IsNullOrEmpty(ff.Text) ? "X" : ff.Text, valueStyle, ff.MaxWidth, dpi).Size;
              ff.TextBoxHeight = memo750Size.Height;
              ff.MinWidth = ff.MaxWidth;
              ff.IsMemoField = true;
              break;

            case 77446341275453667:
            case 77446541792033949: // Subject Signature - Signature
            case 77447211444147785: // Subject Signature - Image - family stories
            case 130148934418327662:
            case 130149033690769550:
              // Same width rules, but these are not memo fields: a value under 30 high may shrink
              // to its measured width plus 10, while a taller one keeps MaxWidth as its minimum,
              // and the field still goes through the expand loop.
              ff.MaxWidth = (float)Math.Min(ff.ControlWidth, availableRowWidth) - labelSize.Width;
              if (ff.FieldWidth > 0.1f)
              {
                ff.FieldWidth = ff.MaxWidth;
                ff.MinWidth = ff.MaxWidth;
              }
              ff.ColumnWidth = labelSize.Width;
              ff.FieldWidth = availableRowWidth - labelSize.Width;
              SizeF maxsize = BestSizeEstimator.GetBoundsToFitText(string.IsNullOrEmpty(ff.Text) ? "X" : ff.Text, valueStyle, ff.MaxWidth, dpi).Size;
              ff.TextBoxHeight = maxsize.Height;
              if (maxsize.Height < 30)
              {
                ff.MinWidth = maxsize.Width + 10;
              }
              else
              {
                ff.MinWidth = ff.MaxWidth;
              }
              ff.IsMemoField = false;
              break;
            default:
              ff.TextBoxHeight = textSize.Height;
              break;
          }
          break;

        default:
          ff.TextBoxHeight = textSize.Height;
          break;
      }


      /// Text is within the MinWidth of the control, increasing label width as our last effort to fit
      /// it on one line so we can maximize available field space
      bool attemptToExpand = (columnWidth > 50) && (labelSize.Height < 40) && (columnWidth > lMinWidth) && (pefectHeightAtWidthLimit > 0);
      // Expansion is tried only for non-memo fields whose column is over 50 wide, whose label is
      // under 40 high and wider than its longest word, and whose value had some height.
      attemptToExpand = attemptToExpand && !(ff.IsMemoField == true);

      // The loop narrows whichever of label and value is wider toward the other, so both fit one
      // column in few lines.
      int backupCount = 0;

      while (attemptToExpand)
      {
        // Label wider than value: ReduceWidth proposes a narrower width, which is taken only if it
        // is above both MinWidth and the longest label word, and label and value are then
        // re-measured at it. While the label exceeds three line heights the limit grows by 2 at a
        // time, and the loop stops after this pass.
        if (labelSize.Width > ff.FieldWidth)
        {
          var newTextWidth = ReduceWidth(labelSize.Width, ff.MinWidth, ff.FieldWidth, this.SubjectDetailFormat);
          if (newTextWidth > ff.MinWidth && (newTextWidth > lMinWidth))
          {
            ff.MaxWidth = newTextWidth;
            labelSize = BestSizeEstimator.GetBoundsToFitText(ff.ReportingLabel, labelStyle, ff.MaxWidth, dpi).Size;

            textSize = BestSizeEstimator.GetBoundsToFitText(string.IsNullOrEmpty(ff.Text) ? "X" : ff.Text, valueStyle, ff.MaxWidth, dpi).Size;

            while (labelSize.Height > (3 * lineHeight))
            {
              ff.MaxWidth = ff.MaxWidth + 2;
              labelSize = BestSizeEstimator.GetBoundsToFitText(ff.ReportingLabel, labelStyle, ff.MaxWidth, dpi).Size;
              textSize = BestSizeEstimator.GetBoundsToFitText(string.IsNullOrEmpty(ff.Text) ? "X" : ff.Text, valueStyle, ff.MaxWidth, dpi).Size;
              attemptToExpand = false;
            }
            ff.FieldWidth = (float)Math.Ceiling(textSize.Width);

            columnWidth = Math.Max(ff.FieldWidth, ff.MaxWidth);
          }
          else // expand costs more than doesn't meet threshold of file with
          {
            // ReduceWidth gave -99 or too narrow a width, so nothing more is tried.
            attemptToExpand = false;
          }
        }
        else
        {
          // Value wider than label: the same narrowing is applied to the value toward the label
          // width, using trimmed texts, with the three-line check on the value.
          var newTextWidth = ReduceWidth(ff.FieldWidth, ff.MinWidth, labelSize.Width, this.SubjectDetailFormat);
          if (newTextWidth > ff.MinWidth && (newTextWidth > lMinWidth))
          {
            ff.MaxWidth = newTextWidth;
            labelSize = BestSizeEstimator.GetBoundsToFitText(ff.ReportingLabel.Trim(), labelStyle, ff.MaxWidth, dpi).Size;

            textSize = BestSizeEstimator.GetBoundsToFitText(string.IsNullOrEmpty(ff.Text) ? "X" : ff.Text.Trim(), valueStyle, ff.MaxWidth, dpi).Size;
            while (textSize.Height > (3 * lineHeight))
            {
              ff.MaxWidth = ff.MaxWidth + 2;
              textSize = BestSizeEstimator.GetBoundsToFitText(string.IsNullOrEmpty(ff.Text) ? "X" : ff.Text.Trim(), valueStyle, ff.MaxWidth, dpi).Size;
              labelSize = BestSizeEstimator.GetBoundsToFitText(ff.ReportingLabel.Trim(), labelStyle, ff.MaxWidth, dpi).Size;
              attemptToExpand = false;
            }
            ff.FieldWidth = (float)Math.Ceiling(textSize.Width);

            columnWidth = Math.Max(ff.FieldWidth, ff.MaxWidth);
          }
          else // expand costs more than doesn't meet threshold of file with
          {
            attemptToExpand = false;
          }
        }
        // Stops when the column falls to 50 or less, when either text reaches 40 high, or after
        // ten passes.
        attemptToExpand = attemptToExpand && (columnWidth > 50) && (labelSize.Height < 40) && textSize.Height < 40;

        backupCount++;
        attemptToExpand = attemptToExpand && (backupCount < 10);
      }

      // Non-memo fields with a width take the final column width, rounded up.
      if (ff.FieldWidth > 0 && !ff.IsMemoField)
      {
        ff.FieldWidth = (float)Math.Ceiling(columnWidth);
      }
      ff.LabelHeight = labelSize.Height;
      // This overwrites the height set in the type switch with the latest value measurement; memo
      // fields skip the loop, so theirs is the one taken at the first limit.
      ff.TextBoxHeight = textSize.Height;
    }
  }

  //*****************************************************************************************
  //*****************************************************************************************
  public static SizeF GetTextSize(string text, XRControlStyle XRStyle, float dpi, float maxWidth, out float minWidth)
  {
    // Measures the whole text at maxWidth and returns, through minWidth, the width of its widest
    // space-separated word, measured one word at a time. Example: "ab cdef" gives the width of
    // "cdef". A zero-width measure leaves minWidth at zero and skips the split.
    var textSize = BestSizeEstimator.GetBoundsToFitText(text, XRStyle, maxWidth, dpi).Size;

    char[] delimiterChars = { ' ' };

    minWidth = textSize.Width;

    if (textSize.Width > 0)
    {
      string[] words = text.Split(delimiterChars, StringSplitOptions.RemoveEmptyEntries);

      float longest = 0;
      foreach (var s in words)
      {
        var wd = BestSizeEstimator.GetBoundsToFitText(s, XRStyle, maxWidth, dpi).Size;
        longest = Math.Max(wd.Width, longest);
      }
      minWidth = longest;
    }

    return textSize;
  }

  //*****************************************************************************************
  //*****************************************************************************************
  public static float ReduceWidth(float textWidth, float minWidth, float otherTextWidth, EReportSubjDetailFormat sdf)
  {
    // Returns a narrower width for the wider text, or -99 when narrowing is not worth it, which
    // callers turn down through their MinWidth check. The other width divided by this one (a zero
    // width counts as 1) must be under 0.9, or 1 on NarrowPage, and the saving must exceed a
    // quarter of textWidth, or 5 on NarrowPage.
    float rtnWidth = (float)(otherTextWidth / (textWidth == 0 ? 1 : textWidth));

    float VertAlignRatio = (0.25f * textWidth);

    /// Indicates the max spacing ratio spacing/fieldValue where we attempt to align field headers and values in one column
    /// Fields with spaces that abut this threshold won't be affected
    float originalSpacingRatioLimitVal = 0.9f;
    if (sdf == EReportSubjDetailFormat.NarrowPage)
    {
      originalSpacingRatioLimitVal = 1;
      VertAlignRatio = 5;
    }

    if (rtnWidth < originalSpacingRatioLimitVal)
    {
      // The saving is the room above minWidth scaled by 1 minus the ratio. Example: textWidth 200,
      // minWidth 60 and other width 100 give ratio 0.5 and saving 140 × 0.5 = 70, which exceeds
      // 50, so the result is 130.
      float totalCanReduce = Math.Max(textWidth - minWidth, 0) * (1 - rtnWidth);
      if (totalCanReduce > VertAlignRatio)
      {
        return (float)Math.Ceiling(textWidth - totalCanReduce);
      }
    }
    return -99;
  }

  //*****************************************************************************************
  //*****************************************************************************************
  public void ResizeColumnField(FormField field, XRControlStyle headerStyle, float dpi, float availableWidth)
  {
    // Sizes a field used as a table column, measuring its header label with headerStyle. It works
    // on widths and the label height, plus a fixed box height for Integer and some Boolean types.
    if (string.IsNullOrEmpty(field.ReportingLabel))
    {
      field.ReportingLabel = field.Label;
    }

    var labelSize = GetTextSize(field.ReportingLabel, headerStyle, dpi, field.MaxWidth, out var minWidty);

    // The column starts as wide as the label or the value, whichever is wider; MinWidth is raised
    // to the longest header word only when it is already positive.
    field.ColumnWidth = Math.Max(labelSize.Width, field.FieldWidth);
    if (field.MinWidth > 0)
    {
      field.MinWidth = Math.Max(field.MinWidth, minWidty);
    }

    switch (field.InfoValueType)
    {
      case EInfoValueType.Boolean:

        // Only the three listed constant type codes get the fixed 75 width; other Boolean fields
        // keep their measured widths.
        if (field.InfoTypeCode == Constants.DOC_USER_RATING_INFOTYPECODE || field.InfoTypeCode == Constants.RESEARCH_PRIORITY_INFOTYPECODE || field.InfoTypeCode == Constants.RESEARCH_USERRATING_INFOTYPECODE)
        { //Media Thumbnail
          field.TextBoxHeight = 18;
          field.FieldWidth = 75;
          field.MinWidth = 75;
          field.ColumnWidth = Math.Max(labelSize.Width, field.FieldWidth);
        }
        break;

      case EInfoValueType.Integer:
        field.TextBoxHeight = 18;
        field.FieldWidth = 18;
        field.MinWidth = 18;
        field.ColumnWidth = Math.Max(labelSize.Width, field.FieldWidth);
        break;

      case EInfoValueType.String:
        switch (field.InfoTypeCode)
        {
          case 50922524714162516: // Record Layout
          case 50922524713898100: // Summary
          case 50922524713898680: // Details
          case 79769288290518896: // Processing Memo
          case 118969086846357294: // Apperance
          case 119166288842598246: // Other Contributing -11
          case 80885580334866181: // Contribution Acknowledgements
          case 119174612385654485: // Storage Conditions
          case 119245636484868673: // Treatments
          case 119245699087927050: // RussianSoilQuality
          case 119245710137088691: // OtherReasons-11
          case 119245721541638989: // OriginalMTPO
          case 119245733027761462: // Conclusion
          case 130149200491573633: // MaterialFeatures
          case 130149239476454840: // Migrations
          case 130149252175074644: // Comments
          case 130149387297795389: // ObjectConditionTreatments
          case 130149401593291340: // Sources
          case 130149412972962956: // ObjectConditionDetails
          case 130149422459603305: // ConservationHistory
          case 130149555423680286: // Internal Comments
          case 77446893406756347: // Document Text
            // Memo types get the same MaxWidth and MinWidth rules as in ResizeFormFields, with the
            // column set to the label width; other string types keep their widths.
            field.MaxWidth = (float)Math.Min(field.ControlWidth, availableWidth) - labelSize.Width;
            if (field.FieldWidth > 0.1f)
            {
              field.FieldWidth = field.MaxWidth;
              field.MinWidth = field.MaxWidth;
            }
            field.ColumnWidth = labelSize.Width;
            break;

          case 119174669407506267: // Other Treatment- original
          case 62454807022302365: // Creation Details - !Historical Family Stories
          case 80885592360910500: // Tasking Memo
          case 79700168046006645: // Document Creation
          case 118969111420205288: // Instructions
          case 119166352108311352: // Creation Acknowledgements
            field.ControlWidth = 750;
            field.MaxWidth = (float)Math.Min(field.ControlWidth, availableWidth) - labelSize.Width;
            if (field.FieldWidth > 0.1f)
            {
              field.FieldWidth = field.MaxWidth;
              field.MinWidth = field.MaxWidth;
            }
            field.ColumnWidth = labelSize.Width;
            break;
        }
        break;
    }

    /// Text is within the MinWidth of the control, increasing label width as our last effort to fit
    /// it on one line so we can maximize available field space
    bool attemptToExpand = (field.ColumnWidth > 50) && (labelSize.Height < 40) && (field.ColumnWidth > minWidty);

    // The loop narrows the column toward whichever of label and value is narrower, re-measuring
    // only the label, within the same limits as ResizeFormFields: over 50 wide, under 40 high, at
    // most ten passes.
    int backupCount = 0;

    while (attemptToExpand)
    {
      if (labelSize.Width > field.FieldWidth)
      {
        var newTextWidth = ReduceWidth(labelSize.Width, field.MinWidth, field.FieldWidth, this.SubjectDetailFormat);

        if (newTextWidth > field.MinWidth && (newTextWidth > minWidty))
        {
          field.ColumnWidth = newTextWidth;
          field.MaxWidth = field.ColumnWidth;
          labelSize = BestSizeEstimator.GetBoundsToFitText(field.ReportingLabel, headerStyle, field.MaxWidth, dpi).Size;
        }
        else // expand costs more than doesn't meet threshold of file with
        {
          attemptToExpand = false;
        }
      }
      else
      {
        var newTextWidth = ReduceWidth(field.FieldWidth, field.MinWidth, labelSize.Width, this.SubjectDetailFormat);
        if (newTextWidth > field.MinWidth && (newTextWidth > minWidty))
        {
          field.ColumnWidth = newTextWidth;
          field.MaxWidth = field.ColumnWidth;
          labelSize = BestSizeEstimator.GetBoundsToFitText(field.ReportingLabel, headerStyle, field.MaxWidth, dpi).Size;
        }
        else // expand costs more than doesn't meet threshold of file with
        {
          attemptToExpand = false;
        }
      }
      attemptToExpand = attemptToExpand && (field.ColumnWidth > 50) && labelSize.Height < 40;

      backupCount++;
      attemptToExpand = attemptToExpand && (backupCount < 10);
    }

    // A field with a width is made as wide as the final column, so value and header line up.
    if (field.FieldWidth > 0)
    {
      field.FieldWidth = field.ColumnWidth;
    }

    field.LabelHeight = labelSize.Height;
  }

  //*****************************************************************************************
  //*****************************************************************************************
  public void LoadTemplatedRows(float availableRowWidth, DevExpress.XtraReports.UI.XRControlStyleSheet StyleSheet, bool showBlanks, RectangleF imageExclusionSpace)
  {
    // Packs RowFieldsList into ContentRows. The first rows are narrowed by the width of
    // imageExclusionSpace, and remainingPageHeight tracks how much of the image height is still
    // beside the rows.
    int rowNum = 0;

    float imgWidthAfterRow1 = imageExclusionSpace.Width;
    float remainingPageHeight = imageExclusionSpace.Height;

    TemplatedContentRow trow = new TemplatedContentRow(rowNum, this.ContentSetIndex, this.ContentSetType, availableRowWidth - imgWidthAfterRow1);

    foreach (List<FormField> rowFields in RowFieldsList)
    {
      // Walks backwards so RemoveAt does not skip the next field. Memo reporting labels gain a
      // colon, and blank fields are removed when IncludeBlankFields is false, which changes the
      // stored row lists.
      for (int i = rowFields.Count - 1; i >= 0; i--)
      {
        FormField field = rowFields[i];
        if (field.IsMemoField && !string.IsNullOrEmpty(field.ReportingLabel) && !field.ReportingLabel.EndsWith(":"))
        {
          field.ReportingLabel = field.ReportingLabel + ":";
        }

        if (IncludeBlankFields == false && string.IsNullOrEmpty(field.Text))
        {
          rowFields.RemoveAt(i);
        }
      }

      // Template rows left empty add nothing and do not advance rowNum.
      if (rowFields.Count > 0)
      {
        // Fields are sized against the width beside the image for every template row, even after
        // later rows get the full width.
        imgWidthAfterRow1 = imageExclusionSpace.Width;

        this.ResizeFormFields(rowFields, availableRowWidth - imgWidthAfterRow1, StyleSheet);
        List<FormField> extraFields = null;

        // When AddContentToRow returns false, the current row's height is taken off the remaining
        // image height and a new row is started for these fields; once that height reaches zero,
        // new rows span the whole width. Example: an image 300 high beside rows 120, 120 and 80
        // high leaves -20, so the next row is full width.
        if (trow.AddContentToRow(rowFields, out extraFields) == false)
        {
          rowNum++;
          remainingPageHeight -= trow.HeightF;
          imgWidthAfterRow1 = (remainingPageHeight <= 0 ? 0 : imgWidthAfterRow1); // image is out of domain

          trow = new TemplatedContentRow(rowNum, this.ContentSetIndex, this.ContentSetType, availableRowWidth - imgWidthAfterRow1);

          trow.AddContentToRow(rowFields, out extraFields);
          trow.NormalizeRowFields();
          ContentRows.Add(trow);
        }
        else
        {
          trow.NormalizeRowFields();
          // A row that took the fields is added only once: only when it is not already the last
          // row in ContentRows, compared by row number.
          if (ContentRows.Count == 0 || rowNum > ContentRows[ContentRows.Count - 1].RowNum)
          {
            ContentRows.Add(trow);
          }
        }

        // Overflow reported through extraFields goes into further rows while the last row says it
        // is continued; each continuation's own overflow replaces extraFields only when it is
        // non-empty.
        while (trow.IsContinued)
        {
          rowNum++;
          remainingPageHeight -= trow.HeightF;
          imgWidthAfterRow1 = (remainingPageHeight <= 0 ? 0 : imgWidthAfterRow1); // image is out of domain

          trow = new TemplatedContentRow(rowNum, this.ContentSetIndex, this.ContentSetType, availableRowWidth - imgWidthAfterRow1);
          List<FormField> outputList;
          trow.AddContentToRow(extraFields, out outputList);
          trow.NormalizeRowFields();
          ContentRows.Add(trow);

          if (outputList.Count > 0)
          {
            extraFields = outputList;
          }
        }


      }
    }
  }

  //*****************************************************************************************
  //*****************************************************************************************
  public TemplatedContentRow LoadSourceCitation(RptSource source, XRControlStyleSheet StyleSheet, float availableRowWidth)
  {
    // Builds one row holding a label field and the citation text of source, numbered after the
    // rows already in ContentRows; the row is returned, not added to ContentRows.
    float dpi = ReportService.Instance.GetDpi();

    XRControlStyle valueStyle = new XRControlStyle();
    if (StyleSheet is not null && StyleSheet["Normal"] is not null)
    {
      valueStyle = StyleSheet["Normal"];
    }

    XRControlStyle labelStyle = new XRControlStyle();
    if (StyleSheet is not null && StyleSheet["Label"] is not null)
    {
      labelStyle = StyleSheet["Label"];
    }

    // The label field uses a 950 control width capped at the row width minus 20, and ends up as
    // wide as its measured label.
    FormField ff = new FormField(0, 0, "", "Source:", EReportPriority.High, string.Empty);

    ff.LabelFont = (Font)labelStyle.Font;
    ff.TextFont = (Font)valueStyle.Font;
    ff.LabelBrush = (SolidBrush)Brushes.Black;
    ff.TextBrush = (SolidBrush)Brushes.Black;
    ff.LabelStyle = labelStyle;
    ff.TextStyle = valueStyle;
    ff.ControlWidth = 950;
    ff.InfoTypeCode = 7000;
    ff.MaxWidth = (float)Math.Min(ff.ControlWidth, availableRowWidth - 20);

    ff.TextBoxHeight = 0;
    ff.FieldWidth = ff.MaxWidth;
    SizeF lblSize = BestSizeEstimator.GetBoundsToFitText(ff.Label, labelStyle, ff.MaxWidth, dpi).Size;
    ff.LabelHeight = lblSize.Height;
    ff.FieldWidth = lblSize.Width;

    int displayRow = this.ContentRows.Count;

    TemplatedContentRow trow = new TemplatedContentRow(displayRow, this.ContentSetIndex, this.ContentSetType, availableRowWidth);

    ff.FieldDisplayOrder = 0;
    ff.DisplayRowNum = displayRow;
    ff.X = 0;
    ff.Y = 0;

    trow.WidthF += ff.FieldWidth;
    trow.RowFields.Add(ff);

    FormField source2 = new FormField(0, 0, source.SourceCitation, "", EReportPriority.High, string.Empty);

    source2.LabelFont = (Font)labelStyle.Font;
    source2.TextFont = (Font)valueStyle.Font;
    source2.LabelBrush = (SolidBrush)Brushes.Black;
    source2.TextBrush = (SolidBrush)Brushes.Black;
    source2.LabelStyle = labelStyle;
    source2.TextStyle = valueStyle;
    source2.ControlWidth = 950;
    source2.InfoTypeCode = 7000;

    // The citation gets the width left after the label and a gap of 15, minus 20. Example: row 700
    // and a row width of 50 after the label give MaxWidth min(950, 635) − 20 = 615, and X = 65.
    availableRowWidth = availableRowWidth - trow.WidthF - 15;
    source2.MaxWidth = (float)Math.Min(source2.ControlWidth, availableRowWidth) - 20;

    SizeF textSize = BestSizeEstimator.GetBoundsToFitText(string.IsNullOrEmpty(source2.Text) ? "X" : source2.Text, valueStyle, source2.MaxWidth, dpi).Size;
    source2.TextBoxHeight = textSize.Height;
    source2.FieldWidth = source2.MaxWidth;
    source2.LabelHeight = 0;

    source2.FieldDisplayOrder = 1;
    source2.DisplayRowNum = displayRow;
    source2.X = trow.WidthF + 15;
    source2.Y = 0;

    trow.WidthF += (source2.FieldWidth + 15);
    // Row height becomes the largest of the existing row height, the label height and the citation
    // box height.
    trow.HeightF = (float)Math.Max(trow.HeightF, ff.LabelHeight);
    trow.HeightF = (float)Math.Max(trow.HeightF, source2.TextBoxHeight);
    trow.RowFields.Add(source2);

    return trow;
  }

  //*****************************************************************************************
  //*****************************************************************************************
  public void SetupTableColumns(float availableWidth)
  {
    // Lays out the first template row as a table, so RowFieldsList must hold at least one row.
    // While the width needed exceeds availableWidth, the layout is redone with a rising priority
    // cutoff, so lower-priority fields stop counting toward the header.
    float requiredWidth = SetupTableRowLayout(RowFieldsList[0], availableWidth);

    // Because of the post-increment, the first retry uses the None cutoff again and the largest
    // cutoff passed is one less than High; the loop also ends as soon as the required width fits.
    for (var priorityCutoff = EReportPriority.None; requiredWidth > availableWidth && priorityCutoff < EReportPriority.High; requiredWidth = SetupTableRowLayout(RowFieldsList[0], availableWidth, true, priorityCutoff++))
    {
    }
  }

  //*****************************************************************************************
  //*****************************************************************************************
  private bool IsMemoField(FormField field)
  {
    // Only String fields with one of the listed type codes count as memo fields; every other value
    // type returns false.
    switch (field.InfoValueType)
    {
      case EInfoValueType.Boolean:
        return false;

      case EInfoValueType.Integer:
        return false;

      case EInfoValueType.String:
        switch (field.InfoTypeCode)
        {
          case 50922524714162516: // Record Layout
          case 50922524713898100: // Summary
          case 50922524713898680: // Details
          case 118969086846357294: // Apperance
          case 119166288842598246: // Other Contributing -11
          case 80885580334866181: // Contribution Acknowledgements
          case 119174612385654485: // Storage Conditions
          case 119245636484868673: // Treatments
          case 119245699087927050: // RussianSoilQuality
          case 119245710137088691: // OtherReasons-11
          case 119245721541638989: // OriginalMTPO
          case 119245733027761462: // Conclusion
          case 130149200491573633: // MaterialFeatures
          case 130149239476454840: // Migrations
          case 130149252175074644: // Comments
          case 130149387297795389: // ObjectConditionTreatments
          case 130149401593291340: // Sources
          case 130149412972962956: // ObjectConditionDetails
          case 130149422459603305: // ConservationHistory
          case 130149555423680286: // Internal Comments
          case 77446893406756347: // Document Text
            return true;

          case 79769288290518896: // Processing Memo
          case 119174669407506267: // Other Treatment- original
          case 62454807022302365: // Creation Details - !Historical Family Stories
          case 80885592360910500: // Tasking Memo
          case 79700168046006645: // Document Creation
          case 118969111420205288: // Instructions
          case 119166352108311352: // Creation Acknowledgements
            return true;
        }
        return false;

      default:
        return false;
    }
  }

  //*****************************************************************************************
  //*****************************************************************************************
  private float SetupTableRowLayout(List<FormField> fieldRow, float availableWidth, bool applyIncludeRules = true, EReportPriority priorityDropLimit = EReportPriority.None)
  {
    // Rebuilds ContentRows as header row 0, overflow row 1 and one extra row per memo field from 2
    // on, writing each field's Row and Column, with -1 for both on skipped fields. Returns the
    // summed FieldWidth plus 4 of fields above the priority cutoff, which SetupTableColumns
    // compares with the available width.
    int rowNum = 0;

    float rptWidthOfPriorityFields = 0;
    float rowWidthSum = 0;

    ContentRows.Clear();

    TemplatedContentRow headerRow = new TemplatedContentRow(rowNum, this.ContentSetIndex, this.ContentSetType, 0);
    headerRow.IsHeader = true;
    rowNum++;

    TemplatedContentRow nonHeaderRow = new TemplatedContentRow(rowNum, this.ContentSetIndex, this.ContentSetType, 0);

    ContentRows.Add(headerRow);
    ContentRows.Add(nonHeaderRow);
    rowNum++;

    foreach (FormField field in fieldRow)
    {
      var isMemoField = IsMemoField(field);
      var hideBlanks = true;
      var separatePlaces = true;

      // With applyIncludeRules false, blanks are hidden and the two listed type codes dropped,
      // whatever IncludeBlankFields and CombinePlaceFields say.
      if (applyIncludeRules)
      {
        hideBlanks = !IncludeBlankFields;
        separatePlaces = !CombinePlaceFields;
      }

      if (separatePlaces)
      {
        if (field.InfoTypeCode == 62454807022302365 ||
            field.InfoTypeCode == 50922524714162516)
        {
          field.Column = -1;
          field.Row = -1;
          continue;
        }
      }
      if (hideBlanks)
      {
        // A field counts as blank when its width is under 0.1 or it reports no values.
        if (field.FieldWidth < 0.1f || (field.HasValues == false))
        {
          field.Column = -1;
          field.Row = -1;
          continue;
        }
      }

      // A memo field takes a row of its own and is left out of the width sum.
      if (isMemoField)
      {
        TemplatedContentRow memoRow = new TemplatedContentRow(rowNum, this.ContentSetIndex, this.ContentSetType, 0);
        memoRow.RowFields.Add(field);

        memoRow.RowNum = rowNum;

        this.ContentRows.Add(memoRow);
        field.Row = rowNum;
        field.Column = 0;
        rowNum++;
        continue;
      }

      // Only fields strictly above the cutoff count toward the required width.
      if ((int)field.ReportPriority > (int)priorityDropLimit)
      {
        rowWidthSum += field.FieldWidth + 4;
      }

      // Fields above the cutoff fill the header while their column widths plus 4 stay under
      // availableWidth, and the rest go to row 1. Example: availableWidth 300 and three columns
      // 100 wide: 104 and 208 fit, while the third would reach 312 and goes to row 1.
      if ((int)field.ReportPriority > (int)priorityDropLimit && (rptWidthOfPriorityFields + field.ColumnWidth + 4) < availableWidth)
      {
        field.Column = headerRow.RowFields.Count;
        field.Row = 0;
        rptWidthOfPriorityFields = rptWidthOfPriorityFields + field.ColumnWidth + 4;
        headerRow.RowFields.Add(field);

      }
      else
      {
        field.Column = nonHeaderRow.RowFields.Count;
        field.Row = 1;
        nonHeaderRow.RowFields.Add(field);
      }
    }

    return rowWidthSum;
  }
  #endregion
}
