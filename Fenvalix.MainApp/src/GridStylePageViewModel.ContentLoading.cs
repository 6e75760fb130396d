using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
	/// <summary>
	/// This page is closed to GridViewPageViewModel - another experiment on variable column widths.  It  worked - it works.
	/// </summary>
	public partial class GridStylePageViewModel : FenvalixPanelViewModel
	{
		public void LoadContentData()
		{
			_CommandInProgress = false;

			SetNameInfoDescriptors();

			SortComparers = new SortComparers();

			ContentDataSet = _DataService.GetCurrentDocument().DetailContent.Records;

			// Each row's name parts are blanked first, so a row with no matching field ends with
			// empty strings instead of values from an earlier load.
			foreach (dynamic pRow in ContentDataSet)
			{
				pRow.Surname = "";
				pRow.GivenName = "";
				pRow.Title = "";
				pRow.Suffix = "";

				IDictionary<string, object> pModel = pRow.Model as IDictionary<string, object>;

				((ValidatingExpandoVM)pRow).Validations.Clear();    // Clear Error Display

				//   EXPERIMENTAL PATTERN - pass the FIELDSET up from the Details
				//   FIELDSET includes specific / non generic Pages

				foreach (FieldSetModelVM pFieldSet in _DataService.GetCurrentDetailsLayout().Pages)
				{
					foreach (FieldModelVM pFieldModel in pFieldSet.Fields)
					{
						// Repeating fields are skipped unless the page number is zero or below, so
						// only those fields add checks or name parts.
						if (!pFieldModel.IsRepeatingField || pFieldSet.Page <= 0)   // repeating fields dont show on Val page
						{
							string sFieldNo = pFieldModel.INFODESCCODE.ToString();

							if (!String.IsNullOrEmpty(pFieldModel.VALIDATION))
							{
								((ValidatingExpandoVM)pRow).Validations.Add(sFieldNo, pFieldModel.VALIDATION);
							}


							// FIELDS
							if (pModel.ContainsKey(sFieldNo))
							{

								// When several fields share one type code, the last one met in
								// page and field order sets the name part.
								if (pFieldModel.INFOTYPECODE == LastnameTypeCode)
								{
									pRow.Surname = pRow[sFieldNo].ToString();
								}

								if (pFieldModel.INFOTYPECODE == FirstnameTypeCode)
								{
									pRow.GivenName = pRow[sFieldNo].ToString();
								}

								if (pFieldModel.INFOTYPECODE == PrefixTypeCode)
								{
									pRow.Title = pRow[sFieldNo].ToString();
								}

								if (pFieldModel.INFOTYPECODE == SuffixTypeCode)
								{
									pRow.Suffix = pRow[sFieldNo].ToString();
								}

							}
						}
					}
				}

				((ValidatingExpandoVM)pRow).Validate();
			}
		}

		public Size MeasureString(string candidate)
		{
			var formattedText = new FormattedText(
				candidate,
				CultureInfo.CurrentCulture,
				FlowDirection.LeftToRight,
				Typeface,
				TypeFontSize,
				Brushes.Black,
				DpiScale);

			return new Size(formattedText.Width, formattedText.Height);
		}


		/// <summary>
		/// experiment with row headers - controlled like DGV
		/// first take on impose a max on rows - it kind of roughly works
		/// </summary>
		/// <param name="msg"></param>
		void UpdateRowHeader(UpdateSubjectNameMessage msg)
		{
			RowHeaderWidth = CalculateRowHeaderWidth();
		}

		/// <summary>
		/// Result is at least 125 and at most 300. Under 100 rows it fits the widest label plus 40;
		/// a null set or 100 or more rows gives a flat 180, capped the same way.
		/// </summary>
		private double CalculateRowHeaderWidth()
		{
			double maxWidth = 125;  // standard starting width

			if (_contentData != null && _contentData.Count < 100)
			{  // only works up to  100
				foreach (dynamic LEL in _contentData)
				{

					string nameString = LEL["ROWHEADER"].ToString();

					if (!String.IsNullOrEmpty(nameString))
					{
						// The 40 adds room for left and right padding around the measured text.
						double len = MeasureString(nameString).Width + 40;

						if (len > maxWidth)
						{      // add a bit for left / right padding
							maxWidth = len;
						}
					}
				}
			}
			else
			{
				maxWidth = 180;
			}

			if (maxWidth > 300)
				maxWidth = 300;

			return maxWidth;

		}
	}
}
