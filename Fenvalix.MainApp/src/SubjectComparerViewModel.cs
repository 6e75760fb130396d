/*
 * Builds the data for a side-by-side comparison of several subjects: a Gantt-style timeline of
 * each subject's recorded events, and a grid showing which family groups link the subjects as
 * parents or children. Assigning SubjectList runs SetupTimeline, which calls AddSubjectItems once
 * per subject; each call loads every document linked to that subject and fills the shared
 * FamilySubjects and FamilyInfoRecs dictionaries and the _timeLineItems list. After all subjects
 * are processed, SetupTimeline numbers the grid's columns and rows, and GetParentChildDisplayData
 * reads those numbers to place cells. The class also resolves the folder for JPG exports and
 * answers shutdown-confirmation messages through the DevExpress Messenger until Cleanup
 * unregisters it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Gantt;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;

namespace Fenvalix.MainApp
{
	public class SubjectComparerViewModel : FenvalixPanelViewModel
	{
		private readonly IDataService _DataService;
		private IFenvalixDialogService _DialogService;
		private readonly IConfigService _ConfigService;
		private readonly IAnalysisService _AnalysisService;
		private readonly IEventService _EventService;

		public bool CanClose { get; set; } = true;

		/// <summary>
		/// The two workbook commands are not assigned anywhere in this class; only
		/// MergeSubjectsCommand is built in the constructor.
		/// </summary>
		public DelegateCommand WorkbookSaveAsCommand { get; set; }
		public DelegateCommand WorkbookExportCommand { get; set; }
		public DelegateCommand MergeSubjectsCommand { get; set; }

		public SubjectComparerViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IAnalysisService analysisService, IEventService eventService)
		{
			_DataService = dataService;
			_DialogService = dialogService;
			_ConfigService = configService;
			_AnalysisService = analysisService;
			_EventService = eventService;

			ActiveTabType = ESubjectComparerTabs.Timeline;


			// Any sender of the "CONFIRMING SHUTDOWN" token gets its callback invoked by
			// ShutdownActionMessageMonitor; Cleanup removes this registration with the same token
			// and handler.
			Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, new Action<Action<bool>>(this.ShutdownActionMessageMonitor));

			MergeSubjectsCommand = new DelegateCommand(ExecuteMergeSubjectsCommand, CanExecuteMergeSubjectsCommand);

			// Limits how far the timeline can zoom, from one day up to 73048 days.
			this.ZoomRange = new TimeSpanRange(TimeSpan.FromDays(1), TimeSpan.FromDays(73048));
		}

		public IFenvalixDialogService GetDialogService()
		{
			return _DialogService;
		}

		/// <summary>
		/// Merging is handed to the view, which closes itself and performs the merge; nothing
		/// happens while no view is attached.
		/// </summary>
		private void ExecuteMergeSubjectsCommand()
		{
			if (ComparerView != null)
				ComparerView.CloseWithMerger();
		}

		/// <summary>
		/// The merge applies to a pair, so the command is enabled only when exactly two subjects
		/// are selected; a null selection disables it.
		/// </summary>
		private bool CanExecuteMergeSubjectsCommand()
		{
			return SelectedSubjects != null && SelectedSubjects.Count == 2;
		}

		public ESubjectComparerTabs ActiveTabType { get; set; }

		private List<SubjListItemModel> _subjectList;

		/// <summary>
		/// The setter has a side effect: every assignment rebuilds the whole timeline through
		/// SetupTimeline, and a null or empty list leaves the earlier state untouched.
		/// </summary>
		public List<SubjListItemModel> SubjectList
		{
			get => _subjectList;
			set
			{
				_subjectList = value;
				SetupTimeline();
			}
		}

		public ObservableCollection<SubjectItem> SubjectItems { get; set; }

		private IList _selectedSubjects;
		public IList SelectedSubjects
		{
			get => _selectedSubjects;
			set
			{
				_selectedSubjects = value;
				RaisePropertyChanged("SelectedSubjects");
			}
		}

		/// <summary>
		/// Set from outside; ExecuteMergeSubjectsCommand does nothing while this is null.
		/// </summary>
		public SubjectComparerView ComparerView { get; set; }

		private List<EventTaskModel> _timeLineItems;
		/// <summary>
		/// The setter raises no change notification; SetupTimeline and the EventContent setter
		/// raise "TimeLineSource" themselves once the list is ready.
		/// </summary>
		public List<EventTaskModel> TimeLineSource
		{
			get => _timeLineItems;
			set
			{
				_timeLineItems = value;
			}
		}

		/// <summary>
		/// Keyed by subject ID and shared by every AddSubjectItems call, so relatives found in one
		/// subject's documents keep a single row even if they also appear in another subject's
		/// documents or in SubjectList.
		/// </summary>
		public Dictionary<long, SubjectCompareModel> FamilySubjects { get; set; } = new Dictionary<long, SubjectCompareModel>();
		
		/// <summary>
		/// Keyed by document ID; a document linked to several compared subjects is stored once, and
		/// each subject adds its own parent and child groups to the same entry.
		/// </summary>
		public Dictionary<long, InfoRecCompareModel> FamilyInfoRecs { get; set; } = new Dictionary<long, InfoRecCompareModel>();

		public TimeSpanRange ZoomRange
		{
			get { return GetValue<TimeSpanRange>(); }
			set { SetValue<TimeSpanRange>(value); }
		}

		public List<GanttResource> Resources { get; set; }

		/// <summary>
		/// Starts at DateTime.MaxValue so the first real start date from AddSubjectItems is always
		/// smaller and replaces it; MaxDate starts at DateTime.MinValue for the same reason.
		/// </summary>
		private DateTime? _minDate = DateTime.MaxValue;
		public DateTime? MinDate
		{
			get => _minDate; 
			set {  _minDate = value; RaisePropertyChanged("MinDate"); }
		}

		private DateTime? _maxDate = DateTime.MinValue;	
		public DateTime? MaxDate
		{
			get => _maxDate;
			set { _maxDate = value; RaisePropertyChanged("MaxDate"); }
		}

		private EEventContent _eventContent;
		/// <summary>
		/// Changing the content setting also announces TimeLineSource, so a bound timeline redraws
		/// with the new content even though the list itself is unchanged.
		/// </summary>
		public EEventContent EventContent
		{
			get => _eventContent;
			set
			{
				_eventContent = value;
				RaisePropertyChanged("EventContent");
				RaisePropertyChanged("TimeLineSource");
			}
		}
			
		/// <summary>
		/// Orders information records by their sort-date string so SetupTimeline can number grid
		/// columns chronologically; duplicate dates get a numeric suffix before insertion.
		/// </summary>
		private SortedList<string, long> SortedFamilyInfoRecs = new SortedList<string, long>();

		/// <summary>
		/// Lets a sorted collection hold equal keys: Compare never returns 0, so an equal key sorts
		/// after the existing one and Add doesn't throw. Key lookups can't match under this
		/// comparer, so such a list is only enumerated, as in AddSubjectItems.
		/// </summary>
		public class DuplicateKeyComparer<TKey> : IComparer<TKey> where TKey : IComparable
		{
			public int Compare(TKey x, TKey y)
			{
				int result = x.CompareTo(y);

				if (result == 0) return 1; else return result;
			}
		}

		private void SetupTimeline()
		{
			// Returns before touching any state, so an empty assignment keeps the previous
			// timeline.
			if (SubjectList == null || SubjectList.Count == 0) return;

			// Resource IDs 1 and 2 must match the ResourceId values that AddSubjectItems puts on
			// each task, principal events on 1 and witness events on 2.
			Resources = new List<GanttResource>()
			{
				new GanttResource(){ Name = "Primary Events", Id = 1 },
				new GanttResource(){ Name = "Witness Events", Id = 2 },
			};

			_timeLineItems = new List<EventTaskModel>();

			// Silent mode stays on for the whole per-subject loop and is switched off again before
			// the column and row numbering below.
			_EventService.SetSilentMode(true);

			// Counts from 1, so the first listed subject is group 1; relatives found in a
			// subject's documents get the same group number and later share its block of rows.
			int subjCt = 0;
			SubjectItems = new ObservableCollection<SubjectItem>();

			foreach (SubjListItemModel subject in SubjectList)
			{
				subjCt++;
				string subjName = StringBuilderHelpers.BuildDisplayNameStr(subject.Name1, subject.Name2, subject.Name3, subject.Name4, subject.SUBJECTTYPE);

				// A subject may already exist as a relative added from an earlier subject's
				// documents; it is then only marked as selected, keeping its original group number
				// and birth date.
				if (FamilySubjects.ContainsKey(subject.ID))
					FamilySubjects[subject.ID].SelectedSubject = true;
				else
				{
					FamilySubjects.Add(subject.ID, new SubjectCompareModel()
					{
						ID = subject.ID,
						DisplayRow = 0,
						SubjectName = subjName,
						SubjectVitals = StringBuilderHelpers.BuildVitalDatesString(subject.EVENT1DATE, subject.EVENT2DATE, subject.EVENT3DATE, (ESubjectType)(int)subject.SUBJECTTYPE),
						SelectedSubject = true,
						InitialSubjectGroup = subjCt,
						SortBirthDate = subject.EVENT1SORTDATE
					});
				}

				SubjectItems.Add(new SubjectItem()
				{
					SubjectID = subject.ID,
					Name = $"{subjName} [{subject.SUBJECTID.ToString()}]"
				});

				// Appends this subject's summary task and event tasks to _timeLineItems and may
				// add further entries to both family dictionaries.
				AddSubjectItems(subject, subjCt);
			}
			RaisePropertiesChanged("SubjectItems");

			_EventService.SetSilentMode(false);

			// Set up columns for tooltips

			int infoCount = 1, fmlPsCount = 1, fmlCsCount = 1;
			foreach (KeyValuePair<long, InfoRecCompareModel> item in FamilyInfoRecs)
			{
				// Duplicate sort dates are made unique by suffixing a counter: for three records
				// dated "18500101" the keys become "18500101", "185001010" and "185001011", so all
				// three keep their sorted place.
				string index = item.Value.SortDate;

				int pos = 0;
				while (SortedFamilyInfoRecs.ContainsKey(index))
				{
					index = item.Value.SortDate + pos.ToString();
					pos++;
				}
				SortedFamilyInfoRecs.Add(index, item.Value.ID);
			}

			// ColumnNum numbers every record in date order, while PColumnNum and CColumnNum count
			// only records that have parent groups or child groups, so with records A, B and C
			// where only B has parent groups, B gets ColumnNum 2 but PColumnNum 1.
			foreach(KeyValuePair<string, long> item in SortedFamilyInfoRecs)
			{
				FamilyInfoRecs[item.Value].ColumnNum = infoCount;
				infoCount++;

				if (FamilyInfoRecs[item.Value].PSubjList.Count > 0)
				{
					FamilyInfoRecs[item.Value].PColumnNum = fmlPsCount;
					fmlPsCount++;
				}

				if (FamilyInfoRecs[item.Value].CSubjList.Count > 0)
				{
					FamilyInfoRecs[item.Value].CColumnNum = fmlCsCount;
					fmlCsCount++;
				}					
			}

			// Rows follow the order of SubjectList and, within each group, the birth sort-date
			// string; relatives without a birth date were given "00000000" as parents or
			// "99999999" as children, so they sort to the top or bottom of their group.
			List<SubjectCompareModel> sortedSubjs = FamilySubjects.Values.ToList().OrderBy(item => item.InitialSubjectGroup).ThenBy(item => item.SortBirthDate).ToList();
			int subjRow = 1, parentRow = 1, childRow = 1;
			foreach (SubjectCompareModel subject in sortedSubjs)
			{
				FamilySubjects[subject.ID].DisplayRow = subjRow;
				subjRow++;

				// Parent and child rows use their own counters, so only subjects flagged for that
				// grid get consecutive rows there, independent of DisplayRow.
				if (subject.IncludeChild)
				{
					FamilySubjects[subject.ID].CDisplayRow = childRow;
					childRow++;
				}

				if (subject.IncludeParental)
				{
					FamilySubjects[subject.ID].PDisplayRow = parentRow;
					parentRow++;
				}
			}

			RaisePropertyChanged("TimeLineSource");
		}

		/// <summary>
		/// Returns one cell per family member for a single information record, taking its column
		/// from PColumnNum or CColumnNum and its row from that member's PDisplayRow or CDisplayRow.
		/// It must run after SetupTimeline has numbered rows and columns, and an infoRecID not in
		/// FamilyInfoRecs throws from the dictionary indexer.
		/// </summary>
		public List<ParentChildDisplayModel> GetParentChildDisplayData(EParentChild displayType, long infoRecID)
		{
			List<ParentChildDisplayModel> returnModels = new List<ParentChildDisplayModel>();

			InfoRecCompareModel infoRecModel = FamilyInfoRecs[infoRecID];

			if (displayType == EParentChild.Parent)
			{
				// Only non-empty family lists count, so the first populated group is number 1 even
				// if an empty list precedes it.
				int parentGroupCt = 0;

				foreach (List<SubjStringModel> sublist in infoRecModel.PSubjList)
				{
					if (sublist.Count > 0)
					{
						parentGroupCt++;

						foreach (SubjStringModel subject in sublist)
						{
							// A column number of 0 means the record was never given a parent
							// column, and its members are left out of the result.
							if (infoRecModel.PColumnNum > 0)
							{
								returnModels.Add(new ParentChildDisplayModel 
								{ 
									Column = infoRecModel.PColumnNum, 
									Row = FamilySubjects[subject.SubjID].PDisplayRow, 
									Content = subject.RoleStr, 
									FamilyGroupNumber = parentGroupCt, 
									IsSelectedSubject = (subject.SelectedSubjectID == subject.SubjID) 
								});
							}
						}
					}
				}
			}
			else
			{
				int childGroupCt = 0;

				foreach (List<SubjStringModel> sublist in infoRecModel.CSubjList)
				{
					if (sublist.Count > 0)
					{
						childGroupCt++;

						foreach (SubjStringModel subject in sublist)
						{
							if (infoRecModel.CColumnNum > 0)
							{
								returnModels.Add(new ParentChildDisplayModel 
								{ 
									Column = infoRecModel.CColumnNum, 
									Row = FamilySubjects[subject.SubjID].CDisplayRow, 
									Content = subject.RoleStr, 
									FamilyGroupNumber = childGroupCt, 
									IsSelectedSubject = (subject.SelectedSubjectID == subject.SubjID) 
								});
							}
						}
					}
				}
			}

			return returnModels;
		}

		/// <summary>
		/// Builds one subject's part of the timeline: a level-0 summary task, then for each event
		/// type a level-1 group task followed by level-2 tasks, one per document event. Along the
		/// way it fills FamilyInfoRecs and FamilySubjects for the grid and widens MinDate and
		/// MaxDate, and any exception is logged and reported rather than rethrown.
		/// </summary>
		private void AddSubjectItems(SubjListItemModel subject, int subjectGroup)
		{
			try
			{
				// The summary task takes this index as its Id, so _timeLineItems[baseID] later
				// reaches it directly; this holds because tasks are only ever appended.
				int baseID = _timeLineItems.Count;
				int taskID = 1;

				string subjName = StringBuilderHelpers.BuildDisplayNameStr(subject.Name1, subject.Name2, subject.Name3, subject.Name4, subject.SUBJECTTYPE);

				Dictionary<string, List<EventTaskModel>> eventGroups = new Dictionary<string, List<EventTaskModel>>();

				_EventService.ResetContentDir();

				// Rows come back untyped and are read through dynamic; a null DOCUMENTID becomes
				// 0.
				IEnumerable<object> documents = (IEnumerable<object>)_DataService.GetDataAccess().GetDocumentsForSubject(subject.ID);

				foreach (dynamic doc in documents)
				{
					long docID = (long)(doc.DOCUMENTID ?? 0);
					DocumentDataModelVM docData = _DataService.LoadCurrentDocument(docID);

					bool subjHasPrimaryInContext = false;
					DocumentSubjectModelVM contextSubjectModel = null;

					InfoRecCompareModel infoRecModel = new InfoRecCompareModel();

					if (FamilyInfoRecs.ContainsKey(docData.DocumentID))
						infoRecModel = FamilyInfoRecs[docData.DocumentID];
					else
						FamilyInfoRecs.Add(docData.DocumentID, infoRecModel);

					infoRecModel.ID = docData.DocumentID;

					// The template is read with no document argument right after
					// LoadCurrentDocument, inside the per-document loop, so each document is
					// paired with the template read straight after it loads.
					TEMPLATEVM templateModel = _DataService.GetCurrentTemplate();
					string templateTitle = templateModel.SHORTLABEL.Trim();
					// Only one placeholder is substituted: "<event>" becomes the event type name,
					// or is removed when the type is not found, and "<subevt>" is only checked
					// when "<event>" is absent.
					if (templateTitle.Contains("<event>"))
					{
						EVENTTYPELOOKUP model = _DataService.GetEventType(templateModel.EVENTTYPECODE??0);

						if (model != null)
							templateTitle = (templateTitle.Replace("<event>", model.EVENTTYPENAME)).Trim();
						else
							templateTitle = templateTitle.Replace("<event>", "").Trim();
					}
					else if (templateTitle.Contains("<subevt>"))
					{
						string subEvent = _DataService.GetListValue(docData.SUBEVENTID??0).VALUE.ToString();
						templateTitle = (templateTitle.Replace("<subevt>", subEvent)).Trim();
					}
					templateTitle = $"{templateTitle} [{docData.DocumentID}]";

					// The first subject to process a shared document sets its title; the
					// year-prefixed form assigned further down still replaces it later.
					if (string.IsNullOrEmpty(infoRecModel.InfoRecTitle)) 
						infoRecModel.InfoRecTitle = templateTitle;

					infoRecModel.Year = docData.YEAR;
					// Falls back to the first four characters of the sort date when the document
					// has no year, and to an empty year when neither is set.
					if (string.IsNullOrEmpty(infoRecModel.Year))
						infoRecModel.Year = string.IsNullOrEmpty(docData.SORTDATE ) ? string.Empty : docData.SORTDATE.Substring(0, 4);

					infoRecModel.SortDate = docData.SORTDATE;

					// Links are appended up to and including the current subject, then the loop
					// stops; entries are added again each time another subject processes the same
					// document.
					foreach (var sbj in docData.DocSubjects)
					{
						infoRecModel.SubjList.Add(new LinkedSubjectModel()
						{
							IsPrincipal = sbj.SUBJDOCLINK.ISPRINCIPALSUBJECT,
							SubjID = sbj.Subject.SUBJECTID
						});

						if (sbj.Subject.SUBJECTID == subject.ID)
						{
							if (sbj.SUBJDOCLINK.ISPRINCIPALSUBJECT)
							{
								subjHasPrimaryInContext = true;
							}
							contextSubjectModel = sbj;
							break;
						}
					}

					bool hasEvent = false;
 					foreach (var mainEvent in docData.Events)
					{
						// Does this document have events with subgroups 
						if (mainEvent.SubGroups != null)
						{
							// Loop thru the subgroups to determine if the subject is the Principal (id may appear in Parental or Chid subgroup..)
							foreach (var assertedTarget in mainEvent.SubGroups)
							{
								// Only the first subgroup naming this subject is used for each
								// event (the break below), so an event yields at most one task per
								// subject.
								if (assertedTarget.SUBJECT1ID == subject.ID)
								{
									EventTaskModel model = new EventTaskModel();
									model.EventType = (assertedTarget.ISPRINCIPAL) ? mainEvent.TargetTitle : mainEvent.TargetTitle + " (Witness)";

									model.PlaceDetails = mainEvent.PLACEDETAIL;
									model.PlaceSummary = mainEvent.PLACESUMMARY;
									if (!string.IsNullOrEmpty(model.PlaceDetails))
										model.Location = model.PlaceDetails + ", " + model.PlaceSummary;
									else
										model.Location = model.PlaceSummary;

									model.TemplateTitle = infoRecModel.InfoRecTitle;
									model.ActualName = assertedTarget.ActualName;
									model.DocumentID = docData.DocumentID;

									model.Age = assertedTarget.AGE;
									// Each non-empty part extends the label, so a name with age
									// 42, role "Son" and a description reads "Name, Age: 42; Son;
									// description".
									if (!string.IsNullOrEmpty(model.Age))
										model.ActualName = model.ActualName + ", Age: " + assertedTarget.AGE;

									model.RoleDescription = assertedTarget.Role1;
									if (!string.IsNullOrEmpty(model.RoleDescription))
										model.ActualName = model.ActualName + "; " + model.RoleDescription;

									model.Description = mainEvent.DESCRIPTION;
									if (!string.IsNullOrEmpty(model.Description))
										model.ActualName = model.ActualName + ";  " + model.Description;

									var date = new DateField(mainEvent.TargetDATE, _ConfigService, _DialogService, true);
									model.EventDate = date.Text;

									// "00000000" and "99999999" mark an open start and an open
									// end; when both are open, or the date is invalid, the task
									// has no dates at all.
									if (date.IsValid && !date.HasErrors)
									{
										if (date.StartingMatchDate != "00000000" || date.EndingMatchDate != "99999999")
										{
											model.StartDate = DateTimeUtils.MatchStringToDateTime(date.StartingMatchDate);   
											model.FinishDate = DateTimeUtils.MatchStringToDateTime(date.EndingMatchDate);

											// A one-sided date becomes a point with a 90-day
											// baseline margin: an open start with a finish that
											// converts to 31 Dec 1850 gives start and finish 31
											// Dec 1850 and a baseline start of 2 Oct 1850.
											if (date.StartingMatchDate == "00000000" && model.FinishDate.HasValue)
											{
												model.StartDate = model.FinishDate;
												DateTime? dateValue = model.StartDate;
												model.BaselineStartDate = dateValue.HasValue ? dateValue.GetValueOrDefault().AddDays(-90) : (DateTime?)null;
											}
											else
												model.BaselineStartDate = model.StartDate;

											if (date.EndingMatchDate == "99999999" && model.StartDate.HasValue)
											{
												model.FinishDate = model.StartDate;
												DateTime? dateValue = model.FinishDate;
												model.BaselineFinishDate = dateValue.HasValue ? dateValue.GetValueOrDefault().AddDays(90) : (DateTime?)null;
											}
											else
												model.BaselineFinishDate = model.FinishDate;
										}
										else
										{
											model.StartDate = null;
											model.FinishDate = null;
											model.BaselineStartDate = null;
											model.BaselineFinishDate = null;
										}
									}
									else
									{
										model.StartDate = null;
										model.FinishDate = null;
										model.BaselineStartDate = null;
										model.BaselineFinishDate = null;
									}

									model.ResourceLinks.Add(new GanttResourceLink() { ResourceId = (assertedTarget.ISPRINCIPAL) ? 1 : 2, AllocationPercentage = 100 });

									// For the subject's principal role in the document's main
									// event, the age is taken again from the event service, and a
									// non-zero event sort date replaces the record's sort date,
									// which is what orders the grid columns.
									if (mainEvent.IsMainEvent
										&& assertedTarget.ISPRINCIPAL)
									{
										// look at Event Table data to determine if Primary Subject is in the doc-main event
										model.Age = _EventService.GetAge(contextSubjectModel);
										if (!string.IsNullOrEmpty(model.Age))
											model.ActualName = model.ActualName + ", Age: " + model.Age;

										string sortDateStr = ((mainEvent.TargetSORTDATE != 0) ? mainEvent.TargetSORTDATE.ToString() : string.Empty);
										if (!string.IsNullOrEmpty(sortDateStr))
										{
											infoRecModel.SortDate = sortDateStr;
											if (string.IsNullOrEmpty(infoRecModel.Year))
												infoRecModel.Year = sortDateStr.Substring(0, 4);
										}

										// Marks that the document produced a main event, which
										// stops the fallback pass further down from running for
										// it.
										hasEvent = true;
									}

									if (infoRecModel != null)
										if (!string.IsNullOrEmpty(infoRecModel.Year))
										{
											// Built from templateTitle rather than the current
											// InfoRecTitle, so revisiting a shared record doesn't
											// stack a second year prefix.
											infoRecModel.InfoRecTitle = $"{infoRecModel.Year} {templateTitle}";
											model.TemplateTitle = infoRecModel.InfoRecTitle;
										}

									// Tasks are grouped by event type text; a principal and a
									// witness role in the same event type fall into separate
									// groups because of the " (Witness)" suffix.
									if (eventGroups.ContainsKey(model.EventType))
									{
										eventGroups[model.EventType].Add(model);
									}
									else
									{
										List<EventTaskModel> group = new List<EventTaskModel>();

										//add lead grid summary GanttTask  
										EventTaskModel groupModel = new EventTaskModel()
										{
											EventType = (assertedTarget.ISPRINCIPAL) ? mainEvent.TargetTitle : mainEvent.TargetTitle + " (Witness)",
											StartDate = model.StartDate,
											FinishDate = model.FinishDate,
											BaselineStartDate = model.BaselineStartDate,
											BaselineFinishDate = model.BaselineFinishDate,
										};

										group.Add(groupModel);
										group.Add(model);

										eventGroups.Add(model.EventType, group);
									}
									break;
								}
							}
						}
					}

					// Does this InfoRec contain Person Roles like Relatives and can be used as Family Members.... Treat like a mainevent...  ties the context to a date range....
					foreach(var family in docData.Families)
					{
						if (family.SubGroups != null)
						{
							// Stays null unless the current subject belongs to this family, and
							// then records whether the subject is a parent in it.
							bool? isParentChildRole = null;

							foreach (var target in family.SubGroups)
							{
								if (target.SUBJECT1ID == subject.ID)
								{
									isParentChildRole = (target.PARENTCHILD == EParentChild.Parent);
								}
								// Relatives not yet known are added with the current subject's
								// group number and unselected, with their names and dates taken
								// from the document's own subject list.
								if (!FamilySubjects.ContainsKey(target.SUBJECT1ID ?? 0))
								{ 
									SUBJECTVM subj = null;
									foreach (var docSubj in docData.DocSubjects)
									{
										if (docSubj.Subject.SUBJECTID == target.SUBJECT1ID)
										{
											subj = docSubj.Subject;
											break;
										}
									}

									FamilySubjects.Add((target.SUBJECT1ID ?? 0), new SubjectCompareModel()
									{
										ID = (target.SUBJECT1ID ?? 0),
										DisplayRow = 0,
										SubjectName = StringBuilderHelpers.BuildDisplayNameStr(subj.Name1, subj.Name2, subj.Name3, subj.Name4, (long)subj.SUBJECTTYPE),
										SubjectVitals = StringBuilderHelpers.BuildVitalDatesString(subj.EVENT1DATE, subj.EVENT2DATE, subj.EVENT3DATE, (ESubjectType)subj.SUBJECTTYPE),
										InitialSubjectGroup = subjectGroup,
										SelectedSubject = false,
										SortBirthDate = string.IsNullOrEmpty(subj.EVENT1SORTDATE) ? 
											(target.PARENTCHILD == EParentChild.Parent ? "00000000" : "99999999") : 
											subj.EVENT1SORTDATE
									});
								}
							}

							List<SubjStringModel> familySubjects = new List<SubjStringModel>();
							foreach (var target in family.SubGroups)
							{
								SubjStringModel newModel = new SubjStringModel()
								{
									RoleStr = (target.PARENTCHILD == EParentChild.Parent) ? "P" : "C",
									SubjID = (target.SUBJECT1ID ?? 0),
									SelectedSubjectID = subject.SUBJECTID,
									FamilyGroupID = family.ItemID
								};

								familySubjects.Add(newModel);

								// Every member of a family that includes the current subject is
								// flagged for the parent grid when the subject is a parent there,
								// or for the child grid otherwise, which decides who gets
								// PDisplayRow or CDisplayRow.
								if (isParentChildRole != null)
								{
									if (isParentChildRole == true)
									{
										FamilySubjects[newModel.SubjID].IncludeParental = true;
									}
									else
									{
										FamilySubjects[newModel.SubjID].IncludeChild = true;
									}
								}
							}

							if (isParentChildRole != null)
							{
								// Families where the subject is a parent go to PSubjList and the
								// others to CSubjList; a family already added for another compared
								// subject is matched by ItemID and not listed twice.
								List<List<SubjStringModel>> groupList = (isParentChildRole == true) ? infoRecModel.PSubjList : infoRecModel.CSubjList;
								if (!groupList.Any(g => g.Any(m => m.FamilyGroupID == family.ItemID)))
									groupList.Add(familySubjects);
								else // the group is listed once; this subject's own cell in it is still marked as selected
									foreach (SubjStringModel cell in groupList.SelectMany(g => g).Where(m => m.FamilyGroupID == family.ItemID && m.SubjID == subject.SUBJECTID))
										cell.SelectedSubjectID = subject.SUBJECTID;
							}
						}
					}

					// if a primary subject with no saved events and add DocSubject DOB to TimeLine 
					if (subjHasPrimaryInContext && !hasEvent)
					{
						// Both lists are emptied before UpdateDocDataModelEvents is called; the
						// loop below only does work if that call puts events back into
						// docData.Events.
						docData.Events.Clear();
						docData.Families.Clear();
						_EventService.UpdateDocDataModelEvents(false);

						foreach (var mainEvent in docData.Events)
						{
							// Does this document have events with subgroups 
							if (mainEvent.SubGroups != null)
							{
								// This fallback pass only handles the subject's principal role in
								// a main event that has a date, and unlike the first pass it
								// leaves a date unset when its bound is open.
								if(!string.IsNullOrEmpty(mainEvent.TargetDATE))
								foreach (var assertedTarget in mainEvent.SubGroups)
								{
									if (assertedTarget.SUBJECT1ID == subject.ID
										&& mainEvent.IsMainEvent
										&& assertedTarget.ISPRINCIPAL)     // The Primary Subject
									{
										EventTaskModel model = new EventTaskModel();
										model.EventType = (assertedTarget.ISPRINCIPAL) ? mainEvent.TargetTitle : mainEvent.TargetTitle + " (Witness)";

										model.PlaceDetails = mainEvent.PLACEDETAIL;
										model.PlaceSummary = mainEvent.PLACESUMMARY;
										if (!string.IsNullOrEmpty(model.PlaceDetails))
											model.Location = model.PlaceDetails + ", " + model.PlaceSummary;
										else
											model.Location = model.PlaceSummary;

										model.TemplateTitle = infoRecModel.InfoRecTitle;
										model.DocumentID = docData.DocumentID;

										model.Age = assertedTarget.AGE;
										model.ActualName = assertedTarget.ActualName;
										if (!string.IsNullOrEmpty(model.Age))
											model.ActualName = model.ActualName + ", Age: " + assertedTarget.AGE;

										model.RoleDescription = assertedTarget.Role1;
										if (!string.IsNullOrEmpty(model.RoleDescription))
											model.ActualName = model.ActualName + "; " + model.RoleDescription;

										model.Description = mainEvent.DESCRIPTION;
										if (!string.IsNullOrEmpty(model.Description))
											model.ActualName = model.ActualName + ";  " + model.Description;

										var date = new DateField(mainEvent.TargetDATE, _ConfigService, _DialogService, false);
										model.EventDate = date.Text;

										if (date.IsValid && !date.HasErrors)
										{
											if (date.StartingMatchDate != "00000000") model.StartDate = DateTimeUtils.MatchStringToDateTime(date.StartingMatchDate);	
											if (date.EndingMatchDate != "99999999") model.FinishDate = DateTimeUtils.MatchStringToDateTime(date.EndingMatchDate);

											if (date.StartingMatchDate == "00000000" && model.FinishDate.HasValue)
											{
												model.StartDate = model.FinishDate;
												DateTime? dateValue = model.StartDate;
												model.BaselineStartDate = dateValue.HasValue ? dateValue.GetValueOrDefault().AddDays(-90) : (DateTime?)null;
											}
											else
												model.BaselineStartDate = model.StartDate;

											if (date.EndingMatchDate == "99999999" && model.StartDate.HasValue)
											{
												model.FinishDate = model.StartDate;
												DateTime? dateValue = model.FinishDate;
												model.BaselineFinishDate = dateValue.HasValue ? dateValue.GetValueOrDefault().AddDays(90) : (DateTime?)null;
											}
											else
												model.BaselineFinishDate = model.FinishDate;
										}
										else
										{
											// These extreme values lose every minimum and maximum
											// comparison during grouping and are turned back into
											// null there, so they never widen a group's span.
											model.StartDate = DateTime.MaxValue;  // Sentinel values for invalid dates
											model.FinishDate = DateTime.MinValue;
											model.BaselineStartDate = DateTime.MaxValue;
											model.BaselineFinishDate = DateTime.MinValue;
										}

										model.ResourceLinks.Add(new GanttResourceLink() { ResourceId = (assertedTarget.ISPRINCIPAL) ? 1 : 2, AllocationPercentage = 100 });

										if (mainEvent.IsMainEvent && assertedTarget.ISPRINCIPAL)
										{
											model.Age = _EventService.GetAge(contextSubjectModel);

											string sortDateStr = ((mainEvent.TargetSORTDATE != 0) ? mainEvent.TargetSORTDATE.ToString() : string.Empty);
											if (!string.IsNullOrEmpty(sortDateStr))
											{
												infoRecModel.SortDate = sortDateStr;
												if (string.IsNullOrEmpty(infoRecModel.Year))
													infoRecModel.Year = sortDateStr.Substring(0, 4);
											}
										}
										if (infoRecModel != null)
											if (!string.IsNullOrEmpty(infoRecModel.Year))
											{
												infoRecModel.InfoRecTitle = $"{infoRecModel.Year} {templateTitle}";
												model.TemplateTitle = infoRecModel.InfoRecTitle;
											}

										if (eventGroups.ContainsKey(model.EventType))
										{
											eventGroups[model.EventType].Add(model);
										}
										else
										{
											List<EventTaskModel> group = new List<EventTaskModel>();

											//add lead grid summary GanttTask  
											EventTaskModel groupModel = new EventTaskModel()
											{
												EventType = (assertedTarget.ISPRINCIPAL) ? mainEvent.TargetTitle : mainEvent.TargetTitle + " (Witness)",
												StartDate = model.StartDate,
												FinishDate = model.FinishDate,
												BaselineStartDate = model.BaselineStartDate,
												BaselineFinishDate = model.BaselineFinishDate,
											};

											group.Add(groupModel);
											group.Add(model);

											eventGroups.Add(model.EventType, group);
										}
										break;
									}
								}
							}
						}
					}

					// Reset once per document, matching the reset before the loop.
					_EventService.ResetContentDir();
				}

				#region Add the Subject/Date info to the graph data

				// Each vital sort date is read as three 8-character fields at offsets 0, 9 and 18,
				// so a non-empty value shorter than 26 characters throws from Substring and ends
				// in the catch below.
				DateTime? earliestDate = DateTime.MaxValue,
						  latestDate = DateTime.MinValue;
				DateTime? minDate = DateTime.MaxValue, maxDate = DateTime.MinValue;

				if (!string.IsNullOrEmpty(subject.EVENT1SORTDATE))
				{
					minDate = DateTimeUtils.MatchStringToDateTime(subject.EVENT1SORTDATE.Substring(0, 8));
					maxDate = DateTimeUtils.MatchStringToDateTime(subject.EVENT1SORTDATE.Substring(18, 8));

					// When the middle field converts to DateTime.MinValue, the start is placed ten
					// years before the end; for an end converting to 1 Jan 1900 that gives 1 Jan
					// 1890.
					if (DateTimeUtils.MatchStringToDateTime(subject.EVENT1SORTDATE.Substring(9,8)) == DateTime.MinValue)
						if (maxDate != null && maxDate < DateTime.MaxValue)
						{
							minDate = maxDate.HasValue ? maxDate.GetValueOrDefault().AddYears(-10) : DateTime.Now;
						}

					// An end at DateTime.MaxValue is replaced by the start plus 3650 days, so the
					// bar still has a finite length.
					if (maxDate == DateTime.MaxValue)
						if (minDate != null)
						{
							maxDate = minDate.HasValue ? minDate.GetValueOrDefault().Add(new TimeSpan(3650, 0, 0, 0)) : DateTime.MinValue;
						}

					// The three vital dates share minDate and maxDate, but each block overwrites
					// both before comparing, so only the running earliest and latest values carry
					// over.
					earliestDate = (minDate < earliestDate) ? minDate : earliestDate;
					latestDate = (maxDate > latestDate) ? maxDate : latestDate;
				}

				if (!string.IsNullOrEmpty(subject.EVENT2SORTDATE))
				{
					minDate = DateTimeUtils.MatchStringToDateTime(subject.EVENT2SORTDATE.Substring(0, 8));
					maxDate = DateTimeUtils.MatchStringToDateTime(subject.EVENT2SORTDATE.Substring(18, 8));

					if (DateTimeUtils.MatchStringToDateTime(subject.EVENT2SORTDATE.Substring(9, 8)) == DateTime.MinValue)
						if (maxDate != null && maxDate < DateTime.MaxValue)
						{
							minDate = maxDate.HasValue ? maxDate.GetValueOrDefault().AddYears(-10) : DateTime.Now;
						}

					if (maxDate == DateTime.MaxValue)
						if (minDate != null)
						{
							maxDate = minDate.HasValue ? minDate.GetValueOrDefault().Add(new TimeSpan(3650, 0, 0, 0)) : DateTime.MinValue;
						}

					earliestDate = (minDate < earliestDate) ? minDate : earliestDate;
					latestDate = (maxDate > latestDate) ? maxDate : latestDate;			
				}

				if (!string.IsNullOrEmpty(subject.EVENT3SORTDATE))
				{
					minDate = DateTimeUtils.MatchStringToDateTime(subject.EVENT3SORTDATE.Substring(0, 8));
					maxDate = DateTimeUtils.MatchStringToDateTime(subject.EVENT3SORTDATE.Substring(18, 8));

					if (DateTimeUtils.MatchStringToDateTime(subject.EVENT3SORTDATE.Substring(9, 8)) == DateTime.MinValue)
						if (maxDate != null && maxDate < DateTime.MaxValue)
						{
							minDate = maxDate.HasValue ? maxDate.GetValueOrDefault().AddYears(-10) : DateTime.Now;
						}

					if (maxDate == DateTime.MaxValue)
						if (minDate != null)
						{
							maxDate = minDate.HasValue ? minDate.GetValueOrDefault().Add(new TimeSpan(3650, 0, 0, 0)) : DateTime.MinValue;
						}

					earliestDate = (minDate < earliestDate) ? minDate : earliestDate;
					latestDate = (maxDate > latestDate) ? maxDate : latestDate;
				}

				if (earliestDate == DateTime.MaxValue)
					earliestDate = null;

				if (latestDate == DateTime.MinValue)
					latestDate = null;

				// The summary row has no start or finish of its own yet; its baseline holds the
				// vital-date span, and both are adjusted after the event groups are placed.
				EventTaskModel supModel = new EventTaskModel()
				{
					Id = baseID,
					Name = $"{subjName} [{subject.SUBJECTID.ToString()}]",
					RecordLevel = 0,
					StartDate = null,
					FinishDate = null,
					BaselineStartDate = earliestDate,
					BaselineFinishDate = latestDate,
					DataContext = this,
					EventDate = StringBuilderHelpers.BuildVitalDatesString(subject.EVENT1DATE, subject.EVENT2DATE, subject.EVENT3DATE, (ESubjectType)(int)subject.SUBJECTTYPE)
				};

				_timeLineItems.Add(supModel);

				// Orders the groups by their first date while allowing ties; groups with no usable
				// date get no entry, so none of their tasks reach the timeline.
				var sortedEventGroups = new SortedList<DateTime, string>(new DuplicateKeyComparer<DateTime>());

				DateTime? eventGroupFirstDate = DateTime.MaxValue;
				DateTime? eventGroupLastDate = DateTime.MinValue;

				// Add the eventGroups to the Grid data 
				foreach (var eventGroup in eventGroups)
				{
					DateTime? eventFirstDate = DateTime.MaxValue;
					DateTime? eventLastDate = DateTime.MinValue;

					foreach (var model in eventGroup.Value)
					{
						// A null start or finish compares false and is skipped, so only real dates
						// move the bounds; the summary task at index 0 takes part with the dates
						// it was copied from.
						eventFirstDate = (model.StartDate < eventFirstDate) ? model.StartDate : eventFirstDate;
						eventLastDate = (model.FinishDate > eventLastDate) ? model.FinishDate : eventLastDate;

						if (model.StartDate == DateTime.MaxValue) model.StartDate = null;
						if (model.FinishDate == DateTime.MinValue) model.FinishDate = null;

						model.Name = model.TemplateTitle;
					}

					if (eventFirstDate == DateTime.MaxValue)
						eventFirstDate = null;

					if (eventLastDate == DateTime.MinValue)
						eventLastDate = null;

					// A group with only one known bound becomes a point at that date.
					if (eventFirstDate != null && eventLastDate == null)
						eventLastDate = eventFirstDate;

					if (eventLastDate != null && eventFirstDate == null)
						eventFirstDate = eventLastDate;

					// load 1st docs startDate & finishDate into the group task 
					eventGroup.Value[0].StartDate = eventFirstDate;
					eventGroup.Value[0].FinishDate = eventLastDate;
					eventGroup.Value[0].BaselineFinishDate = eventLastDate;	// These are the dates that get displayed in the graph
					eventGroup.Value[0].BaselineStartDate = eventFirstDate;	// These are the dates that get displayed in the graph
					eventGroup.Value[0].Name = eventGroup.Value[0].EventType; // this is the summary taskline description for the event

					// Determine the grouping sort order for the groups
					if (eventFirstDate != null)
					{
						// The stored value is the group name set to its event type just above,
						// which is also its key in eventGroups and is used to look the group up in
						// the next loop.
						sortedEventGroups.Add(eventFirstDate ?? DateTime.MinValue, eventGroup.Value[0].Name);

						eventGroupFirstDate = (eventFirstDate < eventGroupFirstDate) ? eventFirstDate : eventGroupFirstDate;
						eventGroupLastDate = (eventLastDate > eventGroupLastDate) ? eventLastDate : eventGroupLastDate;
					}
				}

				// set the child ids to parent id
				foreach (var sortedGroup in sortedEventGroups)
				{
					// Ids run on from baseID in sorted group order: with baseID 5, the first
					// group's summary gets Id 6 with parent 5, its two events 7 and 8 with parent
					// 6, and the next summary 9 with parent 5.
					int nextGroupStartIndex = baseID + taskID;
					int innerTaskIndex = 0;
					foreach (var taskModel in eventGroups[sortedGroup.Value])
					{
						taskModel.Id = baseID + taskID;    //resets the id to new count

						if (innerTaskIndex == 0)
						{
							taskModel.RecordLevel = 1;
							taskModel.ParentId = baseID;
						}
						else
						{
							taskModel.RecordLevel = 2;
							taskModel.ParentId = nextGroupStartIndex;
						}

						innerTaskIndex++;
						taskID++;
						taskModel.DataContext = this;
						_timeLineItems.Add(taskModel);
					}
				}

				if (eventGroupFirstDate == DateTime.MaxValue)
					eventGroupFirstDate = null;

				if (eventGroupLastDate == DateTime.MinValue)
					eventGroupLastDate = null;

				if (eventGroupFirstDate != null && eventGroupLastDate == null)
					eventGroupLastDate = eventGroupFirstDate;

				if (eventGroupLastDate != null && eventGroupFirstDate == null)
					eventGroupFirstDate = eventGroupLastDate;

				// The summary row spans all of its placed groups, and its baseline is only
				// widened, never shrunk, and only when a baseline was already set from the vital
				// dates.
				_timeLineItems[baseID].StartDate = eventGroupFirstDate;
				_timeLineItems[baseID].FinishDate = eventGroupLastDate;

				if (eventGroupFirstDate != null && _timeLineItems[baseID].BaselineStartDate != null && eventGroupFirstDate < _timeLineItems[baseID].BaselineStartDate)
					_timeLineItems[baseID].BaselineStartDate = eventGroupFirstDate;

				if (eventGroupLastDate != null && _timeLineItems[baseID].BaselineFinishDate != null && eventGroupLastDate > _timeLineItems[baseID].BaselineFinishDate)
					_timeLineItems[baseID].BaselineFinishDate = eventGroupLastDate;

				DateTime? bottomStart = _timeLineItems[baseID].BaselineStartDate;
				DateTime? bottomEnd = _timeLineItems[baseID].BaselineFinishDate;

				// MinDate and MaxDate accumulate across all subjects, ending as the overall range
				// of every summary baseline.
				MinDate = (bottomStart != null && bottomStart < MinDate) ? bottomStart : MinDate;

				MaxDate = (bottomEnd != null && bottomEnd > MaxDate) ? bottomEnd : MaxDate;

				#endregion
			}
			catch (Exception ex)
			{
				// After an error the subject's own tasks may be missing, while entries this call
				// already made in the family dictionaries remain.
				LogUtil.LogException(ex);
				((IFenvalixDialogService)_DialogService).ShowExceptionMessage("Error gathering events for comparison.", "Contact Fenvalix Support", ex);
			}
		}

		/// <summary>
		/// Prefers the last JPG export folder stored by the data layer, then the starting folder
		/// from the options. A folder that no longer exists falls back to the options folder, and
		/// if that one is missing too the result is an empty string. An exception shows a warning
		/// and also yields an empty string.
		/// </summary>
		public string GetJpgExportPath()
		{
			string path = _DataService.GetDataAccess().GetJpgExportPath();
			if (string.IsNullOrEmpty(path))
				path = _ConfigService.GetOptions().StartingJpgExportFolderPath;

			try
			{
				if (!string.IsNullOrEmpty(path) && !Directory.Exists(path))
				{
					if (string.Compare(path, _ConfigService.GetOptions().StartingJpgExportFolderPath, true) == 0)
						path = "";
					else path = _ConfigService.GetOptions().StartingJpgExportFolderPath;
				}

				if (!string.IsNullOrEmpty(path) && !Directory.Exists(path))
					path = "";
			}
			catch (Exception)
			{
				_DialogService.ShowWarningMessage("The starting folder location in your Fenvalix options (or last path used) for Jpg exports is invalid or could not be found.", "Invalid Starting Folder Option");
				_DataService.GetDataAccess().SetGedcomExportPath(string.Empty);
				path = "";
			}
			return path;
		}

		public void SetJpgExportPath(string jpgPath)
		{
			// Only the folder part is stored, so "C:\Exports\chart.jpg" is saved as "C:\Exports";
			// an empty path leaves the stored value unchanged.
			if (!string.IsNullOrEmpty(jpgPath))
			{
				var fileDir = Path.GetDirectoryName(jpgPath);
				_DataService.GetDataAccess().SetJpgExportPath(fileDir);
			}
		}

		/// <summary>
		/// Answers the shutdown query with the inverse of CanClose, so the callback receives true
		/// while the panel cannot close.
		/// </summary>
		private void ShutdownActionMessageMonitor(Action<Boolean> action)
		{
			action((Boolean)(!CanClose));
		}

		/// <summary>
		/// Call when the panel is discarded, so this instance stops answering shutdown queries.
		/// </summary>
		public void Cleanup()
		{
			Messenger.Default.Unregister<Action<Boolean>>(this, "CONFIRMING SHUTDOWN", new Action<Action<bool>>(this.ShutdownActionMessageMonitor));
		}
	}
}
