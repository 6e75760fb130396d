/*
 * Carries the options and collected data for importing research items. ResearchImportParameters
 * holds settings entered for a project, objective and task. ResearchImportModel groups subjects
 * and source or subject linkages with lookup tables keyed by long values. The types only store
 * values: none fills or checks them, and list and dictionary properties stay null until assigned.
 */
using Fenvalix.Common;
using System;
using System.Collections.Generic;

namespace Fenvalix.DataService
{
    public class ResearchImportParameters
    {
        // --- UI CONTROL PROPERTIES ---
        public bool DoResearchPlanning { get; set; }
        public List<Common.IndexedNameListItem> ProjectList { get; set; }

        public System.Collections.ObjectModel.ObservableCollection<Common.IndexedNameListItem> SourceList { get; set; }

        public List<object> SelectedSources { get; set; }
        public FenvalixTransferObjects SourceTransfers { get; set; }
        public bool CreateNewProject { get; set; }
        /// <summary>
        /// The three counts are stored as set; nothing here keeps them in step with SelectedSources
        /// or SourceList.
        /// </summary>
        public int SelectedCount { get; set; }
        public int SourceCount { get; set; }
        public int SubjectCount { get; set; }

        // --- DATA BINDING PROPERTIES (From Transfer Object) ---
        public long ProjectID { get; set; }
        public string ProjectTitle { get; set; }
        public string ProjectPurpose { get; set; }
        public string ProjectDescription { get; set; }
        public string ProjectComment { get; set; }
        public string ObjectiveTitle { get; set; }
        public string ObjectiveObjective { get; set; }
        public string ObjectiveComment { get; set; }
        public bool OnlyCreateObjectivesUndocumentedSource { get; set; }
        public bool UseExistingObjectives { get; set; }
        public string TaskTitle { get; set; }
        public string TaskDescription { get; set; }
        public string TaskComment { get; set; }
    }

    /// <summary>
    /// As a struct, a value read from a list is a copy, so a change must be written back, for
    /// example list[i] = changed.
    /// </summary>
    public struct ResearchTargetStruct
    {
        public long SubjectID { get; set; }
        public string SubjectName { get; set; }
        public bool IsPrincipal { get; set; }
        public string Role { get; set; }
        public int Order { get; set; }
    }

    public struct ResearchLinkageStruct
    {
        // Linkage Info
        public long ContentID { get; set; }
        /// <summary>
        /// The property returns a copy, so changing IsUsed or AlreadyLinked means assigning a whole
        /// new ResearchInclusionStruct to SourceIncStruct or SubjectIncStruct.
        /// </summary>
        public ResearchInclusionStruct SourceIncStruct { get; set; }
        public long SourceDetailID { get; set; }
        public SrcSubjLinkType LinkType { get; set; }
        public string SourceDetail { get; set; }
        public string SourceComments { get; set; }

        // Subject Linkage
        public ResearchInclusionStruct SubjectIncStruct { get; set; }

        //Family Group
        public long FamilyID { get; set; }
        public string FamilyName { get; set; }

        // Event Info
        public string EventTitle { get; set; }
        public string EventDate { get; set; }
        public string EventLocation { get; set; }

        // Source Subj. Link Attributes
        public string Role { get; set; }

    }

    public struct ResearchInclusionStruct
    {
        public int ItemID { get; set; }
        public string ItemName { get; set; }
        public bool IsUsed { get; set; }
        public bool AlreadyLinked { get; set; }
    }

    public class ResearchImportModel
    {
        public Int64 ExtAccessID { get; set; }
        public EImportResearchItemType ResearchItemType { get; set; }
        public string ObjectiveOverrideText { get; set; }
        public string HypothesisOverrideText { get; set; }
        public string FamilyStructure { get; set; }
        public List<ResearchTargetStruct> SubjectList { get; set; }
        public List<ResearchLinkageStruct> SourceLinkages { get; set; }
        public List<ResearchLinkageStruct> SubjectLinkages { get; set; }
        /// <summary>
        /// Each key maps to a list, so a list must be created for a new key before values are added
        /// to it.
        /// </summary>
        public Dictionary<long, List<ResearchLinkageStruct>> ContentLookup { get; set; }
        public Dictionary<long, List<long>> SourceLookup { get; set; }
        public Dictionary<long, List<long>> SubjectLookup { get; set; }
    }

}
