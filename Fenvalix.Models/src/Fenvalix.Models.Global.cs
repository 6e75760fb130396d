/*
 * Row models, each with one [Key] property: lookups for event types, group types, information
 * classes, roles, place formats, list values and names; the information descriptor and type
 * definitions; media and owner links; place parts and their document links; and projects,
 * researchers, repositories and research objectives. Most lookups pair a surrogate ID key with a
 * separate code column, and other rows carry columns named after that code, not the ID. Only
 * PROJECT and RESEARCHOBJECTIVE have constructors, and they create their child lists empty.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.Models
{
    public class EVENTTYPELOOKUP
    {
        /// <summary>
        /// ID is the key, while EVENTTYPECODE shares its name with EVENT.EVENTTYPECODE. This class
        /// does not express uniqueness of the code.
        /// </summary>
        [Key]
        public long ID { get; set; }

        public long EVENTTYPECODE { get; set; }

        public string EVENTTYPENAME { get; set; }

        public short NUMPRINCIPALS { get; set; }

        public bool HIDDEN { get; set; }

        public bool USERDEFINED { get; set; }

        public DateTime? UPDATEDDATE { get; set; }

    }

    public class GROUPTYPELOOKUP
    {
        [Key]
        public long ID { get; set; }

        public long GROUPTYPECODE { get; set; }

        public string GROUPTYPENAME { get; set; }

        public DateTime? UPDATEDDATE { get; set; }

    }

    public class INFOCLASSLOOKUP
    {
        [Key]
        public long ID { get; set; }

        /// <summary>
        /// Shares its name with INFORMATIONTYPE.CLASSCODE, which is nullable there.
        /// </summary>
        public long CLASSCODE { get; set; }

        public string CLASSNAME { get; set; }

        public int SORTORDER { get; set; }
        
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// FieldModel repeats these columns under the same names, but not always with the same type.
    /// Positions and PAGE are long here, HEADERCELLFORMAT is a string, and TEMPLATECODE, LANGUAGE,
    /// C3TABLENAMEID and SUBJECTTYPE are nullable here but plain long in FieldModel.
    /// </summary>
    public class INFORMATIONDESCRIPTOR
    {
        [Key]
        public long ID { get; set; }
        public long INFODESCCODE { get; set; }
        public long? INFOTYPECODE { get; set; }
        public long? TEMPLATECODE { get; set; }
        public string HEADERLABEL { get; set; }
        public string HEADERCELLFORMAT { get; set; }
        public string HEADERFORMAT { get; set; }
        public long? SUBJECTTYPE { get; set; }
        /// <summary>
        /// FieldModel has no REPORTLABEL; it carries REPORTINGLABEL, which matches INFORMATIONTYPE
        /// instead.
        /// </summary>
        public string REPORTLABEL { get; set; }
        public bool ISDETAIL { get; set; }
        public long? ROLECODE { get; set; }
        public double LABELWIDTH { get; set; }
        public double CONTROLHEIGHT { get; set; }
        public double CONTROLWIDTH { get; set; }
        public long XPOSITION { get; set; }
        public long YPOSITION { get; set; }
        public string HINT { get; set; }
        public long PAGE { get; set; }
        public bool REQUIRED { get; set; }
        public bool IMPORTANTFIELD { get; set; }
        public bool ISVISIBLE { get; set; }
        public bool INMAINGRID { get; set; }
        public bool ALLPAGES { get; set; }
        public bool FREEZECOL { get; set; }
        public string PRESETVALUE { get; set; }
        public long C3FIELDID { get; set; }
        public string HEADERRTE { get; set; }
        public long? LANGUAGE { get; set; }
        public bool COPYNEXT { get; set; }
        public bool INCREMENT { get; set; }
        public short AUTOCAPS { get; set; }
        public long? C3TABLENAMEID { get; set; }
        public bool INPLACESUMMARY { get; set; }
        public int COLSORTORDER { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
        /// <summary>
        /// The only Editable(false) property in this class, so code honoring DataAnnotations treats
        /// it as read-only and leaves it out of writes.
        /// </summary>
        [Editable(false)]
        public int PLACELEVEL { get; set; }
    }

    /// <summary>
    /// Keyed by ID with INFOTYPECODE as its code. CONTROLWIDTH is a long here but a double in
    /// FieldModel and INFORMATIONDESCRIPTOR, and ISPUBLIC has no same-named property in either.
    /// </summary>
    public class INFORMATIONTYPE
    {
        [Key]
        public long ID { get; set; }

        public long INFOTYPECODE { get; set; }

        public long? CLASSCODE { get; set; }// Information class code that this type is a descendant of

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

        public bool ISPLACETYPE { get; set; }

        public bool ISSOURCEDETAIL { get; set; }

        public bool ISSOURCEFIELD { get; set; }

        public bool CONSTRAINEDIT { get; set; }

        public bool AUTOFILL { get; set; }

        public bool HISTORY { get; set; }

        public long REPORTINGPRIORITY { get; set; }

        public string REPORTINGLABEL { get; set; }

        public int SORTORDER { get; set; }

        public bool SORTABLE { get; set; }

        public long SORTTYPE { get; set; }

        public long TABLENAMEID { get; set; }

        public long USAGECATEGORY { get; set; }

        public long CONTENTTYPE { get; set; }

        public bool ISPUBLIC { get; set; }
       
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// Each row holds one text VALUE keyed by LISTVALUEID. INFOTYPECODE is nullable, so a row need
    /// not carry an information type code.
    /// </summary>
    public class LISTVALUELOOKUP
    {
        [Key]
        public long LISTVALUEID { get; set; }

        public long? INFOTYPECODE { get; set; }

        public string VALUE { get; set; }
    }

    /// <summary>
    /// THUMBNAIL is a byte array kept on the row beside the double THUMBHEIGHT and THUMBWIDTH,
    /// while FILEPATH is only text.
    /// </summary>
    public class MEDIA
    {
        [Key]
        public long MEDIAID { get; set; }
        public string FILEPATH { get; set; }
        public int MEDIATYPE { get; set; }
        public string TITLE { get; set; }
        public string TAGS { get; set; }
        public string MADEBY { get; set; }
        public string FILINGREF { get; set; }
        public byte[] THUMBNAIL { get; set; }
        public double THUMBHEIGHT { get; set; }
        public double THUMBWIDTH { get; set; }
        public string VIEWSETTINGS { get; set; }
        public long? CREATEDBYID { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public long? UPDATEDBYID { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    public class NAMELOOKUP
    {
        [Key]
        public long NAMEID { get; set; }
        /// <summary>
        /// SUBJECTTYPE is int here, long in DOCUMENTDETAILSCONTENT and FieldModel, and long? in
        /// INFORMATIONDESCRIPTOR.
        /// </summary>
        public int SUBJECTTYPE { get; set; }
        public string NAMETEXT { get; set; }
    }

    /// <summary>
    /// Pairs a nullable MEDIAID with ATTACHID and ATTACHTYPE. SEQUENCENO is a non-nullable long, so
    /// an unset value reads as 0.
    /// </summary>
    public class OWNERMEDIALINK
    {
        [Key]
        public long LINKID { get; set; }
        public long? ATTACHID { get; set; }
        public long? MEDIAID { get; set; }
        public long SEQUENCENO { get; set; }
        public long ATTACHTYPE { get; set; }
        public string DESCRIPTION { get; set; }
        public bool USESYSTEMVIEWER { get; set; }
        public long? CREATEDBYID { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public long? UPDATEDBYID { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// Joins a nullable place format code to a nullable information type code. LEVEL is int?, while
    /// PRIORITY and SORTORDER default to 0. InfoTypeName is the only mixed-case property, a text
    /// name beside the numeric code.
    /// </summary>
    public class PLACEFORMATINFOTYPELINK
    {
        [Key]
        public long LINKID { get; set; }

        public long? PLACEFORMATCODE { get; set; }

        public long? INFOTYPECODE { get; set; }

        public string InfoTypeName { get; set; }

        public int? LEVEL { get; set; } // Account for one as a reserved word

        public int PRIORITY { get; set; }

        public int SORTORDER { get; set; }

        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// PLACEFORMATCODE is a plain long here but long? in PLACEFORMATINFOTYPELINK.
    /// </summary>
    public class PLACEFORMATLOOKUP
    {
        [Key]
        public long ID { get; set; }
        public long PLACEFORMATCODE { get; set; }
        public string FORMATNAME { get; set; }
        public bool USERDEFINED { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// No constructor creates PlaceFormats, so it starts null.
    /// </summary>
    public class PlaceFormatsModel
    {
        public List<PLACEFORMATLOOKUP> PlaceFormats { get; set; }
    }

    public class PLACEPART
    {
        [Key]
        public long PLACEPARTID { get; set; }

        public string PLACENAME { get; set; }

        public long? INFOTYPECODE { get; set; }
    }

    /// <summary>
    /// Connects nullable DOCUMENTID and PLACEPARTID values, the latter matching PLACEPART's key by
    /// name. ISDETAIL is a short here, not a bool as in DOCUMENTDETAILSCONTENT and
    /// INFORMATIONDESCRIPTOR, so code must compare it as a number.
    /// </summary>
    public class DOCUMENTPLACEPARTLINK
    {
        [Key]
        public long ID { get; set; }

        public long? DOCUMENTID { get; set; }

        public long? PLACEPARTID { get; set; }

        public long? LEVELAPPLIED { get; set; }

        public long INFODESCCODE { get; set; }

        public short ISDETAIL { get; set; }
    }

    /// <summary>
    /// CreatedBy, UpdatedBy, CreatedDateStr and UpdatedDateStr are text beside the numeric and
    /// DateTime? audit columns; this class does not derive them from those columns.
    /// </summary>
    public class PROJECT
    {
        [Key]
        public long PROJECTID { get; set; }

        public string TITLE { get; set; }

        public string ALTERNATEID { get; set; }

        public string PURPOSE { get; set; }

        public string STATUSNOTE { get; set; }

        public string DESCRIPTION { get; set; }

        public string COMMENTS { get; set; }

        public long PRIORITYRATING { get; set; }

        public long? USERRATING { get; set; }

        public bool COMPLETED { get; set; }

        public bool HIDDEN { get; set; }

        public string URL { get; set; }

        public long? CREATEDBYID { get; set; }
        
        public DateTime? CREATEDDATE { get; set; }
        
        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }

        public string CreatedBy { get; set; }

        public string CreatedDateStr { get; set; }

        public string UpdatedBy { get; set; }

        public string UpdatedDateStr { get; set; }

        public List<RESEARCHOBJECTIVE> ResearchObjectives { get; set; }
        public string CustomObjectiveColumns { get; set; }

        /// <summary>
        /// Creates ResearchObjectives empty so callers can add to it without a null check;
        /// CustomObjectiveColumns stays null.
        /// </summary>
        public PROJECT()
        {
            ResearchObjectives = new List<RESEARCHOBJECTIVE>();
        }
    }

    public class REPOSITORY
    {
        [Key]
        public long REPOSITORYID { get; set; }

        public string REPOSITORYNAME { get; set; }

        public string ALTERNATEID { get; set; }

        public string ADDRESS1 { get; set; }

        public string ADDRESS2 { get; set; }

        public long? CITYID { get; set; }

        public string CITY { get; set; }

        public long? STATEID { get; set; }

        public string STATE { get; set; }

        public string POSTALCODE { get; set; }

        public long? COUNTRYID { get; set; }

        public string COUNTRY { get; set; }

        public string PHONE1 { get; set; }

        public string PHONE2 { get; set; }

        public string EMAIL { get; set; }

        public string HOMEPAGEURL { get; set; }

        public string ADDRNOTES { get; set; }

        public long? DISPLAYONEDIT { get; set; }

        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }

        /// <summary>
        /// ReposMediaLinks is read-only under DataAnnotations. No constructor creates it or Tasks,
        /// so both start null.
        /// </summary>
        [Editable(false)]
        public List<MediaLinkModel> ReposMediaLinks { get; set; }

        public List<TaskPanelRecord> Tasks { get; set; }
    }

    /// <summary>
    /// Unlike PROJECT and REPOSITORY, this class has no CREATEDBYID or UPDATEDBYID, only the two
    /// nullable dates. Its CITYID, STATEID and COUNTRYID have no text city, state or country beside
    /// them, as REPOSITORY has.
    /// </summary>
    public class RESEARCHER
    {
        [Key]
        public long RESEARCHERID { get; set; }
        public string NAME { get; set; }
        public string ADDRESS1 { get; set; }
        public string ADDRESS2 { get; set; }
        public long? CITYID { get; set; }
        public long? STATEID { get; set; }
        public string POSTALCODE { get; set; }
        public long? COUNTRYID { get; set; }
        public string PHONE1 { get; set; }
        public string PHONE2 { get; set; }
        public string EMAIL { get; set; }
        public string HOMEPAGEURL { get; set; }
        public string ADDRNOTES { get; set; }
        public string COMMENTS { get; set; }
        public DateTime? CREATEDDATE { get; set; }
        public DateTime? UPDATEDDATE { get; set; }
    }

    /// <summary>
    /// Pairs nullable RESEARCHERID and PROJECTID with a nullable role code. PERMISSIONS is a single
    /// string whose format this class does not define.
    /// </summary>
    public class RESEARCHERPROJECTLINK
    {
        [Key]
        public long LINKID { get; set; }

        public long? RESEARCHERID { get; set; }

        public long? PROJECTID { get; set; }

        public long? PROJECTROLECODE { get; set; }

        public string PERMISSIONS { get; set; }

        public long? CREATEDBYID { get; set; }
        
        public DateTime? CREATEDDATE { get; set; }
        
        public long? UPDATEDBYID { get; set; }
        
        public DateTime? UPDATEDDATE { get; set; }
    }
    
    /// <summary>
    /// Holds a nullable PROJECTID and is the element type of PROJECT.ResearchObjectives; it keeps
    /// its own Tasks and ResearchTargets lists.
    /// </summary>
    public class RESEARCHOBJECTIVE
    {
        [Key]
        public long RESEARCHOBJECTIVEID { get; set; }

        public long? PROJECTID { get; set; }

        public string ALTERNATEID { get; set; }

        public string TITLE { get; set; }

        public string OBJECTIVE { get; set; }

        public string KNOWNINFORMATION { get; set; }

        public string HYPOTHESIS { get; set; }

        public string CONCLUSION { get; set; }

        public long PRIORITYRATING { get; set; }

        public long? USERRATING { get; set; }

        public string STATUSNOTE { get; set; }

        public string COMMENTS { get; set; }

        public bool COMPLETED { get; set; }

        public bool HIDDEN { get; set; }

        public string URL { get; set; }

        public long? CREATEDBYID { get; set; }
        
        public DateTime? CREATEDDATE { get; set; }
        
        public long? UPDATEDBYID { get; set; }
        
        public DateTime? UPDATEDDATE { get; set; }

        public List<RESEARCHTARGETLINK> ResearchTargets { get; set; }

        public string CreatedBy { get; set; }

        public string CreatedDateStr { get; set; }

        public string UpdatedBy { get; set; }

        public string UpdatedDateStr { get; set; }

        public List<RESEARCHTASK> Tasks { get; set; }
        public string CustomTaskColumns { get; set; }

        /// <summary>
        /// Creates Tasks and ResearchTargets empty, so both are non-null on new instances;
        /// CustomTaskColumns stays null.
        /// </summary>
        public RESEARCHOBJECTIVE()
        {
            Tasks = new List<RESEARCHTASK>();
            ResearchTargets = new List<RESEARCHTARGETLINK>();
        }
    }

    /// <summary>
    /// ROLECODE shares its name with the nullable ROLECODE in INFORMATIONDESCRIPTOR and
    /// DOCUMENTDETAILSCONTENT. Each role also has a non-nullable INFOTYPECODE and a STANDARD flag.
    /// </summary>
    public class ROLELOOKUP
    {
        [Key]
        public long ID { get; set; }

        public long ROLECODE { get; set; }

        public string ROLEDESCRIPTOR { get; set; }

        public long INFOTYPECODE { get; set; }

        public bool STANDARD { get; set; }
      
        public DateTime? UPDATEDDATE { get; set; }
    }
}
