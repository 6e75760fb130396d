/*
 * Flat record classes, one per kind of stored row, each holding only auto-properties with no
 * methods, constructors or validation, so callers' values are kept exactly as given. Most classes
 * mark one identifying property with the DataAnnotations Key attribute, which mapping libraries
 * that read DataAnnotations use as the record key, and several also tag a code column with
 * UniqueID. Classes refer to one another only through numeric id or code properties such as
 * DOCUMENTID or INFOTYPECODE, never through object references, so reaching a related record takes
 * a separate lookup by that value. Nullable types mark columns that may hold no value, while
 * non-nullable numbers and flags read 0 until assigned.
 */
using System;
using System.Dynamic;


namespace Fenvalix.DataAccess
{
    /// <summary>
    /// Carries no Key-marked property, unlike the other classes, so nothing in the class identifies
    /// a single record, and the nullable DATETIME lets an entry exist with no time at all.
    /// </summary>
    public class ACTIVITY
    {
        public DateTime? DATETIME { get; set; }
        public string RECORDTYPE { get; set; }
        public string ACTION { get; set; }
        public string DESCRIPTION { get; set; }
    }

    /// <summary>
    /// Only the key is nullable; GROUPID, DOCUMENTID, TARGETID and TARGETTYPE are plain longs that
    /// read 0 when not assigned, so a stored 0 cannot be told apart from a value nobody set.
    /// </summary>
    public class ALTERNATETARGETLINK
    {
        /// <summary>
        /// Key is written fully qualified throughout because no using brings in
        /// System.ComponentModel.DataAnnotations; the key is long?, so new
        /// ALTERNATETARGETLINK().ALTERNATETARGETID is null while GROUPID on the same instance is 0.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public long? ALTERNATETARGETID { get; set; }
        public long GROUPID { get; set; }
        public long DOCUMENTID { get; set; }
        public long TARGETID { get; set; }
        public long TARGETTYPE { get; set; }
        public string DETAILNOTES { get; set; }
    }

    /// <summary>
    /// DATATYPE is free text and DATASIZE a long; nothing here checks that the size suits the type
    /// or that COLUMNNAME is set.
    /// </summary>
    public class C3DATAFIELD
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        public string COLUMNNAME { get; set; }
        public string DATATYPE { get; set; }
        public long DATASIZE { get; set; }
        /// <summary>
        /// Nullable, so a data field may have no information type, whereas INFORMATIONTYPE holds
        /// its INFOTYPECODE as a non-nullable long tagged UniqueID.
        /// </summary>
        public long? INFOTYPECODE { get; set; }
        public string DISPLAYTEXT { get; set; }
    }

    /// <summary>
    /// ISDOCFIELD is a short used as a flag and accepts any short, so 0 and 1 are not enforced;
    /// DOCTYPEC3ID is int? while the Key ID is long?.
    /// </summary>
    public class C3DOCTYPE
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        public string DOCTYPENAME { get; set; }
        public int? DOCTYPEC3ID { get; set; }
        public string DOCLINKTABLENAME { get; set; }
        public string DOCLINKBUSINESS { get; set; }
        public short ISDOCFIELD { get; set; }
    }

    /// <summary>
    /// A two-column lookup of a Key-marked ID and a TABLENAME string, with nothing in the class
    /// preventing two rows from holding the same name.
    /// </summary>
    public class C3TABLENAMELOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        public string TABLENAME { get; set; }
    }

    /// <summary>
    /// GRIDCOLUMNS and COMPOSITECOLUMNS are single strings, so any set of columns they carry must
    /// be split by whoever reads them; COLUMNSETCODE is a plain long and reads 0 when unset.
    /// </summary>
    public class CUSTOMCOLUMNSET
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        public long COLUMNSETCODE { get; set; }
        public string GRIDCOLUMNS { get; set; }
        public string COMPOSITECOLUMNS { get; set; }
    }

    /// <summary>
    /// The widest record here; it points at other records only by nullable ids and codes and keeps
    /// its date as separate parts, so every related lookup is the caller's job.
    /// </summary>
    public class DOCUMENT
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? DOCUMENTID { get; set; }
        public long? TEMPLATECODE { get; set; }
        public long? REPOSITORYID { get; set; }
        public long? SOURCEID { get; set; }
        public string DESCRIPTION { get; set; }
        public string USERFILEID { get; set; }
        /// <summary>
        /// The date is split across YEAR (string), MONTH (short?), DAY (string) and SORTDATE
        /// (string), so a year alone can be held with the rest null, and a string comparison of
        /// SORTDATE values orders by character, e.g. "9" after "10".
        /// </summary>
        public string YEAR { get; set; }
        public short? MONTH { get; set; }
        public string DAY { get; set; }
        public string SORTDATE { get; set; }
        public long? EVENTTYPECODE { get; set; }
        public long? SUBEVENTID { get; set; }
        /// <summary>
        /// Six separate place-part ids for levels 0 through 5 rather than a collection, so code
        /// that picks a level by number must map that number to one of these properties itself.
        /// </summary>
        public long? ADM0PLACEPARTID { get; set; }
        public long? ADM1PLACEPARTID { get; set; }
        public long? ADM2PLACEPARTID { get; set; }
        public long? ADM3PLACEPARTID { get; set; }
        public long? ADM4PLACEPARTID { get; set; }
        public long? ADM5PLACEPARTID { get; set; }
        public long? PRIMARYMEDIAID { get; set; }
        public long? DISPLAYONEDIT { get; set; }
        /// <summary>
        /// ACCESSDATE is long?, not DateTime? like CREATEDDATE and UPDATEDDATE, so a DateTime
        /// cannot be assigned to it directly.
        /// </summary>
        public long? ACCESSDATE { get; set; }
        public string REMARKS { get; set; }
        public int? AUTHORED { get; set; }
        public int? ORIGINALITY { get; set; }
        public long? USERRATING { get; set; }
        public string USERFIELD1 { get; set; }
        public string USERFIELD2 { get; set; }
        public string SUBJECT { get; set; }
        public string INFORMANT { get; set; }
        public string RECIPIENT { get; set; }
        public string FILEPATH { get; set; }
        public string URL { get; set; }
        /// <summary>
        /// Audit columns that no code in these classes fills, so whoever creates or updates a
        /// record must set the user ids and DateTime values; the same four properties recur in
        /// EVENT, EXTERNALSYNC, EXTERNALSYNCFILE, FAMILYGROUP, MEDIA, OWNERMEDIALINK, PROJECT and
        /// REPORT.
        /// </summary>
        public long? CREATEDBYID { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public long? UPDATEDBYID { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
        public long? VENUENAME1ID { get; set; }
        public long? VENUENAME2ID { get; set; }
        public string PLACESUMMARY { get; set; }
        /// <summary>
        /// This lock flag is an int, where other lock flags such as EVENT.TITLELOCKED are short; a
        /// new DOCUMENT reads 0 here.
        /// </summary>
        public int PLACESUMMARYLOCKED { get; set; }
        /// <summary>
        /// Latitude and longitude are strings, so no numeric range is enforced and any parsing is
        /// left to the reader.
        /// </summary>
        public string PLACELATITUDE { get; set; }
        public string PLACELONGITUDE { get; set; }
        public string CUSTOMCOLUMNS { get; set; }
    }

    /// <summary>
    /// One value per row, tagged by INFODESCCODE and INFOTYPECODE, with VALUE and a separate
    /// SORTVALUE so display text and sort text can differ; DOCUMENTDETAILSCONTENT has the same
    /// shape but holds SUBJECTDOCUMENTID where this holds DOCUMENTID.
    /// </summary>
    public class DOCUMENTCOMMONCONTENT
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? CONTENTID { get; set; }
        /// <summary>
        /// INFODESCCODE and INFOTYPECODE are non-nullable, so a new row reads 0 for both until
        /// assigned, while DOCUMENTID starts null.
        /// </summary>
        public long INFODESCCODE { get; set; }
        public long INFOTYPECODE { get; set; }
        public long? DOCUMENTID { get; set; }
        public string VALUE { get; set; }
        public string SORTVALUE { get; set; }
        public int PRIMARYCLASSIFICATION { get; set; }
    }

    public class DOCUMENTDETAILSCONTENT
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? CONTENTID { get; set; }
        public long INFODESCCODE { get; set; }
        public long INFOTYPECODE { get; set; }
        public long? SUBJECTDOCUMENTID { get; set; }
        public string VALUE { get; set; }
        public string SORTVALUE { get; set; }
        public int PRIMARYCLASSIFICATION { get; set; }
    }

    /// <summary>
    /// Only ID is Key-marked, so several rows may repeat the same DOCUMENTID and PLACEPARTID pair;
    /// LEVELAPPLIED is a nullable long and ISDETAIL a short flag reading 0 when unset.
    /// </summary>
    public class DOCUMENTPLACEPARTLINK
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        public long? DOCUMENTID { get; set; }
        public long? PLACEPARTID { get; set; }
        public long? LEVELAPPLIED { get; set; }
        public long INFODESCCODE { get; set; }
        public short ISDETAIL { get; set; }
    }

    /// <summary>
    /// HIGHEREVENTID lets one event name another by id, building a hierarchy that the class itself
    /// does not check.
    /// </summary>
    public class EVENT
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? EVENTID { get; set; }
        public long? HIGHEREVENTID { get; set; }
        public long? DOCUMENTID { get; set; }
        public long? EVENTTYPECODE { get; set; }
        public string TITLE { get; set; }
        public string TITLE2 { get; set; }
        public string SUBJECTTITLE { get; set; }
        public short TITLELOCKED { get; set; }
        /// <summary>
        /// DATE is a string while SORTDATE is an int, unlike DOCUMENT where SORTDATE is a string; a
        /// new EVENT has DATE null and SORTDATE 0.
        /// </summary>
        public string DATE { get; set; }
        public int SORTDATE { get; set; }
        public string PLACESUMMARY { get; set; }
        public string PLACEDETAIL { get; set; }
        public short ISMAINEVENT { get; set; }
        public string DESCRIPTION { get; set; }
        public string REMARKS { get; set; }
        public string RATIONALE { get; set; }
        public string INFORMANT { get; set; }
        public long? INFORATING { get; set; }
        public string EVIDENCEASSESSMENT { get; set; }
        public string TIP { get; set; }
        /// <summary>
        /// SEQUENCENO is long? here and in EVENTASSERTION, FAMILYGROUP and FAMILYASSERTION, but a
        /// plain long in OWNERMEDIALINK, where it reads 0 when unset.
        /// </summary>
        public long? SEQUENCENO { get; set; }
        public long? CREATEDBYID { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public long? UPDATEDBYID { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// Carries two identifying columns: the nullable Key-marked ID and the non-nullable
    /// EVENTTYPECODE tagged UniqueID, so a record found by one must be matched on the right
    /// property; FAMILYRELATIONSHIPLOOKUP, INFOCLASSLOOKUP, INFORMATIONDESCRIPTOR, INFORMATIONTYPE,
    /// PIVOTLAYOUT, PLACEFORMATLOOKUP and REPORT follow the same pattern.
    /// </summary>
    public class EVENTTYPELOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        [UniqueID]
        public long EVENTTYPECODE { get; set; }
        public string EVENTTYPENAME { get; set; }
        /// <summary>
        /// NUMPRINCIPALS is a short count and HIDDEN and USERDEFINED are short flags; all read 0 on
        /// a new instance.
        /// </summary>
        public short NUMPRINCIPALS { get; set; }
        public short HIDDEN { get; set; }
        public short USERDEFINED { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// Refers to its document, subject and event only through nullable ids, so any of them may be
    /// null; ISPRINCIPAL is a short flag reading 0 on a new instance.
    /// </summary>
    public class EVENTASSERTION
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ASSERTIONID { get; set; }
        public long? DOCUMENTID { get; set; }
        public long? SUBJECTTYPE { get; set; }
        public long? SUBJECTID { get; set; }
        public long? EVENTID { get; set; }
        public long? ROLECODE { get; set; }
        public short ISPRINCIPAL { get; set; }
        public string CAUSE { get; set; }
        /// <summary>
        /// AGE and CAUSE are free text, so an age is neither held as a number nor range-checked.
        /// </summary>
        public string AGE { get; set; }
        public string RATIONALE { get; set; }
        public string INFORMANT { get; set; }
        public long? INFORATING { get; set; }
        public string EVIDENCEASSESSMENT { get; set; }
        public string REMARKS { get; set; }
        public string SOURCEDETAIL { get; set; }
        public string SOURCEDETAILCOMMENTS { get; set; }
        public string AKANOTE { get; set; }
        public long? SEQUENCENO { get; set; }
    }

    /// <summary>
    /// SYNCID is the Key while SYNCID1 to SYNCID4 are separate strings with no key role; CLOOZID
    /// and CLOOZRECTYPE are plain longs reading 0 when unset.
    /// </summary>
    public class EXTERNALSYNC
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? SYNCID { get; set; }
        public long? SYNCFILEID { get; set; }
        public string SYNCUNIQUEID { get; set; }
        public string SYNCID1 { get; set; }
        public string SYNCID2 { get; set; }
        public string SYNCID3 { get; set; }
        public string SYNCID4 { get; set; }
        /// <summary>
        /// A single string, so any list it carries must be split by the reader.
        /// </summary>
        public string UIDLIST { get; set; }
        public long CLOOZID { get; set; }
        public long CLOOZRECTYPE { get; set; }
        public long? CREATEDBYID { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public long? UPDATEDBYID { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// SYNCFILETYPE is non-nullable and reads 0 when unset, while SYNCFILEPATH may be null.
    /// </summary>
    public class EXTERNALSYNCFILE
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? SYNCFILEID { get; set; }
        public string SYNCFILEPATH { get; set; }
        public long SYNCFILETYPE { get; set; }
        public long? CREATEDBYID { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public long? UPDATEDBYID { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// HIGHERFAMILYID refers upward by id as EVENT.HIGHEREVENTID does, and the RATIONALE,
    /// INFORMANT, INFORATING and EVIDENCEASSESSMENT set matches EVENT and both assertion records.
    /// </summary>
    public class FAMILYGROUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? FAMILYGROUPID { get; set; }
        public long? HIGHERFAMILYID { get; set; }
        public long? DOCUMENTID { get; set; }
        public string TITLE { get; set; }
        public short TITLELOCKED { get; set; }
        public string REMARKS { get; set; }
        public string RATIONALE { get; set; }
        public string INFORMANT { get; set; }
        public long? INFORATING { get; set; }
        public string EVIDENCEASSESSMENT { get; set; }
        public string TIP { get; set; }
        public long? SEQUENCENO { get; set; }
        public long? CREATEDBYID { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public long? UPDATEDBYID { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// ISPARENT and STANDARD are short flags here, whereas RELATIONSHIPLOOKUP holds STANDARD as a
    /// bool, so code copying between the two must convert.
    /// </summary>
    public class FAMILYRELATIONSHIPLOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        [UniqueID]
        public long RELATIIONSHIPCODE { get; set; }
        public short ISPARENT { get; set; }
        public short STANDARD { get; set; }
        public string DESCRIPTION { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// Holds SUBJECTTYPE and SUBJECT2TYPE but a single SUBJECTID, two relation codes and a short
    /// PARENTCHILD flag; every id and code is nullable, so any may be absent.
    /// </summary>
    public class FAMILYASSERTION
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ASSERTIONID { get; set; }
        public long? DOCUMENTID { get; set; }
        public long? SUBJECTTYPE { get; set; }
        public long? SUBJECTID { get; set; }
        public long? SUBJECT2TYPE { get; set; }
        public long? FAMILYGROUPID { get; set; }
        public long? RELATION1CODE { get; set; }
        public long? RELATION2CODE { get; set; }
        public short PARENTCHILD { get; set; }
        public string RATIONALE { get; set; }
        public string INFORMANT { get; set; }
        public long? INFORATING { get; set; }
        public string EVIDENCEASSESSMENT { get; set; }
        public string REMARKS { get; set; }
        public string SOURCEDETAIL { get; set; }
        public string SOURCEDETAILCOMMENTS { get; set; }
        public string AKANOTE { get; set; }
        public long? SEQUENCENO { get; set; }
    }

    /// <summary>
    /// GROUPTYPECODE carries no UniqueID tag, unlike the codes in EVENTTYPELOOKUP and similar
    /// lookups, so only ID is marked as identifying.
    /// </summary>
    public class GROUPTYPELOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        public long GROUPTYPECODE { get; set; }
        public string GROUPTYPENAME { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// SORTORDER is a non-nullable int and reads 0 when unset, so unsorted entries share that
    /// value.
    /// </summary>
    public class INFOCLASSLOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        [UniqueID]
        public long CLASSCODE { get; set; }
        public string CLASSNAME { get; set; }
        public int SORTORDER { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// Holds layout and display settings: sizes as doubles, XPOSITION, YPOSITION and PAGE as longs,
    /// plus many short flags that each read 0 on a new instance and accept any short.
    /// </summary>
    public class INFORMATIONDESCRIPTOR
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        [UniqueID]
        public long INFODESCCODE { get; set; }
        /// <summary>
        /// INFOTYPECODE and TEMPLATECODE are nullable here, so a descriptor may be tied to neither.
        /// </summary>
        public long? INFOTYPECODE { get; set; }
        public long? TEMPLATECODE { get; set; }
        public string HEADERLABEL { get; set; }
        public string HEADERCELLFORMAT { get; set; }
        public string HEADERFORMAT { get; set; }
        public long? SUBJECTTYPE { get; set; }
        public string REPORTLABEL { get; set; }
        public short ISDETAIL { get; set; }
        public long? ROLECODE { get; set; }
        public double LABELWIDTH { get; set; }
        public double CONTROLHEIGHT { get; set; }
        public double CONTROLWIDTH { get; set; }
        public long XPOSITION { get; set; }
        public long YPOSITION { get; set; }
        public string HINT { get; set; }
        public long PAGE { get; set; }
        public short REQUIRED { get; set; }
        public short IMPORTANTFIELD { get; set; }
        public short INMAINGRID { get; set; }
        public short ISVISIBLE { get; set; }
        public short ALLPAGES { get; set; }
        public short FREEZECOL { get; set; }
        public string PRESETVALUE { get; set; }
        /// <summary>
        /// C3FIELDID is a plain long that reads 0 when unset, while C3TABLENAMEID is nullable, so
        /// only the latter can show that no value was given.
        /// </summary>
        public long C3FIELDID { get; set; }
        public string HEADERRTE { get; set; }
        public long? LANGUAGE { get; set; }
        public short COPYNEXT { get; set; }
        public short INCREMENT { get; set; }
        public short AUTOCAPS { get; set; }
        public long? C3TABLENAMEID { get; set; }
        public short INPLACESUMMARY { get; set; }
        public short COLSORTORDER { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// Numeric settings such as VALUETYPE, TEXTALIGN, CONTROLTYPE, USAGECATEGORY and CONTENTTYPE
    /// are plain longs whose allowed values this class does not list, and its short flags accept
    /// any short.
    /// </summary>
    public class INFORMATIONTYPE
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        [UniqueID]
        public long INFOTYPECODE { get; set; }
        public long? CLASSCODE { get; set; }
        public string LABEL { get; set; }
        public string HELPTEXT { get; set; }
        public string SAMPLEINPUT { get; set; }
        public string VALIDATION { get; set; }
        public long VALUETYPE { get; set; }
        public long MAXTEXTWIDTH { get; set; }
        public long TEXTALIGN { get; set; }
        public long CONTROLTYPE { get; set; }
        public long CONTROLWIDTH { get; set; }
        public long BASELANGUAGE { get; set; }
        public short ISPLACETYPE { get; set; }
        public short ISSOURCEDETAIL { get; set; }
        public short ISSOURCEFIELD { get; set; }
        public short CONSTRAINEDIT { get; set; }
        public short AUTOFILL { get; set; }
        public short HISTORY { get; set; }
        public long REPORTINGPRIORITY { get; set; }
        public string REPORTINGLABEL { get; set; }
        public int SORTORDER { get; set; }
        public short SORTABLE { get; set; }
        public short SORTTYPE { get; set; }
        public long TABLENAMEID { get; set; }
        public long USAGECATEGORY { get; set; }
        public long CONTENTTYPE { get; set; }
        public short ISPUBLIC { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// Keyed on TEMPLATECODE itself, so under that key there is one SOURCEID per template code and
    /// no separate row id.
    /// </summary>
    public class LASTSOURCEUSED
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? TEMPLATECODE { get; set; }
        public long? SOURCEID { get; set; }
    }

    /// <summary>
    /// A nullable INFOTYPECODE allows a list value with no information type, and nothing here
    /// prevents the same VALUE repeating for one code.
    /// </summary>
    public class LISTVALUELOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? LISTVALUEID { get; set; }
        public long? INFOTYPECODE { get; set; }
        public string VALUE { get; set; }
    }

    /// <summary>
    /// THUMBNAIL is a byte array stored beside THUMBHEIGHT and THUMBWIDTH ints that the class does
    /// not check against it; a new MEDIA has a null THUMBNAIL, both sizes 0 and MEDIATYPE 0.
    /// </summary>
    public class MEDIA
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? MEDIAID { get; set; }
        public string FILEPATH { get; set; }
        public int MEDIATYPE { get; set; }
        public string TITLE { get; set; }
        public string TAGS { get; set; }
        public string MADEBY { get; set; }
        public string FILINGREF { get; set; }
        public byte[] THUMBNAIL { get; set; }
        public int THUMBHEIGHT { get; set; }
        public int THUMBWIDTH { get; set; }
        public string VIEWSETTINGS { get; set; }
        public long? CREATEDBYID { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public long? UPDATEDBYID { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// NAME1LOOKUP to NAME4LOOKUP have identical properties but share no base type or interface, so
    /// each needs its own handling; SUBJECTTYPE is an int here but long? in the assertion records.
    /// </summary>
    public class NAME1LOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? NAMEID { get; set; }
        public int SUBJECTTYPE { get; set; }
        public string NAMETEXT { get; set; }
    }

    public class NAME2LOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? NAMEID { get; set; }
        public int SUBJECTTYPE { get; set; }
        public string NAMETEXT { get; set; }
    }

    public class NAME3LOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? NAMEID { get; set; }
        public int SUBJECTTYPE { get; set; }
        public string NAMETEXT { get; set; }
    }

    public class NAME4LOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? NAMEID { get; set; }
        public int SUBJECTTYPE { get; set; }
        public string NAMETEXT { get; set; }
    }

    /// <summary>
    /// Holds an ATTACHID and MEDIAID pair with an ATTACHTYPE; SEQUENCENO and ATTACHTYPE are plain
    /// longs reading 0 when unset, and USEEXTERNALVIEWER is a short flag.
    /// </summary>
    public class OWNERMEDIALINK
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? LINKID { get; set; }
        public long? ATTACHID { get; set; }
        public long? MEDIAID { get; set; }
        public long SEQUENCENO { get; set; }
        public long ATTACHTYPE { get; set; }
        public string DESCRIPTION { get; set; }
        public short USEEXTERNALVIEWER { get; set; }
        public long? CREATEDBYID { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public long? UPDATEDBYID { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// PARENTGROUPCODE is nullable, so a layout may have no parent; LEVEL and SORTORDER are ints
    /// reading 0 when unset, and DEFAULTCOLUMNS is a single string.
    /// </summary>
    public class PIVOTLAYOUT
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        [UniqueID]
        public long TEMPLATEGROUPCODE { get; set; }
        public string GROUPTITLE { get; set; }
        public string SHORTLABEL { get; set; }
        public string HELPTEXT { get; set; }
        public short USERDEFINED { get; set; }
        public short SHOW { get; set; }
        public long NAVIGATIONCLASS { get; set; }
        public long? IMAGEINDEX { get; set; }
        public string IMAGENAME { get; set; }
        public int LEVEL { get; set; }
        public int SORTORDER { get; set; }
        public long? PARENTGROUPCODE { get; set; }
        public long GROUPCLASS { get; set; }
        public string DEFAULTCOLUMNS { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// The only class with two UniqueID-tagged properties, PLACEFORMATCODE and INFOTYPECODE, both
    /// nullable; LEVEL is int? while PRIORITY and SORTORDER are ints reading 0.
    /// </summary>
    public class PLACEFORMATINFOTYPELINK
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? LINKID { get; set; }
        [UniqueID]
        public long? PLACEFORMATCODE { get; set; }
        [UniqueID]
        public long? INFOTYPECODE { get; set; }
        public int? LEVEL { get; set; }
        public int PRIORITY { get; set; }
        public int SORTORDER { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    public class PLACEFORMATLOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        [UniqueID]
        public long PLACEFORMATCODE { get; set; }
        public string FORMATNAME { get; set; }
        public short USERDEFINED { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// A place name with an optional INFOTYPECODE, so a place part may carry no information type.
    /// </summary>
    public class PLACEPART
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? PLACEPARTID { get; set; }
        public string PLACENAME { get; set; }
        public long? INFOTYPECODE { get; set; }
    }

    /// <summary>
    /// PRIORITY is a plain long reading 0 when unset, USERRATING is nullable, and COMPLETED and
    /// HIDDEN are short flags.
    /// </summary>
    public class PROJECT
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? PROJECTID { get; set; }
        public string TITLE { get; set; }
        public string ALTERNATEID { get; set; }
        public string PURPOSE { get; set; }
        public string DESCRIPTION { get; set; }
        public string COMMENTS { get; set; }
        public string STATUSNOTE { get; set; }
        public long PRIORITY { get; set; }
        public long? USERRATING { get; set; }
        public short COMPLETED { get; set; }
        public short HIDDEN { get; set; }
        public string URL { get; set; }
        public long? CREATEDBYID { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public long? UPDATEDBYID { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// STANDARD is a bool here, not a short as in FAMILYRELATIONSHIPLOOKUP, and RELATIONSHIPCODE
    /// carries no UniqueID tag.
    /// </summary>
    public class RELATIONSHIPLOOKUP
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        public long RELATIONSHIPCODE { get; set; }
        public string DESCRIPTION { get; set; }
        public bool STANDARD { get; set; }
    }

    /// <summary>
    /// The only record whose Key-marked ID is a non-nullable long, so a new REPORT reads ID 0
    /// rather than null, and code that takes a null key to mean a record not yet assigned a key
    /// will not see that here.
    /// </summary>
    public class REPORT
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long ID { get; set; }
        [UniqueID]
        public long REPORTCODE { get; set; }
        public string REPORTID { get; set; }
        public long TEMPLATEGROUPCODE { get; set; }
        public string REPORTNAME { get; set; }
        public string DESCRIPTION { get; set; }
        public short STANDARD { get; set; }
        public short DEFAULT { get; set; }
        public long REPORTTYPE { get; set; }
        public long NAVIGATIONCLASS { get; set; }
        public long SORTORDER { get; set; }
        public short SHOW { get; set; }
        public short LANDSCAPE { get; set; }
        public long PAPERKIND { get; set; }
        public short USECACHE { get; set; }
        /// <summary>
        /// Report content held as a single string, so it is stored and passed whole.
        /// </summary>
        public string REPX { get; set; }
        public long? CREATEDBYID { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public long? UPDATEDBYID { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// REPORTCODE is a plain long with no Key, so several settings rows may share one report code;
    /// PARAMETERVALUES is a single string property.
    /// </summary>
    public class REPORTSETTINGS
    {
        [System.ComponentModel.DataAnnotations.Key]
        public long? ID { get; set; }
        public long REPORTCODE { get; set; }
        public string PARAMETERVALUES { get; set; }
    }
}
