/*
 * Builds the working list of asserted events for the current document from its subjects and their
 * field content, and normalises age text on the way. BuildInternalEvents resets state, lets other
 * listeners veto the run, refreshes subject content and template data, then chooses a main-event
 * mode from the principal field, the count of Primary persons and the template group class. That
 * mode routes to BuildEventsForAllSubjects or BuildEventsForPrimarySubjects. ProcessSubjectEvent
 * adds one person to a main event. ContentDir is shared state: it is rebuilt per subject whenever
 * NeedsReset is set, so each step must flag it after reading subject-specific content. The field
 * lookups at the top read content by a cached index and fall back to a lookup by info type when
 * the record at that index does not match.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Diagnostics;
using System.Windows;
using DevExpress.Data.Filtering;
using System.Windows.Media.Effects;
using DevExpress.Xpf.Core;
using DevExpress.Mvvm;
using Fenvalix;
using Fenvalix.Models;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.DataService
{
    public partial class EventService : IEventService
    {
        #region Field Content Shortcut Lookups
        /// <summary>
        /// The index is only a position hint into CommonContentRecs. If the record there carries
        /// the requested info type, it answers directly: VALUESTRING for string-typed records,
        /// VALUE otherwise, and "" instead of null. On a type mismatch it falls back to
        /// GetCommonStringForInfoType. An out-of-range index, including -1, returns "" without any
        /// fallback.
        /// </summary>
        private string GetCommonStringValue(int idx, Int64 infoTypeCode)
        {
            if((idx > -1) && (idx < _DocDataVM.CommonContentRecs.Count))
            {
                DOCUMENTCOMMONCONTENTVM docRec = _DocDataVM.CommonContentRecs[idx];
                if (docRec.INFOTYPECODE == infoTypeCode)
                {
                    if (docRec.VALUETYPE == EInfoValueType.String)
                    {
                        if (docRec.VALUESTRING != null)
                            return docRec.VALUESTRING;
                        else
                            return "";
                    }
                    else
                    {
                        if (docRec.VALUE != null)
                            return docRec.VALUE;
                        else
                            return "";
                    }
                }
                else
                    return GetCommonStringForInfoType(infoTypeCode);
            }
            else
                return "";
        }

        /// <summary>
        /// Same index-hint scheme as GetCommonStringValue, but it always reads VALUE whatever the
        /// record's VALUETYPE. A mismatched info type falls back to GetCommonValueForInfoType, and
        /// an out-of-range index yields "".
        /// </summary>
        private string GetCommonValue(int idx, Int64 infoTypeCode)
        {
            if ((idx > -1) && (idx < _DocDataVM.CommonContentRecs.Count))
            {
                DOCUMENTCOMMONCONTENTVM docRec = _DocDataVM.CommonContentRecs[idx];
                if (docRec.INFOTYPECODE == infoTypeCode)
                {
                    if (docRec.VALUE != null)
                        return docRec.VALUE;
                    else
                        return "";
                }
                else
                    return GetCommonValueForInfoType(infoTypeCode);
            }
            else
                return "";
        }

        /// <summary>
        /// Reads one subject's detail content by index hint, picking VALUESTRING for string-typed
        /// records and VALUE otherwise, with null mapped to "". Unlike GetDetailValue, both a
        /// mismatched info type and an out-of-range index fall through to
        /// GetDetailStringForInfoType, which also receives the optional role code.
        /// </summary>
        private string GetDetailStringValue(DocumentSubjectModelVM docSubj, int idx, Int64 infoTypeCode,
            Int64? roleCode = null)
        {
            if ((idx > -1) && (idx < docSubj.DetailContentRecs.Count))
            {
                DOCUMENTDETAILSCONTENTVM docRec = docSubj.DetailContentRecs[idx];
                if (docRec.INFOTYPECODE == infoTypeCode)
                {
                    if (docRec.VALUETYPE == EInfoValueType.String)
                    {
                        if (docRec.VALUESTRING != null)
                            return docRec.VALUESTRING;
                        else
                            return "";
                    }
                    else
                    {
                        if (docRec.VALUE != null)
                            return docRec.VALUE;
                        else
                            return "";
                    }
                }
            }
            // Reached both when the index is out of range and when the record's info type differs
            // from the one requested.
            return GetDetailStringForInfoType(docSubj, infoTypeCode, roleCode);
        }

        /// <summary>
        /// Index-hint read of VALUE from a subject's detail records. Only a type mismatch falls
        /// back to GetDetailValueForInfoType, passing the role code along. An index outside
        /// DetailContentRecs returns "" directly.
        /// </summary>
        private string GetDetailValue(DocumentSubjectModelVM docSubj, int idx, Int64 infoTypeCode,
            Int64? roleCode = null)
        {
            if ((idx > -1) && (idx < docSubj.DetailContentRecs.Count))
            {
                DOCUMENTDETAILSCONTENTVM docRec = docSubj.DetailContentRecs[idx];
                if (docRec.INFOTYPECODE == infoTypeCode)
                {
                    if (docRec.VALUE != null)
                        return docRec.VALUE;
                    else
                        return "";
                }
                else
                    return GetDetailValueForInfoType(docSubj, infoTypeCode, roleCode);
            }
            else
                return "";
        }

        /// <summary>
        /// Reports the VALUEIsChanged flag of the detail record at the given index, and treats any
        /// out-of-range index as unchanged.
        /// </summary>
        private bool DetailValueChanged(DocumentSubjectModelVM docSubj, int idx)
        {
            if ((idx > -1) && (idx < docSubj.DetailContentRecs.Count))
                return docSubj.DetailContentRecs[idx].VALUEIsChanged;
            else
                return false;
        }
        #endregion



        #region Speciality Field Content Transcription

        private SOURCEVM GetCurrentSource()
        {
            // ASSUMES handling is one source per document
            return _DocDataVM.SOURCE;
        }

		/// <summary>
		/// Normalises free-text ages to a compact y/m/d form. ageStr must not be null, because Trim
		/// is called on it directly. The result is lower-cased. Fractional year notation is
		/// converted to months when it can be confirmed; otherwise the unit-replaced text is
		/// returned unchanged.
		/// </summary>
		private string CleanAgeStr(string ageStr)
		{
			string strResult = ageStr.Trim();
			if (string.IsNullOrEmpty(strResult))
				return strResult;

			// Longer unit words are replaced before their prefixes, so "years" becomes "y" rather
			// than "ys". "mon" and "mn" run after "month" and "months" for the same reason.
			strResult = strResult.ToLower().Replace("years", "y");
			strResult = strResult.ToLower().Replace("year", "y");
			strResult = strResult.ToLower().Replace("yr", "y");
			strResult = strResult.ToLower().Replace("months", "m");
			strResult = strResult.ToLower().Replace("month", "m");
			strResult = strResult.ToLower().Replace("mon", "m");
			strResult = strResult.ToLower().Replace("mn", "m");
			strResult = strResult.ToLower().Replace("days", "d");
			strResult = strResult.ToLower().Replace("day", "d");
			strResult = strResult.ToLower().Replace("dy", "d");

			if (strResult.Contains("/"))
			{
				// split it and see if it is a numeric years / months style format (eg. "29 10/12")
				bool confirmed = true;
				// Confirmation rules: the slash token must sit at position 0 or 1 and have more
				// than one character. No plain token may appear at position 2 or later, and a
				// leading whole-years token, when present, must parse as an integer.
				string[] strArray = strResult.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
				int i = 0, n = 0, d = 0, slashIdx = 0, y = 0;
				foreach (string strVal in strArray)
				{
					if (strVal.Contains("/"))
					{
						// Only tokens at position 0 or 1 may hold the fraction, so "29 10/12"
						// passes while "a b 10/12" does not.
						confirmed = ((i <= 1) && (strVal.Length > 1));
						slashIdx = i;
						if (confirmed)
						{
							++i;
							continue;
						}
						else
							break;
					}
					else
					{
						if (i > 1)
						{
							confirmed = false;
							break;
						}
					}
					++i;
				}
				// slashIdx 1 means a whole-years token precedes the fraction. In "29 10/12", y
				// becomes 29.
				if (confirmed && (slashIdx == 1))
				{
					int j;
					if(Int32.TryParse(strArray[0], out j))
						y = j;
					else
						confirmed = false;
				}

				// continue with the "old" style conversion if confirmed
				i = 0;
				if (confirmed)
				{
					// Parses numerator and denominator. A third slash part is ignored if numeric,
					// but still unconfirms the result when it is not.
					foreach (string strVal in strArray[slashIdx].Split(new char[] { '/' }))
					{
						int j;
						if (Int32.TryParse(strVal, out j))
						{
							if (i == 0)
								n = j;
							else if (i == 1)
								d = j;
						}
						else
							confirmed = false;
						++i;
					}
					if (confirmed && (n > 0) && (d > 0))
					{
						// Converts the fraction to whole months with integer division. "10/12"
						// gives 120/12 = 10, and "6/24" gives 72/24 = 3. "1/24" gives 0, which
						// fails the 1..12 range check and leaves the text as it was.
						n = (n * 12) / d;
						confirmed = (n >= 1) && (n <= 12);
					}
					else
						confirmed = false;
				}
				if (confirmed)
				{
					// Example: "29 10/12" becomes "29y 10m", and "6/12" alone becomes "6m".
					if (y > 0)
						strResult = y.ToString() + "y " + n.ToString() + "m";
					else
						strResult = n.ToString() + "m";
				}
			}
			return strResult;
		}
		#endregion



		#region Event Building Operations

		/// <summary>
		/// Rebuilds WorkingEvents and CandidateEvents from scratch for _DocDataVM. Every early
		/// return leaves both lists empty. In SilentMode, warnings are suppressed and a veto from
		/// listeners is ignored, so the build continues.
		/// </summary>
		private void BuildInternalEvents(bool vitalOnly = false)
        {
            // These override and result flags are cleared on every rebuild so that no earlier
            // run's choices carry over.
            UseSameOverrideForAll = false;
            FixedOverride = false;
            FixedResult = false;
            if (WorkingEvents == null)
                WorkingEvents = new List<AssertedTargetModelVM>();
            else
                WorkingEvents.Clear();

            if (CandidateEvents == null)
                CandidateEvents = new List<AssertedTargetModelVM>();
            else
                CandidateEvents.Clear();

			if (_DocDataVM == null)
			{
				LogUtil.Log(@"EventService/Operations: Attempt made to build internal list of events without designating DocumentDataModel.",
					ELogPriority.Warning);
				return;
			}

            // Other components receive this message through the default DevExpress messenger and
            // can set DenyAction. An open subject editor uses it to block generation until editing
            // is finished.
            ReadyToGenEventsMessage msg = new ReadyToGenEventsMessage() { DenyAction = false };
            DevExpress.Mvvm.Messenger.Default.Send(msg);
            if (msg.DenyAction && !SilentMode)
            {
                _dialogService.ShowWarningMessage("Return to the list of subjects (complete editing of subject details) before generating events.",
                    "Editing of Subject Details in Progress", null);
                return;
            }

            // Subject content is pushed into the data model before the template and event-type
            // lookups so that the later reads see current values.
            _dataService.UpdateDocSubjectsContent(_DocDataVM);
            _CurrentTemplate = _dataService.GetCurrentTemplate();
            // A missing template group code is passed as 0.
            _CurrentTemplateGroup = _dataService.GetTemplateGroup(_CurrentTemplate.TEMPLATEGROUPCODE ?? 0, 0);
            ETemplateGroupClass tgClass = (ETemplateGroupClass)_CurrentTemplateGroup.GROUPCLASS;

            // Determine the general mode we need to deal with

            Int64 eventType = _DocDataVM.EVENTTYPECODE ?? -1L;
            // The default of 99 applies when the event type is not found, which makes the
            // multiple-events-for-Primaries mode practically unreachable in that case.
            int maxPrincipals = 99;
            EVENTTYPELOOKUP eti = _dataService.GetEventType(eventType);
            if (eti != null)
                maxPrincipals = eti.NUMPRINCIPALS;
 
			// ContentDir is created here but only filled after the checks below, from the first
			// subject. The first subject's fields therefore decide whether a principal field
			// exists at all.
			ContentDir = new DocContentDir();

            if (_DocDataVM.DocSubjects.Count == 0)
            {
                if(!SilentMode)
                    _dialogService.ShowWarningMessage("Add subjects to the document before creating events.",
                        "Event Generation Error", null);
                return;
            }
            else if (_DocDataVM.DocSubjects[0].DetailContentRecs.Count == 0)
            {
                if(!SilentMode)
                    _dialogService.ShowWarningMessage("Document template contains no data fields.  Process aborted.",
                        "Event Generation Error", null);
                return;
            }

			ContentDir.BuildContentDirectory(ESubjectType.Person, _DocDataVM.DocSubjects[0], _DocDataVM);

			int numPrimaryPersons = GetNumberOfPrimaryPersons();
			int numNonPrimaryPersons = _DocDataVM.DocSubjects.Count - numPrimaryPersons;
            // A negative Principal index means the template has no principal field, which selects
            // the no-principal branch below.
            Boolean hasPrincipal = ContentDir.Principal >= 0;

            EMainEventMode mode = EMainEventMode.SkipMainEvents;
            if (hasPrincipal)
            {
                if (numPrimaryPersons == 0)
                {
                    if (!SilentMode)
                        _dialogService.ShowWarningMessage("No main event will be generated because no Primary person was designated.",
                            "Event Generation Warning", null);
                    mode = EMainEventMode.SkipMainEvents;
                }
                else if (numPrimaryPersons > maxPrincipals && numPrimaryPersons > 1)
                {
                    if (numNonPrimaryPersons > 0 && !SilentMode)
                        _dialogService.ShowWarningMessage("Multiple subjects are identified as Primary.  Each will receive its own event." +
							Environment.NewLine + "You will need to manually associate any other (non-Primary) subjects as witnesses to the proper events.",
                            "Event Generation Warning", null);
                    mode = EMainEventMode.CreateMultipleMainEventsForPrimaryPersonsOnly;
                }
                else
                {
                    mode = EMainEventMode.CreateSingleMainEventForPrimaryPersonsOnly;
                }
            }                
            else
            {
                // Without a principal field, non-register templates get one main event per
                // subject. Register templates get a single shared event, except early census
                // templates, which are recorded per subject.
                if (tgClass != ETemplateGroupClass.Register)
                    mode = EMainEventMode.CreateMultipleMainEvents;
                else
                {
                    if (_DocDataVM != null && CensusHelpers.IsEarlyCensus(_DocDataVM.TEMPLATECODE ?? 0))
                        mode = EMainEventMode.CreateMultipleMainEvents;
                    else
                        mode = EMainEventMode.CreateSingleMainEvent;
                }
            }

            switch(mode)
            {
                case EMainEventMode.CreateSingleMainEvent:
                case EMainEventMode.CreateMultipleMainEvents:
                    BuildEventsForAllSubjects(mode, tgClass);
                    break;
                case EMainEventMode.CreateSingleMainEventForPrimaryPersonsOnly:
                case EMainEventMode.CreateMultipleMainEventsForPrimaryPersonsOnly:
                    BuildEventsForPrimarySubjects(mode);
                    // Obituary templates additionally get an alternate main event of the obituary
                    // event type after the Primary events are built.
                    if (_DocDataVM.TEMPLATECODE == Constants.DOC_OBITUARY_TEMPLATECODE)
                        BuildAlternateMainEvent(mode, Constants.OBITUARY_EVENTTYPE);
                    break;
                default:
                    break;
            }

			// CandidateEvents receives the same entries as WorkingEvents, in the same order.
			foreach (var e in WorkingEvents)
				CandidateEvents.Add(e);
        }

        /// <summary>
        /// Creates main events for every subject when there is no principal field. Null, NONE,
        /// non-positive and one further specific event type code skip main events entirely. In that
        /// case each subject only gets its secondary events, with a null main event.
        /// </summary>
        private void BuildEventsForAllSubjects(EMainEventMode eMainEventMode, ETemplateGroupClass currTGClass)
        {
            AssertedTargetModelVM mainEvent = null;

            if (_DocDataVM.EVENTTYPECODE != null && _DocDataVM.EVENTTYPECODE != Constants.NONE_EVENTTYPE
                && _DocDataVM.EVENTTYPECODE != 50921392431738966L && _DocDataVM.EVENTTYPECODE > 0)
            {
                // Add creation of main event (in default mode)
                if (eMainEventMode == EMainEventMode.CreateSingleMainEvent)
                {
                    // Single mode: one shared main event takes the document's place summary and
                    // common date. Every subject is folded into it, and the collected residence
                    // places become its PLACEDETAIL.
                    mainEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, _DocDataVM.EVENTTYPECODE));
                    mainEvent.PLACESUMMARY = _DocDataVM.PLACESUMMARY;
                    mainEvent.IsMainEvent = true;
                    ApplyCommonEventDate(mainEvent);
                    StringBuilder placeDetail = new StringBuilder();
                    foreach (var docSubj in _DocDataVM.DocSubjects)
                    {
                        ProcessSubjectEvent(docSubj, mainEvent, currTGClass, placeDetail);
                    }
                    if(placeDetail.Length > 0)
                        mainEvent.PLACEDETAIL = placeDetail.ToString();

                    if (mainEvent != null)
						WorkingEvents.Add(mainEvent);
                }
                // Add main event for each person so designated (if numPrincipals fields exist)
                else if (eMainEventMode == EMainEventMode.CreateMultipleMainEvents)
                {                
                    // and then allow for specific doc template / design code
                    // i.e. create multiple main events
                    foreach (var docSubj in _DocDataVM.DocSubjects)
                    {
                        // Each subject needs its own content directory, so it is rebuilt whenever
                        // the previous subject's processing flagged it.
                        if (ContentDir.NeedsReset)
                        {
                            ContentDir = new DocContentDir();
                            ContentDir.BuildContentDirectory(ESubjectType.Person, docSubj, _DocDataVM);
                        }

                        ContentDir.NeedsReset = true;

                        mainEvent = new AssertedTargetModelVM(BuildNewEvent(_DocDataVM.DocumentID, _DocDataVM.EVENTTYPECODE));
                        mainEvent.IsMainEvent = true;
                        StringBuilder placeDetail = new StringBuilder();

                        // Census events keep the document-level place and date. Every other type
                        // takes the place summary and event date from this subject's own fields.
                        if(mainEvent.TargetTypeCode == Constants.CENSUS_EVENTTYPE)
                        {
                            mainEvent.PLACESUMMARY = _DocDataVM.PLACESUMMARY;
                            ApplyCommonEventDate(mainEvent);
                        }
                        else
                        {
                            bool missingRequired;
							string detailDesc;
							mainEvent.PLACESUMMARY = BuildDocSubjPlaceSummary(docSubj, 0, false, out detailDesc, out missingRequired).Trim();
                            mainEvent.PLACEDETAIL = detailDesc;
                            bool missingDate;
							ApplyEventDate(mainEvent, docSubj, out missingDate);
                        }

						switch (_DocDataVM.EVENTTYPECODE)
						{
							case Constants.RESIDENCE_EVENTTYPE:
								AssertedTargetModelVM residenceEvent;
								// Builders with an out parameter add the event they produce, which
								// is not necessarily mainEvent. Builders that return only a bool
								// decide whether mainEvent itself is kept.
								if (BuildResidenceEvent(docSubj, mainEvent, true, out residenceEvent))
									WorkingEvents.Add(residenceEvent);
								break;
							case Constants.RELIGION_EVENTTYPE:
								AssertedTargetModelVM religionEvent;
								if (BuildReligionEvent(docSubj, mainEvent, true, out religionEvent))
									WorkingEvents.Add(religionEvent);
								break;
							case Constants.DEED_EVENTTYPE:
							case Constants.TAXES_EVENTTYPE:
							case Constants.LAND_EVENTTYPE:
								if (BuildLandEvent(docSubj, mainEvent))
									WorkingEvents.Add(mainEvent);
								break;
							case Constants.EDUCATION_EVENTTYPE:
							case Constants.GRADUATION_EVENTTYPE:
								if (BuildEducationEvent(docSubj, mainEvent))
									WorkingEvents.Add(mainEvent);
								break;
							case Constants.BIRTH_EVENTTYPE:
								AssertedTargetModelVM birthEvent;
								if (BuildBirthEvent(docSubj, mainEvent, true, out birthEvent))
									WorkingEvents.Add(birthEvent);
								break;
							case Constants.DEATH_EVENTTYPE:
								AssertedTargetModelVM deathEvent;
								if (BuildDeathEvent(docSubj, mainEvent, true, out deathEvent))
									WorkingEvents.Add(deathEvent);
								break;
							case Constants.FUNERAL_EVENTTYPE:
								AssertedTargetModelVM funeralEvent;
								if (BuildFuneralEvent(docSubj, mainEvent, true, out funeralEvent))
									WorkingEvents.Add(funeralEvent);
								break;
							case Constants.BURIAL_EVENTTYPE:
								AssertedTargetModelVM burialEvent;
								if (BuildBurialEvent(docSubj, mainEvent, true, out burialEvent))
									WorkingEvents.Add(burialEvent);
								break;
							case Constants.TRAVEL_EVENTTYPE:
								bool isImmigrant = GetBoolDetailString(docSubj, Constants.SUBJ_DOC_TREAT_IMMIGRANT_INFOTYPECODE);
								// An unresolved type or an event with no subgroups is settled here
								// as Immigration or Travel, based on the subject's immigrant flag.
								if ((mainEvent.TargetTypeCode == null) || (mainEvent.SubGroups.Count == 0))
								{
									// From a UI selection in Designate Events, we did not resolve this do figure out if Immigration
									// or Travel, so this is an inline sub-event here
									if (isImmigrant)
										mainEvent.TargetTypeCode = Constants.IMMIGRATION_EVENTTYPE;
									else
										mainEvent.TargetTypeCode = Constants.TRAVEL_EVENTTYPE;

									if (BuildTravelEvent(docSubj, mainEvent))
										WorkingEvents.Add(mainEvent);													
								}
								else
								{
									// Make sure the status for this main person agrees with the overall known status of the set
									if (isImmigrant != (mainEvent.TargetTypeCode == Constants.IMMIGRATION_EVENTTYPE))
										if(!SilentMode)
											_dialogService.ShowWarningMessage(@"Some primary persons were marked as immigrants, but not all." + Environment.NewLine +
												"Only those persons will be in the Immigration event (no travel event generated).",
												@"Inconsistent Designation of Travellers as Immigrants", null);
									if(BuildTravelEvent(docSubj, mainEvent))
										WorkingEvents.Add(mainEvent);
								}
								break;
							case Constants.IMMIGRATION_EVENTTYPE:
								AssertedTargetModelVM immigrationEvent;
								if (BuildImmigrationEvent(docSubj, mainEvent, true, out immigrationEvent))
									WorkingEvents.Add(immigrationEvent);
								break;
							case Constants.EMIGRATION_EVENTTYPE:
								if (BuildEmigrationEvent(docSubj, mainEvent))
									WorkingEvents.Add(mainEvent);
								break;
                            case Constants.SSDI_EVENTTYPE:
                                AssertedTargetModelVM ssdiEvent;
                                if (BuildSSDIEvent(docSubj, mainEvent, true, out ssdiEvent))
                                    WorkingEvents.Add(ssdiEvent);
                                break;
                            case Constants.CENSUS_EVENTTYPE:
                                // Census subjects go through the full per-person path, which also
                                // collects residence places into placeDetail.
                                ProcessSubjectEvent(docSubj, mainEvent, currTGClass, placeDetail);
                                if (placeDetail.Length > 0)
                                    mainEvent.PLACEDETAIL = placeDetail.ToString();

                                if (mainEvent != null)
                                    WorkingEvents.Add(mainEvent);
                                break;
                            case Constants.NATURALIZATION_EVENTTYPE:
                            case Constants.MARRIAGE_EVENTTYPE:
                            case Constants.BUILD_BUILT_EVENTTYPE:
                            case Constants.BUILD_DESTROYED_EVENTTYPE:
                            case Constants.BUILD_HISTORY_EVENTTYPE:
                            case Constants.MEMBERSHIP_EVENTTYPE:
                            case Constants.CITIZENSHIP_EVENTTYPE:
                                // These types produce no main event in this mode. Only the
                                // secondary events below are filled for them.
                                break;
							default:
								// Special case for template / modes that don't relate to a selected event type...i.e. PrepareAsSubEvent
								// in which case BuildMainEvents() is called by the selection GUI, so we don't know the event type.	
								if(BuildLandEvent(docSubj, mainEvent)) // Tentative fallback
									WorkingEvents.Add(mainEvent);
								break;
						}

                        // Parent and secondary events for the main events only; ProcessSubjectEvent
                        // has already filled them for a named person under the census type above.
                        if (!(_DocDataVM.EVENTTYPECODE == Constants.CENSUS_EVENTTYPE
                            && docSubj.Subject.SUBJECTTYPE == (int)ESubjectType.Person
                            && !string.IsNullOrWhiteSpace(docSubj.NAME)))
                            FillSecondaryEvents(docSubj, mainEvent);
                        // Forces the next subject to rebuild ContentDir even if a builder cleared
                        // the flag.
                        ContentDir.NeedsReset = true;
                    }
                }
            }
            else  // There is no main event - we're at the sub-event level
            {
                foreach (var docSubj in _DocDataVM.DocSubjects)
                {
                    // The sub-event path runs FillSecondaryEvents with no main event to attach to.
                    FillSecondaryEvents(docSubj, null);
                }
            }
        }

        /// <summary>
        /// Attaches one person subject to mainEvent as a principal child event, fills its name,
        /// role, source and location details, and adds secondary and parent residence events.
        /// Non-person subjects and unnamed persons produce no child event. Callers pass a shared
        /// placeDetail that gathers distinct residence places across subjects.
        /// </summary>
        private void ProcessSubjectEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent, ETemplateGroupClass currTGClass, StringBuilder placeDetail)
        {
            if (ContentDir.NeedsReset)
            {
                ContentDir = new DocContentDir();
                ContentDir.BuildContentDirectory(ESubjectType.Person, docSubj, _DocDataVM);
            }

            ContentDir.NeedsReset = true;

            // NeedsReset is already set, so a skipped non-person subject still makes the next
            // caller rebuild ContentDir.
            if (docSubj.Subject.SUBJECTTYPE != (int)ESubjectType.Person)
                return;

            bool missingDate = false;
            string eventDate = GetEventDateDetail(docSubj, out int sortDate, out missingDate);

            if (!string.IsNullOrEmpty(eventDate))
			{
				// A non-empty subject date that differs case-insensitively replaces the main
				// event's date and sort date. In single mode, the last subject with a differing
				// date therefore wins.
				if (string.Compare(eventDate, mainEvent.TargetDATE, true) != 0)
				{
					mainEvent.TargetDATE = eventDate; // prefer this info as more detailed?
					mainEvent.TargetSORTDATE = sortDate;
				}
			}

			AssertedTargetModelVM childEvent = null;
            if (!string.IsNullOrWhiteSpace(docSubj.NAME))
                childEvent = ApplyPersonToEvent(docSubj, mainEvent);
            else if (!SilentMode)
                _dialogService.ShowWarningMessage("Skipping particpants with no name.", "Event Generation Warning", null);

            if (childEvent != null)
            {
				string actSur, actGiven, actPart3, actPart4;
				childEvent.ActualName = GetNameUsedDetail(docSubj, out actSur, out actGiven, out actPart3, out actPart4);
                childEvent.ActualGiven = actGiven;
				childEvent.ActualSurname = actSur;
				
                childEvent.Surname = docSubj.Subject.Name1;
                childEvent.GivenName = docSubj.Subject.Name2;
                childEvent.Sex = GetSexDetail(docSubj);
                bool isRelation;
                childEvent.Role1 = GetRoleDetail(docSubj, out isRelation);

                // A census entry with no role gets a default: "Head of Household" for early census
                // templates and "Household Member" otherwise.
                if (mainEvent.TargetTypeCode == Constants.CENSUS_EVENTTYPE && String.IsNullOrEmpty(childEvent.Role1))
                {
					if (_DocDataVM != null && CensusHelpers.IsEarlyCensus(_DocDataVM.TEMPLATECODE ?? 0))
						childEvent.Role1 = "Head of Household";
					else
						childEvent.Role1 = "Household Member";
                }

                childEvent.RoleIsRelation = isRelation;
                childEvent.REMARKS = GetRemarksDetail(docSubj);
                childEvent.Page = GetPageDetail(docSubj);
                childEvent.Line = GetLineDetail(docSubj);
                childEvent.Column = GetColumnDetail(docSubj);
                childEvent.AGE = GetAge(docSubj);
                childEvent.ISPRINCIPAL = true;
                
                AddSourceDetail(docSubj, childEvent, currTGClass);
                // Every child event uses the document description as its source detail comment.
                childEvent.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;

                string resPlace, placeSummary;
                if (GetResidencePlaceSummary(docSubj, mainEvent, out resPlace, out placeSummary))
                {
                    // A place is added only if placeDetail does not already contain it, ignoring
                    // case, and entries are joined with "; ". For example, "Oak Town" is skipped
                    // when "oak town; Elm City" is already present.
                    if (!placeDetail.ToString().ToUpper().Contains(placeSummary.ToUpper()))
                    {
                        if (placeDetail.Length > 0)
                            placeDetail.Append(@"; ");
                        placeDetail.Append(placeSummary);
                    }
                }

                FillSecondaryEvents(docSubj, mainEvent);

                AssertedTargetModelVM parentEvent;
                // The child's role code decides the parent residence event, so this step must run
                // after the role has been resolved above.
                if (BuildParentResidenceEvent(docSubj, mainEvent, childEvent.ROLE1CODE, out parentEvent))
			        WorkingEvents.Add(parentEvent);
            }
			// Set again because the helpers above may read or reset ContentDir. The next subject
			// must start from a fresh directory.
			ContentDir.NeedsReset = true;
		}
		#endregion
	}
}
