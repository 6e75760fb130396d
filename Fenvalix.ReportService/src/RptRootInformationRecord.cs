/*
 * Turns a document view-model into report data for one information record. The
 * RptRootInformationRecord constructor copies subjects, media links, events, families, research
 * tasks and external file links into lists, each according to its show flag. It then builds the
 * general content set and, for table-style subject details, one column-layout content set per
 * subject type. LoadTableColumnLayout runs after that, given a width and a style sheet. It
 * flattens each subject's fields into one row, grows a shared header row per subject type to the
 * widest measured text, sizes the columns and copies the resulting positions back to each subject.
 * The smaller classes copy participants, external links, family members and an image into flat
 * properties for report binding.
 */
using DevExpress.XtraReports.UI;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Fenvalix.Common;
using System.ComponentModel;
using Fenvalix.DataService;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Report data object for a top-level information record. The parameterless constructor gives
    /// empty lists and both preferences set to true. The main constructor fills everything from a
    /// document view-model and reads the base members InfoRecTitle and EventType after the base
    /// constructor has run.
    /// </summary>
    public class RptRootInformationRecord : RptInformationRecord
    {
        //Attached media items
        [Description("List of media items attached to this information record.")]
        [DisplayName("Media Links")]
        public List<RptLinkedMedia> Media { get; set; }

        //Attached Subjects
        [Description("List of subject-details attached to this information record.")]
        [DisplayName("Subject Details")]
        public List<RptInfoRecSubject> InfoRecSubjects { get; set; }

        //Research Tasks
        [Description("List of tasks this information record was found under.")]
        [DisplayName("Research Tasks")]
        public List<RptResearchTask> Tasks { get; set; }

        /// <summary>
        /// Filled only when the constructor's showEvents flag is set, with one RptEvent per event
        /// in the document view-model.
        /// </summary>
        [Description("List of events this information record identifies.")]
        [DisplayName("Events")]
        public List<RptEvent> Events { get; set; }

        /// <summary>
        /// Holds RptRootFamily instances, so family members are present only when showMembers was
        /// passed.
        /// </summary>
        [Description("List of families this information record identifies.")]
        [DisplayName("Families")]
        public List<RptFamily> Families { get; set; }

        /// <summary>
        /// Filled from the data service by document ID when showExtFileLinks is set.
        /// </summary>
        [Description("List of external files this record has been exported to.")]
        [DisplayName("External Files")]
        public List<RptExternalFile> ExtFiles { get; set; }

        //Content and field arrangement on form for General sections
        [DisplayName(null)]
        public TemplatedContentSet ContentSet { get; set; }

        /// <summary>
        /// Stays null unless the main constructor ran with TableStyle details and showDocSubjects.
        /// LoadTableColumnLayout reads it without a null check, so it must only be called in that
        /// case.
        /// </summary>
        [DisplayName(null)]
        public MasterContentSets TableColumnLayouts { get; set; }

        //User prefs
        public bool IncludeBlankFields { get; set; }
        /// <summary>
        /// Passed on to every subject and TemplatedContentSet this class creates, together with
        /// IncludeBlankFields.
        /// </summary>
        public bool CombinePlaceFields { get; set; }

        /// <summary>
        /// Set only by the main constructor. After the parameterless constructor it is null, and
        /// LoadGeneralContent passes it on as it is.
        /// </summary>
        public IDataService _DataService { get; set; }

        /// <summary>
        /// Every list starts empty rather than null, and there is no table layout.
        /// </summary>
        public RptRootInformationRecord()
        {
            Media = new List<RptLinkedMedia>();
            InfoRecSubjects = new List<RptInfoRecSubject>();
            Events = new List<RptEvent>();
            Families = new List<RptFamily>();
            Tasks = new List<RptResearchTask>();
            ExtFiles = new List<RptExternalFile>();

            TableColumnLayouts = null;

            //User prefs
            IncludeBlankFields = true;
            CombinePlaceFields = true;
        }

        /// <summary>
        /// The order of work matters: the lists and preferences are set first, because
        /// LoadGeneralContent and the table layout sets read IncludeBlankFields, CombinePlaceFields
        /// and _DataService from the properties, not from the parameters.
        /// </summary>
        public RptRootInformationRecord(DocumentDataModelVM docDataModelVM, TEMPLATEVM templateVM, EReportSubjDetailFormat subjDetailFormat, bool showDocSubjects,
            bool showMedia, bool showEvents, bool showParticipants, bool showFamilies, bool showMembers, bool showSearchResults, bool showExtFileLinks,
            RptImage rptImage, IDataService dataService, ISourceService srcSvc, IMediaService mediaSvc, bool includeBlankFields, bool combinePlaceFields)
            : base(docDataModelVM, templateVM, dataService, srcSvc)
        {
            Media = new List<RptLinkedMedia>();
            InfoRecSubjects = new List<RptInfoRecSubject>();
            Events = new List<RptEvent>();
            Families = new List<RptFamily>();
            Tasks = new List<RptResearchTask>();
            ExtFiles = new List<RptExternalFile>();

            // The same RptImage is used as the thumbnail and passed to every content set built
            // below.
            Thumbnail = rptImage;

            TableColumnLayouts = null;

            //User prefs
            IncludeBlankFields = includeBlankFields;
            CombinePlaceFields = combinePlaceFields;
            _DataService = dataService;

            // The sorted ID list is fetched even when subjects are not shown. When they are shown,
            // its order sets the order of InfoRecSubjects and so the order of the table rows.
            List<int> ISubjIDList = docDataModelVM.GetSortedListSubjectIDs(_DataService);

            if (showDocSubjects)
            {
                // Each subject gets its own content set, built from the same view-model and
                // template and tagged with the base EventType.
                foreach (int subjId in ISubjIDList)
                    InfoRecSubjects.Add(new RptInfoRecSubject(docDataModelVM, templateVM, dataService, includeBlankFields, CombinePlaceFields, subjId, base.EventType));
            }

            if (showMedia)
            {
                // Out targets required by GetImageDimensions, declared once and reused for every
                // media item.
                double imgDimValue1 = 0, imgDimValue2 = 0;
                int imgDimValue3 = 0;
                bool imgDimFlag = false;
                string imgDimText = null;

                // An RptLinkedMedia is added for every link, even when the file is missing, the
                // media is invalid or thumbnail processing throws. Only the thumbnail step depends
                // on those checks.
                foreach (MediaLinkModelVM mlvm in docDataModelVM.MediaLinks)
                {
                    string mediaFilename = mlvm.Media.FILEPATH;

                    if (File.Exists(mediaFilename) && mlvm.Media.IsValid)
                    {
                        try
                        {
                            EMediaType mediaType = (EMediaType)mlvm.Media.MEDIATYPE;
                            // Non-picture media keep this 200 limit. Pictures replace it with the
                            // larger side of their computed thumbnail size.
                            int thumbMaxSize = 200;
                            int iniThumbSizeWithBorderOnly = 0;
                            
                            // obtain an initial thumbnail width from the media itself, if possible
                            if (mediaType == EMediaType.Picture)
                            {
                                System.Drawing.Size mediaSize = MediaService.GetImageDimensions(mediaFilename, out imgDimValue1, out imgDimValue2, out imgDimValue3, out imgDimFlag, out imgDimText, out iniThumbSizeWithBorderOnly, MediaService.Get_DialogService());

                                // If both dimensions are 0, no scaling is done and thumbMaxSize
                                // becomes 0, which skips thumbnail generation below. Otherwise the
                                // size is scaled to fit 200.
                                if ((mediaSize.Width > 0) || (mediaSize.Height > 0))
                                {
                                    mediaSize = MediaService.CalcThumbnailSize(new System.Drawing.Size(mediaSize.Width, mediaSize.Height), 200);
                                }

                                // For example, a computed thumbnail of 200 by 150 gives a
                                // thumbMaxSize of 200.
                                thumbMaxSize = Math.Max(mediaSize.Width, mediaSize.Height);
                            }

                            // generate thumbnail from media
                            if (thumbMaxSize > 0)
                            {
                                byte[] imageBytes = mediaSvc.GetImageBytes(mediaFilename, mediaType, thumbMaxSize, out double thumbHeight, out double thumbWidth, out bool isMediaReallyBig);

                                // Only a non-empty result replaces THUMBNAIL. A null or empty
                                // result leaves whatever the model already held.
                                if (imageBytes != null && imageBytes.Length > 0)
                                {
                                    // LINQ ToArray puts a new array in the model.
                                    mlvm.Media.THUMBNAIL = imageBytes.ToArray();

                                    imageBytes = null;
                                }

                                // The width calculation runs only when the media service does not
                                // flag the media as really big, and its limit is the smaller of
                                // 400 and thumbMaxSize.
                                if (!isMediaReallyBig)
                                {
                                    MediaService.CalcThumbnailWidth(new System.Drawing.Size((int)thumbWidth, (int)thumbHeight), Math.Min(400, thumbMaxSize), out _);
                                }
                            }
                        }
                        catch (Exception)
                        {
                            // Any failure in the dimension or thumbnail steps is logged at
                            // information priority, and the item is still added below.
                            LogUtil.Log("Error processing media item in RptRootInfoRec", ELogPriority.Information);
                        }
                    }
                    // RptLinkedMedia is built while THUMBNAIL still holds the bytes set above.
                    // THUMBNAIL is then reset to null on the shared view-model, so the bytes are
                    // not kept on the model after this item.
                    Media.Add(new RptLinkedMedia(mlvm, dataService));
                    mlvm.Media.THUMBNAIL = null;

                }
            }

            if (showEvents)
            {
                foreach (AssertedTargetModelVM evAtm in docDataModelVM.Events)
                {
                    // These are plain RptEvent objects with 0 as the last argument, the same call
                    // that RptRootEvent makes to its base.
                    Events.Add(new RptEvent(evAtm, showParticipants, dataService, 0));
                }
            }

            if (showFamilies)
            {
                foreach (AssertedTargetModelVM famAtm in docDataModelVM.Families)
                {
                    // RptRootFamily rather than RptFamily, so each family's member list is filled
                    // from its SubGroups when showMembers is set.
                    Families.Add(new RptRootFamily(famAtm, showMembers, dataService));
                }
            }

            if (showSearchResults)
            {
                foreach (TaskPanelRecordVM panelAtm in docDataModelVM.Tasks)
                {
                    Tasks.Add(new RptResearchTask(panelAtm, dataService));
                }
            }

            if (showExtFileLinks)
            {
                List<ExtFileListItemModel> extFiles = _DataService.GetReportExtFileListItems(docDataModelVM.DocumentID, 3);
                foreach (ExtFileListItemModel extFile in extFiles)
                {
                    ExtFiles.Add(new RptExternalFile(extFile, dataService));
                }
            }

            // Runs after the preferences and _DataService are assigned, because LoadGeneralContent
            // reads them from the properties.
            LoadGeneralContent(docDataModelVM, templateVM, rptImage);
            
            // Table-style layouts are only needed when subject details are shown. With any other
            // format TableColumnLayouts stays null.
            if (subjDetailFormat == EReportSubjDetailFormat.TableStyle && showDocSubjects)
            {
                // Load Table Column Layout
                TableColumnLayouts = new MasterContentSets();
                // Five header content sets are built with the same arguments, keyed by Person,
                // Business, Building, Ship and ALL. LoadTableColumnLayout later finds them by a
                // subject's SubjectTypeCode and also by the numbers 0 to 4 in its sizing loop.
                TableColumnLayouts.SetContentSet(new TemplatedContentSet(EReportContentSetTypes.InformationRecordDetailHeaders, docDataModelVM.DocumentID, 0, templateVM.TEMPLATECODE, 0, InfoRecTitle, rptImage, IncludeBlankFields, CombinePlaceFields, dataService), ESubjectType.Person);
                TableColumnLayouts.SetContentSet(new TemplatedContentSet(EReportContentSetTypes.InformationRecordDetailHeaders, docDataModelVM.DocumentID, 0, templateVM.TEMPLATECODE, 0, InfoRecTitle, rptImage, IncludeBlankFields, CombinePlaceFields, dataService), ESubjectType.Business);
                TableColumnLayouts.SetContentSet(new TemplatedContentSet(EReportContentSetTypes.InformationRecordDetailHeaders, docDataModelVM.DocumentID, 0, templateVM.TEMPLATECODE, 0, InfoRecTitle, rptImage, IncludeBlankFields, CombinePlaceFields, dataService), ESubjectType.Building);
                TableColumnLayouts.SetContentSet(new TemplatedContentSet(EReportContentSetTypes.InformationRecordDetailHeaders, docDataModelVM.DocumentID, 0, templateVM.TEMPLATECODE, 0, InfoRecTitle, rptImage, IncludeBlankFields, CombinePlaceFields, dataService), ESubjectType.Ship);
                TableColumnLayouts.SetContentSet(new TemplatedContentSet(EReportContentSetTypes.InformationRecordDetailHeaders, docDataModelVM.DocumentID, 0, templateVM.TEMPLATECODE, 0, InfoRecTitle, rptImage, IncludeBlankFields, CombinePlaceFields, dataService), ESubjectType.ALL);
            }
        }

        /// <summary>
        /// Builds the general-section content set for the whole record with subject type ALL and
        /// the base EventType, then lays out its form fields from the template.
        /// </summary>
        private void LoadGeneralContent(DocumentDataModelVM docDataModelVM, TEMPLATEVM templateVM, RptImage thumb)
        {
            ContentSet = new TemplatedContentSet(EReportContentSetTypes.InformationRecordGeneral, docDataModelVM.DocumentID, 0, templateVM.TEMPLATECODE, 0, InfoRecTitle, thumb, IncludeBlankFields, CombinePlaceFields, _DataService);

            ContentSet.LoadFormFields(docDataModelVM, templateVM, ESubjectType.ALL, base.EventType, thumb);
        }

        /// <summary>
        /// Needs TableColumnLayouts built by the constructor. It first flattens each subject's
        /// fields into one row with the subject name in column 0. It then records, per subject
        /// type, the widest width and minimum width of each column in a shared header row, sizes
        /// those columns to availableWidth, and finally gives each subject its type's ContentRows
        /// and column positions.
        /// </summary>
        public void LoadTableColumnLayout(float availableWidth, XRControlStyleSheet styleSheet)
        {
            // The DPI is used for every text measurement and column resize below.
            float DPI = ((IReportService)ReportService.Instance).GetDpi();

            XRControlStyle normalStyle = new XRControlStyle();
            // If the style sheet is null or has no "Normal" or "Header" entry, a new default
            // XRControlStyle is used instead.
            if (styleSheet != null && styleSheet["Normal"] != null)
            {
                normalStyle = styleSheet["Normal"];
            }
            XRControlStyle headerStyle = new XRControlStyle();
            if (styleSheet != null && styleSheet["Header"] != null)
            {
                headerStyle = styleSheet["Header"];
            }

            // Set for each subject at the header-row check below, before it is read, so it follows
            // whether that subject is the first of its type.
            bool isFirstSubject = true;
            List<FormField> headerFieldList = new List<FormField>();
            foreach (RptInfoRecSubject infoRecSubject in InfoRecSubjects)
            {
                List<FormField> subjectDetailsList = new List<FormField>();

                // A subject with ID 42 gets its name followed by " [42]".
                string subjNameLine = $"{infoRecSubject.SubjectName} [{infoRecSubject.SubjectID}]";
                // The name field is always column 0 of the flattened row, with HasValues true, so
                // the name column always counts as having values.
                FormField fnField = new FormField(0, 0, subjNameLine, "Subject Name", EReportPriority.High, "Subject Name");
                fnField.LabelFont = (System.Drawing.Font)headerStyle.Font;
                fnField.TextFont = (System.Drawing.Font)normalStyle.Font;
                fnField.LabelBrush = (System.Drawing.SolidBrush)System.Drawing.Brushes.Black;
                fnField.TextBrush = (System.Drawing.SolidBrush)System.Drawing.Brushes.Black;
                fnField.LabelStyle = headerStyle;
                fnField.TextStyle = normalStyle;
                fnField.FieldWidth = 0;
                fnField.MinWidth = 0;
                fnField.HasValues = true;
                fnField.Row = 0;
                fnField.Column = 0;
                subjectDetailsList.Add(fnField);

                // Measured with the resolved "Normal" style, including the fallback above.
                SizeF testSize = TemplatedContentSet.GetTextSize(fnField.Text, normalStyle, DPI, fnField.MaxWidth, out float minWidth);
                // Index 0 of the list is fnField, so its height and minimum width come from this
                // measurement.
                subjectDetailsList[0].TextBoxHeight = testSize.Height;
                subjectDetailsList[0].MinWidth = minWidth;

                // The first subject of a given type creates that type's header row,
                // RowFieldsList[0], and its own fnField object becomes the header's name cell.
                // Size updates to headerFieldList[0] therefore also change that subject's name
                // field.
                if (TableColumnLayouts.GetContentSet(infoRecSubject.SubjectTypeCode).RowFieldsList.Count == 0)
                {
                    isFirstSubject = true;
                    headerFieldList = new List<FormField>();
                    headerFieldList.Add(fnField);
                    TableColumnLayouts.GetContentSet(infoRecSubject.SubjectTypeCode).RowFieldsList.Add(headerFieldList);
                }
                else
                {
                    isFirstSubject = false;
                    // Later subjects of the same type reuse the existing header row and only widen
                    // it.
                    headerFieldList = TableColumnLayouts.GetContentSet(infoRecSubject.SubjectTypeCode).RowFieldsList[0];
                }

                // Each header cell keeps the largest value seen across subjects of its type. For
                // example, name widths of 80, 120 and then 90 leave the header at 120.
                if (minWidth > headerFieldList[0].MinWidth)
                {
                    headerFieldList[0].MinWidth = minWidth;
                }
                if (testSize.Width > headerFieldList[0].FieldWidth)
                {
                    headerFieldList[0].FieldWidth = testSize.Width;
                }

                // All of the subject's template rows are flattened, in row order, into the single
                // subjectDetailsList.
                foreach (List<FormField> contentRowsList in infoRecSubject.ContentSet.RowFieldsList)
                {
                    foreach (FormField field in contentRowsList)
                    {
                        field.LabelFont = (System.Drawing.Font)headerStyle.Font;
                        field.TextFont = (System.Drawing.Font)normalStyle.Font;
                        field.LabelBrush = (System.Drawing.SolidBrush)System.Drawing.Brushes.Black;
                        field.TextBrush = (System.Drawing.SolidBrush)System.Drawing.Brushes.Black;
                        field.LabelStyle = headerStyle;
                        field.TextStyle = normalStyle;
                        // Widths are reset to 0 so that only the measurement below decides them.
                        field.FieldWidth = 0;
                        field.MinWidth = 0;
                        // The flag is only ever raised here, never cleared, so an empty text keeps
                        // whatever HasValues the field already had.
                        if (!string.IsNullOrEmpty(field.Text))
                        {
                            field.HasValues = true;
                        }

                        // Only the first subject of a type adds header cells, as clones, so header
                        // index i matches that subject's i-th flattened field. Later subjects of
                        // the type index the header by the same position, so they need no more
                        // fields than the first one.
                        if (isFirstSubject)
                        {
                            headerFieldList.Add(field.CloneCopy());
                        }
                        subjectDetailsList.Add(field);

                        // The position in the flattened list, counting the name column at 0. A
                        // subject's third detail field has sIndex 3.
                        int sIndex = subjectDetailsList.Count - 1;
                        testSize = TemplatedContentSet.GetTextSize(field.Text, normalStyle, DPI, field.MaxWidth, out minWidth);
                        subjectDetailsList[sIndex].TextBoxHeight = testSize.Height;
                        subjectDetailsList[sIndex].MinWidth = minWidth;
                        subjectDetailsList[sIndex].HasValues |= field.HasValues;

                        if (minWidth > headerFieldList[sIndex].MinWidth)
                        {
                            headerFieldList[sIndex].MinWidth = minWidth;
                        }
                        if (testSize.Width > headerFieldList[sIndex].FieldWidth)
                        {
                            headerFieldList[sIndex].FieldWidth = testSize.Width;
                        }
                        // A header column counts as having values if any subject of that type has
                        // a value in it.
                        headerFieldList[sIndex].HasValues |= field.HasValues;
                    }
                }

                // The subject's content set is replaced by the one flattened row, which the final
                // loop reads as RowFieldsList[0].
                infoRecSubject.ContentSet.RowFieldsList.Clear();
                infoRecSubject.ContentSet.RowFieldsList.Add(subjectDetailsList);

                isFirstSubject = false;
            }

            // Visits the five layout sets by number and skips any without a header row or with an
            // empty one. Each header cell is resized against the header style and available width
            // before SetupTableColumns lays out that type's columns.
            for (int i = 0; i < 5; i++)
            {
                if (TableColumnLayouts.GetContentSet(i).RowFieldsList.Count > 0 && TableColumnLayouts.GetContentSet(i).RowFieldsList[0].Count > 0)
                {
                    foreach (FormField field in TableColumnLayouts.GetContentSet(i).RowFieldsList[0])
                    {
                        TableColumnLayouts.GetContentSet(i).ResizeColumnField(field, headerStyle, DPI, availableWidth);
                    }
                    TableColumnLayouts.GetContentSet(i).SetupTableColumns(availableWidth);
                }
            }

            // Each subject's ContentRows is cleared and then filled with the same row objects as
            // its type's layout.
            foreach (RptInfoRecSubject infoRecSubject in InfoRecSubjects)
            {
                infoRecSubject.ContentSet.ContentRows.Clear();
                foreach (TemplatedContentRow tcr in TableColumnLayouts.GetContentSet(infoRecSubject.SubjectTypeCode).ContentRows)
                {
                    infoRecSubject.ContentSet.ContentRows.Add(tcr);
                }
                // Row and Column are copied cell by cell from the header at the same index. This
                // is why the subject's field order must match the header built from the first
                // subject of its type.
                for (int i = 0; i < infoRecSubject.ContentSet.RowFieldsList[0].Count; i++)
                {
                    infoRecSubject.ContentSet.RowFieldsList[0][i].Column = TableColumnLayouts.GetContentSet(infoRecSubject.SubjectTypeCode).RowFieldsList[0][i].Column;
                    infoRecSubject.ContentSet.RowFieldsList[0][i].Row = TableColumnLayouts.GetContentSet(infoRecSubject.SubjectTypeCode).RowFieldsList[0][i].Row;
                }
            }
        }
    }

    /// <summary>
    /// An event with an extra InfoRecDescription property, which neither constructor here sets. The
    /// main constructor passes 0 as the base's last argument.
    /// </summary>
    public class RptRootEvent : RptEvent
    {
        public string InfoRecDescription { get; set; }

        public RptRootEvent() : base()
        {
            
        }

        public RptRootEvent(AssertedTargetModelVM eventATM, bool showParticipants, IDataService dsvc) : base(eventATM, showParticipants, dsvc, 0)
        {
            
        }
    }

    /// <summary>
    /// Flat report row for one event participant.
    /// </summary>
    public class RptEventParticipant
    {
        public long? SUBJECTID { get; set; }
        public string ActualName { get; set; }
        public string Role { get; set; }
        public bool ISPRINCIPAL { get; set; }
        public string RATIONALE { get; set; }
        public string INFORMANT { get; set; }
        public long? INFORATING { get; set; }
        public string EVIDENCEASSESSMENT { get; set; }
        public string REMARKS { get; set; }

        public RptEventParticipant()
        {
            
        }
        /// <summary>
        /// Copies the participant's fields. Role comes from Role1, and SUBJECTID is not assigned
        /// here.
        /// </summary>
        public RptEventParticipant(AssertedTargetModelVM participant)
        {
            ActualName = participant.ActualName;
            ISPRINCIPAL = participant.ISPRINCIPAL;
            Role = participant.Role1;
            RATIONALE = participant.RATIONALE;
            INFORMANT = participant.INFORMANT;
            INFORATING = participant.INFORATING;
            EVIDENCEASSESSMENT = participant.EVIDENCEASSESSMENT;
            REMARKS = participant.REMARKS;
        }
    }

    /// <summary>
    /// Flat report row for one link between a record and an external file, built from either the
    /// EXTERNALSYNC entity or its view-model.
    /// </summary>
    public class RptExternalFileLink
    {
        public string FenvalixRecordType { get; set; }
        public string FenvalixRecordID { get; set; }
        public string FenvalixRecordDesc { get; set; }

        [Description("The unique ID value of the record in the external file currently linked to (could be an internal value in external file).")]
        [DisplayName("External Link ID")]
        public string ExternalLinkID { get; set; }

        [Description("The Universal ID values used for this person.")]
        [DisplayName("UIDList")]
        public string UIDList { get; set; }

        [Description("Record identification number in external file.")]
        [DisplayName("RIN")]
        public string RIN { get; set; } = string.Empty;

        [Description("User reference number assigned in external file.")]
        [DisplayName("RefNo")]
        public string RefNo { get; set; } = string.Empty;

        [Description("Ancestral File Number.")]
        [DisplayName("AFN")]
        public string AFN { get; set; } = string.Empty;

        [Description("Familysearch Family Tree ID.")]
        [DisplayName("FSFTID")]
        public string FSFTID { get; set; } = string.Empty;

        [Description("Name of the external file linked to.")]
        [DisplayName("External File Name")]
        public string ExternalFilename { get; set; } = string.Empty;

        [Description("Full file path of the external file linked to.")]
        [DisplayName("External File Path")]
        public string ExternalFilePath { get; set; } = string.Empty;

        [Description("The type of external file linked to.")]
        [DisplayName("External File Type")]
        public string ExternalFileType { get; set; } = string.Empty;

        [Description("The date this source record was created in Fenvalix.")]
        [DisplayName("Record Creation Date")]
        public DateTime? CreatedDate { get; set; }

        [Description("The date this source record was last updated in Fenvalix.")]
        [DisplayName("Date of Last Update")]
        public DateTime? UpdatedDate { get; set; }

        [Description("Name of the user who entered the record into Fenvalix.")]
        [DisplayName("Created By")]
        public string CreatedBy { get; set; }

        [Description("Name of the user last updating the record in Fenvalix.")]
        [DisplayName("Updated By")]
        public string UpdatedBy { get; set; }

        /// <summary>
        /// This constructor and the EXTERNALSYNCVM one below map the same fields in the same way.
        /// </summary>
        public RptExternalFileLink(EXTERNALSYNC extFile, IDataService dsvc)
        {
            // A null or empty path gives an empty file name. Otherwise only the last path segment
            // is kept, while ExternalFilePath keeps the full path.
            ExternalFilename = (!String.IsNullOrEmpty(extFile.SYNCFILEPATH) ? Path.GetFileName(extFile.SYNCFILEPATH) : string.Empty);
            ExternalFilePath = extFile.SYNCFILEPATH;
            // SYNCFILETYPE is cast to EFileInterfaceType, and the label for that value is stored.
            ExternalFileType = EnumLabelExt.GetLabel((EFileInterfaceType)extFile.SYNCFILETYPE);

            // The four generic sync ID columns map in order to RIN, RefNo, AFN and FSFTID. These
            // assignments replace the string.Empty initializers.
            RIN = extFile.SYNCID1;
            RefNo = extFile.SYNCID2;
            AFN = extFile.SYNCID3;
            FSFTID = extFile.SYNCID4;
            
            ExternalLinkID = extFile.SYNCUNIQUEID;
            CreatedBy = extFile.CreatedBy;
            CreatedDate = extFile.CREATEDDATE;
            UpdatedBy = extFile.UpdatedBy;
            UpdatedDate = extFile.UPDATEDDATE;
            UIDList = extFile.UIDLIST;
        }
        /// <summary>
        /// Same mapping as the entity constructor above, for the view-model type.
        /// </summary>
        public RptExternalFileLink(EXTERNALSYNCVM extFile, IDataService dsvc)
        {
            ExternalFilename = (!String.IsNullOrEmpty(extFile.SYNCFILEPATH) ? Path.GetFileName(extFile.SYNCFILEPATH) : string.Empty);
            ExternalFilePath = extFile.SYNCFILEPATH;
            ExternalFileType = EnumLabelExt.GetLabel((EFileInterfaceType)extFile.SYNCFILETYPE);

            RIN = extFile.SYNCID1;
            RefNo = extFile.SYNCID2;
            AFN = extFile.SYNCID3;
            FSFTID = extFile.SYNCID4;
            
            ExternalLinkID = extFile.SYNCUNIQUEID;
            CreatedBy = extFile.CreatedBy;
            CreatedDate = extFile.CREATEDDATE;
            UpdatedBy = extFile.UpdatedBy;
            UpdatedDate = extFile.UPDATEDDATE;
            UIDList = extFile.UIDLIST;
        }
    }

    /// <summary>
    /// A family whose member list is rebuilt after the base constructor runs.
    /// </summary>
    public class RptRootFamily : RptFamily
    {
        public RptRootFamily() : base()
        {
            Members = new List<RptFamilyMember>();
        }

        public RptRootFamily(AssertedTargetModelVM familyATM, bool showMembers, IDataService dsvc) : base(familyATM, showMembers, dsvc)
        {
            // A fresh list replaces whatever Members held after the base constructor, so only the
            // SubGroups added below remain.
            Members = new List<RptFamilyMember>();
            if (showMembers)
            {
                // Each sub-group of the family view-model becomes one member row, and none are
                // added when showMembers is false.
                foreach (AssertedTargetModelVM memberAtm in familyATM.SubGroups)
                {
                    Members.Add(new RptFamilyMember(memberAtm, dsvc));
                }
            }
        }
    }

    /// <summary>
    /// Flat report row for one family member. The DisplayName(null) properties carry codes and IDs
    /// rather than display text.
    /// </summary>
    public class RptFamilyMember
    {
        public long? DOCUMENTID { get; set; }
        [DisplayName(null)]
        public long? SUBJECTTYPE { get; set; }
        [DisplayName("Name as Recorded")]
        public string ActualName { get; set; }
        [DisplayName("Subject Name")]
        public string SubjectName { get; set; }
        [DisplayName(null)]
        public long? SUBJECTID { get; set; }
        [DisplayName(null)]
        public long? SEQUENCENO { get; set; }
        [DisplayName(null)]
        public long? SUBJECT2TYPE { get; set; }
        [DisplayName(null)]
        public long? FAMILYGROUPID { get; set; }
        [DisplayName(null)]
        public long? RELATION1CODE { get; set; }
        [DisplayName(null)]
        public long? RELATION2CODE { get; set; }
        [DisplayName("Father-Child Relationship")]
        public string FatherRelation { get; set; }
        [DisplayName("Mother-Child Relationship")]
        public string MotherRelation { get; set; }
        [DisplayName("Position in Family")]
        public string PARENTCHILD { get; set; }
        public string RATIONALE { get; set; }
        public string INFORMANT { get; set; }
        public long? INFORATING { get; set; }
        public string EVIDENCEASSESSMENT { get; set; }
        public string REMARKS { get; set; }

        public RptFamilyMember()
        {

        }
        /// <summary>
        /// Copies names, role codes and evidence fields, then looks up display text for the
        /// relationship codes through the data service.
        /// </summary>
        public RptFamilyMember(AssertedTargetModelVM member, IDataService dataService)
        {
            DOCUMENTID = member.DOCUMENTID;
            ActualName = member.ActualName;
            SubjectName = member.SubjectName;
            RELATION1CODE = member.ROLE1CODE;
            RELATION2CODE = member.ROLE2CODE;
            SUBJECTTYPE = member.SUBJECT1TYPE;
            SUBJECT2TYPE = member.SUBJECT2TYPE;
            // Stores the enum label for PARENTCHILD, not its numeric value.
            PARENTCHILD = EnumLabelExt.GetLabel(member.PARENTCHILD);
            // A null relation code is looked up as role 0. ROLEDESCRIPTOR is read directly from
            // the GetRole result.
            MotherRelation = dataService.GetRole((RELATION1CODE ?? 0)).ROLEDESCRIPTOR;
            FatherRelation = dataService.GetRole((RELATION2CODE ?? 0)).ROLEDESCRIPTOR;
            RATIONALE = member.RATIONALE;
            INFORMANT = member.INFORMANT;
            INFORATING = member.INFORATING;
            EVIDENCEASSESSMENT = member.EVIDENCEASSESSMENT;
            REMARKS = member.REMARKS;
        }
    }

    /// <summary>
    /// Image bytes with their width and height as floats. Used as the record thumbnail and passed
    /// to every content set.
    /// </summary>
    public class RptImage
    {
        public byte[] Image { get; set; }
        public float ImageWidth { get; set; }
        public float ImageHeight { get; set; }

        public RptImage () { }
    }
}
