/*
 * Wraps a DocumentDataModel so its scalar columns can be read, written and checked for changes by
 * name through the base class's GetValue, SetValue, GetOriginalValue and GetIsChanged helpers, and
 * wraps its child lists in ChangeTrackingCollection instances built in the
 * InitializeCollectionProperties override. Lookup helpers scan the common content records and each
 * subject's detail content records, matching on info description code or info type code. Two title
 * builders assemble a display string from year, template title or short label, event type and
 * sub-event, place summary and subject count, with lookups fetched from IDataService.
 * GetSortedListSubjectIDs turns the grid sort settings and the details layout into SortProperty
 * entries, stamps each dynamic detail record with its position, and uses SortDynamically to return
 * those positions in sorted order.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;

using Fenvalix.Common;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// The tracked scalar properties further down store nothing themselves; each one goes to the
    /// base class by property name, which is what lets the matching OriginalValue and IsChanged
    /// members report on it.
    /// </summary>
    public class DocumentDataModelVM : ModelWrapper<DocumentDataModel>
    {
        /// <summary>
        /// Every new instance gets its own Guid here unless a caller assigns one afterwards.
        /// </summary>
        public Guid DocDataModelGuid { get; set; } = Guid.NewGuid();
        /// <summary>
        /// These auto-properties sit outside the GetValue/SetValue tracking used below, so no
        /// IsChanged member reports edits to them.
        /// </summary>
        public List<PLACEFORMATINFOTYPELINK> AdmnPlaceList { get; set; }
        public long V3DocID { get; set; }
        /// <summary>
        /// Both labels start as empty strings rather than null, so string calls on them do not need
        /// a null check.
        /// </summary>
        public string PrevTemplateLabel { get; set; } = String.Empty;
        public string ShortLabel { get; set; } = String.Empty;
        public DynDataSet CommonContent { get; set; }
        /// <summary>
        /// GetSortedListSubjectIDs walks DetailContent.Records whenever a sort is configured, so
        /// this must be set before that call in that case.
        /// </summary>
        public DynDataSet DetailContent { get; set; }
        public CustomDocSettings CustomGridSettings { get; set; }
        public bool IsNew { get; set; }
        public bool WasConverted { get; set; }
        public bool? HasPrimaryField { get; set; }
        public long? LastSourceIDUsed { get; set; }
        /// <summary>
        /// All setup happens in the base constructor; the overrides at the end of the class build
        /// SOURCE and the child collections.
        /// </summary>
        public DocumentDataModelVM(DocumentDataModel model) : base(model)
        {
        }

        /// <summary>
        /// Returns the INFOTYPECODE of a record whose INFODESCCODE equals Key parsed as a long, or
        /// null when Key is not numeric or nothing matches. With searchDetail false only
        /// CommonContentRecs is scanned and the first match wins.
        /// </summary>
        public long? GetContentInfoType(string Key, bool searchDetail)
        {
            long key;
            long? infoType = null;

            // TryParse rejects text such as "12a" or an empty string, and the method then returns
            // null without scanning.
            if (long.TryParse(Key, out key)) {
                if (!searchDetail) {
                    foreach (var item in this.CommonContentRecs) {
                        if (item.INFODESCCODE == key) {
                            infoType = item.INFOTYPECODE;
                            break;
                        }
                    }
                } else {
                    // The break below leaves only the inner loop, so every subject is still
                    // scanned and a match in a later subject overwrites an earlier one. Example:
                    // subject A holds code 12 with type 3 and subject B holds code 12 with type 5,
                    // so the result is 5.
                    foreach (var subject in this.DocSubjects)
                    {
                        foreach (var item in subject.DetailContentRecs) {
                            if (item.INFODESCCODE == key) {
                                infoType = item.INFOTYPECODE;
                                break;
                            }
                        }
                    }
                }
            }

            return infoType;
        }

        /// <summary>
        /// Reverse of GetContentInfoType: given an info type code it returns the INFODESCCODE of a
        /// matching record, or null when none matches. No parsing is involved because the code is
        /// already a long.
        /// </summary>
        public long? GetContentInfoDesc(long infoTypeCode, bool searchDetail)
        {
            long? result = null;

            if (searchDetail) {
                // As in GetContentInfoType, the break only ends the current subject's loop, so the
                // detail search returns the first match within the last subject that has one.
                foreach (var subject in this.DocSubjects)
                {
                    foreach (var item in subject.DetailContentRecs) {
                        if (item.INFOTYPECODE == infoTypeCode) {
                            result = item.INFODESCCODE;
                            break;
                        }
                    }
                }
            } else {
                foreach (var item in this.CommonContentRecs) {
                    if (item.INFOTYPECODE == infoTypeCode) {
                        result = item.INFODESCCODE;
                        break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Returns the first common content record whose INFODESCCODE equals the parsed Key. It
        /// returns null when Key is not numeric or when no record matches, so callers must test the
        /// result. Example: "42" returns the first record with code 42, and "abc" returns null.
        /// </summary>
        public DOCUMENTCOMMONCONTENTVM GetCommonContentRec(string Key)
        {
            long key;
            if (long.TryParse(Key, out key)) 
            {
                foreach (var item in this.CommonContentRecs) 
                {
                    if (item.INFODESCCODE == key) 
                        return item;
                }
            }

            return null;
        }

        /// <summary>
        /// Finds the detail record with the given info description code for one subject. It returns
        /// null when docSubj is null, when no subject here has its SUBJECTID, or when that subject
        /// has no such record.
        /// </summary>
        public DOCUMENTDETAILSCONTENTVM GetDetailContentRec(long infoDescCode, DocumentSubjectModelVM docSubj)
        {
            if (docSubj == null) return null;

            foreach (var subject in this.DocSubjects)
            {
                // Subjects are matched by SUBJECTID rather than by reference, so a different
                // wrapper instance for the same subject still finds this document's copy.
                if (docSubj.Subject.SUBJECTID == subject.Subject.SUBJECTID) {
                    foreach (var item in subject.DetailContentRecs) {
                        if (item.INFODESCCODE == infoDescCode) 
                            return item;
                    }
                    // The search stops at the first subject with a matching SUBJECTID, even if a
                    // later subject carries the same ID.
                    return null;
                }
            }

            return null;
        }

        /// <summary>
        /// Builds "[ID] - " or "[ID/USERFILEID] - ", then the year, template title, place summary
        /// and subject count. Example: DocumentID 17, USERFILEID "A5", YEAR "1901", title "Census",
        /// place "Springfield" and 2 subjects give "[17/A5] - 1901 Census; Springfield (2
        /// subjects)". With fullVersion false, the ID prefix and the subject count are left out.
        /// </summary>
        public string GetDocumentTitle(IDataService dataSvc, bool fullVersion = true)
        {
            StringBuilder bld = new StringBuilder();

            if (fullVersion) {
                if (String.IsNullOrEmpty(this.USERFILEID))
                    bld.Append(String.Format("[{0}] - ", DocumentID));
                else
                    bld.Append(String.Format("[{0}/{1}] - ", DocumentID, USERFILEID));
            }

            // A null or empty YEAR leaves yearLabel empty.
            string yearLabel = String.Empty;
            if (!String.IsNullOrEmpty(this.YEAR)) yearLabel = this.YEAR.ToString();

            // A null TITLE becomes empty so the Contains call below cannot throw on it;
            // GetCurrentTemplate itself must return a template.
            string templateTitle = dataSvc.GetCurrentTemplate().TITLE ?? String.Empty;
            // Every string contains the empty string, so a null or empty YEAR appends nothing here
            // and YEAR.ToString() is never reached on null. A title that already holds the year,
            // such as "1901 Census", also skips the year so it does not appear twice.
            if (!templateTitle.Contains(yearLabel))
            {
                bld.Append(this.YEAR.ToString());
                bld.Append(" ");
            }

            if (!String.IsNullOrEmpty(templateTitle)) 
            {
                bld.Append(templateTitle);
                bld.Append("; ");
            } else {
                // This fallback applies only when the template has no title. A positive event type
                // code gives "<name> (Generic)", with ": <sub-event value>" added when SUBEVENTID
                // is also positive. A null or non-positive code gives the fixed "Unspecified main
                // event; " text instead.
                if ((this.EVENTTYPECODE != null) && (this.EVENTTYPECODE > 0)) {
                    EVENTTYPELOOKUP eventType = dataSvc.GetEventType(this.EVENTTYPECODE.GetValueOrDefault());
                    bld.Append(eventType.EVENTTYPENAME);
                    bld.Append(" (Generic)");
                    if ((this.SUBEVENTID != null) && (this.SUBEVENTID > 0)) {
                        LISTVALUELOOKUP subevent = dataSvc.GetListValue(this.SUBEVENTID.GetValueOrDefault());
                        bld.Append(": ");
                        bld.Append(subevent.VALUE);
                    }
                    bld.Append("; ");
                } else
                    bld.Append("Unspecified main event; ");
            }

            if (!String.IsNullOrEmpty(this.PLACESUMMARY)) 
            {
                bld.Append(this.PLACESUMMARY);
                bld.Append(" ");
            }

            // The subject count reads "(1 subject)" for exactly one and uses the plural for every
            // other count, including "(0 subjects)".
            if (fullVersion)
            {
                if (this.DocSubjects != null) {
                    string count = this.DocSubjects.Count.ToString();
                    if (this.DocSubjects.Count == 1)
                        bld.Append(String.Format("({0} subject)", count));
                    else
                        bld.Append(String.Format("({0} subjects)", count));
                }
            }
            return bld.ToString();
        }

        /// <summary>
        /// Same layout as GetDocumentTitle without the ID prefix, but the subject count is always
        /// added. The template's SHORTLABEL is used in place of its TITLE, passed through
        /// TextUtils.UpdateEventDesc with the event type name and sub-event value.
        /// </summary>
        public string GetInfoRecReportTitle(IDataService dataSvc)
        {
            StringBuilder bld = new StringBuilder();

            string yearLabel = String.Empty;
            if (!String.IsNullOrEmpty(this.YEAR))
                yearLabel = this.YEAR.ToString();

            string templateTitle = dataSvc.GetCurrentTemplate().TITLE;

            // Both lookups run even when the codes are null, because GetValueOrDefault passes 0 in
            // that case. Their results are used later, both for the short label and for the
            // generic fallback text.
            EVENTTYPELOOKUP eventType = dataSvc.GetEventType(this.EVENTTYPECODE.GetValueOrDefault());
            LISTVALUELOOKUP subevent = dataSvc.GetListValue(this.SUBEVENTID.GetValueOrDefault());

            string shortLabel = dataSvc.GetCurrentTemplate().SHORTLABEL ?? "";
            // An empty or missing short label falls back to the template TITLE unchanged, with no
            // event substitution.
            if (String.IsNullOrEmpty(shortLabel))
                shortLabel = templateTitle;
            else {
                // Each argument is null-coalesced to an empty string, and the result is trimmed so
                // that leading or trailing spaces do not reach the title.
                shortLabel = TextUtils.UpdateEventDesc(eventType.EVENTTYPENAME ?? "", 
                    shortLabel, subevent.VALUE ?? "").Trim();
            }

            // Same year rule as GetDocumentTitle: an empty YEAR, or a label that already contains
            // the year, adds nothing here.
            if (!shortLabel.Contains(yearLabel))
            {
                bld.Append(this.YEAR.ToString());
                bld.Append(" ");
            }

            // The generic event text is used only when both the short label and the template title
            // turned out empty.
            if (!String.IsNullOrEmpty(shortLabel))
            {
                bld.Append(shortLabel);
                bld.Append("; ");
            } else {
                if ((this.EVENTTYPECODE != null) && (this.EVENTTYPECODE > 0)) {
                    bld.Append(eventType.EVENTTYPENAME);
                    bld.Append(" (Generic)");
                    if ((this.SUBEVENTID != null) && (this.SUBEVENTID > 0)) {
                        bld.Append(": ");
                        bld.Append(subevent.VALUE);
                    }
                    bld.Append("; ");
                } else
                    bld.Append("Unspecified main event; ");
            }

            if (!String.IsNullOrEmpty(this.PLACESUMMARY))
            {
                bld.Append(this.PLACESUMMARY);
                bld.Append(" ");
            }

            if (this.DocSubjects != null)
            {
                string count = this.DocSubjects.Count.ToString();
                if (this.DocSubjects.Count == 1)
                    bld.Append(String.Format("({0} subject)", count));
                else
                    bld.Append(String.Format("({0} subjects)", count));
            }
            return bld.ToString(); 
        }

        /// <summary>
        /// Returns row positions in display order. Without sort settings it returns 0..n-1 over
        /// DocSubjects. Once a sort applies, it returns positions of the records in
        /// DetailContent.Records, reordered by the sort.
        /// </summary>
        public List<int> GetSortedListSubjectIDs(IDataService datasvc)
        {
            List<int> indexList = new List<int>();

            int index = 0;
            foreach (var rec in this.DocSubjects) {
                indexList.Add(index);
                index++;
            }

            CustomDocSettings settings = datasvc.GetCustomDocSettings();
            GridSortSettings[] sorts = null;
            // Only the first grid page's sort descriptions are used. A null settings object, or
            // one with no pages, leaves sorts null and the unsorted list is returned.
            if (settings != null && settings.GridPages.Length > 0)
                sorts = settings.GridPages[0].SortDescriptions;

            // Only the first page of the details layout is checked when deciding whether a column
            // sorts numerically.
            ChangeTrackingCollection< FieldModelVM> fields = datasvc.GetCurrentDetailsLayout().Pages[0].Fields;

            if (sorts != null && sorts.Length > 0) {
                int sortOrder = 1;
                // The unsorted positions are discarded so the list can be refilled in sorted order
                // below.
                indexList.Clear();

                List<SortProperty> sortProperties = new List<SortProperty>();
                foreach (var sort in sorts) {
                    // Grid mapping names carry a "RowData.Row." prefix, which is stripped; the
                    // rest is upper-cased to match the record keys and field codes. Example:
                    // "RowData.Row.subjectid" becomes "SUBJECTID".
                    string name = sort.MappingName.Replace("RowData.Row.", "").ToUpper();

                    // Columns default to STRING, which GetCustomComparer turns into null, so the
                    // default object comparer applies. A layout field whose INFODESCCODE text
                    // equals the name, ignoring case, and whose SORTTYPE is Numeric switches the
                    // column to NUMERICTEXT. Example: name "105" with a numeric field coded 105.
                    ESortComparerType comparerType = ESortComparerType.STRING;
                    foreach (var field in fields) {
                        if (String.Compare(field.INFODESCCODE.ToString(), name, ignoreCase: true) == 0) {
                            if (field.SORTTYPE == ESortType.Numeric)
                                comparerType = ESortComparerType.NUMERICTEXT;
                            break;
                        }
                    }

                    // For templates with FORMATTYPE 0 these two column names override whatever the
                    // layout lookup chose.
                    if (datasvc.GetCurrentTemplate().FORMATTYPE == 0) {
                        if (name == "SUBJECTID")
                            comparerType = ESortComparerType.NumericTextID;
                        else if (name == "ALTERNATEID")
                            comparerType = ESortComparerType.NUMERICTEXT;
                    }

                    // SortDir 1 is read as descending and any other value as ascending. sortOrder
                    // counts from 1 in the order the settings list the columns, which
                    // SortDynamically uses to decide which key is primary.
                    sortProperties.Add(new SortProperty(name, sort.SortDir == 1/*ListSortDirection.Descending*/, comparerType, sortOrder));
                    sortOrder++;
                }

                List<object> expandoObjects = new List<object>();

                int objIndex = 0;
                // Each record's Model dictionary gets an "index" entry holding its current
                // position, overwriting any earlier value, so positions can be recovered after
                // sorting. The entry stays on the records after this method returns.
                foreach (dynamic item in this.DetailContent.Records)
                {
                    if (((IDictionary<string, object>)item.Model).ContainsKey("index"))
                        ((IDictionary<string, object>)item.Model)["index"] = objIndex;
                    else
                        ((IDictionary<string, object>)item.Model).Add("index", objIndex);

                    expandoObjects.Add(item);
                    objIndex++;
                }

                // The positions are read back from the sorted records in their new order. Example:
                // records at 0, 1 and 2 that sort as 2, 0, 1 yield [2, 0, 1].
                List<object> sortedResults = SortDynamically(expandoObjects, sortProperties);
                foreach (dynamic obj in sortedResults)
                    indexList.Add(obj["index"]);
            }

            return indexList;
        }

        /// <summary>
        /// Maps a sort property's comparer type to a comparer instance. STRING, and any value not
        /// listed here, returns null, which tells SortDynamically to use LINQ's default ordering.
        /// </summary>
        IComparer<object> GetCustomComparer(SortProperty sortProperty)
        {
            var comparerType = sortProperty.SortComparerType;
            if (comparerType == ESortComparerType.NUMERICTEXT)
                return new NumericTextComparer();
            else if (comparerType == ESortComparerType.SubjectName)
                return new SubjectNameComparer();
            else if (comparerType == ESortComparerType.NumericTextID)
                return new NumericTextIDComparer();

            return null;
        }

        /// <summary>
        /// Sorts the records by every SortProperty in ascending SortOrder. The first one drives
        /// OrderBy or OrderByDescending, and each later one adds ThenBy or ThenByDescending, so
        /// later keys only break ties. Example: SUBJECTID ascending (order 1) then NAME descending
        /// (order 2) orders by SUBJECTID and, among equal IDs, by NAME in reverse.
        /// </summary>
        protected List<object> SortDynamically(IEnumerable<object> records, IList<SortProperty> sorts)
        {
            // With no sort properties the records come back as a list in their existing order.
            if (sorts.Count == 0)
                return records.ToList();
            if (records == null || records.Count() == 0)
                return new List<object>();

            var firstSort = sorts.OrderBy(x => x.SortOrder).First();

            IComparer<object> comparer = GetCustomComparer(firstSort);
            Func<object, object> sortExpression = delegate (object x) {
                // Every record must be a ValidatingExpandoVM whose Model dictionary has an entry
                // under the sort name. A record missing that key makes the dictionary indexer
                // throw.
                return ((IDictionary<string, object>)((ValidatingExpandoVM)x).Model)[firstSort.Name];
            };

            IOrderedEnumerable<object> sortedResults = null;
            if (!firstSort.Descending)
            {
                if (comparer != null)
                    sortedResults = records.OrderBy(sortExpression, comparer);
                else
                    sortedResults = records.OrderBy(sortExpression);
            } 
            else
            {
                if (comparer != null)
                    sortedResults = records.OrderByDescending(sortExpression, comparer);
                else
                    sortedResults = records.OrderByDescending(sortExpression);
            }

            // Each lambda captures the loop variable; foreach gives each pass its own copy, so the
            // sort keys stay correct when the deferred query runs at ToList.
            foreach (var sort in sorts.OrderBy(x => x.SortOrder).Skip(1))
            {
                comparer = GetCustomComparer(sort);

                if (!sort.Descending) { 
                    if (comparer != null)
                        sortedResults = sortedResults.ThenBy(x => ((IDictionary<string, object>)((ValidatingExpandoVM)x).Model)[sort.Name], comparer);
                    else
                        sortedResults = sortedResults.ThenBy(x => ((IDictionary<string, object>)((ValidatingExpandoVM)x).Model)[sort.Name]);
                } else {
                    if (comparer != null)
                        sortedResults = sortedResults.ThenByDescending(x => ((IDictionary<string, object>)((ValidatingExpandoVM)x).Model)[sort.Name], comparer);
                    else
                        sortedResults = sortedResults.ThenByDescending(x => ((IDictionary<string, object>)((ValidatingExpandoVM)x).Model)[sort.Name]);
                }
            }

            // LINQ ordering is stable, so records that tie on every key keep their incoming order.
            return sortedResults.ToList();
        }

        /// <summary>
        /// Each tracked property below follows this pattern: the getter and setter go through the
        /// base class keyed by the property name. The OriginalValue member returns the value
        /// captured by the base class, and the IsChanged member asks the base class whether the
        /// current value differs from it.
        /// </summary>
        public long DocumentID
        {
            get { return GetValue<long>(nameof(DocumentID)); }
            set { SetValue(value, nameof(DocumentID)); }
        }
        public long DocumentIDOriginalValue => GetOriginalValue<long>(nameof(DocumentID));
        public bool DocumentIDIsChanged => GetIsChanged(nameof(DocumentID));

        public long? TEMPLATECODE
        {
            get { return GetValue<long?>(nameof(TEMPLATECODE)); }
            set { SetValue(value, nameof(TEMPLATECODE)); }
        }
        public long? TEMPLATECODEOriginalValue => GetOriginalValue<long?>(nameof(TEMPLATECODE));
        public bool TEMPLATECODEIsChanged => GetIsChanged(nameof(TEMPLATECODE));

        public long? SOURCEID
        {
            get { return GetValue<long?>(nameof(SOURCEID)); }
            set { SetValue(value, nameof(SOURCEID)); }
        }
        public long? SOURCEIDOriginalValue => GetOriginalValue<long?>(nameof(SOURCEID));
        public bool SOURCEIDIsChanged => GetIsChanged(nameof(SOURCEID));

        public string DESCRIPTION
        {
            get { return GetValue<string>(nameof(DESCRIPTION)); }
            set { SetValue(value, nameof(DESCRIPTION)); }
        }
        public string DESCRIPTIONOriginalValue => GetOriginalValue<string>(nameof(DESCRIPTION));
        public bool DESCRIPTIONIsChanged => GetIsChanged(nameof(DESCRIPTION));

        /// <summary>
        /// A null or empty USERFILEID makes GetDocumentTitle show only the DocumentID in its
        /// bracketed prefix.
        /// </summary>
        public string USERFILEID
        {
            get { return GetValue<string>(nameof(USERFILEID)); }
            set { SetValue(value, nameof(USERFILEID)); }
        }
        public string USERFILEIDOriginalValue => GetOriginalValue<string>(nameof(USERFILEID));
        public bool USERFILEIDIsChanged => GetIsChanged(nameof(USERFILEID));

        /// <summary>
        /// YEAR is held as text. Both title builders treat null or empty as no year, and otherwise
        /// insert it unless the title text already contains it.
        /// </summary>
        public string YEAR
        {
            get { return GetValue<string>(nameof(YEAR)); }
            set { SetValue(value, nameof(YEAR)); }
        }
        public string YEAROriginalValue => GetOriginalValue<string>(nameof(YEAR));
        public bool YEARIsChanged => GetIsChanged(nameof(YEAR));

        public short? MONTH
        {
            get { return GetValue<short?>(nameof(MONTH)); }
            set { SetValue(value, nameof(MONTH)); }
        }
        public short? MONTHOriginalValue => GetOriginalValue<short?>(nameof(MONTH));
        public bool MONTHIsChanged => GetIsChanged(nameof(MONTH));

        public string DAY
        {
            get { return GetValue<string>(nameof(DAY)); }
            set { SetValue(value, nameof(DAY)); }
        }
        public string DAYOriginalValue => GetOriginalValue<string>(nameof(DAY));
        public bool DAYIsChanged => GetIsChanged(nameof(DAY));

        public string SORTDATE
        {
            get { return GetValue<string>(nameof(SORTDATE)); }
            set { SetValue(value, nameof(SORTDATE)); }
        }
        public string SORTDATEOriginalValue => GetOriginalValue<string>(nameof(SORTDATE));
        public bool SORTDATEIsChanged => GetIsChanged(nameof(SORTDATE));

        /// <summary>
        /// The title builders treat a null or non-positive EVENTTYPECODE as no event when they fall
        /// back to generic event text.
        /// </summary>
        public long? EVENTTYPECODE
        {
            get { return GetValue<long?>(nameof(EVENTTYPECODE)); }
            set { SetValue(value, nameof(EVENTTYPECODE)); }
        }
        public long? EVENTTYPECODEOriginalValue => GetOriginalValue<long?>(nameof(EVENTTYPECODE));
        public bool EVENTTYPECODEIsChanged => GetIsChanged(nameof(EVENTTYPECODE));

        /// <summary>
        /// A sub-event is added to the generic title text only when this is positive and
        /// EVENTTYPECODE is also positive.
        /// </summary>
        public long? SUBEVENTID
        {
            get { return GetValue<long?>(nameof(SUBEVENTID)); }
            set { SetValue(value, nameof(SUBEVENTID)); }
        }
        public long? SUBEVENTIDOriginalValue => GetOriginalValue<long?>(nameof(SUBEVENTID));
        public bool SUBEVENTIDIsChanged => GetIsChanged(nameof(SUBEVENTID));

        public long? ADM0PLACEPARTID
        {
            get { return GetValue<long?>(nameof(ADM0PLACEPARTID)); }
            set { SetValue(value, nameof(ADM0PLACEPARTID)); }
        }
        public long? ADM0PLACEPARTIDOriginalValue => GetOriginalValue<long?>(nameof(ADM0PLACEPARTID));
        public bool ADM0PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM0PLACEPARTID));

        public long? ADM1PLACEPARTID
        {
            get { return GetValue<long?>(nameof(ADM1PLACEPARTID)); }
            set { SetValue(value, nameof(ADM1PLACEPARTID)); }
        }
        public long? ADM1PLACEPARTIDOriginalValue => GetOriginalValue<long?>(nameof(ADM1PLACEPARTID));
        public bool ADM1PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM1PLACEPARTID));

        public long? ADM2PLACEPARTID
        {
            get { return GetValue<long?>(nameof(ADM2PLACEPARTID)); }
            set { SetValue(value, nameof(ADM2PLACEPARTID)); }
        }
        public long? ADM2PLACEPARTIDOriginalValue => GetOriginalValue<long?>(nameof(ADM2PLACEPARTID));
        public bool ADM2PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM2PLACEPARTID));

        public long? ADM3PLACEPARTID
        {
            get { return GetValue<long?>(nameof(ADM3PLACEPARTID)); }
            set { SetValue(value, nameof(ADM3PLACEPARTID)); }
        }
        public long? ADM3PLACEPARTIDOriginalValue => GetOriginalValue<long?>(nameof(ADM3PLACEPARTID));
        public bool ADM3PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM3PLACEPARTID));

        public long? ADM4PLACEPARTID
        {
            get { return GetValue<long?>(nameof(ADM4PLACEPARTID)); }
            set { SetValue(value, nameof(ADM4PLACEPARTID)); }
        }
        public long? ADM4PLACEPARTIDOriginalValue => GetOriginalValue<long?>(nameof(ADM4PLACEPARTID));
        public bool ADM4PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM4PLACEPARTID));

        public long? ADM5PLACEPARTID
        {
            get { return GetValue<long?>(nameof(ADM5PLACEPARTID)); }
            set { SetValue(value, nameof(ADM5PLACEPARTID)); }
        }
        public long? ADM5PLACEPARTIDOriginalValue => GetOriginalValue<long?>(nameof(ADM5PLACEPARTID));
        public bool ADM5PLACEPARTIDIsChanged => GetIsChanged(nameof(ADM5PLACEPARTID));

        public long? PRIMARYMEDIAID
        {
            get { return GetValue<long?>(nameof(PRIMARYMEDIAID)); }
            set { SetValue(value, nameof(PRIMARYMEDIAID)); }
        }
        public long? PRIMARYMEDIAIDOriginalValue => GetOriginalValue<long?>(nameof(PRIMARYMEDIAID));
        public bool PRIMARYMEDIAIDIsChanged => GetIsChanged(nameof(PRIMARYMEDIAID));

        public long? DISPLAYONEDIT
        {
            get { return GetValue<long?>(nameof(DISPLAYONEDIT)); }
            set { SetValue(value, nameof(DISPLAYONEDIT)); }
        }
        public long? DISPLAYONEDITOriginalValue => GetOriginalValue<long?>(nameof(DISPLAYONEDIT));
        public bool DISPLAYONEDITIsChanged => GetIsChanged(nameof(DISPLAYONEDIT));

        public string REMARKS
        {
            get { return GetValue<string>(nameof(REMARKS)); }
            set { SetValue(value, nameof(REMARKS)); }
        }
        public string REMARKSOriginalValue => GetOriginalValue<string>(nameof(REMARKS));
        public bool REMARKSIsChanged => GetIsChanged(nameof(REMARKS));

        public int? AUTHORED
        {
            get { return GetValue<int?>(nameof(AUTHORED)); }
            set { SetValue(value, nameof(AUTHORED)); }
        }
        public int? AUTHOREDOriginalValue => GetOriginalValue<int?>(nameof(AUTHORED));
        public bool AUTHOREDIsChanged => GetIsChanged(nameof(AUTHORED));

        public int? ORIGINALITY
        {
            get { return GetValue<int?>(nameof(ORIGINALITY)); }
            set { SetValue(value, nameof(ORIGINALITY)); }
        }
        public int? ORIGINALITYOriginalValue => GetOriginalValue<int?>(nameof(ORIGINALITY));
        public bool ORIGINALITYIsChanged => GetIsChanged(nameof(ORIGINALITY));

        public string CUSTOMCOLUMNS
        {
            get { return GetValue<string>(nameof(CUSTOMCOLUMNS)); }
            set { SetValue(value, nameof(CUSTOMCOLUMNS)); }
        }
        public string CUSTOMCOLUMNSOriginalValue => GetOriginalValue<string>(nameof(CUSTOMCOLUMNS));
        public bool CUSTOMCOLUMNSIsChanged => GetIsChanged(nameof(CUSTOMCOLUMNS));

        public long? ACCESSDATE
        {
            get { return GetValue<long?>(nameof(ACCESSDATE)); }
            set { SetValue(value, nameof(ACCESSDATE)); }
        }
        public long? ACCESSDATEOriginalValue => GetOriginalValue<long?>(nameof(ACCESSDATE));
        public bool ACCESSDATEIsChanged => GetIsChanged(nameof(ACCESSDATE));

        public long? VENUENAME1ID
        {
            get { return GetValue<long?>(nameof(VENUENAME1ID)); }
            set { SetValue(value, nameof(VENUENAME1ID)); }
        }
        public long? VENUENAME1IDOriginalValue => GetOriginalValue<long?>(nameof(VENUENAME1ID));
        public bool VENUENAME1IDIsChanged => GetIsChanged(nameof(VENUENAME1ID));

        public long? VENUENAME2ID
        {
            get { return GetValue<long?>(nameof(VENUENAME2ID)); }
            set { SetValue(value, nameof(VENUENAME2ID)); }
        }
        public long? VENUENAME2IDOriginalValue => GetOriginalValue<long?>(nameof(VENUENAME2ID));
        public bool VENUENAME2IDIsChanged => GetIsChanged(nameof(VENUENAME2ID));

        /// <summary>
        /// When non-empty, both title builders append this text followed by a space, before the
        /// subject count.
        /// </summary>
        public string PLACESUMMARY
        {
            get { return GetValue<string>(nameof(PLACESUMMARY)); }
            set { SetValue(value, nameof(PLACESUMMARY)); }
        }
        public string PLACESUMMARYOriginalValue => GetOriginalValue<string>(nameof(PLACESUMMARY));
        public bool PLACESUMMARYIsChanged => GetIsChanged(nameof(PLACESUMMARY));

        /// <summary>
        /// Unlike most columns here this is a non-nullable int, so GetValue is read as int.
        /// </summary>
        public int PLACESUMMARYLOCKED
        {
            get { return GetValue<int>(nameof(PLACESUMMARYLOCKED)); }
            set { SetValue(value, nameof(PLACESUMMARYLOCKED)); }
        }
        public int PLACESUMMARYLOCKEDOriginalValue => GetOriginalValue<int>(nameof(PLACESUMMARYLOCKED));
        public bool PLACESUMMARYLOCKEDIsChanged => GetIsChanged(nameof(PLACESUMMARYLOCKED));

        public string PLACELATITUDE
        {
            get { return GetValue<string>(nameof(PLACELATITUDE)); }
            set { SetValue(value, nameof(PLACELATITUDE)); }
        }
        public string PLACELATITUDEOriginalValue => GetOriginalValue<string>(nameof(PLACELATITUDE));
        public bool PLACELATITUDEIsChanged => GetIsChanged(nameof(PLACELATITUDE));

        public string PLACELONGITUDE
        {
            get { return GetValue<string>(nameof(PLACELONGITUDE)); }
            set { SetValue(value, nameof(PLACELONGITUDE)); }
        }
        public string PLACELONGITUDEOriginalValue => GetOriginalValue<string>(nameof(PLACELONGITUDE));
        public bool PLACELONGITUDEIsChanged => GetIsChanged(nameof(PLACELONGITUDE));

        public long? USERRATING
        {
            get { return GetValue<long?>(nameof(USERRATING)); }
            set { SetValue(value, nameof(USERRATING)); }
        }
        public long? USERRATINGOriginalValue => GetOriginalValue<long?>(nameof(USERRATING));
        public bool USERRATINGIsChanged => GetIsChanged(nameof(USERRATING));

        public string USERFIELD1
        {
            get { return GetValue<string>(nameof(USERFIELD1)); }
            set { SetValue(value, nameof(USERFIELD1)); }
        }
        public string USERFIELD1OriginalValue => GetOriginalValue<string>(nameof(USERFIELD1));
        public bool USERFIELD1IsChanged => GetIsChanged(nameof(USERFIELD1));

        public string USERFIELD2
        {
            get { return GetValue<string>(nameof(USERFIELD2)); }
            set { SetValue(value, nameof(USERFIELD2)); }
        }
        public string USERFIELD2OriginalValue => GetOriginalValue<string>(nameof(USERFIELD2));
        public bool USERFIELD2IsChanged => GetIsChanged(nameof(USERFIELD2));

        public string SUBJECT
        {
            get { return GetValue<string>(nameof(SUBJECT)); }
            set { SetValue(value, nameof(SUBJECT)); }
        }
        public string SUBJECTOriginalValue => GetOriginalValue<string>(nameof(SUBJECT));
        public bool SUBJECTIsChanged => GetIsChanged(nameof(SUBJECT));

        public string INFORMANT
        {
            get { return GetValue<string>(nameof(INFORMANT)); }
            set { SetValue(value, nameof(INFORMANT)); }
        }
        public string INFORMANTOriginalValue => GetOriginalValue<string>(nameof(INFORMANT));
        public bool INFORMANTIsChanged => GetIsChanged(nameof(INFORMANT));

        public string RECIPIENT
        {
            get { return GetValue<string>(nameof(RECIPIENT)); }
            set { SetValue(value, nameof(RECIPIENT)); }
        }
        public string RECIPIENTOriginalValue => GetOriginalValue<string>(nameof(RECIPIENT));
        public bool RECIPIENTIsChanged => GetIsChanged(nameof(RECIPIENT));

        public string FILEPATH
        {
            get { return GetValue<string>(nameof(FILEPATH)); }
            set { SetValue(value, nameof(FILEPATH)); }
        }
        public string FILEPATHOriginalValue => GetOriginalValue<string>(nameof(FILEPATH));
        public bool FILEPATHIsChanged => GetIsChanged(nameof(FILEPATH));

        public string URL
        {
            get { return GetValue<string>(nameof(URL)); }
            set { SetValue(value, nameof(URL)); }
        }
        public string URLOriginalValue => GetOriginalValue<string>(nameof(URL));
        public bool URLIsChanged => GetIsChanged(nameof(URL));

        public long? CREATEDBYID
        {
            get { return GetValue<long?>(nameof(CREATEDBYID)); }
            set { SetValue(value, nameof(CREATEDBYID)); }
        }
        public long? CREATEDBYIDOriginalValue => GetOriginalValue<long?>(nameof(CREATEDBYID));
        public bool CREATEDBYIDIsChanged => GetIsChanged(nameof(CREATEDBYID));

        public DateTime? CREATEDDATE
        {
            get { return GetValue<DateTime?>(nameof(CREATEDDATE)); }
            set { SetValue(value, nameof(CREATEDDATE)); }
        }
        public DateTime? CREATEDDATEOriginalValue => GetOriginalValue<DateTime?>(nameof(CREATEDDATE));
        public bool CREATEDDATEIsChanged => GetIsChanged(nameof(CREATEDDATE));

        public long? UPDATEDBYID
        {
            get { return GetValue<long?>(nameof(UPDATEDBYID)); }
            set { SetValue(value, nameof(UPDATEDBYID)); }
        }
        public long? UPDATEDBYIDOriginalValue => GetOriginalValue<long?>(nameof(UPDATEDBYID));
        public bool UPDATEDBYIDIsChanged => GetIsChanged(nameof(UPDATEDBYID));

        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>(nameof(UPDATEDDATE)); }
            set { SetValue(value, nameof(UPDATEDDATE)); }
        }
        public DateTime? UPDATEDDATEOriginalValue => GetOriginalValue<DateTime?>(nameof(UPDATEDDATE));
        public bool UPDATEDDATEIsChanged => GetIsChanged(nameof(UPDATEDDATE));

        /// <summary>
        /// Set only by InitializeComplexProperties and not tracked through GetValue, so it has no
        /// OriginalValue or IsChanged companions.
        /// </summary>
        public SOURCEVM SOURCE { get; set; }

        /// <summary>
        /// These collections are assigned in InitializeCollectionProperties. The lookup helpers
        /// above iterate CommonContentRecs and DocSubjects without null checks.
        /// </summary>
        public ChangeTrackingCollection<DOCUMENTCOMMONCONTENTVM> CommonContentRecs { get; set; }
        public ChangeTrackingCollection<DocumentSubjectModelVM> DocSubjects { get; set; }
        public ChangeTrackingCollection<MediaLinkModelVM> MediaLinks { get; set; }
        public ChangeTrackingCollection<AssertedTargetModelVM> Events { get; set; }
        public ChangeTrackingCollection<AssertedTargetModelVM> Families { get; set; }
        public ChangeTrackingCollection<AssertedTargetModelVM> Groups { get; set; }
        public ChangeTrackingCollection<TaskPanelRecordVM> Tasks { get; set; }

        /// <summary>
        /// Rejects a model without a SOURCE by throwing ArgumentException. Otherwise it wraps
        /// SOURCE and registers the wrapper with the base class as a complex property.
        /// </summary>
        protected override void InitializeComplexProperties(DocumentDataModel model)
        {
            if (model.SOURCE == null)
                throw new ArgumentException("SOURCE cannot be null");
            SOURCE = new SOURCEVM(model.SOURCE);
            RegisterComplex<Fenvalix.Models.SOURCE>(SOURCE);
        }

        /// <summary>
        /// Each child list on the model must be non-null, or ArgumentException names it; lists are
        /// checked in the order written, so the first null one is reported. Each element is wrapped
        /// in its view-model type, and the resulting ChangeTrackingCollection is registered with
        /// the base class together with the model's own list. Events, Families and Groups share the
        /// AssertedTargetModelVM type but stay separate collections.
        /// </summary>
        protected override void InitializeCollectionProperties(DocumentDataModel model)
        {
            if (model.CommonContentRecs == null)
                throw new ArgumentException("CommonContentRecs cannot be null");
            CommonContentRecs = new ChangeTrackingCollection<DOCUMENTCOMMONCONTENTVM>(
                model.CommonContentRecs.Select(e => new DOCUMENTCOMMONCONTENTVM(e)));
            RegisterCollection<DOCUMENTCOMMONCONTENTVM, DOCUMENTCOMMONCONTENT>(CommonContentRecs, model.CommonContentRecs);

            if (model.DocSubjects == null)
                throw new ArgumentException("DocSubjects cannot be null");
            DocSubjects = new ChangeTrackingCollection<DocumentSubjectModelVM>(
                model.DocSubjects.Select(e => new DocumentSubjectModelVM(e)));
            RegisterCollection<DocumentSubjectModelVM, DocumentSubjectModel>(DocSubjects, model.DocSubjects);

            if (model.MediaLinks == null)
                throw new ArgumentException("MediaLinks cannot be null");
            MediaLinks = new ChangeTrackingCollection<MediaLinkModelVM>(
                model.MediaLinks.Select(e => new MediaLinkModelVM(e)));
            RegisterCollection<MediaLinkModelVM, MediaLinkModel>(MediaLinks, model.MediaLinks);

            if (model.Events == null)
                throw new ArgumentException("Events cannot be null");
            Events = new ChangeTrackingCollection<AssertedTargetModelVM>(
                model.Events.Select(e => new AssertedTargetModelVM(e)));
            RegisterCollection<AssertedTargetModelVM, AssertedTargetModel>(Events, model.Events);

            if (model.Families == null)
                throw new ArgumentException("Families cannot be null");
            Families = new ChangeTrackingCollection<AssertedTargetModelVM>(
                model.Families.Select(e => new AssertedTargetModelVM(e)));
            RegisterCollection<AssertedTargetModelVM, AssertedTargetModel>(Families, model.Families);

            if (model.Groups == null)
                throw new ArgumentException("Groups cannot be null");
            Groups = new ChangeTrackingCollection<AssertedTargetModelVM>(
                model.Groups.Select(e => new AssertedTargetModelVM(e)));
            RegisterCollection<AssertedTargetModelVM, AssertedTargetModel>(Groups, model.Groups);

            if (model.Tasks == null)
                throw new ArgumentException("Tasks cannot be null");
            Tasks = new ChangeTrackingCollection<TaskPanelRecordVM>(
                model.Tasks.Select(e => new TaskPanelRecordVM(e)));
            RegisterCollection<TaskPanelRecordVM, TaskPanelRecord>(Tasks, model.Tasks);
        }
    }
}
