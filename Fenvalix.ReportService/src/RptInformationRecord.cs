/*
 * Builds one report row for an information record from one of three inputs: a document id looked
 * up through the data service, a full document model with its template, or a subject-document
 * model. Each constructor copies identifiers, dates, event types and the country plus five
 * sub-division names. Each then joins the non-empty place parts, Country first, into
 * PlaceSummaryRev. The full-model constructor also reads selected values out of the first
 * common-content record and climbs the template group chain to name the groups. It then writes
 * extra details onto the model's SOURCE before wrapping it in an RptSource. The other two
 * constructors build a minimal RptSource holding only a title, a label and a repository name.
 */
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;
using System.ComponentModel;
using System.Collections.Generic;
using System.Text;
using System;

namespace Fenvalix.ReportService
{
  /// <summary>
  /// Properties hold plain values plus nested RptSource and RptImage objects, and no setter checks
  /// its input. Each constructor does its own normalising, such as turning null sub-division names
  /// into empty strings.
  /// </summary>
  public class RptInformationRecord
  {
    [Description("The Fenvalix record number for this Information Record.")]
    [DisplayName("Information Record ID")]
    public Int64 InformationRecordID { get; set; }

    [Description("General description of the document or record.")]
    [DisplayName("Description")]
    public string Description { get; set; }

    [Description("Alternate identifier assigned by the user.")]
    [DisplayName("Personal File ID")]
    public string PersonalFileID { get; set; }

    [Description("Year portion of the document date this record describes.")]
    [DisplayName("Year")]
    public string Year { get; set; }

    [Description("Month portion of the document date this record describes.")]
    [DisplayName("Month")]
    public string Month { get; set; }

    [Description("Day portion of the document date this record describes.")]
    [DisplayName("Day")]
    public string Day { get; set; }

    [Description("A fully assembled date for the document or record.")]
    [DisplayName("Document Date")]
    public string DocumentDate { get; set; }

    /// <summary>
    /// Only the SubjectDocDataModelVM constructor can set a nonzero value, parsed from the model's
    /// SORTDATE. The doc-id constructor sets 0 explicitly and the full-model constructor leaves the
    /// default 0.
    /// </summary>
    [Description("Internally used for sorting dates.")]
    [DisplayName("Sort Date (for internal use)")]
    public int SortDate { get; set; }

    [Description("The main type of event this information record describes.")]
    [DisplayName("EventType")]
    public string EventType { get; set; }

    [Description("More specific type of event (applies to communications).")]
    [DisplayName("SubEventType")]
    public string SubEventType { get; set; }

    [Description("The country representing this records area of coverage.")]
    [DisplayName("Country")]
    public string Country { get; set; }

    [Description("The name of the 1st level of administrative sub-division representing this records area of coverage.")]
    [DisplayName("Admin Sub-Div 1")] 
    public string Admn1Div { get; set; }

    [Description("The name of the 2nd level of administrative sub-division representing this records area of coverage.")]
    [DisplayName("Admin Sub-Div 2")]
    public string Admn2Div { get; set; }

    [Description("The name of the 3rd level of administrative sub-division representing this records area of coverage.")]
    [DisplayName("Admin Sub-Div 3")]
    public string Admn3Div { get; set; }

    [Description("The name of the 4th level of administrative sub-division representing this records area of coverage.")]
    [DisplayName("Admin Sub-Div 4")]
    public string Admn4Div { get; set; } 

    [Description("The name of the 5th level of administrative sub-division representing this records area of coverage.")]
    [DisplayName("Admin Sub-Div 5")]
    public string Admn5Div { get; set; }

    [Description("Text generated to show full location (all admin levels, Country last).")]
    [DisplayName("Place Summary")]
    public string PlaceSummary { get; set; }

    /// <summary>
    /// Unlike PlaceSummary, which is copied from the source model, every constructor except the
    /// default one builds this by joining the non-empty place parts with ", ".
    /// </summary>
    [Description("Text generated to show full location (all admin levels, Country first).")]
    [DisplayName("Place Summary (Reversed)")]
    public string PlaceSummaryRev { get; set; }


    [Description("URL associated with the Information Record.")]
    [DisplayName("URL")]
    public string URL { get; set; }

    [Description("Alternate identifier established by user.")]
    [DisplayName("User Field 1")] 
    public string UserField1 { get; set; }

    [Description("Alternate identifier established by user.")]
    [DisplayName("User Field 2")]
    public string UserField2 { get; set; } 

    /// <summary>
    /// Informant and Recipient start as empty strings rather than null. Each non-default
    /// constructor then overwrites them with the model's value, which may itself be null.
    /// </summary>
    [Description("The person providing information in a communication item.")]
    [DisplayName("Informant")]
    public string Informant { get; set; } = string.Empty;

    [Description("The recipient of a communication item.")]
    [DisplayName("Record Creation Date")]
    public string Recipient { get; set; } = string.Empty;

    [Description("The date this information record was found.")]
    [DisplayName("AccessDate")]
    public string AccessDate { get; set; }

    [Description("An arbitrary rating assigned by the user.")]
    [DisplayName("User Rating")]
    public Int64 UserRating { get; set; }

    [Description("The date this source record was created in Fenvalix.")]
    [DisplayName("Record Creation Date")]
    public DateTime? CreatedDate { get; set; }

    [Description("The date this source record was last updated in Fenvalix.")]
    [DisplayName("Date of Last Update")]
    public DateTime? UpdatedDate { get; set; }

    [Description("Name of the user who entered the record into Fenvalix.")]
    [DisplayName("Created By")]
    public string CreatedBy { get; set; }

    [Description("Name of the user last updating the record in Fenvalix.")]
    [DisplayName("Updated By")]
    public string UpdatedBy { get; set; }

    [Description("The name of this record's template type.")]
    [DisplayName("Template Type")]
    public string TemplateType { get; set; }

    [Description("Short version of the name of this record's template type.")]
    [DisplayName("Template Type (short)")]
    public string TemplateTypeShort { get; set; } 

    [Description("Template group containing the template type of this record.")]
    [DisplayName("Template Group")]
    public string TemplateGroup { get; set; }

    [Description("Template sub-group containing the template type of this record.")]
    [DisplayName("Template SubGroup")]
    public string TemplateSubGroup { get; set; }  

    [Description("Complete extension of the template's parent groups.")]
    [DisplayName("Template Groups Extended")]
    public string TemplateGroupFullName { get; set; }


    [Description("Title text generated for this information record.")]
    [DisplayName("InfoRec Title")]
    public string InfoRecTitle { get; set; }

    [Description("Supplementary title containing primary subject's name.")]
    [DisplayName("Primary Subject Name")]
    public string PrimarySubjectName { get; set; }

    [Description("Source cited by this information record.")]
    [DisplayName("Source")]
    public RptSource Source { get; set; }

    [Description("The subject of a media item.")]
    [DisplayName("Subject")]
    public string Subject { get; set; }

    [Description("Thumbnail image of primary media item.")]
    [DisplayName("Thumbnail")]
    public RptImage Thumbnail { get; set; }


    [Description("The name of the ship the record concerns.")]
    [DisplayName("Ship Name")]
    public string ShipName { get; set; }

    [Description("Port of departure.")]
    [DisplayName("Departure Port")]
    public string DeparturePort { get; set; }

    [Description("Date of departure.")]
    [DisplayName("Departure Date")]
    public string DepartureDate { get; set; }

    [Description("Port of arrival.")]
    [DisplayName("Arrival Port")]
    public string ArrivalPort { get; set; }

    [Description("The date of arrival.")]
    [DisplayName("Arrival Date")]
    public string ArrivalDate { get; set; }



    [Description("Name of venue for cultural/religious records.")]
    [DisplayName("Name of Church or Venue")]
    public string ChurchName { get; set; }

    [Description("Name of cemetery.")]
    [DisplayName("Name of Place of Burial")]
    public string BurialName { get; set; }

    [Description("Name of school for school directories.")]
    [DisplayName("Name of School")]
    public string SchoolName { get; set; }

    [Description("The religion associated with the record.")]
    [DisplayName("Religion")]
    public string Religion { get; set; }


    /// <summary>
    /// None of the constructors here assign EventCount or FamilyCount, so both stay 0 unless a
    /// caller sets them.
    /// </summary>
    [Description("Count of events for a subject from this record.")]
    [DisplayName("Event Count (subject reports only)")]
    public int EventCount { get; set; }

    [Description("Count of families for a subject from this record.")]
    [DisplayName("Family Count (subject reports only)")]
    public int FamilyCount { get; set; }

    [Description("Subjects role in the record event.")]
    [DisplayName("Role Desc (subject reports only)")]
    public string RoleDesc { get; set; }


    /// <summary>
    /// Creates Source up front so code filling a blank record can set Source members without a null
    /// check. Other properties keep their initializers or type defaults.
    /// </summary>
    public RptInformationRecord()
    {
      Source = new RptSource();
    }

    // from a list of doc ids
    public RptInformationRecord(Int64 docID, IDataService dataService)
    {
      Source = new RptSource();

      // Every value below comes from this one list item. Month and Day are never assigned on this
      // path, so they stay null, and DocumentDate is copied from the item as is.
      DocListItemModel unwrappedDoc = dataService.GetDocListItem(docID);

      InformationRecordID = unwrappedDoc.DOCUMENTID;
      Description = unwrappedDoc.DESCRIPTION;
      PersonalFileID = unwrappedDoc.ALTERNATEID;
      Year = unwrappedDoc.YEAR;
      DocumentDate = unwrappedDoc.DocumentDate;
      SortDate = 0;

      // The event types and the five sub-division names are coalesced to empty strings. Country is
      // copied unchanged and may be null, which the join loop below tolerates because it skips
      // null or empty parts.
      EventType = unwrappedDoc.EventType ?? string.Empty; 
      SubEventType = unwrappedDoc.SubEventType ?? string.Empty;
      Country = unwrappedDoc.Country;
      Admn1Div = unwrappedDoc.AdminDiv1 ?? string.Empty;
      Admn2Div = unwrappedDoc.AdminDiv2 ?? string.Empty;
      Admn3Div = unwrappedDoc.AdminDiv3 ?? string.Empty;
      Admn4Div = unwrappedDoc.AdminDiv4 ?? string.Empty;
      Admn5Div = unwrappedDoc.AdminDiv5 ?? string.Empty;
      PlaceSummary = unwrappedDoc.PLACESUMMARY;
      var adminStrList = new List<string>();
      adminStrList.Add(Country);
      adminStrList.Add(Admn1Div);
      adminStrList.Add(Admn2Div);
      adminStrList.Add(Admn3Div);
      adminStrList.Add(Admn4Div);
      adminStrList.Add(Admn5Div);
      var sb = new StringBuilder("");
      // Walks the list from index 0 up to 5, so Country, at index 0, comes first and the deepest
      // sub-division comes last. Null or empty parts are skipped, so no doubled separators
      // appear. For Country "England", Admn1 "Kent", Admn2 "Dover" and the rest empty, the text is
      // "England, Kent, Dover".
      for (int i = 0; i <= 5; i++)
      {
        if (!String.IsNullOrEmpty(adminStrList[i]))
        {
          sb.Append(adminStrList[i]);
          sb.Append(", ");
        }
      }
      // Each kept part is followed by ", ", so the trailing separator is cut here. When every part
      // is empty the builder is empty, EndsWith fails, and PlaceSummaryRev becomes an empty
      // string.
      var summaryRevStr = sb.ToString();
      if (summaryRevStr.EndsWith(", "))
      {
        summaryRevStr = summaryRevStr.Remove(summaryRevStr.Length - 2, 2);
      }
      PlaceSummaryRev = summaryRevStr;

      // Both user fields are cleared to empty here, as are TemplateTypeShort and
      // TemplateGroupFullName below, rather than being left null.
      UserField1 = string.Empty;
      UserField2 = string.Empty;
      Subject = unwrappedDoc.SUBJECT;
      Informant = unwrappedDoc.INFORMANT;
      Recipient = unwrappedDoc.RECIPIENT;
      AccessDate = unwrappedDoc.AccessDateStr;
      UserRating = unwrappedDoc.USERRATING ?? 0;
      Thumbnail = null;

      CreatedDate = unwrappedDoc.CREATEDDATE;
      UpdatedDate = unwrappedDoc.UPDATEDDATE;
      CreatedBy = unwrappedDoc.CreatedBy;
      UpdatedBy = unwrappedDoc.UpdatedBy;

      TemplateType = unwrappedDoc.TEMPLATETITLE;
      TemplateTypeShort = string.Empty;
      TemplateGroupFullName = string.Empty;

      RoleDesc = unwrappedDoc.ROLEDESC;
      URL = unwrappedDoc.URL;

      PrimarySubjectName = "Names go here";

      // Replaces the Source created at the top of the constructor with a minimal one that holds
      // only the title, the label and the repository name from the list item.
      Source = new RptSource();
      Source.SourceTitle = unwrappedDoc.SourceTitle;
      Source.SourceLabel = unwrappedDoc.SourceLabel;
      Source.Repository = new RptRepository();
      Source.Repository.REPOSITORYNAME = unwrappedDoc.RepositoryName;

    }

    /// <summary>
    /// Reads docDataModelVM and also writes to it. The data service supplies the event names, the
    /// place refresh, the researcher names and the template groups. docDataModelVM.SOURCE is
    /// annotated before it is wrapped at the end.
    /// </summary>
    public RptInformationRecord(DocumentDataModelVM docDataModelVM, TEMPLATEVM templateVM, IDataService dataService, ISourceService srcSvc)
    {
      InformationRecordID = docDataModelVM.DocumentID;
      Description = docDataModelVM.DESCRIPTION;
      PersonalFileID = docDataModelVM.USERFILEID;
      Year = docDataModelVM.YEAR;
      // A null or non-positive MONTH gives an empty Month. The ?? 1 only satisfies the
      // non-nullable parameter, because the > 0 test already excludes null. Month holds a name,
      // not a number.
      Month = docDataModelVM.MONTH > 0 ? ClzDateResources.GetMonthName(docDataModelVM.MONTH ?? 1, EDateLanguage.dlEnglish) : string.Empty;
      Day = docDataModelVM.DAY; 
      // Day "4", Month "April" and Year "1865" give "4 April 1865". With Day and Month both empty
      // the text is "  1865", and Trim leaves "1865".
      DocumentDate = (Day + " " + Month + " " + Year).Trim();
      // A null code skips the lookup and yields an empty string. Otherwise the name comes from the
      // event type record the data service returns. SubEventType is resolved the same way from a
      // list value.
      EventType = docDataModelVM.EVENTTYPECODE == null ? string.Empty : dataService.GetEventType((long)docDataModelVM.EVENTTYPECODE).EVENTTYPENAME;
      SubEventType = docDataModelVM.SUBEVENTID == null ? string.Empty : dataService.GetListValue((long)docDataModelVM.SUBEVENTID).VALUE;
      // The place fields below are read only after this call, so they reflect whatever state it
      // leaves on docDataModelVM. AdmnPlaceList needs at least six entries: index 0 is the country
      // and indexes 1 to 5 are the sub-divisions.
      dataService.UpdatePlaceSummary(docDataModelVM);
      Country = docDataModelVM.AdmnPlaceList[0].InfoTypeName;
      Admn1Div = docDataModelVM.AdmnPlaceList[1].InfoTypeName;
      Admn2Div = docDataModelVM.AdmnPlaceList[2].InfoTypeName;
      Admn3Div = docDataModelVM.AdmnPlaceList[3].InfoTypeName;
      Admn4Div = docDataModelVM.AdmnPlaceList[4].InfoTypeName;
      Admn5Div = docDataModelVM.AdmnPlaceList[5].InfoTypeName;
      PlaceSummary = docDataModelVM.PLACESUMMARY;
      // Uses the same Country-first join as the other constructors, but reads the names straight
      // from AdmnPlaceList instead of from the properties.
      var sb = new StringBuilder("");
      for (int i = 0; i <= 5; i++)
      {
        if (!String.IsNullOrEmpty(docDataModelVM.AdmnPlaceList[i].InfoTypeName))
        {
          sb.Append(docDataModelVM.AdmnPlaceList[i].InfoTypeName);
          sb.Append(", ");
        }
      }
      var summaryRevStr = sb.ToString();
      if (summaryRevStr.EndsWith(", "))
      {
        summaryRevStr = summaryRevStr.Remove(summaryRevStr.Length - 2, 2);
      }
      PlaceSummaryRev = summaryRevStr;
      UserField1 = docDataModelVM.USERFIELD1;
      UserField2 = docDataModelVM.USERFIELD2;
      Subject = docDataModelVM.SUBJECT;
      Informant = docDataModelVM.INFORMANT;
      Recipient = docDataModelVM.RECIPIENT;
      AccessDate = DateTimeUtils.DateStringFromLong(docDataModelVM.ACCESSDATE, true);
      UserRating = docDataModelVM.USERRATING ?? 0;
      Thumbnail = null;


      // Reused across iterations: each matched record's INFODESCCODE, turned into a string, names
      // the member to read from the first CommonContent record.
      string tempStrResult = string.Empty;
      // A common-content record whose INFOTYPECODE matches a listed case copies one value into the
      // matching property, and unlisted codes are ignored. The lookup goes through dynamic, so the
      // member is resolved at run time, and CommonContent.Records must have at least one entry. If
      // two records map to the same property, the later one wins.
      foreach (DOCUMENTCOMMONCONTENTVM xCrec in docDataModelVM.CommonContentRecs)
      {
        switch (xCrec.INFOTYPECODE)
        {
          // special case 8: Church Name
          case 50922524721001405L:
          case 50922524721152629L:
          case 80956340184419648L:
          case 80964300511058584L:
            {
              tempStrResult = xCrec.INFODESCCODE.ToString();
              ChurchName = ((dynamic)docDataModelVM.CommonContent.Records[0])[tempStrResult].ToString();
              break;
            }
          // special case 8a: School Name
          case 50922524721156305L:
            {
              tempStrResult = xCrec.INFODESCCODE.ToString();
              SchoolName = ((dynamic)docDataModelVM.CommonContent.Records[0])[tempStrResult].ToString();
              break;
            }
          // special case 9a: Burial Name
          case 50922524714527011L:
            {
              tempStrResult = xCrec.INFODESCCODE.ToString();
              BurialName = ((dynamic)docDataModelVM.CommonContent.Records[0])[tempStrResult].ToString();
              break;
            }
          // special case 13: Ship Name
          case 60483484773791206L:
            {
              tempStrResult = xCrec.INFODESCCODE.ToString();
              ShipName = ((dynamic)docDataModelVM.CommonContent.Records[0])[tempStrResult].ToString();
              break;
            }
          // special case 14: Departure Port
          case 60483534371286898L:
            {
              tempStrResult = xCrec.INFODESCCODE.ToString();
              DeparturePort = ((dynamic)docDataModelVM.CommonContent.Records[0])[tempStrResult].ToString();
              break;
            }
          // special case 15: Departure Date
          case 118752617940303518L:
            {
              tempStrResult = xCrec.INFODESCCODE.ToString();
              DepartureDate = ((dynamic)docDataModelVM.CommonContent.Records[0])[tempStrResult].ToString();
              break;
            }
          // special case 16: Arrival Port
          case 60483550983443676L:
            {
              tempStrResult = xCrec.INFODESCCODE.ToString();
              ArrivalPort = ((dynamic)docDataModelVM.CommonContent.Records[0])[tempStrResult].ToString();
              break;
            }
          // special case 17: Arrival Date
          case 50922524721187123L:
            {
              tempStrResult = xCrec.INFODESCCODE.ToString();
              ArrivalDate = ((dynamic)docDataModelVM.CommonContent.Records[0])[tempStrResult].ToString();
              break;
            }
          // special case 22: Religion
          case 50922524720552453L:
            {
              tempStrResult = xCrec.INFODESCCODE.ToString();
              Religion = ((dynamic)docDataModelVM.CommonContent.Records[0])[tempStrResult].ToString();
              break;
            }
        }
      }

      CreatedDate = docDataModelVM.CREATEDDATE;
      UpdatedDate = docDataModelVM.UPDATEDDATE;
      // Both names come from researcher lookups by id, with one call each even when the two ids
      // are equal.
      CreatedBy = dataService.GetResearcherByID(docDataModelVM.CREATEDBYID).NAME;
      UpdatedBy = dataService.GetResearcherByID(docDataModelVM.UPDATEDBYID).NAME;

      TemplateType = templateVM.TITLE;
      TemplateTypeShort = templateVM.SHORTLABEL;
      // Climbs from the template's own group toward the root, putting each level's label in front
      // of templateGroupStr. Example: a level-4 group "Wills" sits under level-3 "Probate
      // Records", short label "Probate", which sits under level-2 "Legal". The text grows to
      // "Wills", then "Probate: Wills", then "Legal: Probate: Wills". TemplateSubGroup becomes
      // "Probate Records" and TemplateGroup becomes "Legal". A null or non-positive code, or a
      // group the service doesn't return, ends the climb.
      long? currGroupCode = templateVM.TEMPLATEGROUPCODE;
      string templateGroupStr = string.Empty;
      if (templateVM.TEMPLATEGROUPCODE != null)
      {
        while (currGroupCode != null && currGroupCode > 0)
        {
          TEMPLATEGROUP parentGroup = dataService.GetTemplateGroupByCode((long)currGroupCode);

          if (parentGroup is not null)
          {
            switch (parentGroup.LEVEL)
            {
              case 1:
                // no need to store top level we already have it as 4th group
                currGroupCode = null;
                break;
              // Level 2 is stored as TemplateGroup and stops the walk. A level-1 group is reached
              // only when the chain goes there without passing a level-2 group.
              case 2:
                if (!string.IsNullOrEmpty(templateGroupStr))
                {
                  templateGroupStr = parentGroup.GROUPTITLE + ": " + templateGroupStr;
                }
                else
                {
                  templateGroupStr = parentGroup.GROUPTITLE;
                }
                TemplateGroup = parentGroup.GROUPTITLE;
                currGroupCode = null;
                break;
              // The extended name prefers SHORTLABEL, but TemplateSubGroup always gets the full
              // GROUPTITLE. The walk then moves on to the parent group.
              case 3:
                if (!string.IsNullOrEmpty(templateGroupStr))
                {
                  if (!string.IsNullOrEmpty(parentGroup.SHORTLABEL))
                    templateGroupStr = parentGroup.SHORTLABEL + ": " + templateGroupStr;
                  else
                    templateGroupStr = parentGroup.GROUPTITLE + ": " + templateGroupStr;

                }
                else
                {
                  templateGroupStr = string.IsNullOrEmpty(parentGroup.SHORTLABEL)
                    ? parentGroup.GROUPTITLE : parentGroup.SHORTLABEL;
                }
                TemplateSubGroup = parentGroup.GROUPTITLE;
                currGroupCode = parentGroup.PARENTGROUPCODE;
                break;
              // Assigns rather than prepends, so any text already built is replaced. When this is
              // the first group visited, the string is still empty anyway.
              case 4:
                templateGroupStr = parentGroup.GROUPTITLE;
                currGroupCode = parentGroup.PARENTGROUPCODE;
                break;
              default:
                break;
            }
          }
          else
          {
            currGroupCode = null;
          }
        }
      }

      TemplateGroupFullName = templateGroupStr;

      InfoRecTitle = docDataModelVM.GetInfoRecReportTitle(dataService);
      PrimarySubjectName = "Names go here";

      // These writes go onto the object passed to RptSource below, so they must come before that
      // call to be visible to it. AccessDate above converts the same long with the flag true; here
      // the flag is false.
      docDataModelVM.SOURCE.IRAccessDate = DateTimeUtils.DateStringFromLong(docDataModelVM.ACCESSDATE, false);
      docDataModelVM.SOURCE.IRJurisdiction = docDataModelVM.PLACESUMMARY;
      // For obituary and news article templates, a news-topic record with a non-null VALUE
      // supplies the article title and the document's date parts. A null MONTH becomes 0. If
      // several such records exist, the last one wins.
      if (docDataModelVM.TEMPLATECODE == Constants.DOC_OBITUARY_TEMPLATECODE 
        || docDataModelVM.TEMPLATECODE == Constants.DOC_NEWSARTICLE_TEMPLATECODE)
      {
        foreach (var Crec in docDataModelVM.CommonContentRecs)
        {
          if (Crec.INFOTYPECODE == Constants.DOC_NEWSTOPIC_INFOTYPECODE && Crec.VALUE is not null)
          {
            docDataModelVM.SOURCE.DocArticleTitle = Crec.VALUE.ToString();
            docDataModelVM.SOURCE.DocYear = docDataModelVM.YEAR;
            docDataModelVM.SOURCE.DocMonth = docDataModelVM.MONTH ?? 0;
            docDataModelVM.SOURCE.DocDay = docDataModelVM.DAY;

          }
        }
      }
      Source = new RptSource(docDataModelVM.SOURCE, dataService, srcSvc);
    }

    /// <summary>
    /// Fills the record from a subject-document model. It carries RoleDesc and a parsed SortDate,
    /// and leaves CreatedDate and UpdatedDate null.
    /// </summary>
    public RptInformationRecord(SubjectDocDataModelVM docDataModelVM, IDataService dataService, ISourceService srcSvc)
    {
      InformationRecordID = docDataModelVM.DOCUMENTID ?? 0;
      Description = docDataModelVM.DESCRIPTION;
      PersonalFileID = docDataModelVM.ALTERNATEID;
      Year = docDataModelVM.YEAR;
      DocumentDate = docDataModelVM.DocumentDate;
      SortDate = 0; 
      // Keeps at most the first eight characters and parses them: "1865041200" is cut to
      // "18650412", which gives 18650412 and fits in an int. Non-numeric text leaves SortDate at
      // 0. The cut is written back to docDataModelVM.SORTDATE, so the caller's model changes too.
      if (!string.IsNullOrEmpty(docDataModelVM.SORTDATE))
      {
        if (docDataModelVM.SORTDATE.Length > 8)
        {
          docDataModelVM.SORTDATE = docDataModelVM.SORTDATE.Substring(0, 8);
        }

        if (int.TryParse(docDataModelVM.SORTDATE, out int sortDateParse))
        {
          SortDate = sortDateParse;
        }
      }

      // As in the doc-id constructor, Country alone is not coalesced, so it may be null. The join
      // below skips it in that case.
      EventType = docDataModelVM.EventType ?? string.Empty; 
      SubEventType = docDataModelVM.SubEventType ?? string.Empty;
      Country = docDataModelVM.Country;
      Admn1Div = docDataModelVM.AdminDiv1 ?? string.Empty;
      Admn2Div = docDataModelVM.AdminDiv2 ?? string.Empty;
      Admn3Div = docDataModelVM.AdminDiv3 ?? string.Empty;
      Admn4Div = docDataModelVM.AdminDiv4 ?? string.Empty;
      Admn5Div = docDataModelVM.AdminDiv5 ?? string.Empty;
      PlaceSummary = docDataModelVM.PLACESUMMARY;
      var adminStrList = new List<string>();
      adminStrList.Add(Country);
      adminStrList.Add(Admn1Div);
      adminStrList.Add(Admn2Div);
      adminStrList.Add(Admn3Div);
      adminStrList.Add(Admn4Div);
      adminStrList.Add(Admn5Div);
      var sb = new StringBuilder("");
      for (int i = 0; i <= 5; i++)
      {
        if (!String.IsNullOrEmpty(adminStrList[i]))
        {
          sb.Append(adminStrList[i]);
          sb.Append(", ");
        }
      }
      var summaryRevStr = sb.ToString();
      if (summaryRevStr.EndsWith(", "))
      {
        summaryRevStr = summaryRevStr.Remove(summaryRevStr.Length - 2, 2);
      }
      PlaceSummaryRev = summaryRevStr;

      UserField1 = string.Empty;
      UserField2 = string.Empty;
      Subject = docDataModelVM.SUBJECT;
      Informant = docDataModelVM.INFORMANT;
      Recipient = docDataModelVM.RECIPIENT;
      AccessDate = DateTimeUtils.DateStringFromLong(docDataModelVM.ACCESSDATE, true);
      UserRating = docDataModelVM.USERRATING ?? 0;
      Thumbnail = null;

      CreatedDate = null;
      UpdatedDate = null;
      CreatedBy = docDataModelVM.CreatedBy;
      UpdatedBy = docDataModelVM.UpdatedBy;

      TemplateType = docDataModelVM.TEMPLATETITLE;
      TemplateTypeShort = string.Empty;
      TemplateGroupFullName = string.Empty;

      RoleDesc = docDataModelVM.ROLEDESC;
      PrimarySubjectName = "Names go here";
      // As on the doc-id path, Source is a minimal RptSource with only the title, the label and
      // the repository name. It is not built through the source service.
      Source = new RptSource();
      Source.SourceTitle = docDataModelVM.SourceTitle;
      Source.SourceLabel = docDataModelVM.SourceLabel;
      Source.Repository = new RptRepository();
      Source.Repository.REPOSITORYNAME = docDataModelVM.RepositoryName;
    }

  }

}
