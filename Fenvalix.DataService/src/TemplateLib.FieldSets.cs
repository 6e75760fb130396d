/*
 * Builds a template's field lists and field-set view models from database descriptors and writes
 * edits to them back. GetFields, GetFieldsForResearch and GetSourceFields each turn descriptor
 * rows into FieldModel objects and fill gaps through AddInfoTypeToField. Each also records a
 * per-field default value in _CommonDefs, _DetailDefs or _SourceDefs, keyed by the field's
 * INFODESCCODE as a string. GetFieldSet picks one of those loaders by template level,
 * GetFieldPagesSet loads one set per page after resetting _DetailDefs and filling the repeat list,
 * and ResetSourceFieldSet swaps the source set when the cite template changes. SaveFieldSet and
 * DeleteFieldSet push removals and edits through DeleteField and SaveField, and the blank band
 * helpers create grid header bands for new pages.
 */
namespace Fenvalix.DataService
{
    using Fenvalix.Common;
    using Fenvalix.DataService.Wrappers;
    using Fenvalix.Models;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;
	using Fenvalix.DataAccess;
	using System.Data.Common;
	using INFORMATIONDESCRIPTOR = Fenvalix.DataAccess.INFORMATIONDESCRIPTOR;
	using SOURCEFIELDDESCRIPTOR = Fenvalix.DataAccess.SOURCEFIELDDESCRIPTOR;

	public partial class TemplateLib : ITemplateLib
	{
		#region Fields

		/// <summary>
		/// Loads the Common or Details fields of one template page. Returns null for any other
		/// level or when the database is not ready. If a step throws, the exception is logged and
		/// shown, and the list built up to that point is returned. Details pages above 0 start with
		/// the repeated fields and shift their own fields right by _RepeatFieldOffset.
		/// </summary>
		private List<FieldModel> GetFields(long templateCode, ETemplateLevelType Level, int Page = 0)
		{
			if (!(Level == ETemplateLevelType.Common || Level == ETemplateLevelType.Details))
			{
				LogUtil.Log(string.Format("DataService: GetFields: Invalid level: {0}", Level.ToString()));
				return null;
			}

			if (!DataSvc.FenvalixDBReady())
			{
				LogUtil.Log("DataService: GetFields: Null db provided.");
				return null;
			}

			List<FieldModel> fieldDescList = new List<FieldModel>();

			try
			{
				// Details maps to level 1 and Common to 0. The guard above rules out every other
				// level, so the else branch further down means Details.
				var level = (short)((Level == ETemplateLevelType.Details) ? 1 : 0);

				var offset = 0;

				// Repeated fields go in first, ahead of the page's own rows, and only Details
				// pages after the first get them; Common pages and page 0 keep an offset of 0.
				if (level == 1 && Page > 0)
				{
					InsertRepeatedFields(fieldDescList, Page);
					offset = _RepeatFieldOffset;
				}

				// Reads the descriptors stored for this template, level and page. The repeated
				// fields inserted above are not part of this loop, so they get no offset and no
				// default entry here.
				var fields = DataSvc.GetDataAccess().GetPageInfoDesc(templateCode, level, Page);

				foreach (INFORMATIONDESCRIPTOR fieldDesc in fields)
				{
					// CONTROLHEIGHT is held to at least 26, so a stored 20 becomes 26 while 30
					// stays 30. XPOSITION gets the offset, so with an offset of 200 a stored 15
					// lands at 215. A null LANGUAGE becomes 1.
					var fieldDescModel = new FieldModel()
					{
						DESCID = fieldDesc.ID.GetValueOrDefault(),
						ITID = 0,
						INFODESCCODE = fieldDesc.INFODESCCODE,
						INFOTYPECODE = fieldDesc.INFOTYPECODE.GetValueOrDefault(),
						TEMPLATECODE = fieldDesc.TEMPLATECODE.GetValueOrDefault(),
						SUBJECTTYPE = fieldDesc.SUBJECTTYPE.GetValueOrDefault(),
						ISDETAIL = (fieldDesc.ISDETAIL == 1) ? true : false,
						HEADERCELLFORMAT = XMLtoHeaderCellFormat(fieldDesc.HEADERCELLFORMAT),
						HEADERLABEL = fieldDesc.HEADERLABEL,
						HEADERFORMAT = fieldDesc.HEADERFORMAT,
						REPORTINGLABEL = fieldDesc.REPORTLABEL,
						ROLECODE = fieldDesc.ROLECODE,
						LABELWIDTH = fieldDesc.LABELWIDTH,
						CONTROLHEIGHT = (fieldDesc.CONTROLHEIGHT < 26d) ? 26d : fieldDesc.CONTROLHEIGHT,
						CONTROLWIDTH = fieldDesc.CONTROLWIDTH,
						XPOSITION = (int)fieldDesc.XPOSITION + offset,
						YPOSITION = (int)fieldDesc.YPOSITION,
						HINT = fieldDesc.HINT,
						PAGE = (int)fieldDesc.PAGE,
						REQUIRED = (fieldDesc.REQUIRED == 1) ? true : false,
						IMPORTANTFIELD = (fieldDesc.IMPORTANTFIELD == 1) ? true : false,
						INMAINGRID = (fieldDesc.INMAINGRID == 1) ? true : false,
						ISVISIBLE = (fieldDesc.ISVISIBLE == 1) ? true : false,
						ALLPAGES = (fieldDesc.ALLPAGES == 1) ? true : false,
						FREEZECOL = (fieldDesc.FREEZECOL == 1) ? true : false,
						PRESETVALUE = fieldDesc.PRESETVALUE,
						C3FIELDID = fieldDesc.C3FIELDID,
						HEADERRTE = fieldDesc.HEADERRTE,
						LANGUAGE = fieldDesc.LANGUAGE.GetValueOrDefault(1L),
						COPYNEXT = (fieldDesc.COPYNEXT == 1) ? true : false,
						INCREMENT = (fieldDesc.INCREMENT == 1) ? true : false,
						AUTOCAPS = fieldDesc.AUTOCAPS,
						C3TABLENAMEID = fieldDesc.C3TABLENAMEID.GetValueOrDefault(),
						INPLACESUMMARY = (fieldDesc.INPLACESUMMARY == 1) ? true : false,
						COLSORTORDER = fieldDesc.COLSORTORDER,
						UPDATEDDESCDATE = fieldDesc.UPDATEDDATE
					};

					//override the header with the configured user field headers (IDs 61115316273134452L and 61115336805190286L).

					if (fieldDesc.INFOTYPECODE.GetValueOrDefault() == Constants.DOC_USERFLD1_INFOTYPECODE)
					{
						fieldDescModel.HEADERLABEL = this.DataSvc.ConfigService().GetOptions().IRUserField1Header;
						// The user-field header from the options replaces the stored label. The
						// edit label gets a trailing colon, so "Lot" becomes "Lot:" while "Lot:"
						// stays as is, but the reporting label keeps the text without the added
						// colon.
						if (!fieldDescModel.HEADERLABEL.EndsWith(":"))
						{
							fieldDescModel.HEADERLABEL += ":";
						}

						fieldDescModel.REPORTINGLABEL = this.DataSvc.ConfigService().GetOptions().IRUserField1Header;
					}

					// Same override as above, taken from the second user-field header option.
					if (fieldDesc.INFOTYPECODE.GetValueOrDefault() == Constants.DOC_USERFLD2_INFOTYPECODE)
					{
						fieldDescModel.HEADERLABEL = this.DataSvc.ConfigService().GetOptions().IRUserField2Header;
						if (!fieldDescModel.HEADERLABEL.EndsWith(":"))
						{
							fieldDescModel.HEADERLABEL += ":";
						}

						fieldDescModel.REPORTINGLABEL = this.DataSvc.ConfigService().GetOptions().IRUserField2Header;
					}

					// gets nulls and sets defaults
					AddInfoTypeToField(fieldDescModel, fieldDescModel.INFOTYPECODE);

					// Checked after AddInfoTypeToField, so BASELANGUAGE is read once that call has
					// run. Only a LANGUAGE that is 0 at this point, such as a stored 0, takes the
					// fallback, since a null was already turned into 1 above.
					if (fieldDescModel.LANGUAGE == 0L)
					{
						fieldDescModel.LANGUAGE = (long)fieldDescModel.BASELANGUAGE;
					}

					// Any null left by XMLtoHeaderCellFormat is replaced by an empty
					// HeaderCellFormat, so every field in the returned list has a non-null format.
					if (fieldDescModel.HEADERCELLFORMAT == null)
					{
						fieldDescModel.HEADERCELLFORMAT = new HeaderCellFormat();
					}

					// The field joins the list before its default is recorded, so a throw in the
					// switch below still leaves this field in the returned list.
					fieldDescList.Add(fieldDescModel);

					if (Level == ETemplateLevelType.Common)
					{
						// Records one default per field under its INFODESCCODE string. String
						// takes a non-empty PRESETVALUE, the other text types start empty, Boolean
						// starts false, and value types without a case get no entry.
						switch (fieldDescModel.VALUETYPE)
						{
							case EInfoValueType.String:
								{
									string defVal = "";
									if (!String.IsNullOrEmpty(fieldDescModel.PRESETVALUE))
									{
										defVal = fieldDescModel.PRESETVALUE;
									}

									_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
									break;
								}
							case EInfoValueType.Edt_LongText:
								{
									string defVal = "";
									_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
									break;
								}
							case EInfoValueType.Date:
								{
									string defVal = "";
									_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
									break;
								}
							case EInfoValueType.Boolean:
								{
									bool defVal = false;
									_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
									break;
								}
							case EInfoValueType.MultiSelect:
								{
									string defVal = "";
									_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
									break;
								}
							// Year parses PRESETVALUE as a 16-bit integer. "1999" stores
							// (short)1999, while "abc" or "70000" fail TryParse and leave null, as
							// does an empty preset.
							case EInfoValueType.Year:
								{
									object defVal = null;
									if (!String.IsNullOrEmpty(fieldDescModel.PRESETVALUE))
									{
										short sValue;
										if (Int16.TryParse(fieldDescModel.PRESETVALUE, out sValue))
										{
											defVal = sValue;
										}
									}

									_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
									break;
								}
							default:
								break;
						}
					}
                    else
                    {
                        //Value Defaults do not apply to added pages
                        if (Page < 1 || !fieldDescModel.IsRepeatingField)
                        {
                            // On Details pages above 0, fields flagged IsRepeatingField get no
                            // entry in _DetailDefs; on page 0, and for other fields, each handled
                            // type is recorded. Unlike Common, String ignores PRESETVALUE here and
                            // Year is always null.
                            switch (fieldDescModel.VALUETYPE)
                            {
                                case EInfoValueType.String:
                                    {
                                        string defVal = "";
                                        _DetailDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
                                        break;
                                    }
                                case EInfoValueType.Edt_LongText:
                                    {
                                        string defVal = "";
                                        _DetailDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
                                        break;
                                    }
                                case EInfoValueType.Date:
                                    {
                                        string defVal = "";
                                        _DetailDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
                                        break;
                                    }
                                case EInfoValueType.Boolean:
                                    {
                                        bool defVal = false;
                                        _DetailDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
                                        break;
                                    }
                                case EInfoValueType.MultiSelect:
                                    {
                                        string defVal = "";
                                        _DetailDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
                                        break;
                                    }
                                case EInfoValueType.Year:
                                    {
                                        Object defVal = null;
                                        _DetailDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
                                        break;
                                    }
                                default:
                                    break;
                            }
                        }
                    }
				}
			}
			catch (Exception ex)
			{
				// A failure is logged and reported, and the fields gathered before it are still
				// returned rather than null.
				LogUtil.LogException(ex);
				DataSvc.DialogService().ShowExceptionMessage("DataService: Error while generating the Fields List.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true, null);
			}

			return fieldDescList;
		}



		/// <summary>
		/// Loads a template's level 0, page 0 descriptors for the Journal and Investigation levels.
		/// Rows are mapped as in GetFields, but with no repeated fields, no X offset and no
		/// user-field header override, and every default goes to _CommonDefs. Returns null when the
		/// database is not ready, and returns the partial list after an exception.
		/// </summary>
		private List<FieldModel> GetFieldsForResearch(long templateCode)
		{
			
			if (!DataSvc.FenvalixDBReady())
			{
				LogUtil.Log("DataService: GetFields: Null db provided.");
				return null;
			}

			List<FieldModel> fieldDescList = new List<FieldModel>();

			try
			{
				// Always reads level 0, page 0, so one set of rows serves every research level.
				short level = 0;
				int page = 0;

				var _fields = DataSvc.GetDataAccess().GetPageInfoDesc(templateCode, level, page);

				foreach (INFORMATIONDESCRIPTOR _field in _fields)
				{
					// Same mapping as GetFields with an offset of 0. Heights under 26 rise to 26,
					// and a null LANGUAGE becomes 1.
					var fieldDescModel = new FieldModel()
					{
						DESCID = _field.ID.GetValueOrDefault(),
						ITID = 0,
						INFODESCCODE = _field.INFODESCCODE,
						INFOTYPECODE = _field.INFOTYPECODE.GetValueOrDefault(),
						TEMPLATECODE = _field.TEMPLATECODE.GetValueOrDefault(),
						SUBJECTTYPE = _field.SUBJECTTYPE.GetValueOrDefault(),
						ISDETAIL = (_field.ISDETAIL == 1) ? true : false,
						HEADERCELLFORMAT = XMLtoHeaderCellFormat(_field.HEADERCELLFORMAT),
						HEADERLABEL = _field.HEADERLABEL,
						HEADERFORMAT = _field.HEADERFORMAT,
						REPORTINGLABEL = _field.REPORTLABEL,
						ROLECODE = _field.ROLECODE,
						LABELWIDTH = _field.LABELWIDTH,
						CONTROLHEIGHT = (_field.CONTROLHEIGHT < 26d) ? 26d : _field.CONTROLHEIGHT,
						CONTROLWIDTH = _field.CONTROLWIDTH,
						XPOSITION = (int)_field.XPOSITION,
						YPOSITION = (int)_field.YPOSITION,
						HINT = _field.HINT,
						PAGE = (int)_field.PAGE,
						REQUIRED = (_field.REQUIRED == 1) ? true : false,
						IMPORTANTFIELD = (_field.IMPORTANTFIELD == 1) ? true : false,
						INMAINGRID = (_field.INMAINGRID == 1) ? true : false,
						ISVISIBLE = (_field.ISVISIBLE == 1) ? true : false,
						ALLPAGES = (_field.ALLPAGES == 1) ? true : false,
						FREEZECOL = (_field.FREEZECOL == 1) ? true : false,
						PRESETVALUE = _field.PRESETVALUE,
						C3FIELDID = _field.C3FIELDID,
						HEADERRTE = _field.HEADERRTE,
						LANGUAGE = _field.LANGUAGE.GetValueOrDefault(1L),
						COPYNEXT = (_field.COPYNEXT == 1) ? true : false,
						INCREMENT = (_field.INCREMENT == 1) ? true : false,
						AUTOCAPS = _field.AUTOCAPS,
						C3TABLENAMEID = _field.C3TABLENAMEID.GetValueOrDefault(),
						INPLACESUMMARY = (_field.INPLACESUMMARY == 1) ? true : false,
						COLSORTORDER = _field.COLSORTORDER,
						UPDATEDDESCDATE = _field.UPDATEDDATE
					};

					// gets nulls and sets defaults
					AddInfoTypeToField(fieldDescModel, fieldDescModel.INFOTYPECODE);

					if (fieldDescModel.LANGUAGE == 0L)
					{
						fieldDescModel.LANGUAGE = (long)fieldDescModel.BASELANGUAGE;
					}

					if (fieldDescModel.HEADERCELLFORMAT == null)
					{
						fieldDescModel.HEADERCELLFORMAT = new HeaderCellFormat();
					}

					fieldDescList.Add(fieldDescModel);

					// Unlike GetFields, a Year default here is always null even when a PRESETVALUE
					// is set; String still takes a non-empty preset.
					switch (fieldDescModel.VALUETYPE)
					{
						case EInfoValueType.String:
							{
								string defVal = "";
								if (!String.IsNullOrEmpty(fieldDescModel.PRESETVALUE))
								{
									defVal = fieldDescModel.PRESETVALUE;
								}

								_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						case EInfoValueType.Edt_LongText:
							{
								string defVal = "";
								_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						case EInfoValueType.Date:
							{
								string defVal = "";
								_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						case EInfoValueType.Boolean:
							{
								bool defVal = false;
								_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						case EInfoValueType.MultiSelect:
							{
								string defVal = "";
								_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						case EInfoValueType.Year:
							{
								object defVal = null;
								_CommonDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						default:
							break;
					}
				}
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				DataSvc.DialogService().ShowExceptionMessage("DataService: Error while generating the Fields List.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true, null);
			}

			return fieldDescList;
		}
		#endregion Fields

		#region FieldSet

		/// <summary>
		/// Loads the field set for one level and wraps it in a view model. Source reads from the
		/// template's default cite template, the research levels use GetFieldsForResearch, and
		/// every other level uses GetFields with the page. A code of 0 or below gives an empty set;
		/// an exception gives null.
		/// </summary>
		private FieldSetModelVM GetFieldSet(TEMPLATEVM template, ETemplateLevelType Level, int Page = 0)
		{
			long templateCode = template.TEMPLATECODE;

			if (Level == ETemplateLevelType.Source)
			{
				// Without a default cite template the code becomes -1, which falls to the
				// empty-set branch below. The cite code is stored even when it is null, and
				// ResetSourceFieldSet later compares against it.
				templateCode = (template.DEFAULTCITETEMPLATE.HasValue) ? (long)template.DEFAULTCITETEMPLATE : -1;
				this._SourceTemplateCode = template.DEFAULTCITETEMPLATE;
			}

			FieldSetModelVM fieldSet = null;

			FieldSetModel fsModel = new FieldSetModel
			{
				TemplateLevelType = Level,
				TemplateCode = templateCode,
				Fields = new List<FieldModel>()
			};

			if (templateCode > 0)
			{
				try
				{
					switch (Level)
					{
						case ETemplateLevelType.Source:
							fsModel.Fields = GetSourceFields(templateCode);
							break;
						case ETemplateLevelType.Journal:
						case ETemplateLevelType.Investigation:
						case ETemplateLevelType.InvestigationReport:
							fsModel.Fields = this.GetFieldsForResearch(templateCode);
							break;
						default:
							fsModel.Fields = GetFields(templateCode, Level, Page);
							break;
					}
					fieldSet = new FieldSetModelVM(fsModel);
				}
				catch (Exception ex)
				{
					LogUtil.LogException(ex);
					LogUtil.Log($"ID: {templateCode}  Level: {Level}");
					this.DataSvc.DialogService().ShowExceptionMessage("The template information is missing from the database for this request.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true, null);
				}
			}
			else
			{
				// Non-positive codes, such as -1 from a missing cite template, skip the lookup,
				// and the set comes back empty rather than null.
				fsModel.Fields = new List<FieldModel>();
				fieldSet = new FieldSetModelVM(fsModel);
			}
			return fieldSet;
		}

		/// <summary>
		/// Replaces SourceFieldSetVM when the cite template code changes. A null code, or the code
		/// already held, returns without any change. Otherwise the new code is stored and loaded,
		/// and SourceFieldSetVM ends up null when the code is 0 or below or the load throws.
		/// </summary>
		public void ResetSourceFieldSet(long? newCiteTemplateCode)
		{
			if (!newCiteTemplateCode.HasValue || newCiteTemplateCode == _SourceTemplateCode) return;
			var sourceTemplateCode = newCiteTemplateCode.GetValueOrDefault(-1);

			// Stored before the load, so a later call with the same code stops at the guard even
			// if this load fails.
			this._SourceTemplateCode = newCiteTemplateCode;
			FieldSetModelVM sourceFieldSetVM = null;

			FieldSetModel fsModel = new FieldSetModel
			{
				TemplateLevelType = ETemplateLevelType.Source,
				TemplateCode = sourceTemplateCode
			};

			if (sourceTemplateCode > 0)
			{
				// A fresh _SourceDefs is made before GetSourceFields adds to it, so the previous
				// cite template's defaults are dropped and the new keys never meet the old ones.
				// For codes of 0 or below the old dictionary stays in place.
				this._SourceDefs = new Dictionary<string, object>();

				try
				{
					fsModel.Fields = this.GetSourceFields(sourceTemplateCode);
					sourceFieldSetVM = new FieldSetModelVM(fsModel);
				}
				catch (Exception ex)
				{
					LogUtil.LogException(ex);
					LogUtil.Log($"ID: {sourceTemplateCode}  Level: Source");
					this.DataSvc.DialogService().ShowExceptionMessage("The template information is missing from the database for this request.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true, null);
				}
			}
			else
			{
				LogUtil.Log($"ID: {sourceTemplateCode}  Level: Source");
				LogUtil.Log("Attempted to reset the source fieldset without a specified template code");
			}

			// Assigned on every path past the guard: the loaded set, or null after a failure or a
			// non-positive code.
			this.SourceFieldSetVM = sourceFieldSetVM;
		}

		/// <summary>
		/// Writes a field set back. Removed fields are deleted through DeleteField, then each field
		/// with IsChanged is saved through SaveField, and unchanged fields are skipped. When the
		/// database is not ready or the set is null, it warns and writes nothing.
		/// </summary>
		private void SaveFieldSet(FieldSetModelVM fieldSet)
		{
			if (!this.DataSvc.FenvalixDBReady())
			{
				LogUtil.Log("DataService:  SaveFieldSet:  DbContext not specified");
				this.DataSvc.DialogService().ShowWarningMessage("Template descriptors could not be saved.  Internal error: DbContext not available.", "Problem when saving Template Layouts");
				return;
			}

			if (fieldSet == null)
			{
				LogUtil.Log($"DataService:  SaveFieldSet:  Null FieldSet: {fieldSet?.TemplateLevelType}");
				this.DataSvc.DialogService().ShowWarningMessage("Template descriptors could not be saved.  Internal error: null fieldset.", "Problem when saving Template Layouts");
				return;
			}

			// This needs to be deleted first;
			var removedColls = (fieldSet.Fields.RemovedItems);
			// Runs before any save, so the set's removals are applied even when a later save ends
			// the loop early.
			foreach (FieldModelVM removedField in removedColls)
			{
				DeleteField(removedField.INFODESCCODE);
			} 

			var colls = (fieldSet.Fields);
			foreach (FieldModelVM field in colls)
			{
				if (field.IsChanged)
				{
					SaveField(field);
					// Fields and the set are accepted by SaveTemplate only once every save has
					// succeeded, so a rolled-back save leaves them changed. If
					// SaveTemplateTransaction is false, the method returns at once. A null flag
					// counts as true and the loop continues.
					if (!SaveTemplateTransaction.GetValueOrDefault(true))
						return;
				}
			}
		}

		/// <summary>
		/// Deletes each field of the set by INFODESCCODE and logs each one with the current
		/// template code. The first failure stops the loop, leaving later fields in place, and is
		/// logged and shown. A null set lands in that same catch.
		/// </summary>
		private void DeleteFieldSet(FieldSetModelVM fieldSet)
		{
			if (!DataSvc.FenvalixDBReady())
			{
				LogUtil.Log("DataService: DeleteFieldSet:  DbContext not specified");
				return;
			}

			try
			{
				foreach (FieldModelVM fieldModel in fieldSet.Fields)
				{
					LogUtil.Log($"Deleting TemplateCode: {this._TemplateVM.TEMPLATECODE}   InfoDesc: {fieldModel.INFODESCCODE}");
					DeleteField(fieldModel.INFODESCCODE);
				}
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				LogUtil.Log($"Error occurred with TemplateCode: {this._TemplateVM.TEMPLATECODE}");
				DataSvc.DialogService().ShowExceptionMessage("A Field description is missing from the database.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true, null);
			}
		}

		/// <summary>
		/// Builds an empty field set for a new page of the template without touching the database;
		/// only the code, level and page are set.
		/// </summary>
		private FieldSetModelVM GetNewFieldSet(TEMPLATEVM template, ETemplateLevelType level, int Page)
		{
			long templateCode = template.TEMPLATECODE;

			var returnFieldSet = new FieldSetModelVM(
				new FieldSetModel
				{
					TemplateLevelType = level,
					TemplateCode = templateCode,
					Page = Page,
					Fields = new List<FieldModel>()
				});

			return returnFieldSet;
		}

		/// <summary>
		/// Makes an empty, unfrozen header band of the given height with no child bands or columns.
		/// It gets a new Guid as BandID, which is the key the band is registered under in
		/// _BandsIndexDicts.
		/// </summary>
		private FenvalixTemplateHeaderBandVM GetBlankBandHeader(double hgt)
		{
			FenvalixTemplateHeaderBandVM blankHeader = new FenvalixTemplateHeaderBandVM(new FenvalixTemplateHeaderBand()
			{
				HeaderHeight = hgt,
				AllowChildOverlay = true,
				BandPosition = 0,
				ChildBands = new List<FenvalixTemplateHeaderBand>(),
				ChildColumns = new List<FenvalixTemplateColumn>(),
				Frozen = false,
				HeaderText = ""
			});

			blankHeader.BandID = Guid.NewGuid();

			return blankHeader;
		}

		/// <summary>
		/// Builds a banded page holding one blank band. Page 0 takes both heights from the
		/// template's HEADERROWHEIGHT. Later pages copy the base height of banded page 0 and the
		/// height of its first band, so those must exist before a page above 0 is made.
		/// </summary>
		private GridBandedPageVM GetBlankBandedPageHeader(int page)
		{
			GridBandedPage gridBandedPage = new GridBandedPage
			{
				PageBands = new List<FenvalixTemplateHeaderBand>(),
				Page = page,
			};

			double pageHeight = _TemplateVM.HEADERROWHEIGHT;
			gridBandedPage.BaseHeaderHeight = _TemplateVM.HEADERROWHEIGHT;

			if (page > 0)
			{
				gridBandedPage.BaseHeaderHeight = _TemplateVM.BANDHEADERS.BandedPages[0].BaseHeaderHeight;
				pageHeight = _TemplateVM.BANDHEADERS.BandedPages[0].PageBands[0].HeaderHeight;
			}

			var blankBand = GetBlankBandHeader(pageHeight);
			// The band is indexed only when a dictionary exists for this page. With two
			// dictionaries, page 1 is registered but page 2 is not, and the band is still added to
			// the page either way.
			if (_BandsIndexDicts != null && page < _BandsIndexDicts.Count)
			{
				_BandsIndexDicts[page].Add(blankBand.BandID, blankBand);
			}
			gridBandedPage.PageBands.Add(blankBand.Model);

			return new GridBandedPageVM(gridBandedPage);
		}

		#endregion FieldSet

		#region FieldPages
		/// <summary>
		/// Gets the fieldset collection for the dialog fields.
		/// </summary>
		/// <param name="template"></param>
		/// <returns></returns>
		internal FieldPagesSetModelVM GetFieldPagesSet(TEMPLATEVM template, ETemplateLevelType Level)
		{
			// Reads the template's code and page count and hands them, with the level, to the
			// overload below.
			long templateCode = template.TEMPLATECODE;
			int pages = template.PAGES;

			return GetFieldPagesSet(templateCode, pages, Level);
		}
		/// <summary>
		/// Gets the fieldset pages for the dialog fields
		/// </summary>
		/// <param name="templateCode"></param>
		/// <param name="pages"></param>
		/// <returns></returns>
		internal FieldPagesSetModelVM GetFieldPagesSet(long templateCode, int pages, ETemplateLevelType Level)
		{
			// Loads one field set for each page from 0 to pages - 1 and wraps them in a view
			// model. A code of 0 or below gives an empty collection without a database call. An
			// exception is logged and reported, and null is returned.
			FieldPagesSetModelVM fieldSetCollectionVM = null;

			if (templateCode > 0)
			{
				try
				{
					var fieldPages = new FieldPagesSetModel
					{
						TemplateLevelType = Level,

						TemplateCode = templateCode
					};

					fieldPages.Pages = new List<FieldSetModel>();

					// _DetailDefs is cleared once here, so the loop's GetFields calls gather the
					// detail defaults of all pages into one dictionary. FillRepeatList runs once
					// before the loop, ahead of the InsertRepeatedFields calls that GetFields
					// makes for Details pages above 0.
					_DetailDefs = new Dictionary<string, object>();

					FillRepeatList(templateCode);

					for (int page = 0; page < pages; page++)
					{

						fieldPages.Pages.Add(new FieldSetModel
						{
							TemplateLevelType = Level,
							TemplateCode = templateCode,
							Page = page
						});

						// Pages[page] is the entry just added, since pages are appended in order
						// starting from 0.
						fieldPages.Pages[page].Fields = GetFields(templateCode, Level, page);
					}

					fieldSetCollectionVM = new FieldPagesSetModelVM(fieldPages);

					// Determine if the primary field is present
					if (fieldSetCollectionVM.Pages.Count > 0)
					{
						// Only page 0 is searched, and HasPrimaryField turns true at the first
						// field with the principal info type code. When pages is 0 the list is
						// empty and this step is skipped.
						fieldSetCollectionVM.Pages[0].HasPrimaryField = false;
						foreach (var field in fieldSetCollectionVM.Pages[0].Fields)
						{
							if (field.INFOTYPECODE == Constants.SUBJ_DOC_PRINCIPAL_INFOTYPECODE) // Primary field ID
							{
								fieldSetCollectionVM.Pages[0].HasPrimaryField = true;
								break;
							}
						}
					}
				}
				catch (Exception ex)
				{
					LogUtil.LogException(ex);
					LogUtil.Log($"ID: {templateCode}  Level: {Level}");
					DataSvc.DialogService().ShowExceptionMessage("The template information is missing from the database for this request.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true, null);
				}
			}
			else
			{
				fieldSetCollectionVM = new FieldPagesSetModelVM(new FieldPagesSetModel
				{
					TemplateLevelType = Level,

					TemplateCode = templateCode,

					Pages = new List<FieldSetModel>()
				});
			}

			return fieldSetCollectionVM;
		}

		#endregion FieldPages

		#region Source Fields

		/// <summary>
		/// Loads a cite template's source field descriptors as fields. These rows carry no page,
		/// header format or preset, so those get fixed values: page 0, height 26 and an empty
		/// preset, with COLUMNNO as X and SEQUENCENO as Y. Defaults go to _SourceDefs, which
		/// ResetSourceFieldSet replaces before its load. Returns null when the database is not
		/// ready, and returns the fields gathered so far after an exception.
		/// </summary>
		public List<FieldModel> GetSourceFields(long citeTemplateCode)
		{
			if (!DataSvc.FenvalixDBReady())
			{
				LogUtil.Log("DataService: GetFields: Null db provided.");
				return null;
			}

			List<FieldModel> fieldDescList = new List<FieldModel>();

			try
			{
				var fields = DataSvc.GetDataAccess().GetSourceFieldDescriptors(citeTemplateCode);

				foreach (SOURCEFIELDDESCRIPTOR fieldDesc in fields)
				{
					// A missing FIELDDESCCODE becomes 0, and so becomes the key "0" in
					// _SourceDefs. UPDATEDDESCDATE is the load time in UTC, not a stored date.
					var fieldDescModel = new FieldModel()
					{
						DESCID = fieldDesc.LINKID.GetValueOrDefault(),
						ITID = 0,
						INFODESCCODE = fieldDesc.FIELDDESCCODE.GetValueOrDefault(),
						INFOTYPECODE = fieldDesc.INFOTYPECODE.GetValueOrDefault(),
						TEMPLATECODE = fieldDesc.SOURCETEMPLATECODE.GetValueOrDefault(),
						SUBJECTTYPE = 0,
						ISDETAIL = false,
						HEADERCELLFORMAT = new HeaderCellFormat(),
						HEADERLABEL = fieldDesc.EDITFORMLABEL,
						HEADERFORMAT = "",
						ROLECODE = null,
						LABELWIDTH = fieldDesc.LABELWIDTH,
						CONTROLHEIGHT = 26.00000,
						CONTROLWIDTH = fieldDesc.CONTROLWIDTH,
						XPOSITION = (int)fieldDesc.COLUMNNO,
						YPOSITION = (int)fieldDesc.SEQUENCENO,
						HINT = fieldDesc.HELPTEXT,
						PAGE = 0,
						REQUIRED = (fieldDesc.ISREQUIRED == 1) ? true : false,
						IMPORTANTFIELD = false,
						INMAINGRID = false,
						ISVISIBLE = (fieldDesc.ISVISIBLE == 1) ? true : false,
						ALLPAGES = false,
						FREEZECOL = false,
						PRESETVALUE = "",
						C3FIELDID = 0,
						HEADERRTE = "",
						LANGUAGE = fieldDesc.LANGUAGE.GetValueOrDefault(1L),
						COPYNEXT = false,
						INCREMENT = false,
						AUTOCAPS = 0,
						C3TABLENAMEID = 0,
						INPLACESUMMARY = false,
						SORTORDER = 0,
						UPDATEDDESCDATE = DateTime.Now.ToUniversalTime()
					};

					// gets nulls and sets defaults
					AddInfoTypeToField(fieldDescModel, fieldDescModel.INFOTYPECODE);

					// Set after AddInfoTypeToField, so a non-empty sample text takes the place of
					// whatever SAMPLEINPUT that call left; an empty or null sample leaves it
					// alone.
					if (!string.IsNullOrEmpty(fieldDesc.SAMPLETEXT))
					{
						fieldDescModel.SAMPLEINPUT = fieldDesc.SAMPLETEXT;
					}

					if (fieldDescModel.LANGUAGE == 0L)
					{
						fieldDescModel.LANGUAGE = (long)fieldDescModel.BASELANGUAGE;
					}

					fieldDescList.Add(fieldDescModel);

					// PRESETVALUE is always empty here, so String defaults are always empty too,
					// Year is null and Boolean is false.
					switch (fieldDescModel.VALUETYPE)
					{
						case EInfoValueType.String:
							{
								string defVal = "";
								if (!String.IsNullOrEmpty(fieldDescModel.PRESETVALUE))
								{
									defVal = fieldDescModel.PRESETVALUE;
								}

								_SourceDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						case EInfoValueType.Edt_LongText:
							{
								string defVal = "";
								_SourceDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						case EInfoValueType.Date:
							{
								string defVal = "";
								_SourceDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						case EInfoValueType.Boolean:
							{
								bool defVal = false;
								_SourceDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						case EInfoValueType.MultiSelect:
							{
								string defVal = "";
								_SourceDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						case EInfoValueType.Year:
							{
								object defVal = null;
								_SourceDefs.Add(fieldDescModel.INFODESCCODE.ToString(), defVal);
								break;
							}
						default:
							break;
					}

				}
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				DataSvc.DialogService().ShowExceptionMessage("DataService: Error while generating the Source Fields List.", "Contact Fenvalix support.", ex.Message, true, null);
			}

			return fieldDescList;
		}

		#endregion GetFields
	}
}
