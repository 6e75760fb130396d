/*
 * Describes one event with its dates, locations, people, media and inclusion flags. The
 * constructor gives every member a non-null default, so callers can append to the lists and the
 * summary without null checks. SetDefaultIncMedia then decides IncMedia by comparing this event's
 * FenvalixEventType with the event type of the current document.
 */
using System.Collections.Generic;
using System.Text;

namespace Fenvalix.Common {
	public class DocumentEventModel {
		public DocumentEventModel() {
			// Define and set default values.
			EventTypeName = "";
			EventTypeID = 0;
			FenvalixEventType = EFenvalixEventType.Undeclared;
			UserDefinedEventType = 0;
			OwnerIDType = 0;
			EventDate = "";
			EventFormatedDate = "";
			EventStoredDate = "";
			// This sentinel sort value is used until a real date is stored, so an event with no
			// date sorts below any ordinary value.
			EventSortDate = -99999999;
			EventDay = "";
			EventMonth = "";
			EventYear = "";
			EventLocList = [];
			EventLocTypes = [];
			EventLocation = "";
			EventDesc = "";
			EventAddr = "";
			Descriptor = "";
			EventCause = "";
			Media = [];
			EventPersons = [];
			// Privacy and sharing default to off, while every Inc flag and Include default to on.
			EPrivate = false;
			Include = true;
			IncMedia = true;
			IncPersons = true;
			IncCause = true;
			ErrorString = "";
			ToolTip = "";
			Shareable = false;
			PrincipalCountError = false;
			EventSummary = new StringBuilder();
		}

		public EFenvalixEventType FenvalixEventType {
			get; set;
		}

		public long UserDefinedEventType {
			get; set;
		}
		public string Descriptor {
			get; set;
		}
		public bool EPrivate {
			get; set;
		}

		public string ErrorString {
			get; set;
		}

		public string EventAddr {
			get; set;
		}

		public string EventCause {
			get; set;
		}
		public string EventDate {
			get; set;
		}
		public string EventDay {
			get; set;
		}
		public string EventDesc {
			get; set;
		}

		public string EventFormatedDate {
			get; set;
		}
		public string EventLocation {
			get; set;
		}

		public List<string> EventLocList {
			get; set;
		}

		public List<string> EventLocTypes {
			get; set;
		}
		public string EventMonth {
			get; set;
		}


		public List<EventPersonModel> EventPersons {
			get; set;
		}
		public int EventSortDate {
			get; set;
		}
		public string EventStoredDate {
			get; set;
		}

		public int EventTypeID {
			get; set;
		}
		public string EventTypeName {
			get; set;
		}

		public string EventYear {
			get; set;
		}

		/// <summary>
		/// This is a public field rather than a property. It starts as an empty builder and is
		/// meant to be appended to, not replaced.
		/// </summary>
		public StringBuilder EventSummary;

		public bool IncCause {
			get; set;
		}
		public bool Include {
			get; set;
		}
		public bool IncMedia {
			get; set;
		}
		public bool IncPersons {
			get; set;
		}
		public List<MediaRecModel> Media {
			get; set;
		}
		public int OwnerIDType {
			get; set;
		}
		public bool PrincipalCountError {
			get; set;
		}
		public bool Shareable {
			get; set;
		}

		public string ToolTip {
			get; set;
		}

		/// <summary>
		/// The match test only runs when curdocEventType is non-null and UserDefinedEventType is
		/// above 0; otherwise media is shown. Birth, Marriage, Death and most other types show
		/// media only when the document type equals the event type. Bapt, Chr, Census and any type
		/// without a case always show it. Occupation, Citizenship and PhysicalDescription never do.
		/// For example, a Marriage event with UserDefinedEventType 5 on a Death document gives
		/// IncMedia false.
		/// </summary>
		public void SetDefaultIncMedia(long? curdocEventType, bool bOverride = true) {

			bool bShow = false;

			if (curdocEventType != null && UserDefinedEventType > 0) {
				switch (FenvalixEventType) {
					case EFenvalixEventType.Birth:
						if (curdocEventType == (long)EFenvalixEventType.Birth) {
							bShow = true;
						}
						break;

					case EFenvalixEventType.Bapt:
					case EFenvalixEventType.Chr:
						bShow = true;
						break;

					case EFenvalixEventType.Marriage:
						if (curdocEventType == (long)EFenvalixEventType.Marriage) {
							bShow = true;
						}
						break;

					case EFenvalixEventType.Death:
						if (curdocEventType == (long)EFenvalixEventType.Death) {
							bShow = true;
						}
						break;

					case EFenvalixEventType.SocSecNo:
						if (curdocEventType == (long)EFenvalixEventType.SocSecNo) {
							bShow = true;
						}
						break;

					case EFenvalixEventType.Funeral:
					// Funeral and Burial both require a Burial document, so a Funeral event on a
					// Funeral document gets false.
					case EFenvalixEventType.Burial:
						if (curdocEventType == (long)EFenvalixEventType.Burial) {
							bShow = true;
						}
						break;

					case EFenvalixEventType.Occupation:
					case EFenvalixEventType.Citizenship:
					case EFenvalixEventType.PhysicalDescription:
						bShow = false;
						break;

					case EFenvalixEventType.Religion:
						if (curdocEventType == (long)EFenvalixEventType.Religion) {
							bShow = true;
						}
						break;

					case EFenvalixEventType.Residence:
						if (curdocEventType == (long)EFenvalixEventType.Residence) {
							bShow = true;
						}
						break;

					case EFenvalixEventType.Education:
						if (curdocEventType == (long)EFenvalixEventType.Education) {
							bShow = true;
						}
						break;

					case EFenvalixEventType.Land:
						if (curdocEventType == (long)EFenvalixEventType.Land) {
							bShow = true;
						}
						break;

					case EFenvalixEventType.Immigration:
						// An Immigration event matches either an Emigration or an Immigration
						// document. An Emigration event has no case of its own and falls to the
						// default.
						if (curdocEventType == (long)EFenvalixEventType.Emigration || curdocEventType == (long)EFenvalixEventType.Immigration) {
							bShow = true;
						}
						break;

					case EFenvalixEventType.Naturalization:
						if (curdocEventType == (long)EFenvalixEventType.Naturalization) {
							bShow = true;
						}
						break;

					case EFenvalixEventType.Census:
						bShow = true;
						break;
					case EFenvalixEventType.Deed:
						if (curdocEventType == (long)EFenvalixEventType.Deed) {
							bShow = true;
						}
						break;
					default:
						bShow = true;
						break;
				}
			} else {
				bShow = true;
			}
			// Passing bOverride false forces IncMedia off whatever the switch chose.
			IncMedia = bShow && bOverride;
		}
	}
}
