using System;
using DevExpress.DataAccess;
using DevExpress.XtraReports.Parameters;
using DevExpress.XtraReports.UI;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.Common;
using DevExpress.DataAccess.ObjectBinding;
using Parameter = DevExpress.XtraReports.Parameters.Parameter;
using DataParameter = DevExpress.DataAccess.ObjectBinding.Parameter;

namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
        /// <summary>
        /// Builds the prompts and data binding for the external file report. Parameters[0] is the
        /// record picker added here, and Parameters[1] must come from AddAdditionalParameters,
        /// because the panel below addresses parameters by position.
        /// </summary>
        void SetupExternalFileReportParameters(DevExpress.XtraReports.UI.XtraReport report, ObjectDataSource objDS)
        {
            // Add the parameter to list records to include.
            var parameterRecordsToInclude = new Parameter
            {
                Name = "SelectedRecords",
                Description = "External Files:",
                AllowNull = false,
                Type = typeof(long),
                MultiValue = true,
                Visible = true,
                Enabled = true,
                Value = null,
            };

            // Create an object data source with constructor arguments and data member values
            // that need to generate the look-up list for records to include.
            ObjectDataSource objLookupDS = new ObjectDataSource
            {
                Name = "ExternalFilesLookupList",
                DataSource = typeof(ExternalFileDataSource),
                DataMember = "GetLookupList",
                Constructor = new ObjectConstructorInfo(),
            };

            // Create a dynamic list lookup settings for the parameter and set them as the value source settings for it.
            DynamicListLookUpSettings lookUpSettings = new DynamicListLookUpSettings { DataSource = objLookupDS, ValueMember = "SYNCFILEID", DisplayMember = "SYNCFILENAME" };
            // The picker offers values from the SYNCFILEID column and shows SYNCFILENAME, so the
            // selected values are IDs rather than names.
            parameterRecordsToInclude.ValueSourceSettings = lookUpSettings;

            // Add the report parameter.
            objDS.BeginUpdate();
            // This must be the first parameter added, since the panel layout refers to it as
            // Parameters[0].
            report.Parameters.Add(parameterRecordsToInclude);

            // Now that all the parameters are established, we can define the DataSource.
            objDS.Name = "ExternalFileDS";
            objDS.DataSource = typeof(ExternalFileDataSource);
            objDS.DataMember = "GetDetailRecords";
            // SelectedRecords is multi-value, so the expression yields an array of longs, not a
            // single long. The name after "?" must match the report parameter name exactly.
            var selectedRecords = new DataParameter("selectedRecords", typeof(Expression), new Expression("?SelectedRecords", typeof(long[])));
            objDS.Parameters.Add(selectedRecords);
            // The ?Links value is passed to the data source constructor rather than to
            // GetDetailRecords. A parameter with this name has to exist when the report runs, and
            // only AddAdditionalParameters can supply it here.
            var showLinks = new DataParameter("showLinks", typeof(Expression), new Expression("?Links", typeof(bool)));
            objDS.Constructor = new ObjectConstructorInfo(new DataParameter[] { showLinks });
            objDS.EndUpdate();
            // Filling happens inside the update pair's aftermath, once name, type, member,
            // parameters and constructor are all set.
            objDS.Fill();

            // Report data source
            report.DataSource = objDS;

            // After all parameters are added, it is necessary to fill the data source that will generate the lookup list.
            objLookupDS.Fill();

            // This makes the viewer show the parameter panel before the report is built.
            report.RequestParameters = true;

            // Everything added from here on comes after the records picker in Parameters, so its
            // indices start at 1.
            AddAdditionalParameters(report);

            // The groups pick parameters by index. Reordering or inserting any Parameters.Add call
            // shifts these positions and moves prompts into the wrong group.
            ParameterPanelFluentBuilder.Begin(report)
                .AddGroupItem(g0 => {
                    g0.WithTitle("Select Records to Include").AddParameterItem(report.Parameters[0], p0 => {
                        p0.WithLabelOrientation(Orientation.Vertical);
                    });
                })
                .AddGroupItem(g1 => {
                    g1.WithTitle("Select Additional Details")
                    .AddParameterItem(report.Parameters[1]);
                })
                .End();
        }

        /// <summary>
        /// Builds the prompts for the information record report. The order of the parameters
        /// matters: 0 records, 1 ImageSize and 2 SubjectDetailFormat are set here, 3 to 12 are
        /// expected from AddAdditionalParameters, and UseCachedStorage is added last.
        /// </summary>
        void SetupInfoRecReportParameters(DevExpress.XtraReports.UI.XtraReport report, ObjectDataSource objDS, bool cacheSupport)
        {
            // Add a parameter to list records to include.
            var parameterRecordsToInclude = new Parameter
            {
                Name = "SelectedRecords",
                Description = "Information Records:",
                AllowNull = false,
                Type = typeof(long),
                MultiValue = true,
                Visible = true,
                Enabled = true,
                Value = null,
            };

            // Create the parameter to control thumbnail image size.
            var parameterLargestSide = new Parameter
            {
                Name = "ImageSize",
                Description = "Thumbnail image size:",
                AllowNull = false,
                Type = typeof(int),
                MultiValue = false,
                Visible = true,
                Enabled = true,
                Value = 300,
            };

            // Define a static list of options for the parameter.
            StaticListLookUpSettings lookupThumbnailImages = new StaticListLookUpSettings();
            // A value of 0 labelled "None" is part of the list, so data code receiving
            // largestImageSide must accept 0.
            lookupThumbnailImages.LookUpValues.Add(new LookUpValue(0, "None"));
            lookupThumbnailImages.LookUpValues.Add(new LookUpValue(100, "Tiny"));
            lookupThumbnailImages.LookUpValues.Add(new LookUpValue(200, "Small"));
            // The default Value of 300 on ImageSize matches this "Medium" entry, so the dropdown
            // opens on Medium.
            lookupThumbnailImages.LookUpValues.Add(new LookUpValue(300, "Medium"));
            lookupThumbnailImages.LookUpValues.Add(new LookUpValue(400, "Large"));
            lookupThumbnailImages.LookUpValues.Add(new LookUpValue(500, "Huge"));
            parameterLargestSide.ValueSourceSettings = lookupThumbnailImages;

            // Create the parameter to control subject-detail format
            var parameterForm = new Parameter
            {
                Name = "SubjectDetailFormat",
                Description = "Subject-Detail Format:",
                AllowNull = false,
                Type = typeof(int),
                MultiValue = false,
                Visible = false,
                Enabled = true,
                Value = 0,
            };

            // SubjectDetailFormat is hidden, so these choices are only used through its default of
            // 0, "Form Style", unless code elsewhere changes the value.
            StaticListLookUpSettings lookupSubjectDetailFormat = new StaticListLookUpSettings();
            lookupSubjectDetailFormat.LookUpValues.Add(new LookUpValue(0, "Form Style"));
            lookupSubjectDetailFormat.LookUpValues.Add(new LookUpValue(1, "Table Style"));
            parameterForm.ValueSourceSettings = lookupSubjectDetailFormat;

            // Create the parameter to control whether we use cached storage or direct access
            var parameterUseCachedStorage = new Parameter(){
                Name = "UseCachedStorage",
                Description = "Use cached storage",
                AllowNull = false,
                Type = typeof(bool),
                MultiValue = false,
                Visible = false,
                Enabled = true,
                Value = false,
            };

            // Create an object data source with constructor arguments and data member values
            // that need to generate the look-up list for records to include.
            ObjectDataSource objLookupDS = new ObjectDataSource
            {
                Name = "InformationRecordsLookupList",
                DataSource = typeof(InformationRecordDataSource),
                DataMember = "GetLookupList",
                Constructor = new ObjectConstructorInfo(),
            };

            // Create a dynamic list lookup settings for the parameter and set them as the value source settings for it.
            DynamicListLookUpSettings lookUpSettings = new DynamicListLookUpSettings { DataSource = objLookupDS, ValueMember = "DOCUMENTID", DisplayMember = "DISPLAYNAME" };
            // Values are DOCUMENTID and the displayed text is DISPLAYNAME.
            parameterRecordsToInclude.ValueSourceSettings = lookUpSettings;

            // Add other report parameters.
            objDS.BeginUpdate();
            // These three adds fix positions 0, 1 and 2, which the panel uses: 0 is in the first
            // group and 1 is under Report Options. Index 2 is hidden and has no panel entry.
            report.Parameters.Add(parameterRecordsToInclude);
            report.Parameters.Add(parameterLargestSide);
            report.Parameters.Add(parameterForm);

            // Now that all the parameters are established, we can define the DataSource.
            objDS.Name = "InformationRecordDS";
            objDS.DataSource = typeof(InformationRecordDataSource);
            // If cache support is available, use the cached detail data set
            if (cacheSupport)
            {
                // The cached member and UseCachedStorage are switched together, so the flag
                // reported to the user matches the member that is actually called.
                objDS.DataMember = "GetCachedDetailRecords";
                parameterUseCachedStorage.Value = true;
            }
            else
            {
                // Without cache support, UseCachedStorage keeps its default of false.
                objDS.DataMember = "GetDetailRecords";
            }
            // The names on the left must match the parameter names of the GetDetailRecords or
            // GetCachedDetailRecords method. Both members therefore need the same three argument
            // names.
            var selectedRecords = new DataParameter("selectedRecords", typeof(Expression), new Expression("?SelectedRecords", typeof(long[])));
            var imageSize = new DataParameter("largestImageSide", typeof(Expression), new Expression("?ImageSize", typeof(int)));
            var subjDetailFormat = new DataParameter("subjDetailFormat", typeof(Expression), new Expression("?SubjectDetailFormat", typeof(int)));
            objDS.Parameters.Add(selectedRecords);
            objDS.Parameters.Add(imageSize);
            objDS.Parameters.Add(subjDetailFormat);
            // These ten flags go to the constructor in this order. Every ?Name they refer to must
            // be a report parameter, and none of them is created in this method.
            var showInfoRecSubjects = new DataParameter("showInfoRecSubjects", typeof(Expression), new Expression("?InfoRecSubjects", typeof(bool)));
            var showMedia = new DataParameter("showMedia", typeof(Expression), new Expression("?Media", typeof(bool)));
            var showEvents = new DataParameter("showEvents", typeof(Expression), new Expression("?Events", typeof(bool)));
            var showParticipants = new DataParameter("showParticipants", typeof(Expression), new Expression("?Participants", typeof(bool)));
            var showFamilies = new DataParameter("showFamilies", typeof(Expression), new Expression("?Families", typeof(bool)));
            var showFamilyMembers = new DataParameter("showFamilyMembers", typeof(Expression), new Expression("?Members", typeof(bool)));
            var showExtFileLinks = new DataParameter("showExtFileLinks", typeof(Expression), new Expression("?ExtLinks", typeof(bool)));
            var showTasks = new DataParameter("showTasks", typeof(Expression), new Expression("?Tasks", typeof(bool)));
            var includeBlankFields = new DataParameter("includeBlankFields", typeof(Expression), new Expression("?IncludeBlankFields", typeof(bool)));
            var combinePlaceFields = new DataParameter("combinePlaceFields", typeof(Expression), new Expression("?CombinePlaceFields", typeof(bool)));
            objDS.Constructor = new ObjectConstructorInfo(new DataParameter[] { showInfoRecSubjects, showMedia, showEvents, showParticipants, showFamilies, showFamilyMembers, showExtFileLinks, showTasks, includeBlankFields, combinePlaceFields });
            // EndUpdate closes the BeginUpdate above, so the data source changes are applied as
            // one batch.
            objDS.EndUpdate();
            objDS.Fill();

            // Report data source
            report.DataSource = objDS;

            // After all parameters are added, it is necessary to fill the data source that will generate the lookup list.
            objLookupDS.Fill();

            // The parameter panel is shown before rendering.
            report.RequestParameters = true;

            // The panel indices 3 to 12 count on this call adding its parameters right after the
            // three above.
            AddAdditionalParameters(report);

            // UseCachedStorage is added after AddAdditionalParameters so that it does not shift
            // indices 3 to 12. It is hidden and has no panel entry.
            report.Parameters.Add(parameterUseCachedStorage);

            ParameterPanelFluentBuilder.Begin(report)
                .AddGroupItem(g0 => {
                    // Parameters[0] is the record picker. Vertical labels give the multi-select
                    // list the full width.
                    g0.WithTitle("Select Records to Include").AddParameterItem(report.Parameters[0], p0 => {
                        p0.WithLabelOrientation(Orientation.Vertical);
                    });
                })
                .AddGroupItem(g1 => {
                    g1.WithTitle("Select Additional Details")
                    .AddParameterItem(report.Parameters[3])
                    .AddParameterItem(report.Parameters[4])
                    .AddParameterItem(report.Parameters[5])
                    .AddParameterItem(report.Parameters[6])
                    .AddParameterItem(report.Parameters[7])
                    .AddParameterItem(report.Parameters[8])
                    .AddParameterItem(report.Parameters[9])
                    .AddParameterItem(report.Parameters[10]);
                })
                .AddGroupItem(g2 => {
                    // Parameters[1] is ImageSize. Parameters[11] and [12] must come from
                    // AddAdditionalParameters.
                    g2.WithTitle("Report Options")
                    .AddParameterItem(report.Parameters[1], p1 => {
                        p1.WithLabelOrientation(Orientation.Horizontal);
                    })
                    .AddParameterItem(report.Parameters[11], p2 => {
                        p2.WithLabelOrientation(Orientation.Vertical);
                    })
                    .AddParameterItem(report.Parameters[12], p3 => {
                        p3.WithLabelOrientation(Orientation.Vertical);
                    });
                })
                .End();
        }

        /// <summary>
        /// Sets up list reports, which run without prompts. dsname chooses both the data source
        /// name and its type.
        /// </summary>
        void SetupListReportParameters(DevExpress.XtraReports.UI.XtraReport report, ObjectDataSource objDS, string dsname)
        {
            // Add a parameter to list records to include. As record IDs aren't meaningful to users, we make it invisible, but we need to bind it to the main datasource
            var parameterRecordsToInclude = new Parameter
            {
                Name = "SelectedRecords",
                Description = "Selected Records",
                AllowNull = false,
                Type = typeof(long),
                MultiValue = true,
                Visible = false,
                Enabled = true,
                Value = null,
            };

            // Create the parameter to control selection for subjects.
            var parameterFilterMode = new Parameter{
                Name = "FilterMode",
                Description = "Records to include:",
                AllowNull = false,
                Type = typeof(int),
                MultiValue = false,
                Visible = true,
                Enabled = true,
                Value = 0,
            };

            // The integer values 0, 1 and 2 are what GetRecordsList receives as filterMode, so the
            // order of this list and its numbers must stay in step with that method.
            StaticListLookUpSettings lookup = new StaticListLookUpSettings();
            lookup.LookUpValues.Add(new LookUpValue(0, "Selected Records"));
            lookup.LookUpValues.Add(new LookUpValue(1, "Records as Filtered"));
            lookup.LookUpValues.Add(new LookUpValue(2, "All Records"));
            parameterFilterMode.ValueSourceSettings = lookup;

            // Create an invisible parameter to control record template groups
            var parameterSubjectTypes = new Parameter
            {
                Name = "SpecialTemplateCode",
                Description = "Only use records from this template group",
                AllowNull = false,
                Type = typeof(long),
                MultiValue = false,
                Visible = false,
                Enabled = true,
                Value = 1
            };

            // Add other report parameters
            objDS.BeginUpdate();
            // Only FilterMode and SpecialTemplateCode become report parameters here. The
            // SelectedRecords object built above is not added to the report.
            report.Parameters.Add(parameterFilterMode);
            report.Parameters.Add(parameterSubjectTypes);

            // Now that all the parameters are established, we can define the DataSource.
            objDS.Name = dsname;
            // A dsname that matches none of these cases leaves objDS.DataSource as it was before
            // this call.
            switch(dsname){
                case "SubjectsDS":
                    objDS.DataSource = typeof(SubjectsListDataSource);
                    break;
                case "InformationRecordsDS":
                    objDS.DataSource = typeof(InfoRecListDataSource);
                    break;
                case "SourcesDS":
                    objDS.DataSource = typeof(SourcesListDataSource);
                    break;
                case "RepositoryRecordsDS":
                    objDS.DataSource = typeof(RepositoriesListDataSource);
                    break;
                case "ProjectsDS":
                    objDS.DataSource = typeof(ProjectsListDataSource);
                    break;
                case "ObjectivesDS":
                    objDS.DataSource = typeof(ResearchObjectivesListDataSource);
                    break;
                case "ResearchTasksDS":
                    objDS.DataSource = typeof(ResearchTasksListDataSource);
                    break;
                case "ExternalFilesDS":
                    objDS.DataSource = typeof(ExternalFilesListDataSource);
                    break;
            }
            // Every list type selected above is expected to have a GetRecordsList member that
            // takes filterMode and templateGroup.
            objDS.DataMember = "GetRecordsList";
            var filterMode = new DataParameter("filterMode", typeof(Expression), new Expression("?FilterMode", typeof(int)));
            // SpecialTemplateCode defaults to 1 and is hidden, so templateGroup receives 1 unless
            // the value is set elsewhere.
            var templateGroup = new DataParameter("templateGroup", typeof(Expression), new Expression("?SpecialTemplateCode", typeof(long)));
            objDS.Parameters.Add(filterMode);
            objDS.Parameters.Add(templateGroup);
            // List data sources are built with a parameterless constructor.
            objDS.Constructor = new ObjectConstructorInfo();
            objDS.EndUpdate();
            objDS.Fill();

            // Report data source
            report.DataSource = objDS;

            // No need to define a parameters panel, as we won't be prompting at runtime
            report.RequestParameters = false;
        }

        /// <summary>
        /// Builds the prompts for the project report. Position 0 is the picker, positions 1 to 3
        /// are expected from AddAdditionalParameters, and the panel uses those positions.
        /// </summary>
        void SetupProjectReportParameters(DevExpress.XtraReports.UI.XtraReport report, ObjectDataSource objDS)
        {
            // Add the parameter to list records to include.
            var parameterRecordsToInclude = new Parameter
            {
                Name = "SelectedRecords",
                Description = "Projects:",
                AllowNull = false,
                Type = typeof(long),
                MultiValue = true,
                Visible = true,
                Enabled = true,
                Value = null,
            };

            // Create an object data source with constructor arguments and data member values
            // that need to generate the look-up list for records to include.
            ObjectDataSource objLookupDS = new ObjectDataSource
            {
                Name = "ProjectsLookupList",
                DataSource = typeof(ProjectDataSource),
                DataMember = "GetLookupList",
                Constructor = new ObjectConstructorInfo(),
            };

            // Create a dynamic list lookup settings for the parameter and set them as the value source settings for it.
            DynamicListLookUpSettings lookUpSettings = new DynamicListLookUpSettings { DataSource = objLookupDS, ValueMember = "PROJECTID", DisplayMember = "ProjectTitle" };
            // The picker's values come from PROJECTID and the displayed text from ProjectTitle.
            parameterRecordsToInclude.ValueSourceSettings = lookUpSettings;

            // Add the report parameter.
            objDS.BeginUpdate();
            // This must be Parameters[0] for the panel layout below.
            report.Parameters.Add(parameterRecordsToInclude);

            // Now that all the parameters are established, we can define the DataSource.
            objDS.Name = "ProjectDS";
            objDS.DataSource = typeof(ProjectDataSource);
            objDS.DataMember = "GetDetailRecords";
            // The multi-value selection arrives as a long array.
            var selectedRecords = new DataParameter("selectedRecords", typeof(Expression), new Expression("?SelectedRecords", typeof(long[])));
            objDS.Parameters.Add(selectedRecords);
            var showObjectives = new DataParameter("showObjectives", typeof(Expression), new Expression("?Objectives", typeof(bool)));
            var showTasks = new DataParameter("showTasks", typeof(Expression), new Expression("?Tasks", typeof(bool)));
            var includeBlankFields = new DataParameter("includeBlankFields", typeof(Expression), new Expression("?IncludeBlankFields", typeof(bool)));
            // The ?Objectives, ?Tasks and ?IncludeBlankFields values must be parameters on the
            // report before it runs.
            objDS.Constructor = new ObjectConstructorInfo(new DataParameter[] { showObjectives, showTasks, includeBlankFields });
            objDS.EndUpdate();
            objDS.Fill();

            // Report data source
            report.DataSource = objDS;

            // After all parameters are added, it is necessary to
            // fill the data source that will generate the lookup list.
            objLookupDS.Fill();

            // The parameter panel is shown before rendering.
            report.RequestParameters = true;

            // This call must add the parameters the panel expects at indices 1, 2 and 3.
            AddAdditionalParameters(report);

            // Use a fluent builder to show the parameters organized by group.
            ParameterPanelFluentBuilder.Begin(report)
                .AddGroupItem(g0 => {
                    g0.WithTitle("Select Records to Include").AddParameterItem(report.Parameters[0], p0 => {
                        p0.WithLabelOrientation(Orientation.Vertical);
                    });
                })
                .AddGroupItem(g1 => {
                    // Parameters[1] and [2] are placed in the details group by position only.
                    g1.WithTitle("Select Additional Details")
                        .AddParameterItem(report.Parameters[1])
                        .AddParameterItem(report.Parameters[2]);
                })
                .AddGroupItem(g2 => {
                    // Parameters[3] appears alone under Report Options with a horizontal label.
                    g2.WithTitle("Report Options")
                    .AddParameterItem(report.Parameters[3], p1 => {
                        p1.WithLabelOrientation(Orientation.Horizontal);
                    });
                })
                .End();
        }
    }
}
