/*
 * Hosts a DevExpress Gantt view that lays event tasks out on a timeline and exports it as a JPG.
 * Before each redraw, GanttView_RequestTimescaleRulers picks the rulers for the current zoom and
 * keeps the last one in activeTimeScaleRuler. GetPrintDateRange then uses that ruler to pad the
 * export range. Export runs from the save dialog through GetPrintDateRange, PrintDateRange and
 * ExportToImage, then opens the file and stores its path. TaskContentTemplateSelector picks each
 * task's template from the view model's EventContent, and RefreshData forces that choice to run
 * again.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Gantt;
using DevExpress.Xpf.Gantt;
using DevExpress.Xpf.Grid;
using Fenvalix.Common;
using System.Windows.Threading;
using Microsoft.Win32;
using System.Globalization;

namespace Fenvalix.MainApp
{
	/// <summary>
	/// Interaction logic for TimelineView.xaml
	/// </summary>
	public partial class TimelineView : UserControl
	{
		/// <summary>
		/// Holds the last ruler added by the most recent RequestTimescaleRulers call. It stays null
		/// until that event fires, and GetPrintDateRange skips padding while it is null.
		/// </summary>
		private TimescaleRuler activeTimeScaleRuler;

		public TimelineView()
		{
			InitializeComponent();

		}


		/// <summary>
		/// Rulers are chosen by e.Zoom. At 30 days the view gets century and decade rulers, at 10
		/// days decade and year, at 20 days decade only, at 5 days year only, and below 1 day year
		/// and month. The ranges overlap, so zero, one or two rulers are added.
		/// </summary>
		void GanttView_RequestTimescaleRulers(object sender, RequestTimescaleRulersEventArgs e)
		{
			e.NonworkingDayVisibility = System.Windows.Visibility.Hidden;
			e.NonworkingTimeVisibility = System.Windows.Visibility.Hidden;
			// The list is cleared so that only the rulers below are shown.
			e.TimescaleRulers.Clear();
			if (e.Zoom > TimeSpan.FromDays(25))
				e.TimescaleRulers.Add(_CenturyRuler);
			if (e.Zoom > TimeSpan.FromDays(8))
				e.TimescaleRulers.Add(_DecadeRuler);
			if (e.Zoom < TimeSpan.FromDays(12))
				e.TimescaleRulers.Add(new TimescaleRuler(TimescaleUnit.Year, 1, 1, Double.PositiveInfinity));
			if (e.Zoom < TimeSpan.FromDays(1))
				e.TimescaleRulers.Add(new TimescaleRuler(TimescaleUnit.Month, 1, 1, Double.PositiveInfinity));


			// Save the active timescale ruler

			foreach (TimescaleRuler ruler in e.TimescaleRulers)
				activeTimeScaleRuler = ruler;
		}




		/// <summary>
		/// Each decade or century tick is labelled by its formatter as the start year followed by
		/// "'s".
		/// </summary>
		static readonly TimescaleRuler _DecadeRuler = new TimescaleRuler(TimescaleUnit.Year, 10, 30, Double.PositiveInfinity, new CustomDecadeFormatter());
		static readonly TimescaleRuler _CenturyRuler = new TimescaleRuler(TimescaleUnit.Year, 100, 30, Double.PositiveInfinity, new CustomCenturyFormatter());


		private void RadioButton_Click(object sender, RoutedEventArgs e)
		{
			// The refresh is queued at Background priority, so it runs after the higher-priority
			// dispatcher work still pending from the click.
			this.Dispatcher.InvokeAsync(new Action(() =>
			{
				this.RefreshData();
			}), DispatcherPriority.Background);
		}

		private void RefreshData()
		{
			// Assigning null first makes the next assignment a real property change, so the view
			// applies the template again and the selector is run for every task.
			this.timelineView.TaskContentTemplate = null;
			this.timelineView.TaskContentTemplate = Resources["TaskContentTemplate"] as DataTemplate;
		}


		/// <summary>
		/// Measures text width in device-independent units with the timeline's font family, style,
		/// weight and size. Trailing spaces are included, and null or empty text gives 0.
		/// </summary>
		private double MeasureStringWidth(string text)
		{
			// Check if the text is null or empty
			if (string.IsNullOrEmpty(text))
			{
				return 0; // Return 0 if text is empty
			}

			// Create a Typeface instance (font family, style, weight, stretch)
			Typeface typeface = new Typeface(
				new FontFamily(timelineView.FontFamily.ToString()), // Font Family
				timelineView.FontStyle, // Font Style
				timelineView.FontWeight, // Font Weight
				FontStretches.Normal // Font Stretch
			);

			// Create a FormattedText object for measuring
			FormattedText formattedText = new FormattedText(
				text, // Text Content
				CultureInfo.CurrentCulture, // Culture Info
				FlowDirection.LeftToRight, // Flow Direction
				typeface, // Typeface
				timelineView.FontSize, // Font Size
				Brushes.Black, // Text Color (brush)
				new NumberSubstitution(), // Number Substitution
				1 // Pixels Per Dip (1 for screen)
			);

			// Return the width of the text
			return formattedText.WidthIncludingTrailingWhitespace;
		}


		/// <summary>
		/// Scales by the factor through ticks, so 1 day times 50 gives 50 days. A negative factor
		/// gives a zero TimeSpan.
		/// </summary>
		private TimeSpan MultiplyTimeSpan(TimeSpan timeSpan, double factor)
		{
			if (factor < 0)
			{
				return default(TimeSpan);
			}

			// Calculate the multiplication result
			long resultTicks = (long)(timeSpan.Ticks * factor);

			// Return the new TimeSpan
			return TimeSpan.FromTicks(resultTicks);
		}



		/// <summary>
		/// The dates start as opposite sentinels, MaxValue for the start and MinValue for the end.
		/// The method returns true only if some task moved both of them.
		/// </summary>
		private bool GetPrintDateRange(out DateTime printStartDate, out DateTime printEndDate)
		{
			printStartDate = DateTime.MaxValue;
			printEndDate = DateTime.MinValue;

			TimeSpan ganttZoom = timelineView.Zoom;
			// Check if text name of any tasks is wider than the gantt view width.
			// Accordingly, adjust the printing end date value.
			foreach(var task in ((SubjectComparerViewModel)DataContext).TimeLineSource)
			{
				string text = string.Empty;
				double textWidth = 0;
				switch (((SubjectComparerViewModel)DataContext).EventContent)
				{
					case EEventContent.actualName:
						text = task.ActualName;
						break;
					case EEventContent.location:
						text = task.PlaceSummary;
						break;
					case EEventContent.eventDate:
						text = task.EventDate;
						break;
				}
				
				if (!string.IsNullOrEmpty(text))
				{
					textWidth = MeasureStringWidth(text);
				}

				if (textWidth > 0 && task.FinishDate != null)
				{
					// The label width is treated as a count of zoom steps beyond the finish date.
					// A 120-wide label at a 1-day zoom moves the end 120 days past FinishDate.
					DateTime addedEnd = (task.FinishDate ?? DateTime.Now) + MultiplyTimeSpan(ganttZoom, textWidth);
					if (addedEnd > printEndDate)
					{
						printEndDate = addedEnd;
					}
				}

				if (task.FinishDate != null && task.FinishDate > printEndDate)
				{
					printEndDate = task.FinishDate ?? DateTime.MinValue;
				}
				// A baseline finish within 10 days of DateTime.MaxValue is ignored.
				if (task.BaselineFinishDate != null && task.BaselineFinishDate > printEndDate && task.BaselineFinishDate < DateTime.MaxValue.Subtract(new TimeSpan(10, 0, 0, 0)))
				{
					printEndDate = task.BaselineFinishDate ?? DateTime.MinValue;
				}

				// Repeat the logic for the start dates.
				// Check any changes are needed.

				if (task.StartDate != null && printStartDate > task.StartDate)
				{
					printStartDate = task.StartDate ?? DateTime.MaxValue;
				}
				if (task.BaselineStartDate != null && printStartDate > task.BaselineStartDate)
				{
					printStartDate = task.BaselineStartDate ?? DateTime.MaxValue;
				}
			}

			// Add 1 unit time to print start and end dates, if needed.
			if (printEndDate > DateTime.MinValue && printStartDate < DateTime.MaxValue && activeTimeScaleRuler != null)
			{
				TimescaleUnit unit = activeTimeScaleRuler.Unit;
				// Year, None and any unlisted unit keep 365 days.
				TimeSpan unitTime = new TimeSpan(365, 0, 0, 0);
				TimeSpan addTime = default(TimeSpan);

				switch (unit)
				{
					case TimescaleUnit.Year:
						unitTime = new TimeSpan(365, 0, 0, 0);
						addTime = MultiplyTimeSpan(unitTime, activeTimeScaleRuler.Count);
						break;
					case TimescaleUnit.Semester:
						unitTime = new TimeSpan(182, 0, 0, 0);
						break;
					case TimescaleUnit.Quarter:
						unitTime = new TimeSpan(91, 0, 0, 0);
						break;
					case TimescaleUnit.Month:
						unitTime = new TimeSpan(30, 0, 0, 0);
						break;
					case TimescaleUnit.Week:
						unitTime = new TimeSpan(7, 0, 0, 0);
						break;
					case TimescaleUnit.Day:
						unitTime = new TimeSpan(1, 0, 0, 0);
						break;
					case TimescaleUnit.Hour:
						unitTime = new TimeSpan(1, 0, 0);
						break;
					case TimescaleUnit.Minute:
						unitTime = new TimeSpan(0, 1, 0);
						break;
					case TimescaleUnit.Second:
						unitTime = new TimeSpan(0, 0, 1);
						break;
					case TimescaleUnit.None:
						break;
					default:
						break;
				}

				// For a decade ruler with Count 10, this adds 3650 days to each side. A Month
				// ruler with Count 1 adds 30 days.
				addTime = MultiplyTimeSpan(unitTime, activeTimeScaleRuler.Count);

				printEndDate = printEndDate.Add(addTime);
				printStartDate = printStartDate.Subtract(addTime);
			}

			// This is false when no task supplied a start or a finish date.
			return printEndDate > DateTime.MinValue && printStartDate < DateTime.MaxValue;
		}


		private void ExportMenuItem_Click(object sender, RoutedEventArgs e)
		{
			string initialPath = ((SubjectComparerViewModel)DataContext).GetJpgExportPath();
			SaveFileDialog saveFileDialog = new SaveFileDialog
			{
				Filter = "Jpg files (*.jpg)|*.jpg",
				Title = "Select file to export as JPG:",
				AddExtension = true,
				DefaultExt = "jpg",
				CheckPathExists = true,
				OverwritePrompt = true,
				ValidateNames = true,
				InitialDirectory = initialPath
			};

			// A null dialog result counts as a cancel.
			if (saveFileDialog.ShowDialog() ?? false)
			{
				try
				{
					DateTime printStartDate, printEndDate;
					if (GetPrintDateRange(out printStartDate, out printEndDate))
					{
						// Set the PrintDateRange property to utilize the extended chart canvas.

						timelineView.PrintDateRange = new DateTimeRange(printStartDate, printEndDate);
					}
					else
					{
						// With no range, the print range is cleared before exporting.
						timelineView.PrintDateRange = null;
					}

					var jpgPath = saveFileDialog.FileName;
					timelineView.ExportToImage(jpgPath);
					// Opens the saved image with the shell's default handler. The folder is stored
					// only after export and opening both succeed.
					Process.Start(jpgPath);
					((SubjectComparerViewModel)DataContext).SetJpgExportPath(saveFileDialog.FileName);
				}
				catch (Exception err)
				{
					// Any failure in export or opening is logged and shown as a non-critical
					// message, and the stored path is left unchanged.
					LogUtil.Log("Error occurred while generating a jpg image from Subject Comparer.", ELogPriority.Error);
					LogUtil.LogException(err);
					((SubjectComparerViewModel)DataContext).GetDialogService().ShowNonCriticalExceptionMessage("An error occurred while generating the jpg image.",
						"Contact Fenvalix Support.",
						err.Message, true, null);
				}
			}
		}
		private void ZoomIn_Click(object sender, RoutedEventArgs e)
		{
			timelineGantt.View.ZoomIn();
		}

		private void ZoomOut_Click(object sender, RoutedEventArgs e)
		{
			timelineGantt.View.ZoomOut();
		}

		private void timelineGantt_PreviewKeyDown(object sender, KeyEventArgs e)
		{
			// Both the numeric keypad and main keyboard plus and minus keys are handled. Modifiers
			// must equal Control exactly, so Ctrl+Shift does not zoom.
			if (e.Key == Key.Add && Keyboard.Modifiers == ModifierKeys.Control)
			{
				ZoomIn_Click(sender, e);
				e.Handled = true;  // Prevent the DevExpress control from also handling this
			}
			else if (e.Key == Key.OemPlus && Keyboard.Modifiers == ModifierKeys.Control)
			{
				ZoomIn_Click(sender, e);
				e.Handled = true;
			}
			else if (e.Key == Key.Subtract && Keyboard.Modifiers == ModifierKeys.Control)
			{
				ZoomOut_Click(sender, e);
				e.Handled = true;
			}
			else if (e.Key == Key.OemMinus && Keyboard.Modifiers == ModifierKeys.Control)
			{
				ZoomOut_Click(sender, e);
				e.Handled = true;
			}
		}
	}

	/// <summary>
	/// Formats a DateTimeRange as its start year plus "'s", so a range starting in 1990 shows
	/// "1990's". Any other argument gives null.
	/// </summary>
	public class CustomDecadeFormatter : IFormatProvider, ICustomFormatter
	{
		public string Format(string format, object arg, IFormatProvider formatProvider)
		{
			if (arg is DateTimeRange)
			{
				var value = (DateTimeRange)arg;
				return $"{value.Start:yyyy}'s";
			}
			return null;
		}

		public object GetFormat(Type formatType)
		{
			// Returns itself as the custom formatter and defers every other format type to the
			// current culture.
			if (formatType == typeof(ICustomFormatter)) return this;
			return CultureInfo.CurrentCulture.GetFormat(formatType);
		}
	}

	/// <summary>
	/// Uses the same format as the decade formatter, so a century starting in 1900 shows "1900's".
	/// </summary>
	public class CustomCenturyFormatter : IFormatProvider, ICustomFormatter
	{
		public string Format(string format, object arg, IFormatProvider formatProvider)
		{
			if (arg is DateTimeRange)
			{
				var value = (DateTimeRange)arg;
				return $"{value.Start:yyyy}'s";
			}
			return null;
		}

		public object GetFormat(Type formatType)
		{
			if (formatType == typeof(ICustomFormatter)) return this;
			return CultureInfo.CurrentCulture.GetFormat(formatType);
		}
	}

    /// <summary>
    /// Maps the view model's EventContent to the matching template. Items that are not
    /// EventTaskModel, and unlisted EventContent values, fall back to the base selector.
    /// </summary>
    public class TaskContentTemplateSelector : DataTemplateSelector
    {
        public DataTemplate NameTemplate { get; set; }
        public DataTemplate LocationTemplate { get; set; }
		public DataTemplate DateTemplate { get; set; }

		public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            var task = item as EventTaskModel;
            if (task != null)
            {
				// The task's DataContext is cast directly to SubjectComparerViewModel.
				switch (((SubjectComparerViewModel)task.DataContext).EventContent)
				{
					case EEventContent.actualName:
						return NameTemplate;
					case EEventContent.location:
						return LocationTemplate;
					case EEventContent.eventDate:
						return DateTemplate;
				}
            }
            return base.SelectTemplate(item, container);
        }
    }
}
