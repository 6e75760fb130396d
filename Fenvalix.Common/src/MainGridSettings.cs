/*
 * Keeps the column and sort layout of one data grid as two lists: column settings, and sort
 * entries that name columns by FieldName. FillNewSettings builds a hard-coded default layout for a
 * grid kind out of GetDefaultColumn results. UpdateSettings then lays stored preference values
 * over those defaults, matching on FieldName, and may ask the user through a dialog service before
 * some width and header changes. MergeSet and ReduceBySet add or drop columns to bring one set in
 * line with another, and all three rely on the same case-sensitive lookup in ColumnExists.
 * ResetPositionIndex numbers only the columns that can be seen, once widths and visibility have
 * settled.
 */
using System.Collections.Generic;
using DevExpress.Xpf.Editors.Settings;
using DevExpress.XtraGrid;
using System.Windows;
using static Fenvalix.Common.FenvalixGlobal;


namespace Fenvalix.Common
{
    /// <summary>
    /// Serializable marks the class for the runtime serializers that require this attribute. Any
    /// serializer of that kind also needs MainGridColumnSettings and GridSortSettings, which it
    /// reaches through the two lists, to be serializable.
    /// </summary>
    [System.Serializable()]
    public class MainGridSettings
    {
        /// <summary>
        /// Holds the columns in default display order, and FillNewSettings writes each column's
        /// list index into ColumnID. The property has no initializer, so it is null until a caller
        /// assigns a list. ColumnExists, AddColumn, ReduceBySet and FillNewSettings all use it
        /// directly, so each of them throws on a null list.
        /// </summary>
        public List<MainGridColumnSettings> Columns { get; set; }

        /// <summary>
        /// Sort entries in the order they were added. Each MappingName is matched against a column
        /// FieldName, not a header, and every default entry created here uses SortDir 0. Like
        /// Columns, it starts null until a caller assigns a list.
        /// </summary>
        public List<GridSortSettings> SortDescriptions { get; set; }

        /// <summary>
        /// Adds only the columns of addtlSet whose FieldName is not already present, so existing
        /// columns keep their own settings. A null addtlSet is ignored, but a null addtlSet.Columns
        /// would throw.
        /// </summary>
        public void MergeSet(MainGridSettings addtlSet)
        {
            if (addtlSet == null) return;
            // Each new column is appended after all existing ones, in addtlSet's order. Existing
            // columns are never reordered, and their values are never changed by a merge.
            foreach (MainGridColumnSettings newCol in addtlSet.Columns)
            {
                // Columns match on FieldName with a case-sensitive comparison, so "Url" and "URL"
                // count as two different columns.
                if (!ColumnExists(newCol.FieldName))
                {
                    // AddColumn appends before the next check runs, so a second column with the
                    // same FieldName inside addtlSet is skipped. For example, two "URL" entries in
                    // addtlSet add only one column here.
                    AddColumn(newCol);
                }
            }
        }


        /// <summary>
        /// Returns true when at least one sort entry names a column in this set, or when the list
        /// is empty, since an empty sort needs no columns. A null list returns false.
        /// </summary>
        public bool SortColumnsExist(List<GridSortSettings> sortSettings)
        {
            if (sortSettings == null) return false;
            // A single matching entry is enough, and the remaining entries are not checked. A list
            // with one known and one unknown MappingName therefore still returns true.
            foreach (GridSortSettings gss in sortSettings)
            {
                // Sort entries are matched against FieldName and not HeaderText, using the same
                // case-sensitive rule as everywhere else. A MappingName of "name1" would not match
                // the column "Name1".
                if (ColumnExists(gss.MappingName)) return true;
            }
            // Reaching here with a non-empty list means none of the sort columns exist, so this is
            // false. An empty list returns true.
            return sortSettings.Count == 0;
        }

        /// <summary>
        /// Linear, case-sensitive search on FieldName. Columns must not be null.
        /// </summary>
        public bool ColumnExists(string mappingName)
        {
            // With an empty Columns list the loop never runs, so every name is reported as
            // missing.
            foreach (MainGridColumnSettings lmgcs in Columns)
            {
                // The two-argument string.Compare compares using the current culture and is
                // case-sensitive, and it returns 0 only when both strings sort as equal. A null
                // mappingName matches only a column whose FieldName is also null.
                if (string.Compare(lmgcs.FieldName, mappingName) == 0) return true;
            }
            return false;
        }

        /// <summary>
        /// Adds a copy, not the given instance, so later edits to this set do not reach the set
        /// newCol came from. Frozen is always reset to false, and ColumnID is not copied, so it
        /// keeps the new object's default.
        /// </summary>
        public void AddColumn(MainGridColumnSettings newCol)
        {
            // A null newCol adds nothing and raises no error. MergeSet reads newCol.FieldName
            // before calling this method, so a null entry coming through MergeSet throws before it
            // gets here.
            if (newCol == null) return;
            // Only the properties listed in this initializer reach the copy. Any other property of
            // MainGridColumnSettings keeps its default on an added column, so a new property has
            // to be listed here to survive a merge.
            Columns.Add(new MainGridColumnSettings()
            {
                HeaderText = newCol.HeaderText,
                FieldName = newCol.FieldName,
                Width = newCol.Width,
                Visible = newCol.Visible,
                TextAlignment = newCol.TextAlignment,
                TextTrimming = newCol.TextTrimming,
                ShowHeaderToolTip = newCol.ShowHeaderToolTip,
                ToolPanelConditionType = newCol.ToolPanelConditionType,
                SortComparerType = newCol.SortComparerType,
                SortMode = newCol.SortMode,
                IsChecked = newCol.IsChecked,
                HeaderToolTip = newCol.HeaderToolTip,
                CtrlType = newCol.CtrlType,
                ExtendedHeight = newCol.ExtendedHeight,
                HeaderAngle = newCol.HeaderAngle,
                AllowSorting = newCol.AllowSorting,
                AllowEditing = newCol.AllowEditing,
                PositionIndex = newCol.PositionIndex,
                Frozen = false,
                DxHorizontalAlignment = newCol.DxHorizontalAlignment
            });
        }

        /// <summary>
        /// Removes every column whose FieldName is not found in otherSettings. Columns are never
        /// added or reordered here.
        /// </summary>
        public void ReduceBySet(MainGridSettings otherSettings)
        {
            // The loop runs over a snapshot because removing from a List while enumerating that
            // same List throws InvalidOperationException.
            foreach (MainGridColumnSettings lmgcs in new List<MainGridColumnSettings>(Columns))
            {
                // otherSettings must not be null. An otherSettings with an empty column list
                // removes every column here. SortDescriptions is left untouched, so a sort entry
                // may now name a column that was removed, and SortColumnsExist is the check that
                // detects this.
                if (!otherSettings.ColumnExists(lmgcs.FieldName)) Columns.Remove(lmgcs);
            }
        }

        /// <summary>
        /// Copies stored preference values onto the matching columns of this set, matched by
        /// FieldName. Columns found only in the preferences are ignored, and columns found only
        /// here keep their defaults. The nested loops cost preferences times columns comparisons. A
        /// null sourceSettings or a null preference HeaderText will throw.
        /// </summary>
        public void UpdateSettings(MainGridSettings sourceSettings, IFenvalixDialogService dialogService) // Source is preferences
        {
            // tindex is the position of the first '|' in the preference header, or -1 if it has
            // none. pind is the number of leading characters kept as the visible header text.
            int tindex, pind;
            // headText is the preference header without its tooltip part. It drives both the
            // latitude and longitude test and the StartsWith check that guards header replacement.
            string headText;
            bool widthChangeRequest;

            // The outer loop walks the preferences. If the preferences hold two entries with the
            // same FieldName, both are applied in turn and the later entry's values win.
            foreach (MainGridColumnSettings newcol in sourceSettings.Columns)
            {
                // The inner loop keeps scanning after it finds a match. If this set holds the same
                // FieldName twice, each copy is updated from the same preference.
                foreach (MainGridColumnSettings oldcol in this.Columns)
                {
                    // Reset for each pair so that a width decision on one column never affects the
                    // header handling of another column.
                    widthChangeRequest = false;
                    // This is the same case-sensitive FieldName rule that ColumnExists uses. A
                    // preference column whose FieldName differs only in case updates nothing.
                    if (string.Compare(newcol.FieldName, oldcol.FieldName) == 0)
                    {
                        // A header may carry a tooltip after a '|'. For example, "Year|Year the
                        // information record was created." gives tindex 4 and headText "Year".
                        // With no '|', tindex is -1 and the whole header is used.
                        tindex = newcol.HeaderText.IndexOf("|");
                        // pind starts at the separator position. For "URL|An URL associated with
                        // the item", tindex is 3 and Substring(0, 3) returns "URL".
                        pind = tindex;
                        // With no separator, the cut point is the full length, so Substring
                        // returns the whole header rather than throwing on -1.
                        if (tindex < 0) { pind = newcol.HeaderText.Length; }
                        // A preference header that begins with '|' gives an empty headText.
                        // Contains then finds neither LATITUDE nor LONGITUDE, and StartsWith("")
                        // is always true, so such a header never replaces the current one.
                        headText = newcol.HeaderText.Substring(0, pind);
                        // This branch only applies when this column's width is 0, the preference
                        // gives a positive width, and the header text names latitude or longitude,
                        // matched without regard to case. In that case the stored width is
                        // assigned only when the user answers No.
                        if (oldcol.Width == 0 && newcol.Width > oldcol.Width
                            && (headText.ToUpper().Contains("LATITUDE") || headText.ToUpper().Contains("LONGITUDE")))
                        {
                            string headerText, oldWidth, newWidth;
                            // A null or empty current header appears as "[blank]" in the prompt
                            // text.
                            headerText = (string.IsNullOrEmpty(oldcol.HeaderText)) ? "[blank]" : oldcol.HeaderText;
                            oldWidth = newcol.Width.ToString();
                            newWidth = oldcol.Width.ToString();
                            string msgText = string.Format("Replace {0} Width {1} with {2}", headerText, oldWidth, newWidth);
                            // A missing dialog service skips the prompt, and the width stays as it
                            // is.
                            if (dialogService != null)
                            {
                                // The prompt appears once for each matching latitude or longitude
                                // column. The stored width is applied only when ShowYesNoMessage
                                // returns false.
                                if (!dialogService.ShowYesNoMessage(msgText, "Width change", MessageBoxButtonDefault.No))
                                {
                                    // After this assignment the column has a positive width. If it
                                    // is also visible, ResetPositionIndex will give it a position.
                                    oldcol.Width = newcol.Width;
                                }
                            }
                        }
                        else if (oldcol.Width > 0 && newcol.Width == 0 && oldcol.FieldName.ToUpper().Contains("USERFIELD"))
                        {
                            // This branch covers a column that currently has a positive width and
                            // a FieldName containing USERFIELD (case ignored), while the
                            // preference stores 0. For example, USERFIELD1 at width 150 against a
                            // stored 0 reaches this branch.
                            string headerText, oldWidth, newWidth;
                            headerText = (string.IsNullOrEmpty(oldcol.HeaderText)) ? "[blank]" : oldcol.HeaderText;
                            oldWidth = newcol.Width.ToString();
                            newWidth = oldcol.Width.ToString();
                            string msgText = string.Format("Replace {0} Width {1} with {2}",
                                headerText, oldWidth, newWidth);
                            // This runs when there is no dialog service or the user answers No. A
                            // Yes answer leaves both the width and the flag unchanged.
                            if (dialogService == null ||
                                !dialogService.ShowYesNoMessage(msgText, "Width change", MessageBoxButtonDefault.No))
                            {
                                // The enclosing condition is entered either because there is no
                                // dialog service or because the service returned false. This test
                                // tells those two cases apart.
                                if (dialogService != null)
                                {
                                    // With a dialog service, declining means the stored width of 0
                                    // is applied.
                                    oldcol.Width = newcol.Width;
                                    // The flag was already cleared at the start of this pair, so
                                    // this assignment leaves it false and header replacement stays
                                    // possible after the width drops to 0.
                                    widthChangeRequest = false;
                                }
                                else
                                {
                                    // Without a dialog service the width is kept, and the flag
                                    // then blocks the header replacement below for this column.
                                    widthChangeRequest = true;
                                }
                            }
                        }
                        else
                        {
                            // Any other case takes the preference width directly, and that
                            // includes a width of 0.
                            oldcol.Width = newcol.Width;
                        }
                        // Visibility and alignment always follow the preferences, whatever
                        // happened to the width.
                        oldcol.Visible = newcol.Visible;
                        // DxHorizontalAlignment is not copied from the preference. It is derived
                        // further down from the TextAlignment copied here.
                        oldcol.TextAlignment = newcol.TextAlignment;
                        // The tooltip flag is copied only when the preference header had no '|'
                        // part.
                        if (tindex < 0)
                        {
                            oldcol.ShowHeaderToolTip = newcol.ShowHeaderToolTip;
                        }
                        // The full header strings are compared here, tooltip part included, and
                        // the comparison is case-sensitive.
                        if (string.Compare(newcol.HeaderText, oldcol.HeaderText, false) != 0)
                        {
                            string headerText, oldHeadText;
                            // A null or empty header on either side appears as "[blank]" in the
                            // prompt text.
                            string newHeadText = (string.IsNullOrEmpty(newcol.HeaderText)) ? "[blank]" : newcol.HeaderText;
                            oldHeadText = (string.IsNullOrEmpty(oldcol.HeaderText)) ? "[blank]" : oldcol.HeaderText;
                            headerText = string.Format("Replace  {0} with {1}", newHeadText, oldHeadText);
                            // The header block runs when there is no dialog service or the user
                            // answers No. A Yes answer leaves both the header and the tooltip
                            // untouched.
                            if (dialogService == null || !dialogService.ShowYesNoMessage(headerText, "Header change", MessageBoxButtonDefault.No))
                            {
                                // The header is replaced only when the current header does not
                                // already begin with the preference header's text before the '|'.
                                // Equal leading text therefore keeps the current header and its
                                // tooltip part.
                                if (!oldcol.HeaderText.StartsWith(headText))
                                {
                                    // Example with no dialog service: USERFIELD2 is at width 150,
                                    // the stored width is 0 and the stored header is "Notes". The
                                    // width stays 150, the flag is set, and the current header
                                    // "User Field 2" is kept even though it does not start with
                                    // "Notes".
                                    if (!widthChangeRequest)
                                    {
                                        // The whole preference header, including any '|' tooltip
                                        // part, replaces the current header.
                                        oldcol.HeaderText = newcol.HeaderText;
                                    }
                                }
                                // A stored tooltip only fills an empty one, and only when the
                                // preference header carried no '|' part.
                                if (!string.IsNullOrEmpty(newcol.HeaderToolTip) && string.IsNullOrEmpty(oldcol.HeaderToolTip))
                                {
                                    if (tindex < 0) oldcol.HeaderToolTip = newcol.HeaderToolTip;
                                }
                            }
                        }
                        // The filter condition and the sort comparer type always come from the
                        // preferences. SortMode is not recomputed here.
                        oldcol.ToolPanelConditionType = newcol.ToolPanelConditionType;
                        // Both values are copied whatever happened to the width or the header
                        // prompts above, including when a prompt was declined.
                        oldcol.SortComparerType = newcol.SortComparerType;
                        // Keeps the DevExpress editor alignment in step with the WPF TextAlignment
                        // that was just copied. Justify and any other value map to Default. This
                        // is the same mapping as in GetDefaultColumn, so both must change
                        // together.
                        if ((int)oldcol.TextAlignment == (int)TextAlignment.Left)
                        {
                            // Casting both sides to int compares the enum's underlying values,
                            // which gives the same result as comparing the two TextAlignment
                            // values directly.
                            oldcol.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Left;
                        }
                        else if (oldcol.TextAlignment == TextAlignment.Center)
                        {
                            oldcol.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Center;
                        }
                        else if(oldcol.TextAlignment == TextAlignment.Right)
                        {
                            oldcol.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Right;
                        }
                        else oldcol.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Default;
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds the default layout for one grid kind. Any columns and sort entries already held
        /// are discarded first. Unlisted kinds end with both lists empty. Columns and
        /// SortDescriptions must already exist.
        /// </summary>
        public void FillNewSettings(ENavigation_Class navClass)
        {
            // Clearing first means the Add calls below define the complete column order, and that
            // order becomes ColumnID.
            Columns.Clear();
            // Sort entries are cleared as well, so a grid kind that adds none ends up with no
            // default sort.
            SortDescriptions.Clear();

            // Each case adds columns built only from literal arguments, and nothing is read from
            // stored preferences at this point. ncResearch adds no sort entries.
            switch (navClass)
            {
                // Each GetDefaultColumn call takes these arguments in order: header and optional
                // '|' tooltip, field name, width, visible, show tooltip, control type, tool panel
                // condition type, and sort comparer type. A comparer type above 0 selects custom
                // sorting.
                case ENavigation_Class.ncResearch:
                    // These three ID columns start hidden but show a tooltip taken from the '|'
                    // part of their headers. Their comparer type is 0, so their SortMode stays
                    // Default.
                    Columns.Add(GetDefaultColumn("Project ID|Fenvalix Identifier for this record.", "PROJECTID", 60, false, true, 1, 2, 0));
                    Columns.Add(GetDefaultColumn("Objective ID|Fenvalix Identifier for this record.", "RESEARCHOBJECTIVEID", 60, false, true, 1, 2, 0));
                    Columns.Add(GetDefaultColumn("Task ID|Fenvalix Identifier for this record.", "TASKID", 60, false, true, 1, 2, 0));
                    // ALTERNATEID passes comparer type 1, so GetDefaultColumn gives it a Custom
                    // SortMode. Every grid kind here that has an ALTERNATEID column gives it
                    // comparer type 1.
                    Columns.Add(GetDefaultColumn("Alternate ID|User assigned identifier for this record.", "ALTERNATEID", 100, false, true, 1, 0, 1));
                    Columns.Add(GetDefaultColumn("Project Title", "ProjectTitle", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Research Objective Title", "ObjectiveTitle", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Task Title", "TaskTitle", 200, false, true, 1, 0, 0));
                    // PRIORITYRATING and USERRATING pass control type 10. Every USERRATING column
                    // in every grid kind here uses that same value.
                    Columns.Add(GetDefaultColumn("Priority", "PRIORITYRATING", 80, false, true, 10, 2, 0));
                    Columns.Add(GetDefaultColumn("User Rating|User defined rating value.", "USERRATING", 80, false, true, 10, 2, 0));
                    Columns.Add(GetDefaultColumn("Status Note", "STATUSNOTE", 125, false, true, 1, 0, 0));
                    // COMPLETED and HIDDEN pass the triple 3, 3, 9. The ISLIVING and Standard
                    // columns of other grid kinds pass the same three values.
                    Columns.Add(GetDefaultColumn("Completed", "COMPLETED", 75, false, true, 3, 3, 9));
                    Columns.Add(GetDefaultColumn("Hidden", "HIDDEN", 75, false, true, 3, 3, 9));
                    Columns.Add(GetDefaultColumn("Purpose", "PURPOSE", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Objective", "OBJECTIVE", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Known Information", "KNOWNINFORMATION", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Hypothesis", "HYPOTHESIS", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Conclusion", "CONCLUSION", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Task Type", "TaskTypeStr", 100, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Results", "RESULTS", 200, false, true, 1, 0, 0));
                    // The start and completion dates pass condition type 1 with comparer 8, the
                    // same pair used by the Date Accessed columns. The created, updated and
                    // exported dates use comparer 5 instead.
                    Columns.Add(GetDefaultColumn("Start Date", "StartDateStr", 100, false, true, 1, 1, 8));
                    Columns.Add(GetDefaultColumn("Completion Date", "CompletionDateStr", 100, false, true, 1, 1, 8));
                    // In this grid kind only three columns start visible: Source Title, Source
                    // Name and Date Updated.
                    Columns.Add(GetDefaultColumn("Source Title|Actual title of this source (eg., book title).", "SourceTitle", 325, true, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Source Name|Descriptive name assigned by user for this source.", "SourceName", 325, true, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Repository", "RepositoryName", 150, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Search Parameters", "SEARCHPARAMETERS", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Description", "DESCRIPTION", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Comments", "COMMENTS", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("URL|An URL associated with the research", "URL", 500, false, true, 1, 0, 0));
                    // The created and updated columns pass showTTip false, so GetDefaultColumn
                    // gives them TextTrimming.None.
                    Columns.Add(GetDefaultColumn("Created By", "CreatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Created", "CreatedDateStr", 100, false, false, 1, 1, 5));
                    Columns.Add(GetDefaultColumn("Updated By", "UpdatedBy", 100, false, false, 1, 0, 0));
                    // In every grid kind that defines Date Updated, it starts visible.
                    Columns.Add(GetDefaultColumn("Date Updated", "UpdatedDateStr", 100, true, false, 1, 1, 5));
                    break;

                case ENavigation_Class.ncDocument:
                    // Each sort entry names a FieldName that must also be added as a column below.
                    // Otherwise SortColumnsExist cannot match it.
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "DOCUMENTID", SortDir = 0 });

                    // DOCUMENTID is both the first column and the only default sort key of this
                    // grid kind.
                    Columns.Add(GetDefaultColumn("Info Record ID|Fenvalix Identifier for this record.", "DOCUMENTID", 70, true, true, 1, 2, 0));
                    Columns.Add(GetDefaultColumn("Personal File ID|User assigned identifier for this record.", "ALTERNATEID", 100, true, true, 1, 0, 1));
                    // Document Type passes showTTip false, so its text is not trimmed with an
                    // ellipsis.
                    Columns.Add(GetDefaultColumn("Document Type", "TEMPLATETITLE", 130, true, false, 1, 0, 0));
                    // Columns with width 0 are part of the layout but get no position from
                    // ResetPositionIndex.
                    Columns.Add(GetDefaultColumn("Subject", "SUBJECT", 0, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Informant", "INFORMANT", 0, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Addressee", "RECIPIENT", 0, false, false, 1, 0, 0));
                    // Event Type passes control type 0, unlike the columns around it. The FilePath
                    // column below does the same.
                    Columns.Add(GetDefaultColumn("Event Type", "EventType", 100, true, false, 0, 0, 0));
                    // From here on some calls pass an explicit alignment, which GetDefaultColumn
                    // maps to the matching DevExpress alignment. Day is right-aligned and Month is
                    // left-aligned.
                    Columns.Add(GetDefaultColumn("Day", "DAY", 0, false, true, 1, 1, 2, TextAlignment.Right));
                    Columns.Add(GetDefaultColumn("Month", "MonthName", 0, false, true, 1, 0, 0, TextAlignment.Left));
                    // YEAR is centered, so its DxHorizontalAlignment becomes Center. It starts
                    // visible at width 80.
                    Columns.Add(GetDefaultColumn("Year|Year the information record was created.", "YEAR", 80, true, true, 1, 1, 2, TextAlignment.Center));
                    // DocumentDate is marked visible but has width 0, so ResetPositionIndex gives
                    // it -1 even though Visible is true.
                    Columns.Add(GetDefaultColumn("Date|Date the information record was created or published.", "DocumentDate", 0, true, true, 1, 1, 2, TextAlignment.Left));
                    Columns.Add(GetDefaultColumn("Country", "Country", 130, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("State/Province", "AdminDiv1", 130, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("County", "AdminDiv2", 130, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Parish/Township", "AdminDiv3", 125, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Admin Div 4|The fourth level administrative division of the country.", "AdminDiv4", 100, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Admin Div 5|The fifth level administrative division of the country.", "AdminDiv5", 100, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Place Summary", "PLACESUMMARY", 150, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Church/Venue Name", "VenueName1", 0, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Cemetery Name", "VenueName2", 0, false, true, 1, 0, 0));
                    // USERRATING here starts visible at width 100, while the research grid starts
                    // it hidden at width 80.
                    Columns.Add(GetDefaultColumn("User Rating|User defined rating value.", "USERRATING", 100, true, true, 10, 2, 0));
                    Columns.Add(GetDefaultColumn("Description", "DESCRIPTION", 190, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Repository", "RepositoryName", 100, false, false, 1, 0, 0));
                    // In this grid kind the source name column maps to SourceLabel, but the
                    // research kinds map it to SourceName. Preferences for that column therefore
                    // do not carry across between those grid kinds.
                    Columns.Add(GetDefaultColumn("Source Name|Descriptive name assigned by user for this source.", "SourceLabel", 120, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Source Title|Actual title of this source (eg., book title).", "SourceTitle", 120, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Remarks", "REMARKS", 200, false, false, 1, 0, 0));
                    // Latitude and longitude start at width 0. UpdateSettings asks before applying
                    // a stored positive width to such headers.
                    Columns.Add(GetDefaultColumn("Latitude", "PLACELATITUDE", 0, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Longitude", "PLACELONGITUDE", 0, false, false, 1, 0, 0));
                    // FieldNames containing USERFIELD are treated specially by UpdateSettings when
                    // a stored width of 0 would hide them.
                    Columns.Add(GetDefaultColumn("User Field 1", "USERFIELD1", 150, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("User Field 2", "USERFIELD2", 150, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("FutureB3", "AUTHORED", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("FutureB4", "ORIGINALITY", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("FilePath", "FILEPATH", 0, false, false, 0, 0, 0));
                    // Thumbnail passes control type 11, and so does the Thumbnail column of the
                    // linked-document grid.
                    Columns.Add(GetDefaultColumn("Thumbnail", "THUMBNAIL", 100, false, false, 11, 0, 0));
                    Columns.Add(GetDefaultColumn("Ship Name", "ShipName", 0, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Exported Date", "ExportDateStr", 120, false, false, 1, 1, 5));
                    // Every grid kind that has a CHILDCOUNT column adds it hidden, 70 wide,
                    // centered, with condition type 2 and comparer 0.
                    Columns.Add(GetDefaultColumn("No. Links|Count of the number of Subjects linked to this record.", "CHILDCOUNT", 70, false, true, 1, 2, 0, TextAlignment.Center));
                    // The URL headers differ between grid kinds only after the '|'. For example,
                    // stored "URL|An URL associated with the item" against current "URL|An URL
                    // associated with the information" fails the full comparison in
                    // UpdateSettings. StartsWith("URL") is still true, so the current header is
                    // kept.
                    Columns.Add(GetDefaultColumn("URL|An URL associated with the information", "URL", 500, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Accessed", "AccessDateStr", 120, false, false, 1, 1, 8));
                    Columns.Add(GetDefaultColumn("Created By", "CreatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Created", "CreatedDateStr", 120, false, false, 1, 1, 5));
                    Columns.Add(GetDefaultColumn("Updated By", "UpdatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Updated", "UpdatedDateStr", 120, true, false, 1, 1, 5));
                    break;

                case ENavigation_Class.ncSubject:
                    // There are four sort keys in this order: surname, given names, birth date,
                    // and death date. All of them use the same SortDir value of 0.
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "Name1", SortDir = 0 });
                    // Name1 and Name2 are the Surname and Given Name(s) columns added below. Both
                    // sort keys therefore pass the SortColumnsExist check.
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "Name2", SortDir = 0 });
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "EVENT1DATE", SortDir = 0 });
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "EVENT3DATE", SortDir = 0 });

                    // Subject ID passes showTTip false even though its header has a '|' part, so
                    // its text is not trimmed.
                    Columns.Add(GetDefaultColumn("Subject ID|Fenvalix Identifier for this record.", "SUBJECTID", 60, true, false, 1, 2, 0));
                    Columns.Add(GetDefaultColumn("Alternate ID|User assigned identifier for this subject.", "ALTERNATEID", 100, true, false, 1, 0, 1, TextAlignment.Center));

                    // Surname and Given Name(s) map to Name1 and Name2, the first two sort keys.
                    // The Prefix column (Name3) sits between them in display order.
                    Columns.Add(GetDefaultColumn("Surname", "Name1", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Prefix", "Name3", 70, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Given Name(s)", "Name2", 105, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Suffix", "Name4", 70, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Type", "ENTITYTYPE", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Nickname", "NICKNAME", 100, false, false, 1, 0, 0));

                    Columns.Add(GetDefaultColumn("Alias", "ALIAS", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Other Surnames", "OTHERSURNAMES", 115, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Married Surnames", "MARRIEDNAMES", 130, true, false, 1, 0, 0));

                    // Gender and Living? start visible but with width 0, so ResetPositionIndex
                    // numbers both of them -1.
                    Columns.Add(GetDefaultColumn("Gender", "SEX", 0, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Living?", "ISLIVING", 0, true, false, 3, 3, 9));
                    // The three event date columns pass comparer type 3, so their SortMode is
                    // Custom. Birth and Death are also the third and fourth sort keys.
                    Columns.Add(GetDefaultColumn("Birth", "EVENT1DATE", 130, true, false, 1, 1, 3));
                    Columns.Add(GetDefaultColumn("Birth Location", "EVENT1LOCATION", 150, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Married", "EVENT2DATE", 130, true, false, 1, 1, 3));
                    Columns.Add(GetDefaultColumn("Marriage Location", "EVENT2LOCATION", 150, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Death", "EVENT3DATE", 130, true, false, 1, 1, 3));
                    Columns.Add(GetDefaultColumn("Death Location", "EVENT3LOCATION", 150, false, false, 1, 0, 0));
                    // The place columns run from ADM5PLACE down to ADM0PLACE, and all of them
                    // start hidden at width 150.
                    Columns.Add(GetDefaultColumn("City", "ADM5PLACE", 150, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Township", "ADM4PLACE", 150, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Parish", "ADM3PLACE", 150, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("County", "ADM2PLACE", 150, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("State", "ADM1PLACE", 150, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Country", "ADM0PLACE", 150, false, false, 1, 0, 0));

                    Columns.Add(GetDefaultColumn("Description", "DESCRIPTION", 200, true, false, 1, 0, 0));
                    // Latitude and longitude start at width 0 here, as in the document kind. The
                    // width prompt in UpdateSettings can therefore apply to them.
                    Columns.Add(GetDefaultColumn("Latitude", "PLACELATITUDE", 0, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Longitude", "PLACELONGITUDE", 0, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Remarks", "REMARKS", 200, true, false, 1, 0, 0));
                    // RIN here is the only column that passes comparer type 10. USERID passes 7,
                    // both here and in the source kind.
                    Columns.Add(GetDefaultColumn("External ID (RIN)|The Record Identifier Number in an external database.", "RIN", 120, false, true, 1, 2, 10, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("User ID/ Reference|A user assigned identifier or reference for a record in an external database.", "USERID", 120, false, true, 1, 0, 7, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("Ancestral File No.|Ancestral File Number (FamilySearch)", "AFN", 125, false, true, 1, 0, 0, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("FamilySearch Family Tree ID|FamilySearch Family Tree identifier.", "FSFT", 125, false, true, 1, 0, 0, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("Exported Date", "ExportDateStr", 120, false, false, 1, 1, 5));
                    // ALTFIELD1 and ALTFIELD2 carry User Field headers, but their FieldNames do
                    // not contain USERFIELD. The USERFIELD width branch of UpdateSettings
                    // therefore never applies to them.
                    Columns.Add(GetDefaultColumn("User Field 1", "ALTFIELD1", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("User Field 2", "ALTFIELD2", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Contact Address", "EXTRA1", 150, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Contact Phone", "EXTRA2", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Contact EMail", "EXTRA3", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("No. Links|Count of the number of Info Records linked to this record.", "CHILDCOUNT", 70, false, true, 1, 2, 0, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("URL|An URL associated with the item", "URL", 500, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Created By", "CreatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Created", "CreatedDateStr", 120, false, false, 1, 1, 5));
                    Columns.Add(GetDefaultColumn("Updated By", "UpdatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Updated", "UpdatedDateStr", 120, true, false, 1, 1, 5));
                    break;

                case ENavigation_Class.ncSource:
                    // SOURCEID is both the only default sort key and the first column of this grid
                    // kind.
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "SOURCEID", SortDir = 0 });
                    Columns.Add(GetDefaultColumn("Source ID|Fenvalix Identifier for this record.", "SOURCEID", 60, true, true, 1, 2, 0));
                    Columns.Add(GetDefaultColumn("Alternate ID|User assigned identifier for this source.", "ALTERNATEID", 100, true, false, 1, 0, 1, TextAlignment.Center));
                    // SOURCELABEL and SOURCETITLE are upper-case here. Because FieldName matching
                    // is case-sensitive, they do not match the SourceLabel and SourceTitle columns
                    // of the document kinds.
                    Columns.Add(GetDefaultColumn("Source Name|Descriptive name assigned by user for this source.", "SOURCELABEL", 325, true, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Source Type", "SOURCETEMPLATENAME", 105, true, false, 1, 0, 0, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("Source Title|Actual title of this source (eg., book title).", "SOURCETITLE", 325, true, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Collection or File Name|Name of the data collection used from the source.", "COLLECTIONNAME", 250, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Article or Web Page Title|Title of the part of the source used.", "ARTICLETITLE", 250, true, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Author or Source Creator|Author or creator of the source.", "SOURCEAUTHOR", 250, true, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Website Owner/Creator|The name of the organization owning/creating the website (when not obvious in the website title)..", "WebsiteOwner", 250, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("URL|The main URL for the source", "URL", 250, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("User Rating|User defined rating value.", "USERRATING", 90, true, true, 10, 2, 0));
                    Columns.Add(GetDefaultColumn("Master Source?", "MASTERSOURCE", 0, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Repository Name", "REPOSITORYNAME", 200, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Filing/Storage Location", "SOURCELOCATION", 200, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Media Type", "MediaType", 125, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Remarks", "REMARKS", 200, false, false, 1, 0, 0));
                    // Ext. File ID passes comparer type 0, so its SortMode stays Default, unlike
                    // the subject kind's RIN column, which is Custom.
                    Columns.Add(GetDefaultColumn("Ext. File ID|The identifier number of the source in an external database.", "RIN", 120, false, false, 1, 1, 0, TextAlignment.Center));
                    // These three external reference columns pass showTTip true but have no '|'
                    // part, and they start hidden at width 0.
                    Columns.Add(GetDefaultColumn("User ID/ Reference", "USERID", 0, false, true, 1, 0, 7));
                    Columns.Add(GetDefaultColumn("Ancestral File No.", "AFN", 0, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("FamilySearch Family Tree ID", "FSFT", 0, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Exported Date", "ExportDateStr", 120, false, false, 1, 1, 5));
                    Columns.Add(GetDefaultColumn("No. Citings|Count of the number of  Info Records citing this source.", "CHILDCOUNT", 70, false, true, 1, 2, 0, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("Date Accessed", "AccessDateStr", 120, false, false, 1, 1, 8));
                    Columns.Add(GetDefaultColumn("Created By", "CreatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Created", "CreatedDateStr", 100, false, false, 1, 1, 5));
                    Columns.Add(GetDefaultColumn("Updated By", "UpdatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Updated", "UpdatedDateStr", 100, true, false, 1, 1, 5));
                    break;

                case ENavigation_Class.ncRepository:
                    // This grid kind sorts by REPOSITORYNAME, the third column, and not by its ID
                    // column.
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "REPOSITORYNAME", SortDir = 0 });
                    // Repository ID has no '|' tooltip part but passes condition type 2, like the
                    // other ID columns.
                    Columns.Add(GetDefaultColumn("Repository ID", "REPOSITORYID", 80, true, false, 1, 2, 
                        0));
                    Columns.Add(GetDefaultColumn("Alternate ID|User assigned identifier for this subject.", "ALTERNATEID", 100, true, false, 1, 0, 1, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("Repository Name", "REPOSITORYNAME", 250, true, false, 1, 
                        0, 0));

                    // Here the arguments wrap across lines, but their order is the same as in
                    // every other call.
                    Columns.Add(GetDefaultColumn("Address", "ADDRESS1", 200, false, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Address(2)", "ADDRESS2", 200, false, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("City", "CITY", 150, true, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("State/Province", "STATEPROVINCEUKCOUNTY", 150, true, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Postal Code", "POSTALCODE", 100, false, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Country", "COUNTRY", 150, true, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Repository Location", "RepositoryPlace", 200, false, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Repository Location (Rev)", "RepositoryPlaceRev", 200, false, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Phone(1)", "PHONE1", 100, false, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Phone(2)", "PHONE2", 100, false, false, 
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Email", "EMAIL", 150, true, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Home Page URL Location", "HOMEPAGEURL", 200, true, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Notes", "ADDRNOTES", 200, false, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Exported Date", "ExportDateStr", 120, false, false,
                        1, 1, 5));
                    Columns.Add(GetDefaultColumn("No. Sources|Count of the number of Sources from this repository.", "CHILDCOUNT", 70, false, true,
                        1, 2, 0, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("Created By", "CreatedBy", 100, false, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Created", "CreatedDateStr", 100, false, false,
                        1, 1, 5));
                    Columns.Add(GetDefaultColumn("Updated By", "UpdatedBy", 100, false, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Updated", "UpdatedDateStr", 100, true, false,
                        1, 1, 5));

                    break;

                // The report kind adds no sort entries, so SortDescriptions stays empty after the
                // Clear above.
                case ENavigation_Class.ncReport:
                    Columns.Add(GetDefaultColumn("Report ID|Fenvalix Identifier for this record.", "ReportID", 80, false, true,
                        1, 2, 0));
                    Columns.Add(GetDefaultColumn("Report Title", "ReportName", 250, true, false, 1,
                        0, 0));
                    Columns.Add(GetDefaultColumn("Description", "DESCRIPTION", 300, true, false, 1,
                        0, 0));
                    Columns.Add(GetDefaultColumn("Report Type", "ReportTypeStr", 120, true, false, 1,
                        0, 0));
                    Columns.Add(GetDefaultColumn("Data Type", "ReportDataType", 120, true, false, 1,
                        0, 0));
                    // Standard passes the triple 3, 3, 9, the same values as the COMPLETED, HIDDEN
                    // and ISLIVING columns.
                    Columns.Add(GetDefaultColumn("Standard", "Standard", 80, true, false, 3,
                        3, 9));
                    Columns.Add(GetDefaultColumn("Page Orientation", "Orientation", 120, true, false, 1,
                        0, 0));
                    Columns.Add(GetDefaultColumn("Paper Kind", "PaperKind", 100, true, false, 1,
                        0, 0));
                    Columns.Add(GetDefaultColumn("Created By", "CreatedBy", 150, false, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Created", "CreatedDateStr", 150, false, false,
                        1, 1, 5));
                    Columns.Add(GetDefaultColumn("Updated By", "UpdatedBy", 150, false, false,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Updated", "UpdatedDateStr", 150, true, false,
                        1, 1, 5));
                    break;

                case ENavigation_Class.ncExtFile:
                    // Every column of this grid kind starts visible, and no sort entries are
                    // added. Its ID column passes condition type 0, while the other grid kinds' ID
                    // columns pass 2.
                    Columns.Add(GetDefaultColumn("ID|Fenvalix identifier for this record.", "SYNCFILEID", 50, true, true, 1,
                        0, 0, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("Type|Type of external program (or general GEDCOM)", "SyncFileTypeName", 200, true, true,
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("File Path|Path to the external file.", "SYNCFILEPATH", 300, true, true, 
                        1, 0, 0));
                    // # Records Linked has no '|' part, shows no tooltip and is centered.
                    Columns.Add(GetDefaultColumn("# Records Linked", "NumberRecordLinks", 150, true, false, 
                        1, 0, 0, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("Created By", "CreatedBy", 100, true, false, 
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Created", "CreatedDateStr", 100, true, false, 
                        1, 1, 5));
                    Columns.Add(GetDefaultColumn("Updated By", "UpdatedBy", 100, true, false, 
                        1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Updated", "UpdatedDateStr", 150, true, false, 
                        1, 1, 5));
                    break;

                // These are the same four sort keys as the subject kind, in the same order.
                case ENavigation_Class.ncSubjLink:
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "Name1", SortDir = 0 });
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "Name2", SortDir = 0 });
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "EVENT1DATE", SortDir = 0 });
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "EVENT3DATE", SortDir = 0 });

                    // Unlike the matching subject-kind columns, these headers have no '|' tooltip
                    // part. Every column in this grid kind passes showTTip false except URL.
                    Columns.Add(GetDefaultColumn("Subject ID", "SUBJECTID", 60, true, false, 1, 2, 0));
                    Columns.Add(GetDefaultColumn("Alternate ID", "ALTERNATEID", 100, true, false, 1, 0, 1));

                    Columns.Add(GetDefaultColumn("Surname", "Name1", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Prefix", "Name3", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Given Name(s)", "Name2", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Suffix", "Name4", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Type", "ENTITYTYPE", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Nickname", "NICKNAME", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Other Surnames", "OTHERSURNAMES", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Married Surnames", "MARRIEDNAMES", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Gender", "SEX", 0, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Living?", "ISLIVING", 0, true, false, 3, 3, 9));
                    // Here the three event dates come before the three event locations, while the
                    // subject kind places each location right after its date.
                    Columns.Add(GetDefaultColumn("Birth", "EVENT1DATE", 100, true, false, 1, 1, 3));
                    Columns.Add(GetDefaultColumn("Married", "EVENT2DATE", 100, true, false, 1, 1, 3));
                    Columns.Add(GetDefaultColumn("Death", "EVENT3DATE", 100, true, false, 1, 1, 3));
                    Columns.Add(GetDefaultColumn("Birth Location", "EVENT1LOCATION", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Marriage Location", "EVENT2LOCATION", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Death Location", "EVENT3LOCATION", 100, false, false, 1, 0, 0));

                    Columns.Add(GetDefaultColumn("Description", "DESCRIPTION", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Remarks", "REMARKS", 100, true, false, 1, 0, 0));
                    // ALTFIELD1, ALTFIELD2 and EXTRA1 to EXTRA3 carry Future1 to Future5 headers
                    // here, but different headers in the subject kind. UpdateSettings matches only
                    // on FieldName.
                    Columns.Add(GetDefaultColumn("Future1", "ALTFIELD1", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Future2", "ALTFIELD2", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Future3", "EXTRA1", 150, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Future4", "EXTRA2", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Future5", "EXTRA3", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("URL|An URL associated with the item", "URL", 500, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Created By", "CreatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Created", "CreatedDateStr", 100, false, false, 1, 1, 5));
                    Columns.Add(GetDefaultColumn("Updated By", "UpdatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Updated", "UpdatedDateStr", 100, true, false, 1, 1, 5));
                    break;

                case ENavigation_Class.ncDocLink:
                    // DOCUMENTID is the only default sort key, as in the document kind.
                    SortDescriptions.Add(new GridSortSettings() { MappingName = "DOCUMENTID", SortDir = 0 });

                    // Info Record ID has no '|' part here and passes showTTip false, unlike the
                    // document kind's column.
                    Columns.Add(GetDefaultColumn("Info Record ID", "DOCUMENTID", 65, true, false, 1, 2, 0));
                    // This grid uses USERFILEID for its personal file ID. The document grid uses
                    // ALTERNATEID instead, so preferences for one grid do not match the other on
                    // this column.
                    Columns.Add(GetDefaultColumn("Personal File ID", "USERFILEID", 100, true, false, 1, 0, 1));
                    Columns.Add(GetDefaultColumn("Document Type", "TEMPLATETITLE", 110, true, false, 1, 0, 0));
                    // In this grid kind, Repository and the two source columns follow Document
                    // Type directly, not near the end as in the document kind.
                    Columns.Add(GetDefaultColumn("Repository", "RepositoryName", 100, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Source Title|Actual title of this source (eg., book title).", "SourceTitle", 100, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Source Name|Descriptive name assigned by user for this source.", "SourceLabel", 100, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Subject", "SUBJECT", 0, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Informant", "INFORMANT", 0, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Addressee", "RECIPIENT", 0, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Event Type", "EventType", 100, true, false, 0, 0, 0));
                    // No alignment is passed here, so YEAR defaults to Left, while the document
                    // kind centers it.
                    Columns.Add(GetDefaultColumn("Year", "YEAR", 80, true, false, 1, 1, 2));
                    Columns.Add(GetDefaultColumn("Country", "Country", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("State/Province", "AdminDiv1", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("County", "AdminDiv2", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Parish/Township", "AdminDiv3", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Admin Div 4", "AdminDiv4", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Admin Div 5", "AdminDiv5", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Place Summary", "PLACESUMMARY", 100, false, false, 1, 0, 0));

                    Columns.Add(GetDefaultColumn("User Rating|User defined rating value.", "USERRATING", 90, true, true, 10, 2, 0));
                    Columns.Add(GetDefaultColumn("Description", "DESCRIPTION", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Remarks", "REMARKS", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Latitude", "PLACELATITUDE", 0, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Longitude", "PLACELONGITUDE", 0, false, false, 1, 0, 0));
                    // USERFIELD1 and USERFIELD2 start at width 100 here. Their FieldNames make
                    // them subject to the USERFIELD width branch of UpdateSettings.
                    Columns.Add(GetDefaultColumn("User Field 1", "USERFIELD1", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("User Field 2", "USERFIELD2", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("FutureB3", "AUTHORED", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("FutureB4", "ORIGINALITY", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Thumbnail", "THUMBNAIL", 100, false, false, 11, 0, 0));
                    Columns.Add(GetDefaultColumn("URL|An URL associated with the item", "URL", 500, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Created By", "CreatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Created", "CreatedDateStr", 100, false, false, 1, 1, 5));
                    // In this grid kind both Updated By and Date Updated start visible.
                    Columns.Add(GetDefaultColumn("Updated By", "UpdatedBy", 100, true, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Updated", "UpdatedDateStr", 100, true, false, 1, 1, 5));
                    break;

                // This list follows the research list with these differences: TITLE takes the
                // place of TaskTitle, PURPOSE is absent, Priority and User Rating come after
                // Hidden, and Source Title and Source Name start hidden. No sort entries are
                // added.
                case ENavigation_Class.ncPlanningLink:
                    Columns.Add(GetDefaultColumn("Project ID|Fenvalix Identifier for this record.", "PROJECTID", 60, false, true, 1, 2, 0));
                    Columns.Add(GetDefaultColumn("Objective ID|Fenvalix Identifier for this record.", "RESEARCHOBJECTIVEID", 60, false, true, 1, 2, 0));
                    Columns.Add(GetDefaultColumn("Task ID|Fenvalix Identifier for this record.", "TASKID", 60, false, true, 1, 2, 0));
                    Columns.Add(GetDefaultColumn("Alternate ID|User assigned identifier for this record.", "ALTERNATEID", 100, false, true, 1, 0, 1));
                    Columns.Add(GetDefaultColumn("Project Title", "ProjectTitle", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Research Objective Title", "ObjectiveTitle", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Title", "TITLE", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Status Note", "STATUSNOTE", 125, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Completed", "COMPLETED", 75, false, true, 3, 3,
                        9));
                    Columns.Add(GetDefaultColumn("Hidden", "HIDDEN", 75, false, true, 3, 3,
                        9));
                    Columns.Add(GetDefaultColumn("Priority", "PRIORITYRATING", 80, false, true, 10, 2, 0));
                    Columns.Add(GetDefaultColumn("User Rating|User defined rating value.", "USERRATING", 80, false, true, 10, 2, 0));
                    Columns.Add(GetDefaultColumn("Objective", "OBJECTIVE", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Known Information", "KNOWNINFORMATION", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Hypothesis", "HYPOTHESIS", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Conclusion", "CONCLUSION", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Task Type", "TaskTypeStr", 100, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Results", "RESULTS", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Start Date", "StartDateStr", 100, false, true, 1, 1, 8));
                    Columns.Add(GetDefaultColumn("Completion Date", "CompletionDateStr", 100, false, true, 1, 1, 8));
                    Columns.Add(GetDefaultColumn("Source Title|Actual title of this source (eg., book title).", "SourceTitle", 325, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Source Name|Descriptive name assigned by user for this source.", "SourceName", 325, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Repository", "RepositoryName", 150, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Search Parameters", "SEARCHPARAMETERS", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Description", "DESCRIPTION", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Comments", "COMMENTS", 200, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("URL|An URL associated with the research", "URL", 500, false, true, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Created By", "CreatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Created", "CreatedDateStr", 100, false, false, 1, 1, 5));
                    Columns.Add(GetDefaultColumn("Updated By", "UpdatedBy", 100, false, false, 1, 0, 0));
                    Columns.Add(GetDefaultColumn("Date Updated", "UpdatedDateStr", 100, true, false, 1, 1, 5));
                    break;

                case ENavigation_Class.ncDTMClzGrid:
                    // In this grid kind the ID column maps to ID and the name columns map to
                    // NameCol1 and NameCol2. Every column passes Center alignment, and no sort
                    // entries are added.
                    Columns.Add(GetDefaultColumn("Fenvalix ID|Identification number of record in Fenvalix.", "ID", 55, true, true, 1, 2, 0, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("Alt ID|User assigned identifier for this subject.", "ALTERNATEID", 65, true, true, 1, 0, 1, TextAlignment.Center));
                    // The two user fields start hidden and pass comparer type 1, so their SortMode
                    // is Custom.
                    Columns.Add(GetDefaultColumn("User Field 1", "ALTFIELD1", 65, false, false, 1, 0, 1, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("User Field 2", "ALTFIELD2", 65, false, false, 1, 0, 1, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("Surname|Subject's Surname", "NameCol1", 100, true, true, 1, 0, 0, TextAlignment.Center));
                    Columns.Add(GetDefaultColumn("Given Name(s)|Subject's given names", "NameCol2", 105, true, true, 1, 0, 0, TextAlignment.Center));
                    break;

                // These grid kinds get no default columns here, so they end up with empty lists.
                case ENavigation_Class.ncMediaExplrGrid:
                case ENavigation_Class.ncHome:
                // Any other value, including an integer cast to ENavigation_Class that matches no
                // named member, also lands here.
                default:
                    break;
            }

            // Set columns-visible-mode positions
            int ind = 0;
            // ColumnID is the position in this default list, so inserting a column in the middle
            // renumbers every later ID. PositionIndex starts out equal to it for every column,
            // hidden or not, until ResetPositionIndex runs.
            for (int j = 0; j < Columns.Count; j++)
            {
                // ColumnID is overwritten for each column of the rebuilt list. For example, in the
                // repository kind REPOSITORYNAME is the third column added, so it gets ColumnID 2
                // and PositionIndex 2.
                Columns[j].ColumnID = j;
                Columns[j].PositionIndex = ind;
                ind++;
            }



        }

        /// <summary>
        /// Builds one default column. The header and tooltip are set from hText by
        /// SetHeaderTextandTip, not from the initializer. IsChecked always mirrors visible, editing
        /// is always off, sorting is always allowed, and the column is never frozen.
        /// </summary>
        public MainGridColumnSettings GetDefaultColumn(string hText, string mapName, double width, bool visible, bool showTTip, int ctrlType,
            int tpCondType, int sortCompType, TextAlignment alignment = TextAlignment.Left)
        {


            // Width is stored with no range check, and a width of 0 later makes ResetPositionIndex
            // skip the column. ctrlType is cast to EInfoControlType without a check, which C#
            // allows for any int. ExtendedHeight 30 and HeaderAngle 0 are the same for every
            // default column.
            MainGridColumnSettings c = new MainGridColumnSettings()
            {
                HeaderText = "",
                FieldName = mapName,
                Width = width,
                Visible = visible,
                IsChecked = visible,
                TextAlignment = alignment,
                ShowHeaderToolTip = showTTip,
                ToolPanelConditionType = tpCondType,
                SortComparerType = sortCompType,
                HeaderToolTip = "",
                CtrlType = (EInfoControlType)ctrlType,
                ExtendedHeight = 30,
                HeaderAngle = 0,
                AllowSorting = true,
                AllowEditing = false,
                Frozen = false
            };

            // This call must come after the initializer, since the initializer sets HeaderText to
            // an empty string.
            c.SetHeaderTextandTip(hText);

            // Columns that show a tooltip clip their text with an ellipsis. Other columns do not
            // trim at all.
            if (showTTip)
            {
                // For example, a URL column passes showTTip true and gets CharacterEllipsis, while
                // a Created By column passes false and gets None.
                c.TextTrimming = TextTrimming.CharacterEllipsis;
            }
            else
            {
                c.TextTrimming = TextTrimming.None;
            }


            // A comparer type of 0 uses the grid's default sorting. Any positive value selects
            // custom sorting. UpdateSettings copies SortComparerType but does not recompute this
            // value.
            c.SortMode = (c.SortComparerType > 0) ? ColumnSortMode.Custom : ColumnSortMode.Default;

            // Maps the WPF alignment to the DevExpress editor alignment. Justify falls through to
            // Default.
            if ((int)c.TextAlignment == (int)TextAlignment.Left)
            {
                // Left is also the result when the caller omits the alignment, because that
                // parameter defaults to Left.
                c.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Left;
            }
            else if (c.TextAlignment == TextAlignment.Center)
            {
                c.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Center;
            }
            else if (c.TextAlignment == TextAlignment.Right)
            {
                c.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Right;
            }
            else c.DxHorizontalAlignment = EditSettingsHorizontalAlignment.Default;

            // The column is returned without being added to any list. ColumnID and PositionIndex
            // still hold their defaults until FillNewSettings numbers them.
            return c;
        }

        /// <summary>
        /// Numbers only the columns that can actually be seen, which means visible and wider than
        /// 0, as 0, 1, 2 and so on in list order. Every other column gets -1. For example, with
        /// widths 60 and 0 followed by a hidden column and then a visible column of width 100, the
        /// positions are 0, -1, -1, 1.
        /// </summary>
        public void ResetPositionIndex()
        {
            // Counting restarts at 0 on each call. The result therefore depends only on the
            // current Visible and Width values and on list order.
            int ind = 0;
            foreach (MainGridColumnSettings mgcs in Columns)
            {
                // A negative width also fails this test, so that column gets -1.
                if (mgcs.Visible && mgcs.Width > 0)
                {
                    mgcs.PositionIndex = ind;
                    ind++;
                }
                else
                {
                    // -1 is written even when the column had a position before. A column that was
                    // hidden or set to width 0 since the last call therefore loses its number.
                    mgcs.PositionIndex = -1;
                }
            }
        }

    }
}
