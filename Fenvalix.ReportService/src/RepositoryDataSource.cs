using System.Collections.Generic;
using System.Collections.ObjectModel;
using DevExpress.DataAccess.ObjectBinding;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using System.ComponentModel;

namespace Fenvalix.ReportService
{
  #region --- REPOSITORY RECORD DATASOURCE ---
  /// <summary>
  /// Data source for the "single record" report document, Repository Record.
  /// </summary>
  [DisplayName("Repository Record Datasource")]
  [HighlightedClass]
  public class RepositoryDataSource : BaseFenvalixDataSource
  {
    private bool includeBlankFields = true;
    private bool showMedia;
    private bool showSources;
    private bool showTasks;
    private bool showExternalLinks;
    /// <summary>
    /// Set by GetCachedDetailRecords and never cleared in the shown code.
    /// </summary>
    private bool isCached;

    public RepositoryDataSource ()
    {
      // Set the TEMPLATECODE property on the object for universal reference
      TemplateGroupCode = Constants.REPOS_REPORTS_GROUP;
      ReportDataSourceType = EReportDataSourceTypes.Repository;
      showMedia = false;
      showSources = false;
      showTasks = false;
      showExternalLinks = false;
    }

    [HighlightedMember]
    public RepositoryDataSource (bool showMedia, bool showSources, bool showTasks, bool showExtFileLinks, bool includeBlankFields)
    {
      // Set the TEMPLATECODE property on the object for universal reference
      TemplateGroupCode = Constants.REPOS_REPORTS_GROUP;
      ReportDataSourceType = EReportDataSourceTypes.Repository;
      this.showMedia = showMedia;
      this.showSources = showSources;
      this.showTasks = showTasks;
      this.showExternalLinks = showExtFileLinks;
      this.includeBlankFields = includeBlankFields;

      // Register current instance of this object as the CurrentDataSource item in the server object
      ReportService.Instance.CurrentDataSource = this;
    }

    /// <summary>
    /// One-record cache: only the most recent repository is kept, so repeated requests for the same
    /// id return the same object.
    /// </summary>
    public RptRootRepository LastBuiltRecord { get; set; }

    #region --- GETTER METHODS ---
    #region - GETR: REPORT RECORD SETS -
    [DisplayName("Repository Records (Cached; Full Content)")]
    [HighlightedMember]
    public RepositoryRecords GetCachedDetailRecords (long[] selectedRecords)
    {
      isCached = true;
      // The selected ids and this instance are handed to RepositoryRecords; no records are built
      // here.
      return new RepositoryRecords(selectedRecords, this);
    }

    [DisplayName("Repository Record")]
    [HighlightedMember]
    public IEnumerable<RptRootRepository> GetDetailRecords (long[] selectedRecords)
    {
      // A null or empty array yields nothing; ids that build to null are skipped.
      if (selectedRecords != null)
      {
        foreach (long reposID in selectedRecords)
        {
          RptRootRepository repo = BuildRepositoryModel (reposID);
          if(repo != null)
          {
            yield return repo;
          }
        }
      }
    }

    #endregion

    #region - GETR: LOOKUP DETAIL SOURCE -

    /// <remarks>
    /// Method used to populate the report selection drilldown grid. Returns the current repository
    /// if there is one, otherwise the repository grid list.
    /// </remarks>
    [DisplayName("Repository Lookup Listt")]
    [HighlightedMember]
    public IEnumerable<ReposListItemModel> GetLookupList ()
    {
      ObservableCollection<ReposListItemModel> masterList = new ObservableCollection<ReposListItemModel> ();

      if (_DataService != null && _DataService.FenvalixDBReady ())
      {
        REPOSITORYVM vm = _DataService.GetCurrentRepository ();

        if (vm != null)
        {
          masterList.Add (new ReposListItemModel ()
          {
            REPOSITORYID = vm.REPOSITORYID,
            REPOSITORYNAME = vm.REPOSITORYNAME,
            CITY = vm.CITY,
            COUNTRY = vm.COUNTRY,
            EMAIL = vm.EMAIL,
            HOMEPAGEURL = vm.HOMEPAGEURL,
            DISPLAYNAME = string.Format ("{0} - {1}", (vm.REPOSITORYID).ToString (), (vm.REPOSITORYNAME ?? "").ToString ())
          });
        }
        else
        {
          masterList = _DataService.GetRepositoryGridList();
          // Only a null list triggers the refresh; an empty list is returned as is.
          if (masterList == null)
          {
            _DataService.RefreshRepositoryGridList(EListControlTypes.Report);
            masterList = _DataService.GetRepositoryGridList();
          }
        }
      }

      return masterList;
    }

    #endregion
    #endregion

    #region --- POPULATING TO MODELS ---

    #region - BUILDER: REPOSITORY MODEL -
    /// <summary>
    /// Builds the report model for a single repository record, reusing the last built record
    /// if it is the same repository.
    /// </summary>
    /// <param name="reposID">REPOSITORYID</param>
    public RptRootRepository BuildRepositoryModel (long reposID)
    {
      // Returns the cached object without checking the show flags, so the flags of the first build
      // apply to later requests for the same id.
      if (LastBuiltRecord != null && reposID == LastBuiltRecord.REPOSITORYID)
      {
        return LastBuiltRecord;
      }

      // A repository that is already current is reused for every id not matching the cache, so
      // reposID is only used when nothing is current.
      REPOSITORYVM reposVM = _DataService.GetCurrentRepository ();

      // MODEL: Instantiate a new member of RptREPOS and populate it with a record in the REPOSITORY table:
      bool wasSet = false;

      if (reposVM == null)
      {
        wasSet = true;
        reposVM = _DataService.LoadCurrentRepository (reposID);
      }

      // Runs whether or not the load succeeded, so reposVM may be null here.
      RptRootRepository repos = new RptRootRepository (reposVM, showMedia, showSources, showTasks, showExternalLinks,
                                                       _DataService, _MediaService, includeBlankFields);

      if (wasSet == true)
      {
        // Clears only state this method set, leaving a repository the user already had open in
        // place.
        _DataService.ClearCurrentRepository ();
      }

      // The cache is updated even when the model was built from a current repository rather than
      // from reposID.
      LastBuiltRecord = repos;

      return repos;
    }

    #endregion
    #endregion
  }

  #endregion
}
