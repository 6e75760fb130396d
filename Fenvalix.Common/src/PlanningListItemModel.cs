/*
 * A list row for planning data that flattens project, objective and task fields with their IDs and
 * audit data. Numeric, enum-like and date values sit next to string forms for display, and nothing
 * here derives one from the other, so both must be filled.
 */
using System;

namespace Fenvalix.Common;

public class PlanningListItemModel : BaseListItemModel
{
    public string ProjectTitle { get; set; }
    public string ObjectiveTitle { get; set; }
    public string TaskTitle { get; set; }
    // ResearchProject
    public string OBJECTIVE { get; set; }
    public string KNOWNINFORMATION { get; set; }
    public string HYPOTHESIS { get; set; }
    public string CONCLUSION { get; set; }
    //ResearchObjective
    public string PURPOSE { get; set; }
    //ResearchTask
    public long TASKTYPE { get; set; }  // use Enum for HTML
    /// <summary>
    /// This text is separate from TASKTYPE and does not follow changes to it.
    /// </summary>
    public string TaskTypeStr { get; set; }
    public string ResearcherName { get; set; }
    public string StartDateStr { get; set; }
    public string CompletionDateStr { get; set; }
    /// <summary>
    /// These dates are nullable longs, unlike the DateTime audit dates, and their display text is
    /// kept in StartDateStr and CompletionDateStr.
    /// </summary>
    public long? STARTDATE { get; set; }
    public long? COMPLETIONDATE { get; set; }
    public string RepositoryName { get; set; }
    public string SourceTitle { get; set; }
    public string SourceName { get; set; }
    public string RESULTS { get; set; }
    //htmlizer listIDs
    public long PROJECTID { get; set; }
    /// <summary>
    /// Only PROJECTID is required; the objective, task, document and repository links are nullable,
    /// so null means no link rather than 0.
    /// </summary>
    public long? RESEARCHOBJECTIVEID { get; set; }
    public long? TASKID { get; set; }
    public long? DOCUMENTID { get; set; }
    public long? REPOSITORYID { get; set; }
    public string SEARCHPARAMETERS { get; set; }
    public string STATUSNOTE { get; set; }
    public string COMMENTS { get; set; }
    /// <summary>
    /// A plain bool, so a row read without this value counts as not completed.
    /// </summary>
    public bool COMPLETED { get; set; }
    public string URL { get; set; }
    public string CreatedBy { get; set; }
    public string CreatedDateStr { get; set; }
    public string UpdatedBy { get; set; }
    public string UpdatedDateStr { get; set; }
    /// <summary>
    /// The audit dates are nullable and are not formatted into the Str fields here.
    /// </summary>
    public DateTime? CREATEDDATE { get; set; }
    public DateTime? UPDATEDDATE { get; set; }
}
