using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.Mvvm;
using DevExpress.XtraReports.UI;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.MainApp;
using Fenvalix.ReportService;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// Jobs that stand on the master database's starting rows, on a new file made by
    /// CreateNewDatabase: the standard reports of the reports screen, and the list editor's orphans
    /// and duplicates over its field tree.
    /// </summary>
    [Collection("DataAccess")]
    public class MasterContentTests : NewFileTests
    {
        readonly List<object> screens = new List<object>();

        public MasterContentTests() : base("fenvalix-content-", "family.clz") { }

        public override void Dispose()
        {
            foreach (object screen in screens) Messenger.Default.Unregister(screen);
            base.Dispose();
        }

        static object Call(object target, string method) =>
            target.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(target, null);

        /// <summary>
        /// A person made through the new-subject dialog, as SubjectJobTests makes one.
        /// </summary>
        long NewPerson(string surname, string given)
        {
            var dialog = new NewSubjectViewModel(service, dialogs, config);
            dialog.InitLists();
            dialog.SelectedSubjectType = (int)ESubjectType.Person;
            dialog.GetSubject();
            dialog.SubjectModel.Name1 = surname;
            dialog.SubjectModel.Name2 = given;
            dialog.SaveNewSubjectCommand.Execute(null);
            return dialog.SubjectModel.SUBJECTID;
        }

        /// <summary>
        /// The reports screen as a standard install shows it (it may design no report, so it has no
        /// New button): a report group's node, then its grid's list report run as the Generate Report
        /// command runs it. Selecting the node (SetContextMenuItems, the wait cursor) and the report
        /// request (MainViewModel.RunReportRequest: its cursor and the preview window) are WPF: the
        /// calls beneath them run in their order.
        /// </summary>
        IEnumerable<object> RunStandardListReport(ReportsViewModel screen, ReportService.ReportService reports, long reportsGroup)
        {
            var node = screen.ViewNavigation.Single(n => n.ItemID == reportsGroup);
            service.RefreshReportsList(EListControlTypes.Grid, node.ItemID);
            screen.GridItemsSet = service.GetReportGridList();
            screen.SelectedGridItem = screen.GridItemsSet.Single(r => r.ReportType == EReportTypes.Table);
            Assert.True(screen.SelectedGridItem.Standard);

            RunReportMessage request = null;
            Messenger.Default.Register<RunReportMessage>(this, m => request = m);
            Call(screen, "RunReportItem");
            Messenger.Default.Unregister<RunReportMessage>(this);
            var spec = new ReportDataSpecModel((long)request.ReportID, request.ForceAllRecords, request.ReportType, request.ReportTemplateGroup, request.ApplyFilter, request.SpecialTemplateGroup);
            spec.EnableSelections = request.EnableSelections;
            XtraReport report = reports.InitReportForDisplay(spec);
            return ((ObjectDataSource)report.DataSource).Cast<object>();
        }

        [Fact]
        public void StandardListReportsOfRepositoriesAndSubjectsListTheFilesRecords()
        {
            var data = service.GetDataAccess();
            data.InsertRecord(new Fenvalix.DataAccess.REPOSITORY { REPOSITORYNAME = "County Archive" });
            data.InsertRecord(new Fenvalix.DataAccess.REPOSITORY { REPOSITORYNAME = "State Library" });
            long john = NewPerson("Smith", "John");
            long mary = NewPerson("Jones", "Mary");
            var reports = new ReportService.ReportService(dialogs, config, media, service, new SourceService(dialogs, config, media, service));
            var screen = new ReportsViewModel(service, dialogs, config, media, reports);
            screens.Add(screen);
            Assert.False(screen.ShowNewButton);
            screen.GetNavData(false);

            var repositories = RunStandardListReport(screen, reports, Constants.REPOS_REPORTS_GROUP).Cast<ReposListItemModel>();
            Assert.Equal(new[] { "County Archive", "State Library" }, repositories.Select(r => r.REPOSITORYNAME).OrderBy(n => n));
            var subjects = RunStandardListReport(screen, reports, Constants.SUBJECT_REPORTS_GROUP).Cast<SubjListItemModel>();
            Assert.Equal(new[] { john, mary }, subjects.Select(s => s.SUBJECTID).OrderBy(id => id));
            Assert.Empty(dialogProxy.Calls);
        }

        /// <summary>
        /// The list editor's fields tree as its ALLTEMPLATES mode loads it (LoadTemplateTreeData), then
        /// the lists the Orphans and Duplicates buttons build. Its constructor sizes a column from
        /// WPF's Application.Current.MainWindow, so the editor is made without it and given the
        /// services the constructor keeps; the buttons' mode change also needs what the constructor
        /// makes, so the test calls the list builds beneath it.
        /// </summary>
        [Fact]
        public void ListEditorOrphansHoldAnUnusedPlaceAndDuplicatesTheSameNameInAnyCase()
        {
            var data = service.GetDataAccess();
            long[] places = new[] { "France", "Italy", "Paris", "PARIS" }
                .Select(n => data.InsertRecord(new Fenvalix.DataAccess.PLACEPART { PLACENAME = n, INFOTYPECODE = Constants.LOC_COUNTRY_INFOTYPECODE })).ToArray();
            data.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = (int)ESubjectType.Person, ADM0PLACEPARTID = places[0] });
            var editor = (ListEditorToolViewModel)FormatterServices.GetUninitializedObject(typeof(ListEditorToolViewModel));
            var flags = BindingFlags.NonPublic | BindingFlags.Instance;
            typeof(ListEditorToolViewModel).GetField("_DataService", flags).SetValue(editor, service);
            typeof(ListEditorToolViewModel).GetField("_DialogService", flags).SetValue(editor, dialogs);
            typeof(ListEditorToolViewModel).GetField("_ConfigService", flags).SetValue(editor, config);
            editor.LoadTemplateTreeData();

            Call(editor, "BuildOrphanContentList");
            var orphans = editor.ContentTextList.Where(c => c.InfoTypeCode == Constants.LOC_COUNTRY_INFOTYPECODE).Select(c => c.Text);
            Assert.Equal(new[] { "Italy", "PARIS", "Paris" }, orphans.OrderBy(n => n, StringComparer.Ordinal));
            Call(editor, "BuildDuplicateContentList");
            Assert.Equal(new[] { "PARIS", "Paris" }, editor.ContentTextList.Select(c => c.Text).OrderBy(n => n, StringComparer.Ordinal));
        }
    }
}
