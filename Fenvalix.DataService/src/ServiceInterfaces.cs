/*
 * Declares the contracts of the data-service layer: services that build and edit TreeGridRecordVM
 * trees of events, families, people and sources, a template library, a news service, and a pair of
 * interfaces for moving records to and from an external file. IExtDataService hands out the
 * IExtDataAccess and IDataService instances it works with. IEventService, IFamilyService,
 * IPeopleService and ISourceService take an IExtDataAccess, and sometimes the IExtDataService,
 * when building trees for export. Their LoadExport members turn tree records back into CPerson,
 * CSource, CRepository, Family, MediaRecModel or DocumentEventModel objects.
 */
using System;
using DevExpress.XtraReports.UI;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Windows;
using System.Windows.Documents;
using System.Xml;

using Fenvalix;
using Fenvalix.DataAccess;
using Fenvalix.Common;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using System.Windows.Markup;
using System.Linq;
using DevExpress.Xpf.Grid;

using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using DevExpress.XtraPrinting;

namespace Fenvalix.DataService
    {
    /// <summary>
    /// Backed by int: Event is 0, and Family, with no explicit value, takes the next value, 1. Any
    /// stored or compared number depends on this order, so a member inserted before Family would
    /// change its value.
    /// </summary>
    public enum SrcSubjLinkType : int
        {
        Event = 0,
        Family
        }

	#region IEventService
	/// <summary>
	/// Event operations on tree records. Structure edits go through add, duplicate, remove and move
	/// methods, and cell edits go through UpdateATMvalue and UpdateATMSequence.
	/// </summary>
	public interface IEventService
        {
        Guid                GetGuid ();
        void                UpdateDocDataModelEvents (bool vitalOnly = false);
        /// <summary>
        /// Both parameters are optional, so a bare call passes forExport false and a null
        /// extDataAccess.
        /// </summary>
        ObservableCollection<TreeGridRecordVM>	GetDocEventTree (bool forExport = false, IExtDataAccess extDataAccess = null);
        void                FillSubjEventTree (bool forExport = false);
        DocumentEventModel	LoadExportEvent (TreeGridRecordVM treeDoc, CSyncExport cSyncExport);
        void                SetupIndexedEventTypeList ();
        ObservableCollection<IndexedNameListItem>	GetEventTypeList (bool resetList = false);
        void                AddNewEvent ();
        void                DuplicateEvent (TreeGridRecordVM dupEventRec);
        void                RemoveEvent (TreeGridRecordVM delEventRec);
        void                AddEventParticipant (AssertedTargetModelVM eventRec, long? subjectID);
        void                RemoveEventParticipant (TreeGridRecordVM delRec);
        void                CleanEvents ();
        bool                UpdateSubjectTitle (TreeGridRecordVM eventRec);
        string              GetSexDetail (DocumentSubjectModelVM docSubj);
        bool                GivenNamesDiffer (string nameActual, string nameSubject);
        /// <summary>
        /// Returns a string and also hands back four name parts. C# requires an out parameter to be
        /// assigned before a normal return, so callers may read all four afterwards.
        /// </summary>
        string              GetNameUsedDetail (DocumentSubjectModelVM docSubj, out string surname, out string givenname, out string prefix, out string suffix);
        void                UpdateATMvalue (EventGridModel egm, string value, int column);
        void                UpdateATMSequence (EventGridModel egm, long seqNo);
        /// <summary>
        /// Each move method has two overloads, one taking the collection to work on explicitly.
        /// Both report a record through the out parameter selectedItem, and dirUp picks the
        /// direction.
        /// </summary>
        void                MoveParticipant (TreeGridRecordVM mvRec, bool dirUp, out TreeGridRecordVM selectedItem);
        void                MoveParticipant (ObservableCollection<TreeGridRecordVM> events, TreeGridRecordVM mvRec, bool dirUp, out TreeGridRecordVM selectedItem);
        void                MoveEvent (TreeGridRecordVM mvRec, bool dirUp, out TreeGridRecordVM selectedItem);
        void                MoveEvent (ObservableCollection<TreeGridRecordVM> events, TreeGridRecordVM mvRec, bool dirUp, out TreeGridRecordVM selectedItem);
        /// <summary>
        /// Takes a subject ID and returns a list of AssertedTargetModelVM.
        /// </summary>
        List<AssertedTargetModelVM>	VitalEventCheck (long subjectID);
        string              GetAge (DocumentSubjectModelVM docSubj);
        void                SetSilentMode (bool silentMode);
        void                ResetContentDir ();
        }
	#endregion

	#region IExtDataAccess
    /// <summary>
    /// Contract for an external data file. It covers file settings, opening, flushing and closing,
    /// lookups by name or ID, export of single people, sources and repositories, and detail
    /// summaries for display.
    /// </summary>
    public interface IExtDataAccess
	    {
		EFileInterfaceType	        ExtFileType { get; set; }
		string	                    FilePath { get; set; }
		string	                    OutputFilePath { get; set; }
		bool                        InAppendMode { get; set; }
		bool                        ExportOnlyMode { get; set; }
		string                      ExportDataType { get; set; }
		UIDDirectory                UIDDirectory { get; set; }
		bool   	                    ExportUIDs { get; set; }
		string                      TestStringLength (string str, int exportFieldType, string label);
        DataRow                     GetDataSetRow (int tableNo, int rowNo);
        void                        MergeDatabase ();
        /// <summary>
        /// Open, FlushOutput and Close report their outcome as a bool rather than through a return
        /// object, so callers need to check the result.
        /// </summary>
        bool                        Open (string filepath);
        string					    GetDBVersion ();
        bool					    FlushOutput ();
        bool					    Close ();
        string                      SelectFilePath ();
        /// <summary>
        /// Unlike the GetPersonBy… lookups, these take the object to look up and return only a
        /// bool.
        /// </summary>
        bool                        GetExternalPersonByID (CPerson person);
        bool					    GetExternalRepositoryByName (CRepository repos);
        bool					    GetExternalSourceByID (CSource source);
        List<long>                  GetRepositoryListByName (string addrName);
        /// <summary>
        /// Takes a DTMGridModelVM, while the repository variant above takes a plain name string.
        /// </summary>
        List<long>                  GetSourceListByName (DTMGridModelVM gridItem);
		List<long>					GetExternalRepositoryIDByName (string addrName);
		List<long>					GetExternalSourceIDByName (string srcName);
		/// <summary>
		/// Four LinkedID variants and one UniqueID variant, each taking a string key and returning
		/// a CPerson.
		/// </summary>
		CPerson	                    GetPersonByLinkedID (string LinkedID);
		CPerson	                    GetPersonByLinkedID2 (string LinkedID2);
		CPerson	                    GetPersonByLinkedID3 (string LinkedID3);
		CPerson	                    GetPersonByLinkedID4 (string LinkedID4);
		CPerson	                    GetPersonByUniqueID (string UniqueID);
        CRepository	                GetRepositoryByID (long idar);
		CSource	                    GetSourceBySrcID (string srcID);
        IEnumerable<MediaRecModel>  GetMediaLinks (long extID, EMediaOwnerType attachType);
        List<ExtSourceModel>        GetListSourcesFromRepositoryID (long repositoryID, ESourceTitlingMode srcTitleMode);
        List<TLinkModel>            GetListSubjectIDsFromSourceID (long sourceID);
        List<ExtSourceModel>        GetListSourceIDsFromSubjectID (long subjectID, ESourceTitlingMode srcTitleMode);
    	/// <summary>
    	/// Each takes an ID and returns a long of the same kind, one method each for subject,
    	/// repository and source IDs.
    	/// </summary>
    	long                        AdjustSubjectID (long id);
    	long    		            AdjustRepositoryID (long idar);
    	long    		            AdjustSourceID (long idsr);
        bool                        ExportSelectedPerson (CPerson udtPerson, TransferObj transferObj);
        bool                        ExportSelectedSource (CSource udtSource, TransferObj transferObj, List<MediaRecModel> mediaRecs);
        bool					    ExportSelectedRepository (CRepository udtRepos, TransferObj transferObj, List<MediaRecModel> mediaRecs);
        bool                        ExportInformationData (CSyncExport SyncExport);
        List<AssertedTargetModelVM>	AddFamiliesToList (List<CPerson> people);
        /// <summary>
        /// forceReread and log have no defaults, so every caller must choose them explicitly.
        /// </summary>
        ChangeTrackingCollection<DTMGridModelVM>	GetDTMGridData (ESyncType rootType, bool forceReread, bool log);
        /// <summary>
        /// The Details methods also return header text through an out parameter. Their Link
        /// counterparts return only the collection.
        /// </summary>
        ObservableCollection<DetailSummaryModel>    GetSubjectDetails (long subjectID, out string headerText);
        ObservableCollection<DetailSummaryModel>    GetSubjectLinkDetails (long subjectID);
        ObservableCollection<DetailSummaryModel>    GetSourceDetails (long sourceID, out string headerText);
        ObservableCollection<DetailSummaryModel>    GetSourceLinkDetails (long sourceID);
        ObservableCollection<DetailSummaryModel>    GetRepositoryDetails (long repositoryID, out string headerText);
        ObservableCollection<DetailSummaryModel>    GetRepositoryLinkDetails (long repositoryID);
        string                      GetPublString (CSource Src);
		/// <summary>
		/// sortdate and formatedDate are ref parameters, so the caller must initialise both and may
		/// see them changed. sizeLimit defaults to 999 and bUseColon to true.
		/// </summary>
		string 						GetStoredDate (string origdate, ref int sortdate, ref string formatedDate, int sizeLimit = 999, bool bUseColon = true);
		string 						GetTitleString (CSource Src);
        int                         GetPeopleExportedCount ();
        }
    #endregion

    #region IExtDataService
    /// <summary>
    /// Coordinates a transfer between the current data and an external file: setup, import and
    /// export runs, sync-link records, alt-ID settings, and warning or error counts.
    /// </summary>
    public interface IExtDataService
	    {
        /// <summary>
        /// isExport is a nullable bool, so a caller can pass true, false or null. extFilePath
        /// defaults to an empty string.
        /// </summary>
        bool                 Initialize (object sender, EFileInterfaceType fileType, bool? isExport, bool exportOnlyMode, string extFilePath = "");
        void                 InitDTMConflictAction (EConflictAction action);
        /// <summary>
        /// Records a link between a record identified by fenvalixID and an external record of type
        /// recType. Only syncUniqID and syncID1 are required; the remaining IDs and the uid default
        /// to empty strings.
        /// </summary>
        EXTERNALSYNCVM       AddNewExtSyncLink(long fenvalixID, ESyncType recType, string syncUniqID, string syncID1, string syncID2 = "", string syncID3 = "", string syncID4 = "", string uid = "");
        IDataService         GetCurrentFenvalixDataService ();
        IDataService         GetExtFenvalixDataService ();
        IExtDataAccess       GetExtOtherDataAccess ();
        /// <summary>
        /// Returns option text and also sets extDbName through an out parameter.
        /// </summary>
        string               GetAdvancedOptionText (EAltIDHandling altID, EFileInterfaceType extFileType, out string extDbName);
        /// <summary>
        /// The getter returns long?, so a null result is possible. SetLastTransferExternalID takes
        /// the ID as a string.
        /// </summary>
        long?                GetLastTransferExternalID ();
        EAltIDHandling       GetImportAltID ();
        EAltIDHandling       GetExportAltID ();
        bool                 GetExportUIDs ();
        void                 SetLastTransferExternalID (string extID);
        void                 SetImportAltID (EAltIDHandling importAltID);
        void                 SetExportAltID (EAltIDHandling exportAltID);
        void                 SetExportUIDs (bool exportUID);
        /// <summary>
        /// Only isExport and isNonFenvalix are required. sender defaults to null and
        /// ignoreFileChanges to false.
        /// </summary>
        void                 ResetTransferStructures (bool isExport, bool isNonFenvalix, object sender = null, bool ignoreFileChanges = false);
        /// <summary>
        /// Returns a ResearchImportParameters, the same type DoImportFromExternal accepts as its
        /// optional last argument, which defaults to null.
        /// </summary>
        ResearchImportParameters SetupImportFromExternal (TransferRules rules, ObservableCollection<object> SelectedOtherGridItems);
        void                 SetupExportToExternal (TransferRules rules, ObservableCollection<object> SelectedFenvalixGridItems);
        void                 UpdateResearchSourcesList (ObservableCollection<IndexedNameListItem> SourceList);
        bool                 DoImportFromExternal (TransferRules rules, ResearchImportParameters researchImportParameters = null);
        /// <summary>
        /// Takes the same rules and selected-items parameter types as SetupExportToExternal.
        /// </summary>
        bool                 DoExportToExternal (TransferRules rules, ObservableCollection<object> SelectedFenvalixGridItems);
        bool                 PerformExport (CSyncExport cSyncExport, bool SetAsPrimary);
        string               FillTokens (string origStr, string srcName);
        ExternalLinkModelVM  GetExternalLinkModelVM ();
        string               GetExternalFilePath ();
        EFileInterfaceType   GetExternalFileType ();
        bool                 GetExportOnlyMode ();
        /// <summary>
        /// The full merge takes no arguments. The partial merge takes transfer rules and the
        /// selected items from the other grid.
        /// </summary>
        bool                 FenvalixToFenvalixFullMerge ();
        bool                 FenvalixToFenvalixPartialMerge (TransferRules rules, ObservableCollection<object> SelectedOtherGridItems);
        void                 VerifyNeedToUpdate (ESyncType transferDataType, TransferObj transObj, long transferingID, bool isExport);
        /// <summary>
        /// immediateSave defaults to false, so a plain call passes false.
        /// </summary>
        void                 UpdateSyncRecord (long fenvalixID, ESyncType recType, DTMGridModelVM dtmGridItem, bool immediateSave = false);
        CPerson              GetExtFenvalixPerson (DTMGridModelVM fenvalixGridModel);
        bool                 AlreadyInUseCheck (ESyncType recType, DTMGridModelVM dTMGridItem);
        IFenvalixDialogService  GetDialogService ();
        IConfigService       GetConfigService ();
        IDataService         GetCurrentDataService ();
        /// <summary>
        /// The two counts and the status message are read back as separate calls.
        /// </summary>
        int                  GetWarningCount ();
        int                  GetErrorCount ();
        string               GetFileStatusMessage ();
        bool                 NeedsRestoration ();
        bool                 RecheckSyncLinks (ESyncType rootRecordType);
        bool                 GetDefaultExportUIDSetting ();

        /// <summary>
        /// Takes no arguments and returns nothing, so any outcome is not visible to the caller.
        /// </summary>
        void                 Cleanup ();
        }
    #endregion

	#region IFamilyService
    /// <summary>
    /// Family operations mirroring IEventService, with Family as the export type and a separate
    /// method for building one family's tree.
    /// </summary>
    public interface IFamilyService
        {
        int			            UpdateDocDataModelFamilies ();
        /// <summary>
        /// No defaults here, unlike GetDocEventTree, so callers always pass forExport, the external
        /// data access and the external data service.
        /// </summary>
        ObservableCollection<TreeGridRecordVM>	GetFamilyTree (bool forExport, IExtDataAccess extDataAccess, IExtDataService extDataService);
        bool		            CheckForMergedFamilies (ObservableCollection<TreeGridRecordVM> FamilyItemsSet);
        void			        SetExtFilePath (string path);
		/// <summary>
		/// Returns the new TreeGridRecordVM, while AddNewEvent returns nothing.
		/// </summary>
		TreeGridRecordVM		AddNewFamily (bool forExport);
		void					RemoveFamily (TreeGridRecordVM delFamilyRec);
		/// <summary>
		/// parentChild defaults to EParentChild.Child, so a call that omits it passes Child.
		/// </summary>
		void					AddFamilyMember (AssertedTargetModelVM familyRec, long? subjectID, EParentChild parentChild = EParentChild.Child);
		void					RemoveFamilyMember (TreeGridRecordVM delRec);
		void					CleanFamilies ();
		void					FillSubjFamilyTree (bool forExport = false);
		TreeGridRecordVM		BuildFamilyTree (AssertedTargetModelVM familyTarget, bool forExport);
		void					BuildFamiliesForExport ();
		void					UpdateATMvalue (FamilyGridModel fgm, string value, int column);
		void					UpdateATMSequence (FamilyGridModel fgm, long seqNo);
		/// <summary>
		/// As with events, one overload takes the families collection explicitly, and both report a
		/// record through the out parameter selectedItem.
		/// </summary>
		void					MoveFamilyMember (TreeGridRecordVM mvRec, bool dirUp, out TreeGridRecordVM selectedItem);
		void					MoveFamilyMember (ObservableCollection<TreeGridRecordVM> families, TreeGridRecordVM mvRec, bool dirUp, out TreeGridRecordVM selectedItem);
		void					MoveFamily (TreeGridRecordVM mvRec, bool dirUp, out TreeGridRecordVM selectedItem);
		void					MoveFamily (ObservableCollection<TreeGridRecordVM> families, TreeGridRecordVM mvRec, bool dirUp, out TreeGridRecordVM selectedItem);
		Family		            LoadExportFamily (TreeGridRecordVM family);
        }
	#endregion

    #region IGedcomNode

    /// <summary>
    /// Abstracts the idea of a node in a gedcom file.  
    /// </summary>   
    public interface IGedcomNode
        {
        /// <summary> Returns the line number that this token was read from. </summary>   
        int     LineNumber { get; }

        /// <summary> The token value from the current line, e.g. INDI </summary>   
        string  Name { get; }

        /// <summary> The NodeType is an XmlNodeType which can be used to simplify the objects 
        /// parsed from the gedcom file. </summary>
        XmlNodeType NodeType { get; }

        /// <summary> String representing the value of this node, e.g. if Token == 0 then Val == INDI; if Val == '@n37@' then Val == 37. </summary>
        string  Value { get; }
        }
    #endregion

    #region INewsService
    /// <summary>
    /// News item handling: settings, loading and saving a ChangeTrackingCollection of items,
    /// deleting, cancelling a request, and rich-text content.
    /// </summary>
    public interface INewsService
        {
        void                        SetupNewsTracker ();
        bool                        WriteNewsSettings ();
        ChangeTrackingCollection<NewsItemModelVM>    GetNewsItems ();
        ChangeTrackingCollection<NewsItemModelVM>    GetNewsItemCollection (string filePath);
        /// <summary>
        /// Returns a collection after the delete instead of returning nothing.
        /// </summary>
        ChangeTrackingCollection<NewsItemModelVM>    DeleteNewsItem (NewsItemModelVM item);
        /// <summary>
        /// filePath defaults to an empty string.
        /// </summary>
        bool                        SaveNewsItemCollection (string filePath = "");
        void                        CancelAsyncRequest ();
        /// <summary>
        /// Takes a WPF TextRange plus a file path, and returns a TextRange.
        /// </summary>
        TextRange                   GetRichTextContent (TextRange range, string filePath);
        }
    #endregion

    #region IPeopleService
    /// <summary>
    /// People tree contract. People has a public setter, so callers can replace the whole
    /// collection as well as read it.
    /// </summary>
    public interface IPeopleService
        {
        ObservableCollection<TreeGridRecordVM>                  People { get; set; }
        ObservableCollection<TreeGridRecordVM>                  GetPeopleTree (ObservableCollection<DocumentSubjectModelVM> subjects, IExtDataAccess ExtDBAccess, IExtDataService ExtDBService);
        string                                                  BuildExtVitalString (CPerson ePerson);
        void                                                    UpdateExternalPersonData (TreeGridRecordVM treePerson, CPerson extPerson);
        /// <summary>
        /// advancedExport is an EAltIDHandling value, the type IExtDataService uses for its import
        /// and export alt-ID settings.
        /// </summary>
        CPerson                                                 LoadExportPerson (TreeGridRecordVM treePerson, EAltIDHandling advancedExport);
        void                                                    AddPersonMedia (TreeGridRecordVM parentPGM, DocumentDataModelVM currentDoc, bool defChkd);
        void                                                    ResetPeople();
        }
	#endregion

	#region ISourceService
	public interface ISourceService
        {
        /// <summary>
        /// ExtDBAccess is optional and defaults to null.
        /// </summary>
        CSource						    BuildCSource (SOURCEVM fenvalixSource, IExtDataAccess ExtDBAccess = null);
        ObservableCollection<TreeGridRecordVM>	GetSourceItems (SOURCEVM currentSource, IExtDataAccess ExtDBAccess);
        ObservableCollection<TreeGridRecordVM>	GetRepositoryItems (REPOSITORYVM currentRepository, IExtDataAccess ExtDBAccess);
        /// <summary>
        /// The LoadExport methods take tree records: whole collections for a source or repository,
        /// and a single record for media.
        /// </summary>
        CSource						    LoadExportSource (ObservableCollection<TreeGridRecordVM> srcItems);
        CRepository	  				    LoadExportRepository (ObservableCollection<TreeGridRecordVM> reposItems);
        MediaRecModel					LoadExportMedia (TreeGridRecordVM media);
        }
    #endregion

    #region ITemplateLib
    /// <summary>
    /// Template editing contract: identifying codes, field layouts for the common, details, source
    /// and research areas, page edits, saving or cancelling, cloning, and field-definition
    /// dictionaries.
    /// </summary>
    public interface ITemplateLib
        {
        long            TemplateCode ();
        long            SourceTemplateCode ();
        ETemplateFormatType TemplateFormat ();
        bool            TemplateIsChanged ();
        void            ClearTemplate ();
        /// <summary>
        /// Three independent flags select which layouts to clear.
        /// </summary>
        void            ClearLayouts (bool clearCommon, bool clearDetails, bool clearSource);
        void            SetEditorMode (bool editorMode);
        TEMPLATEVM      GetTemplateVM ();
        FieldSetModelVM GetCommonLayout ();
        /// <summary>
        /// Field lookups take a nullable code, long?, so null is a legal argument.
        /// </summary>
        FieldModel      GetCommonFieldModel (long? infoDescCode);
        FieldSetModelVM GetSourceLayout ();
        FieldSetModelVM GetResearchLayout (ETemplateLevelType level);
        FieldPagesSetModelVM GetDetailsLayout ();
        FieldModel      GetDetailsFieldModel (long? infoDescCode);
        /// <summary>
        /// The second overload also returns a position index through the out parameter psnIdx.
        /// </summary>
        void            AddNewDetailsPage (int tabPsn);
        void            AddNewDetailsPage (int tabPsn, out int psnIdx);
        void            FillFieldsLayouts ();
        /// <summary>
        /// fillLayouts has no default, so each caller decides whether layouts are filled.
        /// </summary>
        void            ResetTemplate (long tId, long tgrpId, bool fillLayouts);
        void            AddLayouts (long tId);
        void            SaveTemplate ();
        /// <summary>
        /// Returns a bool, unlike CancelTemplateChanges, which returns nothing.
        /// </summary>
        bool            CancelTemplateSave ();
        void            CancelTemplateChanges ();
        void            DeleteTemplate (long tID);
        void            CloneLayout (long FromID, long ToID, bool CopyCommon, bool CopyDetails);
        void            ResetDefaultFieldsDictionary ();
        Dictionary<string, object>  GetCommonDefs ();
        Dictionary<string, object>  GetDetailDefs ();
        Dictionary<string, object>  GetSourceDefs (long? sourceTemplateCode);
        void            ResetSourceFieldSet (long? newCiteTemplateCode);
        string          GetBandLabelsForColumn (long infoDescCode, int page);
        }
    #endregion
    }
