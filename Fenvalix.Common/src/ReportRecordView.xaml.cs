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
    public class NavTemplateGroup
    {
        public int IntValue { get; set; }

        public long templateGroupCode { get; set; }

        public string Desc { get; set; }
    }

    public partial class ReportRecordView : ThemedWindow, INotifyPropertyChanged
	{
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

		/// <summary>
		/// reportTemplCode picks which navigation groups are offered, and templateGroup is matched
		/// against their codes to preselect one.
		/// </summary>
		public ReportRecordView(string title, string desc, long rptType, long reportTemplCode, long templateGroup, bool useCache, bool canEdit, bool standard, string reportID, long sortOrder)
		{
			InitializeComponent();

			DataContext = this;

			ReportTitle = title;
			Description = desc;
			ReportType = rptType;
			UseCache = useCache;
			Standard = standard;
			ReportID = reportID;
			SORTORDER = sortOrder;
			// The content is scaled and the window grown by the same factor so the scaled content
			// still fits. For example, zoom 1.25 turns 460x360 into 575x450.
			double zoomScale = FenvalixGlobal.ZoomScale;
			((FrameworkElement)Content).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
			Height *= zoomScale;
			Width *= zoomScale;
			// Plain auto-properties raise no change events, so the bound fields are announced
			// here. If a listener is attached, each call also sets IsModified to true.
			NotifyPropertyChanged("ReportTitle");
			NotifyPropertyChanged("Description");
			NotifyPropertyChanged("ReportType");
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
			// Each group of case labels shares one list. The first entry always has code 0, and
			// unknown codes fall to the default single entry, so the list is never empty and index
			// 0 is always valid.
			switch (reportTemplCode)
			{
				case 222189547906090553L:
				case 223457779808357841L:
				case 223457817010915066L:

					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Subject Types", templateGroupCode = 0, IntValue = 0 } );
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "People", templateGroupCode = 50919782746606561, IntValue = 0 });
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "Businesses", templateGroupCode = 50919782746344993, IntValue = 0 });
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "Buildings", templateGroupCode = 50919782746533625, IntValue = 0 });
                    TemplateGroups.Add(new NavTemplateGroup() { Desc = "Ships", templateGroupCode = 200522600511637897, IntValue = 0 });
                    TemplateGroups.Add(new NavTemplateGroup() { Desc = "Artifacts", templateGroupCode = 200522633360880048, IntValue = 0 });
                    break;
				case 222189675071699035L:
				case 223457996854470768L:
				case 223458184393465657L:

					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Information Records", templateGroupCode = 0, IntValue = 0 } );
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "Images & Recordings", templateGroupCode = 50919782746216930, IntValue = 0 });
					break;
				case 222189724222748428L:
				case 223458837172730157L:
				case 223458848489601616L:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Records", templateGroupCode = 0, IntValue = 0 } );
					break;
				case 222189833739529908L:
				case 223458912287023746L:
				case 223458927595998034L:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Records", templateGroupCode = 0, IntValue = 0 } );
					break;
				case 222188855211987091L:
				case 223459036385755448L:
				case 223459049951370593L:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Projects", templateGroupCode = 0, IntValue = 0 } );
					break;
				case 222188919774534357L:
				case 223459075632221701L:
				case 223459089547281081L:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Objectives", templateGroupCode = 0, IntValue = 0 } );
					break;
				case 222189144048679426L:
				case 223459222455182307L:
				case 223459303811382814L:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Tasks", templateGroupCode = 0, IntValue = 0 } );
					break;
				case 222189896813385245L:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Types", templateGroupCode = 0, IntValue = 0 } );
					break;
				case 223459395275022184L:
				case 223459778015198384L:
				case 223459804901736673L:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All Media Types", templateGroupCode = 0, IntValue = 0 } );
					break;
				case 223459478187491773L:
				case 223459518108962065L:
				case 223459552308998883L:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All File Tyeps", templateGroupCode = 0, IntValue = 0 } );
					break;
				default:
					TemplateGroups.Add(new NavTemplateGroup() { Desc = "All File Tyeps", templateGroupCode = 0, IntValue = 0 } );
					break;
			   }

			NavigationGroup = templateGroup;
			// If no code matches templateGroup, the first entry (code 0) stays selected. If two
			// entries matched, the later one would win.
			NavSelection = 0;		// init to first list element
			for (int ih = 0; ih < TemplateGroups.Count; ih++)	// read from run time list
			{
				if (NavigationGroup == TemplateGroups[ih].templateGroupCode)
				{
					NavSelection = ih;
				}
			}
		}

		/// <summary>
		/// Only changes are announced. This stops the recursion between this setter and
		/// NotifyPropertyChanged.
		/// </summary>
		private bool isModified = false;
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
		/// Any property other than IsModified marks the dialog modified. Nothing happens while no
		/// handler is attached.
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
			// The selected index is turned back into a group code only when OK is pressed.
			// NavSelection must be within TemplateGroups.
			NavigationGroup = TemplateGroups[NavSelection].templateGroupCode;
			DialogResult = true;
		}
	}
}
