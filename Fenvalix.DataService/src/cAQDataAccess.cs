/*
 * Reads a genealogy database file and turns its records into DataSet tables and model objects for
 * import and export through the GEDCOM base class. The file has a 2048-byte header, an 8192-byte
 * cluster summary, and then clusters of 64 MiB built from 8192-byte typed blocks. ConnectionOpen
 * checks the header, then loads the cluster summary into FDBMap and each cluster's block map into
 * FMapBlocks and FBlkCounts. Record lookups depend on these, because FindRecordPosition turns a
 * record number into a byte offset from them. FillDTMgrDataSet buffers every name block in memory,
 * builds lookup dictionaries and fills six tables in an order where each table only reads earlier
 * ones. The one shared reader, AQRdr, carries position state: block scans read records back to
 * back, so helpers that jump elsewhere either seek explicitly or save and restore it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;
using DevExpress.Mvvm;

namespace Fenvalix.DataService
{

	/// <summary>
	/// Holds one open file at a time. AQRdr, the map arrays, the name buffer and the dictionaries
	/// all describe the file last opened. GetDTMGridData with forceReread clears them before it
	/// reopens the file.
	/// </summary>
	public class cAQDataAccess : cGEDCOMDataAccess
	{

		#region "Private Fields"

		private const string MODULE_NAME = "CAncestralQuestDataAccess.";

		/// <summary>
		/// The shared reader over the open file. Record readers called with position 0 read from
		/// wherever the reader stands, so anything that seeks it during a block scan shifts the
		/// records read after it.
		/// </summary>
		BinaryReader AQRdr;
        /// <summary>
        /// memStream and BufrRdr wrap NameBuffer once SetupNames has filled it. Name lookups then
        /// seek BufrRdr instead of the file.
        /// </summary>
        MemoryStream memStream;
		BinaryReader BufrRdr;

        CDocument mcblDoc;
        IniFile _ancquestINI;
		
		/// <summary>
		/// Date display options read from the ini file by the constructor. They are -1 when the
		/// file is missing and 0 when the file exists but has no DOrder key.
		/// </summary>
		private int DOrder;
		private int DDay;
		private int DMM;
		private int DSep;
		/// <summary>
		/// The highest record numbers passed to the individual, source and repository handlers
		/// during LoadDataSetTable, counting empty and deleted slots. ConstructDataSet resets them,
		/// and the SetXXXREF and BuildExportDocument overrides use them to seed the export xref
		/// maxima.
		/// </summary>
		private int _maxIndivID;
		private int _maxSourceID;
		private int _maxRepositoryID;

		/// <summary>
		/// Header fields decoded by LoadFileHead. map_block_count is the number of clusters, and
		/// every scan loops over that many.
		/// </summary>
		private aq_filehead FFileHead = new aq_filehead();
		private string FFilename;
		/// <summary>
		/// One int array per cluster, sized 8192 + 40. Entries 0–39 hold, for each block type (type
		/// value minus one), the index in this same array where that type's block numbers start.
		/// Entries from 40 on list the block numbers, grouped by type. LoadMapBlock builds it.
		/// </summary>
		private List<int[]> FMapBlocks = new List<int[]>();
		/// <summary>
		/// For each cluster, the number of blocks of each type, indexed by type value minus one and
		/// counted from the cluster's map block.
		/// </summary>
		private List<int[]> FBlkCounts = new List<int[]>();
		/// <summary>
		/// The 4096 shorts that follow the header. Entry 40 * cluster + type - 1 is the block count
		/// that FindWhichCluster uses to decide which cluster holds a record number.
		/// </summary>
		private short[]  FDBMap;
		/// <summary>
		/// Layout sizes used in offset arithmetic. Other paths use the A16_ constants for the same
		/// quantities, so these fields must keep the same values.
		/// </summary>
		private int FFileHeadSize = 2048;
		private int FMapTotalsSize = 8192;
		private int FClusterSize = 67108864;
		private int FFirstBlockOffset = 10240;
		private int FBlockTotalSize = 8192;
		private int FBlockDataSize = 8186;
		private int FMaxBlockTypes = 40;
		private int FlSoFar;
		private string FDBVersion;
		private int FIndivsPerBlock = 12;
		private int FMarrsPerBlock = 47;
		private int FFamLinksPerBlock = 127;
		private int FNotesPerBlock = 32;
		private int FCitationsPerBlock = 116;
		private int FSourcesPerBlock = 57;
		private int FReposPerBlock = 127;
		private int FUserEvsPerBlock = 41;
		private int FEvTypesPerBlock = 146;
		private int FPlaceFullnamesPerBlock = 170;
		private int FContactsPerBlock = 136;
		private int FCitLinksPerBlock = 186;
		private int FMediasPerBlock = 120;
		private int FGUIDsPerBlock = 255;
		private int FNFSDataPerBlock = 88;

		private bool FWriteable;
		private bool FbNoFlush;
		/// <summary>
		/// The cluster limit for FindWhichCluster's walk. It matches A16_MAX_CLUSTERS, the bound
		/// that FindCBR checks.
		/// </summary>
		private int FMaxClusters = 102;
		/// <summary>
		/// A copy of every name-type block, grouped by name type in nameType order. When it is
		/// non-null, all Lookup* methods read from the buffer instead of the file.
		/// </summary>
		private byte[] NameBuffer;
		/// <summary>
		/// The start of each name type's region in NameBuffer, indexed by nameType value.
		/// SetupNameBuffer appends to it, so the list must be empty beforehand for the indices to
		/// line up.
		/// </summary>
		private List<int> NameTypeOffset = new List<int>(6);
		/// <summary>
		/// For each name type, the file ranges copied into NameBuffer and the shift that maps a
		/// file position in each range to a buffer position.
		/// </summary>
		private List<cAQDataAccess.name_block_index>[] NameIndex = new List<name_block_index>[6]; 
		private const short MAX_NAME_TYPE = 7;
		/// <summary>
		/// Maps an NFS-data record number to its two four-character halves joined by a dash, for
		/// records not flagged 'D' and with a nonzero type.
		/// </summary>
		private Dictionary<int, string> FSIDDict = new Dictionary<int, string>();
		/// <summary>
		/// Citation-link records keyed by record number, leaving out those whose owner type is 0 or
		/// 'Y'.
		/// </summary>
		private Dictionary<int, cAQDataAccess.aq_cit_link> CiteLnkDict = new Dictionary<int, aq_cit_link>();
		/// <summary>
		/// Citation records keyed by record number, holding only those whose deleted field is 'N'.
		/// </summary>
		private Dictionary<int, cAQDataAccess.aq_citation> CiteDict = new Dictionary<int, aq_citation>();
		/// <summary>
		/// Name maps keyed by record number, built on first use by the name-search methods. Records
		/// with an empty name are left out, so they cannot be found by name.
		/// </summary>
		private Dictionary<int, string> SourceNameDict = new Dictionary<int, string>();
		private Dictionary<int, string> ReposNameDict = new Dictionary<int, string>();

		#region "Constant Values"


		#region Database Constants
		/// <summary>
		/// LoadFileHead compares the header version text against these values. Because both ends
		/// are 3600, only a header version of exactly 3600 is accepted.
		/// </summary>
		private const string A16_DB_VERSION = "3600";
		private const string A16_DB_VERSION_NEWEST = "3600";
		private const string A16_DB_VERSION_OLDEST = "3600";

		/// <summary>
		/// File geometry: the header starts at 0, the cluster summary at 2048 and the first cluster
		/// at 10240. Clusters are 64 MiB of 8192-byte blocks, with at most 102 clusters.
		/// </summary>
		private const int A16_HEADER_SIZE = 2048;
		private const int A16_MAP_TOTALS_SIZE = 8192;
		private const int A16_FIRST_BLOCK_OFFSET = 10240;
		private const int A16_CLUSTER_SIZE = 67108864;
		private const int A16_BLOCK_TOTAL_SIZE = 8192;
		private const int A16_BLOCK_DATA_SIZE = 8186;
		private const int A16_MAX_BLOCK_TYPES = 40;
		private const int A16_MAX_CLUSTERS = 102;
		#endregion

		#region Record sizes
		/// <summary>
		/// The on-disk byte length of each record type. Each matching Read* method consumes exactly
		/// this many bytes, which lets block scans read records one after another without seeking.
		/// </summary>
		private const int A16_INDIV_SIZE = 680;
		private const int A16_FAMILYLINK_SIZE = 64;
		private const int A16_NOTES_SIZE = 255;
		private const int A16_CITATION_SIZE = 70;
		private const int A16_SOURCE_SIZE = 142;
		private const int A16_REPOSITORY_SIZE = 64;
		private const int A16_MARRIAGE_SIZE = 174;
		private const int A16_USEREVENTS_SIZE = 198;
		private const int A16_EVENTTYPE_SIZE = 56;
		private const int A16_PLACEALPHA_SIZE = 48;
		private const int A16_CONTACT_SIZE = 60;
		private const int A16_CIT_LINK_SIZE = 44;
		private const int A16_MULRIMREC_SIZE = 68;
		private const int A16_GUID_SIZE = 32;
		private const int A16_NFS_DATA_SIZE = 92;
		#endregion

		#region Record counts per block
		/// <summary>
		/// Record slots per block for each type. FindCBR and LoadDataSetTable number records with
		/// them: within a cluster, record number N sits in block (N - 1) / count of that type's
		/// block list.
		/// </summary>
		private const int A16_INDIVS_PER_BLOCK = 12;
		private const int A16_MARRS_PER_BLOCK = 47;
		private const int A16_FAM_LINKS_PER_BLOCK = 127;
		private const int A16_NOTES_PER_BLOCK = 32;
		private const int A16_CITATIONS_PER_BLOCK = 116;
		private const int A16_SOURCES_PER_BLOCK = 57;
		private const int A16_REPOS_PER_BLOCK = 127;
		private const int A16_USER_EVS_PER_BLOCK = 41;
		private const int A16_EV_TYPES_PER_BLOCK = 146;
		private const int A16_PLACE_FULLNAMES_PER_BLOCK = 170;
		private const int A16_CONTACTS_PER_BLOCK = 136;
		private const int A16_CIT_LINKS_PER_BLOCK = 186;
		private const int A16_MEDIAS_PER_BLOCK = 120;
		private const int A16_GUID_PER_BLOCK = 255;
		private const int A16_NFS_DATA_PER_BLOCK = 88;
		#endregion

		#region DB other values
		private const int NUM_NAME_TYPES = 8;
		private const int A16_NOTE_TEXT_SIZE = 102;
		#endregion

		#endregion

		#region Structs

		/// <summary>
		/// A decoded standard event: the date text from ReadDate, the place levels joined by
		/// commas, and the citation-link record number.
		/// </summary>
		private struct aq_revent
		{
			internal string edate;
			internal string location;
			internal int cit_lnk;
		}

		/// <summary>
		/// The readers below fill the aq_ types field by field from AQRdr rather than through these
		/// a16_ structs.
		/// </summary>
		private struct a16_revent
		{
			string edate;
			int jur1;
			int jur2;
			int jur3;
			int jur4;
			int jur5;
			int cit_lnk;
			int note;
			int mmed;
			int address;
			int descr;
			int latitude;
			int longitude;
		}

		private struct aq_place_alpha
		{
			internal char[] tag;
			internal int level1;
			internal int level2;
			internal int level3;
			internal int level4;
			internal int level5;
			internal int descr;
			internal char type;
		}

		private struct a16_place_alpha
		{
			char[] tag;
			int level1;
			int level2;
			int level3;
			int level4;
			int level5;
			int descr;
			char type;
		}

		private struct aq_name
		{
			internal byte type;
			internal string text;
		}

		private struct a16_name
		{
			char[] tag;
			char type;
			short len;
			string text;
		}

		private struct aq_block_tag
		{
			internal char cVerify;
			internal char cType;
			internal short nCount;
			internal short nSequence;
		}

		private struct a16_block_tag
		{
			char cVerify;
			char cType;
			short nCount;
			short nSequence;
		}

		/// <summary>
		/// A decoded note segment. next_block chains to the next segment's record number, and text
		/// is kept only when frec_num is positive.
		/// </summary>
		private struct aq_notes
		{
			internal int next_block;
			internal int prev_block;
			internal int frec_num;
			internal char rectype;
			internal string text;
		}

		private struct a16_notes
		{
			char[] tag;
			int next_block;
			int prev_block;
			int frec_num;
			char rectype;
			string text;
		}

		/// <summary>
		/// name points at a misc-name record and the address and phone fields at data-name records;
		/// these are file positions. notes is a note record number, and deleted holds 'N' for a
		/// live record.
		/// </summary>
		private struct aq_repository
		{
			internal int name;
			internal int address1;
			internal int address2;
			internal int address3;
			internal int address4;
			internal int phone;
			internal int notes;
			internal int source;
			internal int source_cnt;
			internal byte deleted;
		}

		private struct a16_repository
		{
			int name;
			int address1;
			int address2;
			int address3;
			int address4;
			int phone;
			int notes;
		}

		/// <summary>
		/// name, title, author, facts and other are file positions of other-name records, and call
		/// is a misc-name position. citation, comments, freeformEntry and mmed are the record
		/// numbers of the first citation, note or media record. type holds the two-character code
		/// that SourceTemplate maps.
		/// </summary>
		private struct aq_source
		{
			internal int name;
			internal int citation;
			internal int repo_ptr;
			internal int call;
			internal int author;
			internal int title;
			internal int facts;
			internal int actual_text;
			internal int comments;
			internal int freeformEntry;
			internal int freeformSub;
			internal int mmed;
			internal int auth_short;
			internal int other;
			internal int next;
			internal char[] type;
			internal char master;
			internal byte deleted;
			internal short cit_cnt;
			internal byte quality;
			internal byte freeform;
		}

		private struct a16_source
		{
			int name;
			int citation;
			int repo_ptr;
			int call;
			int author;
			int title;
			int facts;
			int actual_text;
			int comments;
			int mmed;
			int auth_short;
			int other;
			int next;
			char type;
			char subtype;
			char master;
			byte quality;
			byte freeform;
		}

		/// <summary>
		/// deleted is 'N' for a live record. page is read as a note record number that holds the
		/// citation's detail text. next links a source's citations, and the readers stop when it
		/// comes back to the first one.
		/// </summary>
		private struct aq_citation
		{
			internal char deleted;
			internal byte quality;
			internal int source_ptr;
			internal int cit_lnk;
			internal int next;
			internal int prev;
			internal int page;
			internal int pageSub;
			internal int reference;
			internal int actual_text;
			internal int comments;
			internal int mmed;
			internal string recorded_date;
		}

		private struct a16_citation
		{
			char deleted;
			byte quality;
			int source_ptr;
			int cit_lnk;
			int next;
			int prev;
			int page;
			int pageSub;
			int reference;
			int actual_text;
			int comments;
			int mmed;
			string recorded_date;
		}

		/// <summary>
		/// owner_type decides whether owner or super_owner names the person or marriage. next_event
		/// and next_cit_lnk are two separate chains, walked by CitationLinksFromCitation and
		/// SourceCollectionFromCitationLinks respectively.
		/// </summary>
		private struct aq_cit_link
		{
			internal byte owner_type;
			internal byte apply_type;
			internal int owner;
			internal int super_owner;
			internal int citation;
			internal int next_cit_lnk;
			internal int prev_cit_lnk;
			internal int next_event;
			internal int prev_event;
			internal int FSSrcID;
		}

		private struct a16_cit_link
		{
			byte owner_type;
			byte apply_type;
			int owner;
			int super_owner;
			int citation;
			int next_cit_lnk;
			int prev_cit_lnk;
			int next_event;
			int prev_event;
			int FSSrcID;
		}

		/// <summary>
		/// A cType of 'D' or 0 marks a record that is skipped. next chains further identifiers of
		/// the same owner, and guid holds 16 raw bytes that are shown as 32 hex digits.
		/// </summary>
		private struct aq_guid
		{
			internal int next;
			internal int owner;
			internal char cType;
			internal byte[] guid;
		}

		private struct a16_guid
		{
			int next;
			int owner;
			char cType;
			byte[] guid;
		}

		private class aq_fs_data
		{
			internal char[] sPersonID;
		}

		/// <summary>
		/// sex also gives the slot state: 'D' or 0 means deleted or empty. The name fields are file
		/// positions in name blocks. marriage, family_link, note, cit_lnk, ud_event, mmed, guid and
		/// NFS are record numbers. createts and modifyts are Unix seconds.
		/// </summary>
		private class aq_individ
		{
			internal char sex;
			internal byte source_cnt;
			internal int surname;
			internal int given1;
			internal int given2;
			internal int given3;
			internal int title;
			internal aq_revent birth;
			internal aq_revent christening;
			internal aq_revent death;
			internal aq_revent burial;
			internal int marriage;
			internal int family_link;
			internal int note;
			internal int ud_event;
			internal int cit_lnk;
			internal int createts;
			internal int modifyts;
			internal int idnum;
			internal int mmed;
			internal int nick;
			internal int aka;
			internal int titlepre;
			internal int deathcause;
			internal int marriedname;
			internal int guid;
			internal int NFS;
		}

		private struct a16_individ
		{
			byte sex;
			byte source_cnt;
			int surname;
			int given1;
			int given2;
			int given3;
			int title;
			a16_revent birth;
			a16_revent christening;
			a16_revent death;
			a16_revent burial;
			int marriage;
			int family_link;
			int note;
			int ud_event;
			int cit_lnk;
			int idnum;
			int mmed;
			int nick;
			int aka;
			int titlepre;
			int deathcause;
			int marriedname;
			int guid;
			int NFS;
		}

		/// <summary>
		/// mRIN is not stored on disk; ReadMarriageChain fills it in. status 'D' marks a deleted
		/// record. hus_next_mar and wife_next_mar continue each partner's own list of marriages.
		/// child is the family-link record number of the first child.
		/// </summary>
		private class aq_marriage
		{
            internal int mRIN;
			internal char status;
			internal byte source_cnt;
			internal int husband;
			internal int wife;
			internal int child;
			internal aq_revent mar;
			internal int hus_next_mar;
			internal int wife_next_mar;
			internal int ud_event;
			internal int note;
			internal int cit_lnk;
			internal int mmed;
			internal int guid;
		}

		private struct a16_marriage
		{
			char status;
			byte source_cnt;
			int husband;
			int wife;
			int child;
			a16_revent mar;
			int hus_next_mar;
			int wife_next_mar;
			int ud_event;
			int note;
			int cit_lnk;
			int mmed;
			int guid;
		}

		/// <summary>
		/// One person's link to one parent couple. marriage is that couple's marriage record,
		/// next_parents continues this person's list of parent couples, next_younger_sibling
		/// continues the couple's list of children, and indi is the person.
		/// </summary>
		private struct aq_family_link
		{
			internal char father_link_type;
			internal char mother_link_type;
			internal char link_status;
			internal int marriage;
			internal int next_younger_sibling;
			internal int next_parents;
			internal int indi;
		}

		private struct a16_family_link
		{
			char father_link_type;
			char mother_link_type;
			char link_status;
			int marriage;
			int next_younger_sibling;
			int next_parents;
			int indi;
		}

		/// <summary>
		/// uevent carries the citation-link chain used when collecting sources. next links further
		/// events of the same owner.
		/// </summary>
		private class aq_user_events
		{
			internal int next;
			internal int prev;
			internal int owner;
			internal int ev_type;
			internal int description;
			internal int descr2;
			internal int sentence_override;
			internal aq_revent uevent;
			internal aq_revent event2;
			internal char owner_type;
		}

		private struct a16_user_events
		{
			int next;
			int prev;
			int owner;
			int ev_type;
			int description;
			int descr2;
			int sentence_override;
			byte[] uevent;
			byte[] event2;
			char owner_type;
			char confidential;
			char private_override;
			byte position;
			byte temple;
			char[] filler;
		}

		/// <summary>
		/// A recptr of 0 or a path of 0 ends a media chain. path and caption are misc-name
		/// positions, and desc is a note record number.
		/// </summary>
		private struct aq_multimrec
		{
			internal int recptr;
			internal int next;
			internal int previous;
			internal int path;
			internal int caption;
			internal int desc;
			internal int audio;
			internal char mm_type;
			internal byte ownerType;
			internal short nWidth;
			internal short nHeight;
		}

		private struct a16_multimrec
		{
			int recptr;
			int next;
			int previous;
			int path;
			int caption;
			int desc;
			int audio;
			char mm_type;
			byte ownerType;
			short nWidth;
			short nHeight;
		}

		/// <summary>
		/// ident must begin with 'AQ' and have '1' and '0' at characters 4 and 5. dbver is the
		/// four-character version text.
		/// </summary>
		private class aq_filehead
		{
			internal char[] ident;
			internal char[] dbver;
			internal int IndivBlkCount;
			internal int FamBlkCount;
			internal int map_count;
			internal int map_block_count;
		}

		#endregion

		#region Enums
		/// <summary>
		/// The block type bytes stored in each cluster's map block. Per-type arrays are indexed by
		/// value minus one, so A16_INDI_RECORD (2) is at index 1.
		/// </summary>
		private enum TRecID
		{
			A16_FILE_HEADER = 0,
			A12_DB_MAP = 1,
			A16_INDI_RECORD = 2,
			A16_MAR_RECORD = 3,
			A16_NOTE_RECORD = 4,
			A16_FAM_LINK_RECORD = 5,
			A16_CITATION_RECORD = 6,
			A16_SOURCE_RECORD = 7,
			A16_REPOSITORY_RECORD = 8,
			A16_DESC_RECORD = 9,
			A16_OTHER_RECORD = 10,
			A16_MAP_RECORD = 11,
			A16_USER_EV_RECORD = 12,
			A16_EV_TYPE_RECORD = 13,
			A16_PLACE_FULLNAME = 14,
			A16_CONTACT_RECORD = 15,
			A16_CIT_LINK_RECORD = 16,
			A16_MEDIA_RECORD = 17,
			A16_NAME_RECORD = 18,
			A16_TEMPLE_NAME_RECORD = 19,
			A16_PLACE_NAME_RECORD = 20,
			A16_DATE_NAME_RECORD = 21,
			A16_OTHER_NAME_RECORD = 22,
			A16_MISC_NAME_RECORD = 23,
			A16_RESERVED_NAME_RECORD = 24,
			A16_DATA_NAME_RECORD = 25,
			A16_WEB_RESULT_RECORD = 26,
			A16_RESEARCH_XREF_RECORD = 27,
			A16_CATEGORY_RECORD = 28,
			A16_RESEARCH_ITEM_RECORD = 29,
			A16_CHANGE_LOG_RECORD = 30,
			A16_DNA_RECORD = 31,
			A16_GUID_RECORD = 32,
			A16_NFS_DATA_RECORD = 33,
			A16_NFS_SHORT_TEXT_RECORD = 34,
			A16_NFS_LONG_TEXT_RECORD = 35,
			A16_NFS_CITATION_RECORD = 36,
			A16_NOT_A_MATCH = 37,
			A16_VENDOR_RECORD = 38


		}

		/// <summary>
		/// The order of these values fixes the NameTypeOffset and NameIndex indices and the order
		/// of regions in NameBuffer. The two switch statements below map each value to its TRecID
		/// block type.
		/// </summary>
		private enum nameType
		{
			Name = 0,
			PlaceName = 1,
			DateName = 2,
			OtherName = 3,
			MiscName = 4,
			DataName = 5,

		}

		private enum EVTYPES
		{
			eET_IntroI = 1,
			eET_NotPerm = 2,
			eET_AddlNm = 3,
			eET_Adopt = 4,
			eET_AChr = 5,
			eET_AnnulI = 6,
			eET_AnnulM = 7,
			eET_Baptism = 8,
			eET_BAPL = 9,
			eET_BrMitz = 10,
			eET_BsMitz = 11,
			eET_Birth = 12,
			eET_Bless = 13,
			eET_Burial = 14,
			eET_Caste = 15,
			eET_Cem = 16,
			eET_CensusI = 17,
			eET_CensusM = 18,
			eET_Chr = 19,
			eET_Cir = 20,
			eET_Cit = 21,
			eET_Confirm = 22,
			eET_CONL = 23,
			eET_Court = 24,
			eET_Crem = 25,
			eET_Death = 26,
			eET_DeathSp = 27,
			eET_Deed = 28,
			eET_Degree = 29,
			eET_DivI = 30,
			eET_DivM = 31,
			eET_DivFilI = 32,
			eET_DivFilM = 33,
			eET_Edu = 34,
			eET_Elect = 35,
			eET_Emigr = 36,
			eET_Employ = 37,
			eET_Endow = 38,
			eET_EngageI = 39,
			eET_EngageM = 40,
			eET_Excom = 41,
			eET_1stCom = 42,
			eET_Funrl = 43,
			eET_GodFth = 44,
			eET_GodMth = 45,
			eET_Grad = 46,
			eET_HebNm = 47,
			eET_Hobby = 48,
			eET_Honor = 49,
			eET_Hospital = 50,
			eET_Illness = 51,
			eET_Immigr = 52,
			eET_Marr = 53,
			eET_MarrCL = 54,
			eET_MarrDF = 55,
			eET_NotMar = 56,
			eET_MarConI = 57,
			eET_MarConM = 58,
			eET_MarBanI = 59,
			eET_MarBanM = 60,
			eET_MarLicI = 61,
			eET_MarLicM = 62,
			eET_MarSetI = 63,
			eET_MarSetM = 64,
			eET_MilAwd = 65,
			eET_MilDis = 66,
			eET_MilSvc = 67,
			eET_MiscrgI = 68,
			eET_MiscrgM = 69,
			eET_MisnI = 70,
			eET_MisnM = 71,
			eET_Move = 72,
			eET_Name = 73,
			eET_Nat = 74,
			eET_Nati = 75,
			eET_Occu = 76,
			eET_Ord = 77,
			eET_Ordn = 78,
			eET_Organ = 79,
			eET_Pension = 80,
			eET_Prob = 81,
			eET_Prop = 82,
			eET_Reli = 83,
			eET_RelPOT = 84,
			eET_Res = 85,
			eET_ResDep = 86,
			eET_Ret = 87,
			eET_SepI = 88,
			eET_SepM = 89,
			eET_SLGC = 90,
			eET_SLGS = 91,
			eET_SSN = 92,
			eET_Title = 93,
			eET_Travel = 94,
			eET_Tribe = 95,
			eET_Will = 96,
			eET_SupPost = 97,
			eET_MarDiv = 98,
			eET_MarSep = 99,
			eET_ChAdop = 100,
			eET_ChStep = 101,
			eET_ChFost = 102,
			eET_ChGuard = 103,
			eET_ChSeal = 104,
			eET_OthPar = 105,
			eET_MTDiv = 106,
			eET_SPUnc = 107,
			eET_SPCan = 108,
			eET_SPSub = 109,
			eET_SPCle = 110,
			eET_SP1970 = 111,
			eET_SPCom = 112,
			eET_SPDon = 113,
			eET_SPBIC = 114,
			eET_SPDNS = 115,
			eET_SPSti = 116,
			eET_SPEndSti = 117,
			eET_SPBapSti = 118,
			eET_AllSti = 119,
			eET_BapUnc = 120,
			eET_BapSub = 121,
			eET_BapCle = 122,
			eET_Bap1970 = 123,
			eET_BapCom = 124,
			eET_BapDon = 125,
			eET_BapSti = 126,
			eET_BapEndSti = 127,
			eET_BapChi = 128,
			eET_BapEndChi = 129,
			eET_BapInf = 130,
			eET_BapEndInf = 131,
			eET_EndUnc = 132,
			eET_EndSub = 133,
			eET_EndCle = 134,
			eET_End1970 = 135,
			eET_EndCom = 136,
			eET_EndDon = 137,
			eET_EndSti = 138,
			eET_EndChi = 139,
			eET_EndInf = 140,
			eET_SSUnc = 141,
			eET_SSCan = 142,
			eET_SSSub = 143,
			eET_SSCle = 144,
			eET_SS1970 = 145,
			eET_SSCom = 146,
			eET_SSDon = 147,
			eET_SSDNS = 148,
			eET_SSDNSCan = 149,
			eET_Dead = 150,
			eET_DeathChi = 151,
			eET_DeathInf = 152,
			eET_DeathSti = 153,
			eET_BatchM = 154,
			eET_REFNM = 155,
			eET_MarTO = 156,
			eET_NevMar = 157,
			eET_NoChild = 158,
			eET_ChBiol = 159,
			eET_LInit = 160,
			eET_MdCnd = 161,
			eET_Dest = 162,
			eET_Orig = 163

		}

		#endregion

		#region Structures

        /// <summary>
        /// startAddress and endAddress bound one 8192-byte block in the file. offset is what
        /// bufferAddress subtracts from a file position inside that block before adding the type's
        /// NameTypeOffset.
        /// </summary>
        private struct name_block_index
        {
            internal int startAddress;
            internal int endAddress;
            internal int offset;
        }

		#endregion
        #endregion

        #region "Constructors / Destructors"
        /// <summary>
        /// Reads the date display options from an ini file under the roaming ApplicationData
        /// folder. A missing file sets all four options to -1, and an existing file without the
        /// DOrder key leaves them at 0. A non-numeric value makes Int16.Parse throw out of the
        /// constructor.
        /// </summary>
        public cAQDataAccess(IExtDataService parentService)
			: base(parentService)
		{
			
			mcblDoc = new CDocument();
            string iniFile= Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                + @"\Incline Software\Ancestral Quest\ancquest.INI";
            if (System.IO.File.Exists(iniFile))
            {
                _ancquestINI = new IniFile(iniFile);
                if (_ancquestINI.KeyExists("DOrder", "Options"))
                {
                    DOrder = Int16.Parse(_ancquestINI.Read("DOrder", "Options"));
                    DDay = Int16.Parse(_ancquestINI.Read("DDay", "Options"));
                    DMM = Int16.Parse(_ancquestINI.Read("DMM", "Options"));
                    DSep = Int16.Parse(_ancquestINI.Read("DSep", "Options"));
                }
            }
            else
            {
                DOrder = -1;
                DDay = -1;
                DMM = -1;
                DSep = -1;
            }
        }
		#endregion

        #region "Public and Internal Methods"
        /// <summary>
        /// Returns true in every case. Errors during the close are reported inside ConnectionClose
        /// and are not passed back.
        /// </summary>
        public override bool Close()
        {
            ConnectionClose();
            return true;
        }

        /// <summary>
        /// Releases the name-buffer reader first, then the file reader. Setting NameBuffer to null
        /// sends later Lookup* calls back to the file, and setting AQRdr to null makes
        /// ConnectionStateGet report Broken.
        /// </summary>
        public override void ConnectionClose()
        {
            try
            {
                if (BufrRdr != null)
                {
                    memStream.Close();
                    BufrRdr.Close();
                    memStream.Dispose();
                    BufrRdr.Dispose();
                    BufrRdr = null;
                    NameBuffer = null;
                }
                if (AQRdr != null)
                {
                    AQRdr.Close();
                    AQRdr.Dispose();
                }
                AQRdr = null;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to close the Ancestral Quest file.", "Contact Fenvalix Support", ex.Message, true);
            }
        }

        /// <summary>
        /// Opens the file read-only while letting other processes keep it open for writing. It then
        /// checks the header and loads the cluster summary and each cluster's block map. It returns
        /// false for a bad header code, a failed map block or an exception, and a sharing failure
        /// gets its own message.
        /// </summary>
        private bool ConnectionOpen(string filePath)
        {
            bool result = false;
            if (String.IsNullOrEmpty(filePath))
            {
                return result;
            }
            try
            {
                FileStream abd = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                AQRdr = new BinaryReader(abd, Encoding.UTF8, true);
                // LoadFileHead returns -2 for a wrong signature, -3 for an older version and -4
                // for a newer one. Any other value lets the load continue.
                int fhStatus = LoadFileHead();
                switch (fhStatus)
                {
                    case -2:
                        _dialogService.ShowErrorMessage("This is not a properly formatted Ancestral Quest file.","Invalid Ancestral Quest File",null);
                        return false;
                    case -3:
                        _dialogService.ShowErrorMessage("Fenvalix does not support reading this older Ancestral Quest file.  Update Ancestral Quest.","Unsupported Ancestral Quest File",null);
                        return false;
                    case -4:
                        _dialogService.ShowErrorMessage("Fenvalix does not support this newer version of Ancestral Quest.  Use latest Fenvalix version.","Unsupported Ancestral Quest File",null);
                        return false;
                    default:
                        // The cluster summary must load before the per-cluster maps, and both must
                        // load before any record lookup, because FindRecordPosition reads FDBMap
                        // and FMapBlocks.
                        LoadDBMap();
                        // map_block_count from the header is the number of clusters. Each cluster
                        // has its own map block at the start of its 64 MiB span.
                        for (int bLp = 0; bLp < FFileHead.map_block_count; bLp++)
                        {
                            if (!LoadMapBlock(bLp))
                            {
                                return false;
                            }
                        }
                        break;

                }
            }
            catch (Exception ex)
            {
                // The low 16 bits of HResult equal 32 for the Windows sharing-violation code,
                // which is reported as the file being open elsewhere.
                if ((ex.HResult & 0xFFFF) == 32)
                {
                    _dialogService.ShowErrorMessage("The Ancestral Quest file must be closed for Fenvalix to read it.", "File in Use Error", null);
                }
                else
                {
                    _dialogService.ShowExceptionMessage("An error occurred while attempting to open the Ancestral Quest file", "Contact Fenvalix Support", ex.Message, true);
                    LogUtil.Log("Error opening AQ file: ", filePath, ELogPriority.Error);
                    LogUtil.LogException(ex);
                }
                return result;
            }
            LogUtil.Log("Reading file: ", filePath, ELogPriority.Information);
            result = true;
            return result;
        }

        /// <summary>
        /// Only checks whether AQRdr exists; it does not probe the underlying stream.
        /// </summary>
        public override ConnectionState ConnectionStateGet()
        {
            ConnectionState constate = ConnectionState.Broken;
            try
            {
                if (AQRdr != null)
                {
                    constate = ConnectionState.Open;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to get the connection status to the Ancestral Quest file.","Contact Fenvalix Support", ex.Message, true);
            }

            return constate;
        }

        /// <summary>
        /// Records the path and file type before opening. It clears both when the file does not
        /// exist, so callers see None for a missing file.
        /// </summary>
        public override bool Open(string afilepath)
        {
            if (File.Exists(afilepath))
            {
                this.FilePath = afilepath;
                this.ExtFileType = EFileInterfaceType.AncQuest;
                return ConnectionOpen(FilePath);
            }
            else
            {
                _dialogService.ShowErrorMessage(String.Format("{0}\r\nDoes not exist.",afilepath), "Data File Error", null);
                this.FilePath = "";
                this.ExtFileType = EFileInterfaceType.None;
                return false;
            }
        }

        /// <summary>
        /// With forceReread, closes and reopens the file so the base class reloads from fresh maps.
        /// The map lists and NameTypeOffset are emptied here because LoadMapBlock reuses existing
        /// entries and SetupNameBuffer only appends.
        /// </summary>
        public override ChangeTrackingCollection<DTMGridModelVM> GetDTMGridData(ESyncType rootType, bool forceReread, bool log)
        {
            if (forceReread)
            {
                this.Close();
                FBlkCounts.Clear();
                FMapBlocks.Clear();
                if (FSIDDict != null) FSIDDict.Clear();
                if (CiteLnkDict != null) CiteLnkDict.Clear();
                if (CiteDict != null) CiteDict.Clear();
                NameTypeOffset.Clear();
                this.Open(strFilePath);
            }
            return base.GetDTMGridData(rootType, forceReread, log);
        }
		/// <summary>
		/// Must run after the cluster maps are loaded, because the buffer size and block positions
		/// come from FBlkCounts and FMapBlocks. Each LoadNameBuffer call writes its type's region
		/// at the offset SetupNameBuffer reserved.
		/// </summary>
		private void SetupNames()
		{
            SetupNameBuffer();
            LoadNameBuffer(nameType.Name);
			LoadNameBuffer(nameType.PlaceName);
			LoadNameBuffer(nameType.DateName);
			LoadNameBuffer(nameType.OtherName);
			LoadNameBuffer(nameType.MiscName);
			LoadNameBuffer(nameType.DataName);
			// A non-writable stream over the finished buffer, created only after every region is
			// filled. Name lookups only seek and read it.
			memStream = new MemoryStream(NameBuffer, false);
			BufrRdr = new BinaryReader(memStream);
		}

        /// <summary>
        /// Creates the six empty tables. Their order matters: GetMarriageChain looks for
        /// tblMarriages at index 3 and GetGuidChain looks for tblGUID at index 4 to decide whether
        /// to read tables or the file.
        /// </summary>
        protected override void ConstructDataSet()
        {
            // Reset so that the maxima reflect only the load that follows.
            _maxIndivID = 0;
            _maxSourceID = 0;
            _maxRepositoryID = 0;
            dsDataSet = new DataSet();

            DataTable tblPeople = new DataTable("tblPeople");
            tblPeople.Columns.Add("PersonID", typeof(int));
            tblPeople.Columns.Add("LinkedID", typeof(int));
            tblPeople.Columns.Add("UniqueID", typeof(string));
            tblPeople.Columns.Add("Surname", typeof(string));
            tblPeople.Columns.Add("GivenT", typeof(string));
            tblPeople.Columns.Add("Given", typeof(string));
            tblPeople.Columns.Add("Prefix", typeof(string));
            tblPeople.Columns.Add("Suffix", typeof(string));
            tblPeople.Columns.Add("Nickname", typeof(string));
            tblPeople.Columns.Add("Alias", typeof(string));
            tblPeople.Columns.Add("MarriedNames", typeof(string));
            tblPeople.Columns.Add("BirthYear", typeof(string));
            tblPeople.Columns.Add("BirthLoc", typeof(string));
            tblPeople.Columns.Add("MarriageYear", typeof(string));
            tblPeople.Columns.Add("MarriageLoc", typeof(string));
            tblPeople.Columns.Add("MarriageSpouse", typeof(string));
            tblPeople.Columns.Add("DeathYear", typeof(string));
            tblPeople.Columns.Add("DeathLoc", typeof(string));
            tblPeople.Columns.Add("Sex", typeof(string));
            tblPeople.Columns.Add("RefNo", typeof(string));
            tblPeople.Columns.Add("AFN", typeof(string));
            tblPeople.Columns.Add("FSID", typeof(string));
            tblPeople.Columns.Add("UID", typeof(string));
            tblPeople.Columns.Add("UpdtdDate", typeof(string));
            tblPeople.Columns.Add("Remarks", typeof(string));
            // The P-prefixed columns keep raw record numbers from the individual record.
            // FillMarriages and GetListSourceIDsFromSubjectID later walk chains from them.
            tblPeople.Columns.Add("PCitLink", typeof(int));
            tblPeople.Columns.Add("PBirthCitLnk", typeof(int));
            tblPeople.Columns.Add("PBaptismCitLnk", typeof(int));
            tblPeople.Columns.Add("PDeathCitLnk", typeof(int));
            tblPeople.Columns.Add("PBurialCitLnk", typeof(int));
            tblPeople.Columns.Add("PUDEvent", typeof(int));
            tblPeople.Columns.Add("PFamilyLink", typeof(int));
            tblPeople.Columns.Add("PMarriage", typeof(int));
            tblPeople.Columns.Add("PMarriedName", typeof(int));
            dsDataSet.Tables.Add(tblPeople);

            DataTable tblSource = new DataTable("tblSource");
            tblSource.Columns.Add("SourceID", typeof(int)).AutoIncrement = false;
            tblSource.Columns.Add("ExternalID", typeof(int));
            tblSource.Columns.Add("SourceTitle", typeof(string));
            tblSource.Columns.Add("SourceAuthor", typeof(string));
            tblSource.Columns.Add("SourceLabel", typeof(string));
            tblSource.Columns.Add("URL", typeof(string));
            tblSource.Columns.Add("BulkCapture", typeof(string));
            tblSource.Columns.Add("SrcPubl", typeof(string));
            tblSource.Columns.Add("SrcNote", typeof(string));
            tblSource.Columns.Add("FilingRef", typeof(string));
            tblSource.Columns.Add("SrcMPub", typeof(string));
            tblSource.Columns.Add("SrcRollNum", typeof(string));
            tblSource.Columns.Add("SrcCallNum", typeof(string));
            tblSource.Columns.Add("Repository Name", typeof(string));
            tblSource.Columns.Add("TemplateCode", typeof(string));
            tblSource.Columns.Add("Document Type", typeof(string));
            tblSource.Columns.Add("UseStandard", typeof(int));
            // This column is long here, while tblRepos.IDAR is int. Readers of this column unbox
            // it as long before narrowing it.
            tblSource.Columns.Add("IDAR", typeof(long));
            tblSource.Columns.Add("SourceName", typeof(string));
            tblSource.Columns.Add("Pmmedia", typeof(int));
            tblSource.Columns.Add("Pcitation", typeof(int));
            // The byte offset of the source record in the file, as captured by
            // ProcessNextSourceInBlock.
            tblSource.Columns.Add("FilePos", typeof(int));
            dsDataSet.Tables.Add(tblSource);
            tblSource.PrimaryKey = new DataColumn[] { tblSource.Columns["SourceID"] };

            DataTable tblRepos = new DataTable("tblRepos");
            tblRepos.Columns.Add("IDAR", typeof(int));
            tblRepos.Columns.Add("AddrName", typeof(string));
            tblRepos.Columns.Add("Address1", typeof(string));
            tblRepos.Columns.Add("Address2", typeof(string));
            tblRepos.Columns.Add("City", typeof(string));
            tblRepos.Columns.Add("State", typeof(string));
            tblRepos.Columns.Add("ZipCode", typeof(string));
            tblRepos.Columns.Add("Country", typeof(string));
            tblRepos.Columns.Add("Phone1", typeof(string));
            tblRepos.Columns.Add("Phone2", typeof(string));
            tblRepos.Columns.Add("Email", typeof(string));
            tblRepos.Columns.Add("HomePage", typeof(string));
            tblRepos.Columns.Add("AddrNotes", typeof(string));
            dsDataSet.Tables.Add(tblRepos);
            tblRepos.PrimaryKey = new DataColumn[] { tblRepos.Columns["IDAR"] };

            DataTable tblMarriages = new DataTable("tblMarriages");
            // MarrID is the marriage record number. The next-marriage columns let GetMarriage walk
            // each partner's chain from the table.
            tblMarriages.Columns.Add("MarrID", typeof(int)).AutoIncrement = false;
            tblMarriages.Columns.Add("HusbID", typeof(int));
            tblMarriages.Columns.Add("WifeID", typeof(int));
            tblMarriages.Columns.Add("OldestChildID", typeof(int));
            tblMarriages.Columns.Add("HusbNextMarrID", typeof(int));
            tblMarriages.Columns.Add("WifeNextMarrID", typeof(int));
            tblMarriages.Columns.Add("MarrDate", typeof(string));
            tblMarriages.Columns.Add("MarrLoc", typeof(string));
            tblMarriages.Columns.Add("Note", typeof(string));
            tblMarriages.Columns.Add("Pcit_lnk", typeof(int));
            tblMarriages.Columns.Add("Pmmed", typeof(int));
            dsDataSet.Tables.Add(tblMarriages);
            tblMarriages.PrimaryKey = new DataColumn[] { tblMarriages.Columns["MarrID"] };

            DataTable tblGUID = new DataTable("tblGUID");
            // GUIDID is the identifier's record number and NextGUIDID is its successor, 0 at the
            // end of the chain. GetGUID follows this chain.
            tblGUID.Columns.Add("GUIDID", typeof(int)).AutoIncrement = false;
            tblGUID.Columns.Add("GUID", typeof(string));
            tblGUID.Columns.Add("NextGUIDID", typeof(int));
            dsDataSet.Tables.Add(tblGUID);
            tblGUID.PrimaryKey = new DataColumn[] { tblGUID.Columns["GUIDID"] };

            DataTable tblNotes = new DataTable("tblNotes");
            // NoteID is the note segment's record number. NextNoteID links the continuation
            // segments that GetNote joins.
            tblNotes.Columns.Add("NoteID", typeof(int)).AutoIncrement = false;
            tblNotes.Columns.Add("Text", typeof(string));
            tblNotes.Columns.Add("NextNoteID", typeof(int));
            dsDataSet.Tables.Add(tblNotes);
            tblNotes.PrimaryKey = new DataColumn[] { tblNotes.Columns["NoteID"] };
        }

		/// <summary>
		/// Sizes NameBuffer to hold every block of the six name types across all clusters, and
		/// records where each type's region starts. Example: 10 name blocks and 3 place-name blocks
		/// give offsets 0 and 81920 for the first two types, and those two regions alone take
		/// 106496 bytes.
		/// </summary>
		private void SetupNameBuffer()
		{
			int addAdjust = 0;
			int nameBlockTotal;
			int bufferOffset = 0;

			foreach (nameType nt in Enum.GetValues(typeof(nameType)))
			{
                nameBlockTotal = 0;
                int fmbIndex;
				switch (nt)
				{
					case nameType.Name:
                        // The block-type value minus one indexes the per-cluster count arrays.
                        fmbIndex = (int)TRecID.A16_NAME_RECORD - 1;
						break;
					case nameType.PlaceName:
                        fmbIndex = (int)TRecID.A16_PLACE_NAME_RECORD - 1;
						break;
					case nameType.DateName:
                        fmbIndex = (int)TRecID.A16_DATE_NAME_RECORD - 1;
						break;
					case nameType.OtherName:
                        fmbIndex = (int)TRecID.A16_OTHER_NAME_RECORD - 1;
						break;
					case nameType.MiscName:
                        fmbIndex = (int)TRecID.A16_MISC_NAME_RECORD - 1;
						break;
					case nameType.DataName:
                        fmbIndex = (int)TRecID.A16_DATA_NAME_RECORD - 1;
						break;
					default:
						return;


				}
				foreach (int[] ia in FBlkCounts)
				{
					nameBlockTotal += ia[fmbIndex];
				}
                // Offsets are added in nameType order, so NameTypeOffset[(int)nt] is this type's
                // start only if the list began empty.
                NameTypeOffset.Add(addAdjust);
				addAdjust += nameBlockTotal * A16_BLOCK_TOTAL_SIZE;
				bufferOffset += nameBlockTotal * A16_BLOCK_TOTAL_SIZE;

			}
			NameBuffer = new byte[bufferOffset];
		}

		/// <summary>
		/// Copies each block of one name type into its reserved region of NameBuffer, cluster by
		/// cluster in map order. For each block it records the file range it came from and the
		/// running total of file bytes skipped between copied blocks.
		/// </summary>
		private void LoadNameBuffer(nameType nameType)
		{
			int lastAddr = -1;
			int lstAddrInc = 0;
			// This type's region start, as reserved by SetupNameBuffer.
			int buffoffset = NameTypeOffset[(int)nameType];
			int length = A16_BLOCK_TOTAL_SIZE;
            NameIndex[(int)nameType] = new List<name_block_index>();
			int fmbIndex;
			switch (nameType)
			{
				case nameType.Name:
					fmbIndex = (int)TRecID.A16_NAME_RECORD - 1;  // zero based array index - for FBlkCounts
					break;
				case nameType.PlaceName:
					fmbIndex = (int)TRecID.A16_PLACE_NAME_RECORD - 1;  // zero based array index - for FBlkCounts
					break;
				case nameType.DateName:
					fmbIndex = (int)TRecID.A16_DATE_NAME_RECORD - 1;  // zero based array index - for FBlkCounts
					break;
				case nameType.OtherName:
					fmbIndex = (int)TRecID.A16_OTHER_NAME_RECORD - 1;  // zero based array index - for FBlkCounts
					break;
				case nameType.MiscName:
					fmbIndex = (int)TRecID.A16_MISC_NAME_RECORD - 1;  // zero based array index - for FBlkCounts
					break;
				case nameType.DataName:
					fmbIndex = (int)TRecID.A16_DATA_NAME_RECORD - 1;  // zero based array index - for FBlkCounts
					break;
				default:
					return;


			}
			// The block numbers for this type start at index FMapBlocks[cluster][fmbIndex] in the
			// same array.
			for (int mapCblk = 0; mapCblk < FFileHead.map_block_count; mapCblk++)
			{
				int fmbBlockRecs = FMapBlocks[mapCblk][fmbIndex];
				int blockOfCnt = FBlkCounts[mapCblk][fmbIndex];
				for (int recNo = 0; recNo < blockOfCnt; recNo++)
				{
					// The block number of the recNo-th block of this type in this cluster.
					int blockNo = FMapBlocks[mapCblk][fmbBlockRecs + recNo];
					// The block's address: header, cluster summary, the earlier clusters, then the
					// block index times 8192.
					int Pos = FFileHeadSize + FMapTotalsSize + (mapCblk * FClusterSize) + (blockNo * FBlockTotalSize);
					AQRdr.BaseStream.Seek(Pos, SeekOrigin.Begin);
					int bytesRead = AQRdr.BaseStream.Read(NameBuffer, buffoffset, length);
					// Adds the file bytes skipped between this block and the previous copied one;
					// the first block counts from position 0. Example: blocks at 100000 and 180000
					// get offsets 100000 and 100000 + (180000 - 108192) = 171808. Position 180005
					// then maps to buffer byte 8197, just past the first block's 8192 bytes.
					lstAddrInc += (Pos - (lastAddr + 1));
					// A short read is reported, but the loop goes on copying the remaining blocks.
					if (bytesRead != length)
					{
						_dialogService.ShowErrorMessage("Unexpected data block size in Ancestral Quest", "Contact Fenvalix support.", null);
					}
                    NameIndex[(int)nameType].Add(new name_block_index()
                    {
                        startAddress = Pos,
                        endAddress = Pos + length - 1,
                        offset = lstAddrInc
                    });
                    buffoffset += bytesRead;
					lastAddr = Pos + length - 1;
				}
			}
		}

		/// <summary>
		/// Converts a name's file position into its NameBuffer position by a linear search for the
		/// copied block that contains it. A position of 0 or below returns -1 with no message. A
		/// position outside every copied block returns -1 and shows an error dialog.
		/// </summary>
		private int bufferAddress(int filePos, nameType nameType)
		{
            int retval = -1;
            if (filePos <= 0) return retval;
            List<name_block_index> nextBlock = NameIndex[(int)nameType];
            for (int nbLp = 0; nbLp < nextBlock.Count; nbLp++)
            {
                if( filePos >= nextBlock[nbLp].startAddress && filePos <= nextBlock[nbLp].endAddress)
                {
                    retval = filePos - nextBlock[nbLp].offset + NameTypeOffset[(int)nameType];
                    return retval;
                }
            }
            _dialogService.ShowErrorMessage("Internal data buffer addressing error", "Contact Fenvalix support.", null);

			return retval;
		}

		/// <summary>
		/// Decodes a name record at the buffer position: a 'NAMZ' tag, 13 bytes this code skips, a
		/// 16-bit length, that many UTF-8 bytes and a trailing byte. Any other tag, or a length of
		/// 0 or less, gives an empty string.
		/// </summary>
		private string GetNameFromBuffer(int filePos, nameType nameType)
		{
			int bufferAddr = bufferAddress(filePos, nameType);
			if (bufferAddr == -1) return "";
			BufrRdr.BaseStream.Seek(bufferAddr, SeekOrigin.Begin);
			try
			{
				if (String.Compare(new string(this.BufrRdr.ReadChars(4)), "NAMZ", false) == 0)
				{
					this.BufrRdr.ReadInt32();
					this.BufrRdr.ReadInt32();
					this.BufrRdr.ReadInt32();
					this.BufrRdr.ReadByte();
					short nLen = this.BufrRdr.ReadInt16();
					if (nLen > 0)
					{
						byte[] bits = this.BufrRdr.ReadBytes(nLen);
						// Trailing and leading NUL padding is removed from the decoded text.
						string name = Encoding.UTF8.GetString(bits).Trim('\0');
						this.BufrRdr.ReadByte();
						return name;
					}
					else
					{
						this.BufrRdr.ReadByte();
					}
				}
				return "";
			}
			catch (Exception e)
			{
                string eMess = String.Format("Error reading {0} records", nameType.ToString());
                _dialogService.ShowExceptionMessage(eMess, "Contact Fenvalix Support", e.Message, true);
                return "";
			}

		}

		/// <summary>
		/// Uses the same decoding as GetNameFromBuffer but reads from the file. It saves AQRdr's
		/// position and seeks back before returning, so a caller can use it in the middle of a
		/// sequential record read.
		/// </summary>
		private string GetNameFromFile(int filePos, nameType nameType)
		{
			long sPos = AQRdr.BaseStream.Position;
			this.AQRdr.BaseStream.Seek(filePos, SeekOrigin.Begin);
			string sName = "";
			try
			{
				if (String.Compare(new string(this.AQRdr.ReadChars(4)), "NAMZ", false) == 0)
				{
					this.AQRdr.ReadInt32();
					this.AQRdr.ReadInt32();
					this.AQRdr.ReadInt32();
					this.AQRdr.ReadByte();
					short nLen = this.AQRdr.ReadInt16();
					if (nLen > 0)
					{
						byte[] bits = this.AQRdr.ReadBytes(nLen);
						sName = Encoding.UTF8.GetString(bits).Trim('\0');
						this.AQRdr.ReadByte();
					}
					else
					{
						this.AQRdr.ReadByte();
					}
				}
				AQRdr.BaseStream.Seek(sPos, SeekOrigin.Begin);
				return sName;
			}
			catch (Exception e)
			{
				string eMess = String.Format("Error reading {0} records", nameType.ToString());
				_dialogService.ShowExceptionMessage(eMess, "Contact Fenvalix Support", e.Message, true);
				return "";
			}

		}

		/// <summary>
		/// Splits a one-based record number into cluster, block number and zero-based slot. Example
		/// with 12 records per block: if cluster 0 holds 36 slots, record 40 becomes the 4th record
		/// of cluster 1, at block-list index (4 - 1) / 12 = 0 and slot 4 - 12 * 0 - 1 = 3. Returns
		/// false when any part falls outside its range.
		/// </summary>
		private bool FindCBR (int lRin, ref int iCluster, ref int iBlock, ref int iRec, int iRecType, int iRecsPerBlock)
		{
        int lSoFar = 0;
        iCluster = FindWhichCluster(lRin, iRecType, iRecsPerBlock, ref lSoFar);
        if (iCluster < 0 || iCluster >= A16_MAX_CLUSTERS) return false;

        int lWithinCluster = lRin - lSoFar;
		iBlock = FindWhichBlock(iCluster, lWithinCluster, iRecsPerBlock, iRecType);
		// Block 0 of a cluster is its map block, so data block numbers start at 1.
		if (iBlock < 1 || iBlock > A16_BLOCK_TOTAL_SIZE) return false;

        iRec = lWithinCluster - iRecsPerBlock * ((lWithinCluster - 1) / iRecsPerBlock) - 1;
        if (iRec < 0 || iRec > A16_BLOCK_DATA_SIZE) return false;

        return true;
		}

        // -------------------------------------
        //  FunctionName: FindRecordPosition
        //  Does: Given an LRIN & RecInfo tell where in file that record is
        private int FindRecordPosition(int lRin, int iRecType, int iRecSpacing, int iRecsPerBlock)
        {
        // Returns 0 for a record number below 1 or one that does not map to a valid cluster, block
        // and slot. Callers treat 0 as not found.
        int iCluster = 0;
        int iBlock = 0;
        int iRec = 0;

        if (lRin < 1) return 0;

        if (!FindCBR(lRin, ref iCluster, ref iBlock, ref iRec, iRecType, iRecsPerBlock))
        {
            return 0;
        }

        // Example: slot 4 of a 174-byte type in cluster 0, block 7, lies at 10240 + 7 * 8192 + 4 *
        // 174 = 68280.
        return FFileHeadSize + FMapTotalsSize + iCluster * FClusterSize + iBlock * FBlockTotalSize + iRec * iRecSpacing;
	}

		/// <summary>
		/// Looks up the file block number of a record's block within its cluster: the type's start
		/// index in FMapBlocks plus (record - 1) / records per block. Returns -1 when that index
		/// falls outside the block-number area, 40 through 8231.
		/// </summary>
		private int FindWhichBlock(int iCluster, int lRin, int iRecsPerBlock, int iRecType)
		{
			int result;
			int[] FMappedBlock = this.FMapBlocks[iCluster];
			int j = FMappedBlock[iRecType - 1] + (lRin - 1) / iRecsPerBlock;
			if (j < this.FMaxBlockTypes || j >= this.FMaxBlockTypes + this.FBlockTotalSize)
			{
				result = -1;
			}
			else
			{
				result = FMappedBlock[j];
			}
			return result;
		}

        /// <summary>
        /// Walks the clusters, subtracting each one's capacity for this type (its FDBMap block
        /// count times records per block), until the record number fits. lSoFar returns the number
        /// of records in earlier clusters. Example: 3 individual blocks in cluster 0 hold 36
        /// records, so record 40 gives cluster 1 with lSoFar 36.
        /// </summary>
        private int FindWhichCluster(int lRin, int iRecType, int iRecsPerBlock, ref int lSoFar)
        {
        int iCluster = 0;
        int lTotInLast = 0;


            while (lRin > lTotInLast + FDBMap[A16_MAX_BLOCK_TYPES * iCluster + iRecType - 1] * iRecsPerBlock)
            {

                lTotInLast += FDBMap[A16_MAX_BLOCK_TYPES * iCluster + iRecType - 1] * iRecsPerBlock;

                iCluster++;
                // Running past the last cluster returns FMaxClusters with lSoFar 0, and FindCBR
                // rejects that cluster.
                if (iCluster >= FMaxClusters)
                {
                    // -----------
                    // Oops!
                    // -----------
                    lTotInLast = 0;
                    break;
                }
            }
            lSoFar = lTotInLast;
            return iCluster;
        }

        /// <summary>
        /// Reads the fixed header fields by offset: signature at 0, version text at 8, individual
        /// block count at 20, family block count at 276, and the two map counts at 320 and 324.
        /// Returns 1 on success, -2 for a bad signature, and -3 or -4 when the version text sorts
        /// before or after 3600.
        /// </summary>
        private int LoadFileHead()
        {
            // the file headers are 2048 bytes long.
            AQRdr.BaseStream.Seek(0L, SeekOrigin.Begin);
            FFileHead.ident = this.AQRdr.ReadChars(8);
            FFileHead.dbver = this.AQRdr.ReadChars(4);
            this.AQRdr.ReadBytes(8);
            FFileHead.IndivBlkCount = this.AQRdr.ReadInt32();
            this.AQRdr.ReadBytes(252);
            FFileHead.FamBlkCount = this.AQRdr.ReadInt32();
            this.AQRdr.ReadBytes(A16_MAX_BLOCK_TYPES);
            FFileHead.map_count = this.AQRdr.ReadInt32();
            FFileHead.map_block_count = this.AQRdr.ReadInt32();
            var strBuilder = new StringBuilder();
            foreach (char c in FFileHead.dbver)
            {
                strBuilder.Append(c);
            }
            string strFileHeadVer = strBuilder.ToString();

            if (FFileHead.ident[0] != 'A' || FFileHead.ident[1] != 'Q')
            {
                return -2;
            }
            if (FFileHead.ident[4] != '1' || FFileHead.ident[5] != '0')
            {
                return -2;
            }
            // For four-digit text this comparison orders versions the same way as numbers, so
            // '3500' gives -3.
            if(String.Compare(strFileHeadVer,A16_DB_VERSION_OLDEST,false) < 0)
            {
                return -3;
            }
            if(String.Compare(strFileHeadVer, A16_DB_VERSION_OLDEST, false) > 0)
            {
                return -4;
            }

            return 1;
        }

        /// <summary>
        /// Reads the 8192-byte cluster summary as 4096 shorts. With 40 types per cluster, 102
        /// clusters use 4080 of those entries.
        /// </summary>
        private void LoadDBMap()
        {
            // Reads the rest of the header block containing
            // the cluster style map
            AQRdr.BaseStream.Seek(A16_HEADER_SIZE, SeekOrigin.Begin);
            this.FDBMap = new short[A16_MAP_TOTALS_SIZE / 2];
            for (int i = 0; i < (A16_MAP_TOTALS_SIZE / 2); i++)
            {
                this.FDBMap[i] = this.AQRdr.ReadInt16();
            }
        }

		/// <summary>
		/// Reads one cluster's 8192-byte map, where byte i is the type of block i. It turns the map
		/// into per-type counts and per-type lists of block numbers, and returns false when byte 0
		/// is not the map record type.
		/// </summary>
		private bool LoadMapBlock(int iCluster)
		{
			byte[] mapBlock = new byte[A16_MAP_TOTALS_SIZE];
			int blockTotal;
			int[] mapElement;
			int[] blockcount;
			int[] aMapBlock = new int[A16_MAX_BLOCK_TYPES];
			blockTotal = FFileHeadSize + FMapTotalsSize + iCluster * FClusterSize;
			AQRdr.BaseStream.Seek(blockTotal, SeekOrigin.Begin);
			mapBlock = this.AQRdr.ReadBytes(A16_MAP_TOTALS_SIZE);
			// Byte 0 of a valid map is the map block's own type, 11.
			if (mapBlock[0] != (byte)TRecID.A16_MAP_RECORD)
			{
				return false;
			}
			// The lists grow to include this cluster. Arrays that already exist are reused and
			// overwritten on a reload.
			while (FMapBlocks.Count <= iCluster)
			{
				mapElement = new int[A16_MAP_TOTALS_SIZE + A16_MAX_BLOCK_TYPES];
				FMapBlocks.Add(mapElement);
			}
			mapElement = FMapBlocks[iCluster];
			while (FBlkCounts.Count <= iCluster)
			{
				blockcount = new int[A16_MAX_BLOCK_TYPES];
				FBlkCounts.Add(blockcount);
			}
			blockcount = FBlkCounts[iCluster];
			for (int i = 0; i < A16_MAX_BLOCK_TYPES; i++)
			{
				blockcount[i] = 0;
			}
			for (int i = 0; i < A16_MAP_TOTALS_SIZE; i++)
			{
				// Type bytes 1–40 are counted and 0 is ignored. Any byte above 40 fails the
				// cluster load with a message.
				if (mapBlock[i] > 0 && mapBlock[i] <= A16_MAX_BLOCK_TYPES)
				{
					blockcount[mapBlock[i] - 1]++;
				}
				else if (mapBlock[i] > 0)
				{
					this._dialogService.ShowErrorMessage("Illegal data block type in Ancestral Quest file.", "Read Failure");
					return false;
				}
			}
			blockTotal = 0;
			// Turns the counts into start indices. Example: counts 1, 3 and 0 for the first three
			// types give starts 40, 41, 44, and then 44 for the fourth type.
			for (int i = 0; i < A16_MAX_BLOCK_TYPES; i++)
			{
				mapElement[i] = blockTotal + A16_MAX_BLOCK_TYPES;
				blockTotal += blockcount[i];
			}
			for (int i = 0; i < A16_MAX_BLOCK_TYPES; i++)
			{
				aMapBlock[i] = 0;
			}
			// Starts at block 1 so the map block itself is never listed. Bytes 2 through 40 are
			// placed at their type's start plus the number of that type already placed, and 0
			// bytes are skipped.
			for (int i = 1; i < A16_MAP_TOTALS_SIZE; i++)
			{
				blockTotal = mapBlock[i] - 1;
				if (blockTotal > 0 && blockTotal < A16_MAX_BLOCK_TYPES)
				{
					mapElement[mapElement[blockTotal] + aMapBlock[blockTotal]] = i;
					aMapBlock[blockTotal]++;
				}
				else if (blockTotal >= 0)
				{
					_dialogService.ShowWarningMessage("Invalid data block type found.", "Error loading file blocks.");
				}
			}
			mapBlock = null;
			return true;

		}

        #region File Reading Partial Methods

        /// <summary>
        /// Scans every NFS-data block of every cluster and numbers the record slots consecutively
        /// from 1 in scan order, adding identifiers to a fresh FSIDDict. The number also advances
        /// for deleted and empty slots.
        /// </summary>
        private void BuildFSIDDictionary()
        {
            this.FSIDDict = new Dictionary<int, string>();
            int fsRIN = 1;
            for (int iLoopCl = 0; iLoopCl < FFileHead.map_block_count; iLoopCl++)
            {
                // The start index of this cluster's NFS-data block numbers in FMapBlocks.
                int nameblk = FMapBlocks[iLoopCl][(int)TRecID.A16_NFS_DATA_RECORD - 1];
                int Pos = FFileHeadSize + FMapTotalsSize + FBlockTotalSize + iLoopCl * FClusterSize;

                if (FBlkCounts[iLoopCl][(int)TRecID.A16_NFS_DATA_RECORD - 1] > 0)
                {
                    AQRdr.BaseStream.Seek(Pos, SeekOrigin.Begin);
                }
                int blk_cnt = FBlkCounts[iLoopCl][(int)TRecID.A16_NFS_DATA_RECORD - 1];
                for (int iLoopBl = 0; iLoopBl < blk_cnt; iLoopBl++)
                {
                    int nextBlock = FMapBlocks[iLoopCl][nameblk + iLoopBl];
                    Pos = FFileHeadSize + FMapTotalsSize + iLoopCl * FClusterSize + nextBlock * FBlockTotalSize;
                    // The last start offset that still leaves room for a whole 92-byte record in
                    // the 8192-byte block.
                    int lastRec = Pos + FBlockTotalSize - A16_NFS_DATA_SIZE;
                    AQRdr.BaseStream.Seek(Pos, SeekOrigin.Begin);
                    bool iFound = true;
                    while (iFound && Pos <= lastRec)
                    {
                        // A read failure returns false, which ends the scan of this block only.
                        iFound = ProcessNextFSIDInBlock(ref Pos, fsRIN);
                        fsRIN += 1;
                    }
                }
            }

        }
        /// <summary>
        /// Reads the next 92-byte record at the reader's current position: 4 skipped bytes, a
        /// delete flag, one byte, a type byte, 13 skipped bytes, two 4-character halves and 64
        /// trailing bytes. The reads move the reader by the same 92 bytes that iFilePos advances.
        /// </summary>
        private bool ProcessNextFSIDInBlock(ref int iFilePos, int fsRIN)
        {
            try
            {
                this.AQRdr.ReadBytes(4);
                byte bDelete = this.AQRdr.ReadByte();
                this.AQRdr.ReadByte();
                byte bFSKIDType = this.AQRdr.ReadByte();
                this.AQRdr.ReadBytes(13);
                //Only 8 character IDs are of interest 
                char[] sPersonID = this.AQRdr.ReadChars(4);
                char[] sFTID = this.AQRdr.ReadChars(4);
                this.AQRdr.ReadBytes(64);// Reserved, xref, citation
                if (bDelete != 'D' && bFSKIDType > 0)
                {
                    // Joins the halves with a dash and removes NULs; for example, 'ABCD' and
                    // 'EFGH' give 'ABCD-EFGH'.
                    string iFSID = (new string(sPersonID) + "-" + new string(sFTID)).Trim('\0');
                    if (!String.IsNullOrEmpty(iFSID))
                    {
                        // The record number rises by one for each call, so Add never meets a
                        // duplicate key within one build.
                        FSIDDict.Add(fsRIN, iFSID);
                    }
                }
                iFilePos += A16_NFS_DATA_SIZE;
                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading FamilySearch data records","Contact Fenvalix Support", ex.Message, true);
                return false;
            }
        }
        /// <summary>
        /// Reads one NFS-data record directly by record number, using the same layout, and restores
        /// the reader position afterwards. Returns empty for a record flagged 'D', a record with
        /// type 0, or a read error.
        /// </summary>
        private string GetFSIDFromFile(int iFileRecNo)
        {
            int Pos = FindRecordPosition(iFileRecNo, (int)TRecID.A16_NFS_DATA_RECORD, A16_NFS_DATA_SIZE, A16_NFS_DATA_PER_BLOCK);
            long sPos = AQRdr.BaseStream.Position;
            string iFSID = "";
            try
            {
                AQRdr.BaseStream.Seek(Pos, SeekOrigin.Begin);
                AQRdr.ReadBytes(4);
                byte bDelete = this.AQRdr.ReadByte();
                this.AQRdr.ReadByte();
                byte bFSKIDType = this.AQRdr.ReadByte();
                this.AQRdr.ReadBytes(13);
                //Only 8 character IDs are of interest 
                char[] sPersonID = this.AQRdr.ReadChars(4);
                char[] sFTID = this.AQRdr.ReadChars(4);
                this.AQRdr.ReadBytes(64);// Reserved, xref, citation
                if (bDelete != 'D' && bFSKIDType > 0)
                    iFSID = (new string(sPersonID) + "-" + new string(sFTID)).Trim('\0');
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading FamilySearch data records", "Contact Fenvalix Support", ex.Message, true);
            }
            AQRdr.BaseStream.Seek(sPos, SeekOrigin.Begin);
            return iFSID;
        }

        /// <summary>
        /// Scans all citation-link blocks, numbering the slots from 1 across clusters, and keeps
        /// links whose owner type is nonzero and not 'Y'. ReadCitationLink seeks to each computed
        /// position, so this scan does not depend on where the reader stands.
        /// </summary>
        private void BuildCiteLinkDictionary()
        {
            this.CiteLnkDict = new Dictionary<int, aq_cit_link>();
            int clRIN = 1;
            for (int iLoopCl = 0; iLoopCl < FFileHead.map_block_count; iLoopCl++)
            {
                int nameblk = FMapBlocks[iLoopCl][(int)TRecID.A16_CIT_LINK_RECORD - 1];
                int Pos = FFileHeadSize + FMapTotalsSize + FBlockTotalSize + iLoopCl * FClusterSize;

                if (FBlkCounts[iLoopCl][(int)TRecID.A16_CIT_LINK_RECORD - 1] > 0)
                {
                    AQRdr.BaseStream.Seek(Pos, SeekOrigin.Begin);
                }
                int blk_cnt = FBlkCounts[iLoopCl][(int)TRecID.A16_CIT_LINK_RECORD - 1];
                for (int iLoopBl = 0; iLoopBl < blk_cnt; iLoopBl++)
                {
                    int nextBlock = FMapBlocks[iLoopCl][nameblk + iLoopBl];
                    Pos = FFileHeadSize + FMapTotalsSize + iLoopCl * FClusterSize + nextBlock * FBlockTotalSize;
                    int lastRec = Pos + FBlockTotalSize - A16_CIT_LINK_SIZE;
                    bool iFound = true;
                    while (iFound && Pos <= lastRec)
                    {
                        iFound = ProcessNextCiteLinkInBlock(ref Pos, clRIN);
                        clRIN += 1;
                    }
                }
            }

        }
        private bool ProcessNextCiteLinkInBlock(ref int iFilePos, int clRIN)
        {
            try
            {
                aq_cit_link cLink = ReadCitationLink(iFilePos);
                if (cLink.owner_type != 'Y' && cLink.owner_type > 0)
                {
                    CiteLnkDict.Add(clRIN, cLink);
                }
                iFilePos += A16_CIT_LINK_SIZE;

                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading Citation Link data records", "Contact Fenvalix Support", ex.Message, true);
                return false;
            }
        }

        /// <summary>
        /// The same scan over citation blocks, keeping records whose deleted field is 'N'.
        /// ReadSouceCitationChain and SourceCollectionFromCitationLinks then walk citations in
        /// memory.
        /// </summary>
        private void BuildCitationDictionary()
        {
            this.CiteDict = new Dictionary<int, aq_citation>();
            int cRIN = 1;
            for (int iLoopCl = 0; iLoopCl < FFileHead.map_block_count; iLoopCl++)
            {
                int nameblk = FMapBlocks[iLoopCl][(int)TRecID.A16_CITATION_RECORD - 1];
                int Pos = FFileHeadSize + FMapTotalsSize + FBlockTotalSize + iLoopCl * FClusterSize;

                if (FBlkCounts[iLoopCl][(int)TRecID.A16_CITATION_RECORD - 1] > 0)
                {
                    AQRdr.BaseStream.Seek(Pos, SeekOrigin.Begin);
                }
                int blk_cnt = FBlkCounts[iLoopCl][(int)TRecID.A16_CITATION_RECORD - 1];
                for (int iLoopBl = 0; iLoopBl < blk_cnt; iLoopBl++)
                {
                    int nextBlock = FMapBlocks[iLoopCl][nameblk + iLoopBl];
                    Pos = FFileHeadSize + FMapTotalsSize + iLoopCl * FClusterSize + nextBlock * FBlockTotalSize;
                    int lastRec = Pos + FBlockTotalSize - A16_CITATION_SIZE;
                    bool iFound = true;
                    while (iFound && Pos <= lastRec)
                    {
                        iFound = ProcessNextCitationInBlock(ref Pos, cRIN);
                        cRIN += 1;
                    }
                }
            }

        }
        private bool ProcessNextCitationInBlock(ref int iFilePos, int cRIN)
        {
            try
            {
                aq_citation cit = ReadCitation(iFilePos);
                if (cit.deleted == 'N')
                {
                    CiteDict.Add(cRIN, cit);
                }

                iFilePos += A16_CITATION_SIZE;

                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading Citation data records", "Contact Fenvalix Support", ex.Message, true);
                return false;
            }
        }

        /// <summary>
        /// Builds the source-number-to-name map used for name searches. Each name comes from the
        /// source's other-name record, read from the buffer if it is loaded and from the file
        /// otherwise.
        /// </summary>
        private void BuildSourceNameDictionary()
        {
            this.SourceNameDict = new Dictionary<int, string>();
            int srcRIN = 1;
            for (int iLoopCl = 0; iLoopCl < FFileHead.map_block_count; iLoopCl++)
            {
                int nameblk = FMapBlocks[iLoopCl][(int)TRecID.A16_SOURCE_RECORD - 1];
                int Pos = FFileHeadSize + FMapTotalsSize + FBlockTotalSize + iLoopCl * FClusterSize;

                if (FBlkCounts[iLoopCl][(int)TRecID.A16_SOURCE_RECORD - 1] > 0)
                {
                    AQRdr.BaseStream.Seek(Pos, SeekOrigin.Begin);
                }
                int blk_cnt = FBlkCounts[iLoopCl][(int)TRecID.A16_SOURCE_RECORD - 1];
                for (int iLoopBl = 0; iLoopBl < blk_cnt; iLoopBl++)
                {
                    int nextBlock = FMapBlocks[iLoopCl][nameblk + iLoopBl];
                    Pos = FFileHeadSize + FMapTotalsSize + iLoopCl * FClusterSize + nextBlock * FBlockTotalSize;
                    int lastRec = Pos + FBlockTotalSize - A16_SOURCE_SIZE;
                    bool iFound = true;
                    while (iFound && Pos <= lastRec)
                    {
                        iFound = AddNextSourceInBlock(ref Pos, srcRIN);
                        srcRIN += 1;
                    }
                }
            }
        }

        /// <summary>
        /// Reads the record by explicit position, then moves the position on by the 142-byte source
        /// size.
        /// </summary>
        private bool AddNextSourceInBlock(ref int iFilePos, int srcRIN)
        {
            try
            {
                aq_source rec_s = ReadSource(iFilePos);
                string sName = "";
                if (rec_s.name > 0)
                {
                    sName = LookupOtherName(rec_s.name);
                }
                if (!string.IsNullOrEmpty(sName))
                {
                    SourceNameDict.Add(srcRIN, sName);
                }
                iFilePos += A16_SOURCE_SIZE;

                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading Source data records", "Contact Fenvalix Support", ex.Message, true);
                return false;
            }
        }
        /// <summary>
        /// The same scan over repository blocks, naming each repository from its misc-name record.
        /// </summary>
        private void BuildReposNameDictionary()
        {
            this.ReposNameDict = new Dictionary<int, string>();
            int rRIN = 1;
            for (int iLoopCl = 0; iLoopCl < FFileHead.map_block_count; iLoopCl++)
            {
                int nameblk = FMapBlocks[iLoopCl][(int)TRecID.A16_REPOSITORY_RECORD - 1];
                int Pos = FFileHeadSize + FMapTotalsSize + FBlockTotalSize + iLoopCl * FClusterSize;

                if (FBlkCounts[iLoopCl][(int)TRecID.A16_REPOSITORY_RECORD - 1] > 0)
                {
                    AQRdr.BaseStream.Seek(Pos, SeekOrigin.Begin);
                }
                int blk_cnt = FBlkCounts[iLoopCl][(int)TRecID.A16_REPOSITORY_RECORD - 1];
                for (int iLoopBl = 0; iLoopBl < blk_cnt; iLoopBl++)
                {
                    int nextBlock = FMapBlocks[iLoopCl][nameblk + iLoopBl];
                    Pos = FFileHeadSize + FMapTotalsSize + iLoopCl * FClusterSize + nextBlock * FBlockTotalSize;
                    int lastRec = Pos + FBlockTotalSize - A16_REPOSITORY_SIZE;
                    bool iFound = true;
                    while (iFound && Pos <= lastRec)
                    {
                        iFound = AddNextReposInBlock(ref Pos, rRIN);
                        rRIN += 1;
                    }
                }
            }

        }
        private bool AddNextReposInBlock(ref int iFilePos, int rRIN)
        {
            try
            {
                // read the file a step at a time...
                aq_repository rec_s = ReadRepository(iFilePos);
                string rName = "";
                if (rec_s.name > 0)
                {
                    rName = LookupMiscName(rec_s.name);
                }
                if (!String.IsNullOrEmpty(rName))
                {
                    ReposNameDict.Add(rRIN, rName);
                }
                iFilePos += A16_REPOSITORY_SIZE;

                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading Repository data records", "Contact Fenvalix Support", ex.Message, true);
                return false;
            }
        }
        /// <summary>
        /// Follows a chain of identifier records from the given record number and joins the
        /// non-empty 32-hex-digit values with ' | '. Example: record 5 pointing to 9, and 9
        /// pointing to 0, gives two values. The table path is used only when tblGUID sits at index
        /// 4; otherwise each record is read from the file.
        /// </summary>
        private string GetGuidChain(int iFileRecNo)
        {
            var UIDValues = new StringBuilder();
            int iRec = iFileRecNo;
            bool first = false;
            while (iRec > 0)
            {
                string nextguid;
                if (DataSet != null && DataSet.Tables.Count > 4 && DataSet.Tables[4].TableName == "tblGUID")
                    nextguid = GetGUID(ref iRec);
                else
                {
                    nextguid = GetGUIDFromFile(ref iRec);
                }
                if (!String.IsNullOrEmpty(nextguid))
                {
                    if (first) UIDValues.Append(" | ");
                    first = true;
                    UIDValues.Append(nextguid);
                }
            }

            return UIDValues.ToString();
        }
        /// <summary>
        /// Looks up one identifier row. On success it moves iFileRecNo to the row's next record; on
        /// a missing row or an error it sets it to 0, which ends the caller's loop. It builds the
        /// whole data set first if none exists.
        /// </summary>
        private string GetGUID(ref int iFileRecNo)
        {
            try
            {
                if (dsDataSet == null) FillDTMgrDataSet();
                DataRow[] dr = dsDataSet.Tables["tblGUID"].Select("GUIDID = " + "'" + iFileRecNo.ToString() + "'");
                for (int i = 0; i < dr.Length; i++)
                {
                    iFileRecNo = (int)dr[i]["NextGUIDID"];
                    return dr[i]["GUID"].ToString();
                }
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading uid data records", "Contact Fenvalix Support", ex.Message, true);
                iFileRecNo = 0;
                return "";
            }
            iFileRecNo = 0;
            return "";
        }
        /// <summary>
        /// The file version of GetGUID: reads the record at the computed position and returns its
        /// hex value and next pointer. A record typed 'D' or 0, or a read error, ends the chain
        /// with 0.
        /// </summary>
        private string GetGUIDFromFile(ref int iFileRecNo)
        {
            int Pos = FindRecordPosition(iFileRecNo, (int)TRecID.A16_GUID_RECORD, A16_GUID_SIZE, A16_GUID_PER_BLOCK);
            try
            {
                aq_guid retData = ReadGuid(Pos);
                string sUID = BitConverter.ToString(retData.guid).Replace("-", "");
                if (retData.cType != 'D' && retData.cType > 0)
                {
                    iFileRecNo = retData.next;
                    return sUID;
                }
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading uid data records", "Contact Fenvalix Support", ex.Message, true);
            }
            iFileRecNo = 0;
            return "";

        }
        /// <summary>
        /// Walks one person's marriages and builds three parallel ' | '-separated strings of dates,
        /// places and spouse names. A separator goes before every entry after the first, even an
        /// empty one, so the n-th segment of each string belongs to the same marriage.
        /// </summary>
        private void GetMarriageChain(int iMarriageRecNo, out string mdate, out string mlocation, out string mspousename, int iPersonRIN)
        {
            var mDate = new StringBuilder();
            var mLocale = new StringBuilder();
            var mMate = new StringBuilder();
            int iMRecNo = iMarriageRecNo;
            bool first = false;
            while (iMRecNo > 0)
            {
                string nextdate, nextlocale, nextmate;
                // The table path is used only when tblMarriages sits at index 3 of DataSet.
                if (DataSet != null && DataSet.Tables.Count > 3 && DataSet.Tables[3].TableName == "tblMarriages")
                    GetMarriage(ref iMRecNo, out nextdate, out nextlocale, out nextmate, iPersonRIN);
                else
                {
                    GetMarriageFromFile(ref iMRecNo, out nextdate, out nextlocale, out nextmate, iPersonRIN);
                }
                if (first)
                {
                    mDate.Append(" | ");
                    mLocale.Append(" | ");
                    mMate.Append(" | ");
                }
                first = true;
                mDate.Append(nextdate);
                mLocale.Append(nextlocale);
                mMate.Append(nextmate);

            }
            mdate = mDate.ToString();
            mlocation = mLocale.ToString();
            mspousename = mMate.ToString();
            return;
        }
        /// <summary>
        /// Reads one marriage row and takes the next marriage from the husband's or the wife's
        /// chain, depending on which partner iPersonRIN is. The spouse name comes from the other
        /// partner's tblPeople row. If the person is neither partner, this marriage is still
        /// reported and the chain ends.
        /// </summary>
        private void GetMarriage(ref int iMRecNo, out string mdate, out string mlocation, out string mspouse, int iPersonRIN)
        {
           
            mdate = "";
            mlocation = "";
            mspouse = "";
            try
            {
                if (dsDataSet == null) FillDTMgrDataSet();
                DataRow[] dr = dsDataSet.Tables["tblMarriages"].Select("MarrID = " + "'" + iMRecNo.ToString() + "'");
                if (dr.Length == 0) iMRecNo = 0;   // a marriage not in the table (deleted or empty) ends the chain
                for (int i = 0; i < dr.Length; i++)
                {
                    if (iPersonRIN == (int)dr[i]["HusbID"])
                    {
                        iMRecNo = (int)dr[i]["HusbNextMarrID"];
                        // A zero partner number gives an empty spouse name.
                        mspouse = (int)dr[i]["WifeID"] > 0 ? GetPersonName((int)dr[i]["WifeID"]) : "";
                    }
                    else if (iPersonRIN == (int)dr[i]["WifeID"])
                    {
                        iMRecNo = (int)dr[i]["WifeNextMarrID"];
                        mspouse = (int)dr[i]["HusbID"] > 0 ? GetPersonName((int)dr[i]["HusbID"]) : "";
                    }
                    else
                        iMRecNo = 0;
                    mdate = dr[i]["MarrDate"].ToString();
                    mlocation = dr[i]["MarrLoc"].ToString();
                    break;
                }
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading marriage records", "Contact Fenvalix Support", ex.Message, true);
            
            }
        }

        /// <summary>
        /// The file version of GetMarriage. It saves the reader position before reading, restores
        /// it afterwards, and also looks up the spouse name from the file.
        /// </summary>
        private void GetMarriageFromFile(ref int iMRecNo, out string mdate, out string mlocation, out string mspouse, int iPersonRIN)
        {
            mdate = mlocation = mspouse = "";

            try
            {
                long sPos = AQRdr.BaseStream.Position;
                int Pos = FindRecordPosition(iMRecNo, (int)TRecID.A16_MAR_RECORD, A16_MARRIAGE_SIZE, A16_MARRS_PER_BLOCK);
                aq_marriage retData = ReadMarriage(Pos);
                

                if (iPersonRIN == retData.husband)
                {
                    iMRecNo = retData.hus_next_mar;
                    mspouse = retData.wife > 0 ? GetPersonNameFromFile(retData.wife) : "";
                }
                else if (iPersonRIN == retData.wife)
                {
                    iMRecNo = retData.wife_next_mar;
                    mspouse = retData.husband > 0 ? GetPersonNameFromFile(retData.husband) : "";
                } else
                    iMRecNo = 0;

                mdate = retData.mar.edate;
                mlocation = retData.mar.location;
                AQRdr.BaseStream.Seek(sPos, SeekOrigin.Begin);
                return;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading marriage records", "Contact Fenvalix Support", ex.Message, true);
                return;

            }
        }

        /// <summary>
        /// Builds a display name from the first tblPeople row with this record number, using the
        /// parent service's name builder. Returns empty when no row exists.
        /// </summary>
        private string GetPersonName(int iRIN)
        {
            try
            {
                if (dsDataSet == null) FillDTMgrDataSet();
                DataRow[] dr = dsDataSet.Tables["tblPeople"].Select("LinkedID = " + "'" + iRIN.ToString() + "'");
                for (int i = 0; i < dr.Length; i++)
                {
                    return _parentService.GetCurrentFenvalixDataService().BuildFullName(dr[i]["Surname"].ToString(), 
                        dr[i]["Given"].ToString(), dr[i]["Prefix"].ToString(),
                        dr[i]["Suffix"].ToString(), ESubjectType.Person);
                }
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading uid data records", "Contact Fenvalix Support", ex.Message, true);
                return "";
            }
            return "";

        }

        /// <summary>
        /// Reads the individual record directly and passes the surname, the given names joined by
        /// single spaces, the prefix title as prefix and the title as suffix to the name builder.
        /// The position is restored afterwards, and a record number that maps to no position gives
        /// an empty name.
        /// </summary>
        private string GetPersonNameFromFile(int iRIN)
        {
            long sPos = AQRdr.BaseStream.Position;
            string sName = "";
            try
            {
                int Pos = FindRecordPosition(iRIN, (int)TRecID.A16_INDI_RECORD, A16_INDIV_SIZE, A16_INDIVS_PER_BLOCK);
                if (Pos > 0)
                {
                    aq_individ retData = ReadIndiv(Pos);
                    sName = _parentService.GetCurrentFenvalixDataService().BuildFullName(GetNameFromFile(retData.surname, nameType.Name),
                        (GetNameFromFile(retData.given1, nameType.Name) + " " +
                        GetNameFromFile(retData.given2, nameType.Name) + " " +
                        GetNameFromFile(retData.given3, nameType.Name)).Trim(),
                        GetNameFromFile(retData.titlepre, nameType.Name),
                        GetNameFromFile(retData.title, nameType.Name), ESubjectType.Person);
                }
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading Individual data records", "Contact Fenvalix Support", ex.Message, true);
            }
            AQRdr.BaseStream.Seek(sPos, SeekOrigin.Begin);
            return sName;
        }
        /// <summary>
        /// Joins a note's segments by recursion along NextNoteID. Example: note 3 'Hello ' with
        /// next 8, and note 8 'world' with next 0, give 'Hello world'. An ID with no row gives an
        /// empty string.
        /// </summary>
        private string GetNote(int NoteID, string priorText)
        {
            if (dsDataSet == null) FillDTMgrDataSet();
            DataRow[] dr = dsDataSet.Tables["tblNotes"].Select("NoteID = " + "'" + NoteID.ToString() + "'");
            for (int i = 0; i < dr.Length; i++)
            {
                string nextText = dr[i]["Text"].ToString();
                nextText = priorText + nextText;
                int iRec = (int)dr[i]["NextNoteID"];
                if (iRec > 0)
                {
                    return GetNote(iRec, nextText);
                }
                else
                    return nextText;
            }
            return "";

        }
        /// <summary>
        /// The same joining, read directly from the note records. A segment without the 'QNTZ' tag
        /// reads as empty with no successor, which ends the chain.
        /// </summary>
        private string GetNoteFromFile(int NoteID, string priorText)
        {
            int Pos = FindRecordPosition(NoteID, (int)TRecID.A16_NOTE_RECORD, A16_NOTES_SIZE, A16_NOTES_PER_BLOCK);
            aq_notes retData = ReadNote(Pos);

            string nextText = retData.text;
            nextText = priorText + nextText;
            if (retData.next_block > 0)
            {
                return GetNoteFromFile(retData.next_block, nextText);
            }
            else
                return nextText;
        }
        /// <summary>
        /// Returns the first matching repository row's name, or empty if there is none. tblRepos
        /// must be loaded before tblSource for source rows to get repository names.
        /// </summary>
        private string GetReposName(int ReposID)
        {
            if (dsDataSet == null) FillDTMgrDataSet();
            DataRow[] dr = dsDataSet.Tables["tblRepos"].Select("IDAR = " + "'" + ReposID.ToString() + "'");
            for (int i = 0; i < dr.Length; i++)
            {
                return dr[i]["AddrName"].ToString();
            }
            return "";

        }

        /// <summary>
        /// Fills one table by visiting every block of the matching record type in every cluster.
        /// Record numbers come from block order, not from the file: each block starts at the
        /// previous block's first number plus the per-block count, so individual blocks give
        /// records 1–12, 13–24 and so on.
        /// </summary>
        private void LoadDataSetTable(string tblName)
        {
            int recType;
            int recSize;
            switch (tblName)
            {
                case "tblPeople":
                    recType = (int)TRecID.A16_INDI_RECORD;
                    recSize = A16_INDIV_SIZE;
                    break;
                case "tblSource":
                    recType = (int)TRecID.A16_SOURCE_RECORD;
                    recSize = A16_SOURCE_SIZE;
                    break;
                case "tblRepos":
                    recType = (int)TRecID.A16_REPOSITORY_RECORD;
                    recSize = A16_REPOSITORY_SIZE;
                    break;
                case "tblMarriages":
                    recType = (int)TRecID.A16_MAR_RECORD;
                    recSize = A16_MARRIAGE_SIZE;
                    break;
                case "tblGUID":
                    recType = (int)TRecID.A16_GUID_RECORD;
                    recSize = A16_GUID_SIZE;
                    break;
                case "tblNotes":
                    recType = (int)TRecID.A16_NOTE_RECORD;
                    recSize = A16_NOTES_SIZE;
                    break;
                default:
                    return;
            }
            // Clearing first lets a reload replace the rows instead of clashing with existing
            // primary keys.
            dsDataSet.Tables[tblName].Clear();
            int RIN = 1;
            for (int iLoopCl = 0; iLoopCl < FFileHead.map_block_count; iLoopCl++)
            {
                // The start index of this type's block numbers in the cluster's list.
                int nameblk = FMapBlocks[iLoopCl][recType - 1];
                int Pos = FFileHeadSize + FMapTotalsSize + FBlockTotalSize + iLoopCl * FClusterSize;
                if (FBlkCounts[iLoopCl][recType - 1] > 0)
                {
                    AQRdr.BaseStream.Seek(Pos, SeekOrigin.Begin);
                }
                int blk_cnt = FBlkCounts[iLoopCl][recType - 1];
                int nextBlock;
                for (int iLoopBl = 0; iLoopBl < blk_cnt; iLoopBl++)
                {
                    nextBlock = FMapBlocks[iLoopCl][nameblk + iLoopBl];
                    Pos = FFileHeadSize + FMapTotalsSize + iLoopCl * FClusterSize + nextBlock * FBlockTotalSize;
                    // Each block starts its numbering at RIN, which grows by the per-block
                    // constant after the block, whatever ProcessFileBlock visited.
                    ProcessFileBlock(Pos, RIN, recType, recSize);
                    switch (tblName)
                    {
                        case "tblPeople":
                            RIN += A16_INDIVS_PER_BLOCK;
                            break;
                        case "tblSource":
                            RIN += A16_SOURCES_PER_BLOCK;
                            break;
                        case "tblRepos":
                            RIN += A16_REPOS_PER_BLOCK;
                            break;
                        case "tblMarriages":
                            RIN += A16_MARRS_PER_BLOCK;
                            break;
                        case "tblGUID":
                            RIN += A16_GUID_PER_BLOCK;
                            break;
                        case "tblNotes":
                            RIN += A16_NOTES_PER_BLOCK;
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Seeks once to the block start and then lets each handler read its record from the
        /// current position. This works because every Read* method consumes exactly recSize bytes.
        /// The loop takes starts strictly below block end minus recSize; for 680-byte individuals
        /// that means starts 0 through 7480, which is 12 records.
        /// </summary>
        private void ProcessFileBlock(int iFilePos, int startingRIN, int recType, int recSize)
        {
            AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            int iRIN = startingRIN;
            bool iFound = true;
            int lastRec = iFilePos + FBlockTotalSize - recSize;
            // A handler that fails sets iFilePos to 0 and returns false, which ends the block.
            while (iFound == true && iFilePos < lastRec)
            {
                switch ((TRecID)recType)
                {
                    case TRecID.A16_INDI_RECORD:
                        // Counted before the handler runs, so empty and deleted slots raise the
                        // maximum too.
                        _maxIndivID = Math.Max(iRIN, _maxIndivID);
                        iFound = ProcessNextIndiInBlock(ref iFilePos, iRIN);
                        break;
                    case TRecID.A16_SOURCE_RECORD:
                        _maxSourceID = Math.Max(iRIN, _maxSourceID);
                        iFound = ProcessNextSourceInBlock(ref iFilePos, iRIN);
                        break;
                    case TRecID.A16_REPOSITORY_RECORD:
                        _maxRepositoryID = Math.Max(iRIN, _maxRepositoryID);
                        iFound = ProcessNextRepositoryInBlock(ref iFilePos, iRIN);
                        break;
                    case TRecID.A16_MAR_RECORD:
                        iFound = ProcessNextMarriageInBlock(ref iFilePos, iRIN);
                        break;
                    case TRecID.A16_GUID_RECORD:
                        iFound = ProcessNextGuidInBlock(ref iFilePos, iRIN);
                        break;
                    case TRecID.A16_NOTE_RECORD:
                        iFound = ProcessNextNoteInBlock(ref iFilePos, iRIN);
                        break;
                    case TRecID.A16_FAM_LINK_RECORD:
                        break;
                    case TRecID.A16_CITATION_RECORD:
                        break;
                }
                iRIN += 1;
            }
        }

		#region "File Record Readers"
		#region Name Readers
		/// <summary>
		/// Reads from the buffer once SetupNames has filled it, and otherwise reads the name record
		/// from the file. Both paths return empty for a pointer that is not a name record.
		/// </summary>
		private string LookupName(int ptr)
		{
			if (NameBuffer != null)
			{
				return GetNameFromBuffer(ptr, nameType.Name);
			} else
			{
				return GetNameFromFile(ptr, nameType.Name);
			}
		}

		/// <summary>
		/// The place-name version; ReadRegularEvent calls it for each of an event's five place
		/// levels.
		/// </summary>
		private string LookupPlaceName(int ptr)
		{
            if (NameBuffer != null)
            {
                return GetNameFromBuffer(ptr, nameType.PlaceName);
            }
            else
            {
                return GetNameFromFile(ptr, nameType.PlaceName);
            }
        }

        /// <summary>
        /// The date-name version, used when ReadDate finds a date stored as a pointer.
        /// </summary>
        private string LookupDateName(int ptr)
        {
            if (NameBuffer != null)
            {
                return GetNameFromBuffer(ptr, nameType.DateName);
            }
            else
            {
                return GetNameFromFile(ptr, nameType.DateName);
            }
        }

        /// <summary>
        /// The other-name version, used for source names, titles, authors and publication facts.
        /// </summary>
        private string LookupOtherName(int ptr)
        {
            if (NameBuffer != null)
            {
                return GetNameFromBuffer(ptr, nameType.OtherName);
            }
            else
            {
                return GetNameFromFile(ptr, nameType.OtherName);
            }
        }

        /// <summary>
        /// The misc-name version, used for repository names, call numbers and media paths and
        /// captions.
        /// </summary>
        private string LookupMiscName(int ptr)
        {
            if (NameBuffer != null)
            {
                return GetNameFromBuffer(ptr, nameType.MiscName);
            }
            else
            {
                return GetNameFromFile(ptr, nameType.MiscName);
            }
        }

        /// <summary>
        /// The data-name version, used for repository address lines and phone numbers.
        /// </summary>
        private string LookupDataName(int ptr)
        {
            if (NameBuffer != null)
            {
                return GetNameFromBuffer(ptr, nameType.DataName);
            }
            else
            {
                return GetNameFromFile(ptr, nameType.DataName);
            }
        }
		/// <summary>
		/// The buffered branch relies on FSIDDict having been built in the same load. Record
		/// numbers missing from the dictionary give empty.
		/// </summary>
		private string LookupFSFTID(int ptr)
		{
			if (NameBuffer != null)
			{
				string iFSID = string.Empty;
				if (ptr  > 0)
				{
					if ( FSIDDict.ContainsKey(ptr))
					{
						iFSID = FSIDDict[ptr];
					}
				}
				return iFSID;
			}
			else
			{
				return GetFSIDFromFile(ptr);
			}
		}
		#endregion

        /// <summary>
        /// Maps month-field codes 13 through 31 to status words; any other value gives empty.
        /// ReadDate calls it for month values above 12.
        /// </summary>
        private string AQDateDesc(int code)
        {
            switch (code)
            {
                case 13:
                    return "BIC";
                case 14:
                    return "Cancelled";
                case 15:
                    return "Child";
                case 16:
                    return "Cleared";
                case 17:
                    return "Completed";
                case 18:
                    return "Dead";
                case 19:
                    return "Deceased";
                case 20:
                    return "Done";
                case 21:
                    return "DNS";
                case 22:
                    return "DNS/CAN";
                case 23:
                    return "Infant";
                case 24:
                    return "Not Married";
                case 25:
                    return "Pre-1970";
                case 26:
                    return "Stillborn";
                case 27:
                    return "Uncleared";
                case 28:
                    return "BC";
                case 29:
                    return "Submitted";
                case 30:
                    return "Qualified";
                case 31:
                    return "DontDoIt";
                default:
                    return "";
            }
        }

        /// <summary>
        /// Reads a 6-byte date field in either of its two forms, so the fields that follow stay
        /// aligned. An odd first short means the next int32 is the file position of a date-name
        /// record that holds the text. Otherwise the short's upper bits are the year and four more
        /// bytes carry month, day and modifier.
        /// </summary>
        private string ReadDate()
        {
            short lYear = AQRdr.ReadInt16();
            bool bTrueDate = (lYear & 0x01) == 0x01;

            if (bTrueDate)
            {
                // -----------------------------
                // This is a Pointer to a date!
                // -----------------------------
                int lNameNum = AQRdr.ReadInt32();

                return LookupDateName(lNameNum);

            }
            else
            {
                // Example: year short 15680 gives 1960, and bytes 40, 96, 3, 0 give month 5, day
                // 12 and modifier 3. With the abbreviated option this renders as 'Abt 12', the
                // month name for 5, then '1960'.
                byte[] baDates = this.AQRdr.ReadBytes(4);
                int iYear1 = lYear / 8;
                int iMonth1 = baDates[0] / 8;
                int iDay1 = baDates[1] / 8;
                // The low three bits of the third byte pick the modifier. Its remaining bits form
                // a second number, which is printed as '/n' after the day when nonzero.
                short iMod1 = (short)(baDates[2] & 0x07);
                int iYear2 = baDates[2] / 8;
                int iMonth2 = baDates[3];
                int iDay2 = iMonth2 > 0 ? iYear1 + iMonth2 : 0;
                // The modifier style is read from the user's options on each call.
                var bShortMod = _configService.GetOptions().DateModifierFormat == EDateNameFormat.Abbreviated;
                var sDate = new StringBuilder();
                // -----------------------------
                // Prepare the modifer
                // -----------------------------
                switch (iMod1)
                {
                    case 1:   //  m_ltr_age:
                        sDate.Append(bShortMod ? "Aft" : "After");
                        break;

                    case 2:   //  m_ltr_bef:
                        sDate.Append(bShortMod ? "Bef" : "Before");
                        break;

                    case 3:  //  m_ltr_abt:
                        sDate.Append(bShortMod ? "Abt" : "About");
                        break;

                    case 4:  //   m_ltr_calc:
                        sDate.Append(bShortMod ? "Cal" : "Calculated");
                        break;

                    case 5:   //  m_ltr_sub:
                        sDate.Append(bShortMod ? "Sub" : "Submitted");
                        break;

                    case 6:  // /   m_ltr_est:
                        sDate.Append(bShortMod ? "Est" : "Estimated");
                        break;

                    case 7:   //  m_ltr_to:
                        sDate.Append("From");
                        break;
                }


                // -----------------------------
                // Prepare the dates...
                // -----------------------------
                if (iDay1 > 0)
                {
                    sDate.Append(" ");
                    sDate.Append(iDay1.ToString());
                }
                if (iYear2 > 0)
                {
                    sDate.Append("/");
                    sDate.Append(iYear2.ToString());
                }

                if (iMonth1 > 0)
                {
                    sDate.Append(" ");
                    var monthNameFormat = _configService.GetOptions().MonthNameFormat;
                    string month= "";
                    // The per-block constant used here has the value 12, so values 1–12 become
                    // month names and larger values go through AQDateDesc.
                    if (iMonth1 <= A16_INDIVS_PER_BLOCK)
                    {
                        month = DateTimeUtils.FirstCharToUpper(ClzDateResources.GetMonthName(iMonth1, EDateLanguage.dlEnglish, monthNameFormat));
					}
					else
					{
                        month = AQDateDesc(iMonth1);
                    }
                    sDate.Append(month);
                }

                if (iYear1 > 0)
                {
                    sDate.Append(" ");
                    sDate.Append(iYear1.ToString());
                }



                // -----------------------------
                // Prepare the ranges.
                // -----------------------------
                if (iMod1 == 7)  //  m_ltr_to:
                {
                    // With modifier 7 the text reads 'From', then the first date, then ' to '.
                    sDate.Append(" to ");
                }
                else if (iDay2 > 0)
                {
                    sDate.Append("/");
                }

                if (iDay2 > 0)
                {
                    sDate.Append(iDay2.ToString());
                }
                return sDate.ToString();
            }
        }

        /// <summary>
        /// Decodes a 74-byte event: the 6-byte date, five place-name positions, a skipped int32,
        /// the citation-link record number and 40 skipped bytes. A position of 0 skips the seek and
        /// reads from the current position.
        /// </summary>
        private aq_revent ReadRegularEvent(int iFilePos = 0)
        {
            if (iFilePos > 0)
            {
                AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            }
            aq_revent event_read;
            event_read.edate = ReadDate();
            int cJur1cid = this.AQRdr.ReadInt32();
            int cJur2cid = this.AQRdr.ReadInt32();
            int cJur3cid = this.AQRdr.ReadInt32();
            int cJur4cid = this.AQRdr.ReadInt32();
            int cJur5cid = this.AQRdr.ReadInt32();
            // A separator is added only when text already exists and the next pointer is positive.
            // Example: 'Springfield', 'Clark', pointer 0, 'Ohio', pointer 0 give 'Springfield,
            // Clark, Ohio'.
            StringBuilder location = new StringBuilder(LookupPlaceName(cJur1cid));
            if (location.Length > 0 && cJur2cid > 0) location.Append(", ");
            location.Append(LookupPlaceName(cJur2cid));
            if (location.Length > 0 && cJur3cid > 0) location.Append(", ");
            location.Append(LookupPlaceName(cJur3cid));
            if (location.Length > 0 && cJur4cid > 0) location.Append(", ");
            location.Append(LookupPlaceName(cJur4cid));
            if (location.Length > 0 && cJur5cid > 0) location.Append(", ");
            location.Append(LookupPlaceName(cJur5cid));
            event_read.location = location.ToString();
            // The skipped int32 between the place pointers and the citation link.
            this.AQRdr.ReadInt32();
            event_read.cit_lnk = this.AQRdr.ReadInt32();
            this.AQRdr.ReadBytes(40);
            return event_read;
        }

        /// <summary>
        /// Decodes a 680-byte individual record field by field, skipping the parts this code does
        /// not use. Counting one byte per ReadChar, the reads add up to 680 bytes, so a block scan
        /// can call it repeatedly with position 0.
        /// </summary>
        private aq_individ ReadIndiv(int iFilePos = 0)
        {
            if (iFilePos > 0)
            {
                AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            }
            aq_individ indiv = new aq_individ();
            indiv.sex = this.AQRdr.ReadChar();
            this.AQRdr.ReadBytes(2);
            indiv.source_cnt = this.AQRdr.ReadByte();
            indiv.surname = this.AQRdr.ReadInt32();
            indiv.given1 = this.AQRdr.ReadInt32();
            indiv.given2 = this.AQRdr.ReadInt32();
            indiv.given3 = this.AQRdr.ReadInt32();
            indiv.title = this.AQRdr.ReadInt32();
            // Four consecutive 74-byte events, in the order birth, christening, death and burial.
            indiv.birth = ReadRegularEvent(0);
            indiv.christening = ReadRegularEvent(0);
            indiv.death = ReadRegularEvent(0);
            indiv.burial = ReadRegularEvent(0);
            this.AQRdr.ReadBytes(144);
            this.AQRdr.ReadBytes(A16_PLACEALPHA_SIZE);
            indiv.marriage = this.AQRdr.ReadInt32();
            indiv.family_link = this.AQRdr.ReadInt32();
            indiv.note = this.AQRdr.ReadInt32();
            indiv.ud_event = this.AQRdr.ReadInt32();
            indiv.cit_lnk = this.AQRdr.ReadInt32();
            this.AQRdr.ReadBytes(A16_INDIVS_PER_BLOCK);
            indiv.createts = this.AQRdr.ReadInt32();
            indiv.modifyts = this.AQRdr.ReadInt32();
            indiv.idnum = this.AQRdr.ReadInt32();
            indiv.mmed = this.AQRdr.ReadInt32();
            this.AQRdr.ReadBytes(4);
            indiv.nick = AQRdr.ReadInt32();
            indiv.aka = AQRdr.ReadInt32();
            indiv.titlepre = AQRdr.ReadInt32();
            indiv.deathcause = AQRdr.ReadInt32();
            indiv.marriedname = AQRdr.ReadInt32();
            this.AQRdr.ReadBytes(38);
            indiv.guid = AQRdr.ReadInt32();
            indiv.NFS = AQRdr.ReadInt32();
            this.AQRdr.ReadBytes(50);

            return indiv;
        }

        /// <summary>
        /// Converts Unix seconds to a short date in the current culture's format; 0 gives 1 January
        /// 1970.
        /// </summary>
        private string epochDate(int epoch)
        {
            DateTime modifydate = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            modifydate = modifydate.AddSeconds(epoch);
            return modifydate.ToShortDateString();
        }

        /// <summary>
        /// Adds one tblPeople row for a live individual. A sex of 'D' or 0 marks a slot to skip,
        /// but the position still advances by 680 so the next record stays aligned. The marriage
        /// columns start empty and FillMarriages fills them after tblMarriages is loaded.
        /// </summary>
        private bool ProcessNextIndiInBlock(ref int iFilePos, int iRIN)
        {
            try
            {
                // read the file a step at a time...
                aq_individ rec_i = ReadIndiv(0);
                if (rec_i.sex != 'D' && rec_i.sex > 0)
                {
                    string UIDValues = "";
                    if (rec_i.guid > 0)
                    {
                        UIDValues = GetGuidChain(rec_i.guid);
                    }
                    string surname = LookupName(rec_i.surname);
                    string gname1 = LookupName(rec_i.given1).Trim();
                    string gname2 = LookupName(rec_i.given2).Trim();
                    string gname3 = LookupName(rec_i.given3).Trim();
                    string gtitle = LookupName(rec_i.title).Trim();
                    string gprefix = LookupName(rec_i.titlepre).Trim();
                    string iNickName = LookupName(rec_i.nick).Trim();
                    string iAlias = LookupName(rec_i.aka).Trim();
                    if (!String.IsNullOrEmpty(gname2)) gname2 = " " + gname2;
                    if (!String.IsNullOrEmpty(gname3)) gname3 = " " + gname3;
                    string iName = (gname1 + gname2 + gname3).Trim();
                    string gName = iName;
                    // Example: given names 'John' and 'Henry', prefix 'Dr' and title 'Jr' give
                    // GivenT 'Dr John Henry, Jr'. The prefix is not added again when the given
                    // names already start with it.
                    if (gprefix.Length > 0 && !(iName.StartsWith(gprefix)))
                    {
                        gName = gprefix + " " + gName;
                    }
                    if (gtitle.Length > 0)
                    {
                        gName = gName + ", " + gtitle;
                    }
                    DataRow dataRow = dsDataSet.Tables["tblPeople"].NewRow();
                    dataRow["PersonID"] = iRIN;
                    dataRow["LinkedID"] = iRIN;
                    dataRow["UniqueID"] = iRIN.ToString();
                    dataRow["Surname"] = surname;
                    dataRow["GivenT"] = gName.Trim();
                    dataRow["Given"] = iName;
                    dataRow["Prefix"] = gprefix;
                    dataRow["Suffix"] = gtitle;
                    dataRow["Nickname"] = iNickName;
                    dataRow["Alias"] = iAlias;
                    dataRow["BirthYear"] = rec_i.birth.edate;
                    dataRow["BirthLoc"] = rec_i.birth.location;
                    dataRow["DeathYear"] = rec_i.death.edate;
                    dataRow["DeathLoc"] = rec_i.death.location;
                    dataRow["MarriageYear"] = "";
                    dataRow["MarriedNames"] = "";
                    dataRow["MarriageLoc"] = "";
                    dataRow["MarriageSpouse"] = "";
                    dataRow["Sex"] = rec_i.sex;
                    if (rec_i.idnum > 0)
                    {
                        dataRow["RefNo"] = LookupName(rec_i.idnum);
                    }
                    dataRow["AFN"] = "";
                    dataRow["FSID"] = rec_i.NFS > 0 ? LookupFSFTID(rec_i.NFS) : "";
                    dataRow["UID"] = UIDValues;
                    // GetNote reads tblNotes, which FillDTMgrDataSet loads before this table.
                    dataRow["Remarks"] = rec_i.note > 0 ? GetNote(rec_i.note, "") : "";
                    // Uses the modification time when it is positive, and the creation time
                    // otherwise.
                    dataRow["UpdtdDate"] = rec_i.modifyts > 0 ? epochDate(rec_i.modifyts) : epochDate(rec_i.createts);
                    dataRow["PMarriage"] = rec_i.marriage;
                    dataRow["PMarriedName"] = rec_i.marriedname;
                    dataRow["PCitLink"] = rec_i.cit_lnk;
                    dataRow["PFamilyLink"] = rec_i.family_link;
                    dataRow["PBirthCitLnk"] = rec_i.birth.cit_lnk;
                    dataRow["PDeathCitLnk"] = rec_i.death.cit_lnk;
                    dataRow["PBaptismCitLnk"] = rec_i.christening.cit_lnk;
                    dataRow["PBurialCitLnk"] = rec_i.burial.cit_lnk;
                    dataRow["PUDEvent"] = rec_i.ud_event;
                    dsDataSet.Tables["tblPeople"].Rows.Add(dataRow);

                }
                iFilePos += A16_INDIV_SIZE;

                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading Individual person records", "Contact Fenvalix Support",ex.Message,true);
                iFilePos = 0;
                return false;
            }
        }

        /// <summary>
        /// Decodes a 32-byte identifier record: next, owner, type character, 7 skipped bytes and 16
        /// raw bytes.
        /// </summary>
        private aq_guid ReadGuid(int iFilePos = 0)
        {
            if (iFilePos > 0)
            {
                AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            }
            aq_guid guiData;
            guiData.next = this.AQRdr.ReadInt32();
            guiData.owner = AQRdr.ReadInt32();
            guiData.cType = AQRdr.ReadChar();
            this.AQRdr.ReadBytes(7);
            guiData.guid = AQRdr.ReadBytes(16);

            return guiData;

        }

        /// <summary>
        /// Adds a tblGUID row for records whose type is nonzero and not 'D'. BitConverter's dashed
        /// hex is compacted to 32 hex digits.
        /// </summary>
        private bool ProcessNextGuidInBlock(ref int iFilePos, int iRIN)
        {
            try
            {
                // read the file a step at a time...
                aq_guid guiData = ReadGuid(0);
                string sUID = BitConverter.ToString(guiData.guid).Replace("-", "");
                if (guiData.cType != 'D' && guiData.cType > 0)
                {
                    DataRow dataRow = dsDataSet.Tables["tblGUID"].NewRow();
                    dataRow["GUIDID"] = iRIN;
                    dataRow["GUID"] = sUID;
                    dataRow["NextGUIDID"] = guiData.next;
                    dsDataSet.Tables["tblGUID"].Rows.Add(dataRow);

                }
                iFilePos += A16_GUID_SIZE;
                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading GUID records", "Contact Fenvalix Support", ex.Message, true);
                iFilePos = 0;
                return false;
            }
        }

        /// <summary>
        /// Collects a person's marriage records from the file, following the husband's or the
        /// wife's next pointer depending on which partner iRIN is, and tags each with its own
        /// record number. A deleted record ends the list and is not added. A record where the
        /// person is neither partner is added and ends the list.
        /// </summary>
        private List<aq_marriage> ReadMarriageChain(int mRIN, int iRIN)
        {
            List<aq_marriage> retList = new List<aq_marriage>();
            if (mRIN == 0) return retList;
            int mStart = FindRecordPosition(mRIN, (int)TRecID.A16_MAR_RECORD, A16_MARRIAGE_SIZE, A16_MARRS_PER_BLOCK);
            while (mStart > 0)
            {
                aq_marriage retData = ReadMarriage(mStart);
                if (retData.status != 'D')
                {
                    retData.mRIN = mRIN;
                    if (iRIN == retData.husband)
                    {
                        mRIN = retData.hus_next_mar;
                        mStart = FindRecordPosition(mRIN, (int)TRecID.A16_MAR_RECORD, A16_MARRIAGE_SIZE, A16_MARRS_PER_BLOCK);
                    }
                    else if (iRIN == retData.wife)
                    {
                        mRIN = retData.wife_next_mar;
                        mStart = FindRecordPosition(mRIN, (int)TRecID.A16_MAR_RECORD, A16_MARRIAGE_SIZE, A16_MARRS_PER_BLOCK);
                    }
                    else
                    {
                        mStart = 0;
                    }
                    retList.Add(retData);
                }
                else
                {
                    mStart = 0;
                }
            }
            return retList;
        }

        /// <summary>
        /// Decodes a 174-byte marriage record. Counting one byte per ReadChar, the reads add up to
        /// 174 bytes, which keeps block scans aligned.
        /// </summary>
        private aq_marriage ReadMarriage(int iFilePos = 0)
        {
            if (iFilePos > 0)
            {
                AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            }
            aq_marriage marr_read = new aq_marriage();
            marr_read.status = this.AQRdr.ReadChar();
            marr_read.source_cnt = this.AQRdr.ReadByte();
            this.AQRdr.ReadBytes(2);
            marr_read.husband = this.AQRdr.ReadInt32();
            marr_read.wife = this.AQRdr.ReadInt32();
            marr_read.child = this.AQRdr.ReadInt32();
            marr_read.mar = ReadRegularEvent(0);
            this.AQRdr.ReadBytes(36);
            marr_read.hus_next_mar = this.AQRdr.ReadInt32();
            marr_read.wife_next_mar = this.AQRdr.ReadInt32();
            marr_read.ud_event = this.AQRdr.ReadInt32();
            marr_read.note = this.AQRdr.ReadInt32();
            marr_read.cit_lnk = this.AQRdr.ReadInt32();
            this.AQRdr.ReadBytes(8);
            marr_read.mmed = this.AQRdr.ReadInt32();
            marr_read.guid = this.AQRdr.ReadInt32();
            this.AQRdr.ReadBytes(A16_INDIVS_PER_BLOCK);
            return marr_read;
        }

        /// <summary>
        /// Adds a tblMarriages row for a record that is not deleted and names at least one husband,
        /// wife or child. The note text comes from tblNotes, which is loaded earlier.
        /// </summary>
        private bool ProcessNextMarriageInBlock(ref int iFilePos, int iRIN)
        {
            try
            {
                // read the file a step at a time...
                aq_marriage rec_m = ReadMarriage(0);
                if (rec_m.status != 'D')
                {
                    if (rec_m.husband > 0 || rec_m.wife > 0 || rec_m.child > 0)
                    {
                        DataRow dataRow = dsDataSet.Tables["tblMarriages"].NewRow();
                        dataRow["MarrID"] = iRIN;
                        dataRow["HusbID"] = rec_m.husband;
                        dataRow["WifeID"] = rec_m.wife;
                        dataRow["OldestChildID"] = rec_m.child;
                        dataRow["HusbNextMarrID"] = rec_m.hus_next_mar;
                        dataRow["WifeNextMarrID"] = rec_m.wife_next_mar;
                        dataRow["MarrDate"] = rec_m.mar.edate;
                        dataRow["MarrLoc"] = rec_m.mar.location;
                        dataRow["Note"] = GetNote(rec_m.note, "");
                        dataRow["Pcit_lnk"] = rec_m.cit_lnk;
                        dataRow["Pmmed"] = rec_m.mmed;
                        dsDataSet.Tables["tblMarriages"].Rows.Add(dataRow);
                    }
                }
                iFilePos += A16_MARRIAGE_SIZE;
                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage( "Error reading marriage records", "Contact Fenvalix Support", ex.Message, true);
                iFilePos = 0;
                return false;
            }
        }

        /// <summary>
        /// Follows a user-event list from its first record through the next pointers. The walk ends
        /// at a record with no owner or whose next pointer leads back to the starting record.
        /// </summary>
        private List<aq_user_events> ReadUEventChain(int eRIN)
        {
            List<aq_user_events> retList = new List<aq_user_events>();
            if (eRIN == 0) return retList;
            int eStart = FindRecordPosition(eRIN, (int)TRecID.A16_USER_EV_RECORD, A16_USEREVENTS_SIZE, A16_USER_EVS_PER_BLOCK);
            while (eStart > 0)
            {
                aq_user_events retData = ReadUEvent(eStart);
                if (retData.owner > 0 && (retData.next != eRIN))
                {
                    eStart = FindRecordPosition(retData.next, (int)TRecID.A16_USER_EV_RECORD, A16_USEREVENTS_SIZE, A16_USER_EVS_PER_BLOCK);
                    retList.Add(retData);
                }
                else
                {
                    eStart = 0;
                }
            }
            return retList;
        }

        /// <summary>
        /// Reads a 198-byte user-event record: seven int32 fields, two 74-byte events, the owner
        /// type and 21 skipped bytes. Object-initializer members are evaluated in the order
        /// written, so the reads follow file order.
        /// </summary>
        private aq_user_events ReadUEvent(int iFilePos = 0)
        {
            if (iFilePos > 0)
            {
                AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            }
            aq_user_events eventInfo = new aq_user_events()
            {
                next = this.AQRdr.ReadInt32(),
                prev = this.AQRdr.ReadInt32(),
                owner = this.AQRdr.ReadInt32(),
                ev_type = this.AQRdr.ReadInt32(),
                description = this.AQRdr.ReadInt32(),
                descr2 = this.AQRdr.ReadInt32(),
                sentence_override = this.AQRdr.ReadInt32(),
                uevent = ReadRegularEvent(0),
                event2 = ReadRegularEvent(0),
                owner_type = this.AQRdr.ReadChar()
            };
            AQRdr.ReadBytes(21);
            return eventInfo;
        }

        /// <summary>
        /// Lists a person's parent-couple links, starting at family_link and following
        /// next_parents. Each link is added before the check, and the walk ends when next_parents
        /// returns to the start or maps to no position.
        /// </summary>
        private List<aq_family_link> ReadFamilyChain(int famRIN)
        {
            List<aq_family_link> retList = new List<aq_family_link>();
            if (famRIN == 0) return retList;
            int famStart = FindRecordPosition(famRIN, (int)TRecID.A16_FAM_LINK_RECORD, A16_FAMILYLINK_SIZE, A16_FAM_LINKS_PER_BLOCK);
            while (famStart > 0)
            {
                aq_family_link retData = ReadFamilyLink(famStart);
                retList.Add(retData);
                // famRIN never changes, so this test catches the list coming back to its start.
                if (famRIN != retData.next_parents)
                {
                    famStart = FindRecordPosition(retData.next_parents, (int)TRecID.A16_FAM_LINK_RECORD, A16_FAMILYLINK_SIZE, A16_FAM_LINKS_PER_BLOCK);
                }
                else
                {
                    famStart = 0;
                }
            }
            return retList;
        }

        /// <summary>
        /// Returns the person record numbers of a couple's children by walking family links from
        /// the marriage's child pointer along next_younger_sibling. Only a marriage whose status is
        /// a letter or digit other than 'D' is walked.
        /// </summary>
        private List<int> ReadChildrenInFamily(int mRIN)
        {
            List<int> retList = new List<int>();
            if (mRIN == 0) return retList;
            int marStart = FindRecordPosition(mRIN, (int)TRecID.A16_MAR_RECORD, A16_MARRIAGE_SIZE, A16_MARRS_PER_BLOCK);
            aq_marriage retMarr = ReadMarriage(marStart);
            if (retMarr.status != 'D' && (Char.IsLetterOrDigit(retMarr.status)) && retMarr.child > 0)
            {
                int famStart = FindRecordPosition(retMarr.child, (int)TRecID.A16_FAM_LINK_RECORD, A16_FAMILYLINK_SIZE, A16_FAM_LINKS_PER_BLOCK);

                while (famStart > 0)
                {
                    aq_family_link retData = ReadFamilyLink(famStart);
                    retList.Add(retData.indi);
                    // retMarr.child is the first link, so the walk stops when the sibling chain
                    // comes back to it.
                    if (retMarr.child != retData.next_younger_sibling)
                    {
                        famStart = FindRecordPosition(retData.next_younger_sibling, (int)TRecID.A16_FAM_LINK_RECORD, A16_FAMILYLINK_SIZE, A16_FAM_LINKS_PER_BLOCK);
                    }
                    else
                    {
                        famStart = 0;
                    }
                }
            }

            return retList;
        }


        /// <summary>
        /// Decodes a 64-byte family link; the trailing 44 bytes are skipped.
        /// </summary>
        private aq_family_link ReadFamilyLink(int iFilePos)
        {
            if (iFilePos > 0)
            {
                AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            }
            aq_family_link retData;
            retData.father_link_type = AQRdr.ReadChar();
            retData.mother_link_type = AQRdr.ReadChar();
            retData.link_status = AQRdr.ReadChar();
            AQRdr.ReadByte();
            retData.marriage = AQRdr.ReadInt32();
            retData.next_younger_sibling = AQRdr.ReadInt32();
            retData.next_parents = AQRdr.ReadInt32();
            retData.indi = AQRdr.ReadInt32();
            AQRdr.ReadBytes(A16_CIT_LINK_SIZE);
            return retData;
        }


        /// <summary>
        /// Lists a source's live citations. With the citation dictionary loaded it walks in memory,
        /// stopping at a number the dictionary lacks (deleted ones are absent). Otherwise it reads
        /// records from the file and stops at the first deleted one.
        /// </summary>
        private List<aq_citation> ReadSouceCitationChain(int cRIN)
        {
            List<aq_citation> retList = new List<aq_citation>();
            if (CiteDict != null && CiteDict.Count > 0)
            {
                int firstRIN = cRIN;
                while (cRIN > 0 && CiteDict.ContainsKey(cRIN))
                {
                    aq_citation rec_c = CiteDict[cRIN];
                    if (rec_c.deleted == 'N')
                    {
                        retList.Add(rec_c);
                    }
                    // A next pointer equal to the first citation ends the walk.
                    cRIN = rec_c.next != firstRIN ? rec_c.next : 0;
                }
            }
            else
            {
                int cStart = FindRecordPosition(cRIN, (int)TRecID.A16_CITATION_RECORD, A16_CITATION_SIZE, A16_CITATIONS_PER_BLOCK);
                while (cStart > 0)
                {
                    aq_citation retData = ReadCitation(cStart);
                    if (retData.deleted == 'N')
                    {
                        retList.Add(retData);
                        if (cRIN != retData.next)
                        {
                            cStart = FindRecordPosition(retData.next, (int)TRecID.A16_CITATION_RECORD, A16_CITATION_SIZE, A16_CITATIONS_PER_BLOCK);
                        }
                        else
                        {
                            cStart = 0;
                        }
                    }
                    else
                    {
                        cStart = 0;
                    }
				}
            }
            return retList;
        }

        /// <summary>
        /// Decodes a 70-byte citation record: 4 header bytes, ten int32 links, a 6-byte date and 20
        /// skipped bytes.
        /// </summary>
        private aq_citation ReadCitation(int iFilePos = 0)
        {
            if (iFilePos > 0)
            {
                AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            }
            aq_citation retData;
            retData.deleted = AQRdr.ReadChar();
            retData.quality = AQRdr.ReadByte();
            AQRdr.ReadChars(2);
            retData.source_ptr = AQRdr.ReadInt32(); //EXT_SRC_ID_XREF
            retData.cit_lnk = AQRdr.ReadInt32(); //LINKED_EVENTS_XREF
            retData.next = AQRdr.ReadInt32(); //NEXT_CITATION_XREF
            retData.prev = AQRdr.ReadInt32();// PREVIOUS_CITATION_XREF
            retData.page = AQRdr.ReadInt32();  // DETAIL_XREF
            retData.pageSub = AQRdr.ReadInt32();  // DETAIL_SUB_XREF
            retData.reference = AQRdr.ReadInt32(); //  REFERENCE_XREF
            retData.actual_text = AQRdr.ReadInt32();  // ACTUAL_TEXT_XREF
            retData.comments = AQRdr.ReadInt32(); // COMMENTS_XREF
            retData.mmed = AQRdr.ReadInt32();  // MULTIMEDIA_XREF
            retData.recorded_date = ReadDate();
            AQRdr.ReadBytes(20);
            return retData;
        }

        private void CitationLinksFromCitation(int iCitLnkRIN, Dictionary<int, string> SubjLinkDict, string targetdetail = "")
        {
            if (iCitLnkRIN <= 0)
            {
                return;
            }
            if (CiteLnkDict != null && CiteDict != null)
            {
                while (iCitLnkRIN > 0 && CiteLnkDict.ContainsKey(iCitLnkRIN))
                {
                    aq_cit_link rec_l = CiteLnkDict[iCitLnkRIN];
                    if (rec_l.owner_type != 'Y' && (rec_l.owner_type > 0))
                    {
						
						int iPersonId = 0;
                        bool? isNotMarriage = null;
                        switch (rec_l.owner_type)
                        {
                            default:
                                break;
                            case (byte)'B':
                            case (byte)'C':
                            case (byte)'D':
                            case (byte)'I':
                            case (byte)'R':
                                iPersonId = rec_l.owner;
                                isNotMarriage = true;
                                break;
                            case (byte)'U':
                                iPersonId = rec_l.super_owner;
                                isNotMarriage = true;
                                break;
                            case (byte)'V':
                                iPersonId = rec_l.super_owner;
                                isNotMarriage = false;
                                break;
                            case (byte)'M':
                                iPersonId = rec_l.owner;
                                isNotMarriage = false;
                                break;
						}
                        if (isNotMarriage == true)
                        {
                            // Person entries are stored as '{|}' + detail + newline and are
                            // appended only when that exact piece is not already present, so
                            // repeated details collapse into one.
                            if (SubjLinkDict.ContainsKey(iPersonId))
                            {
                                if (!SubjLinkDict[iPersonId].Contains("{|}" + targetdetail + Environment.NewLine))
                                {
                                    SubjLinkDict[iPersonId] += "{|}" + targetdetail + Environment.NewLine;
                                }
                            }
                            else
                            {
                                SubjLinkDict.Add(iPersonId, "{|}" + targetdetail + Environment.NewLine);
                            }
                        }
						else if (isNotMarriage == false)
						{
							// Marriage owners are looked up by MarrID, so a marriage not loaded
							// into tblMarriages adds nothing. Each partner gets the detail joined
							// by newlines, without the '{|}' marker.
							DataRow[] dr = dsDataSet.Tables["tblMarriages"].Select("MarrID = " + "'" + iPersonId.ToString() + "'");
							for (int drIx = 0; drIx < dr.Length; drIx++)
							{
								int iRec = (int)dr[drIx]["HusbID"];
								if (iRec > 0)
								{
									if (SubjLinkDict.ContainsKey(iRec))
									{
										if (!SubjLinkDict[iRec].Contains(targetdetail)) 
											SubjLinkDict[iRec] += (SubjLinkDict[iRec].Length > 0 ? Environment.NewLine + targetdetail : targetdetail);
									}
									else
									{
										SubjLinkDict.Add(iRec, targetdetail);
									}
								}
								iRec = (int)dr[drIx]["WifeID"];
								if (iRec > 0)
								{
									if (SubjLinkDict.ContainsKey(iRec))
									{
                                            if(! SubjLinkDict[iRec].Contains(targetdetail))
										SubjLinkDict[iRec] += (SubjLinkDict[iRec].Length > 0 ? Environment.NewLine + targetdetail : targetdetail);
									}
									else
									{
										SubjLinkDict.Add(iRec, targetdetail);
									}
								}
							}
						}
					}
					// The walk follows next_event and ends at 0 or at a number missing from
					// CiteLnkDict.
					iCitLnkRIN = rec_l.next_event;
				}
            }
        }
        /// <summary>
        /// Walks a citation-link chain through next_cit_lnk and groups citation detail text by
        /// source record number. The detail is the note text at the citation's page field. A link
        /// whose citation is not in CiteDict gets a default record with source 0, which is skipped.
        /// </summary>
        private void SourceCollectionFromCitationLinks(int iCitLnkRIN, Dictionary<int, string> SourceLinkDict)
        {
            if (iCitLnkRIN <= 0)
            {
                return;
            }
            if (CiteLnkDict != null && CiteDict != null)
            {
                while (iCitLnkRIN > 0 && CiteLnkDict.ContainsKey(iCitLnkRIN))
                {
                    aq_cit_link rec_l = CiteLnkDict[iCitLnkRIN];
                    if (rec_l.citation > 0)
                    {
                        aq_citation rec_c = CiteDict.ContainsKey(rec_l.citation) ? CiteDict[rec_l.citation] : new aq_citation();
                        string citedetail = GetNote(rec_c.page, "");
                        if (rec_c.source_ptr > 0)
                        {
                            if (SourceLinkDict.ContainsKey(rec_c.source_ptr))
                            {
                                if (!SourceLinkDict[rec_c.source_ptr].Contains("{|}" + citedetail + Environment.NewLine))
                                {
                                    SourceLinkDict[rec_c.source_ptr] += "{|}" + citedetail + Environment.NewLine;
                                }
                            }
                            else
                            {
                                SourceLinkDict.Add(rec_c.source_ptr, "{|}" + citedetail + Environment.NewLine);
                            }
                        }
                    }

                    iCitLnkRIN = rec_l.next_cit_lnk;
                }
            }
        }

        /// <summary>
        /// Decodes a 44-byte link: owner type, apply type, 2 skipped bytes, eight int32 fields and
        /// 8 skipped bytes.
        /// </summary>
        private aq_cit_link ReadCitationLink(int iFilePos = 0)
        {
            if (iFilePos > 0)
            {
                AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            }
            aq_cit_link retData;
            retData.owner_type = AQRdr.ReadByte();
            retData.apply_type = AQRdr.ReadByte();
            AQRdr.ReadBytes(2);
            retData.owner = AQRdr.ReadInt32();
            retData.super_owner = AQRdr.ReadInt32();
            retData.citation = AQRdr.ReadInt32();
            retData.next_cit_lnk = AQRdr.ReadInt32();
            retData.prev_cit_lnk = AQRdr.ReadInt32();
            retData.next_event = AQRdr.ReadInt32();
            retData.prev_event = AQRdr.ReadInt32();
            retData.FSSrcID = AQRdr.ReadInt32();
            AQRdr.ReadBytes(8);
            return retData;
        }

        /// <summary>
        /// Decodes a 142-byte source record. Counting one byte per ReadChar, the reads add up to
        /// 142 bytes.
        /// </summary>
        private aq_source ReadSource(int iFilePos = 0)
        {
            if (iFilePos > 0)
            {
                AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            }
            aq_source retData;
            retData.name = AQRdr.ReadInt32();
            retData.citation = AQRdr.ReadInt32();
            retData.repo_ptr = AQRdr.ReadInt32();
            retData.call = AQRdr.ReadInt32();
            retData.author = AQRdr.ReadInt32();
            retData.title = AQRdr.ReadInt32();
            retData.facts = AQRdr.ReadInt32();
            retData.actual_text = AQRdr.ReadInt32();
            retData.comments = AQRdr.ReadInt32();
            retData.freeformEntry = AQRdr.ReadInt32();
            retData.freeformSub = AQRdr.ReadInt32();
            retData.mmed = AQRdr.ReadInt32();
            AQRdr.ReadBytes(16);
            retData.auth_short = AQRdr.ReadInt32();
            retData.other = AQRdr.ReadInt32();
            retData.next = AQRdr.ReadInt32();
            AQRdr.ReadBytes(32);
            retData.type = AQRdr.ReadChars(2);
            retData.master = AQRdr.ReadChar();
            AQRdr.ReadBytes(2);
            retData.deleted = AQRdr.ReadByte();
            retData.cit_cnt = AQRdr.ReadInt16();
            retData.quality = AQRdr.ReadByte();
            AQRdr.ReadBytes(4);
            retData.freeform = AQRdr.ReadByte();
            AQRdr.ReadBytes(20);
            return retData;
        }

        /// <summary>
        /// Maps two-character source type codes to fixed template identifiers, returned as decimal
        /// text. Codes not listed, including an empty type, get the default identifier.
        /// GetExternalSourceByID parses the text back to a long.
        /// </summary>
        private string SourceTemplate(string sourceType)
        {
            switch (sourceType)
            {
                case "BK":
                case "DP":
                case "DI":
                case "CC":
                    return 77729153271532533L.ToString();
                case "BC":
                case "DC":
                case "MC":
                    return 77761008260643179L.ToString();
                case "PH":
                case "AV":
                case "AP":
                    return 77765382027983851L.ToString();
                case "AR":
                case "DJ":
                    return 77763030526919243L.ToString();
                case "DN":
                case "NC":
                case "NU":
                case "OB":
                    return 77764373485236449L.ToString();
                case "AD":
                case "BA":
                case "BD":
                case "BU":
                case "CE":
                case "CI":
                case "CH":
                case "CR":
                case "CZ":
                case "CU":
                case "DA":
                case "DE":
                case "ER":
                case "EY":
                case "IR":
                case "LR":
                case "MR":
                case "MB":
                case "MO":
                case "PR":
                case "TX":
                case "TR":
                case "VR":
                case "NR":
                    return 77765119095430818L.ToString();
                case "EF":
                    return 77765383651985061L.ToString();
                default:
                    return 77765378580141533L.ToString();
            }
        }

        /// <summary>
        /// Adds a tblSource row only for a source marked 'N' that has at least one citation. The
        /// display name prefers the short name and falls back to the title, or the other way round
        /// when the titling option is TitleFirst.
        /// </summary>
        private bool ProcessNextSourceInBlock(ref int iFilePos, int iRIN)
        {
            try
            {
                // read the file a step at a time...
                aq_source rec_s = ReadSource(0);
                if (rec_s.citation > 0 && rec_s.deleted == 'N')
                {
                    string sName = LookupOtherName(rec_s.name);
                    string sTitle = LookupOtherName(rec_s.title);
                    string useTitle = string.IsNullOrEmpty(sName) ? sTitle : sName;
                    if (_configService.GetOptions().SourceTitlingMode == ESourceTitlingMode.TitleFirst)
                    {
                        useTitle = string.IsNullOrEmpty(sTitle) ? sName : sTitle;
                    }
                    string sType = new string(rec_s.type).Trim('\0');
                    string sURL = string.Empty;
                    string sBulkCapt = "";
                    // Free-form sources take their bulk text from the note chain. Otherwise the
                    // 'other' name, when present, is prefixed with 'Additional Info: '.
                    if (rec_s.freeform > 0)
                    {
                        sBulkCapt = GetNote(rec_s.freeformEntry, "");
                    }
                    else if (rec_s.other > 0)
                    {
                        sBulkCapt = String.Format("Additional Info: {0}", LookupOtherName(rec_s.other));
                    }


                    DataRow dataRow = dsDataSet.Tables["tblSource"].NewRow();
                    dataRow["SourceID"] = iRIN;
                    dataRow["ExternalID"] = iRIN;
                    dataRow["SourceTitle"] = sTitle;
                    dataRow["SourceAuthor"] = LookupOtherName(rec_s.author);
                    dataRow["SourceLabel"] = sName;
                    dataRow["URL"] = sURL;
                    dataRow["BulkCapture"] = sBulkCapt;
                    dataRow["SrcPubl"] = LookupOtherName(rec_s.facts);
                    dataRow["SrcNote"] = GetNote(rec_s.comments, "");
                    dataRow["FilingRef"] = "";
                    dataRow["SrcMPub"] = "";
                    dataRow["SrcRollNum"] = "";
                    dataRow["SrcCallNum"] = LookupMiscName(rec_s.call);
                    // GetReposName reads tblRepos, which FillDTMgrDataSet loads before this table.
                    dataRow["Repository Name"] = rec_s.repo_ptr > 0 ? GetReposName(rec_s.repo_ptr) : "";
                    dataRow["TemplateCode"] = SourceTemplate(sType);
                    dataRow["Document Type"] = "";
                    dataRow["UseStandard"] = 0;
                    dataRow["IDAR"] = rec_s.repo_ptr;
                    dataRow["SourceName"] = useTitle;
                    dataRow["Pmmedia"] = rec_s.mmed;
                    dataRow["Pcitation"] = rec_s.citation;
                    // iFilePos still points at this record's start here; it advances only after
                    // the row is added.
                    dataRow["FilePos"] = iFilePos;
                    dsDataSet.Tables["tblSource"].Rows.Add(dataRow);
                }
                iFilePos += A16_SOURCE_SIZE;
                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading source records", "Contact Fenvalix Support", ex.Message, true);
                iFilePos = 0;
                return false;
            }
        }

        /// <summary>
        /// Decodes a 64-byte repository record: eight int32 fields, 12 skipped bytes, a source
        /// count, the deleted byte and 17 skipped bytes.
        /// </summary>
        private aq_repository ReadRepository(int iFilePos = 0)
        {
            if (iFilePos > 0)
            {
                AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            }
            aq_repository retData;
            retData.name = AQRdr.ReadInt32();
            retData.address1 = AQRdr.ReadInt32();
            retData.address2 = AQRdr.ReadInt32();
            retData.address3 = AQRdr.ReadInt32();
            retData.address4 = AQRdr.ReadInt32();
            retData.phone = AQRdr.ReadInt32();
            retData.notes = AQRdr.ReadInt32();
            retData.source = AQRdr.ReadInt32();
            AQRdr.ReadBytes(A16_INDIVS_PER_BLOCK);
            retData.source_cnt = AQRdr.ReadInt16();
            retData.deleted = AQRdr.ReadByte();
            AQRdr.ReadBytes(17);
            return retData;
        }

        private bool ProcessNextRepositoryInBlock(ref int iFilePos, int iRIN)
        {
            try
            {
                // read the file a step at a time...
                aq_repository rec_r = ReadRepository(0);
                if (rec_r.deleted == 'N' && (rec_r.name > 0))
                {
                    DataRow dataRow = dsDataSet.Tables["tblRepos"].NewRow();
                    dataRow["IDAR"] = iRIN;
                    dataRow["AddrName"] = LookupMiscName(rec_r.name);
                    dataRow["Address1"] = LookupDataName(rec_r.address1);
                    StringBuilder addrNotes = new StringBuilder();
                    if (rec_r.address2 > 0)
                    {
                        addrNotes.Append(LookupDataName(rec_r.address2));
                        addrNotes.Append(Environment.NewLine);
                    }
                    if (rec_r.address3 > 0)
                    {
                        addrNotes.Append(LookupDataName(rec_r.address3));
                        addrNotes.Append(Environment.NewLine);
                    }
                    if (rec_r.address4 > 0)
                    {
                        addrNotes.Append(LookupDataName(rec_r.address4));
                        addrNotes.Append(Environment.NewLine);
                    }
                    if (addrNotes.Length > 0)
                    {
                        addrNotes.Append(Environment.NewLine);
                    }
                    addrNotes.Append(GetNote(rec_r.notes,""));
                    dataRow["AddrNotes"] = addrNotes.ToString();
                    dataRow["Phone1"] = LookupDataName(rec_r.phone);
                    dataRow["Phone2"] = "";
                    dataRow["Address2"] = "";
                    dataRow["City"] = "";
                    dataRow["State"] = "";
                    dataRow["ZipCode"] = "";
                    dataRow["Country"] = "";
                    dataRow["Email"] = "";
                    dataRow["HomePage"] = "";
                    dsDataSet.Tables["tblRepos"].Rows.Add(dataRow);
				}
                iFilePos += A16_REPOSITORY_SIZE;
                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading repository records", "Contact Fenvalix Support", ex.Message, true);
                iFilePos = 0;
                return false;
            }
        }

        /// <summary>
        /// Decodes a 255-byte note segment: the 'QNTZ' tag, next and previous segment numbers, a
        /// record number, a type character and 238 text bytes read as UTF-8 with NULs removed. An
        /// unexpected tag still consumes the 255 bytes and returns an empty segment with no
        /// successor.
        /// </summary>
        private aq_notes ReadNote(int iFilePos = 0)
        {
            if (iFilePos > 0)
            {
                AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            }
            aq_notes retData;

            if (String.Compare(new string(AQRdr.ReadChars(4)), "QNTZ", false) == 0)
            {
                retData.next_block = AQRdr.ReadInt32();
                retData.prev_block = AQRdr.ReadInt32();
                retData.frec_num = AQRdr.ReadInt32();
                retData.rectype = AQRdr.ReadChar();
                // 255 minus the 17 header bytes already read.
                byte[] bits = AQRdr.ReadBytes(A16_NOTES_SIZE - 17);
                if (retData.frec_num > 0)
                {
                    retData.text = Encoding.UTF8.GetString(bits).Trim('\0');
                }
                else
                {
                    retData.text = "";
                }
            }
            else
            {
                AQRdr.ReadBytes(A16_NOTES_SIZE - 4);
                retData.next_block = retData.prev_block = retData.frec_num = 0;
                retData.rectype = ' ';
                retData.text = "";
            }
            return retData;
        }

        /// <summary>
        /// Adds a tblNotes row only for segments whose frec_num is positive.
        /// </summary>
        private bool ProcessNextNoteInBlock(ref int iFilePos, int iRIN)
        {
            try
            {
                // read the file a step at a time...
                aq_notes rec_n = ReadNote(0);
                if (rec_n.frec_num > 0)
                {
                    DataRow dataRow = dsDataSet.Tables["tblNotes"].NewRow();
                    dataRow["NoteID"] = iRIN;
                    dataRow["Text"] = rec_n.text;
                    dataRow["NextNoteID"] = rec_n.next_block;
                    dsDataSet.Tables["tblNotes"].Rows.Add(dataRow);
                }

                iFilePos += A16_NOTES_SIZE;
                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("Error reading note records", "Contact Fenvalix Support", ex.Message, true);
                iFilePos = 0;
                return false;
            }
        }
        /// <summary>
        /// Always seeks first, then decodes a 68-byte media record: seven int32 fields, type, owner
        /// type, a skipped short, width, height and 32 skipped bytes.
        /// </summary>
        private aq_multimrec ReadMMedia(int iFilePos)
        {
            AQRdr.BaseStream.Seek(iFilePos, SeekOrigin.Begin);
            aq_multimrec mmData;
            mmData.recptr = this.AQRdr.ReadInt32();
            mmData.next = AQRdr.ReadInt32();
            mmData.previous = AQRdr.ReadInt32();
            mmData.path = AQRdr.ReadInt32();
            mmData.caption = AQRdr.ReadInt32();
            mmData.desc = AQRdr.ReadInt32();
            mmData.audio = AQRdr.ReadInt32();
            mmData.mm_type = AQRdr.ReadChar();
            mmData.ownerType = AQRdr.ReadByte();
            AQRdr.ReadInt16();
            mmData.nWidth = AQRdr.ReadInt16();
            mmData.nHeight = AQRdr.ReadInt16();
            AQRdr.ReadBytes(32);
            return mmData;
        }

        /// <summary>
        /// Builds media models from a media list. The walk ends at a record with no owner pointer
        /// or path, or whose next pointer leads back to the first record.
        /// </summary>
        private List<MediaRecModel> ReadMMediaChain(int mmRIN)
        {
            List<MediaRecModel> retList = new List<MediaRecModel>();
            if (mmRIN == 0) return retList;
            int mmStart = FindRecordPosition(mmRIN, (int)TRecID.A16_MEDIA_RECORD, A16_MULRIMREC_SIZE, A16_MEDIAS_PER_BLOCK);
            while (mmStart > 0)
            {
                aq_multimrec retData = ReadMMedia(mmStart);
                if (retData.recptr > 0  &&  retData.path != 0)
                {
                    var mediaData = new MediaRecModel()
                    {
                        Caption = LookupMiscName(retData.caption),
                        Description = GetNote(retData.desc, ""),
                        FilePath = LookupMiscName(retData.path),
                        ExternalID = -1
                    };
                    // A path without ':\' is treated as relative to the open file's folder.
                    // Example: photos\a.jpg next to C:\Trees\family.db becomes
                    // C:\Trees\photos\a.jpg.
                    if( !mediaData.FilePath.Contains(":\\"))
                    {
                        var baseFolder = System.IO.Path.GetDirectoryName(FilePath);
                        mediaData.FilePath = System.IO.Path.Combine(baseFolder, mediaData.FilePath);
					}
                    if(String.IsNullOrEmpty(mediaData.Caption))
                    {
                        mediaData.Caption = System.IO.Path.GetFileName(mediaData.FilePath);
					}
                    if (retData.next != mmRIN)
                    {
                        mmStart = FindRecordPosition(retData.next, (int)TRecID.A16_MEDIA_RECORD, A16_MULRIMREC_SIZE, A16_MEDIAS_PER_BLOCK);
                        retList.Add(mediaData);
                    }
                    else
                    {
                        mmStart = 0;
                    }
                }
                else
                {
                    mmStart = 0;
                }
            }
            return retList;
        }

        /// <summary>
        /// Converts date text to the stored format through DateField. Only the first capitalization
        /// setting depends on the ini DMM option: Always for 3 or 5, Never otherwise. Empty or null
        /// input is returned unchanged.
        /// </summary>
        protected override string GedcomDate(string dateText)
        {
            if (!string.IsNullOrEmpty(dateText))
            {
                DateField fld;

                if (DMM == 3 || DMM == 5)
                {
                    fld = new DateField(dateText, _configService, _dialogService, EDateNameFormat.Abbreviated, EDateNameFormat.Abbreviated, ECapsUseage.Always, ECapsUseage.Never, true);
                }
                else
                {
                    fld = new DateField(dateText, _configService, _dialogService,EDateNameFormat.Abbreviated, EDateNameFormat.Abbreviated, ECapsUseage.Never, ECapsUseage.Never, true);
                }

                return fld.StoredFormat;
            }
            else
                return dateText;
        }
        #endregion


        #endregion

        #region Export 
        /// <summary>
        /// Marks that an export is running. GetExternalSourceByID and GetRepositoryIDBySrcID use
        /// this flag to tag logged errors as export rather than import.
        /// </summary>
        public override bool ExportInformationData(CSyncExport SyncExport)
        {
            IncGedcom551 = true;
            mbDocumentExportInProgress = true;
            return base.ExportInformationData(SyncExport);
        }

        /// <summary>
        /// Returns -1 whatever ID is passed.
        /// </summary>
        public override long AdjustSubjectID(long id)
        {
            return -1L;
        }

        public override long AdjustRepositoryID(long idar)
        {
            return -1L;
        }

        public override long AdjustSourceID(long idsr)
        {
            return -1L;
        }

        /// <summary>
        /// Seeds the base class's xref maxima from the highest record numbers seen during the load,
        /// leaves the family and media maxima at 0, and folds the repository home page into its
        /// notes before building.
        /// </summary>
        public override cGEDFile BuildExportDocument(CSyncExport SyncExport)
        {
            mMaxIndixref = _maxIndivID;
            mMaxIndixrefOffset = 0;
            mMaxSOURxref = _maxSourceID;
            mMaxSOURxrefOffset = 0;
            mMaxREPOxref = _maxRepositoryID;
            mMaxREPOxrefOffset = 0;
            mMaxFAMxref = 0;
            mMaxFAMxrefOffset = 0;
            mMaxOBJExref = 0;
            mMaxOBJExrefOffset = 0;
            UseObjectReferences = true;
            // Example: home page text H and notes N become notes 'H', newline, 'N', and the home
            // page is cleared.
            if (!String.IsNullOrEmpty(SyncExport.Repository.HomePage))
            {
                if (String.IsNullOrEmpty(SyncExport.Repository.AddrNotes))
                {
                    SyncExport.Repository.AddrNotes = SyncExport.Repository.HomePage;
                    SyncExport.Repository.HomePage = String.Empty;
                }
                else
                {
                    SyncExport.Repository.AddrNotes = SyncExport.Repository.HomePage
                        + Environment.NewLine + SyncExport.Repository.AddrNotes;
                    SyncExport.Repository.HomePage = String.Empty;
                }
            }

            return base.BuildExportDocument(SyncExport);
        }

        public override long ExportPerson(CPerson udtPerson, bool update = true)
        {
            IncGedcom551 = true;
            return base.ExportPerson(udtPerson, update);
        }

        /// <summary>
        /// Applies the same home-page folding as BuildExportDocument before the base export.
        /// </summary>
        public override long ExportRepository(CSyncExport SyncExport)
        {
            IncGedcom551 = true;
            if (!String.IsNullOrEmpty(SyncExport.Repository.HomePage))
            {
                if (String.IsNullOrEmpty(SyncExport.Repository.AddrNotes))
                {
                    SyncExport.Repository.AddrNotes = SyncExport.Repository.HomePage;
                    SyncExport.Repository.HomePage = String.Empty;
                }
                else
                {
                    SyncExport.Repository.AddrNotes = SyncExport.Repository.HomePage
                        + Environment.NewLine + SyncExport.Repository.AddrNotes;
                    SyncExport.Repository.HomePage = String.Empty;
                }
            }

            return base.ExportRepository(SyncExport);
        }

        /// <summary>
        /// Applies the same home-page folding before the base source export.
        /// </summary>
        public override long ExportSource(CSyncExport SyncExport)
        {
            IncGedcom551 = true;
            if (!String.IsNullOrEmpty(SyncExport.Repository.HomePage))
            {
                if (String.IsNullOrEmpty(SyncExport.Repository.AddrNotes))
                {
                    SyncExport.Repository.AddrNotes = SyncExport.Repository.HomePage;
                    SyncExport.Repository.HomePage = String.Empty;
                }
                else
                {
                    SyncExport.Repository.AddrNotes = SyncExport.Repository.HomePage
                        + Environment.NewLine + SyncExport.Repository.AddrNotes;
                    SyncExport.Repository.HomePage = String.Empty;
                }
            }

            return base.ExportSource(SyncExport);
        }

        public override long ExportSource(CSyncExport SyncExport, ref cGedcomSourceRecord SOUR)
        {
            IncGedcom551 = true;
            return base.ExportSource(SyncExport, ref SOUR);
        }

        public override long ExportRepository(CSyncExport SyncExport, ref cGedcomRepositoryRecord REPO)
        {
            IncGedcom551 = true;
            return base.ExportRepository(SyncExport, ref REPO);
        }

		/// <summary>
		/// Resets ExternalID to -1 after the base export has used it.
		/// </summary>
		public override bool ExportSelectedSource(CSource udtSource, TransferObj transferObj, List<MediaRecModel> mediaRecs)
		{
			var result = base.ExportSelectedSource(udtSource, transferObj, mediaRecs);
			udtSource.ExternalID = -1;
			return result;
		}

        /// <summary>
        /// Resets IDAR to -1 after the base export has used it.
        /// </summary>
        public override bool ExportSelectedRepository(CRepository udtRepos, TransferObj transferObj, List<MediaRecModel> mediaRecs)
        {
            var result = base.ExportSelectedRepository(udtRepos, transferObj, mediaRecs);
            udtRepos.IDAR = -1;
            return result;
        }
        /// <summary>
        /// Moves the event address to the front of the location and clears the address. Example:
        /// address '12 Main St' and location 'Springfield' become '12 Main St, Springfield'.
        /// </summary>
        protected override cGedcomIndividualEventStructure ExportEvent(DocumentEventModel pEvent, EventPersonModel eperson, long IDSR, string pPersonalFileID, EventPersonModel eperson2)
        {
            if (!String.IsNullOrEmpty(pEvent.EventAddr))
            {

                if (!String.IsNullOrEmpty(pEvent.EventLocation))
                {
                    pEvent.EventLocation = String.Format("{0}, {1}", pEvent.EventAddr, pEvent.EventLocation);
                }
                else
                {
                    pEvent.EventLocation = pEvent.EventAddr;
                }
                pEvent.EventAddr = string.Empty;
            }
            return base.ExportEvent(pEvent, eperson, IDSR, pPersonalFileID, eperson2);
        }

        #endregion

        #region External Methods
        /// <summary>
        /// Loads the whole file into tables. Names must be buffered before any record reader runs,
        /// and the GUID and note tables must load before rows that embed identifiers and notes.
        /// Repositories must load before sources, and people and marriages before FillMarriages.
        /// Errors are logged and shown, and the method returns true.
        /// </summary>
        public override bool FillDTMgrDataSet()
		{
			DataSet = new DataSet();
			bool result = true;

            // Clear out any prior dictionaries
            SourceNameDict.Clear();
            ReposNameDict.Clear();
            FSIDDict.Clear();

			try
			{
				ConstructDataSet();
                // Buffers all the name blocks; from here on, every Lookup* call reads memory.
                SetupNames();

                // Individual rows read identifiers from FSIDDict during their load, and the
                // citation dictionaries serve the later source and subject queries.
                BuildFSIDDictionary();
                BuildCiteLinkDictionary();
                BuildCitationDictionary();
                LogUtil.Log("ExtDataService: AQ Dictionaries built.", ELogPriority.Information);

                // Identifier and note tables come first because later rows embed note text and
                // identifier chains read from them.
                LoadDataSetTable("tblGUID");
                LoadDataSetTable("tblNotes");
                LogUtil.Log("ExtDataService: AQ GUID/Notes tables read.", ELogPriority.Information);

                // Repositories load before sources because each source row reads its repository's
                // name from tblRepos.
                LoadDataSetTable("tblRepos");
                LoadDataSetTable("tblSource");
                LogUtil.Log("ExtDataService: AQ Repos/Source tables read.", ELogPriority.Information);

                LoadDataSetTable("tblPeople");
                LogUtil.Log("ExtDataService: AQ People tables read.", ELogPriority.Information);
                
                LoadDataSetTable("tblMarriages");
                LogUtil.Log("ExtDataService: AQ Marriage table read.", ELogPriority.Information);

                // Runs after both tblPeople and tblMarriages exist, because the marriage rows and
                // spouse names come from those tables.
                FillMarriages();
                
                // Each of these sets its base maximum from this load's counter, but only when the
                // maximum is still 0.
                SetINDIXREF();
                SetSOURXREF();
                SetREPOXREF();
                LogUtil.Log("ExtDataService: AQ Marriages Filled / FillDTMgrDataSet completed.", ELogPriority.Information);
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				_dialogService.ShowExceptionMessage("An error occurred while attempting to read the Ancestral Quest file.","Contact Fenvalix Support", ex.Message, true);
			}

			return result;
		}

		/// <summary>
		/// For each person with a first-marriage pointer, fills the three marriage columns from
		/// GetMarriageChain. It accepts the changes so the edits are not left pending.
		/// </summary>
		private void FillMarriages()
		{
            DataTable dT = DataSet.Tables["tblPeople"];
            foreach (DataRow dr in dT.Rows)
            {

                int iRec = (int)dr["PMarriage"];
                int iSelf = (int)dr["LinkedID"];
                if (iRec > 0)
                {
                    GetMarriageChain(iRec, out string dates, out string locales, out string mates, iSelf);
                    dr["MarriageYear"] = dates;
                    dr["MarriageLoc"] = locales;
                    dr["MarriageSpouse"] = mates;
                    dr.AcceptChanges();
                }
            }
            dT.AcceptChanges();
        }

        /// <summary>
        /// Does the same as FillMarriages for one CPerson, using its PersonID as the person number.
        /// </summary>
        private void FillExternalPersonMarriages(int marrRin, ref CPerson person)
        {
            int iSelf = (int)person.PersonID;
            if (marrRin > 0)
            {
                GetMarriageChain(marrRin, out string dates, out string locales, out string mates, iSelf);
                person.MarriageYear = dates;
                person.MarriageLoc = locales;
                person.MarriageSpouse = mates;
            }
        }

		public override string GetDBVersion()
		{
			return "";
		}

		/// <summary>
		/// Fills a CPerson directly from the file record named by LinkedID, not from tblPeople.
		/// '?', or an empty or zero LinkedID, returns false, and a non-numeric one throws from
		/// Int32.Parse before the try block. Returns true only for a live individual.
		/// </summary>
		public override bool GetExternalPersonByID(CPerson person)
		{
			bool result = false;
			if (person == null || person.LinkedID == "?")
			{
				return false;
			}
            int iRin = 0;
            if (!String.IsNullOrEmpty(person.LinkedID))
            {
                iRin = Int32.Parse(person.LinkedID);
			}
			if (iRin == 0)
			{
				return false;
			}
			person.Clear();
			person.LinkedID = iRin.ToString();
			person.PersonID = -1L;
			person.UniqueID = iRin.ToString();

			try
			{
				aq_individ retIndi;
                {
                    // must be on file
                    int fRecPos = FindRecordPosition(iRin, (int)TRecID.A16_INDI_RECORD, A16_INDIV_SIZE, A16_INDIVS_PER_BLOCK);
                    // A record number that maps to no position means the person is not on file.
                    if (fRecPos == 0) return false;
                    retIndi = ReadIndiv(fRecPos);
                }
                string sName = LookupName(retIndi.surname);
                string gName1 = LookupName(retIndi.given1).Trim();
                string gName2 = LookupName(retIndi.given2).Trim();
                string gName3 = LookupName(retIndi.given3).Trim();
                string gtitle = LookupName(retIndi.title).Trim();
                string gPrefix = LookupName(retIndi.titlepre).Trim();
                string iNick = LookupName(retIndi.nick).Trim();
                string iAlias = LookupName(retIndi.aka).Trim();
                if (!String.IsNullOrEmpty(gName2)) gName2 = " " + gName2;
                if (!String.IsNullOrEmpty(gName3)) gName3 = " " + gName3;
                string iNames = (gName1 + gName2 + gName3).Trim();
                string gName = iNames;
                if (gPrefix.Length > 0 && !(gName.StartsWith(gPrefix)))
                {
                    gName = gPrefix + " " + gName;
                }
                if (gtitle.Length > 0)
                {
                    gName = gName + ", " + gtitle;
                }

                if (retIndi.sex != 'D' && retIndi.sex > 0)
                {
                    // Create Person block
                    person.Surname = sName;
                    person.Given = iNames;
                    person.Prefix = gPrefix;
                    person.Suffix = gtitle;
                    person.NickName = iNick;
                    person.Alias = iAlias;
                    person.BirthYear = retIndi.birth.edate;
                    person.BirthLoc = retIndi.birth.location;
                    person.DeathYear = retIndi.death.edate;
                    person.DeathLoc = retIndi.death.location;
                    person.MarriageYear = "";
                    person.MarriedNames = "";
                    person.MarriageLoc = "";
                    person.MarriageSpouse = "";
                    person.Sex = retIndi.sex.ToString();
                    if (retIndi.idnum > 0)
                    {
                        person.RefNo = LookupName(retIndi.idnum);
                    }
                    person.AFN = "";
                    person.FSID =  retIndi.NFS > 0 ? LookupFSFTID(retIndi.NFS) : "";
                    person.UID =  retIndi.guid > 0 ? GetGuidChain(retIndi.guid) : "";
                    // Remarks are read from the note chain in the file rather than from tblNotes,
                    // so this works without the bulk load.
                    person.Remarks = retIndi.note > 0 ? GetNoteFromFile(retIndi.note, "") : "";
                    person.Include = true;
                    FillExternalPersonMarriages(retIndi.marriage, ref person);
					result = true;
				}


			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				_dialogService.ShowExceptionMessage("An error occurred while attempting to find a person by their ID.", "Contact Fenvalix Support", ex.Message, true);
			}
			// The include flags follow which identifiers are non-empty. AdvancedExport 1, 2 or 3
			// picks RefNo, AFN or FSID as the alternate ID when that field has text.
			try
			{
				if (person.Include)
				{
					if (!String.IsNullOrEmpty(person.RefNo))
					{
						person.IncRefNo = true;
					}
					else
					{
						person.IncRefNo = false;
					}
					if (!String.IsNullOrEmpty(person.AFN))
					{
						person.IncAFN = true;
					}
					else
					{
						person.IncAFN = false;
					}
					if (!String.IsNullOrEmpty(person.FSID))
					{
						person.IncFSID = true;
					}
					else
					{
						person.IncFSID = false;
					}
					person.AlternatePersonID = "";
					if ((AdvancedExport == 1) & !String.IsNullOrEmpty(person.RefNo))
					{
						person.AlternatePersonID = person.RefNo;
					}
					else if ((AdvancedExport == 2) & !String.IsNullOrEmpty(person.AFN))
					{
						person.AlternatePersonID = person.AFN;
					}
					else if ((AdvancedExport == 3) & !String.IsNullOrEmpty(person.FSID))
					{
						person.AlternatePersonID = person.FSID;
					}
				}
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				_dialogService.ShowExceptionMessage("An error occurred while attempting to find a person by their ID.", "Contact Fenvalix Support", ex.Message, true);
			}
			return result;
		}

		/// <summary>
		/// Takes the first record number whose name matches case-insensitively and reads that
		/// repository from the file. Returns true once a match is read, even if the record fails
		/// the live check and the repository stays cleared. Returns false when no name matches or
		/// the read throws.
		/// </summary>
		public override bool GetExternalRepositoryByName(CRepository repository)
		{
            var repos = GetExternalRepositoryIDByName(repository.AddrName);
            if (repos.Count > 0)
            {
                
                try
                {
                    int iRec = (int)repos[0];
                    int Pos = FindRecordPosition(iRec, (int)TRecID.A16_REPOSITORY_RECORD, A16_REPOSITORY_SIZE, A16_REPOS_PER_BLOCK);
                    repository.Clear();
                    aq_repository retData = ReadRepository(Pos);
                    if (retData.deleted == 'N' && (retData.name > 0))
                    {
						repository.IDAR = iRec;
                        repository.AddrName = LookupMiscName(retData.name);
                        repository.Address1 = LookupDataName(retData.address1);
                        StringBuilder addrNotes = new StringBuilder();
                        if (retData.address2 > 0)
                        {
                            addrNotes.Append(LookupDataName(retData.address2));
                            addrNotes.Append(Environment.NewLine);
                        }
                        if (retData.address3 > 0)
                        {
                            addrNotes.Append(LookupDataName(retData.address3));
                            addrNotes.Append(Environment.NewLine);
                        }
                        if (retData.address4 > 0)
                        {
                            addrNotes.Append(LookupDataName(retData.address4));
                            addrNotes.Append(Environment.NewLine);
                        }
                        if (addrNotes.Length > 0)
                        {
                            addrNotes.Append(Environment.NewLine);
                        }
                        addrNotes.Append(GetNote(retData.notes, ""));
                        repository.AddrNotes = addrNotes.ToString();
                        repository.Phone1 = LookupDataName(retData.phone);
                    }

                    return true;
                }
                catch (Exception ex)
                {
                    _dialogService.ShowExceptionMessage("Error reading repository records", "Contact Fenvalix Support", ex.Message, true);
                }
            }
			


			return false;
		}

		/// <summary>
		/// Reads the source named by ExternalID from the file and fills the CSource. Only a source
		/// marked 'N' with at least one citation counts as found. Errors are posted as an
		/// Error-priority ImportExportLogMessage through the default DevExpress messenger and then
		/// rethrown.
		/// </summary>
		public override bool GetExternalSourceByID(CSource source)
		{
			bool result = false;
			long lExternalID = source.ExternalID;
			if (lExternalID <= 0L)
			{
				return result;
			}
			source.Clear();
			source.SourceID = lExternalID;
			int recPos = (int)lExternalID;
			try
			{
				// must be on file
				int fRecPos = FindRecordPosition(recPos, (int)TRecID.A16_SOURCE_RECORD, A16_SOURCE_SIZE, A16_SOURCES_PER_BLOCK);
				if (fRecPos == 0)
				{
					return false;
				}
				aq_source retSource = ReadSource(fRecPos);
                if (retSource.citation > 0 && retSource.deleted == 'N') {

                    string sName = LookupOtherName(retSource.name);
                    string sTitle = LookupOtherName(retSource.title);
                    string sType = new string(retSource.type).Trim('\0');
                    string iBulk = "";
                    if (retSource.freeform > 0)
                    {
                        iBulk = GetNoteFromFile(retSource.freeformEntry, "");
                    }
                    else if (retSource.other > 0)
                    {
						iBulk = String.Format("Additional Info: {0}", LookupOtherName(retSource.other));
					}

					source.SourceID = (int)lExternalID;
					source.ExternalID = (int)lExternalID;
                    source.SourceTitle = sTitle;
					source.tAuthor = LookupOtherName(retSource.author);
					source.SourceLabel = sName;
					// URL and BulkCapture both receive the free-form or additional-info text.
					source.URL = source.BulkCapture  = iBulk;
					source.tPublisher = LookupOtherName(retSource.facts);
					source.SrcNote = GetNoteFromFile(retSource.comments, "");
                    source.FilingRef = "";
					source.SrcMPub = "";
					source.SrcRollNum = "";
					source.SrcCallNum = LookupMiscName(retSource.call);
					source.TemplateCode = String.IsNullOrEmpty(SourceTemplate(sType)) ? 0L : long.Parse(SourceTemplate(sType));
					source.UseStandard = false;
					source.IDAR = retSource.repo_ptr;
					result = true;
				}
			}
			catch (Exception ex)
			{
				MessengerExtensions.Send<ImportExportLogMessage>(DevExpress.Mvvm.Messenger.Default, new ImportExportLogMessage
				{
					Priority = ELogPriority.Error,
					Description = string.Format("Error getting source from RootsMagic.   {0}", lExternalID.ToString()),
					TechInfo = "",
					exception = ex,
					TransferMode = mbDocumentExportInProgress ? EDataTransferType.SynchronizationExport : EDataTransferType.SynchronizationImport
				});
				throw ex;
			}

			return result;
		}
		/// <summary>
		/// Builds the repository name map on first use, then returns every record number whose name
		/// equals addrName, ignoring case. An empty name gives an empty list.
		/// </summary>
		public override List<long> GetExternalRepositoryIDByName(string addrName)
		{
            List<long> iDARList = new List<long>();

            // An empty map is rebuilt on every call, so a file without named repositories is
            // scanned again each time.
            if (ReposNameDict.Count == 0) BuildReposNameDictionary();
            if (ReposNameDict.Count > 0)
            {
                if (!String.IsNullOrEmpty(addrName))
                {
                    foreach (KeyValuePair<int, string> repos in ReposNameDict)
                    {
                        if (String.Compare(repos.Value, addrName, true) == 0)
                        {
                            iDARList.Add(repos.Key);
                        }
                    }
                }
            }
            return iDARList;
        }

        /// <summary>
        /// Builds the source name map on first use, then returns every record number whose name
        /// equals srcName, ignoring case.
        /// </summary>
        public override List<long> GetExternalSourceIDByName(string srcName)
        {
            List<long> iSourceIDList = new List<long>();

            if (SourceNameDict.Count == 0) BuildSourceNameDictionary();
            if(!String.IsNullOrEmpty(srcName))
                if (SourceNameDict.Count > 0)
                {
                    foreach (KeyValuePair<int, string> src in SourceNameDict)
                    {
                        if (String.Compare(src.Value, srcName, true) == 0)
                        {
                            iSourceIDList.Add(src.Key);
                        }
                    }
                }
            return iSourceIDList;

        }

		/// <summary>
		/// Gives each distinct file-and-title pair one media xref and adds its multimedia record
		/// once. The key is trimmed and upper-cased, so 'a.jpg' and ' A.JPG' with the same title
		/// share one xref.
		/// </summary>
		protected override object GetOBJEXREF(string pTitle, string pFilename, string pFilingRef)
		{
			string retValue; 
			string objKey = $"~{pFilename.Trim().ToUpper()}~{pTitle.Trim().ToUpper()}~";
			if (!dictOBJE.ContainsKey(objKey))
			{
				retValue = GetNextOBJEXREF().ToString();
				dictOBJE.Add(objKey, retValue);
                string storedfilename = _parentService.GetCurrentFenvalixDataService().MediaService().ProcessMediaExport(pFilename);
				cGedcomMultimediaRecord mMedia = new cGedcomMultimediaRecord(0, retValue, storedfilename, "", pTitle, pFilingRef)
				{
					IncType = true,
					ForceGed5 = true
				};
				GEDFile.AddObjeRecord(mMedia);
			}
			else
			{
				retValue = dictOBJE[objKey];
			}
			return retValue;
		}

		/// <summary>
		/// Chooses the person's identifier: an existing UID in upper case, otherwise one taken from
		/// SubjectUIDList, otherwise a newly generated one. The last two cases clear TempUniqueID.
		/// </summary>
		public override string GetINDIUID(CPerson udtPerson)
		{
			string uIDValue = "";
			// Is there a UID of ours in the primary
			if (!String.IsNullOrEmpty(udtPerson.UID))
			{
				// Use that
				uIDValue = udtPerson.UID.ToUpper();
			}
			else if (!String.IsNullOrEmpty(udtPerson.SubjectUIDList))
			{
				uIDValue = UIDUtils.UseGUIDatPsn(udtPerson.UID, udtPerson.SubjectUIDList, true).ToUpper();

				udtPerson.TempUniqueID = "";
			}
			else
			{

				uIDValue = UIDUtils.GetNewUID(true);
				udtPerson.TempUniqueID = "";
			}
			return uIDValue;
		}

		/// <summary>
		/// Copies a tblPeople row into a CPerson. UID loses its dashes, and an empty sex becomes
		/// '?'.
		/// </summary>
		protected override void FillPersonStruct(CPerson person, DataRow pRow)
		{
			person.UniqueID = TextUtils.ObjectToString(pRow["UniqueID"]);
			person.LinkedID = TextUtils.ObjectToString(pRow["LinkedID"]);
			person.Given = TextUtils.ObjectToString(pRow["Given"]);
			person.Prefix = TextUtils.ObjectToString(pRow["Prefix"]);
			person.Suffix = TextUtils.ObjectToString(pRow["Suffix"]);
			person.Surname = TextUtils.ObjectToString(pRow["Surname"]);
			person.NickName = TextUtils.ObjectToString(pRow["Nickname"]);
			person.Alias = TextUtils.ObjectToString(pRow["Alias"]);
			person.BirthYear = TextUtils.ObjectToString(pRow["BirthYear"]);
			person.BirthLoc = TextUtils.ObjectToString(pRow["BirthLoc"]);
			person.MarriageYear = TextUtils.ObjectToString(pRow["MarriageYear"]);
			person.MarriageLoc = TextUtils.ObjectToString(pRow["MarriageLoc"]);
			person.MarriageSpouse = TextUtils.ObjectToString(pRow["MarriageSpouse"]);
			person.MarriedNames = TextUtils.ObjectToString(pRow["MarriedNames"]);
			person.DeathYear = TextUtils.ObjectToString(pRow["DeathYear"]);
			person.DeathLoc = TextUtils.ObjectToString(pRow["DeathLoc"]);
			person.AFN = TextUtils.ObjectToString(pRow["AFN"]);
			person.RefNo = TextUtils.ObjectToString(pRow["RefNo"]);
			person.FSID = TextUtils.ObjectToString(pRow["FSID"]);
			person.UID = TextUtils.ObjectToString(pRow["UID"]).Replace("-", "");
			person.Remarks = TextUtils.ObjectToString(pRow["Remarks"]);
			person.Sex = TextUtils.ObjectToString(pRow["Sex"]);
			if (String.IsNullOrEmpty(person.Sex))
			{
				person.Sex = "?";
			}
			int iUniqueDate = 0;
			int iTimeHours = 0;
			int iTimeMinutes = 0;
			string sUniqueTime = "";
			if (iUniqueDate > 1000)
			{
				person.UpdateDate = DateTimeUtils.DateTimeFromLong(iUniqueDate).GetValueOrDefault();
				if (!string.IsNullOrEmpty(sUniqueTime) && sUniqueTime.Length > 4)
				{
					if (int.TryParse(sUniqueTime.Substring(0, 2), out iTimeHours)) person.UpdateDate.AddHours(iTimeHours);
					if (int.TryParse(sUniqueTime.Substring(3, 2), out iTimeMinutes)) person.UpdateDate.AddMinutes(iTimeMinutes);
				}
			}
			return;
		}

		/// <summary>
		/// Adds one child member for each child record of the marriage, loading each child from the
		/// file. Children that do not load as live individuals are skipped. The detail reads like
		/// 'b: 1900, m: 1925, d: 1970', leaving out empty parts.
		/// </summary>
		private void AddChildrenToFamily(AssertedTargetModelVM family, int mrin)
		{
			List<int> ietKidLinks = ReadChildrenInFamily(mrin);
			foreach (int tmpLink in ietKidLinks)
			{
				long iLinkedId = tmpLink;
				CPerson tmpPerson = new CPerson
				{
					LinkedID = iLinkedId.ToString()
				};
				if (this.GetExternalPersonByID(tmpPerson))
				{
					bool startP = false;
					StringBuilder mDetail = new StringBuilder();
					if (tmpPerson.BirthYear.Length > 0)
					{
						mDetail.Append($"b: {tmpPerson.BirthYear}");
						startP = true;
					}
					if (tmpPerson.MarriageYear.Length > 0)
					{
						if (startP)
						{
							mDetail.Append(", ");
						}
						mDetail.Append($"m: {tmpPerson.MarriageYear}");
						startP = true;
					}
					if (tmpPerson.DeathYear.Length > 0)
					{
						if (startP)
						{
							mDetail.Append(", ");
						}
						mDetail.Append($"d: {tmpPerson.DeathYear}");
					}
					AssertedTargetModelVM iChild = ATMHelpers.CreateFamilyMemberATM(tmpPerson.PersonID.ToString(), tmpPerson.Given, tmpPerson.Surname, tmpPerson.Prefix, tmpPerson.Suffix, iLinkedId, "", mDetail.ToString(), "Child", tmpPerson.Sex, true);
					family.SubGroups.Add(iChild);
				}
			}
		}

        /// <summary>
        /// Reads a marriage by record number and returns its partners' numbers and names through
        /// getMRNames.
        /// </summary>
        private bool getMRDetails(int mrin, ref int idirHusb, ref string snameHusb, ref string gnameHusb,
            ref int idirWife, ref string snameWife, ref string gnameWife)
        {

            int Pos = FindRecordPosition(mrin, (int)TRecID.A16_MAR_RECORD, A16_MARRIAGE_SIZE, A16_MARRS_PER_BLOCK);
            aq_marriage retMarr = ReadMarriage(Pos);
            return getMRNames(retMarr, ref idirHusb, ref snameHusb, ref gnameHusb, 
                ref idirWife, ref snameWife, ref gnameWife);
        }

        /// <summary>
        /// Returns true when the marriage has at least one partner. A missing partner gets
        /// 'Unknown' and an empty given name.
        /// </summary>
        private bool getMRNames(aq_marriage marr, ref int idirHusb, ref string snameHusb, ref string gnameHusb,
            ref int idirWife, ref string snameWife, ref string gnameWife)
        {
            bool retVal = false;
            aq_individ retHus = new aq_individ();
            if (marr.husband > 0)
            {
                int psnStartHus = FindRecordPosition(marr.husband, (int)TRecID.A16_INDI_RECORD, A16_INDIV_SIZE, A16_INDIVS_PER_BLOCK);
                retHus = ReadIndiv(psnStartHus);
            }
            aq_individ retWif = new aq_individ();
            if (marr.wife > 0)
            {
                int psnStartWif = FindRecordPosition(marr.wife, (int)TRecID.A16_INDI_RECORD, A16_INDIV_SIZE, A16_INDIVS_PER_BLOCK);
                retWif = ReadIndiv(psnStartWif);
            }
                
                idirHusb = marr.husband;
                if (idirHusb <= 0)
                {
                    snameHusb = "Unknown";
                    gnameHusb = "";
                }
                else
                {
                    snameHusb = LookupName(retHus.surname);
                    gnameHusb = LookupName(retHus.given1) + LookupName(retHus.given2) + LookupName(retHus.given3);
                    retVal = true;
                }
                idirWife = marr.wife;
                if (idirWife <= 0)
                {
                    snameWife = "Unknown";
                    gnameWife = "";
                }
                else
                {
                    snameWife = LookupName(retWif.surname);
                    gnameWife = LookupName(retWif.given1) + LookupName(retWif.given2) + LookupName(retWif.given3);
                    retVal = true;
                }
            return retVal;
        }

        /// <summary>
        /// Builds family entries for each person in two passes: the couples the person descends
        /// from, via the family-link chain, and the couples the person is a partner in, via the
        /// marriage chain. marrIndexDict records each marriage already added, so a family shared by
        /// several people appears once.
        /// </summary>
        public override List<AssertedTargetModelVM> AddFamiliesToList(List<CPerson> people)
        {
            var retFams = new List<AssertedTargetModelVM>();

            int iPrtnr=0;
            int iPrtnr2=0;
            string iPtrname=null;
            string iPtrgiven = null;
            string iPtrname2 = null;
            string iPtrgiven2 = null;

            AssertedTargetModelVM family;
            CPerson prnt1 = new CPerson();
            CPerson prnt2 = new CPerson();

            Dictionary<int, int> marrIndexDict = new Dictionary<int, int>();
            foreach (CPerson person in people)
            {
                if (!String.IsNullOrEmpty(person.LinkedID))
                {
                    // A non-numeric LinkedID throws from Int32.Parse and ends the whole list.
                    int iLinkedId = Int32.Parse(person.LinkedID);
                    int psnStart = FindRecordPosition(iLinkedId, (int)TRecID.A16_INDI_RECORD, A16_INDIV_SIZE, A16_INDIVS_PER_BLOCK);
                    aq_individ indi = ReadIndiv(psnStart);
                    // family_link starts the person's list of parent couples.
                    List<aq_family_link> flks = ReadFamilyChain(indi.family_link);
                    foreach (aq_family_link tmpFam in flks)
                    {
                        int mrin = tmpFam.marriage;
                        if (!marrIndexDict.ContainsKey(mrin))
                        {
                            // Parent-couple families are added only when the marriage has at least
                            // one partner.
                            if (getMRDetails(mrin, ref iPrtnr, ref iPtrname, ref iPtrgiven,
                                ref iPrtnr2, ref iPtrname2, ref iPtrgiven2))
                            {
                                string fat = "";
                                string mot = "";
                                if (iPrtnr > 0)
                                {
                                    // GetExternalPersonByID fills prnt1 with the name and the
                                    // birth, marriage and death text used for the label and the
                                    // detail.
                                    prnt1 = new CPerson { LinkedID = iPrtnr.ToString() };
                                    GetExternalPersonByID(prnt1);
                                    fat = $"{prnt1.Prefix} {prnt1.Given} {prnt1.Surname} {prnt1.Suffix}".Trim();
                                }

                                if (iPrtnr2 > 0)
                                {
                                    prnt2 = new CPerson { LinkedID = iPrtnr2.ToString() };
                                    GetExternalPersonByID(prnt2);
                                    mot = $"{prnt2.Prefix} {prnt2.Given} {prnt2.Surname} {prnt2.Suffix}".Trim();
                                }

                                family = ATMHelpers.CreateFamilyATM(fat, mot, mrin);
                                family.IsExisting = true;

                                if (iPrtnr > 0)
                                {
                                    bool startP = false;
                                    StringBuilder mDetail = new StringBuilder();
                                    if (prnt1.BirthYear.Length > 0)
                                    {
                                        mDetail.Append($"b: {prnt1.BirthYear}");
                                        startP = true;
                                    }
                                    if (prnt1.MarriageYear.Length > 0)
                                    {
                                        if (startP)
                                        {
                                            mDetail.Append(", ");
                                        }
                                        mDetail.Append($"m: {prnt1.MarriageYear}");
                                        startP = true;
                                    }
                                    if (prnt1.DeathYear.Length > 0)
                                    {
                                        if (startP)
                                        {
                                            mDetail.Append(", ");
                                        }
                                        mDetail.Append($"d: {prnt1.DeathYear}");
                                    }
                                    AssertedTargetModelVM avm= ATMHelpers.CreateFamilyMemberATM(prnt1.PersonID.ToString(), prnt1.Given, prnt1.Surname, prnt1.Prefix, prnt1.Suffix, iPrtnr, "", mDetail.ToString(), "Parent", prnt1.Sex, true);
                                    avm.IsExisting = true;
                                    family.SubGroups.Add(avm);
                                }

                                if (iPrtnr2 > 0)
                                {
                                    bool startM = false;
                                    StringBuilder mDetail = new StringBuilder();
                                    if (prnt2.BirthYear.Length > 0)
                                    {
                                        mDetail.Append($"b: {prnt2.BirthYear}");
                                        startM = true;
                                    }
                                    if (prnt2.MarriageYear.Length > 0)
                                    {
                                        if (startM)
                                        {
                                            mDetail.Append(", ");
                                        }
                                        mDetail.Append($"m: {prnt2.MarriageYear}");
                                        startM = true;
                                    }
                                    if (prnt2.DeathYear.Length > 0)
                                    {
                                        if (startM)
                                        {
                                            mDetail.Append(", ");
                                        }
                                        mDetail.Append($"d: {prnt2.DeathYear}");
                                    }
                                    AssertedTargetModelVM avm = ATMHelpers.CreateFamilyMemberATM(prnt2.PersonID.ToString(), prnt2.Given, prnt2.Surname, prnt2.Prefix, prnt2.Suffix, iPrtnr2, "", mDetail.ToString(), "Parent", prnt2.Sex, true);
                                    avm.IsExisting = true;
                                    family.SubGroups.Add(avm);
                                }
                                AddChildrenToFamily(family, mrin);
                                retFams.Add(family);
                                // Stores the family's position in retFams; later checks only test
                                // whether the key is present.
                                int iIx = retFams.Count -1;
                                marrIndexDict.Add(mrin, iIx);
                            }
                        }
                    }
                    // Add partner's families too
                    List<aq_marriage> retList = ReadMarriageChain(indi.marriage, iLinkedId);
                    foreach (aq_marriage item in retList)
                    {
                        int mrin = item.mRIN;
                        if (!marrIndexDict.ContainsKey(mrin))
                        {
                            // Partner families are always added, and a missing partner shows as
                            // 'Unknown'.
                            getMRNames(item, ref iPrtnr, ref iPtrname, ref iPtrgiven,
                                ref iPrtnr2, ref iPtrname2, ref iPtrgiven2);
                            // The partner numbers are taken from the marriage record again after
                            // getMRNames.
                            iPrtnr = item.husband;
                            iPrtnr2 = item.wife;
                            string fatName = "";
                            string motName = "";
                            if (iPrtnr <= 0)
                            {
                                 iPtrname = "Unknown";
                                 fatName = $"{iPtrname} {""}".Trim();
                            }
                            else
                            {
                                prnt1 = new CPerson { LinkedID = Convert.ToString(iPrtnr) };
                                GetExternalPersonByID(prnt1);
                                fatName = $"{prnt1.Prefix} {prnt1.Given} {prnt1.Surname} {prnt1.Suffix}".Trim();

                            }

                            if (iPrtnr2 <= 0)
                            {
                                iPtrname2 = "Unknown";
                               motName = $"{iPtrname2} {""}".Trim();
                            }
                            else
                            {
                                prnt2 = new CPerson { LinkedID = Convert.ToString(iPrtnr2) };
                                GetExternalPersonByID(prnt2);
                                motName = $"{prnt2.Prefix} {prnt2.Given} {prnt2.Surname} {prnt2.Suffix}".Trim();
                            }

                            family = ATMHelpers.CreateFamilyATM(fatName, motName, mrin);

                            if (iPrtnr > 0)
                            {
                                bool startP = false;
                                StringBuilder mDetail = new StringBuilder();
                                if (prnt1.BirthYear.Length > 0)
                                {
                                    mDetail.Append($"b: {prnt1.BirthYear}");
                                    startP = true;
                                }
                                if (prnt1.MarriageYear.Length > 0)
                                {
                                    if (startP)
                                    {
                                        mDetail.Append(", ");
                                    }
                                    mDetail.Append($"m: {prnt1.MarriageYear}");
                                    startP = true;
                                }
                                if (prnt1.DeathYear.Length > 0)
                                {
                                    if (startP)
                                    {
                                        mDetail.Append(", ");
                                    }
                                    mDetail.Append($"d: {prnt1.DeathYear}");
                                }
                                AssertedTargetModelVM avm = ATMHelpers.CreateFamilyMemberATM(prnt1.PersonID.ToString(), prnt1.Given, prnt1.Surname, prnt1.Prefix, prnt1.Suffix, iPrtnr, "", mDetail.ToString(), "Parent", prnt1.Sex, true);
                                avm.IsExisting = true;
                                family.SubGroups.Add(avm);
                            }

                            if (iPrtnr2 > 0)
                            {
                                bool startM = false;
                                StringBuilder mDetail = new StringBuilder();
                                if (prnt2.BirthYear.Length > 0)
                                {
                                    mDetail.Append($"b: {prnt2.BirthYear}");
                                    startM = true;
                                }
                                if (prnt2.MarriageYear.Length > 0)
                                {
                                    if (startM)
                                    {
                                        mDetail.Append(", ");
                                    }
                                    mDetail.Append($"m: {prnt2.MarriageYear}");
                                    startM = true;
                                }
                                if (prnt2.DeathYear.Length > 0)
                                {
                                    if (startM)
                                    {
                                        mDetail.Append(", ");
                                    }
                                    mDetail.Append($"d: {prnt2.DeathYear}");
                                }
                                AssertedTargetModelVM avm = ATMHelpers.CreateFamilyMemberATM(prnt2.PersonID.ToString(), prnt2.Given, prnt2.Surname, prnt2.Prefix, prnt2.Suffix, iPrtnr2, "", mDetail.ToString(), "Parent", prnt2.Sex, true);
                                avm.IsExisting = true;
                                family.SubGroups.Add(avm);
                            }
                            AddChildrenToFamily(family, mrin);
                            retFams.Add(family);
                            int iIx = retFams.Count - 1;
                            marrIndexDict.Add(mrin, iIx);
                        }
                    }
                }
            }
            return retFams;
        }
        /// <summary>
        /// Serves from tblRepos when the data set has tables, returning a repository with IDAR 0
        /// when no row matches. Otherwise it reads the record from the file. IDs below 1 and read
        /// errors give a new empty CRepository.
        /// </summary>
        public override CRepository GetRepositoryByID(long IDAR)
		{
			CRepository repository = new CRepository
			{
				IDAR = 0L
			};
			if (IDAR >= 1L)
			{
				if (dsDataSet != null && dsDataSet.Tables.Count > 0)
				{
					DataRow[] dr = dsDataSet.Tables["tblRepos"].Select(string.Format("IDAR = {0}", IDAR.ToString()));
					foreach (var t in dr)
					{
						repository.IDAR = TextUtils.ObjectToLong(t["IDAR"]);
						repository.AddrName = TextUtils.ObjectToString(t["AddrName"]);
						repository.Address1 = TextUtils.ObjectToString(t["Address1"]);
						repository.Address2 = TextUtils.ObjectToString(t["Address2"]);
						repository.AddrNotes = TextUtils.ObjectToString(t["AddrNotes"]);
						repository.City = TextUtils.ObjectToString(t["City"]);
						repository.State = TextUtils.ObjectToString(t["State"]);
						repository.Country = TextUtils.ObjectToString(t["Country"]);
						repository.ZipCode = TextUtils.ObjectToString(t["ZipCode"]);
						repository.Email = TextUtils.ObjectToString(t["Email"]);
						repository.HomePage = TextUtils.ObjectToString(t["HomePage"]);
						repository.Phone1 = TextUtils.ObjectToString(t["Phone1"]);
						repository.Phone2 = TextUtils.ObjectToString(t["Phone2"]);
						repository.UpdateDate = DateTime.Now.ToUniversalTime();
					}
					return repository;
				}
                int recPos = (int)IDAR;
                try
                {
                    int Pos = FindRecordPosition(recPos, (int)TRecID.A16_REPOSITORY_RECORD, A16_REPOSITORY_SIZE, A16_REPOS_PER_BLOCK);
                    repository.Clear();
                    aq_repository retRepo = ReadRepository(Pos);
                    if (retRepo.deleted == 'N' && (retRepo.name > 0))
                    {
                        repository.IDAR =  recPos;
                        repository.AddrName = LookupMiscName(retRepo.name);
                        repository.Address1 = LookupDataName(retRepo.address1);
                        StringBuilder addrNotes = new StringBuilder();
                        if (retRepo.address2 > 0)
                        {
                            addrNotes.Append(LookupDataName(retRepo.address2));
                            addrNotes.Append(Environment.NewLine);
                        }
                        if (retRepo.address3 > 0)
                        {
                            addrNotes.Append(LookupDataName(retRepo.address3));
                            addrNotes.Append(Environment.NewLine);
                        }
                        if (retRepo.address4 > 0)
                        {
                            addrNotes.Append(LookupDataName(retRepo.address4));
                            addrNotes.Append(Environment.NewLine);
                        }
                        if (addrNotes.Length > 0)
                        {
                            addrNotes.Append(Environment.NewLine);
                        }
                        addrNotes.Append(GetNote(retRepo.notes,""));
                        repository.AddrNotes = addrNotes.ToString();
                        repository.Phone1 = LookupDataName(retRepo.phone);
                    }
                    return repository;
                }
                catch (Exception ex)
                {
                    _dialogService.ShowExceptionMessage("Error reading repository records", "Contact Fenvalix Support", ex.Message, true);
                }
            }
            
			return new CRepository();
		}
		/// <summary>
		/// Reads the source record from the file and returns its repository record number, or 0
		/// after a logged error.
		/// </summary>
		public long GetRepositoryIDBySrcID(long IDSR)
		{
			try
			{
				var recPos = FindRecordPosition((int)IDSR, (int)TRecID.A16_SOURCE_RECORD, A16_SOURCE_SIZE, A16_SOURCES_PER_BLOCK);

				aq_source retSource = ReadSource(recPos);

				return retSource.repo_ptr;
			}
			catch (Exception ex)
			{
				MessengerExtensions.Send<ImportExportLogMessage>(DevExpress.Mvvm.Messenger.Default, new ImportExportLogMessage
				{
					Priority = ELogPriority.Error,
					Description = string.Format("Error reading repository link for source ({0}) from Ancestral Quest.", IDSR),
					TechInfo = "",
					exception = ex,
					TransferMode = mbDocumentExportInProgress ? EDataTransferType.SynchronizationExport : EDataTransferType.SynchronizationImport
				});
			}
			return 0;
		}

        /// <summary>
        /// For a source, returns its own media followed by the media of each of its live citations.
        /// For a person, returns the individual's media. Marriages and other owners get an empty
        /// list.
        /// </summary>
        public override IEnumerable<MediaRecModel> GetMediaLinks(long attachedID, EMediaOwnerType attachType)
        {
            List<MediaRecModel> retList;

            int recPos = (int)attachedID;
			int recordPos = 0;
			switch (attachType)
			{
				case EMediaOwnerType.SOURCE:
					{
                        recordPos = FindRecordPosition(recPos, (int)TRecID.A16_SOURCE_RECORD, A16_SOURCE_SIZE, A16_SOURCES_PER_BLOCK);
                        aq_source retSource = ReadSource(recordPos);

                        retList = ReadMMediaChain(retSource.mmed);
                        if (retSource.citation > 0)
                        {
                            List<aq_citation> retCitas = ReadSouceCitationChain(retSource.citation);
                            foreach (aq_citation retCita in retCitas)
                            {
                                List<MediaRecModel> retMedils = ReadMMediaChain(retCita.mmed);
                                foreach (MediaRecModel retMedil in retMedils)
                                {
                                    retList.Add(retMedil);
                                }
                            }
						}
						return retList;

					}
				case EMediaOwnerType.OWNER_MARRIAGE:
					{
						return new List<MediaRecModel>();
					}
				case EMediaOwnerType.OWNER_PERSON:
					{
                        recordPos = FindRecordPosition(recPos, (int)TRecID.A16_INDI_RECORD, A16_INDIV_SIZE, A16_INDIVS_PER_BLOCK);
                        aq_individ indi = ReadIndiv(recordPos);
                        retList = ReadMMediaChain(indi.mmed);
                        return retList;
					}
				default:
					return new List<MediaRecModel>();
			}
        }
        /// <summary>
        /// Lists the tblSource rows whose IDAR equals the repository number, naming each by label
        /// or title according to srcTitleMode. Returns empty when no data set is loaded.
        /// </summary>
        public override List<ExtSourceModel> GetListSourcesFromRepositoryID(long repositoryID, ESourceTitlingMode srcTitleMode)
		{
			List<ExtSourceModel> mListExtSources = new List<ExtSourceModel>();
			if (dsDataSet != null && dsDataSet.Tables.Count > 0)
			{
				DataRow[] dr = dsDataSet.Tables["tblSource"].Select(string.Format("IDAR = {0}", repositoryID.ToString()));
				foreach (var t in dr)
				{
                    var nameD = TextUtils.ObjectToString(Convert.IsDBNull(t["SourceLabel"]) ? "" : t["SourceLabel"]);
                    var nameT = TextUtils.ObjectToString(Convert.IsDBNull(t["SourceTitle"]) ? "" : t["SourceTitle"]);
                    var name = string.IsNullOrEmpty(nameD) ? nameT : nameD;
                    if (srcTitleMode == ESourceTitlingMode.TitleFirst)
                    {
                        name = string.IsNullOrEmpty(nameT) ? nameD : nameT;
                    }
                    mListExtSources.Add(new ExtSourceModel
					{
						SourceID = TextUtils.ObjectToLong(Convert.IsDBNull(t["SourceID"]) ? 0 : t["SourceID"]),
						ReposID = repositoryID,
						SourceName = name
					});
				}
			}
			return mListExtSources;
		}


		/// <summary>
		/// Finds the people a source is cited for. It reads the source's first-citation number from
		/// tblSource, walks the live citations, and collects people through each citation's links,
		/// using the citation's page note as the detail. The '{|}' markers are removed from the
		/// joined details.
		/// </summary>
		public override List<TLinkModel> GetListSubjectIDsFromSourceID(long sourceID)
		{
			List<TLinkModel> mListLink = new List<TLinkModel>();
			try
			{
				int pcit = 0;
				DataRow[] dr1 = dsDataSet.Tables["tblSource"].Select(string.Format("SourceID = {0}", sourceID.ToString()));
                foreach (DataRow t in dr1)
                {
                    // With several matching rows, the last one's citation number is used. No row
                    // leaves 0, and both chain paths return nothing for 0.
                    pcit = (int)t["Pcitation"];
                }
                var listAll = new Dictionary<int, string>();
                List<aq_citation> citeas = ReadSouceCitationChain(pcit);
                foreach (aq_citation cit in citeas)
                {
                    CitationLinksFromCitation(cit.cit_lnk, listAll, GetNote(cit.page, ""));
                }
                foreach (KeyValuePair<int, string> l in listAll)
                {
                    var al = new TLinkModel
                    {
                        LinkID = l.Key,
                        TargetDetail = l.Value.Replace("{|}", "")
                    };
                    // An empty detail is replaced by the bare 'Vol/Page/Film #:' label.
                    if (String.IsNullOrEmpty(al.TargetDetail))
                    {
                        al.TargetDetail = "Vol/Page/Film #:  " + al.TargetDetail;
                    }
                    mListLink.Add(al);
                }
            }
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				_dialogService.ShowExceptionMessage("An error occurred while attempting to read subject or source data from the Ancestral Quest file.","Contact Fenvalix Support", ex.Message, true);
            }
            return mListLink;
		}

		/// <summary>
		/// Gathers the sources cited anywhere on a person: the person-level, birth, death,
		/// christening and burial link chains; each marriage's own and event links plus its user
		/// events; and the person's own user events. Results are keyed by source record number, so
		/// a source cited in several places appears once with all its details.
		/// </summary>
		public override List<ExtSourceModel> GetListSourceIDsFromSubjectID(long subjectID, ESourceTitlingMode srcTitleMode)
		{
            List<ExtSourceModel> mListSource = new List<ExtSourceModel>();
			try
			{
				int bpcit = 0;
                int ipcit = 0;
                int fpcit = 0;
                int spcit = 0;
                int dpcit = 0;
                int libir = 0;
                int udpcit = 0;
                int marrp = 0;
                DataRow[] dr = dsDataSet.Tables["tblPeople"].Select(string.Format("LinkedID = {0}", subjectID.ToString()));
				foreach (DataRow t in dr)
				{
					// LinkedID is kept so that ReadMarriageChain can tell which partner the person
					// is.
					bpcit = (int)t["LinkedID"];
					ipcit = (int)t["PCitLink"];
					dpcit = (int)t["PBirthCitLnk"];
					fpcit = (int)t["PDeathCitLnk"];
					spcit = (int)t["PBaptismCitLnk"];
					libir = (int)t["PBurialCitLnk"];
					udpcit = (int)t["PUDEvent"];
					marrp = (int)t["PMarriage"];
				}
				var listAll = new Dictionary<int, string>();
                if (ipcit > 0)
                {
                    SourceCollectionFromCitationLinks(ipcit, listAll);
                }
                if (dpcit > 0)
                {
                    SourceCollectionFromCitationLinks(dpcit, listAll);
                }
                if (fpcit > 0)
                {
                    SourceCollectionFromCitationLinks(fpcit, listAll);
                }
                if (spcit > 0)
                {
                    SourceCollectionFromCitationLinks(spcit, listAll);
                }
                if (libir > 0)
                {
                    SourceCollectionFromCitationLinks(libir, listAll);
                }
                List<aq_marriage> marrs = ReadMarriageChain(marrp, bpcit);
                foreach (aq_marriage marr in marrs)
                {
                    if (marr.cit_lnk > 0)
                    {
                        SourceCollectionFromCitationLinks(marr.cit_lnk, listAll);
                    }
                    if (marr.mar.cit_lnk > 0)
                    {
                        SourceCollectionFromCitationLinks(marr.mar.cit_lnk, listAll);
                    }
                    if (marr.ud_event > 0)
                    {
                        // A marriage's user events add the citation links of their first event.
                        List<aq_user_events> ues = ReadUEventChain(marr.ud_event);
                        foreach (aq_user_events ue in ues)
                        {
                            if (ue.uevent.cit_lnk > 0)
                            {
                                SourceCollectionFromCitationLinks(ue.uevent.cit_lnk, listAll);
                            }
                        }
                    }
                }
                if (udpcit > 0)
                {
                    List<aq_user_events> ues = ReadUEventChain(udpcit);
                    foreach (aq_user_events ue in ues)
                    {
                        if (ue.uevent.cit_lnk > 0)
                        {
                            SourceCollectionFromCitationLinks(ue.uevent.cit_lnk, listAll);
                        }
                    }
                }
                foreach (KeyValuePair<int, string> l in listAll)
				{
					var al = new ExtSourceModel
					{
						SourceID = l.Key,
						SourceName = "",
						ReposID = 0L,
						SourceDetail = l.Value.Replace("{|}", "")
					};
					if (String.IsNullOrEmpty(al.SourceDetail))
					{
						al.SourceDetail = "Vol/Page/Film #:  " + al.SourceDetail;
					}
					// ExternalID equals SourceID in this loader, so this finds the source row
					// itself.
					DataRow[] dr2 = dsDataSet.Tables["tblSource"].Select(string.Format("ExternalID = {0}", l.Key.ToString()));
					for (int j = 0; j < dr2.Length; j++)
					{
						DataRow t2 = dr2[j];
						al.SourceName = t2["SourceName"].ToString();
						// IDAR is stored as long in tblSource, so it must be unboxed as long
						// before narrowing.
						al.ReposID = (int)(long)t2["IDAR"];
					}
					mListSource.Add(al);
				}
			}
			catch (Exception ex)
			{
				LogUtil.LogException(ex);
				_dialogService.ShowExceptionMessage("An error occurred while attempting to read subject/source data from the Ancestral Quest file.","Contact Fenvalix Support", ex.Message, true);
            }
            return mListSource;
        }

		/// <summary>
		/// Returns DateField's stored format for origdate; the ref arguments and the limits are
		/// left unchanged.
		/// </summary>
		public override string GetStoredDate(string origdate, ref int sortdate, ref string formatedDate, int sizeLimit = 999, bool bUseColon = true)
		{
            var fld = new DateField(origdate, _configService, _dialogService, EDateNameFormat.Abbreviated, EDateNameFormat.Abbreviated, ECapsUseage.Never, ECapsUseage.Never, true);
            return fld.StoredFormat;
        }

		/// <summary>
		/// When unset, seeds the family xref maximum from the header's family block count times 127
		/// links per block; for example, 3 blocks give 381.
		/// </summary>
		protected override void SetFAMXREF()
		{
			if (MaxFamXREF == 0L)
			{
				MaxFamXREF = FFileHead.FamBlkCount * A16_FAM_LINKS_PER_BLOCK;
			}
		}

		/// <summary>
		/// When unset, seeds the individual xref maximum from the highest individual slot seen in
		/// the load.
		/// </summary>
		protected override void SetINDIXREF()
		{
			if (MaxIndiXREF == 0L)
			{
				MaxIndiXREF = _maxIndivID;
			}
		}

		/// <summary>
		/// When unset, seeds the source xref maximum from the highest source slot seen in the load.
		/// </summary>
		protected override void SetSOURXREF()
		{
			if (MaxSourXREF == 0L)
			{
				MaxSourXREF = _maxSourceID;
			}
		}

		/// <summary>
		/// When unset, seeds the repository xref maximum from the highest repository slot seen in
		/// the load.
		/// </summary>
		protected override void SetREPOXREF()
		{
			if (MaxRepoXREF == 0L)
			{
				MaxRepoXREF = _maxRepositoryID;
			}
		}
        #endregion
        #endregion
	}
}
