/*
 * Edits the header-band tree of one page of a template and keeps its parallel field models and
 * lookup dictionaries in step. Each page has top-level header bands that nest child bands and leaf
 * columns, while field models mirror that tree through Parent and ChildItems. Per-page
 * dictionaries index bands, columns and fields by ID, and a cross-reference dictionary maps each
 * band or column ID to its field ID and back. Every structural edit has to update the tree, the
 * field models and these dictionaries together. Many methods end by calling ReIndexBandedPage, and
 * the add and delete paths also reindex and reorder the field models. Column header heights are
 * stretched upward across bands that have blank text or allow child overlay.
 */
namespace Fenvalix.DataService
{
	using System;
	using System.Collections.Generic;
	using System.Dynamic;
	using System.Windows;
	using System.Windows.Controls;
	using System.Linq;

	using Fenvalix.Common;

	using Fenvalix.Models;
	using Fenvalix.DataAccess;
    using Fenvalix.DataService.Wrappers;

	using Newtonsoft.Json;
	using Dapper;

	public partial class TemplateLib : ITemplateLib
	{
		/// <summary>
		/// Removes a non-top band by splicing it out of its immediate parent, which is the last
		/// entry in the parent list, and appending its child bands and columns to the end of that
		/// parent's lists rather than at the band's old position. A top band, with an empty parent
		/// list, is left untouched.
		/// </summary>
		private void RemoveBandFromParent(int pageno, FenvalixTemplateHeaderBandVM band)
		{
			// Get list of parents.  If one (or more) exists, retrieve the parent
			// remove this band's child items from the parent against its children and remove
			// this header band from the parent band's list of child bands, then remove the 
			// band header from the collection ond return it to be dropped.
			List<FenvalixTemplateHeaderBandVM> parents;
			// If the parent lookup fails, nothing changes.
			if (this.GetHeaderParents(pageno, band, out parents))
			{
				if (parents.Count > 0)
				{
					// The parent list runs from outermost to innermost, so the last entry is the
					// band that directly holds this one.
					FenvalixTemplateHeaderBandVM parent = parents[parents.Count - 1];
					parent.ChildBands.Remove(band);
					if (band.ChildBands.Count > 0)
						foreach (FenvalixTemplateHeaderBandVM bnd in band.ChildBands)
							parent.ChildBands.Add(bnd);
					if (band.ChildColumns.Count > 0)
						foreach (FenvalixTemplateColumnVM col in band.ChildColumns)
							parent.ChildColumns.Add(col);
					band = null;
				}
			}
		}


		/// <summary>
		/// Handles three cases. An empty band is removed together with any ancestors it leaves
		/// empty. A non-top band with children has its text cleared, and its row is dissolved if no
		/// band in that row still shows text. A top band with children is refused with an alert.
		/// </summary>
		public void DeleteHeaderBand(int pageno, FenvalixTemplateHeaderBandVM band)
		{
			// Look for parents.  If found, loop through them backwards, because we
			// need to delete even parent bands that have zero children.
			// Backwards means inner bands first.
			List<FenvalixTemplateHeaderBandVM> parents;
			// If the band's parents cannot be found, the method does nothing and shows no message.
			if (this.GetHeaderParents(pageno, band, out parents))
			{
				// If the Band has no children, then we can delete it
				if ((band.ChildBands.Count == 0) && (band.ChildColumns.Count == 0))
				{
					// bandTemp is the band about to be detached; it climbs to an ancestor each
					// time removing a child leaves that ancestor empty.
					FenvalixTemplateHeaderBandVM bandTemp = band;
					// The explicit type argument selects LINQ's Reverse, which yields the parents
					// innermost first without reordering the list itself. Example: A holds B and
					// D, B holds only the empty C; C is removed from B, B is now empty and becomes
					// bandTemp, B is removed from A, and A still holds D, so the walk stops.
					foreach (FenvalixTemplateHeaderBandVM bhvm in parents.Reverse<FenvalixTemplateHeaderBandVM>())
					{
						if (bhvm.ChildBands.Contains(bandTemp)) bhvm.ChildBands.Remove(bandTemp);
						// An ancestor with no bands and no columns left is carried up to be
						// removed from its own parent.
						if ((bhvm.ChildBands.Count == 0) && (bhvm.ChildColumns.Count == 0))
						{
							bandTemp = null;
							bandTemp = bhvm;
						}
						else
						{
							// Reaching a parent that still has content ends the cascade, and the
							// null keeps the top-level removal below from running.
							bandTemp = null;
							break;
						}
					}
					// A non-null bandTemp means every ancestor was emptied, so the outermost one,
					// or the band itself if it has no parents, is removed from the page's
					// top-level list.
					if (bandTemp != null)
					{
						// top band, look in page list
						if (this._pagedBandsCollection[pageno].PageBands.Contains(bandTemp))
							this._pagedBandsCollection[pageno].PageBands.Remove(bandTemp);
					}
					bandTemp = null;
					// Removing bands changes which columns sit under blank or overlapping bands,
					// so extensions are reset before reindexing.
					this.RetrackAllFields(pageno);
					ReIndexBandedPage(pageno);
				}
				else if (parents.Count > 0)
				{
					// These are the bands that share this band's row in the header, and they are
					// kept or dropped together.
					List<FenvalixTemplateHeaderBandVM> parentsSameRow = this.GetAllBandsInSameRow(pageno, band);
					bool headerTextFound = false;
					// The text is cleared before the row scan, so only other bands in the row can
					// keep it.
					band.HeaderText = string.Empty;
					band.AllowChildOverlay = true;
					// Go ahead and clear the header text and allow overlay to be true.
					foreach (FenvalixTemplateHeaderBandVM hdVM in parentsSameRow) headerTextFound |= (!string.IsNullOrEmpty(hdVM.HeaderText.Trim()));
					// Dropping a row lifts its children into each band's parent, so the next row
					// down takes its place.
					if (!headerTextFound)
					{
						// No displayable text in the row, and its children will exist further down
						// so we can drop the band and move its children up.  If there are other
						// bands in the same row (parentsSameRow) we need to do same with those too.

						foreach (FenvalixTemplateHeaderBandVM hdVM in parentsSameRow)
							this.RemoveBandFromParent(pageno, hdVM);
					}
					this.RetrackAllFields(pageno);
					ReIndexBandedPage(pageno);
				}
				else
				{
					this.DataSvc.DialogService().ShowAlertMessage(
						"Can't delete the top row!",
						"Action not allowed");
				}
			}

		}

		/// <summary>
		/// Adds a column field to the page, either under the given parent band field or under the
		/// default parent. The default parent is the deepest band reached by following the last top
		/// band and then the last child at each level. The field gets a new FieldID and a matching
		/// column view model, and both are registered in every per-page index.
		/// </summary>
		public void AddNewField(int pageno, FieldModelVM field, FieldModelVM ParentBand = null)
		{
			if (ParentBand != null)
				field.Parent = ParentBand;
			else
			{
                // Indexing Count - 1 requires the page to have at least one top band.
                var block = this._pagedBandsCollection[pageno].PageBands[this._pagedBandsCollection[pageno].PageBands.Count - 1];
				// Each step follows the last child band, so the walk ends at the rightmost leaf
				// band.
				while (block.ChildBands.Count > 0)
				{
					int pos = block.ChildBands.Count - 1;
					block = block.ChildBands[pos];
				}
				// The cross-reference maps the leaf band's BandID to its field ID, which then
				// finds the band's field model.
				Guid bandID = _BandedColXRefDicts[pageno][block.BandID];
				ParentBand = _FieldsIndexDicts[pageno][bandID];
			}
			if (ParentBand != null)
			{
				field.Parent = ParentBand;
				// New fields start at the page's base header height, the same value that
				// UpdateRowHeight sets for column rows.
				field.Height = this._pagedBandsCollection[pageno].BaseHeaderHeight;
				// A fresh ID is assigned even when the field already had one, so the entries added
				// below never clash with an earlier registration of the same field.
				field.FieldID = Guid.NewGuid();
				if (!ParentBand.ChildItems.Contains(field)) ParentBand.ChildItems.Add(field);
				if (!_pagedColumnsCollection[pageno].Fields.Contains(field)) _pagedColumnsCollection[pageno].Fields.Add(field);
				// The column's FieldName holds the field's code as a string, and that string is
				// how other methods match columns back to page fields.
				var columnVM = new FenvalixTemplateColumnVM(new FenvalixTemplateColumn()
				{
					BaseHeight = field.Height,
					ColumnWidth = field.CONTROLWIDTH,
					FieldName = field.INFODESCCODE.ToString(),
					Frozen = field.FREEZECOL,
					HeaderAngle = 0,
					HeaderText = field.HEADERLABEL,
					ExtendedHeight = field.Height,
					IsExtendedHeader = true,
					IsRepeating = field.IsRepeatingField,
					IsVisible = field.ISVISIBLE,
				});
				columnVM.ColID = Guid.NewGuid();
				_ColumnsIndexDicts[pageno].Add(columnVM.ColID, columnVM);
				// Both directions are registered: the column ID maps to the field ID here, and the
				// next line maps the field ID back to the column ID.
				_BandedColXRefDicts[pageno].Add(columnVM.ColID, field.FieldID);
				_BandedColXRefDicts[pageno].Add(field.FieldID, columnVM.ColID);
				_FieldsIndexDicts[pageno].Add(field.FieldID, field);
				// The parent field's ID is mapped through the cross-reference to its band, so the
				// column lands in the band tree under the same parent as the field.
				_BandsIndexDicts[pageno][_BandedColXRefDicts[pageno][ParentBand.FieldID]].ChildColumns.Add(columnVM);
			}
			else
			{
				this.DataSvc.DialogService().ShowAlertMessage(
					"New column could not be added.  No parent band.",
					"Failed attempt to add column");
			}

			ReIndexBandedPage(pageno);
			ReIndexFieldModels(pageno);
			ReorderFieldModels(pageno);
		}

		/// <summary>
		/// Maps the band ID through the cross-reference to its field ID and returns the entry for
		/// that ID in the banded-column field index.
		/// </summary>
		public FieldModelVM GetFieldForBand(int pageno, FenvalixTemplateHeaderBandVM band)
		{
			return this._BandedColFieldsIndexDicts[pageno][this._BandedColXRefDicts[pageno][band.BandID]];
		}

		/// <summary>
		/// Band fields resolve through the band index; a column field has no band, so null is
		/// returned.
		/// </summary>
		public FenvalixTemplateHeaderBandVM GetBandForField(int pageno, FieldModelVM field)
		{
			if (field.IsHeaderBand)
				return this._BandsIndexDicts[pageno][this._BandedColXRefDicts[pageno][field.FieldID]];
			else
				return null;
		}

		/// <summary>
		/// Mirror of GetBandForField: only non-band fields have a column entry.
		/// </summary>
		public FenvalixTemplateColumnVM GetColumnForField(int pageno, FieldModelVM field)
		{
			if (field.IsHeaderBand)
				return null;
			else
				return this._ColumnsIndexDicts[pageno][this._BandedColXRefDicts[pageno][field.FieldID]];
		}

		/// <summary>
		/// A band field is handed to DeleteHeaderBand. A column field is unlinked from its parent
		/// band and parent field, removed from the page list, and dropped from the column, field
		/// and both cross-reference entries. This requires field.Parent to be set.
		/// </summary>
		public void DeleteField(int pageno, FieldModelVM field)
		{
			if (field.IsHeaderBand)
			{
				FenvalixTemplateHeaderBandVM ctband = this._BandsIndexDicts[pageno][this._BandedColXRefDicts[pageno][field.FieldID]];
				DeleteHeaderBand(pageno, ctband);
			}
			else
			{
				FenvalixTemplateColumnVM column = this._ColumnsIndexDicts[pageno][this._BandedColXRefDicts[pageno][field.FieldID]];
				// The parent field's ID leads through the cross-reference to the band view model
				// that holds the column.
				this._BandsIndexDicts[pageno][this._BandedColXRefDicts[pageno][field.Parent.FieldID]].ChildColumns.Remove(column);
				field.Parent.ChildItems.Remove(field);
				this._pagedColumnsCollection[pageno].Fields.Remove(field);
				this._ColumnsIndexDicts[pageno].Remove(column.ColID);
				this._BandedColXRefDicts[pageno].Remove(column.ColID);
				this._BandedColXRefDicts[pageno].Remove(field.FieldID);
				this._FieldsIndexDicts[pageno].Remove(field.FieldID);
			}
			ReIndexBandedPage(pageno);
			ReIndexFieldModels(pageno);
			ReorderFieldModels(pageno);
		}

		/// <summary>
		/// Resolves the column to its field through the cross-reference and deletes it by the field
		/// path.
		/// </summary>
		public void DeleteField(int pageno, FenvalixTemplateColumnVM column)
		{
			FieldModelVM field = this._FieldsIndexDicts[pageno][this._BandedColXRefDicts[pageno][column.ColID]];
			this.DeleteField(pageno, field);
		}


		/// <summary>
		/// Starts from each top band: a blank or overlapping top band contributes its own height,
		/// and ResetColumnExtensions adds deeper blank bands. Example: a blank top band of 20 over
		/// a blank child of 15 stretches a 30-high column to 65.
		/// </summary>
		public void ExtendAllFields(int pageno)
		{
			foreach (FenvalixTemplateHeaderBandVM hdrBand in this._TemplateVM.BANDHEADERS.BandedPages[pageno].PageBands)
			{
				double bandHeight = 0;
				if (string.IsNullOrEmpty(hdrBand.HeaderText.Trim()) || hdrBand.AllowChildOverlay)
				{
					bandHeight = hdrBand.HeaderHeight;
					hdrBand.AllowChildOverlay = true;
				}
				this.ResetColumnExtensions(pageno, hdrBand, bandHeight);
			}
			
			ReIndexBandedPage(pageno);
		}

		/// <summary>
		/// Undoes ExtendAllFields: every band's overlay flag ends false and every column returns to
		/// its base height.
		/// </summary>
		public void RetrackAllFields(int pageno)
		{
			foreach (FenvalixTemplateHeaderBandVM hdrBand in this._TemplateVM.BANDHEADERS.BandedPages[pageno].PageBands)
			{
				// The flag is cleared whenever it was true, so each top band ends with it false
				// whatever its text.
				if (string.IsNullOrEmpty(hdrBand.HeaderText.Trim()) || hdrBand.AllowChildOverlay)
					hdrBand.AllowChildOverlay = false;
				this.ClearColumnExtensions(pageno, hdrBand);
			}
			ReIndexBandedPage(pageno);

		}

		/// <summary>
		/// Sets header text on a band or column. For a band, blank text turns on overlay, and the
		/// column extension under it is recomputed from the band's own height plus the heights of
		/// consecutive blank or overlapping ancestors.
		/// </summary>
		public void UpdateHeaderText(int pageno, FieldModelVM fmBandHdr, string text)
		{
			// A null text becomes empty so the Trim calls below cannot fail.
			if (string.IsNullOrEmpty(text)) text = string.Empty;
			if (fmBandHdr.IsHeaderBand)
			{
				List<FenvalixTemplateHeaderBandVM> parents;
				// The IsHeaderBand flag decides which type the looked-up header is cast to; an
				// object of the other type would make the cast throw.
				FenvalixTemplateHeaderBandVM bandHeader = (FenvalixTemplateHeaderBandVM)this.GetHdrByBandedColumnFieldID(pageno, fmBandHdr.FieldID);
				double overlapping = 0;
				if (bandHeader != null)
				{
					if (this.GetHeaderParents(pageno, bandHeader, out parents))
					{
						int parentCount = parents.Count;
						bandHeader.HeaderText = text;
						// Blank text lets child columns grow up into this band's space, so its
						// height starts the overlap total.
						if (string.IsNullOrEmpty(bandHeader.HeaderText.Trim()))
						{
							bandHeader.AllowChildOverlay = true;
							overlapping = bandHeader.HeaderHeight;
						}
						else
							bandHeader.AllowChildOverlay = false;
						if (bandHeader.AllowChildOverlay && (parents != null) && (parents.Count > 0))
						{
							// Walks from the immediate parent outward and stops at the first
							// ancestor that has text and no overlay. Example: this band blank at
							// 20, parent blank at 25, grandparent titled with overlay off gives
							// 45.
							for (int i = parents.Count - 1; i >= 0; i--)
							{
								if (!parents[i].AllowChildOverlay && !string.IsNullOrEmpty(parents[i].HeaderText.Trim()))
									break;
								else
									overlapping += parents[i].HeaderHeight;
							}
						}
						// Runs even when the text is not blank, so that columns below are
						// recomputed with no extension from this band.
						this.ResetColumnExtensions(pageno, bandHeader, overlapping);
					}
				}
				else
				{
					this.DataSvc.DialogService().ShowErrorMessage(
						"Band Header template could not be located in page collection.",
						"Header Text Failure");
				}
			}
			else
			{
				FenvalixTemplateColumnVM columnHeader = (FenvalixTemplateColumnVM)this.GetHdrByBandedColumnFieldID(pageno, fmBandHdr.FieldID);
				if (columnHeader != null)
				{
					columnHeader.HeaderText = text;
					// Page fields are matched by their code string, so every field sharing the
					// column's code gets the new label.
					foreach (FieldModelVM f in this.DetailsFieldPagesSetVM.Pages[pageno].Fields)
						if (f.INFODESCCODE.ToString() == columnHeader.FieldName) f.HEADERLABEL = text;
				}
				else
				{
					this.DataSvc.DialogService().ShowErrorMessage(
						"Column template could not be located in page collection.",
						"Header Text Failure");
				}
			}
			ReIndexBandedPage(pageno);
		}

		/// <summary>
		/// Applies a width to the column and to every page field with the same code. The field must
		/// be a column field, because the looked-up header is cast to a column.
		/// </summary>
		public void UpdateColumnWidth(int pageno, FieldModelVM fmColHdr, double width)
		{
			FenvalixTemplateColumnVM columnHeader = (FenvalixTemplateColumnVM)this.GetHdrByBandedColumnFieldID(pageno, fmColHdr.FieldID);
			if (columnHeader != null)
			{
				columnHeader.ColumnWidth = width;
				foreach (FieldModelVM f in this.DetailsFieldPagesSetVM.Pages[pageno].Fields)
					if (f.INFODESCCODE.ToString() == columnHeader.FieldName) f.CONTROLWIDTH = width;
			}
			else
			{
				this.DataSvc.DialogService().ShowErrorMessage(
					"Column template could not be located in page collection.",
					"Header Text Failure");
			}
			ReIndexBandedPage(pageno);
		}

		/// <summary>
		/// Recursive helper for UpdateRowHeight: each call goes one level deeper, so the children
		/// of a top band are row 1. Bands at the target row get the new height; columns there get a
		/// new base height, and so do their matching fields.
		/// </summary>
		private void SeekRowUpdateHeight(int pageno, int targetRowNo, int currentRowNo, FenvalixTemplateHeaderBandVM hdrBand, double height)
		{
			currentRowNo++;
			foreach (FenvalixTemplateHeaderBandVM bandHeader in hdrBand.ChildBands)
			{
				// Bands above the target row are descended into, and bands at the target row are
				// not, so deeper levels keep their heights.
				if (targetRowNo == currentRowNo)
				{
					bandHeader.HeaderHeight = height;
				}
				else
				{
					this.SeekRowUpdateHeight(pageno, targetRowNo, currentRowNo, bandHeader, height);
				}
			}
			foreach (FenvalixTemplateColumnVM columnHeader in hdrBand.ChildColumns)
			{
				if (targetRowNo == currentRowNo)
				{
					columnHeader.BaseHeight = height;
					foreach (FieldModelVM f in this.DetailsFieldPagesSetVM.Pages[pageno].Fields)
						if (f.INFODESCCODE.ToString() == columnHeader.FieldName) f.Height = height;
				}
				else
				{
					// A column found above the target row means that branch has no such row, and
					// one error is shown per such column.
					this.DataSvc.DialogService().ShowErrorMessage(
						string.Format("Row {0} does not exist for height change. ", targetRowNo),
						"Error while changing row heights");
				}
			}
			// A band with no children is reported as invalid.
			if ((hdrBand.ChildBands.Count == 0) && (hdrBand.ChildColumns.Count == 0))
			{
				this.DataSvc.DialogService().ShowErrorMessage(
					"Invalid header (no child items). ",
					"Error while changing row heights");
			}


		}

		/// <summary>
		/// Sets the height of the whole row that contains the given header. The row number is the
		/// header's parent count, so 0 means the top bands and larger values are sought below each
		/// top band.
		/// </summary>
		public void UpdateRowHeight(int pageno, FieldModelVM fmHeader, double height)
		{
			int parents = 0;
			object header = this.GetHdrByBandedColumnFieldID(pageno, fmHeader.FieldID);
			// Any column height change also becomes the page's base header height; the long cast
			// drops the fraction, so 22.7 becomes 22. This is set before the header lookup, so it
			// still happens when that lookup fails.
			if (!fmHeader.IsHeaderBand) this._pagedBandsCollection[pageno].BaseHeaderHeight = (long)height;
			if (header != null)
			{
				List<FenvalixTemplateHeaderBandVM> parArray;

				// The depth is the number of ancestor bands, which equals the row number that
				// SeekRowUpdateHeight counts.
				if (this.GetHeaderParents(pageno, header, out parArray) && parArray != null)
					parents = parArray.Count;
				else
				{
					this.DataSvc.DialogService().ShowErrorMessage(
						"Header could not be located. ",
						"Error while changing row heights");
					return;
				}
				foreach (FenvalixTemplateHeaderBandVM bandHeader in this._TemplateVM.BANDHEADERS.BandedPages[pageno].PageBands)
				{
					if (parents > 0)
					{
						this.SeekRowUpdateHeight(pageno, parents, 0, bandHeader, height);
					}
					else
					{
						bandHeader.HeaderHeight = height;
					}
				}
			}
			else
			{
				this.DataSvc.DialogService().ShowErrorMessage(
					"Header could not be located. ",
					"Error while changing row heights");
			}
			ReIndexBandedPage(pageno);
		}

		/// <summary>
		/// Only column fields can be shown or hidden. Showing re-adds the field under the default
		/// parent through AddNewField, which also gives it a new FieldID. Hiding detaches the
		/// column and field from their immediate parent.
		/// </summary>
		public void UpdateVisbility(int pageno, FieldModelVM fm)
		{
			if (fm.IsHeaderBand)
			{
				this.DataSvc.DialogService().ShowErrorMessage(
					"Visibility only supported with columns, not header bands.  Add or remove header bands.",
					"Unsupported Request");
			}
			else
			{
				if (fm.ISVISIBLE)
				{
					this.AddNewField(pageno, fm);
				}
				else
				{
					FenvalixTemplateColumnVM colHeader = (FenvalixTemplateColumnVM)this.GetHdrByBandedColumnFieldID(pageno, fm.FieldID);
					if (colHeader != null)
					{
						List<FenvalixTemplateHeaderBandVM> parArray;
						if (this.GetHeaderParents(pageno, colHeader, out parArray))
						{
							if (parArray != null)
							{
								// The last parent is the band that directly holds the column, and
								// its field model is found through the cross-reference.
								var bandParent = parArray[parArray.Count - 1];
								var fmBandParent = this._FieldsIndexDicts[pageno][this._BandedColXRefDicts[pageno][bandParent.BandID]];
								bandParent.ChildColumns.Remove(colHeader);
								fmBandParent.ChildItems.Remove(fm);
								fm.Parent = null;
								// If hiding the column leaves its band empty, DeleteHeaderBand
								// removes that band and any ancestors it empties.
								if ((bandParent.ChildBands.Count == 0) && (bandParent.ChildColumns.Count == 0))
									this.DeleteHeaderBand(pageno, bandParent);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Propagates the field's ALLPAGES value, which the caller has already set, to its
		/// descendant fields and to the columns below it. This is only allowed on the first page.
		/// </summary>
		public void UpdateRepeats(int pageno, FieldModelVM fm)
		{
			if (pageno > 0)
			{
				this.DataSvc.DialogService().ShowErrorMessage(
					"Make changes to repeating columns on the first page.",
					"Invalid Request");
				return;
			}
			
			object header = this.GetHdrByBandedColumnFieldID(pageno, fm.FieldID);
			if (header == null) return;
			List<FenvalixTemplateHeaderBandVM> parents;
			if (this.GetHeaderParents(pageno, header, out parents))
			{
				if (parents != null)
				{
					// Every ancestor's field must already hold the new value, so settings have to
					// be applied from the highest band downward.
					foreach (FenvalixTemplateHeaderBandVM parent in parents)
					{
						if (this._FieldsIndexDicts[pageno][this._BandedColXRefDicts[pageno][parent.BandID]].ALLPAGES != fm.ALLPAGES)
						{
							this.DataSvc.DialogService().ShowErrorMessage(
								"All parent bands must be set the same way. Select setting for highest band level first.",
								"Error while changing fixed column settings");
							return;
						}
					}
				}
			}
			UpdateFMRepeating(fm, fm.ALLPAGES);
			if (fm.IsHeaderBand)
			{
				FenvalixTemplateHeaderBandVM bandHeader = (FenvalixTemplateHeaderBandVM)header;
				// Only the columns under the band receive IsRepeating; the band view models
				// themselves carry no repeating flag.
				this.UpdateRepeatingBand(pageno, bandHeader, fm.ALLPAGES);
			}
			else
			{
				FenvalixTemplateColumnVM columnHeader = (FenvalixTemplateColumnVM)this.GetHdrByBandedColumnFieldID(pageno, fm.FieldID);
				columnHeader.IsRepeating = fm.ALLPAGES;
			}
		}

		/// <summary>
		/// Sets Frozen and ActualFixed on the band, on every nested band and on every column
		/// beneath it.
		/// </summary>
		private void UpdateFixedBand(FenvalixTemplateHeaderBandVM band, bool isFixed)
		{
			band.Frozen = isFixed;
			band.ActualFixed = isFixed;
			foreach (FenvalixTemplateHeaderBandVM lower in band.ChildBands)
			{
				UpdateFixedBand(lower, isFixed);
			}
			foreach (FenvalixTemplateColumnVM column in band.ChildColumns)
			{
				column.Frozen = isFixed;
				column.ActualFixed = isFixed;
			}
		}

		/// <summary>
		/// Walks the whole subtree and sets the flag only on columns.
		/// </summary>
		private void UpdateRepeatingBand(int pageno, FenvalixTemplateHeaderBandVM band, bool isRepeating)
		{
			foreach (FenvalixTemplateHeaderBandVM lower in band.ChildBands)
			{
				UpdateRepeatingBand(pageno, lower, isRepeating);
			}
			foreach (FenvalixTemplateColumnVM column in band.ChildColumns)
			{
				column.IsRepeating = isRepeating;
			}
		}

		/// <summary>
		/// Recurses through ChildItems so every descendant field model takes the same ALLPAGES
		/// value.
		/// </summary>
		private void UpdateFMRepeating(FieldModelVM field, bool isRepeating)
		{
			field.ALLPAGES = isRepeating;
			foreach (FieldModelVM uploadField in field.ChildItems)
				UpdateFMRepeating(uploadField, isRepeating);
		}

		/// <summary>
		/// Same top-down rule as UpdateRepeats, except that it compares the ancestor bands' own
		/// Frozen flags and works on any page.
		/// </summary>
		public void UpdateFixedSettings(int pageno, FieldModelVM fm)
		{
			object header = this.GetHdrByBandedColumnFieldID(pageno, fm.FieldID);
			if (header == null) return;
			List<FenvalixTemplateHeaderBandVM> parents;
			if (this.GetHeaderParents(pageno, header, out parents))
			{
				if (parents != null)
				{
					foreach (FenvalixTemplateHeaderBandVM parent in parents)
					{
						if (parent.Frozen != fm.FREEZECOL)
						{
							this.DataSvc.DialogService().ShowErrorMessage(
								"All parent bands must be set as frozen the same way. Select setting for highest band level first.",
								"Error while changing fixed column settings");
							return;
						}
					}
				}
			}
			if (fm.IsHeaderBand)
			{
				FenvalixTemplateHeaderBandVM bandHeader = (FenvalixTemplateHeaderBandVM)header;
				this.UpdateFixedBand(bandHeader, fm.FREEZECOL);
			}
			else
			{
				FenvalixTemplateColumnVM columnHeader = (FenvalixTemplateColumnVM)this.GetHdrByBandedColumnFieldID(pageno, fm.FieldID);
				columnHeader.Frozen = fm.FREEZECOL;
				columnHeader.ActualFixed = fm.FREEZECOL;
			}
		}

		/// <summary>
		/// extHeight carries the overlap gathered above. Each blank or overlapping child band adds
		/// its height for its own subtree only. Each column's header is stretched by the total and
		/// shifted up by a negative top margin of the same size.
		/// </summary>
		private void ResetColumnExtensions(int pageno, FenvalixTemplateHeaderBandVM parentHeader, double extHeight = 0)
		{
			// Overdriving the height of the column reduces and grows with the use of band headers that
			// are allowed to overlap.  It may have already been allowed to overlap, but further overlapping
			// above it may also be taken into account.  In case the overlapping is not in the immediate parent
			// band, we pass it (added) so the lowest (bottom most) columns will be extended the sum of all the 
			// previous overlaps.  Overlaps extending the highest level(s) are tracked separately from the amount
			// added due to overlapping by passing it using extHeight.
			double extHeightChild = extHeight;
			// A blank child is switched to overlay so later passes treat it the same way.
			foreach (FenvalixTemplateHeaderBandVM child in parentHeader.ChildBands)
			{
				if (string.IsNullOrEmpty(child.HeaderText.Trim()) || child.AllowChildOverlay)
				{
					extHeight += child.HeaderHeight;
					child.AllowChildOverlay = true;
				}
				this.ResetColumnExtensions(pageno, child, extHeight);
				// Restoring the incoming value keeps a sibling's height from leaking into the next
				// sibling's subtree.
				extHeight = extHeightChild;
			}
			foreach (FenvalixTemplateColumnVM column in parentHeader.ChildColumns)
			{
				// Example: extHeight 35 and base 30 give ExtendedHeight 65 and a top margin of
				// -35, so the header reaches up over the bands it overlaps.
				column.ExtendedHeight = extHeight + column.BaseHeight;
				if (column.ExtendedHeight > column.BaseHeight)
					column.HeaderMargin = new Thickness(0, column.BaseHeight - column.ExtendedHeight, 0, 0);
				else
					column.HeaderMargin = new Thickness(0, 0, 0, 0);
				// The flag is set even when the extension is 0.
				column.IsExtendedHeader = true;
				foreach (FieldModelVM f in this.DetailsFieldPagesSetVM.Pages[pageno].Fields)
					if (f.INFODESCCODE.ToString() == column.FieldName) f.ExtendedHeight = column.ExtendedHeight;
			}
		}

		/// <summary>
		/// Clears overlay on every band below parentHeader and returns its columns and their
		/// matching fields to base height. parentHeader's own flag is left to the caller.
		/// </summary>
		private void ClearColumnExtensions(int pageno, FenvalixTemplateHeaderBandVM parentHeader)
		{
			foreach (FenvalixTemplateHeaderBandVM child in parentHeader.ChildBands)
			{
				child.AllowChildOverlay = false;
				this.ClearColumnExtensions(pageno, child);
			}
			foreach (FenvalixTemplateColumnVM column in parentHeader.ChildColumns)
			{
				column.ExtendedHeight = column.BaseHeight;
				column.IsExtendedHeader = false;
				foreach (FieldModelVM f in this.DetailsFieldPagesSetVM.Pages[pageno].Fields)
					if (f.INFODESCCODE.ToString() == column.FieldName) f.ExtendedHeight = column.ExtendedHeight;
			}
		}

		public void SetTextRotation(int pageno, FenvalixTemplateColumnVM colHeader, bool isVertical)
		{
			// The indexed column is looked up by ColID, so the change lands on the registered
			// instance even if the caller passed another object with the same ID.
			FenvalixTemplateColumnVM colHeaderRef = this._ColumnsIndexDicts[pageno][colHeader.ColID];
			if (isVertical)
			{
				colHeaderRef.HeaderAngle = -90;
			}
			else
			{
				colHeaderRef.HeaderAngle = 0;
			}
		}

		/// <summary>
		/// Merges two or more sibling bands into the first one: the others' columns and child bands
		/// are appended to it, and the others are removed from the sibling list and the band
		/// indexes. Entries in the caller's list after the first are set to null.
		/// </summary>
		public void JoinHeaders(int pageno, List<FenvalixTemplateHeaderBandVM> headers)
		{
			if (headers.Count < 2) return;
			// Check to see if all headers being joined are under the same parent
			// If not, no header joining allowed
			List<FenvalixTemplateHeaderBandVM> parents;
			// If the first header's parents cannot be found, no join happens and the page is only
			// reindexed.
			if (this.GetHeaderParents(pageno, headers[0], out parents))
			{
				if (parents.Count > 0)
				{
					// Parents - need to line them up to assure same parents.
					for (int i = 1; i < headers.Count; i++)
					{
						List<FenvalixTemplateHeaderBandVM> parentsJoin;
						// A header whose parents cannot be found skips this check and is still
						// joined.
						if (this.GetHeaderParents(pageno, headers[i], out parentsJoin))
						{
							// Bands can be joined only at the same depth and under the same
							// immediate parent.
							if ((parentsJoin.Count != parents.Count) || (parentsJoin[parentsJoin.Count - 1] != parents[parents.Count - 1]))
							{
								// Headers not under same parent.
								this.DataSvc.DialogService().ShowErrorMessage(
									"Headers being joined must be under the same parent headers.",
									"Invalid Join Request");
								return;
							}
						}
					}
				}
				// A parent count of 0 means the headers are top bands, and they are joined within
				// the page's top-level list.
				int parent = parents.Count - 1;
				ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> headerList = null;
				if (parent < 0)
				{
					// Top band
					headerList = this._pagedBandsCollection[pageno].PageBands;
				}
				else
				{
					headerList = parents[parent].ChildBands;
				}
				// Positions are numbered once before the join and again after it, so the survivors
				// end up with contiguous positions from 0.
				for (int pos = 0; pos < headerList.Count; pos++) headerList[pos].BandPosition = pos;
				// Now we have the header collection onto which we are joining
				// Update the first headerChildren to be a collection of all header childen and 
				// clear the rest.
				if (string.IsNullOrEmpty(headers[0].HeaderText)) headers[0].HeaderText = "New Band";
				// Only empty or null text is replaced; text that is only whitespace is kept.
				for (int i = 1; i < headers.Count; i++)
				{
					foreach (FenvalixTemplateColumnVM col in headers[i].ChildColumns) headers[0].ChildColumns.Add(col);
					foreach (FenvalixTemplateHeaderBandVM bnd in headers[i].ChildBands) headers[0].ChildBands.Add(bnd);
					headers[i].ChildBands.Clear();
					headers[i].ChildColumns.Clear();
					this._BandToColLinkDict[pageno].Remove(headers[i].BandID);
					this._BandsIndexDicts[pageno].Remove(headers[i].BandID);
					headerList.Remove(headers[i]);
					headers[i] = null;
				}
				for (int pos = 0; pos < headers[0].ChildBands.Count; pos++) headers[0].ChildBands[pos].BandPosition = pos;
				for (int pos = 0; pos < headerList.Count; pos++) headerList[pos].BandPosition = pos;
			}
			ReIndexBandedPage(pageno);
		}

		/// <summary>
		/// Replaces a band with one new band per child, first one per child band and then one per
		/// column, inserted where the band stood. The first new band keeps the band's text and the
		/// rest are named "New Band". Example: a band at position 2 with bands X and Y and column C
		/// becomes new bands at 2, 3 and 4.
		/// </summary>
		public void SplitHeader(int pageno, FenvalixTemplateHeaderBandVM header)
		{
			List<FenvalixTemplateHeaderBandVM> parents;
			if (this.GetHeaderParents(pageno, header, out parents))
			{
				// Got our parents in a list, so we know where to insert the new ones
				int parent = parents.Count - 1;
				ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> headerList = null;
				if (parent < 0)
				{
					// Top band
					headerList = this._pagedBandsCollection[pageno].PageBands;
				}
				else
				{
					headerList = parents[parent].ChildBands;
				}
				// Positions must be current here because the insert indexes below are derived from
				// header.BandPosition.
				for (int pos = 0; pos < headerList.Count; pos++) headerList[pos].BandPosition = pos;
				// Now we have the header collection into which new headers will be inserted

				// Can the selected header be split?
				// Doesn't have to be repeating, or column covered, or an existing band.
				// We can split one that is unstructured.
				// When splitting a header that has child bands, taking the cell under the selected
				// header divides into discreet bands (roll cages).  Those bands with children need
				// to be evaluated for children so additional bands are created if needed, but not
				// column bands.  The hierarchical nature is maintained.
				if (string.IsNullOrEmpty(header.HeaderText)) header.HeaderText = "New Band";
				// Each insert pushes the original band one slot right, while header.BandPosition
				// keeps its old value, so later inserts still land in order.
				for (int i = 0; i < header.ChildBands.Count; i++)
				{
					// Each new band copies the height and frozen state. It allows overlay if the
					// original did or if the original's text is only whitespace.
					var childBand = new FenvalixTemplateHeaderBandVM(new FenvalixTemplateHeaderBand()
					{
						HeaderHeight = (header.HeaderHeight),
						AllowChildOverlay = header.AllowChildOverlay || string.IsNullOrEmpty(header.HeaderText.Trim()),
						BandPosition = (header.BandPosition + i),
						ChildBands = new List<FenvalixTemplateHeaderBand>(),
						ChildColumns = new List<FenvalixTemplateColumn>(),
						Frozen = header.Frozen,
						HeaderText = (i == 0) ? header.HeaderText : "New Band",
					});
					childBand.BandID = Guid.NewGuid();
					this._BandsIndexDicts[pageno].Add(childBand.BandID, childBand);
					childBand.ChildBands.Add(header.ChildBands[i]);
					// Only the band index is updated; the new band gets no cross-reference or
					// field model entry here.
					headerList.Insert(header.BandPosition + i, childBand);
				}
				for (int i = 0; i < header.ChildColumns.Count; i++)
				{
					var childBand = new FenvalixTemplateHeaderBandVM(new FenvalixTemplateHeaderBand()
					{
						HeaderHeight = (header.HeaderHeight),
						AllowChildOverlay = header.AllowChildOverlay || string.IsNullOrEmpty(header.HeaderText.Trim()),
						BandPosition = (header.BandPosition + i),
						ChildBands = new List<FenvalixTemplateHeaderBand>(),
						ChildColumns = new List<FenvalixTemplateColumn>(),
						Frozen = header.Frozen,
						HeaderText = (i == 0) ? header.HeaderText : "New Band",
					});

					childBand.BandID = Guid.NewGuid();
					this._BandsIndexDicts[pageno].Add(childBand.BandID, childBand);
					childBand.ChildColumns.Add(header.ChildColumns[i]);
					// Columns are placed after the new bands made from child bands, which is why
					// ChildBands.Count is added to the insert index.
					headerList.Insert(header.BandPosition + header.ChildBands.Count + i, childBand);
				}
				// We now have double the number of bands we want - have to update all the band positions too.
				for (int pos = header.BandPosition; pos < headerList.Count; pos++) headerList[pos].BandPosition = pos;
				header.ChildBands.Clear();
				header.ChildColumns.Clear();
				headerList.Remove(header);
				this._BandToColLinkDict[pageno].Remove(header.BandID);
				this._BandsIndexDicts[pageno].Remove(header.BandID);
				// For a top band, headerList is this same page list, so the band was already
				// removed on the line above.
				this._pagedBandsCollection[pageno].PageBands.Remove(header);
				header = null;
			}
			ReIndexBandedPage(pageno);
		}
	}
}
