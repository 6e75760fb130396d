namespace Fenvalix.Common
{
    /// <summary>
    /// The info type codes of the source fields that CSource.LoadItemContent reads, by name: the
    /// SOURCE_ codes of Constants (the city, state and country are its PLACE_INFOTYPE_ codes), as
    /// the master database's INFORMATIONTYPE rows hold them. No code names a certificate number:
    /// its small number only keeps the name distinct, so LoadItemContent matches no stored field
    /// for it.
    /// </summary>
    public enum ECourtReportInfoType : long
    {
        SourceID = 77796439747425673L,
        Source = 77446341275453667L,
        SourceLabel = 77446541792033949L,
        Creator = 77446710276827771L,
        PublisherSrc = 77446859820997381L,
        Year = 77446364636571272L,
        Edition = 77446405108890012L,
        Volume = 77446416543343937L,
        NumberOfVolumes = 77446432680513854L,
        ReprintYear = 77446462371436261L,
        Location = 77446650223358771L,
        FilingRef = 77446553633773434L,
        SourceCallNumber = 77447203235627144L,
        SourceURL = 208889786541007581L,
        BulkCapture = 77446893406756347L,
        SourceMPub = 77446963284137059L,
        SourceRollNum = 77446973196213217L,
        Cost = 77446476026236262L,
        DigitalFiles = 77446487242548413L,
        URL = 77446507955593618L,
        CDPublisherSrc = 77446568764480099L,
        CDCallNumber = 77446598220656292L,
        CDItemNumber = 77446615401836485L,
        PersonName = 77446625087895816L,
        ArticleTitle = 77446691887644885L,
        PublMonth = 77446734493499162L,
        PublDay = 77446772493557780L,
        ItemNumber = 77446785656728392L,
        FileNumber = 77446805511390755L,
        CollectionNumber = 77446817097325794L,
        FileCollectionName = 77446827613822494L,
        DownloadDate = 77446841385181009L,
        RepoAuthor = 77447014846768789L,
        Address = 77447168884000305L,
        CreditLine = 77447211444147785L,
        MediaType = 77447242398366979L,
        CDPublYear = 77447258426737022L,
        DataCollecTitle = 111005900018016949L,
        City = 50922524714645677L,
        State = 50922524713302401L,
        Country = 50922524710717917L,
        WebsiteOwner = 226269192341769017L,
        CertificateNumber = 28
    }

    /// <summary>
    /// The source template codes that CSource's title and citation rules single out, by name. The
    /// website page is Constants.SOURCE_TEMPLATE_WEBSITE; no code names the others, so their
    /// numbers only keep the names distinct.
    /// </summary>
    public enum ECourtReportTemplate : long
    {
        Article = 1,
        OtherCase = 2,
        CourtRule = 3,
        LegislatureRecord = 4,
        Legislation = 5,
        Server = 6,
        WebsitePage = 77765383651985061L,
        ConsumerProduct = 8
    }
}
