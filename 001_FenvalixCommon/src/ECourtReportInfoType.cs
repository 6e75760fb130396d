namespace Fenvalix.Common
{
    /// <summary>
    /// The info type codes of the source fields that CSource.LoadItemContent reads, by name. The
    /// large numbers are the codes the data service uses for the same source fields (source
    /// layout and source import). The codes of the other fields come from the template tables of
    /// the master database and are not in the first commit: their small numbers only keep the
    /// names distinct, so LoadItemContent matches no stored field for them.
    /// </summary>
    public enum ECourtReportInfoType : long
    {
        SourceID = 77796439747425673L,
        Source = 77446341275453667L,
        SourceLabel = 77446541792033949L,
        Creator = 77446710276827771L,
        PublisherSrc = 77446859820997381L,
        Year = 1,
        Edition = 2,
        Volume = 3,
        NumberOfVolumes = 4,
        ReprintYear = 5,
        Location = 6,
        FilingRef = 77446553633773434L,
        SourceCallNumber = 77447203235627144L,
        SourceURL = 208889786541007581L,
        BulkCapture = 77446893406756347L,
        SourceMPub = 7,
        SourceRollNum = 8,
        Cost = 9,
        DigitalFiles = 10,
        URL = 77446507955593618L,
        CDPublisherSrc = 11,
        CDCallNumber = 12,
        CDItemNumber = 13,
        PersonName = 14,
        ArticleTitle = 77446691887644885L,
        PublMonth = 15,
        PublDay = 16,
        ItemNumber = 17,
        FileNumber = 18,
        CollectionNumber = 19,
        FileCollectionName = 77446827613822494L,
        DownloadDate = 77446841385181009L,
        RepoAuthor = 20,
        Address = 21,
        CreditLine = 22,
        MediaType = 77447242398366979L,
        CDPublYear = 23,
        DataCollecTitle = 24,
        City = 25,
        State = 26,
        Country = 27,
        WebsiteOwner = 226269192341769017L,
        CertificateNumber = 28
    }

    /// <summary>
    /// The source template codes that CSource's title and citation rules single out, by name.
    /// As with ECourtReportInfoType, the real codes are not in the first commit; the numbers here
    /// only keep the names distinct.
    /// </summary>
    public enum ECourtReportTemplate : long
    {
        Article = 1,
        OtherCase = 2,
        CourtRule = 3,
        LegislatureRecord = 4,
        Legislation = 5,
        Server = 6,
        WebsitePage = 7,
        ConsumerProduct = 8
    }
}
