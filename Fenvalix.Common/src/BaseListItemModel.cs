/*
 * Bindable list and tree item that holds one data record's fields for display, sorting and
 * filtering. It derives from DevExpress BindableBase, but only HIDDEN, IsSearchMatch and
 * IsFilterMatch raise property-change notifications. Setting any other property changes the value
 * without notifying listeners. Parent, Level and CHILDNODES let items form a hierarchy. String
 * properties with an initializer start empty, while those without one, such as DESCRIPTION, RIN
 * and InfoRecLabel, start null.
 */
using DevExpress.Mvvm;
using System.Collections.ObjectModel;
using System.ComponentModel;


namespace Fenvalix.Common
{
    public class BaseListItemModel : BindableBase
    {
        #region Auto Props
        public long ID { get; set; } //Document ID for the data item, avoid duplicate names for props in data models for any item.
        /// <summary>
        /// Unlike ID, DocID is a plain field rather than a property, so property-based data binding
        /// and reflection over properties do not pick it up.
        /// </summary>
        public long DocID;
        [DisplayName(null)]
        public long ModelType { get; set; }
        public EAnalysisDataSourceTypes AnalysisDataSourceType { get; set; }
        [DisplayName(null)]
        public object? Parent { get; set; }
        [DisplayName(null)]
        public int Level { get; set; }
        public string DESCRIPTION { get; set; }
        public string RIN { get; set; }
        public string USERID { get; set; }
        public string AFN { get; set; }
        public string FSFT { get; set; }
        /// <summary>
        /// USERRATING is nullable so a missing rating stays distinct from zero, whereas
        /// ItemInfoRating defaults to 0.
        /// </summary>
        public long? USERRATING { get; set; }
        public long ItemInfoRating { get; set; }
        public string PAGE { get; set; }
        public string LINE { get; set; }
        private bool _hidden;
        /// <summary>
        /// The setter raises change notification on every assignment, even when the value is
        /// unchanged, so listeners are notified each time.
        /// </summary>
        public bool HIDDEN { get { return _hidden; } set { _hidden = value; RaisePropertyChanged(nameof(HIDDEN)); } }
        private bool _isSearchMatch;
        [DisplayName(null)]
        public bool IsSearchMatch { get { return _isSearchMatch; } set { _isSearchMatch = value; RaisePropertyChanged(nameof(IsSearchMatch)); } }
        private bool _isFilterMatch;
        [DisplayName(null)]
        public bool IsFilterMatch { get { return _isFilterMatch; } set { _isFilterMatch = value; RaisePropertyChanged(nameof(IsFilterMatch)); } }
        [DisplayName(null)]
        public long CHILDCOUNT { get; set; }
        public long PRIORITYRATING { get; set; }
        public int DisplayLevel { get; set; } //Not convertable to boolean - needed for rules.
        public string InfoRecLabel { get; set; }
        public long SUBJECTID { get; set; }
        public long SUBJECTTYPE { get; set; } //Stored for quick coding of logic in a view - avoids contact with actual ESubjectType code.
        public long TEMPLATECODE { get; set; }
        public string ALTERNATEID { get; set; } = string.Empty;
        public string ALTFIELD1 { get; set; } = string.Empty;
        public string ALTFIELD2 { get; set; } = string.Empty;
        public string USERFILEID { get; set; } = string.Empty;
        public string USERFIELD1 { get; set; } = string.Empty;
        public string USERFIELD2 { get; set; } = string.Empty;
        #endregion
        #region Backing Data Props
        [DisplayName(null)]
        public ObservableCollection<BaseListItemModel> CHILDNODES { get; set; } = new ObservableCollection<BaseListItemModel>();
        public string COLUMN0 { get; set; } = string.Empty;
        public string COLUMN1 { get; set; } = string.Empty;
        public string COLUMN2 { get; set; } = string.Empty;
        public string COLUMN3 { get; set; } = string.Empty;
        public string FILENAME { get; set; } = string.Empty;
        /// <summary>
        /// The default is three eight-digit zero groups separated by '~', so sorting on this text
        /// never meets a null value.
        /// </summary>
        public string VitalDatesSort { get; set; } = "00000000~00000000~00000000"; //Set here in case this field is not populated somewhere.
        public string DISPLAYNAME { get; set; } = string.Empty;
        public string EVIDENCEASSESSMENT { get; set; } = string.Empty;
        public string INFORMANT { get; set; } = string.Empty;
        public string RATIONALE { get; set; } = string.Empty;
        public string BirthDate { get; set; } = string.Empty;
        public string EvtDate { get; set; } = string.Empty;
        public string ROLEDESC { get; set; } = string.Empty;
        public string TempStr { get; set; } = string.Empty;
        public string SOURCETITLE { get; set; } = string.Empty;
        public string ARTICLETITLE { get; set; } = string.Empty;
        public string SourceAuthor { get; set; } = string.Empty;
        public string COLLECTIONNAME { get; set; } = string.Empty;
        public string RepositoryName { get; set; } = string.Empty;
        public bool IsMainEvent { get; set; }
        public bool IsPrincipalSubj { get; set; } //Needed for tree control archive binding.
        #endregion
        #region ValueConvertor Based Properties
        public long SUBJECTDOCUMENTID { get; set; } //Backing prop for ID when SubjectRecord
        public long SOURCEID { get; set; } //Backing prop for ID when SourceRecord
        #endregion
    }
}
