/*
 * Data-service methods for lookup lists, sync identifiers, orphan subjects, custom column settings
 * and the list-editor tree, mostly passing calls to the SQLite data-access layer or DataContentLib
 * and wrapping the rows in models or change-tracking view-model collections. SaveFenvalixLookup
 * dispatches on the runtime type name of a lookup entity and returns the key of the stored row,
 * reusing an existing row for media, researchers and sync files when one matches by name or path.
 * GetListTree builds a flat list of nodes whose ID and ParentID links form a tree: top-level
 * headers have ParentID 0 and IDs are handed out as the list's count plus one, so nodes must be
 * added in order. The helpers AddClass, AddEventFieldList and AddRoleFieldList keep that numbering
 * by reading the list's count just before each add.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows;
using EXTERNALSYNC = Fenvalix.Models.EXTERNALSYNC;
using EXTERNALSYNCFILE = Fenvalix.DataAccess.EXTERNALSYNCFILE;
using EVENTTYPELOOKUP = Fenvalix.Models.EVENTTYPELOOKUP;
using INFOCLASSLOOKUP = Fenvalix.DataAccess.INFOCLASSLOOKUP;
using LISTVALUELOOKUP = Fenvalix.Models.LISTVALUELOOKUP;
using MEDIA = Fenvalix.DataAccess.MEDIA;
using PLACEPART = Fenvalix.Models.PLACEPART;
using RESEARCHER = Fenvalix.DataAccess.RESEARCHER;
using ROLELOOKUP = Fenvalix.DataAccess.ROLELOOKUP;

namespace Fenvalix.DataService
{
  public partial class SQLiteDataService : IDataService
  {
    #region Fields, Data and Lists Services.

    public Models.AssertedTargetModel GetNewAssertedTargetModel(long? documentID, bool isTarget, long? parentID, EAssertionSubjType aType)
    {
      return DataContentLib.GetNewAssertedTargetModel(documentID, isTarget, parentID, aType);
    }

    /// <summary>
    /// Walks every sync row for the record. fsftid takes the first non-empty SYNCID4 in the order
    /// the rows come back, and uidlist merges all rows' UID lists through UIDUtils.CombineUIDLists.
    /// Both outputs stay empty when no rows are found.
    /// </summary>
    public void RebuildSyncIDs(ESyncType recordType, long fenvalixID, out string fsftid, out string uidlist)
    {
      // Both out parameters are set here so they hold a value even when the loop never runs.
      fsftid = string.Empty; uidlist = string.Empty;
      foreach (EXTERNALSYNC ext in GetDataAccess().GetSyncsByFenvalixID(recordType, fenvalixID))
      {
        // The empty check on fsftid keeps later rows from overwriting the first SYNCID4 found.
        if (string.IsNullOrEmpty(fsftid) && !String.IsNullOrEmpty(ext.SYNCID4))
        {
          fsftid = ext.SYNCID4;
        }
        uidlist = UIDUtils.CombineUIDLists(uidlist, ext.UIDLIST);
      }
    }

    public ObservableCollection<ExtFileListItemModel> GetReportExtFileListItems()
    {
      // Wraps the full external-links list in an observable collection for binding; the overload
      // below filters by record ID and class record type.
      List<ExtFileListItemModel> lstrcs = GetDataAccess().GetExternalLinksList();
      return new ObservableCollection<ExtFileListItemModel>(lstrcs);
    }

    public List<ExtFileListItemModel> GetReportExtFileListItems(long fenvalixID, long clzRecType)
    {
      return GetDataAccess().GetExternalLinksList(fenvalixID, clzRecType);
    }

    public ChangeTrackingCollection<DTMGridModelVM> GetDTMGridSync(ESyncType recType, long syncFileID, EFileInterfaceType fileType, bool isOtherFile = false)
    {
      // The titling option is read from the configuration on each call and passed to the grid
      // query as a flag, so a change to the option affects the next load.
      bool isEntrySeq = _configService.GetOptions().SourceTitlingMode == ESourceTitlingMode.EntrySequence;
      // Each row from the data-access query becomes one DTMGridModelVM in a change-tracking
      // collection.
      return new ChangeTrackingCollection<DTMGridModelVM>(
          from dr in _SQLiteDataAccess.GetDTMGridWithSync(recType, syncFileID, fileType, isOtherFile, isEntrySeq)
          select new DTMGridModelVM(dr)
      );
    }
    /// <summary>
    /// Copies every record of type T into a new list, so the caller can change that list without
    /// touching the source enumeration.
    /// </summary>
    public List<T> GetFenvalixEntitiesList<T>()
    {
      return new List<T>(_SQLiteDataAccess.GetAllRecords<T>());
    }

    /// <summary>
    /// Returns the paged enumeration from data access unchanged.
    /// </summary>
    public IEnumerable<T> GetFenvalixEntitiesPaged<T>(int pageNumber, int rowsPerPage)
    {
      return _SQLiteDataAccess.GetAllRecordsPaged<T>(pageNumber, rowsPerPage);
    }

    /// <summary>
    /// Chooses a save path from the full type name of T and returns the key of the stored or
    /// matched row. It returns null for any type name not listed.
    /// </summary>
    public long? SaveFenvalixLookup<T>(T extEntity)
    {
      long? newIndex = null;
      // The match is against the type's full name as a string, so a type whose full name differs
      // from a case label falls through to the default branch.
      switch (typeof(T).ToString())
      {
        case "Fenvalix.DataAccess.NAME1LOOKUP":
          NAME1LOOKUP ext1Entity = extEntity as NAME1LOOKUP;
          // The four name lookups differ only in the position (1 to 4) passed along with the text
          // and subject type; NameIndexIsChanging puts the result into newIndex through its ref
          // parameter.
          DataContentLib.NameIndexIsChanging(ext1Entity.NAMETEXT, ext1Entity.SUBJECTTYPE, 1, ref newIndex);
          return newIndex;
        case "Fenvalix.DataAccess.NAME2LOOKUP":
          NAME2LOOKUP ext2Entity = extEntity as NAME2LOOKUP;
          DataContentLib.NameIndexIsChanging(ext2Entity.NAMETEXT, ext2Entity.SUBJECTTYPE, 2, ref newIndex);
          return newIndex;
        case "Fenvalix.DataAccess.NAME3LOOKUP":
          NAME3LOOKUP ext3Entity = extEntity as NAME3LOOKUP;
          DataContentLib.NameIndexIsChanging(ext3Entity.NAMETEXT, ext3Entity.SUBJECTTYPE, 3, ref newIndex);
          return newIndex;
        case "Fenvalix.DataAccess.NAME4LOOKUP":
          NAME4LOOKUP ext4Entity = extEntity as NAME4LOOKUP;
          DataContentLib.NameIndexIsChanging(ext4Entity.NAMETEXT, ext4Entity.SUBJECTTYPE, 4, ref newIndex);
          return newIndex;
        case "Fenvalix.DataAccess.PLACEPART":
          PLACEPART pPartEntity = extEntity as PLACEPART;
          // A missing INFOTYPECODE is sent as 0.
          newIndex = DataContentLib.SavePlacePart(pPartEntity.PLACENAME, pPartEntity.INFOTYPECODE ?? 0);
          return newIndex;
        case "Fenvalix.DataAccess.EVENTTYPELOOKUP":
          EVENTTYPELOOKUP eventypeEntity = extEntity as EVENTTYPELOOKUP;
          newIndex = DataContentLib.SaveEventTypeByName(eventypeEntity.EVENTTYPENAME);
          return newIndex;
        case "Fenvalix.DataAccess.ROLELOOKUP":
          ROLELOOKUP roleEntity = extEntity as ROLELOOKUP;
          // STANDARD is stored as a number: 0 becomes false and any other value becomes true.
          newIndex = DataContentLib.SaveRole(roleEntity.ROLEDESCRIPTOR, roleEntity.INFOTYPECODE, roleEntity.STANDARD == 0 ? false : true);
          return newIndex;
        case "Fenvalix.DataAccess.LISTVALUELOOKUP":
          LISTVALUELOOKUP valueEntity = extEntity as LISTVALUELOOKUP;
          newIndex = DataContentLib.SaveListValue(valueEntity.VALUE, valueEntity.INFOTYPECODE ?? 0);
          return newIndex;
        case "Fenvalix.DataAccess.GROUPTYPELOOKUP":
          _dialogService.ShowInfoMessage("GROUPTYPELOOKUP needs to be implemented fully.", "Message for FENVALIX SUPPORT");
          return null;
        case "Fenvalix.DataAccess.MEDIA":
          MEDIA mediaEntity = extEntity as MEDIA;
          // Only the first match by file path is used. If one exists, its ID is returned and
          // nothing is inserted.
          MEDIA existingMedia = _SQLiteDataAccess.GetMediaByName(mediaEntity.FILEPATH, -99L).FirstOrDefault();
          if (existingMedia != null)
            newIndex = existingMedia.MEDIAID;
          else
            newIndex = _SQLiteDataAccess.InsertRecord(mediaEntity);
          return newIndex;
        case "Fenvalix.DataAccess.RESEARCHER":
          RESEARCHER researchEntity = extEntity as RESEARCHER;
          // A researcher with the same name is reused rather than inserted again.
          RESEARCHER existingResearcher = _SQLiteDataAccess.GetResearcherByName(researchEntity.NAME);
          if (existingResearcher != null)
            newIndex = existingResearcher.RESEARCHERID;
          else
            newIndex = _SQLiteDataAccess.InsertRecord(researchEntity);
          return newIndex;
        case "Fenvalix.DataAccess.EXTERNALSYNCFILE":
          EXTERNALSYNCFILE extSyncFileEntity = extEntity as EXTERNALSYNCFILE;
          // Sync files are matched by path, so saving the same path twice returns the first row's
          // ID.
          EXTERNALSYNCFILE existingSyncFile = _SQLiteDataAccess.GetSyncFileByName(extSyncFileEntity.SYNCFILEPATH);
          if (existingSyncFile != null)
            newIndex = existingSyncFile.SYNCFILEID;
          else
            newIndex = _SQLiteDataAccess.InsertRecord(extSyncFileEntity);
          return newIndex;
        case "Fenvalix.Models.EXTERNALSYNCFILE":
          // The model type is copied field by field into the data-access entity, because the
          // insert call takes that entity.
          Fenvalix.Models.EXTERNALSYNCFILE externalFileModel = extEntity as Fenvalix.Models.EXTERNALSYNCFILE;
          EXTERNALSYNCFILE extSyncFileEntity2 = new EXTERNALSYNCFILE()
          {
            CREATEDBYID = externalFileModel.CREATEDBYID,
            CREATEDDATE = externalFileModel.CREATEDDATE,
            SYNCFILEID = externalFileModel.SYNCFILEID,
            SYNCFILEPATH = externalFileModel.SYNCFILEPATH,
            SYNCFILETYPE = externalFileModel.SYNCFILETYPE,
            UPDATEDBYID = externalFileModel.UPDATEDBYID,
            UPDATEDDATE = externalFileModel.UPDATEDDATE
          };
          EXTERNALSYNCFILE existingSyncFile2 = _SQLiteDataAccess.GetSyncFileByName(externalFileModel.SYNCFILEPATH);
          if (existingSyncFile2 != null)
            newIndex = existingSyncFile2.SYNCFILEID;
          else
          {
            // Clearing the copied key makes the insert create a new row instead of keeping the ID
            // carried by the model.
            extSyncFileEntity2.SYNCFILEID = null; //null to create new record
            newIndex = _SQLiteDataAccess.InsertRecord(extSyncFileEntity2);
          }
          return newIndex;
        default:
          return null;
      }
    }

    public long AddFenvalixEntity<T>(T entity)
    {
      return _SQLiteDataAccess.InsertRecord(entity);
    }

    public void UpdateFenvalixEntity<T>(T entity)
    {
      _SQLiteDataAccess.UpdateRecord(entity);
    }

    public void DeleteFenvalixEntity<T>(long recID)
    {
      _SQLiteDataAccess.DeleteRecord<T>(recID);
    }

    public T GetFenvalixEntity<T>(long recID)
    {
      return _SQLiteDataAccess.GetRecord<T>(recID);
    }
    /// <summary>
    /// Builds a display name. For a person it gives "surname[ suffix], [title ]given": for example
    /// "Smith", "John", "Dr", "Jr" becomes "Smith Jr, Dr John". Any other subject type gets the
    /// surname alone.
    /// </summary>
    private string FormatName(string surname, string given, string title, string suffix, ESubjectType subjectType)
    {
      StringBuilder sb = new StringBuilder();

      sb.Append(surname);

      if (subjectType == ESubjectType.Person)
      {
        if (!string.IsNullOrEmpty(suffix))
          sb.Append(" " + suffix);

        // The comma is always added for a person, so a missing given name still leaves a trailing
        // ", " (for example "Smith, ").
        sb.Append(", ");

        if (!string.IsNullOrEmpty(title))
          sb.Append(title + " ");

        sb.Append(given);

        // When surname, suffix, title and given name are all empty, only ", " is built; trimming
        // it gives "," and the method returns an empty string instead.
        if (sb.ToString().Trim() == ",")
          return "";
      }

      return sb.ToString();
    }

    /// <summary>
    /// A subjectType of 0 asks for orphans of every type; any other value filters by that type. The
    /// result is sorted by the formatted name. It stays empty if the database isn't ready or if an
    /// error occurs.
    /// </summary>
    public List<OrphanSubjectModel> GetOrphanSubjects(int subjectType = 0)
    {
      List<OrphanSubjectModel> theList = new List<OrphanSubjectModel>();

      try
      {
        // When the database isn't ready, no query runs and the empty list is returned.
        if (FenvalixDBReady())
        {
          if (subjectType != 0)
          {
            theList = (from subj in _SQLiteDataAccess.GetOrphanSubjects(subjectType)
                       select new OrphanSubjectModel
                       {
                         SubjectId = subj.SUBJECTID,
                         Name = FormatName(subj.Name1, subj.Name2, subj.Name3, subj.Name4, ((ESubjectType)subj.SUBJECTTYPE)),
                         Category = ((ESubjectType)subj.SUBJECTTYPE).MemberName()
                       })
                            .OrderBy(subj => subj.Name)
                            .ToList();
          }
          else
          {
            theList = (from subj in _SQLiteDataAccess.GetOrphanSubjects()
                       select new OrphanSubjectModel
                       {
                         SubjectId = subj.SUBJECTID,
                         Name = FormatName(subj.Name1, subj.Name2, subj.Name3, subj.Name4, ((ESubjectType)subj.SUBJECTTYPE)),
                         Category = ((ESubjectType)subj.SUBJECTTYPE).MemberName()
                       })
                            .OrderBy(subj => subj.Name)
                            .ToList();
          }
        }
      }
      catch (Exception e)
      {
        // The exception is logged and shown to the user instead of being thrown, and theList is
        // still the empty list because the assignment never finished.
        LogUtil.LogException(e);
        DialogService().ShowExceptionMessage("Database error while retrieving Subject records.",
          "Contact Fenvalix support.",
          e.Message);
      }

      return theList;
    }

    public string GetCustomColumns(long id)
    {
      return DataContentLib.GetCustomColumns(id);
    }
    /// <summary>
    /// Looks up the template group by code and returns its default column string; the group
    /// returned by the lookup is used directly, without a null check.
    /// </summary>
    public string GetTemplateGroupDefaultColumns(long idCode)
    {
      var templList = _SQLiteDataAccess.GetTemplateGroupByCode(idCode);

      return templList.DEFAULTCOLUMNS;
    }

    /// <summary>
    /// Nothing is saved when the column string is null or the data-access object is missing. Each
    /// branch of the switch makes the same update call, with an empty string as the second
    /// argument.
    /// </summary>
    public void SaveCustomColumnSettings(string customColumns, long idCode)
    {
      if (customColumns == null || _SQLiteDataAccess == null)
        return;

      switch (idCode)
      {
        case Constants.EXTERNAL_LINKS_LIST:
          _SQLiteDataAccess.UpdateCustomColumnSettings(customColumns, "", idCode);
          break;
        case Constants.SUBJECT_EVENTS_LIST:
        case Constants.SUBJECT_FAMILY_LIST:
        case Constants.SUBJECT_GROUPS_LIST:
        case Constants.SUBJECT_TASKS_LIST:
          _SQLiteDataAccess.UpdateCustomColumnSettings(customColumns, "", idCode);
          break;
        default:
          _SQLiteDataAccess.UpdateCustomColumnSettings(customColumns, "", idCode);
          break;
      }
    }	

    /// <summary>
    /// Builds the list-editor tree from the information classes. Each class with fields gets a
    /// header node, and its fields follow as children. Two fixed branches, Event Types and Roles
    /// and Relationships, are appended at the end. With a template filter, only the first field for
    /// each info type code is kept.
    /// </summary>
    public List<ListEditorTreeModel> GetListTree(long? templateCodeFilter)
    {
      List<ListEditorTreeModel> lstTree = new List<ListEditorTreeModel>();
      IEnumerable<INFOCLASSLOOKUP> lstClass = GetDataAccess().GetClassLookups();

      // tmp holds the ID of the "Place fields" header once CLASSCODE_PLACESPARTS has been handled.
      // Until then it is 0.
      int tmp = 0;
      foreach (var classs in lstClass)
      {
        List<ListEditorTreeModel> lstr;
        if (!templateCodeFilter.HasValue)
          lstr = GetDataAccess().GetClassFieldTypes(classs.CLASSCODE).ToList();
        else
          lstr = GetDataAccess().GetClassFieldTypes(classs.CLASSCODE, templateCodeFilter).GroupBy(x => x.InfoTypeCode).Select(y => y.First()).ToList();

        // A class with no fields gets no header node.
        if (lstr != null && lstr.Count > 0)
        {
          // This equals the ID that AddClass is about to give the header, since both use the list
          // count plus one. The fields below therefore point at the header added in the switch.
          int lastParentID = lstTree.Count + 1;

          //Report's category group for these fields
          switch (classs.CLASSCODE)
          {
            case Constants.CLASSCODE_PLACESOLD:
              // Old-style place fields get no header of their own and are attached to the Place
              // fields header through tmp. For example, if PLACESPARTS found 10 nodes, its header
              // became ID 11 and tmp is 11, so these fields get ParentID 11. If PLACESPARTS hasn't
              // been seen yet, tmp is 0 and the fields become top-level nodes.
              lastParentID = tmp;
              break;

            case Constants.CLASSCODE_PERSINFO:
              AddClass(classs.CLASSCODE, "Personal Information (Names, General)", ref lstTree);
              break;

            case Constants.CLASSCODE_VITALS:
              AddClass(classs.CLASSCODE, "Birth / Marriage / Death fields", ref lstTree);
              break;

            case Constants.CLASSCODE_HEALTH:
              AddClass(classs.CLASSCODE, "Health fields", ref lstTree);
              break;

            case Constants.CLASSCODE_DATES:
              AddClass(classs.CLASSCODE, "Date fields", ref lstTree);
              break;

            case Constants.CLASSCODE_EDUCATION:
              AddClass(classs.CLASSCODE, "Education fields", ref lstTree);
              break;

            case Constants.CLASSCODE_RECORDINFO:
              AddClass(classs.CLASSCODE, "Information Record fields", ref lstTree);
              break;

            case Constants.CLASSCODE_FAMILY:
              AddClass(classs.CLASSCODE, "Family Information fields", ref lstTree);
              break;

            case Constants.CLASSCODE_SOURCECITEDETAILS:
              AddClass(classs.CLASSCODE, "Source citation details", ref lstTree);
              break;

            case Constants.CLASSCODE_PLACESUK:
              // Same sharing as the old-place class: these fields nest under the Place fields
              // header, or under the root while tmp is still 0.
              lastParentID = tmp;
              break;

            case Constants.CLASSCODE_GENERAL:
              AddClass(classs.CLASSCODE, "General fields", ref lstTree);
              break;

            case Constants.CLASSCODE_EARLYCENSUS:
              AddClass(classs.CLASSCODE, "Early Census fields", ref lstTree);
              break;

            case Constants.CLASSCODE_MILITARY:
              AddClass(classs.CLASSCODE, "Military fields", ref lstTree);
              break;

            case Constants.CLASSCODE_PLACESDETAILS:
              AddClass(classs.CLASSCODE, "Place-related details", ref lstTree);
              break;

            case Constants.CLASSCODE_CENSUSDETAILS:
              AddClass(classs.CLASSCODE, "Census related place/administration fields", ref lstTree);
              break;

            case Constants.CLASSCODE_PLACESPARTS:
              // Records the Place fields header's ID before AddClass adds it, so the later place
              // classes can attach their fields to it.
              tmp = lastParentID;
              AddClass(classs.CLASSCODE, "Place fields", ref lstTree);
              break;

            case Constants.CLASSCODE_PROPERTY:
              AddClass(classs.CLASSCODE, "Property related fields", ref lstTree);
              break;

            case Constants.CLASSCODE_MEDIA:
              AddClass(classs.CLASSCODE, "Media fields", ref lstTree);
              break;

            case Constants.CLASSCODE_BUSS_BUILDINGS:
              AddClass(classs.CLASSCODE, "Business, Real Estate, Ships, Artifacts", ref lstTree);
              break;

            case Constants.CLASSCODE_OCCUPATION:
              AddClass(classs.CLASSCODE, "Occupation / Employment fields", ref lstTree);
              break;

            case Constants.CLASSCODE_RELIGION:
              AddClass(classs.CLASSCODE, "Religion related fields", ref lstTree);
              break;

            case Constants.CLASSCODE_IMMIGRATION:
              AddClass(classs.CLASSCODE, "Immigration / Nationality", ref lstTree);
              break;

            case Constants.CLASSCODE_RESEARCH:
              AddClass(classs.CLASSCODE, "Research fields", ref lstTree);
              break;

            case Constants.CLASSCODE_SOURCECITEFIELDS:
              AddClass(classs.CLASSCODE, "Source citation fields", ref lstTree);
              break;

            default:
              return lstTree;
          }

          foreach (ListEditorTreeModel item in lstr)
          {
            switch (item.ListTableType)
            {
              // From lineage lists, only the four source author, publisher, media-type and
              // website-owner fields are added; other lineage fields are left out.
              case EContentListTable.LineageList:
                if (item.InfoTypeCode == Constants.SOURCE_AUTHORID_INFOTYPECODE || 
                    item.InfoTypeCode == Constants.SOURCE_PUBLISHERID_INFOTYPECODE ||
                    item.InfoTypeCode == Constants.SOURCE_MEDIATYPEID_INFOTYPECODE ||
                    item.InfoTypeCode == Constants.SOURCE_WEBSITEOWNERID_INFOTYPECODE)
                {
                  item.ID = lstTree.Count + 1;
                  item.ParentID = lastParentID;
                  lstTree.Add(item);
                }
                break;
              case EContentListTable.EventList:
                // Event-list fields are skipped here. Event types appear under their own branch
                // added after the loop.
                break;

              default:
                // Each field takes the next sequential ID and the current header as parent.
                item.ID = lstTree.Count + 1;
                item.ParentID = lastParentID;
                lstTree.Add(item);
                break;
            }
          }
        }
      }

      //Add Event Types
      int evntparentid = lstTree.Count + 1;
      // The Event Types header is top-level. Its ID is read before it is added, so the child nodes
      // can refer to it.
      lstTree.Add(new ListEditorTreeModel()
      {
        ID = evntparentid,
        ParentID = 0,
        Text = "Event Types",
        InfoTypeCode = 0,
        ClassTypeCode = 0,
        ListTableType = EContentListTable.DocumentList
      });
      // The event children are appended right after their header, which keeps the count-based IDs
      // in order.
      AddEventFieldList(evntparentid, ref lstTree);

      //Add The Role/Relationship Tree
      int roleparentid = lstTree.Count + 1;
      lstTree.Add(new ListEditorTreeModel()
      {
        ID = roleparentid,
        ParentID = 0,
        Text = "Roles and Relationships",
        InfoTypeCode = 0,
        ClassTypeCode = 0,
        ListTableType = EContentListTable.DocumentList
      });
      AddRoleFieldList(roleparentid, ref lstTree);

      return lstTree;
    }

    /// <summary>
    /// Adds a top-level header for a class, carrying the class code and no info type code. The list
    /// is changed in place, so the ref is not needed to add to it.
    /// </summary>
    private void AddClass(long classCode, string className, ref List<ListEditorTreeModel> listtree)
    {
      listtree.Add(new ListEditorTreeModel()
      {
        ID = listtree.Count + 1,
        ParentID = 0,
        Text = className,
        InfoTypeCode = 0,
        ClassTypeCode = classCode,
        ListTableType = EContentListTable.DocumentList
      });
    }

    /// <summary>
    /// Appends three RoleList children under parentID for role, relationship and relationship to
    /// informant. Each is told apart by its info type code and takes the next sequential ID.
    /// </summary>
    private void AddRoleFieldList(int parentID, ref List<ListEditorTreeModel> listtree)
    {
      listtree.Add(new ListEditorTreeModel()
      {
        ID = listtree.Count + 1,
        ParentID = parentID,
        Text = "Role",
        ListTableType = EContentListTable.RoleList,
        InfoTypeCode = Constants.SUBJ_DOC_ROLE_INFOTYPECODE
      });
      listtree.Add(new ListEditorTreeModel()
      {
        ID = listtree.Count + 1,
        ParentID = parentID,
        Text = "Relationship",
        ListTableType = EContentListTable.RoleList,
        InfoTypeCode = Constants.SUBJ_DOC_RELATION_INFOTYPECODE
      });
      listtree.Add(new ListEditorTreeModel()
      {
        ID = listtree.Count + 1,
        ParentID = parentID,
        Text = "Relationship to Informant (interview, correspondence)",
        ListTableType = EContentListTable.RoleList,
        InfoTypeCode = Constants.SUBJ_DOC_RELATIONTOINFORMANT_INFOTYPECODE
      });
    }
    /// <summary>
    /// Appends the event children under parentID. Built-in and user-defined event lists are both
    /// EventTypeList nodes, told apart only by InfoTypeCode 0 or 1. Sub-events are a NameList node
    /// keyed by the sub-event info type code.
    /// </summary>
    private void AddEventFieldList(int parentID, ref List<ListEditorTreeModel> listtree)
    {
      listtree.Add(new ListEditorTreeModel()
      {
        ID = listtree.Count + 1,
        ParentID = parentID,
        Text = "Built-In Events [Read only]",
        ListTableType = EContentListTable.EventTypeList,
        InfoTypeCode = 0,
      });
      listtree.Add(new ListEditorTreeModel()
      {
        ID = listtree.Count + 1,
        ParentID = parentID,
        Text = "User Defined Events",
        ListTableType = EContentListTable.EventTypeList,
        InfoTypeCode = 1,
      });
      listtree.Add(new ListEditorTreeModel()
      {
        ID = listtree.Count + 1,
        ParentID = parentID,
        Text = "User Defined Sub-Events",
        ListTableType = EContentListTable.NameList,
        InfoTypeCode = Constants.DOC_SUBEVENTID_INFOTYPECODE,
      });
    }

    #region Lists Data Services
    /// <summary>
    /// The subject type is cast to int and passed before the position, which is the order the
    /// data-access method takes its arguments in.
    /// </summary>
    public ChangeTrackingCollection<ListItemContentModelVM> GetNameContentList(int pos, ESubjectType subjType, long infotypecode)
    {
      return new ChangeTrackingCollection<ListItemContentModelVM>(
         from e in _SQLiteDataAccess.GetNameContentList((int)subjType, pos, infotypecode)
         select new ListItemContentModelVM(e)
      );
    }

    /// <summary>
    /// userDefined is passed through as given, and the second argument is fixed at 0.
    /// </summary>
    public ChangeTrackingCollection<ListItemContentModelVM> GetEventTypeList(int userDefined)
    {
      return new ChangeTrackingCollection<ListItemContentModelVM>(
         from e in _SQLiteDataAccess.GetEventTypeContentList(userDefined, 0)
         select new ListItemContentModelVM(e)
      );
    }

    public ChangeTrackingCollection<ListItemContentModelVM> GetRolesList(long infoTypeCode)
    {
      return new ChangeTrackingCollection<ListItemContentModelVM>(
         from e in _SQLiteDataAccess.GetRoleContentList(infoTypeCode)
         select new ListItemContentModelVM(e)
      );
    }

    public ChangeTrackingCollection<ListItemContentModelVM> GetPlacesList(long infoTypeCode)
    {
      return new ChangeTrackingCollection<ListItemContentModelVM>(
         from e in _SQLiteDataAccess.GetPlaceContentList(infoTypeCode)
         select new ListItemContentModelVM(e)
      );
    }

    /// <summary>
    /// The source title and source label codes read from the source content query. Every other code
    /// reads from the source field query.
    /// </summary>
    public ChangeTrackingCollection<ListItemContentModelVM> GetSourcesList(long infoTypeCode)
    {
      switch (infoTypeCode)
      {
        case Constants.SOURCE_TITLE_INFOTYPECODE:
          return new ChangeTrackingCollection<ListItemContentModelVM>(
             from e in _SQLiteDataAccess.GetSourceContentList(infoTypeCode)
             select new ListItemContentModelVM(e)
          );
        case Constants.SOURCE_LABEL_INFOTYPECODE:
          return new ChangeTrackingCollection<ListItemContentModelVM>(
             from e in _SQLiteDataAccess.GetSourceContentList(infoTypeCode)
             select new ListItemContentModelVM(e)
          );
        default:
          return new ChangeTrackingCollection<ListItemContentModelVM>(
             from e in _SQLiteDataAccess.GetSourceFieldList(infoTypeCode)
             select new ListItemContentModelVM(e)
          );
      }
    }
    public ChangeTrackingCollection<ListItemContentModelVM> GetListValueList(long infoTypeCode)
    {
      return new ChangeTrackingCollection<ListItemContentModelVM>(
         from e in _SQLiteDataAccess.GetListValueList(infoTypeCode)
         select new ListItemContentModelVM(e)
      );
    }

    /// <summary>
    /// Builds the list from the media-subject query. It returns null, not an empty collection, when
    /// that query returns null, so callers must check for null.
    /// </summary>
    public ChangeTrackingCollection<ListItemContentModelVM> GetDocumentContentList(long infoTypeCode)
    {
      var filtered = _SQLiteDataAccess.GetMediaSubjectContentList();

      if (filtered != null)
        return new ChangeTrackingCollection<ListItemContentModelVM>(
           from e in filtered
           select new ListItemContentModelVM(e)
        );

      return null;
    }
    #endregion
    #endregion
  }
}
