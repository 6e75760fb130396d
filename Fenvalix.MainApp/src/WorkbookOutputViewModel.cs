/*
 * Builds the display title for a record's output from the current document and template whenever
 * Options is assigned. Setting Options with a Document base type runs BuildInfoRecTitle, stores
 * the result in Options.ReportTitle and mirrors it into RecordTitle; other record types leave both
 * untouched. The title is made of the chosen subject names, the year, and the template's short
 * label with its placeholders filled in.
 */
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using DevExpress.Xpf.Printing;
using DevExpress.Xpf.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows;


namespace Fenvalix.MainApp
{
    /// <summary>
    /// Provides data details for editor output of each document for display and Print/Pdf functions
    /// </summary>
    public class WorkbookOutputViewModel : FenvalixPanelViewModel
    {
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IConfigService _ConfigService;
        private RecordOutputOptions _Options;
        private string _recordTitle;
        public RecordOutputOptions Options
        {
            get { return _Options; }
            // value must not be null, since BaseRecordType is read from it right after it is
            // stored.
            set
            {
                _Options = value;
                switch (Options.BaseRecordType)
                {
                    case EEditorContext.Document:
                        Options.ReportTitle = BuildInfoRecTitle();
                        RecordTitle = _Options.ReportTitle;
                        break;
                    case EEditorContext.Source:
                        break;
                    case EEditorContext.Subject:
                        break;
                    case EEditorContext.Event:
                        break;
                    case EEditorContext.Report:
                        break;
                    case EEditorContext.Repository:
                        break;
                    case EEditorContext.Attach:
                        break;
                    default:
                        break;
                }
                RaisePropertyChanged("Options");
            }
        }
        public string RecordTitle
        {
            get { return _recordTitle; }
            set { _recordTitle = value; RaisePropertiesChanged(new string[] { "RecordTitle" }); }
        }

        public WorkbookOutputViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
        }

        /// <summary>
        /// Retrieve the header information for the current document (based on the template) if any exists.
        /// </summary>
        private string BuildInfoRecTitle()
        {
            DocumentDataModelVM rd = _DataService.GetCurrentDocument();
            TEMPLATEVM templVM = _DataService.GetCurrentTemplate();
            if (rd == null)
            { return string.Empty; }
            EVENTTYPELOOKUP evtType = _DataService.GetEventType(rd.EVENTTYPECODE.GetValueOrDefault());
            bool multiSubjs = templVM.ISMULTISUBJTYPE;
            int subjCount = rd.DocSubjects.Count;
            // When the event type is not found, 99 is used, which falls into the final branch
            // below, giving the first name plus " & others".
            int evtSubjNum = evtType?.NUMPRINCIPALS ?? 99;
            int selectCnt = 0;
            int subjNum = 0;
            string firstName = string.Empty;
            string secondName = string.Empty;
            string lt1Name = string.Empty;
            List<string> principalNames = new List<string>();
            Dictionary<string, int> nameCounts = new Dictionary<string, int>();
            StringBuilder titleString = new StringBuilder();
            // Each subject is selected if it is flagged principal, or every subject is selected
            // when the event type allows zero principals. The first two selected subjects give
            // firstName and secondName in last-first form, while principalNames and nameCounts
            // keep the raw ACTUALNAME1 so shared surnames can be detected.
            for (int i = 0; i < rd.DocSubjects.Count; i++)
            {
                subjNum++;
                if (string.IsNullOrEmpty(lt1Name))
                    lt1Name = TextUtils.BuildLastFirstName(rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME1,
                        rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME2, rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME3,
                        rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME4, (ESubjectType)rd.DocSubjects[i].Subject.SUBJECTTYPE);

                if (rd.DocSubjects[i].SUBJDOCLINK.ISPRINCIPALSUBJECT || evtSubjNum == 0) // principal only... 
                {
                    selectCnt++;
                    principalNames.Add(rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME1);
                    if (string.IsNullOrEmpty(firstName))
                    {
                        firstName = TextUtils.BuildLastFirstName(rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME1,
                            rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME2, rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME3,
                            rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME4, (ESubjectType)rd.DocSubjects[i].Subject.SUBJECTTYPE);
                    }
                    else if (string.IsNullOrEmpty(secondName))
                    {
                        secondName = TextUtils.BuildLastFirstName(rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME1,
                            rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME2, rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME3,
                            rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME4, (ESubjectType)rd.DocSubjects[i].Subject.SUBJECTTYPE);
                    }
                    if (nameCounts.ContainsKey(rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME1))
                    { nameCounts[rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME1]++; }
                    else
                    { nameCounts.Add(rd.DocSubjects[i].SUBJDOCLINK.ACTUALNAME1, 1); }
                }
            }
            // selected count based on business rule
            if (evtSubjNum == 0) // PrincipalSubjectFlag
            {
                titleString.Append(firstName);
                if (selectCnt > 1)
                { titleString.Append(" & others"); }
            }
            else
            {
                // With one principal expected: exactly one selection gives its formatted name;
                // several selections sharing one ACTUALNAME1 give that bare name; otherwise the
                // title stays empty. With two expected, exactly two give "first / second", e.g. "A
                // / B". Zero selections leave nameCounts empty, so the title is empty too.
                if (evtSubjNum == 1)
                {
                    if (selectCnt == 1)
                    {
                        titleString.Append(firstName);
                    }
                    else if (nameCounts.Count == 1)
                    {
                        titleString.Append(principalNames[0]);
                    }
                }
                else if (evtSubjNum == 2)
                {
                    if (selectCnt == 2)
                    {
                        titleString.Append(firstName);
                        titleString.Append(" / ");
                        titleString.Append(secondName);
                    }
                    else if (nameCounts.Count == 1)
                    {
                        titleString.Append(principalNames[0]);
                    }
                }
                else
                {
                    titleString.Append(firstName);
                    if (selectCnt > 1)
                    { titleString.Append(" & others"); }
                }
            }
            StringBuilder tempString = new StringBuilder();
            tempString.Append(titleString);
            // The ": " separator is only added when there is a name part, so a nameless title
            // starts with the year or label.
            if (titleString.Length > 0)
            { tempString.Append(": "); }
            if (!string.IsNullOrEmpty(rd.YEAR))
            {
                tempString.Append(rd.YEAR);
                tempString.Append(" ");
            }
            string subEvtValue = _DataService.GetListValue(rd.SUBEVENTID.GetValueOrDefault()).VALUE.ToString();
            // The label has "<subject" removed, "<event>" replaced by the event type name (removed
            // if that name is null) and "<subevt>" by the sub-event list value, then trimmed; e.g.
            // title "A / B", empty YEAR, label "<event> record", event "E" gives "A / B: E
            // record".
            string shtTemplLabel = templVM.SHORTLABEL;
            // else shortened title derived from template label using selections
            tempString.Append(shtTemplLabel
                .Replace("<subject", "").Replace("<event>", evtType?.EVENTTYPENAME).Replace("<subevt>", subEvtValue).Trim());
            return tempString.ToString();
        }
    }
}
