/*
 * Wraps a TreeGridRecord as an editable, change-tracked row of a tree grid and checks it against
 * rules chosen by its ExportTypeCode and RecType. The iterator Validate(ValidationContext) yields
 * one ValidationResult per failed rule, each tagged with a column name. For some codes it also
 * rewrites cell text into a normalized form, or attaches an external person found through
 * ExternalDataAccess. The parameterless Validate runs the base validation and merges every child's
 * errors into this row with a pointer to the items below. It then sets the per-column HasErrors
 * flags and repeats the process on ParentRec, so messages climb to the root. Children is built
 * from the model when the wrapper is created, while ParentRec, ExternalDataAccess and
 * ExternalDataService must be assigned from outside before the checks that use them can run.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
namespace Fenvalix.DataService.Wrappers

{

    /// <summary>
    /// Wrapper for the TreeGridRecord class
    /// </summary>
    public class TreeGridRecordVM : ModelWrapper<TreeGridRecord>
    {
        /// <summary>
        /// Holds the regex result of the most recent age check in Validate; it is reassigned on
        /// every pass through that check.
        /// </summary>
        private MatchCollection matches;

        /// <summary>
        /// Parent row used by the parameterless Validate to carry errors upward; it stays null on
        /// the root row, which ends the climb.
        /// </summary>
        public TreeGridRecordVM ParentRec { get; set; }

        /// <summary>
        /// Source of date parsing, length checks and external person lookups; most external checks
        /// in Validate run only when this is not null.
        /// </summary>
        public IExtDataAccess ExternalDataAccess { get; set; }

        /// <summary>
        /// Supplies the alternate ID handling mode read for code 20, and the current document whose
        /// subjects receive a participant's external person.
        /// </summary>
        public IExtDataService ExternalDataService { get; set; }

        public int NumSiblings { get; set; }

        /// <summary>
        /// Set by the parameterless Validate to show whether Errors holds any message for
        /// Column1Text through Column4Text respectively.
        /// </summary>
        public bool HasErrors1 { get; set; }
        public bool HasErrors2 { get; set; }
        public bool HasErrors3 { get; set; }
        public bool HasErrors4 { get; set; }

        public bool HIDDEN { get; set; }

        /// <summary>
        /// Validate editable fields.
        /// </summary>
        /// <param name="validationContext"></param>
        /// <returns></returns>
        public override IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            // Validate is an iterator, so none of its checks run, and no cell text is rewritten,
            // until the caller enumerates the results. Rules run in the order written, and a
            // caller that stops early skips the rest. msg carries the text returned by CheckText.
            string msg;

            // Event rows must name their type in Column1Text; null, empty or whitespace-only text
            // fails.
            if (RecType == ETreeRecordType.EventRec)
                if (string.IsNullOrWhiteSpace(Column1Text))
                    yield return (new ValidationResult("An event type designation is required", new string[] { "Column1Text" }));

            // Code 960 rows hold a file reference: a folder in Column2Text or Column3Text and a
            // file name in Column1Text.
            if (ExportTypeCode == 960)
            {
                string columnName, tempStr;

                // The folder comes from Column2Text when it holds text, otherwise from
                // Column3Text. Both columns are null-guarded here.
                if (string.IsNullOrWhiteSpace(Column2Text))
                {
                    columnName = "Column3Text";
                    tempStr = Column3Text ?? string.Empty;
                }
                else
                {
                    columnName = "Column2Text";
                    tempStr = Column2Text ?? string.Empty;
                }
                // For example, folder "C:\Media" and name "a.jpg" give "C:\Media\a.jpg". If both
                // parts are empty the result is empty, and a checked row then gets "File not found
                // ()".
                string pathStr = Path.Combine(tempStr, Column1Text ?? string.Empty);

                // Only checked rows are tested. A path starting with "http" in any letter case is
                // not looked up on disk.
                if (IsChecked && !pathStr.ToLower().StartsWith("http"))
                {
                    if (string.IsNullOrEmpty(pathStr) || !System.IO.File.Exists(pathStr))
                        yield return (new ValidationResult(string.Format("File not found ({0})", pathStr), new string[] { columnName }));
                }

                // The length adds the file name and folder without the separator Path.Combine
                // inserts. For example, a 200-character folder and a 61-character name give 261
                // and yield the warning, while 200 plus 60 gives exactly 260 and passes. The
                // warning is yielded the same way as the errors.
                if (IsChecked && ((Column1Text ?? string.Empty).Length + tempStr.Length > 260))
                    yield return (new ValidationResult(string.Format("Warning: File path exceeds 260 characters, which many programs do not support."), new string[] { columnName }));
            }

            if (ExportTypeCode == 10)
            {
                if (RecType == ETreeRecordType.Detail)
                {
                    // An event's participants row needs at least one child row, and a family's
                    // members row (DetailItem) needs at least two.
                    if (Children.Count == 0)
                        yield return (new ValidationResult("Events must have at least one participant.", new string[] { "Column2Text" }));
                }
                else if (RecType == ETreeRecordType.DetailItem)
                {
                    // Zero or one child fails here; two or more pass.
                    if (Children.Count < 2)
                        yield return (new ValidationResult("Families must have at least two members.", new string[] { "Column2Text" }));
                }
            }

            if (ExportTypeCode == 500)
            {
                int memberCount = 0;
                // Only family rows (EventTypeDetail) count their checked children. For any other
                // RecType the count stays 0, so a checked row always gets this message.
                if (RecType == ETreeRecordType.EventTypeDetail)
                {
                    foreach (TreeGridRecordVM vm in Children)
                        if (vm.IsChecked)
                            memberCount++;
                }
                // Unchecked rows are never reported. For example, a checked family row with three
                // children of which only one is checked gives memberCount 1 and fails.
                if (memberCount < 2 && IsChecked)
                    yield return (new ValidationResult("Families must have at least two members.", new string[] { "Column2Text" }));
            }

            // This second code-10 block checks role designations. A Detail row can receive both
            // the child-count message above and one of the principal messages below.
            if (ExportTypeCode == 10)
            {
                if (RecType == ETreeRecordType.Detail)
                {
                    // Counts grandchildren rather than children: each child is a group row, and
                    // its code-211 children are role entries. A role counts as primary when its
                    // Column2Text starts with an uppercase "T"; StartsWith here is case-sensitive.
                    int n = 0;
                    foreach (TreeGridRecordVM gr in Children)
                        foreach (TreeGridRecordVM ch in gr.Children)
                            if (ch.ExportTypeCode == 211)
                                if (!string.IsNullOrEmpty(ch.Column2Text) && ch.Column2Text.StartsWith("T"))
                                    n++;
                    // When principals are allowed, n must be between 1 and NumPrincipals. For
                    // example, NumPrincipals 2 with three "T" roles gives the too-many message,
                    // and with none it gives the none-designated message. When NumPrincipals is
                    // zero or negative, any primary designation is rejected.
                    if (NumPrincipals > 0)
                    {
                        if (n > NumPrincipals)
                            yield return (new ValidationResult("Too many primary participants.", new string[] { "Column2Text" }));
                        else if (n == 0)
                            yield return (new ValidationResult("No primary participants have been designated.", new string[] { "Column2Text" }));
                    }
                    else if (n > 0)
                        yield return (new ValidationResult("Invalid primary participant designation.", new string[] { "Column2Text" }));
                }
                else if (RecType == ETreeRecordType.DetailItem)
                {
                    // Counts code-11 children whose Column2Text is exactly "1". Three or more give
                    // the too-many-parents message; zero, one or two pass.
                    int n = 0;
                    foreach (TreeGridRecordVM ch in Children)
                        if (ch.ExportTypeCode == 11)
                            if (ch.Column2Text == "1")
                                n++;
                    if (n > 2)
                        yield return (new ValidationResult("Too many parents.", new string[] { "Column2Text" }));
                }
            }

            // The comparison is exact, so null, empty, " 1" or any text other than "1" or "2"
            // yields the message.
            if (ExportTypeCode == 11 && RecType == ETreeRecordType.EventWrapper)
            {
                if (Column2Text != "1" && Column2Text != "2")
                    yield return (new ValidationResult("Designate this person as either a Parent or Child.", new string[] { "Column2Text" }));
            }

            if (ExportTypeCode == 214)
            {
                // Spelled-out units are reduced to single letters before the pattern test. MONTH
                // is replaced before MO, so "MONTH" becomes "M" rather than "MNTH". DAY is
                // replaced before DY, and the trailing S of plurals is removed last.
                string testStr = (Column2Text ?? "").ToUpper();
                testStr = testStr.Replace("YEAR", "Y");
                testStr = testStr.Replace("YR", "Y");
                testStr = testStr.Replace("MONTH", "M");
                testStr = testStr.Replace("MO", "M");
                testStr = testStr.Replace("DAY", "D");
                testStr = testStr.Replace("DY", "D");
                testStr = testStr.Replace("S", "");
                // Worked trace: "12 years 3 mos" becomes "12 YEARS 3 MOS", then "12 YS 3 MOS",
                // then "12 YS 3 MS", then "12 Y 3 M", which matches. Because the pattern allows
                // zero characters, an empty or null Column2Text also matches and passes.
                matches = Regex.Matches(testStr, @"^[<>=0-9yYmMdD ]*$");
                if (matches.Count == 0)
                {
                    // Test for keywords
                    if (string.Compare(testStr, "CHILD", true) != 0 &&
                        string.Compare((Column2Text ?? "").Trim(), "STILLBORN", true) != 0 &&
                        string.Compare(testStr, "INFANT", true) != 0 )
                        yield return new ValidationResult("The age value must be in the format of ##y ##m ##d | CHILD | INFANT | STILLBORN", new string[] { "Column2Text" });
                }
            }

            // This condition chooses between two exclusive paths. When Column2 is editable,
            // changed and data access is present, only the code-101 date check runs. Otherwise the
            // Column3, Column4 and Column6 checks in the else branch are considered.
            if (Editable2 && Column2TextIsChanged && ExternalDataAccess != null)
            {
                if (ExportTypeCode == 101)
                {
                    // Null becomes empty before normalizing, so CheckDateText always receives a
                    // string.
                    string tempStr = Column2Text ?? string.Empty;
                    if (CheckDateText(ref tempStr, out bool formatApplied))
                    {
                        // Only a successful parse that produced different text writes back,
                        // leaving the cell in the normalized form. A rejected date leaves the cell
                        // as typed.
                        if (formatApplied)
                            Column2Text = tempStr;
                    }
                    else
                    {
                        yield return (new ValidationResult("Date is not formatted correctly or contains a spelling error.", new string[] { "Column2Text" }));
                    }
                    // The length check runs even after a failed date parse, on whatever text
                    // Column2Text now holds.
                    msg = CheckText(Column2Text, "Column2Text", ExportTypeCode);
                    if (!string.IsNullOrEmpty(msg))
                        yield return (new ValidationResult(msg, new string[] { "Column2Text" }));
                }
            }
            else
            {
                if (Editable3)
                {
                    // Code 20 is checked even when Column3 is unchanged, because its warnings
                    // compare the subject's ALTERNATEID with the external person's IDs rather than
                    // the cell text alone.
                    if (Column3TextIsChanged || ExportTypeCode == 20)
                    {
                        // Only Entry rows are checked here. Their Model is cast to
                        // PeopleGridModel, so an Entry row wrapping any other model type would
                        // throw InvalidCastException.
                        if (ExternalDataAccess != null && RecType == ETreeRecordType.Entry)
                        {
                            SUBJECTVM subj = ((PeopleGridModel)Model).SourceObject as SUBJECTVM;
                            string tempStr;
                            switch (ExportTypeCode)
                            {
                                // Codes 13 and 15 use the same parse, write-back and length
                                // sequence as the code-101 Column2 check. A null result is stored
                                // as empty.
                                case 13:
                                case 15:
                                    tempStr = Column3Text;
                                    if (CheckDateText(ref tempStr, out bool formatApplied))
                                    {
                                        if (formatApplied)
                                            Column3Text = tempStr ?? string.Empty;
                                    }
                                    else
                                        yield return (new ValidationResult("Date is not formatted correctly or contains a spelling error.", new string[] { "Column3Text" }));

                                    msg = CheckText(Column3Text, "Column3Text", ExportTypeCode);
                                    if (!string.IsNullOrEmpty(msg))
                                        yield return (new ValidationResult(msg, new string[] { "Column3Text" }));
                                    break;

                                case 903:
                                    // Nothing is reported when the subject has no external person
                                    // or that person has no surname. Otherwise, any
                                    // case-insensitive difference from Column3Text yields the
                                    // warning.
                                    if (subj.ExternalPerson != null)
                                    {
                                        if (!string.IsNullOrEmpty(subj.ExternalPerson.Surname) &&
                                            string.Compare(subj.ExternalPerson.Surname, Column3Text, true) != 0)
                                            yield return (new ValidationResult("Surname of the person selected is different." + Environment.NewLine +
                                                "Please double check your RIN entry.", new string[] { "Column3Text" }));
                                    }
                                    break;

                                // Empty input passes. Valid values are stored in uppercase and "U"
                                // is stored as "?". For example, "f" becomes "F", "u" becomes "?",
                                // and "Z" yields the error and leaves the cell as typed.
                                case 12:
                                    if (string.IsNullOrEmpty(Column3Text))
                                        break;
                                    string sexVal = Column3Text.ToUpper();
                                    if (sexVal != "M" && sexVal != "F" && sexVal != "?" && sexVal != "X")
                                    {
                                        if (sexVal == "U")
                                            sexVal = "?";
                                        else
                                        {
                                            yield return (new ValidationResult("Invalid sex entry. Requires (M, F, X, U or ?).", new string[] { "Column3Text" }));
                                            break;
                                        }
                                    }
                                    Column3Text = sexVal;
                                    break;

                                case 20:
                                    if (string.IsNullOrEmpty(Column3Text))
                                        break;
                                    // Each handling mode compares one kind of ID from the external
                                    // person with the subject's ALTERNATEID, ignoring case. It
                                    // warns when a non-empty existing ID would be replaced. None
                                    // checks nothing.
                                    switch (ExternalDataService.GetExportAltID())
                                    {
                                        case EAltIDHandling.None:
                                            break;

                                        case EAltIDHandling.export_primary_person_id:
                                            if (!string.IsNullOrEmpty(subj.ExternalPerson?.RefNo) &&
                                                string.Compare(subj.ExternalPerson.RefNo, subj.ALTERNATEID, true) != 0)
                                                yield return (new ValidationResult("The Alternate ID will overwrite the existing User ID/Reference No in the external file." + Environment.NewLine +
                                                    "Check Advanced Options for this export (right click menu).", new string[] { "Column3Text" }));
                                            break;

                                        case EAltIDHandling.export_primary_person_afn:
                                            if (!string.IsNullOrEmpty(subj.ExternalPerson?.AFN) &&
                                                string.Compare(subj.ExternalPerson.AFN, subj.ALTERNATEID, true) != 0)
                                                yield return (new ValidationResult("The Alternate ID will overwrite the existing AFN in the external file." + Environment.NewLine +
                                                    "Check Advanced Options for this export (right click menu).", new string[] { "Column3Text" }));
                                            break;

                                        case EAltIDHandling.export_primary_fstreeid:
                                            if (!string.IsNullOrEmpty(subj.ExternalPerson?.FSID) &&
                                                string.Compare(subj.ExternalPerson.FSID, subj.ALTERNATEID, true) != 0)
                                                yield return (new ValidationResult("The Alternate ID will overwrite the existing FS Family Tree ID in the external file." + Environment.NewLine +
                                                    "Check Advanced Options for this export (right click menu).", new string[] { "Column3Text" }));
                                            // A non-empty ALTERNATEID must be 7 or 8 characters
                                            // long; for example, 6 or 9 characters warn. One row
                                            // can receive both this warning and the overwrite
                                            // warning above.
                                            if (!string.IsNullOrEmpty(subj.ALTERNATEID))
                                            {
                                                if (subj.ALTERNATEID.Length < 7 || subj.ALTERNATEID.Length > 8)
                                                    yield return (new ValidationResult("The Alternate ID appears to be an invalid Family Search Family Tree ID format." + Environment.NewLine +
                                                        "Check Advanced Options for this export (right click menu).", new string[] { "Column3Text" }));
                                            }
                                            break;
                                    }
                                    break;

                                case 19:
                                    if (string.IsNullOrEmpty(Column3Text))
                                        break;
                                    // The same 7-to-8 length rule as code 20, applied to the cell
                                    // text itself.
                                    if (Column3Text.Length < 7 || Column3Text.Length > 8)
                                        yield return (new ValidationResult("Appears to be an invalid Family Search Family Tree ID format.", new string[] { "Column3Text" }));
                                    break;

                                default:
                                    // Any other code gets only the length check from
                                    // ExternalDataAccess.
                                    msg = CheckText(Column3Text, "Column3Text", ExportTypeCode);
                                    if (!string.IsNullOrEmpty(msg))
                                        yield return (new ValidationResult(msg, new string[] { "Column3Text" }));
                                    break;
                            }
                            // Ends enumeration, so the Column4 and Column6 checks below never run
                            // for an Entry row that reached the switch.
                            yield break;
                        }
                    }
                }

                // Column4 holds a RIN for Entity rows. An empty value passes with no checks.
                if (Editable4 && Column4TextIsChanged && ExternalDataAccess != null && RecType == ETreeRecordType.Entity)
                {
                    if (!string.IsNullOrEmpty(Column4Text))
                    {
                        // int.TryParse rejects letters and values outside the int range. For
                        // example, both "12a" and "99999999999" fail.
                        if (!int.TryParse(Column4Text, out _))
                            yield return (new ValidationResult("The RIN or record ID must be a number.", new string[] { "Column4Text" }));
                        else
                        {
                            // The duplicate check runs only when the static lookup service has
                            // been set.
                            if (PeopleGridModelService.LookupService != null)
                                if (PeopleGridModelService.LookupService.HasDuplicateRecID(this))
                                    yield return (new ValidationResult("RIN numbers can only apply to one person. Duplicates found.", new string[] { "Column4Text" }));

                            // A probe person keyed by LinkedID, with an empty UniqueID, is passed
                            // to GetExternalPersonByID. A false result yields the not-found
                            // message.
                            var tempPerson = new CPerson();
                            tempPerson.LinkedID = Column4Text;
                            tempPerson.UniqueID = "";
                            if (!ExternalDataAccess.GetExternalPersonByID(tempPerson))
                                yield return (new ValidationResult("The RIN or record ID specified was not found in the external file.", new string[] { "Column4Text" }));

                            // After the lookup, the probe is attached as the subject's
                            // ExternalPerson. The code-903 surname check later reads that
                            // property.
                            var subj = ((PeopleGridModel)Model).SourceObject as SUBJECTVM;
                            subj.ExternalPerson = tempPerson;
                        }
                    }
                }

                // Check fact participants.
                else if (Editable6 && Column6TextIsChanged && ExternalDataAccess != null && RecType == ETreeRecordType.EventWrapper)
                {
                    // For participant rows, the Model is cast to FamilyGridModel and its source to
                    // AssertedTargetModelVM. A null SUBJECT1ID becomes -1 for the subject search
                    // below.
                    long subjectID = ((AssertedTargetModelVM)((FamilyGridModel)Model).SourceObject).SUBJECT1ID ?? -1;
                    if (!string.IsNullOrEmpty(Column6Text))
                    {
                        // The participant RIN is parsed as a long, unlike the int parse used for
                        // Column4.
                        if (!long.TryParse(Column6Text, out long rin))
                            yield return (new ValidationResult("The RIN or record ID must be a number.", new string[] { "Column4Text" }));
                        else
                        {
                            var tempPerson = new CPerson();
                            tempPerson.LinkedID = Column6Text;
                            tempPerson.UniqueID = "";
                            if (!ExternalDataAccess.GetExternalPersonByID(tempPerson))
                                yield return (new ValidationResult("The RIN or record ID specified was not found in the external file.", new string[] { "Column4Text" }));

                            // The document subjects stay null when there is no
                            // ExternalDataService, and the probe person is then not attached to
                            // any subject.
                            ChangeTrackingCollection<DocumentSubjectModelVM> docSbjs = null;
                            if (ExternalDataService != null)
                                    docSbjs = ExternalDataService.GetCurrentDataService().GetCurrentDocument().DocSubjects;

                            if (docSbjs != null)
                            {
                                // Only the first subject whose SUBJECTID equals subjectID receives
                                // the probe person; the loop stops there.
                                foreach (DocumentSubjectModelVM ds in docSbjs)
                                {
                                    if (ds.Subject.SUBJECTID == subjectID)
                                    {
                                        ds.Subject.ExternalPerson = tempPerson;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Asks ExternalDataAccess.GetStoredDate to parse inputStr. A code of -1 means the text was
        /// rejected, and any other code means success. On success, the returned text replaces
        /// inputStr only when it differs under a case-sensitive compare, so a change in letter case
        /// alone counts as reformatting and sets formatApplied. Callers reach this only on paths
        /// where ExternalDataAccess is not null.
        /// </summary>
        private bool CheckDateText(ref string inputStr, out bool formatApplied)
        {
            bool result = false;
            formatApplied = false;
            string testStr = "";
            int code = 0;
            ExternalDataAccess.GetStoredDate(inputStr, ref code, ref testStr, 999, false);
            if (code != -1)
            {
                if (string.Compare(inputStr, testStr, false) != 0)
                {
                    inputStr = testStr;
                    formatApplied = true;
                }
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Delegates to ExternalDataAccess.TestStringLength. Validate treats a null or empty result
        /// as passing and any other text as the message to report.
        /// </summary>
        private string CheckText(string inputStr, string fieldLabel, int exportTypeCode)
        {
            return ExternalDataAccess.TestStringLength(inputStr, exportTypeCode, fieldLabel);
        }

        /// <summary>
        /// Copies each child's messages into this row's Errors under the same property name, adding
        /// the key when it is missing.
        /// </summary>
        private void AccumulateErrors(Dictionary<string, List<string>> ChildErrors)
        {
            foreach (KeyValuePair<string, List<string>> kvp in ChildErrors)
            {
                string ePropertyName = kvp.Key;

                // A null or empty list adds nothing, but the notifications below are still raised
                // for its key.
                if (kvp.Value != null && kvp.Value.Count > 0)
                {
                    if (!Errors.ContainsKey(ePropertyName))
                        Errors.Add(ePropertyName, new List<string>());
                    List<string> errList = Errors[ePropertyName];

                    foreach (string s in kvp.Value)
                    {
                        string msg = s;
                        // For example, "Date is not formatted correctly or contains a spelling
                        // error." becomes that text followed by " (See individual items below)". A
                        // message that already has the suffix, such as one merged from a
                        // grandchild, keeps a single copy of it.
                        if (!s.EndsWith("(See individual items below)"))
                            msg = s + " (See individual items below)";
                        // Duplicates are skipped, so validating the same child repeatedly does not
                        // pile up copies of a message.
                        if (!errList.Contains(msg))
                            errList.Add(msg);
                    }
                }
                // Raises the errors-changed notification, the property notification and its
                // IsChanged companion for every key, including keys whose list was empty.
                OnErrorsChanged(ePropertyName);
                RaisePropertyChanged(ePropertyName);
                RaisePropertyChanged(ePropertyName + "IsChanged");
            }
        }

        // This method calls the inherited base validate method and then checks to see
        // to see if any childeren have errors. If so, those errors are reported as well.
        public override void Validate()
        {
            // Runs before the merge, so the child messages are added to whatever the base
            // validation leaves in Errors.
            base.Validate();

            // Only direct children are read. A child's Errors already holds its own children's
            // messages, because each child's Validate ends by calling this method on its parent.
            foreach (TreeGridRecordVM ch in Children)
                AccumulateErrors(ch.Errors);

            // Each flag is true only when its key exists with at least one message. Column5Text
            // and Column6Text have no flag.
            HasErrors1 = Errors.ContainsKey("Column1Text") && Errors["Column1Text"].Count > 0;
            HasErrors2 = Errors.ContainsKey("Column2Text") && Errors["Column2Text"].Count > 0;
            HasErrors3 = Errors.ContainsKey("Column3Text") && Errors["Column3Text"].Count > 0;
            HasErrors4 = Errors.ContainsKey("Column4Text") && Errors["Column4Text"].Count > 0;
            // Each flag is notified separately, and IsValid is notified after all four are set.
            RaisePropertiesChanged(new string[] { nameof(HasErrors1) });
            RaisePropertiesChanged(new string[] { nameof(HasErrors2) });
            RaisePropertiesChanged(new string[] { nameof(HasErrors3) });
            RaisePropertiesChanged(new string[] { nameof(HasErrors4) });
            RaisePropertyChanged(nameof(IsValid));

            // Since this is a recursive call, make sure we don't go past the root element
            // and blow the stack.
            if (ParentRec != null)
                ParentRec.Validate();
        }

        /// <summary>
        /// Hands the model to ModelWrapper. ParentRec and both data services are left null here and
        /// must be set by the code that builds the tree.
        /// </summary>
        public TreeGridRecordVM(TreeGridRecord model) : base(model)
        {
        }

        /// <summary>
        /// Like every model-backed property below, it reads and writes through GetValue and
        /// SetValue under its own name. Each has an OriginalValue companion and an IsChanged
        /// companion that Validate reads.
        /// </summary>
        public int RowID
        {
            get { return GetValue<int>(nameof(RowID)); }
            set { SetValue(value, nameof(RowID)); }
        }

        public int RowIDOriginalValue => GetOriginalValue<int>(nameof(RowID));

        public bool RowIDIsChanged => GetIsChanged(nameof(RowID));

        public string Column1Text
        {
            get { return GetValue<string>(nameof(Column1Text)); }
            set { SetValue(value, nameof(Column1Text)); }
        }

        public string Column1TextOriginalValue => GetOriginalValue<string>(nameof(Column1Text));

        public bool Column1TextIsChanged => GetIsChanged(nameof(Column1Text));

        /// <summary>
        /// Column2Text is the target of most messages from Validate, including those for family and
        /// participant rules.
        /// </summary>
        public string Column2Text
        {
            get { return GetValue<string>(nameof(Column2Text)); }
            set { SetValue(value, nameof(Column2Text)); }
        }

        public string Column2TextOriginalValue => GetOriginalValue<string>(nameof(Column2Text));

        public bool Column2TextIsChanged => GetIsChanged(nameof(Column2Text));

        /// <summary>
        /// Column3Text is checked for Entry rows as a date, surname, sex, alternate ID or length,
        /// depending on ExportTypeCode.
        /// </summary>
        public string Column3Text
        {
            get { return GetValue<string>(nameof(Column3Text)); }
            set { SetValue(value, nameof(Column3Text)); }
        }

        public string Column3TextOriginalValue => GetOriginalValue<string>(nameof(Column3Text));

        public bool Column3TextIsChanged => GetIsChanged(nameof(Column3Text));

        /// <summary>
        /// Column4Text holds a RIN for Entity rows and must parse as an int.
        /// </summary>
        public string Column4Text
        {
            get { return GetValue<string>(nameof(Column4Text)); }
            set { SetValue(value, nameof(Column4Text)); }
        }

        public string Column4TextOriginalValue => GetOriginalValue<string>(nameof(Column4Text));

        public bool Column4TextIsChanged => GetIsChanged(nameof(Column4Text));

        public string Column5Text
        {
            get { return GetValue<string>(nameof(Column5Text)); }
            set { SetValue(value, nameof(Column5Text)); }
        }

        public string Column5TextOriginalValue => GetOriginalValue<string>(nameof(Column5Text));

        public bool Column5TextIsChanged => GetIsChanged(nameof(Column5Text));

        /// <summary>
        /// Column6Text holds a participant RIN for EventWrapper rows and is parsed as a long.
        /// </summary>
        public string Column6Text
        {
            get { return GetValue<string>(nameof(Column6Text)); }
            set { SetValue(value, nameof(Column6Text)); }
        }

        public string Column6TextOriginalValue => GetOriginalValue<string>(nameof(Column6Text));

        public bool Column6TextIsChanged => GetIsChanged(nameof(Column6Text));

        public bool IsForExport
        {
            get { return GetValue<bool>(nameof(IsForExport)); }
            set { SetValue(value, nameof(IsForExport)); }
        }

        public bool IsForExportOriginalValue => GetOriginalValue<bool>(nameof(IsForExport));

        public bool IsForExportIsChanged => GetIsChanged(nameof(IsForExport));

        public bool Editable1
        {
            get { return GetValue<bool>(nameof(Editable1)); }
            set { SetValue(value, nameof(Editable1)); }
        }

        public bool Editable1OriginalValue => GetOriginalValue<bool>(nameof(Editable1));

        public bool Editable1IsChanged => GetIsChanged(nameof(Editable1));

        /// <summary>
        /// Together with Column2TextIsChanged, this decides whether the Column2 date path or the
        /// Column3, Column4 and Column6 path is taken in Validate.
        /// </summary>
        public bool Editable2
        {
            get { return GetValue<bool>(nameof(Editable2)); }
            set { SetValue(value, nameof(Editable2)); }
        }

        public bool Editable2OriginalValue => GetOriginalValue<bool>(nameof(Editable2));

        public bool Editable2IsChanged => GetIsChanged(nameof(Editable2));

        public bool Editable3
        {
            get { return GetValue<bool>(nameof(Editable3)); }
            set { SetValue(value, nameof(Editable3)); }
        }

        public bool Editable3OriginalValue => GetOriginalValue<bool>(nameof(Editable3));

        public bool Editable3IsChanged => GetIsChanged(nameof(Editable3));

        public bool Editable4
        {
            get { return GetValue<bool>(nameof(Editable4)); }
            set { SetValue(value, nameof(Editable4)); }
        }

        public bool Editable4OriginalValue => GetOriginalValue<bool>(nameof(Editable4));

        public bool Editable4IsChanged => GetIsChanged(nameof(Editable4));

        public bool Editable5
        {
            get { return GetValue<bool>(nameof(Editable5)); }
            set { SetValue(value, nameof(Editable5)); }
        }

        public bool Editable5OriginalValue => GetOriginalValue<bool>(nameof(Editable5));

        public bool Editable5IsChanged => GetIsChanged(nameof(Editable5));

        public bool Editable6
        {
            get { return GetValue<bool>(nameof(Editable6)); }
            set { SetValue(value, nameof(Editable6)); }
        }

        public bool Editable6OriginalValue => GetOriginalValue<bool>(nameof(Editable6));

        public bool Editable6IsChanged => GetIsChanged(nameof(Editable6));

        public ETreeSourceType SourceType
        {
            get { return GetValue<ETreeSourceType>(nameof(SourceType)); }
            set { SetValue(value, nameof(SourceType)); }
        }

        public ETreeSourceType SourceTypeOriginalValue => GetOriginalValue<ETreeSourceType>(nameof(SourceType));

        public bool SourceTypeIsChanged => GetIsChanged(nameof(SourceType));

        public string Title
        {
            get { return GetValue<string>(nameof(Title)); }
            set { SetValue(value, nameof(Title)); }
        }

        public string TitleOriginalValue => GetOriginalValue<string>(nameof(Title));

        public bool TitleIsChanged => GetIsChanged(nameof(Title));

        /// <summary>
        /// Gates the file checks for code 960 and the family member check for code 500, and marks
        /// which children count as members.
        /// </summary>
        public bool IsChecked
        {
            get { return GetValue<bool>(nameof(IsChecked)); }
            set { SetValue(value, nameof(IsChecked)); }
        }

        public bool IsCheckedOriginalValue => GetOriginalValue<bool>(nameof(IsChecked));

        public bool IsCheckedIsChanged => GetIsChanged(nameof(IsChecked));

        /// <summary>
        /// Combined with ExportTypeCode to select which rules in Validate apply to the row.
        /// </summary>
        public ETreeRecordType RecType
        {
            get { return GetValue<ETreeRecordType>(nameof(RecType)); }
            set { SetValue(value, nameof(RecType)); }
        }

        public ETreeRecordType RecTypeOriginalValue => GetOriginalValue<ETreeRecordType>(nameof(RecType));

        public bool RecTypeIsChanged => GetIsChanged(nameof(RecType));

        public long SequenceNo
        {
            get { return GetValue<long>(nameof(SequenceNo)); }
            set { SetValue(value, nameof(SequenceNo)); }
        }

        public long SequenceNoOriginalValue => GetOriginalValue<long>(nameof(SequenceNo));

        public bool SequenceNoIsChanged => GetIsChanged(nameof(SequenceNo));

        public int Level
        {
            get { return GetValue<int>(nameof(Level)); }
            set { SetValue(value, nameof(Level)); }
        }

        public int LevelOriginalValue => GetOriginalValue<int>(nameof(Level));

        public bool LevelIsChanged => GetIsChanged(nameof(Level));

        /// <summary>
        /// The main selector for validation rules. A row whose code matches no branch gets only the
        /// Column4 and Column6 checks in Validate, and only when their conditions hold.
        /// </summary>
        public int ExportTypeCode
        {
            get { return GetValue<int>(nameof(ExportTypeCode)); }
            set { SetValue(value, nameof(ExportTypeCode)); }
        }

        public int ExportTypeCodeOriginalValue => GetOriginalValue<int>(nameof(ExportTypeCode));

        public bool ExportTypeCodeIsChanged => GetIsChanged(nameof(ExportTypeCode));

        public EInfoControlType ControlType
        {
            get { return GetValue<EInfoControlType>(nameof(ControlType)); }
            set { SetValue(value, nameof(ControlType)); }
        }

        public EInfoControlType ControlTypeOriginalValue => GetOriginalValue<EInfoControlType>(nameof(ControlType));

        public bool ControlTypeIsChanged => GetIsChanged(nameof(ControlType));

        public long TargetID
        {
            get { return GetValue<long>(nameof(TargetID)); }
            set { SetValue(value, nameof(TargetID)); }
        }

        public long TargetIDOriginalValue => GetOriginalValue<long>(nameof(TargetID));

        public bool TargetIDIsChanged => GetIsChanged(nameof(TargetID));

        public long SubjectID
        {
            get { return GetValue<long>(nameof(SubjectID)); }
            set { SetValue(value, nameof(SubjectID)); }
        }

        public long SubjectIDOriginalValue => GetOriginalValue<long>(nameof(SubjectID));

        public bool SubjectIDIsChanged => GetIsChanged(nameof(SubjectID));

        public long MediaID
        {
            get { return GetValue<long>(nameof(MediaID)); }
            set { SetValue(value, nameof(MediaID)); }
        }

        public long MediaIDOriginalValue => GetOriginalValue<long>(nameof(MediaID));

        public bool MediaIDIsChanged => GetIsChanged(nameof(MediaID));

        public long ItemType
        {
            get { return GetValue<long>(nameof(ItemType)); }
            set { SetValue(value, nameof(ItemType)); }
        }

        public long ItemTypeOriginalValue => GetOriginalValue<long>(nameof(ItemType));

        public bool ItemTypeIsChanged => GetIsChanged(nameof(ItemType));

        public bool Selectable
        {
            get { return GetValue<bool>(nameof(Selectable)); }
            set { SetValue(value, nameof(Selectable)); }
        }

        public bool SelectableOriginalValue => GetOriginalValue<bool>(nameof(Selectable));

        public bool SelectableIsChanged => GetIsChanged(nameof(Selectable));

        /// <summary>
        /// Upper bound for primary participants on Detail rows. A value of zero or less forbids any
        /// primary designation.
        /// </summary>
        public int NumPrincipals
        {
            get { return GetValue<int>(nameof(NumPrincipals)); }
            set { SetValue(value, nameof(NumPrincipals)); }
        }

        public int NumPrincipalsOriginalValue => GetOriginalValue<int>(nameof(NumPrincipals));

        public bool NumPrincipalsIsChanged => GetIsChanged(nameof(NumPrincipals));

        public int DocType
        {
            get { return GetValue<int>(nameof(DocType)); }
            set { SetValue(value, nameof(DocType)); }
        }

        public int DocTypeOriginalValue => GetOriginalValue<int>(nameof(DocType));

        public bool DocTypeIsChanged => GetIsChanged(nameof(DocType));

        public string ToolTip
        {
            get { return GetValue<string>(nameof(ToolTip)); }
            set { SetValue(value, nameof(ToolTip)); }
        }

        public string ToolTipOriginalValue => GetOriginalValue<string>(nameof(ToolTip));

        public bool ToolTipIsChanged => GetIsChanged(nameof(ToolTip));

        /// <summary>
        /// A nullable row number kept in the model. Validate climbs through the ParentRec
        /// reference, not through this value.
        /// </summary>
        public int? ParentRowID
        {
            get { return GetValue<int?>(nameof(ParentRowID)); }
            set { SetValue(value, nameof(ParentRowID)); }
        }

        public int? ParentRowIDOriginalValue => GetOriginalValue<int?>(nameof(ParentRowID));

        public bool ParentRowIDIsChanged => GetIsChanged(nameof(ParentRowID));

        public bool ActivePerson
        {
            get { return GetValue<bool>(nameof(ActivePerson)); }
            set { SetValue(value, nameof(ActivePerson)); }
        }

        public bool ActivePersonOriginalValue => GetOriginalValue<bool>(nameof(ActivePerson));

        public bool ActivePersonIsChanged => GetIsChanged(nameof(ActivePerson));

        public bool IsExisting
        {
            get { return GetValue<bool>(nameof(IsExisting)); }
            set { SetValue(value, nameof(IsExisting)); }
        }

        public bool IsExistingOriginalValue => GetOriginalValue<bool>(nameof(IsExisting));

        public bool IsExistingIsChanged => GetIsChanged(nameof(IsExisting));

        /// <summary>
        /// Child rows read by the family and participant rules and merged by AccumulateErrors. It
        /// is filled by InitializeCollectionProperties, which leaves each child's ParentRec unset.
        /// </summary>
        public ChangeTrackingCollection<TreeGridRecordVM> Children { get; set; }

        /// <summary>
        /// Handles initializing the properties that represent collections.
        /// </summary>
        /// <param name="model">
        /// The model to be wrapped.
        /// </param>
        protected override void InitializeCollectionProperties(TreeGridRecord model)
        {
            // A null child list is rejected with ArgumentException. An empty list is accepted and
            // gives an empty Children collection.
            if (model.Children == null)
            {
                throw new ArgumentException("Children cannot be null");
            }

            // Wraps each model child, in order, in a new TreeGridRecordVM. RegisterCollection then
            // pairs the wrapper collection with the model's list.
            this.Children = new ChangeTrackingCollection<TreeGridRecordVM>(model.Children.Select(e => new TreeGridRecordVM(e)));
            RegisterCollection(Children, model.Children);
        }
    }

}
