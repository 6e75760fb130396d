/*
 * Handles the field side of template editing: deleting a whole template inside a database
 * transaction, copying common and detail field layouts from one template into the loaded one,
 * caching default-value dictionaries, looking up band header labels, building new fields from
 * information types, and writing field descriptors to the database. The methods share the loaded
 * template (_TemplateVM), its common field set and detail page set, the repeated-field list with
 * its position offset, and the nullable SaveTemplateTransaction flag. That flag is set true before
 * a transaction starts, and SaveField and DeleteField set it false when a database call throws.
 * DeleteTemplate checks the flag before each step and commits or rolls back according to its final
 * value.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using static Dapper.SqlMapper;
using INFORMATIONDESCRIPTOR = Fenvalix.DataAccess.INFORMATIONDESCRIPTOR;
using INFORMATIONTYPE = Fenvalix.DataAccess.INFORMATIONTYPE;
using TEMPLATE = Fenvalix.Models.TEMPLATE;

namespace Fenvalix.DataService
{
    public partial class TemplateLib : ITemplateLib
    {
        #region Deletion

        /// <summary>
        /// Deletes only the template that is already loaded. Its field sets are loaded if needed,
        /// then detail pages, the common set and the template record are deleted in that order
        /// inside one transaction. The defaults are then cleared, and the transaction is committed
        /// or rolled back according to SaveTemplateTransaction.
        /// </summary>
        public void DeleteTemplate(long tID)
		{
			// With no template loaded there is nothing to compare tID against, so the call only
			// logs and returns.
			if (_TemplateVM == null)
			{
				Common.LogUtil.Log("DataService.DeleteCurrentTemplate: CurrentTemplate is null.", ELogPriority.Warning);
				return;
			}

			// A tID that differs from the loaded template is refused, so a stale selection cannot
			// delete a template other than the one shown.
			if (_TemplateVM.TEMPLATECODE != tID)
			{
				Common.LogUtil.Log("DataService.DeleteCurrentTemplate: Wrong template was selected.", ELogPriority.Warning);
				return;
			}

			// When the database is not ready the method returns silently, without logging or
			// showing a dialog.
			if (DataSvc.FenvalixDBReady())
			{
				// A cached set is reused only when it belongs to this template. Otherwise it is
				// reloaded so that the fields of another template are not deleted.
				if (_CommonFieldSetVM == null || _CommonFieldSetVM.TemplateCode != _TemplateVM.TEMPLATECODE)
				{
					_CommonFieldSetVM = GetFieldSet(_TemplateVM, ETemplateLevelType.Common);
				}

				if (DetailsFieldPagesSetVM == null || DetailsFieldPagesSetVM.TemplateCode != _TemplateVM.TEMPLATECODE)
				{
					DetailsFieldPagesSetVM = GetFieldPagesSet(_TemplateVM, ETemplateLevelType.Details);
				}

				// Set before BeginTransaction so the checks below run. A failure reported through
				// the flag turns it false, and each later step is skipped.
				SaveTemplateTransaction = true;
				DataSvc.GetDataAccess().BeginTransaction();
				Common.LogUtil.Log(String.Format("Beginning to delete TemplateCode: {0}", _TemplateVM.TEMPLATECODE), ELogPriority.Information);

				// The flag is checked per page, so once one page's deletion reports failure the
				// remaining pages are left alone until the rollback.
				foreach (FieldSetModelVM fset in DetailsFieldPagesSetVM.Pages)
				{
					if (SaveTemplateTransaction == true)
					{
						DeleteFieldSet(fset);
					}
				}

				// The common set is deleted only after all detail pages, and the template record
				// only after both, so a failure part way leaves the record in place for the
				// rollback.
				if (SaveTemplateTransaction == true)
				{
					DeleteFieldSet(_CommonFieldSetVM);
				}

				if (SaveTemplateTransaction == true)
				{
					DeleteTemplateRec(_TemplateVM.TEMPLATECODE);
				}

				if (SaveTemplateTransaction == true)
				{
					//Now that we have deleted this template, 
					// we need to remove it from the default field lists.
					ResetDefaultFieldsDictionary();
				}

				// A null flag shows a message and logs an abort. It neither commits nor rolls back
				// here.
				if (SaveTemplateTransaction == null)
				{
					DataSvc.DialogService().ShowInfoMessage("The template was not deleted.", "Template Deletion Failure");
					Common.LogUtil.Log("DataService: Template Deletion apparently aborted.", ELogPriority.Information);
				}
				else if (SaveTemplateTransaction.GetValueOrDefault(true) == true)
				{
					// Only a true flag reaches this branch, because null was handled above, so
					// every step finished without a reported failure.
					DataSvc.GetDataAccess().CloseTransaction(true);
					Common.LogUtil.Log("DataService: Template Deletion Committed ({0})", _TemplateVM.TEMPLATECODE, ELogPriority.Information);
				}
				else
				{
					// A false flag means some step failed. Rolling back restores every row already
					// deleted in this transaction, which the message tells the user.
					DataSvc.GetDataAccess().CloseTransaction(false);
					DataSvc.DialogService().ShowInfoMessage("The template was not deleted, and any items changed in the database were restored.", "Template Deletion Failure");
					Common.LogUtil.Log("DataService: Template Deletion Rolled back.", ELogPriority.Information);
				}

				// Reset to null so that later field saves outside a transaction do not see a stale
				// true or false.
				SaveTemplateTransaction = null;
			}
		}

        #endregion Deletion

        #region Cloning

        /// <summary>
        /// Copies fields from template FromID into the in-memory common set and detail page set
        /// that are loaded for ToID. Nothing is written to the database here. Copied fields get new
        /// INFODESCCODE values and DESCID 0, so a later SaveField inserts them as new rows instead
        /// of updating the source rows. With CopyDetails, the source band headers are copied as
        /// well, and their column names are remapped to the new codes.
        /// </summary>
        public void CloneLayout(long FromID, long ToID, bool CopyCommon, bool CopyDetails)
        {
            // Get the sourceTemplateVM
            ResetDefaultFieldsDictionary();
            FillFieldsLayouts();
            // When the source template is not found, the whole method does nothing, and neither
            // log line is written.
            TEMPLATE dbFromTemplate = GetTemplate(FromID, 0);

            if (dbFromTemplate != null)
            {
                TEMPLATEVM sourceTemplateVM = new TEMPLATEVM(dbFromTemplate);
                LogUtil.Log($"DataService: Clone operation from {FromID.ToString()} to {ToID.ToString()}; common: {CopyCommon.ToString()} details: {CopyDetails.ToString()}", ELogPriority.Information);

                if (CopyCommon)
                {
                    // The target is cleared only when the loaded set belongs to ToID. Its page
                    // label is reset along with the fields, so the copied layout does not keep the
                    // old label.
                    if (_CommonFieldSetVM is not null && _CommonFieldSetVM.TemplateCode == ToID)
                    {
                        _CommonFieldSetVM.Fields.Clear();
                        _CommonFieldSetVM.PageLabel = ""; //  Needs to be cleared too
                    }
                }

                if (CopyDetails)
                {
                    if (DetailsFieldPagesSetVM is not null && DetailsFieldPagesSetVM.TemplateCode == ToID)
                    {
                        foreach (var page in DetailsFieldPagesSetVM.Pages)
                        {
                            page.Fields.Clear();
                            page.PageLabel = "";
                        }
                    }
                }

                if (CopyCommon)
                {
                    // For each field in sourceTemplateVM.Common Fields//
                    foreach (FieldModelVM cmnField in GetFieldSet(sourceTemplateVM, ETemplateLevelType.Common).Fields)
                    {
                        // A new code keeps the copy from sharing identity with the source field.
                        // DESCID 0 sends it down the insert path of SaveField.
                        cmnField.INFODESCCODE = UniqueID.NewID();
                        cmnField.DESCID = 0;  // New Field
                        cmnField.TEMPLATECODE = ToID;
                        _CommonFieldSetVM.Fields.Add(cmnField);
                    }
                }

                if (CopyDetails)
                {
                    // For each page in sourceTemplateVM.Details
                    FieldPagesSetModelVM sourceDetailPages = GetFieldPagesSet(sourceTemplateVM, ETemplateLevelType.Details);

                    // Source pages are matched to target pages by position. A source page whose
                    // Page number lies past the target's last index is appended whole. Otherwise
                    // its fields are added to the target page at the same index, and its label
                    // replaces the target's label. Example: the target has pages 0 and 1 and the
                    // source has pages 0 to 3; pages 0 and 1 are merged and pages 2 and 3 are
                    // appended.
                    for (int i = 0; i < sourceDetailPages.Pages.Count; i++)
                    {
                        FieldSetModelVM page = sourceDetailPages.Pages[i];
                        if (page.Page > DetailsFieldPagesSetVM.Pages.Count - 1)
                        {
                            DetailsFieldPagesSetVM.Pages.Add(page);
                        }
                        else
                        {
                            foreach (FieldModelVM pageField in page.Fields)
                            {
                                DetailsFieldPagesSetVM.Pages[i].Fields.Add(pageField);
                            }

                            DetailsFieldPagesSetVM.Pages[i].PageLabel = page.PageLabel;
                        }
                    }
                }


                // again copy the whole structure but give each header element a new id.
                if (CopyDetails)
                {
                    // Takes the source template's band header structure as is. The loop below then
                    // rewrites its column names to the new field codes.
                    _TemplateVM.Model.BANDHEADERS = dbFromTemplate.BANDHEADERS;
                }

                if (CopyDetails)
                {
                    // Maps each old field code to its new one, so the copied band header columns
                    // can be pointed at the new fields. Dictionary.Add throws if the same old code
                    // is met twice.
                    Dictionary<long, long> infoCodeMap = new Dictionary<long, long>();
                    // A single-item list, so this body runs once for the detail page set.
                    foreach (FieldPagesSetModelVM pages in new List<FieldPagesSetModelVM>() { DetailsFieldPagesSetVM })
                    {
                        foreach (FieldSetModelVM page in pages.Pages)
                        {
                            foreach (FieldModelVM field in page.Fields)
                            {
                                // Fields on page 0 and fields not marked ALLPAGES get new codes.
                                // ALLPAGES fields on later pages keep their codes, because
                                // SaveField skips them and only their page 0 copy is stored.
                                if (page.Page == 0 || field.ALLPAGES != true)
                                {
                                    long oldInfoCode = field.INFODESCCODE;
                                    field.INFODESCCODE = UniqueID.NewID();
                                    infoCodeMap.Add(oldInfoCode, field.INFODESCCODE);
                                    field.DESCID = 0;  // New Field
                                    field.TEMPLATECODE = ToID;
                                }

                            }

                            // Every page is retagged to ToID, including appended source pages that
                            // still carried FromID.
                            page.TemplateCode = ToID;
                        }
                        // Runs after all pages are processed, because the map must hold every
                        // renamed code before the column names are rewritten.
                        UpdateBandHeaders(infoCodeMap);
                        // Rebuilds the wrapper from the remapped model, so the loaded template
                        // exposes the new column names.
                        _TemplateVM.BANDHEADERS = new BandHeaderBlockVM(_TemplateVM.Model.BANDHEADERS);
                    }
                }
                LogUtil.Log($"DataService: Cloning completed. CurrentTemplate: {_TemplateVM.TEMPLATECODE}", ELogPriority.Information);
            }
        }

        /// <summary>
        /// Column FieldName holds a field code as decimal text, and each one is replaced by its
        /// mapped new code. Example: "1001" with map {1001 → 5002} becomes "5002". A name that is
        /// not numeric makes long.Parse throw, and a code missing from the map makes the indexer
        /// throw KeyNotFoundException. Child bands are handled recursively, so columns at every
        /// depth are renamed.
        /// </summary>
        private void UpdateFieldNames(FenvalixTemplateHeaderBand band, Dictionary<long, long> InfoCodeMap)
        {
            foreach (FenvalixTemplateColumn col in band.ChildColumns)
            {
                long oldInfoCode = long.Parse(col.FieldName);
                col.FieldName = InfoCodeMap[oldInfoCode].ToString();
            }

            foreach (FenvalixTemplateHeaderBand childBand in band.ChildBands)
            {
                UpdateFieldNames(childBand, InfoCodeMap);
            }
        }
        /// <summary>
        /// Walks every banded page and each of its top-level bands. UpdateFieldNames handles the
        /// nested bands below them.
        /// </summary>
        private void UpdateBandHeaders(Dictionary<long, long> InfoCodeMap)
        {
            foreach (GridBandedPage page in _TemplateVM.Model.BANDHEADERS.BandedPages)
            {
                foreach (FenvalixTemplateHeaderBand band in page.PageBands)
                {
                    UpdateFieldNames(band, InfoCodeMap);
                }
            }
        }
        #endregion Cloning
        #region Defaults

        /// <summary>
        /// New dictionaries are assigned instead of clearing the old ones, so any reference a
        /// caller already got from the getters below keeps its old contents.
        /// </summary>
        public void ResetDefaultFieldsDictionary()
        {
            _CommonDefs = new Dictionary<string, object>();
            _DetailDefs = new Dictionary<string, object>();
            _SourceDefs = new Dictionary<string, object>();
        }

        public Dictionary<string, object> GetCommonDefs()
        {
            return _CommonDefs;
        }

        public Dictionary<string, object> GetDetailDefs()
        {
            return _DetailDefs;
        }

        /// <summary>
        /// The cached source defaults are reused while the requested code equals
        /// _SourceTemplateCode, and that includes both being null. Any other code triggers
        /// ResetSourceFieldSet first.
        /// </summary>
        public Dictionary<string, object> GetSourceDefs(long? sourceTemplateCode)
        {
            if (sourceTemplateCode != _SourceTemplateCode)
            {
                ResetSourceFieldSet(sourceTemplateCode);
            }

            return _SourceDefs;
        }

        #endregion Defaults

        /// <summary>
        /// Depth-first search for a column whose FieldName matches case-insensitively. A band's own
        /// columns are checked before its child bands, and the first match found is returned.
        /// Returns null when nothing matches.
        /// </summary>
        private FenvalixTemplateColumnVM FindColumn(string fieldName, int page, FenvalixTemplateHeaderBandVM band)
        {
            foreach (FenvalixTemplateColumnVM clmnVM in band.ChildColumns)
            {
                if (string.Compare(fieldName, clmnVM.FieldName, true) == 0)
                {
                    return clmnVM;
                }
            }

            foreach (FenvalixTemplateHeaderBandVM childBand in band.ChildBands)
            {
                FenvalixTemplateColumnVM clmnVM = FindColumn(fieldName, page, childBand);
                if (clmnVM is not null)
                {
                    return clmnVM;
                }
            }

            return null;
        }

        /// <summary>
        /// Finds the column for infoDescCode on the given banded page, then joins the non-blank
        /// header texts of the bands returned by GetHeaderParents, each followed by ", ". Example:
        /// parents "Birth" and "Place" give "Birth, Place, ". When no column or no parents are
        /// found, the result is "". The page number indexes BandedPages directly, so it must be a
        /// valid index.
        /// </summary>
        public string GetBandLabelsForColumn(long infoDescCode, int page)
        {
            StringBuilder bv = new StringBuilder();

            FenvalixTemplateColumnVM clmnVM = null;
            string infoDescCodeStr = infoDescCode.ToString();
            // Stops at the first top-level band that contains the column, so a duplicate name
            // under a later band is never reached.
            foreach (FenvalixTemplateHeaderBandVM htVM in _TemplateVM.BANDHEADERS.BandedPages[page].PageBands)
            {
                clmnVM = FindColumn(infoDescCodeStr, page, htVM);
                if (clmnVM != null)
                {
                    break;
                }
            }

            if (clmnVM != null)
            {

                if (GetHeaderParents(page, clmnVM, out List<FenvalixTemplateHeaderBandVM> parents))
                {
                    foreach (FenvalixTemplateHeaderBandVM parent in parents)
                    {
                        // Headers that are empty or only whitespace are skipped, so no blank ", "
                        // entries appear in the result.
                        if (!string.IsNullOrEmpty(parent.HeaderText.Trim()))
                        {
                            bv.Append(parent.HeaderText);
                            bv.Append(", ");
                        }
                    }
                }
            }

            return bv.ToString();
        }

        /// <summary>
        /// Builds a field with layout defaults and a fresh unique code, ready to be inserted later
        /// through the DESCID 0 path of SaveField. When the database is not ready, or building the
        /// field throws, newField stays null and the returned wrapper is built around null.
        /// </summary>
        public FieldModelVM GetNewField(ETemplateLevelType Level, long templateCode, long infoTypeCode = 0)
        {
            FieldModel newField = null;
            if (DataSvc.FenvalixDBReady())
            {
                if (DataSvc.FenvalixDBReady())
                {
                    try
                    {
                        newField = new FieldModel()
                        {
                            DESCID = 0,
                            ITID = 0,
                            INFODESCCODE = UniqueID.NewID(),  // each field gets a new unique ID.
                            INFOTYPECODE = infoTypeCode,  // a defined field or a 'generic' field if 0. 

                            IsRepeatingField = false,
                            ISVISIBLE = true,
                            TEMPLATECODE = templateCode,
                            SUBJECTTYPE = 0,
                            ISDETAIL = Level == ETemplateLevelType.Details,
                            HEADERCELLFORMAT = new HeaderCellFormat(),
                            HEADERLABEL = "",
                            HEADERFORMAT = "",
                            ROLECODE = null,  // Links to a subject's role.
                            LABELWIDTH = 50,
                            CONTROLHEIGHT = 26,
                            CONTROLWIDTH = 100,
                            PRESETVALUE = "",
                            HEADERRTE = "",
                            HINT = "",
                            LABEL = "",
                            UPDATEDDESCDATE = DateTime.Now.ToUniversalTime()  // Always update the Date/Time.
                        };

                        // Only a positive code names a defined information type, and 0 leaves the
                        // generic defaults in place. The private FieldModel overload is used
                        // because newField is not yet wrapped.
                        if (infoTypeCode > 0)
                        {
                            AddInfoTypeToField(newField, infoTypeCode);
                            // The defined type supplies the hint and header label. A label width
                            // of 0 replaces the default 50, and the language is set to the type's
                            // base language.
                            newField.HINT = newField.HELPTEXT;
                            newField.LABELWIDTH = 0;
                            newField.HEADERLABEL = newField.LABEL;
                            newField.LANGUAGE = (long)newField.BASELANGUAGE;
                        }
                    }
                    catch (Exception exc)
                    {
                        LogUtil.LogException(exc);
                        DataSvc.DialogService().ShowExceptionMessage("Error creating new Field in DataService", "Contact Fenvalix support.", exc.Message);
                    }
                }
            }
            return new FieldModelVM(newField);

        }
        /// <summary>
        /// Copies an information type's properties onto a wrapped field. Numeric flag columns count
        /// as true only when they equal 1. An existing non-empty reporting label is kept, and the
        /// hint is replaced only when the help text is non-empty. Errors are logged and shown but
        /// not rethrown, and SaveTemplateTransaction is left as it was. Unlike the private
        /// overload, this one checks that the database is ready and does not copy CONTENTTYPE,
        /// USAGECATEGORY or VALIDATION.
        /// </summary>
        public void AddInfoTypeToField(FieldModelVM Field, long infoTypeCode)
        {
            if (infoTypeCode <= 0)
            {
                LogUtil.Log("DataService: Attempted to add InfoType to Field;  no InfoTypeCode", ELogPriority.Information);
                return;
            }
            if (DataSvc.FenvalixDBReady())
            {
                try
                {
                    INFORMATIONTYPE infoType = DataSvc.GetDataAccess().GetInformationTypeByCode(infoTypeCode);
                    Field.ITID = infoType.ID.GetValueOrDefault();
                    Field.INFOTYPECODE = infoType.INFOTYPECODE;
                    Field.LABEL = infoType.LABEL;
                    Field.HELPTEXT = infoType.HELPTEXT;
                    Field.SAMPLEINPUT = infoType.SAMPLEINPUT;
                    Field.VALUETYPE = (EInfoValueType)infoType.VALUETYPE;
                    Field.MAXTEXTWIDTH = (int)infoType.MAXTEXTWIDTH;
                    Field.TEXTALIGN = (System.Windows.TextAlignment)infoType.TEXTALIGN;
                    Field.CONTROLTYPE = (EInfoControlType)infoType.CONTROLTYPE;
                    Field.BASELANGUAGE = (ELangType)infoType.BASELANGUAGE;
                    Field.ISPLACETYPE = infoType.ISPLACETYPE == 1;
                    Field.ISSOURCEDETAIL = infoType.ISSOURCEDETAIL == 1;
                    Field.ISSOURCEFIELD = infoType.ISSOURCEFIELD == 1;
                    Field.CONSTRAINEDIT = infoType.CONSTRAINEDIT == 1;
                    Field.AUTOFILL = infoType.AUTOFILL == 1;
                    Field.HISTORY = infoType.HISTORY == 1;
                    Field.SORTORDER = infoType.SORTORDER;
                    Field.SORTABLE = infoType.SORTABLE == 1;
                    Field.SORTTYPE = (ESortType)infoType.SORTTYPE;
                    Field.TABLENAMEID = infoType.TABLENAMEID;
                    Field.REPORTINGPRIORITY = infoType.REPORTINGPRIORITY;
                    Field.REPORTINGLABEL = !string.IsNullOrEmpty(Field.REPORTINGLABEL) ? Field.REPORTINGLABEL : (infoType.REPORTINGLABEL ?? string.Empty);
                    if (!string.IsNullOrEmpty(Field.HELPTEXT))
                    {
                        Field.HINT = Field.HELPTEXT;
                    }
                    Field.UPDATEDTYPEDATE = infoType.UPDATEDDATE;
                }
                catch (Exception exc)
                {
                    LogUtil.LogException(exc);

                    DataSvc.DialogService().ShowExceptionMessage("Error adding InfoType data to Field in DataService", "Contact Fenvalix support.", exc.Message);
                }
            }
        }
        /// <summary>
        /// FieldModel counterpart that also copies CONTENTTYPE, USAGECATEGORY and VALIDATION but
        /// does not set HINT. GetNewField sets the hint afterwards. There is no database readiness
        /// check here, and a null field or a non-positive code only logs.
        /// </summary>
        private void AddInfoTypeToField(FieldModel Field, long infoTypeCode)
        {
            if (Field == null || infoTypeCode <= 0)
            {
                LogUtil.Log("DataService: Attempted to add InfoType to Field;  Null Field value.", ELogPriority.Information);
                return;
            }
            try
            {
                INFORMATIONTYPE infoType = DataSvc.GetDataAccess().GetInformationTypeByCode(infoTypeCode);
                Field.ITID = infoType.ID.GetValueOrDefault();
                Field.INFOTYPECODE = infoType.INFOTYPECODE;
                Field.LABEL = infoType.LABEL;
                Field.HELPTEXT = infoType.HELPTEXT;
                Field.SAMPLEINPUT = infoType.SAMPLEINPUT;
                Field.VALUETYPE = (EInfoValueType)infoType.VALUETYPE;
                Field.MAXTEXTWIDTH = (int)infoType.MAXTEXTWIDTH;
                Field.TEXTALIGN = (System.Windows.TextAlignment)infoType.TEXTALIGN;
                Field.CONTROLTYPE = (EInfoControlType)infoType.CONTROLTYPE;
                Field.BASELANGUAGE = (ELangType)infoType.BASELANGUAGE;
                Field.ISPLACETYPE = infoType.ISPLACETYPE == 1;
                Field.ISSOURCEDETAIL = infoType.ISSOURCEDETAIL == 1;
                Field.ISSOURCEFIELD = infoType.ISSOURCEFIELD == 1;
                Field.CONSTRAINEDIT = infoType.CONSTRAINEDIT == 1;
                Field.AUTOFILL = infoType.AUTOFILL == 1;
                Field.HISTORY = infoType.HISTORY == 1;
                Field.SORTORDER = infoType.SORTORDER;
                Field.SORTABLE = infoType.SORTABLE == 1;
                Field.SORTTYPE = (ESortType)infoType.SORTTYPE;
                Field.REPORTINGLABEL = !string.IsNullOrEmpty(Field.REPORTINGLABEL) ? Field.REPORTINGLABEL : (infoType.REPORTINGLABEL ?? string.Empty);
                Field.REPORTINGPRIORITY = infoType.REPORTINGPRIORITY;
                Field.TABLENAMEID = infoType.TABLENAMEID;
                Field.UPDATEDTYPEDATE = infoType.UPDATEDDATE;
                Field.CONTENTTYPE = infoType.CONTENTTYPE;
                Field.USAGECATEGORY = infoType.USAGECATEGORY;
                Field.VALIDATION = infoType.VALIDATION;
            }
            catch (Exception exc)
            {
                LogUtil.LogException(exc);

                DataSvc.DialogService().ShowExceptionMessage("Error adding the InfoType Data to the Field.", "Contact Fenvalix support.", exc.Message);
            }
        }

        /// <summary>
        /// Inserts the field's descriptor row when DESCID is 0 and updates it when the field
        /// reports changes. An unchanged field with an existing row is not written. On detail pages
        /// after the first, XPOSITION is stored minus _RepeatFieldOffset, the count of repeated
        /// fields. Example: 3 repeated fields and XPOSITION 5 on page 2 are stored as 2. A database
        /// failure sets SaveTemplateTransaction false, so a transaction driven by that flag, as in
        /// DeleteTemplate, ends in rollback.
        /// </summary>
        private void SaveField(FieldModelVM field)
        {   // if this is a replicated field on a detail page, changes to the field is saved as a single field, but applied to all pages.
            if (field.PAGE > 0 && field.ALLPAGES)
            {
                return;
            }

            int XOffset = 0;
            if (field.PAGE > 0)
            {
                XOffset = _RepeatFieldOffset;
            }

            if (field.DESCID == 0)
            {

                try
                {
                    // Both normalisations change the field object itself. A role code of 0 is
                    // stored as null and a C3FIELDID of 0 as -1 before the row is written.
                    if (field.ROLECODE == 0)
                    {
                        field.ROLECODE = null;
                    }
                    if (field.C3FIELDID == 0)
                    {
                        field.C3FIELDID = -1;
                    }
                    INFORMATIONDESCRIPTOR newInfoDesc = new INFORMATIONDESCRIPTOR()
                    {
                        INFODESCCODE = field.INFODESCCODE,
                        INFOTYPECODE = field.INFOTYPECODE,
                        TEMPLATECODE = field.TEMPLATECODE,
                        SUBJECTTYPE = field.SUBJECTTYPE,
                        ISDETAIL = (short)(field.ISDETAIL == true ? 1 : 0),
                        HEADERCELLFORMAT = HeaderCellFormatToXML(field.HEADERCELLFORMAT.Model),
                        HEADERLABEL = field.HEADERLABEL ?? string.Empty,
                        HEADERFORMAT = field.HEADERFORMAT ?? string.Empty,
                        REPORTLABEL = field.REPORTINGLABEL ?? string.Empty,
                        ROLECODE = field.ROLECODE,
                        LABELWIDTH = field.LABELWIDTH,
                        CONTROLHEIGHT = field.CONTROLHEIGHT,
                        CONTROLWIDTH = field.CONTROLWIDTH,
                        XPOSITION = (field.XPOSITION - XOffset),
                        YPOSITION = field.YPOSITION,
                        HINT = field.HINT ?? string.Empty,
                        PAGE = field.PAGE,
                        REQUIRED = (short)(field.REQUIRED == true ? 1 : 0),
                        IMPORTANTFIELD = (short)(field.IMPORTANTFIELD == true ? 1 : 0),
                        INMAINGRID = (short)(field.INMAINGRID == true ? 1 : 0),
                        ISVISIBLE = (short)(field.ISVISIBLE == true ? 1 : 0),
                        ALLPAGES = (short)(field.ALLPAGES == true ? 1 : 0),
                        FREEZECOL = (short)(field.FREEZECOL == true ? 1 : 0),
                        PRESETVALUE = field.PRESETVALUE ?? string.Empty,
                        C3FIELDID = field.C3FIELDID,
                        HEADERRTE = field.HEADERRTE,
                        LANGUAGE = field.LANGUAGE,
                        COPYNEXT = (short)(field.COPYNEXT == true ? 1 : 0),
                        INCREMENT = (short)(field.INCREMENT == true ? 1 : 0),
                        AUTOCAPS = field.AUTOCAPS,
                        C3TABLENAMEID = field.C3TABLENAMEID,
                        INPLACESUMMARY = (short)(field.INPLACESUMMARY == true ? 1 : 0),
                        COLSORTORDER = (short)field.COLSORTORDER,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };

                    // The new row id is stored as DESCID. Because it is no longer 0, a later save
                    // of the same field takes the update path.
                    field.DESCID = DataSvc.GetDataAccess().InsertRecord<INFORMATIONDESCRIPTOR>(newInfoDesc);

                }
                catch (Exception exc)
                {
                    LogUtil.LogException(exc);
                    SaveTemplateTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("The new field descriptor could not be added to the database.", "Contact Fenvalix support.", exc.Message);
                }
            }
            else if (field.IsChanged == true)
            {
                try
                {
                    // Same normalisation as the insert path, so an update never writes a role code
                    // of 0 or a C3FIELDID of 0.
                    if (field.ROLECODE == 0)
                    {
                        field.ROLECODE = null;
                    }
                    if (field.C3FIELDID == 0)
                    {
                        field.C3FIELDID = -1;
                    }
                    INFORMATIONDESCRIPTOR modInfoDesc = new INFORMATIONDESCRIPTOR()
                    {
                        ID = field.DESCID,
                        INFODESCCODE = field.INFODESCCODE,
                        INFOTYPECODE = field.INFOTYPECODE,
                        TEMPLATECODE = field.TEMPLATECODE,
                        SUBJECTTYPE = field.SUBJECTTYPE,
                        ISDETAIL = (short)(field.ISDETAIL == true ? 1 : 0),
                        HEADERCELLFORMAT = HeaderCellFormatToXML(field.HEADERCELLFORMAT.Model),
                        HEADERLABEL = field.HEADERLABEL ?? string.Empty,
                        HEADERFORMAT = field.HEADERFORMAT ?? string.Empty,
                        REPORTLABEL = field.REPORTINGLABEL ?? string.Empty,
                        ROLECODE = field.ROLECODE,
                        LABELWIDTH = field.LABELWIDTH,
                        CONTROLHEIGHT = field.CONTROLHEIGHT,
                        CONTROLWIDTH = field.CONTROLWIDTH,
                        XPOSITION = (field.XPOSITION - XOffset),
                        YPOSITION = field.YPOSITION,
                        HINT = field.HINT ?? string.Empty,
                        PAGE = field.PAGE,
                        REQUIRED = (short)(field.REQUIRED == true ? 1 : 0),
                        IMPORTANTFIELD = (short)(field.IMPORTANTFIELD == true ? 1 : 0),
                        INMAINGRID = (short)(field.INMAINGRID == true ? 1 : 0),
                        ISVISIBLE = (short)(field.ISVISIBLE == true ? 1 : 0),
                        ALLPAGES = (short)(field.ALLPAGES == true ? 1 : 0),
                        FREEZECOL = (short)(field.FREEZECOL == true ? 1 : 0),
                        PRESETVALUE = field.PRESETVALUE ?? string.Empty,
                        C3FIELDID = field.C3FIELDID,
                        HEADERRTE = field.HEADERRTE,
                        LANGUAGE = field.LANGUAGE,
                        COPYNEXT = (short)(field.COPYNEXT == true ? 1 : 0),
                        INCREMENT = (short)(field.INCREMENT == true ? 1 : 0),
                        AUTOCAPS = field.AUTOCAPS,
                        C3TABLENAMEID = field.C3TABLENAMEID,
                        INPLACESUMMARY = (short)(field.INPLACESUMMARY == true ? 1 : 0),
                        COLSORTORDER = (short)field.COLSORTORDER,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };

                    // Overwrites the row with the descriptor ID, writing every column from the
                    // current field, with UPDATEDDATE set to the current UTC time.
                    DataSvc.GetDataAccess().UpdateRecord<INFORMATIONDESCRIPTOR>(modInfoDesc);
                }
                catch (Exception exc)
                {
                    LogUtil.LogException(exc);
                    SaveTemplateTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("The modified field descriptor is missing from the database.", "Contact Fenvalix support.  Database may be corrupt.", exc.Message);
                }
            }
        }       

        /// <summary>
        /// Removes one descriptor by its code. When the database is not ready nothing happens and
        /// nothing is reported. A failure sets SaveTemplateTransaction false and logs the loaded
        /// template code next to the field code.
        /// </summary>
        public void DeleteField(long FieldDescCode)
        {

            if (DataSvc.FenvalixDBReady())
            {
                try
                {
                    DataSvc.GetDataAccess().DeleteInfoDescByCode(FieldDescCode);
                }
                catch (Exception exc)
                {
                    LogUtil.LogException(exc);
                    SaveTemplateTransaction = false;
                    LogUtil.Log($"Current TemplateCode: {_TemplateVM.TEMPLATECODE}   InfoDesc: {FieldDescCode}", ELogPriority.Information);
                    DataSvc.DialogService().ShowExceptionMessage("There was a problem when deleting a template field from the database.", "Contact Fenvalix support.", exc.Message);
                }
            }
        }
        /// <summary>
        /// Rebuilds RepeatedFieldList from the template's repeat descriptors, filling each one with
        /// its information type data through one lookup per row. The offset is zeroed first and set
        /// to the list count at the end, so SaveField's XPOSITION adjustment matches the list just
        /// loaded.
        /// </summary>
        private void FillRepeatList(long templateCode)
        {
            RepeatedFieldList = new List<FieldModel>();
            _RepeatFieldOffset = 0;

            foreach (INFORMATIONDESCRIPTOR r in DataSvc.GetDataAccess().GetRepeatInfoDescs(templateCode))
            {
                FieldModel field = new FieldModel()
                {
                    DESCID = r.ID.GetValueOrDefault(),
                    ITID = 0,
                    INFODESCCODE = r.INFODESCCODE,
                    INFOTYPECODE = r.INFOTYPECODE.GetValueOrDefault(),
                    TEMPLATECODE = r.TEMPLATECODE.GetValueOrDefault(),
                    SUBJECTTYPE = r.SUBJECTTYPE.GetValueOrDefault(),
                    ISDETAIL = r.ISDETAIL == 1,
                    HEADERCELLFORMAT = XMLtoHeaderCellFormat(r.HEADERCELLFORMAT),
                    HEADERLABEL = r.HEADERLABEL,
                    HEADERFORMAT = r.HEADERFORMAT,
                    REPORTINGLABEL = r.REPORTLABEL,
                    ROLECODE = r.ROLECODE,
                    LABELWIDTH = r.LABELWIDTH,
                    CONTROLHEIGHT = r.CONTROLHEIGHT < 26 ? 26 : r.CONTROLHEIGHT,
                    CONTROLWIDTH = r.CONTROLWIDTH,
                    XPOSITION = (int)r.XPOSITION,
                    YPOSITION = (int)r.YPOSITION,
                    HINT = r.HINT,
                    PAGE = (int)r.PAGE,
                    REQUIRED = r.REQUIRED == 1,
                    IMPORTANTFIELD = r.IMPORTANTFIELD == 1,
                    INMAINGRID = r.INMAINGRID == 1,
                    ISVISIBLE = r.ISVISIBLE == 1,
                    ALLPAGES = r.ALLPAGES == 1,
                    FREEZECOL = r.FREEZECOL == 1,
                    PRESETVALUE = r.PRESETVALUE,
                    C3FIELDID = r.C3FIELDID,
                    HEADERRTE = r.HEADERRTE,
                    LANGUAGE = r.LANGUAGE.GetValueOrDefault(1),
                    COPYNEXT = r.COPYNEXT == 1,
                    INCREMENT = r.INCREMENT == 1,
                    AUTOCAPS = r.AUTOCAPS,
                    C3TABLENAMEID = r.C3TABLENAMEID.GetValueOrDefault(),
                    INPLACESUMMARY = r.INPLACESUMMARY == 1,
                    COLSORTORDER = r.COLSORTORDER,

                    UPDATEDDESCDATE = r.UPDATEDDATE,

                    IsRepeatingField = r.ALLPAGES == 1
                };
                AddInfoTypeToField(field, field.INFOTYPECODE);

                RepeatedFieldList.Add(field);
            }
            _RepeatFieldOffset = RepeatedFieldList.Count;
        }

        /// <summary>
        /// Appends every repeated field to FieldList and stamps it with Page. The same FieldModel
        /// objects are added on every call, so their PAGE holds the value from the most recent
        /// call.
        /// </summary>
        private void InsertRepeatedFields(List<FieldModel> FieldList, int Page)
        {
            foreach (FieldModel fd in RepeatedFieldList)
            {
                fd.PAGE = Page;
                FieldList.Add(fd);
            }
        }
    }

}
