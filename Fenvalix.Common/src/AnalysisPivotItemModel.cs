/*
 * Turns one analysis data record into a flat row for a pivot grid. The model constructor first
 * copies the fields every dataset shares and derives text from them: titles built by
 * StringBuilderHelpers, an English month name, year ranges cut from the sort date, place levels
 * and a combined event type. A switch on the dataset type then casts the same model to its source,
 * subject, event or family subtype and fills the fields only that type has, with placeholder text
 * where values are empty. The parameterless constructor leaves every field at its default.
 * Inherited row members such as ID, DocID, SOURCEID and SUBJECTID are declared in
 * BaseListItemModel.
 */
using System;
using System.Collections.Generic;


namespace Fenvalix.Common
{
    /// <summary>
    /// One analysis row for a source, subject, event or family pivot, filled in from a
    /// BaseAnalysisDataModel.
    /// </summary>
    public class AnalysisPivotItemModel : BaseListItemModel
    {
        #region analysis view specific properties
        internal BaseAnalysisDataModel? Model = null;
        public EPivotDataType DataType { get; set; }
        public long InfoRecID { get; set; }
        public string? TemplateTitle { get; set; }
        public string? FullInfoRecTitle { get; set; }
        public string? IRSubjectDesc { get; set; }
        public string? DAY { get; set; }
        public string? MonthName { get; set; }
        public int MONTH { get; set; }
        public string? YEAR { get; set; }
        /// <summary>
        /// SortYear and the three range fields below are text, not numbers, so grouping on them
        /// puts rows into decade, half-century and century bins. They are cut from the first four
        /// characters of the model's sort date.
        /// </summary>
        public string? SortYear { get; set; }
        public string? Year10 { get; set; }
        public string? Year50 { get; set; }
        public string? Year100 { get; set; }
        public string? IRSORTDATE { get; set; }
        public string? EventType { get; set; }
        public string? SubEventType { get; set; }
        /// <summary>
        /// Country and AdminDiv1 to AdminDiv5 take the model's place levels PName0 to PName5, in
        /// that order.
        /// </summary>
        public string? Country { get; set; }
        public string? AdminDiv1 { get; set; }
        public string? AdminDiv2 { get; set; }
        public string? AdminDiv3 { get; set; }
        public string? AdminDiv4 { get; set; }
        public string? AdminDiv5 { get; set; }
        public string? Locality { get; set; }
        public string? PLACESUMMARY { get; set; }
        public string? USERFIELD1 { get; set; }
        public string? USERFIELD2 { get; set; }
        /// <summary>
        /// The model constructor sets RecordCount to 1 on every row, so a sum of RecordCount over a
        /// group equals the number of rows in it.
        /// </summary>
        public long EventsCount { get; set; }
        public long SubjectsCount { get; set; }
        public long FamiliesCount { get; set; }
        public long PrincipalEventsCount { get; set; }
        public long WitnessEventsCount { get; set; }
        public long RecordCount { get; set; }
        /// <summary>
        /// ItemType and ItemTitle are filled differently per dataset type: source type and label,
        /// subject type and name with ID, event type and title, or an empty type with the family
        /// title.
        /// </summary>
        public string? ItemType { get; set; }
        public string? ItemTitle { get; set; }

        public string? SubjectFullName { get; set; }
        /// <summary>
        /// In subject rows the given name comes from Name2, the surname from Name1, the prefix from
        /// Name3 and the suffix from Name4.
        /// </summary>
        public string? SubjectGivenName { get; set; }
        public string? SubjectSurname { get; set; }
        public string? SubjectPrefix { get; set; }
        public string? SubjectSuffix { get; set; }
        /// <summary>
        /// Built as full name, ID in brackets, a space and the vital years, for example "Ann Lee
        /// [7] (b. 1850-d. 1910)". With no vital years the text ends in "] " with a trailing space.
        /// </summary>
        public string? SubjectNameAndVitals { get; set; }
        public string? ALTFIELD1 { get; set; }
        public string? ALTFIELD2 { get; set; }

        /// <summary>
        /// ActualFullName is composed by BuildActualNameStr from the four parts below, with empty
        /// strings for its last two arguments.
        /// </summary>
        public string? ActualFullName { get; set; }
        public string? ActualSurname { get; set; }
        public string? ActualGivenName { get; set; }
        public string? ActualPrefix { get; set; }
        public string? ActualSuffix { get; set; }
        /// <summary>
        /// Only subject rows copy IsPrincipal from the model; other rows keep false.
        /// </summary>
        public bool IsPrincipal { get; set; }

        /// <summary>
        /// EVENTID and the event fields below are set only for EventsPivot rows.
        /// </summary>
        public long EVENTID { get; set; }
        public string? EventYear { get; set; }
        public string? EventDate { get; set; }
        public string? EventFullLocation { get; set; }
        public string? EventLocation { get; set; }
        public string? EventDescription { get; set; }
        public string? EventLocationDetail { get; set; }

        /// <summary>
        /// Filled from SplitEventLocation: index 4 takes its return value, and indexes 0 to 3 take
        /// its out values in the order given.
        /// </summary>
        public string? EventRevLocation0 { get; set; }
        public string? EventRevLocation1 { get; set; }
        public string? EventRevLocation2 { get; set; }
        public string? EventRevLocation3 { get; set; }
        public string? EventRevLocation4 { get; set; }

        /// <summary>
        /// Set only for FamiliesPivot rows.
        /// </summary>
        public long FAMILYID { get; set; }

        /// <summary>
        /// Typed as object but initialized as List&lt;long&gt;; code reading these must cast them
        /// back.
        /// </summary>
        public object EventIDs { get; set; } = new List<long>();
        public object FamilyIDs { get; set; } = new List<long>();
        public object SubjectIDs { get; set; } = new List<long>();
        public object PEventIDs { get; set; } = new List<long>();
        public object WEventIDs { get; set; } = new List<long>();
        /// <summary>
        /// Copied from the model's NUMPRINCIPALS for every dataset type.
        /// </summary>
        internal int NumPrincipals { get; set; }

        /// <summary>
        /// Subject rows fill these from StringBuilderHelpers; event rows fill only SortDates. Other
        /// rows keep empty strings.
        /// </summary>
        public string SubjectVitalDates { get; set; } = string.Empty;
        public string SubjectOtherNames { get; set; } = string.Empty;
        public string SortDates { get; set; } = string.Empty;
        public string SubjectVitalLocations { get; set; } = string.Empty;
        #endregion

        #region Constructors
        /// <summary>
        /// Empty constructor
        /// </summary>
        public AnalysisPivotItemModel()
        {
            // Nothing derived is set here; rows meant for pivots come from the model constructor.
            Model = null;
        }
        /// <summary>
        /// Constructor used by PopulateRow to set all the AnalysisPivotItemValues. Count is always 1 as this method is only called once per row of the dataset.
        /// </summary>
        /// <param name="model"></param>
        /// <param name="iD"></param>
        /// <param name="datasetType"></param>
        public AnalysisPivotItemModel(BaseAnalysisDataModel model, long iD, EAnalysisDataSourceTypes datasetType)
        {
            // Fields common to every dataset type are set first; the switch below adds the fields
            // for each type.
            AnalysisDataSourceType = datasetType;
            //These are set for every value
            InfoRecID = model.InfoRecID;
            // DocID and InfoRecID both hold the record ID, while ID is taken from the iD argument
            // further down.
            DocID = model.InfoRecID;
            RecordCount = 1;
            // With no ShortLabel the main event type plus " (Generic)" stands in, for example
            // "Birth (Generic)".
            FullInfoRecTitle = StringBuilderHelpers.UpdateEventDesc(model.Year, model.MainEventType ?? string.Empty, string.IsNullOrEmpty(model.ShortLabel) ? model.MainEventType + " (Generic)" : model.ShortLabel,
                model.TemplateCode, model.IRSubject, model.SubEventType);

            // Same text as the full title but without the subject, with the record ID appended,
            // for example "...[42]".
            InfoRecLabel = StringBuilderHelpers.UpdateEventDesc(model.Year, model.MainEventType ?? string.Empty,
                string.IsNullOrEmpty(model.ShortLabel) ? model.MainEventType + " (Generic)" : model.ShortLabel,
                model.TemplateCode, "", model.SubEventType) +
                string.Format("[{0}]", model.InfoRecID);

            // TemplateTitle keeps the model's raw InfoRecTitle, unlike FullInfoRecTitle, which is
            // composed above.
            TemplateTitle = model.InfoRecTitle;
            DAY = model.Day;
            // A null month becomes 0 before the name lookup.
            MonthName = ClzDateResources.GetMonthName(model.Month.GetValueOrDefault(), EDateLanguage.dlEnglish);
            // MONTH holds 0 when the model has no month, the same value used for the name lookup.
            MONTH = model.Month.GetValueOrDefault();
            YEAR = model.Year;
            IRSORTDATE = model.SortDate;
            TEMPLATECODE = model.TemplateCode;
            // Null becomes empty here, so IRSubjectDesc is never null on rows built from a model.
            IRSubjectDesc = model.IRSubject ?? string.Empty;

            // Year100 is not cleared on this path, so it stays null.
            if (string.IsNullOrEmpty(model.SortDate))
            {
                // Empty strings rather than null keep rows without a sort date in one blank group.
                SortYear = "";
                Year10 = "";
                Year50 = "";
            }
            else
            {
                // SortDate must hold at least 4 digits here. For example "1873..." gives SortYear
                // "1873", Year10 "1870-9", Year50 "1850-1899" and Year100 "1800-1899".
                string sortYearStr = model.SortDate.Substring(0, 4);
                SortYear = sortYearStr;
                // The first two characters are the century prefix, for example "18" from "1873".
                string century = sortYearStr.Substring(0, 2);
                // int.Parse throws if the 3rd and 4th characters are not digits.
                int numericYearEnd50 = int.Parse(sortYearStr.Substring(2, 2));
                // The first three characters, for example "187", plus "0-9" give the decade label.
                string year10 = sortYearStr.Substring(0, 3);
                Year10 = year10 + "0-9";
                // The last two year digits pick the half: 49 gives "1800-1849" and 50 gives
                // "1850-1899" for century "18".
                if (numericYearEnd50 < 50)
                {
                    Year50 = century + "00-" + century + "49";
                }
                else
                {
                    Year50 = century + "50-" + century + "99";
                }
                Year100 = century + "00-" + century + "99";
            }
            Country = model.PName0;
            AdminDiv1 = model.PName1;
            AdminDiv2 = model.PName2;
            AdminDiv3 = model.PName3;
            AdminDiv4 = model.PName4;
            AdminDiv5 = model.PName5;
            // Locality takes the fourth place level and falls back to the third when the fourth is
            // empty.
            Locality = string.IsNullOrEmpty(model.PName4) ? model.PName3 : model.PName4;
            // A missing main event type shows as "Unspecified" unless a sub event type replaces it
            // below.
            if (string.IsNullOrEmpty(model.MainEventType))
            {
                EventType = "Unspecified";
            }
            else
            {
                EventType = model.MainEventType;
            }
            SubEventType = model.SubEventType;
            PLACESUMMARY = model.PlaceSummary;
            USERRATING = model.IRUserRating;
            USERFILEID = model.UserFileID;
            USERFIELD1 = model.USERFIELD1;
            USERFIELD2 = model.USERFIELD2;
            // Rows from this constructor are top-level with no parent.
            Level = 0;
            Parent = null;

            // This overrides the "Unspecified" or main type chosen above, for example "Baptism
            // [Birth]".
            if (!string.IsNullOrEmpty(model.SubEventType))
            {
                EventType = model.SubEventType + " [" + model.MainEventType + "]";
            }
            NumPrincipals = model.NUMPRINCIPALS;
            // ID comes from the caller, not from the model.
            ID = iD;
            #region Switch Case
            // Each case casts the model to the type its dataset needs; a mismatched model gives
            // null and the ! access throws.
            switch (datasetType)
            {
                case EAnalysisDataSourceTypes.SrcIRPivot:
                    SourceAnalysisDataModel? sourceDataModel;
                    sourceDataModel = model as SourceAnalysisDataModel;

                    SOURCEID = sourceDataModel!.SOURCEID;
                    // Empty source type and label fall back to placeholder text so such rows still
                    // group under a visible caption.
                    ItemType = string.IsNullOrEmpty(sourceDataModel.SOURCETYPE) ? "No Source Cited" : sourceDataModel.SOURCETYPE;
                    ItemTitle = string.IsNullOrEmpty(sourceDataModel.SOURCELABEL) ? "No Source Cited." : sourceDataModel.SOURCELABEL;
                    ItemInfoRating = sourceDataModel.SrcInfoRating;
                    
                    SOURCETITLE = sourceDataModel.SOURCETITLE;
                    SourceAuthor = sourceDataModel.SOURCEAUTHOR;
                    ARTICLETITLE = sourceDataModel.ARTICLETITLE;
                    COLLECTIONNAME = sourceDataModel.COLLECTIONNAME;
                    RepositoryName = sourceDataModel.REPOSITORYNAME;
                    ALTERNATEID = sourceDataModel.ALTERNATEID;

                    // Counts start at 0 and are accumulated elsewhere per pivot group.
                    EventsCount = 0;
                    FamiliesCount = 0;
                    SubjectsCount = 0;
                    break;
                case EAnalysisDataSourceTypes.SubjIRPivot:
                    SubjectAnalysisDataModel? subjectDataModel;
                    subjectDataModel = model as SubjectAnalysisDataModel;

                    // SUBJECTDOCUMENTID takes the subject's own SubjInfoRecID, separate from the
                    // row's InfoRecID.
                    SUBJECTID = subjectDataModel!.SubjectID;
                    SOURCEID = subjectDataModel.SOURCEID;
                    SUBJECTDOCUMENTID = subjectDataModel.SubjInfoRecID;
                    // ItemTitle is the full name followed by the subject ID in brackets, for
                    // example "Ann Lee [7]".
                    ItemTitle = subjectDataModel.SubjectFullName + " [" + subjectDataModel.SubjectID.ToString() + "]";
                    ItemType = subjectDataModel.SubjectType;
                    ItemInfoRating = subjectDataModel.InfoRating;
                    SubjectGivenName = subjectDataModel.Name2;
                    SubjectSurname = subjectDataModel.Name1;
                    SubjectSuffix = subjectDataModel.Name4;
                    SubjectPrefix = subjectDataModel.Name3;
                    SUBJECTTYPE = subjectDataModel.SUBJECTTYPE;
                    ALTERNATEID = subjectDataModel.ALTERNATEID;
                    ALTFIELD1 = subjectDataModel.ALTFIELD1;
                    ALTFIELD2 = subjectDataModel.ALTFIELD2;

                    string birthDateStr = string.Empty;
                    string marriageDateStr = string.Empty;
                    string deathDateStr = string.Empty;
                    string vitalsLinkStr = string.Empty;
                    // anyVtlSet records whether a birth or death year exists, so the parentheses
                    // are added only then.
                    bool anyVtlSet = false;

                    if (!String.IsNullOrEmpty(subjectDataModel.EVENT1SORTDATE))
                    {
                        // Only the first 4 characters, the year, are used, giving "b. 1850"; a
                        // sort date shorter than 4 throws.
                        birthDateStr = "b. " + subjectDataModel.EVENT1SORTDATE.Substring(0, 4);
                        anyVtlSet = true;
                    }

                    if (!String.IsNullOrEmpty(subjectDataModel.EVENT3SORTDATE))
                    {
                        // Uses the first four characters of the death sort date, for example "d.
                        // 1910"; a shorter value throws.
                        deathDateStr = "d. " + subjectDataModel.EVENT3SORTDATE.Substring(0, 4);
                        if (!String.IsNullOrEmpty(birthDateStr))
                        {
                            // The dash appears only when both birth and death years exist, for
                            // example "(b. 1850-d. 1910)".
                            vitalsLinkStr = "-";
                        }
                        anyVtlSet = true;
                    }

                    string vitalDatesPartStr = string.Empty;
                    if (anyVtlSet)
                    {
                        // With one year only, the result is "(b. 1850)" or "(d. 1910)", since
                        // vitalsLinkStr stays empty.
                        vitalDatesPartStr = "(" + (birthDateStr + vitalsLinkStr + deathDateStr).Trim() + ")";
                    }
                    SubjectNameAndVitals = subjectDataModel.SubjectFullName + " [" + subjectDataModel.SubjectID.ToString() + "] " + vitalDatesPartStr;

                    // The subject type is cast to ESubjectType so the helper can choose how to
                    // word the three event dates.
                    SubjectVitalDates = StringBuilderHelpers.BuildVitalDatesString(subjectDataModel.EVENT1DATE, subjectDataModel.EVENT2DATE, subjectDataModel.EVENT3DATE, (ESubjectType)subjectDataModel.SUBJECTTYPE);
                    SubjectOtherNames = StringBuilderHelpers.BuildOtherSubjectNames(subjectDataModel.Name2, subjectDataModel.OTHERSURNAMES, subjectDataModel.SUBJECTTYPE);
                    SortDates = StringBuilderHelpers.BuildVitalsSortDate(subjectDataModel.EVENT1SORTDATE, subjectDataModel.EVENT2SORTDATE, subjectDataModel.EVENT3SORTDATE, (ESubjectType)subjectDataModel.SUBJECTTYPE);

                    // Family members pair event 1 with event 3 for locations; other subject types
                    // pair event 1 with event 2.
                    if (subjectDataModel.SUBJECTTYPE == (long)ESubjectType.Person)
                    {
                        // For Person subjects the locations of event 1 and event 3 are paired.
                        SubjectVitalLocations = StringBuilderHelpers.BuildVitalLocsString(subjectDataModel.EVENT1LOCATION, subjectDataModel.EVENT3LOCATION, (ESubjectType)subjectDataModel.SUBJECTTYPE);
                    }
                    else
                    {
                        SubjectVitalLocations = StringBuilderHelpers.BuildVitalLocsString(subjectDataModel.EVENT1LOCATION, subjectDataModel.EVENT2LOCATION, (ESubjectType)subjectDataModel.SUBJECTTYPE);
                    }

                    ROLEDESC = subjectDataModel.RoleDesc;
                    // The actual name parts are also stored one by one below for separate columns.
                    ActualFullName = StringBuilderHelpers.BuildActualNameStr(subjectDataModel.ActualSurname, subjectDataModel.ActualGivenName, subjectDataModel.ActualPrefix, subjectDataModel.ActualSuffix, "", "");
                    ActualSurname = subjectDataModel.ActualSurname;
                    ActualGivenName = subjectDataModel.ActualGivenName;
                    ActualPrefix = subjectDataModel.ActualPrefix;
                    ActualSuffix = subjectDataModel.ActualSuffix;

                    // Copied as is; subject rows are the only ones where IsPrincipal can become
                    // true.
                    IsPrincipal = subjectDataModel.IsPrincipal;

                    EventsCount = 0;
                    PrincipalEventsCount = 0;
                    WitnessEventsCount = 0;
                    FamiliesCount = 0;
                    break;
                case EAnalysisDataSourceTypes.EventsPivot:
                    EventAnalysisDataModel? eventDataModel;
                    eventDataModel = model as EventAnalysisDataModel;
                    EVENTID = eventDataModel!.EVENTID;
                    EventYear = eventDataModel.EventYear.ToString();
                    EventDate = eventDataModel.EventDate;
                    // The full location joins the place detail with the event location through
                    // BuildFullEventLocation.
                    EventFullLocation = StringBuilderHelpers.BuildFullEventLocation(eventDataModel.EvtPlaceDetail, eventDataModel.EventLocation);
                    EventLocation = eventDataModel.EventLocation;
                    EventDescription = eventDataModel.EventDescription;

                    //Split, revise, and convert rev location to visible gridpane locations.

                    EventRevLocation4 = StringBuilderHelpers.SplitEventLocation(this.EventLocation, out string rightVal1, out string middleVal, out string leftVal1, out string strOtherData);
                    EventRevLocation0 = rightVal1;
                    EventRevLocation1 = middleVal;
                    EventRevLocation2 = leftVal1;
                    EventRevLocation3 = strOtherData;

                    EventLocationDetail = eventDataModel.EvtPlaceDetail;
                    // Overwrites the earlier assignment, replacing null with empty.
                    EventDescription = eventDataModel.EventDescription ?? string.Empty;
                    // Event rows get SortDates from the event's sort date, while subject rows
                    // build it from three vital sort dates.
                    SortDates = StringBuilderHelpers.BuildEventsSortDate(eventDataModel.EvtSortDate);
                    IsMainEvent = eventDataModel.IsMainEvent;
                    // With no event title the main event type in brackets stands in, for example
                    // "[Birth]".
                    ItemTitle = string.IsNullOrEmpty(eventDataModel.EventTitle) ? "[" + eventDataModel.MainEventType + "]" : eventDataModel.EventTitle;
                    ItemType = eventDataModel.EventType;
                    ItemInfoRating = eventDataModel.EvtInfoRating;
                    // -1 marks event and family rows as having no subject.
                    SUBJECTID = -1;
                    SOURCEID = eventDataModel.SOURCEID;
                    SubjectsCount = 0;
                    break;
                case EAnalysisDataSourceTypes.FamiliesPivot:
                    FamilyAnalysisDataModel? familyDataModel;
                    familyDataModel = model as FamilyAnalysisDataModel;                    

                    // Family rows carry no type, so they share one empty ItemType group.
                    ItemType = "";
                    ItemTitle = familyDataModel!.FAMILYTITLE;
                    FAMILYID = familyDataModel.FAMILYID;
                    SUBJECTID = -1;
                    SOURCEID = familyDataModel.SOURCEID;

                    ItemInfoRating = familyDataModel.FamilyInfoRating;

                    SubjectsCount = 0;
                    break;
                // Any other dataset type keeps only the common fields set before the switch.
                default:
                    break;
            }
            #endregion
        }

        #endregion
    }
}
