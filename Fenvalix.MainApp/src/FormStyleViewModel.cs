/*
 * Backs a dynamic form panel whose fields, content record and detail record index are exposed as
 * properties that raise change notifications by name. The constructor keeps the four injected
 * services, calls RefreshData, creates an empty field collection and builds the media and URL
 * commands. It then subscribes to six message types on the shared Messenger, so form edits,
 * lookups and field updates arriving from elsewhere are routed to handler methods. The two
 * text-measuring helpers depend on the typeface, font size and DPI properties being set first.
 * Detail-reload messages are acted on only by the matching detail-level instance.
 */
#region USING DIRECTIVES

using System;
using System.Globalization;
using System.Linq;
using System.Windows;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System.Windows.Media;
using System.Dynamic;
using System.Xml.Serialization;
using Fenvalix.ReportService;
using System.ComponentModel.Design;
using Fenvalix.Models;
using DevExpress.XtraReports.UI;
using DevExpress.Mvvm.Native;
using DevExpress.Mvvm.UI;
using CommonServiceLocator;
using DevExpress.Utils;
using System.Windows.Forms;
using System.Windows.Controls;
#endregion // USING DIRECTIVES

namespace Fenvalix.MainApp
{
	/// <summary>
	/// Defines the view model for the dynamic form
	/// </summary>
	public partial class FormStyleViewModel : FenvalixPanelViewModel
	{
		#region FIELDS
		IDataService _DataService = null;
		IConfigService _ConfigService = null;
		IFenvalixDialogService _DialogService = null;
		IMediaService _MediaService = null;
		ValidatingObservableCollection<FormFieldModel> _formFields = null;
		ChangeTrackingCollection<FieldModelVM> _fieldsCollection = null;
		/// <summary>
		/// Stored as object but exposed through ContentDataRecord as dynamic, so member access on
		/// whichever record type is held is resolved at run time.
		/// </summary>
		object _contentData = null;/*ContentDataModelVM, "ProjectVM", "ObjectiveVM", "TaskVM"*/
		DocumentDataModelVM _CurrentDocument = null;
		SOURCEVM _CurrentSource = null;
		PROJECTVM _CurrentProject = null;
		RESEARCHOBJECTIVEVM _CurrentObjective = null;
		RESEARCHTASKVM _CurrentTask = null;
		bool fieldValueLoading = false;
		#endregion // FIELDS

		#region PROPERTIES

		public DelegateCommand OpenMediaPanelCommand { get; set; }
		public DelegateCommand<object> LaunchURLCommand { get; set; }

		public ETemplateLevelType ViewModelLevel { get; set; }
		public EEditorContext ViewModelEditorContext { get; set; }

		public ChangeTrackingCollection<FieldModelVM> FieldsCollection
		{
			get { return _fieldsCollection; }
			set
			{
				_fieldsCollection = value;
				this.RaisePropertyChanged("FieldsCollection");
			}
		}

		public ValidatingObservableCollection<FormFieldModel> FormFields
		{
			get { return _formFields; }
			set
			{
				_formFields = value;
				this.RaisePropertyChanged("FormFields");
			}
		}

		public dynamic ContentDataRecord
		{
			get { return _contentData; }
			set
			{
				_contentData = value;
				this.RaisePropertyChanged("ContentDataRecord");
			}
		}

		public double CurrentOverallGridWidth { get; set; } = 0;
		public int CurrentDetailContentDataRec { get; set; } = 0;

		public Typeface Typeface { get; set; }
		public double TypeFontSize { get; set; }
		public Typeface Typeface2 { get; set; }
		public double TypeFontSize2 { get; set; }
		public double DpiScale { get; set; }
		public string KeyName { get; set; }

		/// <summary>
		/// Reads the options from the config service on every access rather than caching them, so a
		/// changed setting shows up on the next read.
		/// </summary>
		public bool IsCaseSensitiveAutoFill { get => _ConfigService.GetOptions().IsCaseSensitiveAutoFill; }
		#endregion // PROPERTIES

		#region INITIALZATION
		/// <summary>
		/// Creates the view model.
		/// </summary>
		/// <param name="dataService"></param>
		/// <param name="configService"></param>
		/// <param name="dialogService"></param>
		/// <param name="mediaService"></param>
		public FormStyleViewModel(IDataService dataService, IConfigService configService, IFenvalixDialogService dialogService, IMediaService mediaService)
		{
			_DataService = dataService;
			_ConfigService = configService;
			_DialogService = dialogService;
			_MediaService = mediaService;

			this.RefreshData();

			_formFields = new ValidatingObservableCollection<FormFieldModel>();

			// The CanExecute delegate returns true, so the command is always enabled.
			OpenMediaPanelCommand = new DelegateCommand(ExecuteOpenMediaPanel, () => true);

			// CanExecute is routed through CanLaunchURL, so bound controls are disabled while
			// there is no usable parameter.
			LaunchURLCommand = new DelegateCommand<object>(ExecuteLaunchURL, CanLaunchURL);


			//Currently editted record's data coming in from the form to save
			Messenger.Default.Register<FormFieldChangeMessage>(this,
				(msg => PostData(msg)));
			// Every registration uses this instance as the recipient and receives every broadcast
			// of its message type, so filtering by level or context must happen inside each
			// handler, as ResetDetailData does.
			Messenger.Default.Register<LoadFormDetailsDataMessage>(this,
				(msg => ResetDetailData(msg)));

			//Change the info type value upon completion of the lookup
			Messenger.Default.Register<ChangeInfoTypeValueMessage>(this,
				(msg => ChangeInfoTypeValue(msg)));
			Messenger.Default.Register<UpdateHiddenFieldMessage>(this,
				(msg => UpdateDynamicField(msg)));
			Messenger.Default.Register<UpdateActualNameMessage>(this,
				(msg => UpdateActualNames(msg)));
			Messenger.Default.Register<FormUpdateNeededMessage>(this,
				(msg => UpdateFormValue(msg)));
		}

		private bool CanLaunchURL(object param)
		{
			// A null parameter gives false, and so does an object whose ToString is empty; an
			// object with non-empty text gives true.
			return (param != null) && !String.IsNullOrEmpty(param.ToString());
		}

		private void ExecuteLaunchURL(object param)
		{
			// Assumes CanLaunchURL has already excluded null; a direct call with null would throw
			// on ToString.
			_MediaService.DisplayFile(param.ToString(), EMediaType.URL);
		}


		public Size MeasureString(string candidate)
		{
			// Measures with the current culture and left-to-right flow; Typeface, TypeFontSize and
			// DpiScale (used as pixels per dip) must be set before calling, and the brush has no
			// effect on the size.
			var formattedText = new FormattedText(
				candidate,
				CultureInfo.CurrentCulture,
				System.Windows.FlowDirection.LeftToRight,
				Typeface,
				TypeFontSize,
				Brushes.Black,
				DpiScale);

			// FormattedText.Width leaves out trailing whitespace, so "ab " and "ab" measure the
			// same width.
			return new Size(formattedText.Width, formattedText.Height);
		}
		/// <summary>
		/// Same measurement as MeasureString but using the second typeface and font size, for text
		/// drawn in a second style.
		/// </summary>
		public Size MeasureString2(string candidate)
		{
			var formattedText = new FormattedText(
				candidate,
				CultureInfo.CurrentCulture,
				System.Windows.FlowDirection.LeftToRight,
				Typeface2,
				TypeFontSize2,
				Brushes.Black,
				DpiScale);

			return new Size(formattedText.Width, formattedText.Height);
		}


		/// <summary>
		/// PRIVATE: Called when editing the detail data, to reset the editting detail record
		/// </summary>
		/// <param name="msg"></param>
		private void ResetDetailData(LoadFormDetailsDataMessage msg)
		{
			// All three tests must pass; for example, a Details-level instance whose editor
			// context differs from the message's ignores it.
			if (ViewModelLevel == msg.Level &&
				ViewModelLevel == ETemplateLevelType.Details &&
				ViewModelEditorContext == msg.EditorContext)
			{
				// The index is stored first, so it is already in place when LoadData runs.
				this.CurrentDetailContentDataRec = msg.DetailRecordIdx;
				// Always loads with the Raw editor context, whatever context the message carried.
				LoadData(ETemplateLevelType.Details, EEditorContext.Raw, msg.IsNew);
			}
		}

		#endregion // INITIALZATION
	}
}
