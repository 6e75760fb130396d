namespace Fenvalix.MainApp
{
    public enum EItemType
    {
        Drive,
        Folder,
        File
    }

    public enum ESubjectComparerTabs
    {
        Timeline,
        ParentalFamilies,
        ChildFamilies
    }

    /// <summary>
    /// Returns the long ID of a row object.
    /// </summary>
    public delegate long GetIDNumber(object data);

    /// <summary>
    /// Tells whether a row object matches the current search.
    /// </summary>
    public delegate bool MatchTest(object data);

    public enum LayoutChangedType
    {
        ColumnsCollection,
        FilerChanged,
        SortingChanged,
        ColumnGroupIndex,
        ColumnVisibleIndex,
        ColumnWidth,
        ColumnVisible,
        /// <summary>
        /// None means that no layout change applies.
        /// </summary>
        None
    }

    /// <summary>
    /// Ties a matched record's ID to its grid row index.
    /// </summary>
    public struct SearchMatchInfo
    {
        public long FenvalixID;
        public int RowIndex;
    }

    /// <summary>
    /// States of the update check, from checking through download to install, plus error and cancel
    /// outcomes.
    /// </summary>
    public enum UpdateStatusTypes
    {
        Undetermined,
        StartingCheck,
        UpToDate,
        NewReleaseAvailable,
        Downloading,
        ReadyToInstall,
        UpdateStarting,
        CheckingError,
        DownloadError,
        OperationCancelled
    }

    /// <summary>
    /// Position of each subject auto-fill list in the collection the data service returns
    /// (GetSubjectAutoFillLists); the same positions NewSubjectViewModel reads by number.
    /// </summary>
    public enum DropList
    {
        PersonSurname = 0,
        PersonGiven = 1,
        PersonPrefix = 2,
        PersonSuffix = 3,
        BusinessOwner = 4,
        BusinessType = 5,
        BuildingStreet = 6,
        BuildingFormerSt = 7,
        BuildingCountry = 8,
        Building1stOrder = 9,
        Building2ndOrder = 10,
        BuildingParish = 11,
        BuildingTownship = 12,
        BuildingLocality = 13,
        BuildingType = 14,
        ShipReg = 15,
        ShipType = 16,
        ArtifactMaker = 17,
        ArtifactOrigOwner = 18,
        ArtifactCurOwner = 19,
        ArtifactType = 20,
        ShipLine = 21,
        PersonSex = 22,
        BuildingOwner = 23
    }

    /// <summary>
    /// Info-type codes the merge wizard compares fields by: the document description, the source's
    /// bulk data and alternate ID (the database codes in Constants), and SP_ALTID, a marker the
    /// wizard itself gives the person's alternate-ID row (subject fields otherwise carry 0).
    /// </summary>
    public enum EInfoType : long
    {
        SP_ALTID = 1,
        D_DESCRIPTION = Fenvalix.Common.Constants.DOC_DESC_INFOTYPECODE,
        SS_BULKDATA = Fenvalix.Common.Constants.SOURCE_BULKCAPTURE_INFOTYPECODE,
        SS_ALTSRCID = Fenvalix.Common.Constants.SOURCE_ALTERNATEID_INFOTYPECODE
    }

    /// <summary>
    /// Subject types of form records beyond the five this program has (ESubjectType 1-16); no
    /// subject carries them, so the form code that derives a name for them finds none.
    /// </summary>
    public enum ESubjectTypes : long
    {
        CustomerSubject = 32,
        PolicyOtherInformationSubject = 64,
        PartySubject = 128,
        AddressSubject = 256
    }

    /// <summary>
    /// Key-field info types of the ESubjectTypes records.
    /// </summary>
    public enum EInfoTypes : long
    {
        CustomerId = 1,
        FileIdentifierCode = 2,
        PersonalId = 3,
        AddressIdentifierCount = 4
    }
}
