/*
 * Builds the tree-grid rows that show one source or one repository for export, and turns edited
 * rows back into CSource, CRepository and MediaRecModel objects. GetSourceItems and
 * GetRepositoryItems first store the record and the external data access in fields and reset the
 * shared row counter. They then call the Build*Item helpers, which read those fields for TargetID
 * and ExternalDataAccess, and clear the fields before returning. Each row carries an
 * ExportTypeCode: 301–307 for source fields, 401–412 for repository fields, and 950 or 960–963 for
 * media. The LoadExport* methods switch on that code to map Column2Text back to a field.
 * BuildCSource assembles the titled form of a source from its content records, using the data
 * service for lookups.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using System.Collections.ObjectModel;

namespace Fenvalix.DataService
{
    public class SourceService : ISourceService
    {
        #region Private Declarations

        private IFenvalixDialogService _dialogService;
        private IConfigService _configService;
        private IMediaService _mediaService;
        private IDataService _dataService;
        /// <summary>
        /// Per-call context, set at the start of GetSourceItems or GetRepositoryItems and nulled at
        /// the end. BuildSourceItem and BuildRepositoryItem dereference it, so they can only run
        /// while one of those calls is in progress.
        /// </summary>
        private SOURCEVM _CurrentSource;
        private REPOSITORYVM _CurrentRepository;
        /// <summary>
        /// A row counter shared by both tree builds. ResetRowID sets it to 0 and GetNextRowID
        /// increments it before returning, so row IDs are unique only within one Get call.
        /// </summary>
        private int _RowID;
        /// <summary>
        /// The last CSource built by GetSourceItems. Unlike the other context fields, it is kept
        /// after the call returns.
        /// </summary>
        private CSource _source;
        /// <summary>
        /// The external data access for the current build, copied into the ExternalDataAccess of
        /// every row; it is null when the caller passes none.
        /// </summary>
        private IExtDataAccess _extDataAccess;

        #endregion

        #region ISourceService properties

        /// <summary>
        /// Replaced by a new collection on every GetSourceItems call, so anything bound to the
        /// previous instance does not see the later rows.
        /// </summary>
        public ObservableCollection<TreeGridRecordVM> SourceItems { get; set; }

        public ObservableCollection<TreeGridRecordVM> RepositoryItems { get; set; }

        #endregion
        
        #region ISourceService constructors

        public SourceService(IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService, IDataService dataService)
        {
            _dialogService = dialogService;
            _configService = configService;
            _mediaService = mediaService;
            _dataService = dataService;
        }

        #endregion

        #region ISourceService methods

        /// <summary>
        /// Builds the top-level source rows plus a media subtree. Row IDs are assigned in order:
        /// Label 1, Title 2, Author 3, Publication 4, Call Number 5, Comments 6, Filing Reference 7
        /// and Media 8. With one media link, its file row is 9 and its Caption, Description and
        /// Filing Ref children are 10–12.
        /// </summary>
        public ObservableCollection<TreeGridRecordVM> GetSourceItems(SOURCEVM currentSource, IExtDataAccess extDBAccess)
        {
            // Must be set before any BuildSourceItem call, because that method reads SOURCEID from
            // this field.
            _CurrentSource = currentSource;
            SourceItems = new ObservableCollection<TreeGridRecordVM>();

            _extDataAccess = extDBAccess;

            // A null source yields an empty collection, returned before ResetRowID runs, unlike in
            // GetRepositoryItems.
            if (_CurrentSource == null)
            { return SourceItems; }

            ResetRowID();

            // Passes extDBAccess on, so the title and publication strings come from the external
            // access when one is given and from local finalization otherwise.
            _source = BuildCSource(_CurrentSource, extDBAccess);

            // Rows are added in display order, not type-code order: Call Number (307) comes before
            // Comments (305) and Filing Reference (306). Title, Publication Facts and Comments get
            // a Label control in BuildSourceItem.
            SourceItems.Add(BuildSourceItem("Label:", _source.SourceLabel, true, true, false, 301, 1, 0, null));
            SourceItems.Add(BuildSourceItem("Title:", _source.SourceTitle, true, true, false, 302, 1, 0, null));
            SourceItems.Add(BuildSourceItem("Author/Creator:", _source.tAuthor, true, true, false, 303, 1, 0, null));
            SourceItems.Add(BuildSourceItem("Publication Facts:", _source.tPublisher, true, true, true, 304, 1, 0, null));

            SourceItems.Add(BuildSourceItem("Call Number:", _source.SrcCallNum, true, true, true, 307, 1, 0, null));
            SourceItems.Add(BuildSourceItem("Comments:", _source.SrcNote, true, true, true, 305, 1, 0, null));
            SourceItems.Add(BuildSourceItem("Filing Reference:", _source.FilingRef, true, true, true, 306, 1, 0, null));

            // The second column of the media parent shows the link count; for example, three links
            // give "(3) Items".
            int x = _CurrentSource.SourceMediaLinks.Count;
            TreeGridRecordVM mediaParent = BuildSourceItem("Media:", string.Format("({0}) Items", x.ToString()), true, true, true, 950, 1, 0, null);
            SourceItems.Add(mediaParent);

            foreach (MediaLinkModelVM item in _CurrentSource.SourceMediaLinks)
            {
                mediaParent.Children.Add(BuildSourceMediaTree(item, mediaParent));
            }

            // Only top-level rows are revisited here. The media children already got the same
            // SOURCEID from BuildSourceItem.
            foreach (TreeGridRecordVM item in SourceItems)
            {
                item.TargetID = currentSource.SOURCEID;
            }

            // Clears the per-call context. The returned rows keep their own ExternalDataAccess
            // references.
            _CurrentSource = null;
            _extDataAccess = null;

            return SourceItems;
        }
        
        /// <summary>
        /// Creates one row, wrapped in a TreeGridRecordVM whose parent is pgm. The arguments
        /// override the SourceGridModel defaults: txt1 and txt2 fill the label and value columns,
        /// edit2 sets Editable2, typeCode becomes ExportTypeCode, and a null mediaID becomes 0.
        /// _CurrentSource must be non-null when this runs.
        /// </summary>
        TreeGridRecordVM BuildSourceItem(string txt1, string txt2, bool edit2, bool isChecked, bool isSelectable, int typeCode, int level, long? mediaID, TreeGridRecordVM pgm)
        {
            SourceGridModel gm = new SourceGridModel(this, null, default(int?))
            {
                TargetID = _CurrentSource.SOURCEID,
                RowID = GetNextRowID(),
                IsForExport = true,
                Column1Text = txt1,
                Column2Text = txt2,
                Editable2 = edit2,
                IsChecked = isChecked,
                Selectable = isSelectable,
                NumPrincipals = 0,
                RecType = ETreeRecordType.Source,
                ExportTypeCode = typeCode,
                Level = level,
                MediaID = mediaID.GetValueOrDefault(),
                SourceType = ETreeSourceType.Fenvalix
            };

            // Title (302), Publication Facts (304) and Comments (305) use a Label control; every
            // other row keeps the VerticalGrid default from the constructor.
            if (typeCode == 302 || typeCode == 304 || typeCode == 305)
            {
                gm.ControlType = EInfoControlType.Label;
            }

            // The new row is returned but not attached. Callers add it to the top-level collection
            // or to the Children of its parent themselves.
            return new TreeGridRecordVM(gm) { ParentRec = pgm, ExternalDataAccess = _extDataAccess };
        }

        /// <summary>
        /// Builds one level-2 media file row with its three level-3 detail rows, all carrying the
        /// MEDIAID of the media. For a FILEPATH of docs\page1.jpg, the file row reads "page1.jpg"
        /// and "docs", and its value column is not editable because edit2 is false.
        /// </summary>
        TreeGridRecordVM BuildSourceMediaTree(MediaLinkModelVM mediaItem, TreeGridRecordVM parentGM)
        {
            TreeGridRecordVM parent = BuildSourceItem(System.IO.Path.GetFileName(mediaItem.Media.FILEPATH),
                System.IO.Path.GetDirectoryName(mediaItem.Media.FILEPATH), false, true, true, 960, 2, mediaItem.Media.MEDIAID, parentGM);

            parent.Children.Add(BuildSourceItem("Caption:", mediaItem.Media.TITLE,
                true, true, false, 961, 3, mediaItem.Media.MEDIAID, parent));

            parent.Children.Add(BuildSourceItem("Description:", mediaItem.MediaLink.DESCRIPTION,
                true, true, false, 962, 3, mediaItem.Media.MEDIAID, parent));

            parent.Children.Add(BuildSourceItem("Filing Ref:", mediaItem.Media.FILINGREF,
                true, true, false, 963, 3, mediaItem.Media.MEDIAID, parent));

            return parent;
        }


        /// <summary>
        /// Follows the same pattern as GetSourceItems for a repository. It adds twelve address
        /// rows, 401–412, at level 1 in type-code order, then the media parent 950 with one subtree
        /// per ReposMediaLinks entry. The address rows get row IDs 1–12 and the media parent gets
        /// 13.
        /// </summary>
        public ObservableCollection<TreeGridRecordVM> GetRepositoryItems(REPOSITORYVM currentRepository, IExtDataAccess extDBAccess)
        {
            _extDataAccess = extDBAccess;
            _CurrentRepository = currentRepository;
            RepositoryItems = new ObservableCollection<TreeGridRecordVM>();

            // The reset happens before the null check here, so even an empty result restarts the
            // numbering.
            ResetRowID();

            if (_CurrentRepository == null)
            { return RepositoryItems; }

            RepositoryItems.Add(BuildRepositoryItem("Repository Name:", _CurrentRepository.REPOSITORYNAME, true, true, false, 401, 1, 0, null));
            RepositoryItems.Add(BuildRepositoryItem("Address (line 1):", _CurrentRepository.ADDRESS1, true, true, true, 402, 1, 0, null));
            RepositoryItems.Add(BuildRepositoryItem("Address (line 2):", _CurrentRepository.ADDRESS2, true, true, true, 403, 1, 0, null));
            RepositoryItems.Add(BuildRepositoryItem("City:", _CurrentRepository.CITY, true, true, true, 404, 1, 0, null));
            RepositoryItems.Add(BuildRepositoryItem("State:", _CurrentRepository.STATE, true, true, true, 405, 1, 0, null));
            RepositoryItems.Add(BuildRepositoryItem("Postal Code:", _CurrentRepository.POSTALCODE, true, true, true, 406, 1, 0, null));
            RepositoryItems.Add(BuildRepositoryItem("Country:", _CurrentRepository.COUNTRY, true, true, true, 407, 1, 0, null));
            RepositoryItems.Add(BuildRepositoryItem("Phone (1):", _CurrentRepository.PHONE1, true, true, true, 408, 1, 0, null));
            RepositoryItems.Add(BuildRepositoryItem("Phone (2):", _CurrentRepository.PHONE2, true, true, true, 409, 1, 0, null));
            RepositoryItems.Add(BuildRepositoryItem("Email:", _CurrentRepository.EMAIL, true, true, true, 410, 1, 0, null));
            RepositoryItems.Add(BuildRepositoryItem("Home Page (URL):", _CurrentRepository.HOMEPAGEURL, true, true, true, 411, 1, 0, null));
            // Notes (412) is the only repository row shown with a Label control; see
            // BuildRepositoryItem.
            RepositoryItems.Add(BuildRepositoryItem("Notes:", _CurrentRepository.ADDRNOTES, true, true, true, 412, 1, 0, null));

            int x = _CurrentRepository.ReposMediaLinks.Count;
            TreeGridRecordVM mediaParent = BuildRepositoryItem("Media:", string.Format("({0}) Items", x.ToString()), true, true, true, 950, 1, 0, null);
            RepositoryItems.Add(mediaParent);

            foreach (MediaLinkModelVM item in _CurrentRepository.ReposMediaLinks)
            {
                mediaParent.Children.Add(BuildRepositoryMediaTree(item, mediaParent));
            }

            foreach (TreeGridRecordVM item in RepositoryItems)
            {
                item.TargetID = _CurrentRepository.REPOSITORYID;
            }

            _CurrentRepository = null;
            _extDataAccess = null;

            return RepositoryItems;
        }

        /// <summary>
        /// Mirrors BuildSourceMediaTree, except that the Filing Ref child always starts blank
        /// instead of showing the FILINGREF of the media.
        /// </summary>
        TreeGridRecordVM BuildRepositoryMediaTree(MediaLinkModelVM mediaItem, TreeGridRecordVM parentGM)
        {
            TreeGridRecordVM parent = BuildRepositoryItem(System.IO.Path.GetFileName(mediaItem.Media.FILEPATH),
                System.IO.Path.GetDirectoryName(mediaItem.Media.FILEPATH),
                false, true, true, 960, 2, mediaItem.Media.MEDIAID, parentGM);

            parent.Children.Add(BuildRepositoryItem("Caption:", mediaItem.Media.TITLE,
                true, true, false, 961, 3, mediaItem.Media.MEDIAID, parent));

            parent.Children.Add(BuildRepositoryItem("Description:", mediaItem.MediaLink.DESCRIPTION,
                true, true, false, 962, 3, mediaItem.Media.MEDIAID, parent));

            parent.Children.Add(BuildRepositoryItem("Filing Ref:", "",
                true, true, false, 963, 3, mediaItem.Media.MEDIAID, parent));
            return parent;
        }

        /// <summary>
        /// The repository counterpart of BuildSourceItem, producing RepositoryGridModel rows tagged
        /// ETreeRecordType.Repository. It reads REPOSITORYID from _CurrentRepository, so it only
        /// works during GetRepositoryItems.
        /// </summary>
        TreeGridRecordVM BuildRepositoryItem(string txt1, string txt2, bool edit2, bool isChecked, bool isSelectable, int typeCode, int level, long? mediaID, TreeGridRecordVM pgm)
        {
            RepositoryGridModel gm = new RepositoryGridModel(this, null, default(int?))
            {
                TargetID = _CurrentRepository.REPOSITORYID,
                RowID = GetNextRowID(),
                IsForExport = true,
                Column1Text = txt1,
                Column2Text = txt2,
                Editable2 = edit2,
                IsChecked = isChecked,
                Selectable = isSelectable,
                NumPrincipals = 0,
                RecType = ETreeRecordType.Repository,
                ExportTypeCode = typeCode,
                Level = 1,
                SourceType = ETreeSourceType.Fenvalix
            };

            if (typeCode == 412)
            {
                gm.ControlType = EInfoControlType.Label;
            }

            return new TreeGridRecordVM(gm) { ParentRec = pgm, ExternalDataAccess = _extDataAccess };
        }
        #endregion

        #region Private Methods 

        /// <summary>
        /// Increments before returning, so the first ID after ResetRowID is 1.
        /// </summary>
        private int GetNextRowID()
        {
            _RowID = _RowID + 1;
            return _RowID;
        }

        private void ResetRowID()
        {
            _RowID = 0;
        }

        /// <summary>
        /// Turns a SOURCEVM into a CSource. It loads every non-null content record through
        /// LoadItemContent and fills the article and date fields for newspaper, journal and website
        /// templates. It then copies the access date, jurisdiction and location, and builds the
        /// title and publication strings either through ExtDBAccess or locally. The repository name
        /// and the template name are looked up through _dataService.
        /// </summary>
        public CSource BuildCSource(SOURCEVM fenvalixSource, IExtDataAccess ExtDBAccess = null)
        {
            // REMARKS seeds SrcNote, and a null SOURCETEMPLATECODE becomes 0.
            CSource returnSource = new CSource(ESourceTitlingMode.Complex)
            {
                TemplateCode = fenvalixSource.SOURCETEMPLATECODE.GetValueOrDefault(),
                ExternalID = 0,
                URL = "",
                BulkCapture = "",
                SrcNote = fenvalixSource.REMARKS
            };

            long infoTypeCode;

            foreach (SOURCEFIELDCONTENTVM item in fenvalixSource.SourceContentRecs)
            {
                if (item != null)
                {
                    infoTypeCode = item.INFOTYPECODE;
                    // Each record is keyed by its INFOTYPECODE, and the SOURCEID and ACCESSDATE of
                    // the source are passed with every record.
                    returnSource.LoadItemContent(fenvalixSource.SOURCEID, infoTypeCode, fenvalixSource.ACCESSDATE, item.FIELDVALUE, item.FIELDVALUESTRING);
                }
            }

            if (returnSource.TemplateCode == Constants.SOURCE_TEMPLATE_NEWSPAPER || returnSource.TemplateCode == Constants.SOURCE_TEMPLATE_JOURNAL || returnSource.TemplateCode == Constants.SOURCE_TEMPLATE_WEBSITE)
            {
                // The article title from the document is used only when the content records left
                // ArticleTitle empty. The dates are copied only together with it and only when
                // DocYear is non-empty, with a null or empty DocDay stored as empty.
                if (!string.IsNullOrEmpty(fenvalixSource.DocArticleTitle) && string.IsNullOrEmpty(returnSource.ArticleTitle))
                {
                    returnSource.ArticleTitle = fenvalixSource.DocArticleTitle;

                    if (!string.IsNullOrEmpty(fenvalixSource.DocYear))
                    {
                        returnSource.Year = fenvalixSource.DocYear;
                        returnSource.PublMonth = fenvalixSource.DocMonth;
                        returnSource.PublDay = (string.IsNullOrEmpty(fenvalixSource.DocDay)) ? string.Empty : fenvalixSource.DocDay;
                    }
                }
            }

            // IRAccessDate replaces whatever access date the content records set, but only when it
            // is non-empty.
            if (!string.IsNullOrEmpty(fenvalixSource.IRAccessDate))
            { returnSource.AccessDate = fenvalixSource.IRAccessDate; }

            returnSource.Jurisdiction = (string.IsNullOrEmpty(fenvalixSource.IRJurisdiction)) ? string.Empty : fenvalixSource.IRJurisdiction;

            // A non-empty SourceLocation also becomes the FilingRef shown in the Filing Reference
            // row.
            if (returnSource.SourceLocation.Length > 0)
            {
                returnSource.FilingRef = returnSource.SourceLocation;
            }

            // With external access, the title and publication strings are produced there.
            // Otherwise they are finalized locally with space styling, and the repository name is
            // looked up only when IDAR is positive; if not, it stays empty.
            if (ExtDBAccess != null)
            {
                ExtDBAccess.GetTitleString(returnSource);
                ExtDBAccess.GetPublString(returnSource);
            }
            else
            {
                string repName = string.Empty;
                if (returnSource.IDAR > 0)
                {
                    repName = _dataService.GetFenvalixEntity<REPOSITORY>(returnSource.IDAR).REPOSITORYNAME;
                }

                returnSource.FinalizeTitle(repName, ESourceStylingMode.Spaces);
                returnSource.FinalizePublicationInfo();
            }
            // Reapplied from the record after loading and finalizing, so the returned TemplateCode
            // always equals SOURCETEMPLATECODE, with null read as 0.
            returnSource.TemplateCode = fenvalixSource.SOURCETEMPLATECODE.GetValueOrDefault();

            // A TemplateCode of 0 gives an empty SrcType instead of a template lookup.
            if (returnSource.TemplateCode > 0)
            {
                returnSource.SrcType = _dataService.GetSourceTemplate(returnSource.TemplateCode).SOURCETEMPLATENAME;
            }
            else
            {
                returnSource.SrcType = "";
            }

            return returnSource;
        }

        #endregion

        #region Export 

        /// <summary>
        /// Reverses GetSourceItems for export. It walks only the top-level rows and copies the
        /// Column2Text of each checked row with a code from 301 to 307 into the matching CSource
        /// field, with null text stored as empty. Media rows and unknown codes are ignored, and a
        /// later row with the same code overwrites an earlier one.
        /// </summary>
        public CSource LoadExportSource(ObservableCollection<TreeGridRecordVM> srcItems)
        {
            CSource src = new CSource(ESourceTitlingMode.Complex)
            {
                AuthorID = 0,
                SourceID = 0,
                SourceLabel = "",
                SourceTitle = "",
                SourceLocation = "",
                SrcCallNum = "",
                SrcNote = ""
            };

            foreach (TreeGridRecordVM item in srcItems)
            {
                // SourceID comes from the first row with a positive TargetID, whether that row is
                // checked or not. It stays 0 if no row has one.
                if (src.SourceID == 0 && item.TargetID > 0)
                {
                    src.SourceID = item.TargetID;
                }

                // An unchecked row leaves its field at the initial value; for example, an excluded
                // Title exports as an empty string.
                if (item.IsChecked)
                {
                    switch (item.ExportTypeCode)
                    {
                        case 301:
                            src.SourceLabel = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                            break;

                        case 302:
                            src.SourceTitle = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                            break;

                        case 304:
                            src.tPublisher = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                            break;

                        case 307:
                            src.SrcCallNum = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                            break;

                        case 303:
                            src.tAuthor = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                            break;

                        case 305:
                            src.SrcNote = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                            break;

                        case 306:
                            src.FilingRef = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                            break;
                    }
                }
            }

            return src;
        }

        /// <summary>
        /// Reverses GetRepositoryItems. Unlike LoadExportSource, it ignores IsChecked, so every row
        /// with a code from 401 to 412 is copied. Null text becomes empty, media rows fall through
        /// the switch, and IDAR and ExtID start at -1.
        /// </summary>
        public CRepository LoadExportRepository(ObservableCollection<TreeGridRecordVM> reposItems)
        {
            CRepository repos = new CRepository
            {
                IDAR = -1,
                AddrName = "",
                Address1 = "",
                Address2 = "",
                City = "",
                State = "",
                ZipCode = "",
                Country = "",
                Phone1 = "",
                Phone2 = "",
                Email = "",
                HomePage = "",
                AddrNotes = "",
                ExtID = -1
            };

            foreach (TreeGridRecordVM item in reposItems)
            {
                // Set from every row, so the TargetID of the last row wins. GetRepositoryItems
                // gives all top-level rows the same REPOSITORYID, so any of them yields the same
                // value.
                repos.RepositoryID = item.TargetID;

                switch (item.ExportTypeCode)
                {
                    case 402:
                        repos.Address1 = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                        break;

                    case 403:
                        repos.Address2 = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                        break;

                    case 404:
                        repos.City = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                        break;

                    case 407:
                        repos.Country = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                        break;

                    case 410:
                        repos.Email = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                        break;

                    case 401:
                        repos.AddrName = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                        break;

                    case 412:
                        repos.AddrNotes = (item.Column2Text == null) ? string.Empty : item.Column2Text;

                        break;

                    case 408:
                        repos.Phone1 = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                        break;

                    case 409:
                        repos.Phone2 = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                        break;

                    case 405:
                        repos.State = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                        break;

                    case 411:
                        repos.HomePage = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                        break;

                    case 406:
                        repos.ZipCode = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                        break;
                }
            }

            return repos;
        }

        /// <summary>
        /// Reads one level-2 media file row. Include follows its check box, and FileName and
        /// FilePath come from its two columns, which hold the file name and the directory as built
        /// by the media tree builders. Only checked children with codes 961–963 fill Caption,
        /// Description and FileRef.
        /// </summary>
        public MediaRecModel LoadExportMedia(TreeGridRecordVM media)
        {
            MediaRecModel im = new MediaRecModel
            {
                Include = media.IsChecked,
                FileName = (media.Column1Text == null) ? string.Empty : media.Column1Text,
                FilePath = (media.Column2Text == null) ? string.Empty : media.Column2Text
            };

            foreach (TreeGridRecordVM item in media.Children)
            {
                if (item.IsChecked)
                {
                    switch (item.ExportTypeCode)
                    {
                        case 961:
                            im.Caption = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                            break;

                        case 962:
                            im.Description = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                            break;

                        case 963:
                            im.FileRef = (item.Column2Text == null) ? string.Empty : item.Column2Text;
                            break;
                    }
                }
            }
            return im;
        }
        #endregion
    }
}
