/*
 * Plain data models for census views, with no behavior of their own: household members, worksheet
 * column layouts and worksheet cells. A CensusColumnLayout groups CensusColumnCells, and each of
 * those holds header lines and a list of RowSpan entries. EarlyCensusObject carries such layouts
 * along with its child objects and household members, so one object can describe a tree node and
 * its census grid together. Every collection property starts as an empty instance except
 * HeaderLabels, which stays null until it is assigned.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Fenvalix.Common {
    /// <summary>
    /// One household row. It carries both the subject fields and the event context (EventID,
    /// DocumentID, TemplateCode, Year), so a row can be shown and navigated without looking up its
    /// event.
    /// </summary>
    public class CensusHouseholdMember {
        public string ActualName { get; set; }  // for early censii, there are no actual, so this will be empty
        public string SubjectName { get; set; }
        public int Age { get; set; }
        public string Relation { get; set; }
        public long SubjectID { get; set; }
        public string Sex { get; set; }
        // Event Info for Diplay
        public long EventID { get; set; }  // best effort
        public long DocumentID { get; set; }  // used for viewer navigation via parent - do not use for content nav
        public long TemplateCode { get; set; }
        public int Year { get; set; }
    }
    public class RowSpan {
        public string Value { get; set; }
        /// <summary>
        /// Starts as an empty string rather than null, so it can be displayed or appended to
        /// without a null check.
        /// </summary>
        public string Comment { get; set; } = string.Empty;
        public int TopRow { get; set; }
        public int EarliestYear { get; set; }
        public int Span { get; set; }
        public long InfoTypeCode { get; set; }
    }
    public class CensusColumnCells {
        public int CensusColumnNo { get; set; }
        public List<string> HeaderText { get; set; }=new List<string>();
        public List<RowSpan> RowSpans { get; set; } = new List<RowSpan>();
    }
    public class CensusColumnLayout {
        /// <summary>
        /// NumCensusColumns is a separate value from Columns. Nothing in this class keeps it equal
        /// to Columns.Count.
        /// </summary>
        public int WrkSheetColumnNo { get; set; }
        public int NumCensusColumns { get; set; }
        public List<CensusColumnCells> Columns { get; set; } = new List<CensusColumnCells>();
    }

    /// <summary>
    ///  Model for local objects in this view
    /// </summary>
    public class EarlyCensusObject {
        public string Name { get; set; }
        public string SubjInfo { get; set; }
        public string Location { get; set; }
        public long ID { get; set; }
        public long TemplateID { get; set; }
        public long InfoRecID { get; set; }
        public int Year { get; set; }
        /// <summary>
        /// Nullable, so a third state (null) can be stored besides true and false. New objects
        /// start unchecked.
        /// </summary>
        public bool? Checked { get; set; } = false;
        public long SubjectID { get; set; }
        public long SubjDocID { get; set; }
        public int Level { get; set; }
        public bool ExtendedYear { get; set; }
        public long ChildCount { get; set; }
        // the return from a query just doing docs
        public ObservableCollection<EarlyCensusObject> Children { get; set; } = new ObservableCollection<EarlyCensusObject>();
        // layout information
        public List<CensusColumnLayout> ColumnLayouts { get; set; } = new List<CensusColumnLayout>();
        // ECensusType - per census format {ECensusType} x {year} -> list of headers
        public Dictionary<ECensusType, Dictionary<int, List<string>>> HeaderLabels { get; set; } 
        public ObservableCollection<CensusHouseholdMember> CensusHouseholdMembers { get; set; } = new ObservableCollection<CensusHouseholdMember>();
    }
    /// <summary>
    /// HintText starts empty rather than null. The numeric limits default to zero until they are
    /// set.
    /// </summary>
    public class CensusWorksheetCell {
        public long InfoTypeCode { get; set; }
        public string HintText { get; set; } = string.Empty;
        public ECensusType CensusType { get; set; }
        public int ColOffset { get; set; }
        public int MinAge { get; set; }
        public int MaxAge { get; set; }
        public int EarliestBirthYear { get; set; }
        public int LatestBirthYear { get; set; }
    }
}
