/*
 * Builds the parameter prompt and data binding for four record-based reports: repositories,
 * research objectives, research tasks and sources. Each method follows the same path: it creates a
 * multi-value "SelectedRecords" parameter whose pick list comes from a separate lookup
 * ObjectDataSource calling GetLookupList. It then points the caller's objDS at GetDetailRecords,
 * with the selected IDs as the method argument and boolean report parameters as constructor
 * arguments. After calling AddAdditionalParameters it lays out the parameter panel by collection
 * index. That index layout only works if parameters sit in the order the panel expects.
 */
using Fenvalix.DataAccess;
using Fenvalix.Models;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.XtraReports.Parameters;
using DevExpress.XtraReports.UI;
using System;
using System.Windows;
using Parameter = DevExpress.XtraReports.Parameters.Parameter;
using ObjectParameter = DevExpress.DataAccess.ObjectBinding.Parameter;

namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        /// <summary>
        /// Configures the repository report; objDS is supplied by the caller and is renamed and
        /// rebound here, so any earlier binding on it is replaced.
        /// </summary>
        private void SetupRepositoryReportParameters(XtraReport report, ObjectDataSource objDS)
        {
            // Multi-value long parameter holding the chosen repository IDs; it starts with no
            // selection, and other expressions refer to it by the name "SelectedRecords".
            Parameter reposParam = new Parameter()
            {
                Name = "SelectedRecords",
                Description = "Repositories:",
                AllowNull = false,
                Type = typeof(long),
                MultiValue = true,
                Visible = true,
                Enabled = true,
                Value = null
            };

            // Separate data source used only to fill the parameter's pick list, so the selectable
            // repositories are loaded independently of the report's detail data.
            ObjectDataSource reposLookupDS = new ObjectDataSource();
            reposLookupDS.Name = "RepositoryLookupList";
            reposLookupDS.DataSource = typeof(RepositoryDataSource);
            reposLookupDS.DataMember = "GetLookupList";
            // An empty ObjectConstructorInfo means RepositoryDataSource is created through its
            // parameterless constructor for the lookup.
            reposLookupDS.Constructor = new ObjectConstructorInfo();

            // Each lookup row offers its REPOSITORYID as the stored long value and shows
            // REPOSITORYNAME to the user.
            reposParam.ValueSourceSettings = new DynamicListLookUpSettings
            {
                DataSource = reposLookupDS,
                ValueMember = "REPOSITORYID",
                DisplayMember = "REPOSITORYNAME"
            };

            // Batches the objDS property and parameter changes until EndUpdate.
            objDS.BeginUpdate();

            #region Param Setup

            // Appended to the report's collection; the panel below reads it back as Parameters[0],
            // so no other parameter may precede it.
            report.Parameters.Add(reposParam);

            #endregion

            #region Object Data Source

            // The detail data comes from RepositoryDataSource.GetDetailRecords, whose argument
            // named "selectedRecords" receives the value below.
            objDS.Name = "RepositoryDS";
            objDS.DataSource = typeof(RepositoryDataSource);
            objDS.DataMember = "GetDetailRecords";

            // The expression "?SelectedRecords" is resolved against the report parameter at fill
            // time and passed as long[], so selecting IDs 3 and 7 calls GetDetailRecords with {3,
            // 7}.
            ObjectParameter ReposDataSourceParameter = new ObjectParameter("selectedRecords", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?SelectedRecords", typeof(long[])));
            objDS.Parameters.Add(ReposDataSourceParameter);

            // These expressions read boolean report parameters named Media, Sources, Tasks,
            // ExtLinks and IncludeBlankFields, which are not created in this method.
            ObjectParameter showMediaParameter = new ObjectParameter("showMedia", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?Media", typeof(bool)));
            ObjectParameter showAttachmentsParameter = new ObjectParameter("showSources", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?Sources", typeof(bool)));
            ObjectParameter showTasksParameter = new ObjectParameter("showTasks", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?Tasks", typeof(bool)));
            ObjectParameter showExtFileLinksParameter = new ObjectParameter("showExtFileLinks", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?ExtLinks", typeof(bool)));
            ObjectParameter includeBlankFieldsParameter = new ObjectParameter("includeBlankFields", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?IncludeBlankFields", typeof(bool)));

            // The five flags are bound as constructor arguments in this exact order, so the
            // instance is built with the flags before GetDetailRecords runs on it.
            objDS.Constructor = new ObjectConstructorInfo(showMediaParameter, showAttachmentsParameter, showTasksParameter, showExtFileLinksParameter, includeBlankFieldsParameter);

            objDS.EndUpdate();

            // Fills the detail data source once its binding is complete, then hands it to the
            // report as its data source.
            objDS.Fill();

            report.DataSource = objDS;

            // Loads the pick-list rows so the SelectedRecords prompt has choices.
            reposLookupDS.Fill();

            #endregion

            // Makes the viewer ask for parameter values before it builds the document.
            report.RequestParameters = true;

            // Must run before the panel layout, because the layout addresses the parameters it
            // adds by position.
            AddAdditionalParameters(report);

            // Panel groups refer to parameters by index, not name, so the order of
            // report.Parameters decides which control lands in which group.
            ParameterPanelFluentBuilder.Begin(report)
                 .AddGroupItem(g0 =>
                 {
                     // The record picker uses a vertical label, which places the caption above the
                     // multi-select list.
                     g0.WithTitle("Select Records to Include")
                         .AddParameterItem(report.Parameters[0], p0 => { p0.WithLabelOrientation(DevExpress.XtraReports.Parameters.Orientation.Vertical); });
                 })
                 .AddGroupItem(g1 =>
                 {
                     // Indices 1 to 4 go under additional details and index 5 under options, so
                     // six parameters in total must exist in that order.
                     g1.WithTitle("Select Additional Details")
                         .AddParameterItem(report.Parameters[1])
                         .AddParameterItem(report.Parameters[2])
                         .AddParameterItem(report.Parameters[3])
                         .AddParameterItem(report.Parameters[4]);
                 })
                .AddGroupItem(g2 =>
                 {
                     g2.WithTitle("Report Options")
                         .AddParameterItem(report.Parameters[5], p1 => { p1.WithLabelOrientation(DevExpress.XtraReports.Parameters.Orientation.Horizontal); });
                 })
                .End();
        }

        /// <summary>
        /// Same flow as the repository setup, but it uses ResearchObjectiveDataSource and takes
        /// three flags instead of five.
        /// </summary>
        private void SetupResearchObjReportParameters(XtraReport report, ObjectDataSource objDS)
        {
            Parameter objParam = new Parameter()
            {
                Name = "SelectedRecords",
                Description = "Research Objectives:",
                AllowNull = false,
                Type = typeof(long),
                MultiValue = true,
                Visible = true,
                Enabled = true,
                Value = null
            };

            // Lookup source for the objective picker, created through
            // ResearchObjectiveDataSource's parameterless constructor.
            ObjectDataSource objLookupDS = new ObjectDataSource();
            objLookupDS.Name = "ResearchObjectivesLookupList";
            objLookupDS.DataSource = typeof(ResearchObjectiveDataSource);
            objLookupDS.DataMember = "GetLookupList";
            objLookupDS.Constructor = new ObjectConstructorInfo();

            // The stored value is RESEARCHOBJECTIVEID and the displayed text is ObjectiveTitle.
            objParam.ValueSourceSettings = new DynamicListLookUpSettings
            {
                DataSource = objLookupDS,
                ValueMember = "RESEARCHOBJECTIVEID",
                DisplayMember = "ObjectiveTitle"
            };

            objDS.BeginUpdate();

            #region Param Setup

            report.Parameters.Add(objParam);

            #endregion

            #region Object Data Source

            objDS.Name = "ResearchObjectiveDS";
            objDS.DataSource = typeof(ResearchObjectiveDataSource);
            objDS.DataMember = "GetDetailRecords";

            // Binds the chosen objective IDs as long[] to GetDetailRecords' "selectedRecords"
            // argument.
            ObjectParameter objDataSourceParameter = new ObjectParameter("selectedRecords", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?SelectedRecords", typeof(long[])));
            objDS.Parameters.Add(objDataSourceParameter);

            // These flags read report parameters named Tasks, Targets and IncludeBlankFields.
            ObjectParameter showTasksParameter = new ObjectParameter("showTasks", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?Tasks", typeof(bool)));
            ObjectParameter showTargetsParameter = new ObjectParameter("showTargets", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?Targets", typeof(bool)));
            ObjectParameter includeBlankFieldsParameter = new ObjectParameter("includeBlankFields", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?IncludeBlankFields", typeof(bool)));

            // The three constructor arguments are showTasks, showTargets and includeBlankFields,
            // in that order.
            objDS.Constructor = new ObjectConstructorInfo(showTasksParameter, showTargetsParameter, includeBlankFieldsParameter);

            objDS.EndUpdate();

            objDS.Fill();

            report.DataSource = objDS;

            objLookupDS.Fill();

            #endregion

            // The report prompts for input, and AddAdditionalParameters must add its parameters
            // before the index-based layout runs.
            report.RequestParameters = true;

            AddAdditionalParameters(report);

            // The layout expects four parameters: picker at 0, details at 1 and 2, and the option
            // at 3.
            ParameterPanelFluentBuilder.Begin(report)
                 .AddGroupItem(g0 =>
                 {
                     g0.WithTitle("Select Records to Include")
                         .AddParameterItem(report.Parameters[0], p0 => { p0.WithLabelOrientation(DevExpress.XtraReports.Parameters.Orientation.Vertical); });
                 })
                 .AddGroupItem(g1 =>
                 {
                     g1.WithTitle("Select Additional Details")
                         .AddParameterItem(report.Parameters[1])
                         .AddParameterItem(report.Parameters[2]);
                 })
                .AddGroupItem(g2 =>
                 {
                     g2.WithTitle("Report Options")
                         .AddParameterItem(report.Parameters[3], p1 => { p1.WithLabelOrientation(DevExpress.XtraReports.Parameters.Orientation.Horizontal); });
                 })
                .End();
        }

        /// <summary>
        /// Research-task variant: it has one detail flag (InfoRecs) plus IncludeBlankFields, bound
        /// to ResearchTaskDataSource.
        /// </summary>
        private void SetupResearchTaskReportParameters(XtraReport report, ObjectDataSource objDS)
        {
            Parameter taskParam = new Parameter()
            {
                Name = "SelectedRecords",
                Description = "Research Tasks:",
                AllowNull = false,
                Type = typeof(long),
                MultiValue = true,
                Visible = true,
                Enabled = true,
                Value = null
            };

            // Task pick-list source; rows supply TASKID as the value and TaskTitle as the text.
            ObjectDataSource taskLookupDS = new ObjectDataSource();
            taskLookupDS.Name = "ResearchTasksLookupList";
            taskLookupDS.DataSource = typeof(ResearchTaskDataSource);
            taskLookupDS.DataMember = "GetLookupList";
            taskLookupDS.Constructor = new ObjectConstructorInfo();

            taskParam.ValueSourceSettings = new DynamicListLookUpSettings
            {
                DataSource = taskLookupDS,
                ValueMember = "TASKID",
                DisplayMember = "TaskTitle"
            };

            objDS.BeginUpdate();

            #region Param Setup

            report.Parameters.Add(taskParam);

            #endregion

            #region Object Data Source

            objDS.Name = "ResearchTaskDS";
            objDS.DataSource = typeof(ResearchTaskDataSource);
            objDS.DataMember = "GetDetailRecords";

            // Selected task IDs reach GetDetailRecords as a long[] through the "?SelectedRecords"
            // expression.
            ObjectParameter taskDataSourceParameter = new ObjectParameter("selectedRecords", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?SelectedRecords", typeof(long[])));
            objDS.Parameters.Add(taskDataSourceParameter);

            // Reads report parameters named InfoRecs and IncludeBlankFields.
            ObjectParameter showInfoParameter = new ObjectParameter("showInfoRecs", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?InfoRecs", typeof(bool)));
            ObjectParameter includeBlankFieldsParameter = new ObjectParameter("includeBlankFields", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?IncludeBlankFields", typeof(bool)));

            // Two constructor arguments in the order showInfoRecs, includeBlankFields.
            objDS.Constructor = new ObjectConstructorInfo(showInfoParameter, includeBlankFieldsParameter);

            objDS.EndUpdate();

            objDS.Fill();

            report.DataSource = objDS;

            taskLookupDS.Fill();

            #endregion

            report.RequestParameters = true;

            AddAdditionalParameters(report);

            ParameterPanelFluentBuilder.Begin(report)
                 .AddGroupItem(g0 =>
                 {
                     g0.WithTitle("Select Records to Include")
                         .AddParameterItem(report.Parameters[0], p0 => { p0.WithLabelOrientation(DevExpress.XtraReports.Parameters.Orientation.Vertical); });
                 })
                 .AddGroupItem(g1 =>
                 {
                     // Only Parameters[1] is a detail item here and Parameters[2] is the option,
                     // so three parameters are expected in total.
                     g1.WithTitle("Select Additional Details")
                         .AddParameterItem(report.Parameters[1]);
                 })
                .AddGroupItem(g2 =>
                 {
                     g2.WithTitle("Report Options")
                         .AddParameterItem(report.Parameters[2], p1 => { p1.WithLabelOrientation(DevExpress.XtraReports.Parameters.Orientation.Horizontal); });
                 })
                .End();
        }

        /// <summary>
        /// Source-record variant with five flags (InfoRecs, Media, Tasks, ExtLinks,
        /// IncludeBlankFields) bound to SourceDataSource.
        /// </summary>
        private void SetupSourceReportParameters(XtraReport report, ObjectDataSource objDS)
        {
            Parameter srcParam = new Parameter()
            {
                Name = "SelectedRecords",
                Description = "Source Records:",
                AllowNull = false,
                Type = typeof(long),
                MultiValue = true,
                Visible = true,
                Enabled = true,
                Value = null
            };

            ObjectDataSource srcLookupDS = new ObjectDataSource();
            srcLookupDS.Name = "SourcesLookupList";
            srcLookupDS.DataSource = typeof(SourceDataSource);
            srcLookupDS.DataMember = "GetLookupList";
            srcLookupDS.Constructor = new ObjectConstructorInfo();

            // Source rows supply SOURCEID as the value and DISPLAYNAME as the shown text.
            srcParam.ValueSourceSettings = new DynamicListLookUpSettings
            {
                DataSource = srcLookupDS,
                ValueMember = "SOURCEID",
                DisplayMember = "DISPLAYNAME"
            };

            objDS.BeginUpdate();

            #region Param Setup

            report.Parameters.Add(srcParam);

            #endregion

            #region Object Data Source

            // These parameters are created before objDS is renamed, but they only take effect when
            // attached to the constructor, so this ordering does not change the result.
            ObjectParameter showInfoParameter = new ObjectParameter("showInfoRecs", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?InfoRecs", typeof(bool)));
            ObjectParameter showMediaParameter = new ObjectParameter("showMedia", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?Media", typeof(bool)));
            ObjectParameter showTasksParameter = new ObjectParameter("showTasks", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?Tasks", typeof(bool)));
            ObjectParameter showExtFileLinksParameter = new ObjectParameter("showExtFileLinks", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?ExtLinks", typeof(bool)));
            ObjectParameter includeBlankFieldsParameter = new ObjectParameter("includeBlankFields", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?IncludeBlankFields", typeof(bool)));

            objDS.Name = "SourceDS";
            objDS.DataSource = typeof(SourceDataSource);
            objDS.DataMember = "GetDetailRecords";

            // Selected source IDs are passed as long[] to GetDetailRecords.
            ObjectParameter srcDataSourceParameter = new ObjectParameter("selectedRecords", typeof(DevExpress.DataAccess.Expression), new DevExpress.DataAccess.Expression("?SelectedRecords", typeof(long[])));
            objDS.Parameters.Add(srcDataSourceParameter);

            // Constructor order is showInfoRecs, showMedia, showTasks, showExtFileLinks,
            // includeBlankFields, which differs from the repository setup.
            objDS.Constructor = new ObjectConstructorInfo(showInfoParameter, showMediaParameter, showTasksParameter, showExtFileLinksParameter, includeBlankFieldsParameter);

            objDS.EndUpdate();

            // Fills the detail data with the finished binding, attaches it to the report, then
            // loads the source pick list.
            objDS.Fill();

            report.DataSource = objDS;

            srcLookupDS.Fill();

            #endregion

            report.RequestParameters = true;

            AddAdditionalParameters(report);

            ParameterPanelFluentBuilder.Begin(report)
                 .AddGroupItem(g0 =>
                 {
                     g0.WithTitle("Select Records to Include")
                         .AddParameterItem(report.Parameters[0], p0 => { p0.WithLabelOrientation(DevExpress.XtraReports.Parameters.Orientation.Vertical); });
                 })
                 .AddGroupItem(g1 =>
                 {
                     // As with repositories, the layout expects six parameters: the picker, four
                     // detail items at indices 1 to 4, and the option at index 5.
                     g1.WithTitle("Select Additional Details")
                         .AddParameterItem(report.Parameters[1])
                         .AddParameterItem(report.Parameters[2])
                         .AddParameterItem(report.Parameters[3])
                         .AddParameterItem(report.Parameters[4]);
                 })
                .AddGroupItem(g2 =>
                 {
                     g2.WithTitle("Report Options")
                         .AddParameterItem(report.Parameters[5], p1 => { p1.WithLabelOrientation(DevExpress.XtraReports.Parameters.Orientation.Horizontal); });
                 })
                .End();
        }
    }
}
