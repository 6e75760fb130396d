/*
 * Gathers the data for one subject: the subject itself, four sync id strings, document rows split
 * into category lists, asserted events, families and groups, tasks, and external sync links. Each
 * list is paired with its own Custom...Columns string. Every list starts null, so readers must
 * check each one before use.
 */
using System.Collections.Generic;

namespace Fenvalix.Models
{
	/// <summary>
	/// Used to return all data related to a subject
	/// </summary>
	public class SubjectDataModel
	{
		public SUBJECT SUBJECT { get; set; }
		public string SYNCID1 { get; set; }
		public string SYNCID2 { get; set; }
		public string SYNCID3 { get; set; }
		public string SYNCID4 { get; set; }

		/// <summary>
		/// GenericRecs through ImageDocuments all hold SubjectDocDataModel rows; whoever fills this
		/// object decides which list a row goes into.
		/// </summary>
		public List<SubjectDocDataModel> GenericRecs { get; set; }
		public string CustomGenericColumns { get; set; }

		public List<SubjectDocDataModel> CensusDocuments { get; set; }
		public string CustomCensusColumns { get; set; }

		public List<SubjectDocDataModel> Directories { get; set; }
		public string CustomDirColumns { get; set; }

		public List<SubjectDocDataModel> CivilRecs { get; set; }
		public string CustomCivilColumns { get; set; }

		public List<SubjectDocDataModel> ReligiousRecs { get; set; }
		public string CustomReligiousColumns { get; set; }

		public List<SubjectDocDataModel> LandRecords { get; set; }
		public string CustomLandColumns { get; set; }

		public List<SubjectDocDataModel> NewsRecords { get; set; }
		public string CustomNewsColumns { get; set; }

		public List<SubjectDocDataModel> CommunicationRecs { get; set; }
		public string CustomCommunicationColumns { get; set; }

		public List<SubjectDocDataModel> BusinessRecs { get; set; }
		public string CustomBusinessColumns { get; set; }

		public List<SubjectDocDataModel> HistoricalRecs { get; set; }
		public string CustomHistColumns { get; set; }

		public List<SubjectDocDataModel> OtherRecords { get; set; }
		public string CustomOtherColumns { get; set; }

		public List<SubjectDocDataModel> ImageDocuments { get; set; }
		public string CustomImageColumns { get; set; }

		/// <summary>
		/// Events, Families and Groups use AssertedTargetModel, as in DocumentDataModel.
		/// </summary>
		public List<AssertedTargetModel> Events { get; set; }
		public string CustomEventColumns { get; set; }

		public List<AssertedTargetModel> Families { get; set; }
		public string CustomFamilyColumns { get; set; }

		public List<AssertedTargetModel> Groups { get; set; }
		public string CustomGroupColumns { get; set; }

		public List<TaskPanelRecord> Tasks { get; set; }
		public string CustomResearchColumns { get; set; }

		/// <summary>
		/// Links holds EXTERNALSYNC rows, separate from the SYNCID strings above.
		/// </summary>
		public List<EXTERNALSYNC> Links { get; set; }
		public string CustomLinkColumns { get; set; }
	}
}
