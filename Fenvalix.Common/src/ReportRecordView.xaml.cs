/*
 * Edits the settings of one report in a dialog that binds to its own properties. The constructor
 * copies the passed values, shows the standard flag and report ID editors only when editing is
 * allowed, and builds TemplateGroups from the report template code so the navigation list offers
 * the groups that fit that kind of report. It turns the incoming group code into a list index,
 * NavSelection, and Button_Click turns the chosen index back into NavigationGroup before closing
 * with a true result. IsModified turns true once a notification for any other property is raised
 * while a handler is attached.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using DevExpress.Xpf.Core;

namespace Fenvalix.Common
{
    /// <summary>
    /// One entry of the navigation group list: Desc is the text shown and templateGroupCode the
    /// value written back into NavigationGroup; every entry built here has IntValue 0.
    /// </summary>
    public class NavTemplateGroup
    {
        public int IntValue { get; set; }

        public long templateGroupCode { get; set; }

        public string Desc { get; set; }
    }

    public partial class ReportRecordView : ThemedWindow, INotifyPropertyChanged
	{
		/// <summary>
		/// These are plain auto-properties without notification, so changing them through bindings
		/// does not by itself set IsModified.
		/// </summary>
		public string ReportTitle { get; set; }
		public string Description { get; set; }

		public long ReportType { get; set; }
		public int NavSelection { get; set; }
		public long NavigationGroup { get; set; }
		public bool UseCache { get; set; }
		public bool Standard { get; set; }
		public string ReportID { get; set; }
		public long SORTORDER { get; set; }

		public List<EnumLabelBinder> LReportTypes { get; set; }

		public List<NavTemplateGroup> TemplateGroups { get; set; }

		public ReportRecordView(string title, string desc, long rptType, long reportTemplCode, long templateGroup, bool useCache, bool canEdit, bool standard, string reportID, long sortOrder)
		{
			InitializeComponent();

			// The window is its own DataContext, so XAML bindings resolve against the properties
			// of this class.
			DataContext = this;

			ReportTitle = title;
			Description = desc;
			ReportType = rptType;
			UseCache = useCache;
			Standard = standard;
			ReportID = reportID;
			SORTORDER = sortOrder;
			// Content and window size are scaled together so the zoomed layout is not clipped.
			double zoomScale = FenvalixGlobal.ZoomScale;
			((FrameworkElement)Content).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
			Height *= zoomScale;
			Width *= zoomScale;
			// Only these three properties are announced; if a handler is already attached, each
			// announcement also sets IsModified to true.
			NotifyPropertyChanged("ReportTitle");
			NotifyPropertyChanged("Description");
			NotifyPropertyChanged("ReportType");
			// stdBox and rptIDEdit appear only for callers allowed to edit; Collapsed also removes
			// the space they would take in the layout.
			if (canEdit)
			{
				stdBox.Visibility = Visibility.Visible;
				rptIDEdit.Visibility = Visibility.Visible;
			}
			else
			{
				stdBox.Visibility = Visibility.Collapsed;
				rptIDEdit.Visibility = Visibility.Collapsed;
			}

			LReportTypes = EnumBindingExt.GetEnumList<EReportTypes>();
			TemplateGroups = new List<NavTemplateGroup>();
			// Every branch, including default, puts a code-0 "All ..." entry first, so index 0
			// always exists and stands for no specific group. Subject reports get five more
			// specific groups, information-record reports one more, the rest none.
			switch (reportTemplCode)
			{
				case Constants.SUBJECT_REPORTS_GROUP:
				case Constants.SUBJECT_REC_REPORTS_GROUP:
				case Constants.SUBJECT_LIST_REPORTS_GROUP:

					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Subject Types", templateGroupCode = 0, IntValue = 0 } );
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "People", templateGroupCode = Constants.PEOPLE_GROUP, IntValue = 0 });
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "Businesses", templateGroupCode = Constants.BUSINESSES_GROUP, IntValue = 0 });
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "Buildings", templateGroupCode = Constants.BUILDINGS_GROUP, IntValue = 0 });
                    TemplateGroups.Add(new NavTemplateGroup() { Desc = "Ships", templateGroupCode = Constants.SHIPS_GROUP, IntValue = 0 });
                    TemplateGroups.Add(new NavTemplateGroup() { Desc = "Artifacts", templateGroupCode = Constants.ARTIFACTS_GROUP, IntValue = 0 });
                    break;
				case Constants.INFOREC_REPORTS_GROUP:
				case Constants.INFOREC_REC_REPORTS_GROUP:
				case Constants.INFOREC_LIST_REPORTS_GROUP:

					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Information Records", templateGroupCode = 0, IntValue = 0 } );
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "Images & Recordings", templateGroupCode = Constants.IMAGES_GROUP, IntValue = 0 });
					break;
				case Constants.SOURCE_REPORTS_GROUP:
				case Constants.SOURCE_REC_REPORTS_GROUP:
				case Constants.SOURCE_LIST_REPORTS_GROUP:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Records", templateGroupCode = 0, IntValue = 0 } );
					break;
				case Constants.REPOS_REPORTS_GROUP:
				case Constants.REPOS_REC_REPORTS_GROUP:
				case Constants.REPOS_LIST_REPORTS_GROUP:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Records", templateGroupCode = 0, IntValue = 0 } );
					break;
				case Constants.PROJECT_REPORTS_GROUP:
				case Constants.PROJECT_REC_REPORTS_GROUP:
				case Constants.PROJECT_LIST_REPORTS_GROUP:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Projects", templateGroupCode = 0, IntValue = 0 } );
					break;
				case Constants.OBJECTIVE_REPORTS_GROUP:
				case Constants.OBJECTIVE_REC_REPORTS_GROUP:
				case Constants.OBJECTIVE_LIST_REPORTS_GROUP:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Objectives", templateGroupCode = 0, IntValue = 0 } );
					break;
				case Constants.TASK_REPORTS_GROUP:
				case Constants.TASK_REC_REPORTS_GROUP:
				case Constants.TASK_LIST_REPORTS_GROUP:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Tasks", templateGroupCode = 0, IntValue = 0 } );
					break;
				case Constants.OTHER_REPORTS_GROUP:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Types", templateGroupCode = 0, IntValue = 0 } );
					break;
				case Constants.MEDIA_REPORTS_GROUP:
				case Constants.MEDIA_REC_REPORTS_GROUP:
				case Constants.MEDIA_LIST_REPORTS_GROUP:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Media Types", templateGroupCode = 0, IntValue = 0 } );
					break;
				case Constants.EXTFILES_REPORTS_GROUP:
				case Constants.EXTFILES_REC_REPORTS_GROUP:
				case Constants.EXTFILES_LIST_REPORTS_GROUP:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All File Tyeps", templateGroupCode = 0, IntValue = 0 } );
					break;
				default:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All File Tyeps", templateGroupCode = 0, IntValue = 0 } );
					break;
			   }

			// Maps the incoming group code to its list position; with no break the last match
			// wins, and an unmatched code leaves the first entry selected. For a subject report
			// whose templateGroup matches only the Buildings entry, NavSelection becomes 3.
			NavigationGroup = templateGroup;
			NavSelection = 0;		// init to first list element
			for (int ih = 0; ih < TemplateGroups.Count; ih++)	// read from run time list
			{
				if (NavigationGroup == TemplateGroups[ih].templateGroupCode)
				{
					NavSelection = ih;
				}
			}
		}

		private bool isModified = false;
		/// <summary>
		/// The setter raises a notification only on a real change, so setting the same value again
		/// does nothing.
		/// </summary>
		public bool IsModified
		{
			get { return isModified; }
			set
			{
				if (value != isModified)
				{
					isModified = value;
					NotifyPropertyChanged("IsModified");
				}
			}
		}

		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// Every notification except one for IsModified itself sets IsModified to true; that nested
		/// call raises IsModified once and stops at the name check, so there is no endless
		/// recursion. With no handler attached nothing is raised and IsModified stays as it was.
		/// </summary>
		protected void NotifyPropertyChanged([CallerMemberName] String propertyName = "")
		{
			if (PropertyChanged != null)
			{
				PropertyChanged(this, new PropertyChangedEventArgs(propertyName));

				//If the IsModified property changed, we don't mark it modified
				if (propertyName != "IsModified")
					IsModified = true;
			}
		}

		private void Button_Click(object sender, RoutedEventArgs e)
		{
			// NavSelection must be a valid index into TemplateGroups or the indexer throws; the
			// chosen entry's code becomes the value the caller reads from NavigationGroup.
			NavigationGroup = TemplateGroups[NavSelection].templateGroupCode;
			DialogResult = true;
		}
	}
}
