/*
 * Provides the report data source for source records. It offers the report designer a cached
 * record wrapper, a lazily built record list and a lookup list. BuildSourceModel builds an
 * RptRootSource from the data service's current source and template, loading and afterwards
 * clearing the source when none is current, and remembers the last record it built. The display
 * flags are set only by the second constructor. The parameterless one leaves them at their
 * defaults, with blank fields included, and uses a different template group code.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.DataAccess.ObjectBinding;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Fenvalix.ReportService {
	[HighlightedClass]
	[System.ComponentModel.DisplayName("Source Record Datasource")]
	public class SourceDataSource : BaseFenvalixDataSource	{
		/// <summary>
		/// Last source record bult by this data source. We cache it so multiple querries for the same record dont have to be rebuilt.
		/// </summary>
		public RptRootSource LastBuiltRecord { get; set; }

		private bool showInfoRecs;
		private bool showMediaLinks;
		private bool showTasks;
		private bool showExternalLinks;
		private bool includeBlankFields = true;

		private bool isCached;

        [HighlightedMember]
		[System.ComponentModel.DisplayName("Sources Records (Cached; Full Content)")]
		public SourceRecords GetCachedDetailRecords(long[] selectedRecords)
		{
			// The flag is set before the ids and this data source are handed to SourceRecords.
			isCached = true;

			return new SourceRecords(selectedRecords, this);
		}

        [HighlightedMember]
        [System.ComponentModel.DisplayName("Source Records")]
		public IEnumerable<RptRootSource> GetDetailRecords(long[] selectedRecords) {
			// A null id array yields nothing. Records are built one at a time as the sequence is
			// enumerated, and ids whose model is null are skipped.
			if (selectedRecords != null)
				foreach (long id in selectedRecords)
				{
					var rootSource = BuildSourceModel(id);

					if (rootSource != null)
						yield return rootSource;
				}
		}

        [HighlightedMember]
		[System.ComponentModel.DisplayName("Source Lookup List")]
		public IEnumerable<SourceListItemModel> GetLookupList() {
			ObservableCollection<SourceListItemModel> tmp = new ObservableCollection<SourceListItemModel>();

			// Without a ready data service the list is empty. When a current source exists, the
			// list holds only that source, shown as "id - label" with a null label printed as
			// empty. Otherwise the service's full source list is returned.
			if (_DataService != null && _DataService.FenvalixDBReady()) {
				SOURCEVM currSource = _DataService.GetCurrentSource();
				if (currSource != null)
					tmp.Add(new SourceListItemModel { SOURCEID = currSource.SOURCEID, SOURCETITLE = currSource.SOURCETITLE, SOURCELABEL = currSource.SOURCELABEL, REPOSITORYNAME = currSource.Repository.REPOSITORYNAME, SOURCEAUTHOR = "", DISPLAYNAME = $"{currSource.SOURCEID.ToString()} - {(currSource.SOURCELABEL ?? "").ToString()}" });
				else
					tmp = _DataService.GetReportSourceListItems(Constants.ALL_SOURCES, true);
			}

			return tmp;
		}
		public SourceDataSource() : base() {
			this.TemplateGroupCode = Constants.SOURCE_REC_REPORTS_GROUP;
			this.ReportDataSourceType = EReportDataSourceTypes.Source;
		}

		public SourceDataSource(bool showInfoRecs, bool showMedia, bool showTasks, bool showExtFileLinks, bool includeBlankFields) : base() {
			this.TemplateGroupCode = Constants.SOURCE_REPORTS_GROUP;
			this.ReportDataSourceType = EReportDataSourceTypes.Source;

			this.showInfoRecs = showInfoRecs;
			this.showMediaLinks = showMedia;
			this.showTasks = showTasks;
			this.showExternalLinks = showExtFileLinks;
			this.includeBlankFields = includeBlankFields;
			// Only this constructor registers the instance as the report service's current data
			// source.
			ReportService.Instance.CurrentDataSource = this;
		}

		public RptRootSource BuildSourceModel(long srcID)
		{
			// Only the most recent record is cached, so a repeated id is reused only when it
			// matches the last one built.
			if (this.LastBuiltRecord != null && srcID == this.LastBuiltRecord.SourceID)
				return this.LastBuiltRecord;

			SOURCEVM source = _DataService.GetCurrentSource();
			TEMPLATEVM template = _DataService.GetCurrentTemplate();
			bool tempSource = false;

			// When no source is current, the source is loaded by id and marked for clearing. When
			// a source is already current, it is used and srcID serves only for the cache check.
			if (source == null)
			{
				tempSource = true;
				source = _DataService.LoadCurrentSource(srcID);
			}

			if (source != null)
			{
				// A missing template code on the source becomes 0.
				template.TEMPLATECODE = source.SOURCETEMPLATECODE ?? 0;
				template.FieldSetModelVM = _DataService.GetCurrentSourceLayout();
			}

			RptRootSource root = new RptRootSource(source, template, showInfoRecs, showTasks, showExternalLinks, showMediaLinks, _SourceService, _DataService, _MediaService, includeBlankFields);

			// A source loaded here, and the template, are cleared only after RptRootSource has
			// been built from them, which restores the service's empty current state.
			if (tempSource)
			{
				_DataService.ClearCurrentSource();
				_DataService.ClearCurrentTemplate();
			}


			// The result is cached even when no source was found.
			LastBuiltRecord = root;

			return root;
		}
	}
}
