using Fenvalix.Common;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Contract for analysis data: pivot datasets, drill-down lists, early census worksheets and
    /// extended family building, plus access to the other services it uses.
    /// </summary>
    public interface IAnalysisService
    {
        // get analysis dataset
        ObservableCollection<AnalysisPivotItemModel> GetAnalysisData(EAnalysisDataSourceTypes datasetType);

        // get data service
        IDataService GetDataService();

        // get media service
        IMediaService GetMediaService();

        // get source service
        ISourceService GetSourceService();

        // get dialog service
        IFenvalixDialogService GetDialogService();

        // get the config service
        IConfigService GetConfigService();

        // get subjects within a given level, indicating if just from Document, or family
        ObservableCollection<BaseListItemModel> GetDrillDownSubjects(BaseListItemModel parentItem, long? extFileID);

        // get events for participant list drill down
        ObservableCollection<BaseListItemModel> GetDrillDownEventsByDocument(BaseListItemModel document);

        // get family events child info
        ObservableCollection<BaseListItemModel> GetDrillDownFamiliesByDocument(BaseListItemModel document);

        // get drill down events or family items (children) by subject, including alternate names
        ObservableCollection<BaseListItemModel> GetDrillDownEventFamilyItemsBySubject(BaseListItemModel subjDoc, bool useAll);

        /////////////////////////////////////////////////////////
        //
        //   EARLY CENSUSES -- Field Service Support
        //
        /////////////////////////////////////////////////////////
        ObservableCollection<EarlyCensusObject> GetEarlyCensusesList(List<long> subjectIDs);
        /// <summary>
        /// Returns the heads of household for the given census record.
        /// </summary>
        ObservableCollection<EarlyCensusObject> GetCensusHeads(EarlyCensusObject eco);
        ObservableCollection<EarlyCensusObject> GetEarlyCensusInfoRecList(EarlyCensusObject eoc);
        List<CensusYearRange> GetFreeWhiteYearRanges();
        List<CensusYearRange> GetFreeColoredYearRanges();
        List<CensusYearRange> GetSlavesYearRanges();
        /// <summary>
        /// Outer key and inner key both index the column layout; the dictionary is filled by the
        /// Build methods below.
        /// </summary>
        Dictionary<long, Dictionary<long, CensusWorksheetCell>> GetCensusColLayout();
        /// <summary>
        /// Clears the stored layouts; call it before building again so old layouts do not mix with
        /// new ones.
        /// </summary>
        void ResetEarlyCensusLayouts();
        /// <summary>
        /// Builds layouts for the given censuses; results are read back through GetCensusColLayout.
        /// </summary>
        void BuildEarlyCensusLayouts(List<EarlyCensusObject> censuses);
        void BuildCensusColumnLayouts(EarlyCensusObject eco);


        /////////////////////////////////////////////////////////
        //
        //  FAMILY SUPPORT
        //
        /////////////////////////////////////////////////////////
        /// <summary>
        /// Build a given Subject's Extended Family structure
        /// </summary>
        ExtendedFamily BuildExtendedFamily(long SubjectID, string SubjName, bool inclExternal, bool inclAssociates, bool showAsHead);
    }
}
