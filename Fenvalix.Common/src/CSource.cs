/*
 * Holds one source record as a flat set of properties that LoadItemContent fills one item per
 * call, keyed by a numeric info-type code, and then turns into display text. FinalizeTitle
 * rewrites SourceTitle from ArticleTitle, FileOrCollectionName and a styling mode.
 * FinalizePublicationInfo builds a citation string and stores it in tPublisher. Both pick their
 * format by comparing TemplateCode with ECourtReportTemplate values. FinalizeTitle relies on
 * IsPublished, which reads tPublisher among other fields, and FinalizePublicationInfo overwrites
 * tPublisher, so the order of the two finalize calls changes what that test sees. Clear has to run
 * between loads, because URL keeps its first non-empty value and both finalize methods rewrite
 * fields in place.
 */
using System;

namespace Fenvalix.Common
{
    public class CSource
    {
        /// <summary>
        /// Only the SourceID info item in LoadItemContent sets this, and it takes the value from
        /// the sourceID argument, not from fieldValue.
        /// </summary>
        public Int64 SourceID { get; set; }
        public Int64 ExternalID { get; set; }
        /// <summary>
        /// IsPublished, FinalizeTitle and FinalizePublicationInfo compare this with
        /// ECourtReportTemplate values to choose a branch. A code that matches no case leaves
        /// SourceTitle changed only by quote stripping, and it gives a citation built from the
        /// shared tail steps alone.
        /// </summary>
        public Int64 TemplateCode { get; set; }
        public Boolean UseStandard { get; set; }
        public String SourceTitle { get; set; }
        public String SourceLabel { get; set; }
        /// <summary>
        /// FinalizeTitle removes every double quote from this before it uses the value.
        /// </summary>
        public String ArticleTitle { get; set; }
        /// <summary>
        /// The constructor sets this. SourceName does not read it, because SourceName's parameter
        /// of the same name hides the property inside that method.
        /// </summary>
        public ESourceTitlingMode SourceTitlingMode { get; set; }
        public String DataCollectionTitle { get; set; }
        public Int64 IDST { get; set; }
        public Int64 IDAR { get; set; }
        public Int64 IDLR { get; set; }
        public String BulkCapture { get; set; }
        public String SrcNote { get; set; }
        public String SrcMPub { get; set; }
        public String SrcRollNum { get; set; }
        public String FilingRef { get; set; }
        public String SrcCallNum { get; set; }
        public Int32 AuthorID { get; set; }
        /// <summary>
        /// Filled from Creator items. For the Legislation template, FinalizeTitle fills it from
        /// repositoryName when it is empty and IDAR is above zero.
        /// </summary>
        public String tAuthor { get; set; }
        public String tRepository { get; set; }
        /// <summary>
        /// Serves as both input and output. It holds the publisher name from PublisherSrc items,
        /// which IsPublished and the Article citation read, and FinalizePublicationInfo then
        /// replaces it with the finished citation. A second FinalizePublicationInfo call would
        /// therefore read the earlier citation as the publisher.
        /// </summary>
        public String tPublisher { get; set; }
        public String Year { get; set; }
        public String EditionNumber { get; set; }
        public String VolumeNumber { get; set; }
        public String NumberOfVolumes { get; set; }
        public String ReprintYear { get; set; }
        public String Cost { get; set; }
        public String DigitalFile { get; set; }
        /// <summary>
        /// The SourceURL and URL info items both write here, and the first non-empty value wins.
        /// Clear resets it to "" so that the next load can set it again.
        /// </summary>
        public String URL { get; set; }
        /// <summary>
        /// Text date that the DownloadDate info item produces through
        /// DateTimeUtils.DateStringFromLong. That item writes this string and leaves the
        /// DownloadDate property unchanged.
        /// </summary>
        public String AccessDate { get; set; }
        public String PersonName { get; set; }
        public String CertificateNumber { get; set; }
        public String Location { get; set; }
        public String SourceLocation { get; set; }
        public Int32 CDPublisherID { get; set; }
        public String CDPublisher { get; set; }
        public String CDCallNumber { get; set; }
        public String CDItemNumber { get; set; }
        /// <summary>
        /// Zero means no month. Any value above zero makes IsPublished true and is looked up as a
        /// month name in the OtherCase and CourtRule citations.
        /// </summary>
        public Int32 PublMonth { get; set; }
        public String PublDay { get; set; }
        public String ItemNumber { get; set; }
        public String FileNumber { get; set; }
        public String CollectionNumber { get; set; }
        public String FileOrCollectionName { get; set; }
        public DateTime DownloadDate { get; set; }
        public Int32 CityID { get; set; }
        public String City { get; set; }
        public Int32 StateID { get; set; }
        public String State { get; set; }
        public Int32 CountryID { get; set; }
        public String Country { get; set; }
        public Int32 PublisherID { get; set; }
        public String Publisher { get; set; }
        public String FileType { get; set; }
        public Byte[] Thumbnail { get; set; }
        public DateTime UpdateDate { get; set; }
        public String UpdatedBy { get; set; }
        public String CreditLine { get; set; }
        public Int32 ItemTypeID { get; set; }
        public String ItemType { get; set; }
        public Int32 MediaTypeID { get; set; }
        public String MediaType { get; set; }
        public String CDPublYear { get; set; }
        public String SrcText { get; set; }
        public String SrcType { get; set; }
        public String WebsiteOwner { get; set; }
        public String Jurisdiction { get; set; }

        /// <summary>
        /// The titling mode is stored before Clear runs. Clear does not touch SourceTitlingMode, so
        /// the stored value survives the reset.
        /// </summary>
        public CSource(ESourceTitlingMode srcTitlingMode = ESourceTitlingMode.SourceLabel)
        {
            this.SourceTitlingMode = srcTitlingMode;

            this.Clear();
        }

        /// <summary>
        /// Resets the record so it can be loaded again. SourceID -1 means no source has been loaded
        /// yet. Some fields are not reset, among them tRepository, Publisher,
        /// CDPublisher, WebsiteOwner, Jurisdiction, SrcType and UseStandard. Values from a previous
        /// load can carry over in those.
        /// </summary>
        public void Clear()
        {
            this.SourceID = -1;

            this.ExternalID = 0;
            this.SourceTitle = "";
            this.DataCollectionTitle = "";
            this.TemplateCode = 0;
            this.Year = "";
            this.EditionNumber = "";
            this.VolumeNumber = "";
            this.NumberOfVolumes = "";
            this.ReprintYear = "";
            this.Cost = "";
            this.DigitalFile = "";
            this.URL = "";
            this.SourceLabel = "";
            this.SourceLocation = "";
            this.CDPublisherID = 0;
            this.CDPublisher = "";
            this.CDCallNumber = "";
            this.CDItemNumber = "";
            this.CDPublYear = "";
            this.PersonName = "";
            this.CertificateNumber = "";
            this.Location = "";
            this.ArticleTitle = "";
            this.AuthorID = 0;
            this.tAuthor = "";
            this.tPublisher = "";
            this.PublMonth = 0;
            this.PublDay = "";
            this.ItemNumber = "";
            this.FileNumber = "";
            this.CollectionNumber = "";
            this.FileOrCollectionName = "";
            this.DownloadDate = new DateTime();
            this.CityID = 0;
            this.City = "";
            this.StateID = 0;
            this.State = "";
            this.CountryID = 0;
            this.Country = "";
            this.PublisherID = 0;
            this.FileType = "";
            this.Thumbnail = null;
            this.UpdateDate = new DateTime();
            this.UpdatedBy = "";
            this.BulkCapture = "";
            this.SrcNote = "";
            this.SrcMPub = "";
            this.SrcRollNum = "";
            this.IDST = 0;
            this.IDAR = 0;
            this.IDLR = 0;
            FilingRef = "";
            SrcCallNum = "";
            CreditLine = "";
            ItemTypeID = 0;
            ItemType = "";
            MediaTypeID = 0;
            MediaType = "";
            this.SrcText = "";
            this.AccessDate = "";
        }

        /// <summary>
        /// Returns one of the two title fields and falls back to the other when the preferred one
        /// is null or empty. For example, with SourceLabel "" and SourceTitle "Parish Book", the
        /// SourceLabel mode returns "Parish Book". Any mode other than these two returns "". The
        /// default argument is SourceLabel whatever mode the instance was built with.
        /// </summary>
        public string SourceName(ESourceTitlingMode SourceTitlingMode = ESourceTitlingMode.SourceLabel)
        {
            switch (SourceTitlingMode)
            {
                case ESourceTitlingMode.SourceTitle:
                    if (!string.IsNullOrEmpty(SourceTitle))
                    {
                        return SourceTitle;
                    }

                    return SourceLabel;
                case ESourceTitlingMode.SourceLabel:
                    if (!string.IsNullOrEmpty(SourceLabel))
                    {
                        return SourceLabel;
                    }
                    else
                    {
                        return SourceTitle;
                    }

                default:
                    return "";
            }
        }

        #region "Info Item Content Loader"

        /// <summary>
        /// Copies one value into the field matched by infoTypeCode. A code that matches no case is
        /// ignored, so loading a record means one call per item after Clear. Most cases read
        /// fieldValue. Name-like items such as Creator, PublisherSrc, City, State, Country,
        /// RepoAuthor and Address read fieldValueString. A null input becomes "".
        /// </summary>
        public void LoadItemContent(long sourceID, long infoTypeCode, long? accessDate, string fieldValue, string fieldValueString)
        {
            switch (infoTypeCode)
            {
                case (long)ECourtReportInfoType.SourceID:
                    SourceID = sourceID;
                    break;
                case (long)ECourtReportInfoType.Source:
                    SourceTitle = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.SourceLabel:
                    SourceLabel = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.Creator:
                    tAuthor = fieldValueString ?? "";
                    break;
                // A publisher item fills both tPublisher and Publisher. Clear resets tPublisher
                // but not Publisher.
                case (long)ECourtReportInfoType.PublisherSrc:
                    tPublisher = fieldValueString ?? "";
                    Publisher = fieldValueString ?? "";
                    break;
                case (long)ECourtReportInfoType.Year:
                    Year = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.Edition:
                    EditionNumber = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.Volume:
                    VolumeNumber = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.NumberOfVolumes:
                    NumberOfVolumes = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.ReprintYear:
                    ReprintYear = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.Location:
                    SourceLocation = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.FilingRef:
                    FilingRef = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.SourceCallNumber:
                    SrcCallNum = fieldValue ?? "";
                    break;
                // This case and the URL case below both write URL, but only while it is still
                // empty. The first non-empty value wins, whichever item arrives first.
                case (long)ECourtReportInfoType.SourceURL:
                    if (string.IsNullOrEmpty(URL))
                    {
                        URL = fieldValue ?? "";
                    }
                    break;
                case (long)ECourtReportInfoType.BulkCapture:
                    BulkCapture = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.SourceMPub:
                    SrcMPub = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.SourceRollNum:
                    SrcRollNum = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.Cost:
                    Cost = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.DigitalFiles:
                    DigitalFile = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.URL:
                    if (string.IsNullOrEmpty(URL))
                    {
                        URL = fieldValue ?? "";
                    }
                    break;
                case (long)ECourtReportInfoType.CDPublisherSrc:
                    CDPublisher = fieldValueString ?? "";
                    break;
                case (long)ECourtReportInfoType.CDCallNumber:
                    CDCallNumber = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.CDItemNumber:
                    CDItemNumber = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.PersonName:
                    PersonName = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.ArticleTitle:
                    ArticleTitle = fieldValue ?? "";
                    break;
                // A null or non-numeric value fails TryParse and stores 0, which every later check
                // treats as no month. For example, "11" stores 11 and "Nov" stores 0.
                case (long)ECourtReportInfoType.PublMonth:
                    int month;
                    if (int.TryParse(fieldValue, out month))
                    {
                        PublMonth = month;
                    }
                    else
                    {
                        PublMonth = 0;
                    }
                    break;
                case (long)ECourtReportInfoType.PublDay:
                    PublDay = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.ItemNumber:
                    ItemNumber = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.FileNumber:
                    FileNumber = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.CollectionNumber:
                    CollectionNumber = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.FileCollectionName:
                    FileOrCollectionName = fieldValue ?? "";
                    break;
                // This case uses the accessDate argument and ignores both field value strings.
                case (long)ECourtReportInfoType.DownloadDate:
                    AccessDate = DateTimeUtils.DateStringFromLong(accessDate, false);
                    break;
                case (long)ECourtReportInfoType.RepoAuthor:
                    tRepository = fieldValueString ?? "";
                    break;
                case (long)ECourtReportInfoType.Address:
                    Location = fieldValueString ?? "";
                    break;
                case (long)ECourtReportInfoType.CreditLine:
                    CreditLine = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.MediaType:
                    MediaType = fieldValueString ?? "";
                    break;
                case (long)ECourtReportInfoType.CDPublYear:
                    CDPublYear = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.DataCollecTitle:
                    DataCollectionTitle = fieldValue ?? "";
                    break;
                case (long)ECourtReportInfoType.City:
                    City = fieldValueString ?? "";
                    break;
                case (long)ECourtReportInfoType.State:
                    State = fieldValueString ?? "";
                    break;
                case (long)ECourtReportInfoType.Country:
                    Country = fieldValueString ?? "";
                    break;
                case (long)ECourtReportInfoType.WebsiteOwner:
                    WebsiteOwner = fieldValueString ?? "";
                    break;
                case (long)ECourtReportInfoType.CertificateNumber:
                    CertificateNumber = fieldValueString ?? "";
                    break;
            }
        }
        #endregion "Info Item Content Loader"

        /// <summary>
        /// Starts from false and ORs in the presence of each publication detail, so any one
        /// non-empty field or positive ID makes the result true. For example, a record with only
        /// City "Leeds" counts as published, while one with only a Year counts only under the four
        /// templates below. FinalizeTitle uses the result to decide on italics.
        /// </summary>
        private bool IsPublished()
        {
            bool isPublished = false;
            isPublished |= !string.IsNullOrEmpty(SrcMPub);
            isPublished |= !string.IsNullOrEmpty(SrcRollNum);
            isPublished |= (CDPublisherID > 0 || !string.IsNullOrEmpty(CDPublisher));
            isPublished |= !string.IsNullOrEmpty(CDPublYear);
            isPublished |= !string.IsNullOrEmpty(AccessDate);
            isPublished |= !string.IsNullOrEmpty(URL);
            isPublished |= (!string.IsNullOrEmpty(tPublisher) || PublisherID > 0);

            //added LOCATION as in the SCT this was treating the report as "unpublished" and italicizing the title
            isPublished |= (!string.IsNullOrEmpty(Location));

            //added CITY STATE and COUNTY as in the SCT this was treating the report as "unpublished" and italicizing the title
            isPublished |= (!string.IsNullOrEmpty(City) || CityID > 0);
            isPublished |= (!string.IsNullOrEmpty(State) || StateID > 0);
            isPublished |= (!string.IsNullOrEmpty(Country) || CountryID > 0);

            isPublished |= PublMonth > 0;

            // A bare Year makes the record published only under these four templates. For the
            // others, Year alone leaves the result false.
            if ((TemplateCode == (long)ECourtReportTemplate.Article)
                || (TemplateCode == (long)ECourtReportTemplate.OtherCase)
                || (TemplateCode == (long)ECourtReportTemplate.CourtRule)
                || (TemplateCode == (long)ECourtReportTemplate.LegislatureRecord))
            {
                isPublished |= !string.IsNullOrEmpty(this.Year);
            }

            return isPublished;
        }

        /// <summary>
        /// Rewrites SourceTitle in place for the template in TemplateCode and the styling mode.
        /// Calling it twice would wrap or prefix the title again. Only Html mode adds markup. The
        /// PlainText and RichText outputs differ only in the quotes that OtherCase PlainText adds.
        /// </summary>
        public void FinalizeTitle(string repositoryName, ESourceStylingMode stylingMode = ESourceStylingMode.PlainText)
        {
            // Quotes are stripped first because the OtherCase and CourtRule formats add their own
            // quotes around ArticleTitle.
            if (this.ArticleTitle.Contains("\""))
            {
                this.ArticleTitle = this.ArticleTitle.Replace("\"", "");
            }

            switch (TemplateCode)
            {
                case (long)ECourtReportTemplate.Legislation:
                    if (IsPublished())
                    {
                        switch (stylingMode)
                        {
                            case ESourceStylingMode.Html:
                                SourceTitle = string.Concat("<i>", this.SourceTitle, "</i>");
                                break;
                            default:
                                break;
                        }
                    }

                    // Fills an empty author from repositoryName only when IDAR is above zero. If
                    // repositoryName is null or empty, tAuthor is set to "" instead.
                    if (IDAR > 0 && string.IsNullOrEmpty(this.tAuthor))
                    {
                        if (!string.IsNullOrEmpty(repositoryName))
                        {
                            this.tAuthor = repositoryName;
                        }
                        else
                        {
                            this.tAuthor = "";
                        }
                    }
                    break;
                case (long)ECourtReportTemplate.Server:
                case (long)ECourtReportTemplate.WebsitePage:
                case (long)ECourtReportTemplate.ConsumerProduct:
                    if (IsPublished())
                    {
                        switch (stylingMode)
                        {
                            case ESourceStylingMode.Html:
                                SourceTitle = string.Concat("<i>", this.SourceTitle, "</i>");
                                break;
                            case ESourceStylingMode.PlainText:
                            case ESourceStylingMode.RichText:
                            default:
                                break;
                        }
                    }
                    break;
                // With an empty ArticleTitle, SourceTitle is left as loaded. For ArticleTitle
                // "Rule 5" and SourceTitle "State Reports", PlainText gives "\"Rule 5\", State
                // Reports" and RichText gives "Rule 5, State Reports".
                case (long)ECourtReportTemplate.OtherCase:
                    if (string.IsNullOrEmpty(this.ArticleTitle))
                    {
                        break;
                    }

                    switch (stylingMode)
                    {
                        case ESourceStylingMode.PlainText:
                            SourceTitle = string.Format("\"{0}\", {1}", this.ArticleTitle, this.SourceTitle);
                            break;
                        case ESourceStylingMode.Html:
                            // When the record is published and the title is not yet italicized,
                            // Html gives "\"Rule 5,\" <i>State Reports</i>". If the title already
                            // contains "</i>", the quotes are dropped too and the plain comma form
                            // is used.
                            if (IsPublished() && !this.SourceTitle.Contains("</i>"))
                            {
                                this.SourceTitle = string.Format("\"{0},\" <i>{1}</i>", this.ArticleTitle, this.SourceTitle);
                            }
                            else
                            {
                                this.SourceTitle = string.Format("{0}, {1}", this.ArticleTitle, this.SourceTitle);
                            }
                            break;
                        case ESourceStylingMode.RichText:
                            SourceTitle = string.Format("{0}, {1}", this.ArticleTitle, this.SourceTitle);
                            break;
                        default:
                            SourceTitle = string.Format("{0}, {1}", this.ArticleTitle, this.SourceTitle);
                            break;
                    }
                    break;
                case (long)ECourtReportTemplate.CourtRule:
                    if (string.IsNullOrEmpty(this.ArticleTitle))
                    {
                        break;
                    }

                    switch (stylingMode)
                    {
                        case ESourceStylingMode.PlainText:
                            this.SourceTitle = string.Format("{0}, {1}", this.ArticleTitle, this.SourceTitle);
                            break;
                        case ESourceStylingMode.Html:
                            // Unlike OtherCase, a published title that already contains "</i>"
                            // keeps the quoted article part and is not wrapped again. An
                            // unpublished record gets the plain "Rule 5, State Reports" form.
                            if (IsPublished())
                            {
                                if (!this.SourceTitle.Contains("</i>"))
                                {
                                    this.SourceTitle = string.Format("\"{0},\" <i>{1}</i>", this.ArticleTitle, this.SourceTitle);
                                }
                                else
                                {
                                    this.SourceTitle = string.Format("\"{0},\" {1}", this.ArticleTitle, this.SourceTitle);
                                }
                            }
                            else
                            {
                                this.SourceTitle = string.Format("{0}, {1}", this.ArticleTitle, this.SourceTitle);
                            }
                            break;
                        case ESourceStylingMode.RichText:
                            this.SourceTitle = string.Format("{0}, {1}", this.ArticleTitle, this.SourceTitle);
                            break;
                        default:
                            this.SourceTitle = string.Format("{0}, {1}", this.ArticleTitle, this.SourceTitle);
                            break;
                    }
                    break;
                // Builds the title from scratch. ArticleTitle is used if present, otherwise
                // FileOrCollectionName, followed by SourceTitle. For ArticleTitle "Act 9" and
                // SourceTitle "Journal" in Html, the result is "\"Act 9\", <i>Journal</i>, ".
                // SourceTitle is italicized here without calling IsPublished. With all three
                // fields empty, SourceTitle becomes "".
                case (long)ECourtReportTemplate.LegislatureRecord:
                    var sb = new System.Text.StringBuilder();
                    bool hasTitlePart = false;

                    if (!string.IsNullOrEmpty(ArticleTitle))
                    {
                        switch (stylingMode)
                        {
                            case ESourceStylingMode.PlainText:
                                sb.Append(ArticleTitle);
                                break;
                            case ESourceStylingMode.Html:
                                sb.Append(string.Concat("\"", ArticleTitle, "\""));
                                break;
                            case ESourceStylingMode.RichText:
                                sb.Append(ArticleTitle);
                                break;
                            default:
                                sb.Append(ArticleTitle);
                                break;
                        }

                        hasTitlePart = true;
                    }
                    else if (!string.IsNullOrEmpty(FileOrCollectionName))
                    {
                        switch (stylingMode)
                        {
                            case ESourceStylingMode.PlainText:
                                sb.Append(FileOrCollectionName);
                                break;
                            case ESourceStylingMode.Html:
                                sb.Append(string.Concat("\"", FileOrCollectionName, "\""));
                                break;
                            case ESourceStylingMode.RichText:
                                sb.Append(FileOrCollectionName);
                                break;
                            default:
                                sb.Append(FileOrCollectionName);
                                break;
                        }

                        hasTitlePart = true;
                    }

                    // Each styling mode appends the same ", " after the title part. When
                    // SourceTitle is present, it is followed by a further ", ", so the result ends
                    // in ", ". With a title part and an empty SourceTitle, the result is "Act 9,
                    // ".
                    if (hasTitlePart)
                    {
                        switch (stylingMode)
                        {
                            case ESourceStylingMode.PlainText:
                                sb.Append(", ");
                                break;
                            case ESourceStylingMode.Html:
                                sb.Append(", ");
                                break;
                            case ESourceStylingMode.RichText:
                                sb.Append(", ");
                                break;
                            default:
                                sb.Append(", ");
                                break;
                        }

                        if (!string.IsNullOrEmpty(SourceTitle))
                        {
                            switch (stylingMode)
                            {
                                case ESourceStylingMode.PlainText:
                                    sb.Append(SourceTitle);
                                    break;
                                case ESourceStylingMode.Html:
                                    sb.Append(string.Format("<i>{0}</i>", SourceTitle));
                                    break;
                                case ESourceStylingMode.RichText:
                                    sb.Append(SourceTitle);
                                    break;
                                default:
                                    sb.Append(SourceTitle);
                                    break;
                            }
                            sb.Append(", ");
                        }
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(SourceTitle))
                        {
                            switch (stylingMode)
                            {
                                case ESourceStylingMode.PlainText:
                                    sb.Append(SourceTitle);
                                    break;
                                case ESourceStylingMode.Html:
                                    sb.Append(string.Format("<i>{0}</i>", SourceTitle));
                                    break;
                                case ESourceStylingMode.RichText:
                                    sb.Append(SourceTitle);
                                    break;
                                default:
                                    sb.Append(SourceTitle);
                                    break;
                            }
                            sb.Append(", ");
                        }
                    }
                    SourceTitle = sb.ToString();
                    break;
            }
        }

        /// <summary>
        /// Builds the citation in FullCitation in two steps. First, a template-specific opening
        /// part is built. Then shared steps add MediaType, film publication numbers, place and
        /// publisher, URL, call and item numbers and a credit line. After each addition, string
        /// replacements remove the separators left by empty pieces. The result is trimmed and
        /// stored in tPublisher, which the Article branch also reads as its publisher input.
        /// </summary>
        public void FinalizePublicationInfo()
        {
            string FullCitation = "";
            // MediaType is later appended after a "; " separator. The LegislatureRecord branch
            // clears this local so that no media type is added for that template.
            string Title = this.MediaType;
            string PubC = this.CDPublisher;
            string pCity = this.City;
            string pState = this.State;
            string pCountry = this.Country;
            string pubInfo = "";
            string SrcPb = "";
            string pubLoc = "";

            switch (this.TemplateCode)
            {
                // For Edition "2", Volume "3", NumberOfVolumes "5" and ReprintYear "1990", with
                // Location "London", tPublisher "Pub" and Year "1850", this gives "Edition 2, vol.
                // 3 of 5 (1990; reprint, (London: Pub, 1850)) ".
                case (long)ECourtReportTemplate.Article:
                    string repoPart = "";

                    if (!string.IsNullOrEmpty(EditionNumber))
                    {
                        FullCitation = string.Format("Edition {0}", EditionNumber);
                    }

                    if (!string.IsNullOrEmpty(VolumeNumber) && !string.IsNullOrEmpty(NumberOfVolumes))
                    {
                        if (FullCitation.Length > 0)
                        {
                            FullCitation = string.Format("{0}, vol. {1} of {2} ", FullCitation, VolumeNumber, NumberOfVolumes);
                        }
                        else
                        {
                            FullCitation = string.Format("vol. {0} of {1} ", VolumeNumber, NumberOfVolumes);
                        }
                    }
                    else if (!string.IsNullOrEmpty(VolumeNumber))
                    {
                        if (FullCitation.Length > 0)
                        {
                            FullCitation = string.Format("{0}, vol. {1} ", FullCitation, VolumeNumber);
                        }
                        else
                        {
                            FullCitation = string.Format("vol. {0} ", VolumeNumber);
                        }
                    }
                    else if (!string.IsNullOrEmpty(NumberOfVolumes))
                    {
                        if (FullCitation.Length > 0)
                        {
                            FullCitation = string.Format("{0}, {1} volumes ", FullCitation, NumberOfVolumes);
                        }
                        else
                        {
                            FullCitation = string.Format("{0} volumes ", NumberOfVolumes);
                        }
                    }

                    if (this.ReprintYear.Length > 0)
                    {
                        repoPart = string.Format("{0}; reprint, ", this.ReprintYear);
                    }

                    // The bracketed place is added when either Location or tPublisher is set.
                    // Empty pieces leave patterns such as "(London: , 1850)", which the
                    // replacements below remove. "(: " and ", )" are removed by the final cleanup.
                    if ((!string.IsNullOrEmpty(this.Location)) || (!string.IsNullOrEmpty(this.tPublisher)))
                    {
                        repoPart = string.Format("{0}({1}: {2}, {3})", repoPart, this.Location, this.tPublisher, this.Year);
                    }

                    // With tPublisher empty, ": , " turns "(London: , 1850)" into "(London:
                    // 1850)". Because the whole of repoPart is bracketed again, the result stays
                    // nested.
                    repoPart = repoPart.Replace(", : ", ", ");
                    repoPart = repoPart.Replace(": , ", ": ");
                    repoPart = repoPart.Replace(", , ", ", ");

                    if (repoPart.Length > 0)
                    {
                        FullCitation = string.Format("{0}({1}) ", FullCitation, repoPart);
                    }
                    break;
                // A CertificateNumber of "12" gives "no. 12". Adding PersonName "A. Clerk" gives
                // "no. 12, A. Clerk ", and the trailing space is removed by the Trim below. A name
                // on its own is used as it is.
                case (long)ECourtReportTemplate.Legislation:
                    if (!string.IsNullOrEmpty(this.CertificateNumber))
                        FullCitation = "no. " + this.CertificateNumber;

                    if (!string.IsNullOrEmpty(this.PersonName))
                    {
                        if (!string.IsNullOrEmpty(FullCitation))
                            FullCitation = FullCitation + ", " + this.PersonName + " ";
                        else
                            FullCitation = this.PersonName;
                    }
                    break;
                // Starts from FileOrCollectionName and appends labelled numbers. For example, "Box
                // 4" with ItemNumber "7" and FileNumber "2" gives "Box 4, item: 7, file: 2".
                case (long)ECourtReportTemplate.Server:
                case (long)ECourtReportTemplate.WebsitePage:
                case (long)ECourtReportTemplate.ConsumerProduct:
                    FullCitation = this.FileOrCollectionName;
                    if (this.ItemNumber.Length > 0)
                        FullCitation = FullCitation + ", item: " + this.ItemNumber;
                    if (this.FileNumber.Length > 0)
                        FullCitation = FullCitation + ", file: " + this.FileNumber;

                    if (this.CollectionNumber.Length > 0)
                        FullCitation = FullCitation + ", collection: " + this.CollectionNumber;
                    break;
                // Volume "12", month 3 and Year "1901" give "volume 12, (<month name>, 1901) ",
                // using the English month name from ClzDateResources. With neither month nor year,
                // the "()" is removed, and after Trim the result is "volume 12,".
                case (long)ECourtReportTemplate.OtherCase:
                    if (this.VolumeNumber.Length > 0)
                        FullCitation = "volume " + this.VolumeNumber + ", ";

                    string mDate = "";
                    if (this.PublMonth > 0)
                        mDate = ClzDateResources.GetMonthName(this.PublMonth, EDateLanguage.dlEnglish);
                    if (this.Year.Length > 0)
                        mDate = mDate.Length > 0 ? mDate + ", " + this.Year : this.Year;
                    FullCitation = FullCitation + "(" + mDate + ") ";
                    FullCitation = FullCitation.Replace("(, ", "(");
                    FullCitation = FullCitation.Replace("()", "");
                    break;
                // The date is written day first. For example, PublDay "4", a month and Year "1901"
                // give "4 <month name>, 1901". After the volume and date are joined, Trim removes
                // edge spaces before the place part is added.
                case (long)ECourtReportTemplate.CourtRule:
                    if (this.VolumeNumber.Length > 0)
                        FullCitation = "volume " + this.VolumeNumber + ", ";

                    string published = "";
                    if (this.PublDay.Length > 0)
                        published = this.PublDay + " ";
                    if (this.PublMonth > 0)
                        published = published + ClzDateResources.GetMonthName(this.PublMonth, EDateLanguage.dlEnglish);
                    if (this.Year.Length > 0)
                        published = published.Length > 0 ? published + ", " + this.Year : this.Year;
                    FullCitation = (FullCitation + published + " ").Trim();

                    string repoLoc = "";
                    string loc = this.Location;
                    string pub = "";
                    // pub stays "" here, so repoLoc is Location when it is set and "" otherwise.
                    // For example, Location "Leeds" adds "(Leeds) ".
                    repoLoc = loc.Length <= 0 ? pub : (pub.Length > 0 ? loc + ": " + pub : loc);

                    if (repoLoc.Length > 0)
                    {
                        FullCitation = FullCitation + "(" + repoLoc + ") ";
                    }
                    break;
                // Only the collection name is used, and only when there is no ArticleTitle.
                // FinalizeTitle uses the collection name in the title in that same case.
                case (long)ECourtReportTemplate.LegislatureRecord:
                    FullCitation = "";
                    Title = "";
                    if (string.IsNullOrEmpty(ArticleTitle) && !string.IsNullOrEmpty(FileOrCollectionName))
                    {
                        FullCitation = FullCitation + FileOrCollectionName;
                    }
                    break;
            }

            // The "; " separator goes in only when a template part exists. As a result, a lone
            // MediaType such as "Microfilm" is not preceded by a separator.
            FullCitation = FullCitation.Trim();

            if (!string.IsNullOrEmpty(FullCitation))
            {
                FullCitation = FullCitation + "; ";
            }

            if (!string.IsNullOrEmpty(Title))
            {
                FullCitation = FullCitation + Title;
            }

            string url = URL;

            // Removes only one trailing slash, and only from the local copy. The URL property
            // keeps its value.
            if (!string.IsNullOrEmpty(url) && url.EndsWith("/"))
            {
                url = url.Substring(0, url.Length - 1);
            }

            // SrcMPub "M5" and SrcRollNum "4" give ", M5 roll/part 4". With SrcMPub empty, SrcPb
            // is " roll/part 4", which gives ",  roll/part 4" with two spaces that the cleanup
            // below reduces to one.
            if (this.SrcMPub.Length > 0)
                SrcPb = this.SrcMPub;
            if (this.SrcRollNum.Length > 0)
                SrcPb = SrcPb + " roll/part " + this.SrcRollNum;
            if (SrcPb.Length > 0)
                FullCitation = FullCitation + ", " + SrcPb;

            // Each present part adds a trailing ", " except Country. For example, City "Leeds" and
            // State "York" with no country give "Leeds, York, ", and the trailing comma is removed
            // just below.
            if (pCity.Length > 0)
                pubLoc = pCity + ", ";
            if (pState.Length > 0)
                pubLoc = pubLoc + pState + ", ";
            if (pCountry.Length > 0)
                pubLoc = pubLoc + pCountry;
            //fix for stray commas
            if (pubLoc.EndsWith(", "))
                pubLoc = pubLoc.Substring(0, pubLoc.Length - 2);
            // pubInfo is always at least "(: , )", so the length test below is always true. When
            // place, CDPublisher and year are all empty, the cleanup later turns "(: , )" into "(,
            // )", then into "()", and then removes it.
            pubInfo = "(" + pubLoc + ": " + PubC + ", " + this.CDPublYear + ")";
            // The comparison ignores case. When CDPublisher is empty, Contains("") is true, so
            // pubInfo is always dropped. It is also dropped when the publisher name already
            // appears in the citation.
            if (FullCitation.ToUpper().Contains(PubC.ToUpper()))
                pubInfo = string.Empty;

            if (pubInfo.Length > 0 && (this.TemplateCode != (long)ECourtReportTemplate.LegislatureRecord))
            {
                FullCitation = FullCitation + " " + pubInfo;
            }

            // The accessed text is added only together with a URL. An AccessDate without a URL
            // adds nothing.
            if (!string.IsNullOrEmpty(url) && !string.IsNullOrEmpty(this.AccessDate))
            {
                FullCitation = (FullCitation + " (" + url + " : accessed " + this.AccessDate + ")").Trim();
            }
            else if (!string.IsNullOrEmpty(url))
            {
                FullCitation = (FullCitation + " (" + url + ")").Trim();
            }

            // This order is needed. "(: " becomes "(" first, so that ", )" can become ")" and the
            // "()" left behind can be removed. Running these as separate passes also joins double
            // spaces from empty pieces.
            FullCitation = FullCitation.Replace("(: ", "(");
            FullCitation = FullCitation.Replace("  ", " ");
            FullCitation = FullCitation.Replace(", )", ")");
            FullCitation = FullCitation.Replace("()", "");
            FullCitation = FullCitation.Replace("(,", "(");

            // Call and item numbers are appended after the cleanup, so the replacements never
            // touch them.
            if (this.CDCallNumber.Length > 0)
            {
                FullCitation = FullCitation + ", call number " + this.CDCallNumber;
            }

            if (this.CDItemNumber.Length > 0)
            {
                FullCitation = FullCitation + ", item number " + this.CDItemNumber;
            }

            if (this.CreditLine.Length > 0)
            {
                // The two spaces before "citing" are kept because the double-space replacement has
                // already run.
                FullCitation = string.Format("{0}.  citing {1}", FullCitation, this.CreditLine);
            }

            // The finished citation replaces the publisher name that IsPublished and the Article
            // branch read. Running FinalizeTitle after this method therefore sees a non-empty
            // tPublisher whenever the citation is not empty.
            tPublisher = FullCitation.Trim();
        }

    }
}
