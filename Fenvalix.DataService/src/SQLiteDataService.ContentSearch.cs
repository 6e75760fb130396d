/*
 * Turns lookup and content entries from the SQLite data access layer into change-tracking
 * collections of view models for a list editor, and measures and merges how those entries are
 * used. SearchForContentList builds a pattern with % wildcards from the search mode, gathers
 * matches from every content and lookup source, and sorts them by text. The orphan and duplicate
 * searches reuse it with the pattern "%" and filter its results. GetUsageCount and
 * GetContentUsageList choose a data access query by the entry's TableType and the info type code,
 * to count or to list where the entry is used. GetCountAffectedRecords sums those counts over a
 * set of entries, and MergeTextItems passes a set's models, with the kept entry's text, to
 * MergeContentListItems according to the first entry's table type.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Fenvalix.DataService
{
  public partial class SQLiteDataService : IDataService
  {
    /// <summary>
    /// Each returned entry wraps one model from the data access call. A null result from that call
    /// gives null here, while an empty sequence gives an empty collection, so callers must check
    /// for both.
    /// </summary>
    public ChangeTrackingCollection<ListItemContentModelVM> GetCommonContentList(long infoTypeCode)
    {
      IEnumerable<ListItemContentModel> sourceList = _SQLiteDataAccess.GetCommonContentList(infoTypeCode);

      if (sourceList != null)
      {
        return new ChangeTrackingCollection<ListItemContentModelVM>(sourceList.Select(e => new ListItemContentModelVM(e)));
      }
      return null;
    }

    /// <summary>
    /// Same null and empty handling as GetCommonContentList, reading the details list for
    /// infoTypeCode.
    /// </summary>
    public ChangeTrackingCollection<ListItemContentModelVM> GetDetailsContentList(long infoTypeCode)
    {
      IEnumerable<ListItemContentModel> sourceList = _SQLiteDataAccess.GetDetailsContentList(infoTypeCode);

      if (sourceList != null)
      {
        return new ChangeTrackingCollection<ListItemContentModelVM>(sourceList.Select(e => new ListItemContentModelVM(e)));
      }
      return null;
    }

    /// <summary>
    /// Same null and empty handling as GetCommonContentList, but takes no info type code.
    /// </summary>
    public ChangeTrackingCollection<ListItemContentModelVM> GetSexContentList()
    {
      IEnumerable<ListItemContentModel> sourceList = _SQLiteDataAccess.GetSexContentList();

      if (sourceList != null)
      {
        return new ChangeTrackingCollection<ListItemContentModelVM>(sourceList.Select(e => new ListItemContentModelVM(e)));
      }
      return null;
    }

    /// <summary>
    /// origSearchText must not be null for Contains, StartsWith or EndsWith, because calling
    /// StartsWith or EndsWith on it would throw. If the database is not ready, the method returns
    /// an empty collection rather than null.
    /// </summary>
    public ChangeTrackingCollection<ListItemContentModelVM> SearchForContentList(string origSearchText, EListEditorSearchMode searchMode)
    {
      List<ListItemContentModel> sourceList = new List<ListItemContentModel>();
      // convert the text for the correct SQL wildcard symbols for the edit mode.
      string editSearchText = origSearchText;
      // When FenvalixDBReady is false, no data access call is made and sourceList stays empty.
      if (FenvalixDBReady())
      {
        switch (searchMode)
        {
          // A % is added only where one is missing, so "oak" becomes "%oak%" and "%oak" also
          // becomes "%oak%", never "%%oak%".
          case EListEditorSearchMode.Contains:
            if (!editSearchText.StartsWith("%"))
            {
              editSearchText = "%" + editSearchText;
            }

            if (!editSearchText.EndsWith("%"))
            {
              editSearchText = editSearchText + "%";
            }
            break;

          // "oak" becomes "oak%", matching text that begins with oak.
          case EListEditorSearchMode.StartsWith:
            if (!editSearchText.EndsWith("%"))
            {
              editSearchText = editSearchText + "%";
            }
            break;

          // "oak" becomes "%oak", matching text that ends with oak.
          case EListEditorSearchMode.EndsWith:
            if (!editSearchText.StartsWith("%"))
            {
              editSearchText = "%" + editSearchText;
            }
            break;

          // Exact passes the text through unchanged, so any % the user typed still acts as a
          // wildcard.
          case EListEditorSearchMode.Exact:
            break;
        }
        // The name codes 1 to 4 are the same codes GetUsageCount passes for FirstNames, LastNames,
        // MarriedNames and OtherNames. Each search call here must return a non-null sequence,
        // because List.AddRange throws on null.
        sourceList.AddRange(_SQLiteDataAccess.SearchNameContent(editSearchText, 1));
        sourceList.AddRange(_SQLiteDataAccess.SearchNameContent(editSearchText, 2));
        sourceList.AddRange(_SQLiteDataAccess.SearchNameContent(editSearchText, 3));
        sourceList.AddRange(_SQLiteDataAccess.SearchNameContent(editSearchText, 4));
        sourceList.AddRange(_SQLiteDataAccess.SearchCommonContent(editSearchText));
        sourceList.AddRange(_SQLiteDataAccess.SearchPlaceContent(editSearchText));
        sourceList.AddRange(_SQLiteDataAccess.SearchDetailsContent(editSearchText));
        sourceList.AddRange(_SQLiteDataAccess.SearchListValueContent(editSearchText));
        sourceList.AddRange(_SQLiteDataAccess.SearchEventTypeContent(editSearchText, 0, 0));
        sourceList.AddRange(_SQLiteDataAccess.SearchEventTypeContent(editSearchText, 1, 0));
        sourceList.AddRange(_SQLiteDataAccess.SearchRoleContent(editSearchText));
        sourceList.AddRange(_SQLiteDataAccess.SearchSourceContent(editSearchText));
        sourceList.AddRange(_SQLiteDataAccess.SearchMediaSubjectContent(editSearchText));
      }

      // OrderBy is stable, so entries with equal text keep the order of the calls above, with name
      // matches ahead of the other sources. Sorting uses the default string comparer.
      return new ChangeTrackingCollection<ListItemContentModelVM>(sourceList.OrderBy(o => o.Text).Select(e => new ListItemContentModelVM(e)));
    }

    /// <summary>
    /// The entries of the lookup lists that SearchForContentList covers (searched with "%", so
    /// every entry) that no record uses, that is whose GetUsageCount is 0. Values read from the
    /// content tables come from records, so only lookup entries are checked.
    /// </summary>
    public ChangeTrackingCollection<ListItemContentModelVM> SearchForOrphansList()
    {
      List<ListItemContentModel> sourceList = new List<ListItemContentModel>();
      // The "%" pattern passes through Exact mode unchanged and is the only search text used. The
      // loop therefore walks every entry returned, and each lookup entry costs one usage query
      // checked against its own InfoTypeCode.
      foreach (ListItemContentModelVM item in SearchForContentList("%", EListEditorSearchMode.Exact))
      {
        if (item.IsLookupTableType && GetUsageCount(item, item.InfoTypeCode) == 0)
        {
          // The model is wrapped again below, so the returned view models are new instances, not
          // the ones from the search.
          sourceList.Add(item.Model);
        }
      }
      return new ChangeTrackingCollection<ListItemContentModelVM>(sourceList.OrderBy(o => o.Text).Select(e => new ListItemContentModelVM(e)));
    }

    /// <summary>
    /// The entries whose text matches another entry's in the same list, ignoring case, as the list
    /// editor's own duplicates view groups them: "oak" and "OAK" of one field are both listed.
    /// </summary>
    public ChangeTrackingCollection<ListItemContentModelVM> SearchForDuplicatesList()
    {
      List<ListItemContentModel> sourceList = new List<ListItemContentModel>();
      // The key also holds InfoTypeCode and TableType, so "oak" under two info type codes, or in
      // two tables, forms two groups of one and is not listed. ToUpper uses the current culture,
      // and an entry with null Text would throw here.
      sourceList.AddRange(SearchForContentList("%", EListEditorSearchMode.Exact)
          .GroupBy(e => new { Name = e.Text.ToUpper(), e.InfoTypeCode, e.TableType })
          .Where(g => g.Count() > 1)
          .SelectMany(g => g)
          .Select(e => e.Model));
      // Sorting is by text only, so equal texts from different groups can end up side by side in
      // the result.
      return new ChangeTrackingCollection<ListItemContentModelVM>(sourceList.OrderBy(o => o.Text).Select(e => new ListItemContentModelVM(e)));
    }

    /// <summary>
    /// Returns 0 for Unknown, KeyWordsType, any table type not listed, and UserDetails with a code
    /// other than the four source ID codes. Counts for Documents, Sources, SrcDocument, DocDetails
    /// and MediaSubjects match the entry by its Text; the others match by its LookupID. The
    /// infoTypeCode parameter is used rather than the entry's own InfoTypeCode.
    /// </summary>
    public long GetUsageCount(ListItemContentModelVM contentModel, long infoTypeCode)
    {
      long usageCount = 0;
      switch (contentModel.TableType)
      {
        case EContentListTable.Documents:
          usageCount = GetDataAccess().GetDocContentCount(contentModel.Text, infoTypeCode);
          // For the sex code the total is both counts added together: 4 document uses plus 2
          // subject uses gives 6.
          if (infoTypeCode == Constants.SUBJ_DOC_SEX_INFOTYPECODE)
          {   // check as subject sex
            usageCount += GetDataAccess().GetSubjectSexCount(contentModel.Text);
          }
          break;
        case EContentListTable.FirstNames:
          usageCount = GetDataAccess().GetNameUsageCount(contentModel.LookupID, 1);
          break;
        case EContentListTable.LastNames:
          usageCount = GetDataAccess().GetNameUsageCount(contentModel.LookupID, 2);
          break;
        case EContentListTable.MarriedNames:
          usageCount = GetDataAccess().GetNameUsageCount(contentModel.LookupID, 3);
          break;
        case EContentListTable.OtherNames:
          usageCount = GetDataAccess().GetNameUsageCount(contentModel.LookupID, 4);
          break;
        case EContentListTable.ListValues:
          switch (infoTypeCode)
          {
            // The four source ID codes are counted by LookupID as a number. Every other list value
            // code passes LookupID as a string, so 17 becomes "17".
            case Constants.SOURCE_AUTHORID_INFOTYPECODE:
            case Constants.SOURCE_PUBLISHERID_INFOTYPECODE:
            case Constants.SOURCE_MEDIATYPEID_INFOTYPECODE:
            case Constants.SOURCE_WEBSITEOWNERID_INFOTYPECODE:
              usageCount = GetDataAccess().GetListIDUsageCount(infoTypeCode, contentModel.LookupID);
              break;
            default:
              usageCount = GetDataAccess().GetListValueUsageCount(infoTypeCode, contentModel.LookupID.ToString());
              break;
          }

          break;
        case EContentListTable.PlaceParts:
          usageCount = GetDataAccess().GetPlacePartUsageCount(contentModel.LookupID, infoTypeCode);
          break;
        case EContentListTable.Roles:
          usageCount = GetDataAccess().GetRolesUsageCount(contentModel.LookupID);
          break;
        case EContentListTable.EventsType:
          usageCount = GetDataAccess().GetEventTypesUsageCount(contentModel.LookupID);
          break;
        case EContentListTable.KeyWordsType:
          // currently we are not tracking usage for keywords.
          usageCount = 0;
          break;
        case EContentListTable.Sources:
          usageCount = GetDataAccess().GetSrcContentCount(contentModel.Text, infoTypeCode);
          break;
        case EContentListTable.SrcDocument:
          usageCount = GetDataAccess().GetDocContentCount(contentModel.Text, infoTypeCode);
          break;
        case EContentListTable.DocDetails:
          usageCount = GetDataAccess().GetDocContentCount(contentModel.Text, infoTypeCode);
          break;
        case EContentListTable.MediaSubjects:
          usageCount = GetDataAccess().GetDocMediaSubjCount(contentModel.Text);
          break;
        // Only the four source ID codes are counted here; any other code leaves usageCount at 0.
        case EContentListTable.UserDetails:
          switch (infoTypeCode)
          {
            case Constants.SOURCE_AUTHORID_INFOTYPECODE:
            case Constants.SOURCE_PUBLISHERID_INFOTYPECODE:
            case Constants.SOURCE_MEDIATYPEID_INFOTYPECODE:
            case Constants.SOURCE_WEBSITEOWNERID_INFOTYPECODE:
              usageCount = GetDataAccess().GetListIDUsageCount(infoTypeCode, contentModel.LookupID);
              break;
          }
          break;
        case EContentListTable.Unknown:
          break;
      }
      return usageCount;
    }

    /// <summary>
    /// Follows the same TableType and code branches as GetUsageCount, except that Documents has no
    /// subject-sex part. KeyWordsType yields null, while Unknown, unlisted table types and
    /// UserDetails with other codes yield the empty list created first, so callers must handle both
    /// null and empty.
    /// </summary>
    public List<ContentUsageModel> GetContentUsageList(ListItemContentModelVM contentModel, long infoTypeCode)
    {
      List<ContentUsageModel> usageList = new List<ContentUsageModel>();
      switch (contentModel.TableType)
      {
        case EContentListTable.Documents:
          usageList = GetDataAccess().GetDocContentUsage(contentModel.Text, infoTypeCode);
          break;
        case EContentListTable.FirstNames:
          usageList = GetDataAccess().GetNameContentUsage(contentModel.LookupID, 1);
          break;
        case EContentListTable.LastNames:
          usageList = GetDataAccess().GetNameContentUsage(contentModel.LookupID, 2);
          break;
        case EContentListTable.MarriedNames:
          usageList = GetDataAccess().GetNameContentUsage(contentModel.LookupID, 3);
          break;
        case EContentListTable.OtherNames:
          usageList = GetDataAccess().GetNameContentUsage(contentModel.LookupID, 4);
          break;
        case EContentListTable.ListValues:
          switch (infoTypeCode)
          {
            case Constants.SOURCE_AUTHORID_INFOTYPECODE:
            case Constants.SOURCE_PUBLISHERID_INFOTYPECODE:
            case Constants.SOURCE_MEDIATYPEID_INFOTYPECODE:
            case Constants.SOURCE_WEBSITEOWNERID_INFOTYPECODE:
              usageList = GetDataAccess().GetListIDContentUsage(infoTypeCode, contentModel.LookupID);
              break;
            default:
              usageList = GetDataAccess().GetListValueContentUsage(infoTypeCode, contentModel.LookupID.ToString());
              break;
          }
          break;
        case EContentListTable.PlaceParts:
          usageList = GetDataAccess().GetPlacePartUsage(contentModel.LookupID, infoTypeCode);
          break;
        case EContentListTable.Roles:
          usageList = GetDataAccess().GetRolesUsage(contentModel.LookupID);
          break;
        case EContentListTable.EventsType:
          usageList = GetDataAccess().GetEventTypesUsage(contentModel.LookupID);
          break;
        case EContentListTable.KeyWordsType:
          // currently we are not tracking usage for keywords.
          usageList = null;
          break;
        case EContentListTable.Sources:
          usageList = GetDataAccess().GetSrcContentUsage(contentModel.Text, infoTypeCode);
          break;
        case EContentListTable.SrcDocument:
          usageList = GetDataAccess().GetDocContentUsage(contentModel.Text, infoTypeCode);
          break;
        case EContentListTable.DocDetails:
          usageList = GetDataAccess().GetDocContentUsage(contentModel.Text, infoTypeCode);
          break;
        case EContentListTable.MediaSubjects:
          usageList = GetDataAccess().GetDocMediaSubjUsage(contentModel.Text);
          break;
        case EContentListTable.UserDetails:
          switch (infoTypeCode)
          {
            case Constants.SOURCE_AUTHORID_INFOTYPECODE:
            case Constants.SOURCE_PUBLISHERID_INFOTYPECODE:
            case Constants.SOURCE_MEDIATYPEID_INFOTYPECODE:
            case Constants.SOURCE_WEBSITEOWNERID_INFOTYPECODE:
              usageList = GetDataAccess().GetListIDContentUsage(infoTypeCode, contentModel.LookupID);
              break;
          }
          break;
      }
      return usageList;
    }

    /// <summary>
    /// Returns the data access result directly, with no wrapping or null handling.
    /// </summary>
    public List<InfoTypeUsageModel> GetTemplateList(long infoTypeCode)
    {
      return GetDataAccess().GetTemplateList(infoTypeCode);
    }

    /// <summary>
    /// Sums GetUsageCount for every item except skipItem, using the same infoTypeCode for all items
    /// rather than each item's own. For items used by 3 and 5 records, with the second as skipItem,
    /// the result is 3. An empty collection gives 0.
    /// </summary>
    public long GetCountAffectedRecords(ObservableCollection<ListItemContentModelVM> targetItems, ListItemContentModelVM skipItem, long infoTypeCode)
    {
      long count = 0;
      foreach (ListItemContentModelVM item in targetItems)
      {
        if (item != skipItem)
        {
          count += GetUsageCount(item, infoTypeCode);
        }
      }
      return count;
    }

    /// <summary>
    /// Only keyItem's Text is used, and the first item's TableType chooses the branch for the whole
    /// set, so all items should come from one table. An empty set does nothing.
    /// </summary>
    public void MergeTextItems(ObservableCollection<ListItemContentModelVM> mergeItemsVM, ListItemContentModelVM keyItem)
    {
      // now transfer all items to a list
      IList<ListItemContentModel> mergeItems = new List<ListItemContentModel>();
      foreach (ListItemContentModelVM itemVM in mergeItemsVM)
      {
        mergeItems.Add(itemVM.Model);
      }
      // now transfer over all items in the one list to the other

      if (mergeItems.Count > 0)
      {
        switch (mergeItems[0].TableType)
        {
          case EContentListTable.OtherNames:
          case EContentListTable.FirstNames:
          case EContentListTable.LastNames:
          case EContentListTable.MarriedNames:
            MergeContentListItems(mergeItems, keyItem.Text);
            break;
          case EContentListTable.ListValues:
          case EContentListTable.PlaceParts:
          case EContentListTable.Roles:
          case EContentListTable.EventsType:
          case EContentListTable.KeyWordsType:
            MergeContentListItems(mergeItems, keyItem.Text);
            break;
          case EContentListTable.Sources:
          case EContentListTable.SrcDocument:
          case EContentListTable.DocDetails:
            MergeContentListItems(mergeItems, keyItem.Text);
            break;
          case EContentListTable.MediaSubjects:
            MergeContentListItems(mergeItems, keyItem.Text);
            break;
          // Documents entries are merged only when the first item has the sex info type code; any
          // other document code does nothing.
          case EContentListTable.Documents:
            if (mergeItems[0].InfoTypeCode == Constants.SUBJ_DOC_SEX_INFOTYPECODE)
            {
              MergeContentListItems(mergeItems, keyItem.Text);
              // if this is the sex field.
            }
            break;
          case EContentListTable.UserDetails:
            // we are currently not allowing user to merge person controls

            break;
        }
      }

    }

    private void MergeNames(IEnumerable<ListItemContentModel> mergeItems, string keyText)
    {
      // we are currently doing the name merge directly on the test merge panel to allow
      // more customization and to avoid altering the content db for person names.
    }
  }
}
