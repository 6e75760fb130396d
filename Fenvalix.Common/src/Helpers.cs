/*
 * Builds text for SQL statements and for display. SQLStatementBuilder collects the parts of one
 * statement: the constructor fixes the operation and table, AddUpdateField, AddInsertItem and
 * AddCondition add parts, and GetOutput assembles them, so the add calls must come before
 * GetOutput. StringBuilderHelpers turns raw database columns into sort keys, date and location
 * lines, names, ID labels and event titles. Its methods keep no state, and most of them skip empty
 * inputs instead of leaving stray separators.
 */
using System;
using System.Text;
using System.Media;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.Common {
    /// <summary>
    /// Each instance builds a single statement of the kind given to the constructor. Field values
    /// and conditions are placed into the text exactly as given, so callers must supply any quoting
    /// themselves.
    /// </summary>
    public class SQLStatementBuilder {
        /// <summary>
        /// Holds the leading keyword. For Insert and Delete it also holds the table.
        /// </summary>
        StringBuilder _SQLStartStr;
        /// <summary>
        /// Collects update assignments or insert field names, each followed by ", ". GetOutput
        /// reads it only for Update and Insert.
        /// </summary>
        StringBuilder _SQLMidStr1;
        /// <summary>
        /// Used only by Insert, where it collects the values after ") VALUES (".
        /// </summary>
        StringBuilder _SQLMidStr2;
        /// <summary>
        /// Already carries the spacing or FROM keyword that its operation needs, so GetOutput can
        /// concatenate it directly.
        /// </summary>
        string _Table;
        /// <summary>
        /// Holds at most one WHERE clause. Empty means the statement has no WHERE.
        /// </summary>
        string _Condition;
        string _OutputString;
        private ESqlOperationType _opType;
        public SQLStatementBuilder(ESqlOperationType opType, string tableName) {
            _Table = string.Empty;
            _opType = opType;
            _SQLStartStr = new StringBuilder();
            _SQLMidStr1 = new StringBuilder();
            _SQLMidStr2 = new StringBuilder();
            _Condition = string.Empty;
            _OutputString = string.Empty;
            // An operation with no case here leaves every part empty, so GetOutput then returns
            // only the condition followed by ";".
            switch (opType) {
                default:
                    break;
                case ESqlOperationType.Select:
                    _Table = string.Format(" FROM {0} ", tableName);
                    _SQLStartStr = new StringBuilder("SELECT ");
                    break;
                case ESqlOperationType.Update:
                    _Table = string.Format(" {0} ", tableName);
                    _SQLStartStr = new StringBuilder("UPDATE ");
                    break;
                case ESqlOperationType.Insert:
                    // For Insert the table text is added once, by the Append below.
                    _Table = string.Format(" {0} ", tableName);
                    _SQLStartStr = new StringBuilder("INSERT INTO ");
                    _SQLMidStr1 = new StringBuilder("(");
                    _SQLMidStr2 = new StringBuilder(") VALUES (");
                    _SQLStartStr.Append(_Table);
                    break;
                case ESqlOperationType.Delete:
                    // For Delete the table goes straight into the start text, and GetOutput adds
                    // only the condition. A Delete built without AddCondition therefore has no
                    // WHERE and affects every row.
                    _Table = tableName;
                    _SQLStartStr = new StringBuilder(string.Format("DELETE FROM {0} ", _Table));
                    break;
            }
        }
        /// <summary>
        /// Appends "field=val, ". GetOutput trims the separator left after the last pair.
        /// </summary>
        public void AddUpdateField(string fieldname, string val) {
            _SQLMidStr1.Append(string.Format("{0}={1}, ", fieldname, val));
        }
        public void AddInsertItem(string fieldname, string val) {
            // The field name goes to the field list and val to the values list.
            _SQLMidStr1.Append(string.Format("{0}, ", fieldname, val));
            _SQLMidStr2.Append(string.Format("{0}, ", val));
        }
        /// <summary>
        /// Each call replaces the previous clause, so several conditions must be combined into one
        /// expression, such as "A=1 AND B=2".
        /// </summary>
        public void AddCondition(string whereExp) {
            _Condition = string.Format(" WHERE {0}", whereExp);
        }
        /// <summary>
        /// GetOutput rebuilds the text from the parts on each call, so it can be called again after
        /// more items are added. Example: Update on table T with A=1 and B='x' and the condition
        /// ID=5 gives "UPDATE  T SET A=1, B='x' WHERE ID=5;".
        /// </summary>
        public string GetOutput() {
            _OutputString = _SQLStartStr.ToString();
            // Trim removes the trailing ", " left by the last item.
            string mid1 = _SQLMidStr1.ToString().Trim(new char[] { ',', ' ' });
            // Trim also strips leading commas and spaces. The Insert parts start with "(" and ")",
            // so only their ends change.
            string mid2 = _SQLMidStr2.ToString().Trim(new char[] { ',', ' ' });
            switch (_opType) {
                case ESqlOperationType.Update:
                    _OutputString += _Table + "SET " + mid1.ToString();
                    break;
                case ESqlOperationType.Insert:
                    // Example: table T with items A=1 and B='x' gives "INSERT INTO  T (A, B )
                    // VALUES (1, 'x');", because mid1 already starts with "(" and mid2 with ")
                    // VALUES (".
                    _OutputString += string.Format("{0} {1})", mid1.ToString(), (mid2.ToString()));
                    break;
                case ESqlOperationType.Select:
                    // Select always selects every column. Fields added with the add methods are
                    // not used here.
                    _OutputString += "*" + _Table;
                    break;
                case ESqlOperationType.Delete:
                    break;
            }
            // The WHERE clause and the closing ";" are added for every operation.
            _OutputString += (_Condition + ";");
            return _OutputString;
        }
    }

    /// <summary>
    /// Helpers to build basic strings from db to display on color bars in the Editors and column body cells in the Gantt control
    /// </summary>
    public static class StringBuilderHelpers {
        /// <summary>
        /// for sorting the cells in the BeginDate column on interior editors.
        /// </summary>
        /// <param name="sort1"></param>
        /// <param name="sort2"></param>
        /// <param name="sort3"></param>
        /// <param name="subjectType"></param>
        /// <returns></returns>
        public static string BuildVitalsSortDate(string sort1, string sort2, string sort3, ESubjectType subjectType) {
            // Each non-empty sort value must have at least 8 characters, or Substring throws. A
            // missing value becomes 99999999 so that it sorts after real dates within its part.
            var begin = string.IsNullOrEmpty(sort1) ? "99999999" : sort1.Substring(0, 8);
            var end = string.IsNullOrEmpty(sort2) ? "99999999" : sort2.Substring(0, 8);
            var eval = string.IsNullOrEmpty(sort3) ? "99999999" : sort3.Substring(0, 8);
            string compositeDt = begin + "~" + end + "~" + eval;
            // A key in which all three parts are missing is turned into all zeros. (null, "",
            // null) gives "00000000~00000000~00000000", while ("18500312", null, null) gives
            // "18500312~99999999~99999999".
            if (compositeDt == "99999999~99999999~99999999")
                compositeDt = "00000000" + "~" + "00000000" + "~" + "00000000";
            return compositeDt;
        }

        /// <summary>
        /// Builds a composite sort date from the first 8 digits of an event sort date.
        /// A date without month and day gets 9999 in place of them in the last part.
        /// A missing or short date sorts as all zeros.
        /// </summary>
        /// <param name="eSortDate"></param>
        /// <returns></returns>
        public static string BuildEventsSortDate(string eSortDate) {
            string rangeEnd = eSortDate;
            // The 99999999 placeholder for a missing date is treated the same as no date.
            if (string.IsNullOrEmpty(eSortDate) || eSortDate == "99999999" || eSortDate.Length < 8) {
                return "00000000" + "~" + "00000000" + "~" + "00000000";
            }
            eSortDate = eSortDate.Substring(0, 8);
            // For the 8-character input "18500000" the key is "18500000~18500000~18509999". For
            // "18500312" it is "18500312~18500312~18500312".
            if (eSortDate.Substring(4, 4) == "0000") {
                rangeEnd = eSortDate.Substring(0, 4) + "9999";
            }
            return eSortDate + "~" + eSortDate + "~" + rangeEnd;
        }

        /// <summary>
        ///Converts three substitution strings into one statement
        /// used to display the BeginDate and EndDate text in Entity editor headers
        /// </summary>
        /// <param name="evt1"></param>
        /// <param name="subjectType"></param>
        /// <returns></returns>
        public static string BuildVitalDatesString(string evt1, string evt2, string evt3, ESubjectType subjectType) {
            // The labels depend on subjectType. A Person gets "b:", "m:" and "d:", other types
            // label only a begin and an end, and evt3 is shown only for a Person.
            StringBuilder sb = new StringBuilder();
            evt1 = ((evt1 ?? "").Trim());
            evt2 = ((evt2 ?? "").Trim());
            evt3 = ((evt3 ?? "").Trim());

            // A subject type with no case here still shows evt1 followed by "; ", just without a
            // label.
            if (!string.IsNullOrEmpty(evt1)) {
                switch (subjectType) {
                    case ESubjectType.Person:
                        sb.Append("b: ");
                        break;
                    case ESubjectType.Business:
                        sb.Append("Opened: ");
                        break;
                    case ESubjectType.Building:
                        sb.Append("Built: ");
                        break;
                    case ESubjectType.Ship:
                        sb.Append("1st Voyage: ");
                        break;
                    case ESubjectType.Artifact:
                        sb.Append("Made: ");
                        break;
                }
                sb.Append(evt1);
                sb.Append("; ");
            }

            // Only the Person end part adds "; " after itself. Building has no case here, so its
            // evt2 is dropped.
            if (!string.IsNullOrEmpty(evt2)) {
                switch (subjectType) {
                    case ESubjectType.Artifact:
                        sb.Append("Lost/Disposed: ");
                        sb.Append(evt2);
                        break;
                    case ESubjectType.Person:
                        sb.Append("m: ");
                        sb.Append(evt2);
                        sb.Append("; ");
                        break;
                    case ESubjectType.Business:
                        sb.Append("Closed: ");
                        sb.Append(evt2);
                        break;
                    case ESubjectType.Ship:
                        sb.Append("Last Voyage: ");
                        sb.Append(evt2);
                        break;
                }
            } if (!string.IsNullOrEmpty(evt3)) {
                switch (subjectType) {
                    case ESubjectType.Person:
                        sb.Append("d: ");
                        sb.Append(evt3);
                        break;
                }
            }
            // Trim removes the trailing space but keeps a final ";". A Person with only "1850"
            // gives "b: 1850;", all three parts give "b: 1850; m: 1875; d: 1920", and a Business
            // with two dates gives "Opened: 1900; Closed: 1950".
            return sb.ToString().Trim();
        }
        /// <summary>
        /// Converts BeginEvent and EndEvent Locations into a concatenated strings
        /// </summary>
        /// <param name="beginEvt"></param>
        /// <param name="endEvt"></param>
        /// <param name="subjectType"></param>
        /// <returns></returns>
        public static string BuildVitalLocsString(string beginEvt, string endEvt, ESubjectType subjectType) {
            // Uses the same labels and order as the first two parts of BuildVitalDatesString,
            // applied to locations. A Person with both gives "b: Springfield; m: Boston;", and a
            // Building's end location is dropped.
            StringBuilder sb = new StringBuilder();
            beginEvt = ((beginEvt ?? "").Trim());
            endEvt = ((endEvt ?? "").Trim());

            if (!string.IsNullOrEmpty(beginEvt)) {
                switch (subjectType) {
                    case ESubjectType.Person:
                        sb.Append("b: ");
                        break;
                    case ESubjectType.Business:
                        sb.Append("Opened: ");
                        break;
                    case ESubjectType.Building:
                        sb.Append("Built: ");
                        break;
                    case ESubjectType.Ship:
                        sb.Append("1st Voyage: ");
                        break;
                    case ESubjectType.Artifact:
                        sb.Append("Made: ");
                        break;
                }
                sb.Append(beginEvt);
                sb.Append("; ");
            }

            if (!string.IsNullOrEmpty(endEvt)) {
                switch (subjectType) {
                    case ESubjectType.Artifact:
                        sb.Append("Lost/Disposed: ");
                        sb.Append(endEvt);
                        break;
                    case ESubjectType.Person:
                        sb.Append("m: ");
                        sb.Append(endEvt);
                        sb.Append("; ");
                        break;
                    case ESubjectType.Business:
                        sb.Append("Closed: ");
                        sb.Append(endEvt);
                        break;
                    case ESubjectType.Ship:
                        sb.Append("Last Voyage: ");
                        sb.Append(endEvt);
                        break;
                }
            }
            return sb.ToString().Trim();
        }

        public static string BuildExtdNameStr(string name1, string name2, string name3, string name4, string sdate1, string sdate2, string sdate3, long subjectid, long subjectType) {
            string n_Name = BuildNameStr(name1, name2, name3, name4, subjectType);
            string suffix = string.Empty;
            string ex_Date1 = string.Empty;
            string ex_Date2 = string.Empty;
            string dash = string.Empty;
            bool haveDate = false;
            string bPref = string.Empty;
            string dPref = string.Empty;
            string eBeginDate = sdate1;
            string eEndDate = sdate2;
            // A Person's end date comes from sdate3 rather than sdate2. A Building has no end
            // prefix, so its end year appears without a label.
            switch ((ESubjectType)subjectType) {
                case ESubjectType.Person:
                    bPref = "b. ";
                    dPref = "d. ";
                    eEndDate = sdate3;
                    break;
                case ESubjectType.Business:
                    bPref = "Opened: ";
                    dPref = "Closed: ";
                    break;
                case ESubjectType.Building:
                    bPref = "Built: ";
                    break;
                case ESubjectType.Ship:
                    bPref = "1st Voyage: ";
                    dPref = "Last Voyage: ";
                    break;
                case ESubjectType.Artifact:
                    bPref = "Made: ";
                    dPref = "Lost/Disposed: ";
                    break;
            }
            // Only the first four characters, the year, are shown. A non-empty date shorter than
            // four characters makes Substring throw.
            if (!string.IsNullOrEmpty(eBeginDate)) {
                ex_Date1 = bPref + eBeginDate.Substring(0, 4);
                haveDate = true;
            }
            if (!string.IsNullOrEmpty(eEndDate)) {
                ex_Date2 = dPref + eEndDate.Substring(0, 4);
                if (!string.IsNullOrEmpty(ex_Date1)) {
                    // The dash appears only when both a begin and an end year exist.
                    dash = "-";
                }
                haveDate = true;
            }
            string dateStr = string.Empty;
            if (haveDate) {
                dateStr = "(" + (ex_Date1 + dash + ex_Date2).Trim() + ")";
            }
            // A Person ("Smith", "", "John", "") with sdate1 "18500312", sdate3 "19201101" and id
            // 42 gives "Smith, John [42] (b. 1850-d. 1920)". With no dates the result ends in
            // "[42] " with a trailing space.
            n_Name += (" [" +  subjectid.ToString() + "] " + dateStr);
            return n_Name;
        }

        /// <summary>
        /// Converts the database name strings into one for display in lists/ tree
        /// </summary>
        /// <returns></returns>
        public static string BuildNameStr(string name1, string name2, string name3, string name4, long subjectType) {
            // For a Person the result is name1, then ", ", then name3 name2 name4. ("Smith", "Q",
            // "John", "Jr") gives "Smith, John Q Jr". The comma is added only when both sides are
            // non-empty, so a missing name1 leaves just "John Q Jr".
            StringBuilder sb = new StringBuilder();

            ESubjectType eSubType = (ESubjectType)subjectType;
            switch (eSubType) {
                case ESubjectType.Person:
                    if (!string.IsNullOrEmpty(name3)) {
                        sb.Append(name3);
                        sb.Append(" ");
                    }
                    if (!string.IsNullOrEmpty(name2)) {
                        sb.Append(name2);
                        sb.Append(" ");
                    }
                    if (!string.IsNullOrEmpty(name4)) {
                        sb.Append(name4);
                        sb.Append(" ");
                    }
                    string restOfName = sb.ToString().Trim();
                    if (!string.IsNullOrEmpty(restOfName) && !string.IsNullOrEmpty(name1)) {
                        restOfName = ", " + sb.ToString().Trim();
                    }
                    return name1 + restOfName;
                case ESubjectType.Business:
                case ESubjectType.Building:
                case ESubjectType.Ship:
                case ESubjectType.Artifact:
                default:
                    // Every other type, including values outside the enum, shows name1 alone.
                    return name1;
            }
        }
        /// <summary>
        /// The Person order is name3 name2 name1 name4 with no comma, so ("Smith", "Q", "John",
        /// "Jr") gives "John Q Smith Jr". Other types show name1 alone.
        /// </summary>
        public static string BuildDisplayNameStr(string name1, string name2, string name3, string name4, long subjectType) {
            StringBuilder sb = new StringBuilder();

            ESubjectType eSubType = (ESubjectType)subjectType;
            switch (eSubType) {
                case ESubjectType.Person:
                    if (!string.IsNullOrEmpty(name3)) {
                        sb.Append(name3);
                        sb.Append(" ");
                    }
                    if (!string.IsNullOrEmpty(name2)) {
                        sb.Append(name2);
                        sb.Append(" ");
                    }
                    if (!string.IsNullOrEmpty(name1)) {
                        sb.Append(name1);
                        sb.Append(" ");
                    }
                    if (!string.IsNullOrEmpty(name4)) {
                        sb.Append(name4);
                    }
                    return sb.ToString().Trim();
                case ESubjectType.Business:
                case ESubjectType.Building:
                case ESubjectType.Ship:
                case ESubjectType.Artifact:
                default:
                    return name1;
            }
        }
        /// <summary>
        /// Document ID to display with "user file label"
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        public static string GetDocChildIDStr(DocListItemModel doc) {
            // The user label is added in parentheses only when it is non-empty. ID 123 with label
            // "A-7" gives "123 (A-7)".
            if (!string.IsNullOrEmpty(doc.USERFILEID)) {
                return string.Format("{0} ({1})", doc.DOCUMENTID.ToString(), doc.USERFILEID);
            }
            return doc.DOCUMENTID.ToString();
        }

        /// <summary>
        /// Converts strings used to display in interior editor role or subject name header
        /// </summary>
        /// <param name="actualName1"></param>
        /// <param name="actualName2"></param>
        /// <param name="actualName3"></param>
        /// <param name="actualName4"></param>
        /// <param name="roleDesc"></param>
        /// <param name="age"></param>
        /// <returns></returns>
        public static string BuildActualNameStr(string actualName1, string actualName2, string actualName3, string actualName4, string roleDesc, string age) {
            // A null actualName1 starts the builder empty. ("Smith", "Q", "John", "Jr", "Head",
            // "45") gives "Smith, John Q Jr, Head  (Age: 45)", with two spaces before the age.
            StringBuilder sb = new StringBuilder(actualName1);
            if (!string.IsNullOrEmpty(actualName1)) {
                sb.Append(", ");
            }
            if (!string.IsNullOrEmpty(actualName3)) {
                sb.Append(actualName3);
                sb.Append(" ");
            }
            if (!string.IsNullOrEmpty(actualName2)) {
                sb.Append(actualName2);
                sb.Append(" ");
            }
            if (!string.IsNullOrEmpty(actualName4)) {
                sb.Append(actualName4);
            }
            // The separator before the role and age is added only when some name text already
            // exists.
            if (sb.Length > 0) {
                if (!string.IsNullOrEmpty(roleDesc) || !string.IsNullOrEmpty(age)) {
                    sb.Append(", ");
                }
            }
            if (!string.IsNullOrEmpty(roleDesc)) {
                sb.Append(roleDesc);
                sb.Append("  ");
            }
            if (!string.IsNullOrEmpty(age)) {
                sb.Append(string.Format("(Age: {0})", age));
            }
            // Trimming and then dropping a final comma cleans up the case where only actualName1
            // is set: "Smith, " becomes "Smith".
            string rtnstr = sb.ToString().Trim();
            if (rtnstr.EndsWith(",")) {
                rtnstr = rtnstr.Substring(0, rtnstr.Length - 1);
            }
            return rtnstr;
        }
        public static string BuildActualNameHintStr(string actualName1, string actualName2, string actualName3, string actualName4, string roleDesc, string eventName, string subEvent) {
            // Uses the same name layout as BuildActualNameStr, followed by the event (with ":
            // subEvent" when given) and then the role. ("Smith", "", "John", "Jr", "Witness",
            // "Marriage", "") gives "Smith, John Jr, Marriage, Witness".
            StringBuilder sb = new StringBuilder(actualName1);
            if (!string.IsNullOrEmpty(actualName1)) {
                sb.Append(", ");
            }
            if (!string.IsNullOrEmpty(actualName3)) {
                sb.Append(actualName3);
                sb.Append(" ");
            }
            if (!string.IsNullOrEmpty(actualName2)) {
                sb.Append(actualName2);
                sb.Append(" ");
            }
            if (!string.IsNullOrEmpty(actualName4)) {
                sb.Append(actualName4);
            }
            if (sb.Length > 0 && !string.IsNullOrEmpty(eventName))
                sb.Append(", ");
            string evtName = eventName;
            if (!string.IsNullOrEmpty(subEvent))
                evtName += ": " + subEvent;

            if (string.IsNullOrEmpty(evtName) && !string.IsNullOrEmpty(roleDesc))
                evtName = "No Event Designated";
            sb.Append(evtName);

            if (sb.Length > 0 && !string.IsNullOrEmpty(roleDesc))
                sb.Append(", ");
            if (!string.IsNullOrEmpty(roleDesc)) {
                sb.Append(roleDesc);
            }
            string rtnstr = sb.ToString().Trim();
            if (rtnstr.EndsWith(",")) {
                rtnstr = rtnstr.Substring(0, rtnstr.Length - 1);
            }
            return rtnstr;
        }
        /// <summary>
        /// Converts two strings used to display in interior editor role or subject name header
        /// </summary>
        /// <param name="actualName1"></param>
        /// <param name="entityType"></param>
        /// <returns></returns>
        public static string BuildNonPersonActualNameStr(string actualName1, string entityType) {
            // The two parts are joined with ", " only when both are present. ("Old Mill",
            // "Building") gives "Old Mill, Building", and a null actualName1 starts the builder
            // empty.
            StringBuilder sb = new StringBuilder(actualName1);
            if (sb.Length > 0 && !string.IsNullOrEmpty(entityType))
                sb.Append(", ");

            if (!string.IsNullOrEmpty(entityType)) {
                sb.Append(entityType);
            }
            return sb.ToString();
        }
        /// <summary>
        ///  Converts two strings used to display in Location header in Event editor
        /// </summary>
        /// <param name="placeDetail"></param>
        /// <param name="eventLocation"></param>
        /// <returns></returns>
        public static string BuildFullEventLocation(string placeDetail, string eventLocation) {
            // ("Room 2", "Springfield, Ohio") gives "Room 2, Springfield, Ohio". A null
            // eventLocation appends nothing, so placeDetail then stands alone.
            string dispStr = string.Empty;
            if (!string.IsNullOrEmpty(placeDetail)) {
                dispStr = placeDetail;
                if (!string.IsNullOrEmpty(eventLocation)) {
                    dispStr += ", ";
                }
            }
            dispStr += eventLocation;
            return dispStr;
        }
        /// <summary>
        /// Splits an event location into its last four parts; any parts before them are returned joined
        /// </summary>
        /// <param name="evtLoc"></param>
        /// <param name="evtLoc0"></param>
        /// <param name="evtLoc1"></param>
        /// <param name="evtLoc2"></param>
        /// <param name="evtLoc3"></param>
        /// <returns></returns>
        public static string SplitEventLocation(string evtLoc, out string evtLoc0, out string evtLoc1, out string evtLoc2, out string evtLoc3) {
            evtLoc0 = string.Empty;
            evtLoc1 = string.Empty;
            evtLoc2 = string.Empty;
            evtLoc3 = string.Empty;
            if (string.IsNullOrEmpty(evtLoc)) {
                return string.Empty;
            }
            // All three separators count equally and empty parts are kept, so "a,,b" yields three
            // parts.
            string[] arloc = evtLoc.Split(new string[] { ",", "|", ";" }, StringSplitOptions.None);
            List<string> lst = new List<string>();
            // The list is reversed so that index 0 holds the last part of the input. "12 Main St,
            // Springfield, Ohio, USA" gives "USA", "Ohio", "Springfield" and "12 Main St" for
            // evtLoc0 to evtLoc3, and returns empty.
            for (int i = arloc.Length - 1; i >= 0; i--) {
                lst.Add(arloc[i]);
            }
            // Split always returns at least one element, so lst[0] exists for any non-empty input.
            evtLoc0 = lst[0].Trim();     // country
            if (lst.Count > 1) {
                evtLoc1 = lst[1].Trim();   // state
            }
            if (lst.Count > 2) {
                evtLoc2 = lst[2].Trim();   // city
            }
            if (lst.Count > 3) {
                evtLoc3 = lst[3].Trim();   // street suffix
            }
            // if more than 4, then concatenate
            StringBuilder sb = new StringBuilder();
            // Leftover parts are joined from the reversed list, so they come back in reverse input
            // order: "A, B, C, D, E, F" returns "B, A".
            if (lst.Count > 4) {
                for (int i = 4; i < lst.Count; i++) {
                    sb.Append(lst[i].Trim());
                    if (lst.Count > (i + 1)) {
                        sb.Append(", ");
                    }
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Fills the placeholders in a template title and prefixes the year. ("1850", "Birth",
        /// "&lt;event&gt; Record", ...) gives "1850 Birth Record", and an empty eventType becomes
        /// "Unspecified".
        /// </summary>
        public static string UpdateEventDesc(string year, string eventType, string templateTitle, long templateCode, string subject, string subeventType) {
            string evtPartial = string.Empty;
            if (string.IsNullOrEmpty(eventType))
                eventType = "Unspecified";
            // For the listed media templates, a non-empty subject is added as "Title: subject"
            // before the placeholders are replaced.
            switch (templateCode) {
                case 50919782746216930L:
                case Constants.MAP_TEMPLATE:
                case Constants.PHOTO_TEMPLATE:
                case Constants.VIDEO_TEMPLATE:
                case Constants.AUDIO_TEMPLATE:
                    if (!string.IsNullOrEmpty(subject))
                        templateTitle = string.Format("{0}: {1}", templateTitle, subject);
                    break;
            }
            // Only one kind of placeholder is replaced per call. When "<event>" is present,
            // "<subevt>" is left as it is.
            if (templateTitle.Contains("<event>")) {
                templateTitle = templateTitle.Replace("<event>", eventType).Trim();
            } else if (templateTitle.Contains("<subevt>")) {
                templateTitle = templateTitle.Replace("<subevt>", subeventType).Trim();
                // title may start with '[' if subeventType is empty.
                if (templateTitle.StartsWith("[")) {
                    // Every bracket in the title is removed, not only the leading pair.
                    templateTitle = templateTitle.Replace("[", "");
                    templateTitle = templateTitle.Replace("]", "");
                }
            }
            if (!string.IsNullOrEmpty(year)) {
                evtPartial = year + " ";
            }
            return evtPartial + templateTitle.Trim();
        }

        /// <summary>
        /// Converts three strings used to display OtherSurName for Person Events and Sublocation for Business, and Building Events
        /// </summary>
        /// <param name="name2"></param>
        /// <param name="othersurnames"></param>
        /// <param name="subjType"></param>
        /// <returns>string</returns>
        public static string BuildOtherSubjectNames(string name2, string othersurnames, long subjType) {
            // Business and Building show name2. Person and every other type show othersurnames.
            string dispStr = "";
            switch ((ESubjectType)subjType) {
                case ESubjectType.Person:
                    dispStr = othersurnames;
                    break;
                case ESubjectType.Business:
                case ESubjectType.Building:
                    dispStr = name2;
                    break;
                default:
                    dispStr = othersurnames;
                    break;
            }
            return dispStr;
        }

        /// <summary>
        /// Location String from City State Country
        /// </summary>
        /// <param name="city"></param>
        /// <param name="state"></param>
        /// <param name="country"></param>
        /// <returns></returns>
        public static string BuildLocationStr(string city, string state, string country) {
            // The parts are joined with ", ", and the trailing separator left by an empty country
            // is removed. ("Springfield", "Ohio", "") gives "Springfield, Ohio", and all-empty
            // input gives "".
            StringBuilder sb = new StringBuilder();
            if (!string.IsNullOrEmpty(city)) {
                sb.Append(city);
                sb.Append(", ");
            }
            if (!string.IsNullOrEmpty(state)) {
                sb.Append(state);
                sb.Append(", ");
            }
            sb.Append(country);
            string loc = sb.ToString();
            if (loc.EndsWith(", ")) {
                loc = loc.Substring(0, loc.Length - 2);
            }
            return loc;
        }
    }
}
