/*
 * Represents a node in a task panel tree. Each node holds a task's display and status fields, its
 * template level type, and optional project and objective IDs along with the objective object
 * itself. It also holds a list of child records for nesting.
 */
namespace Fenvalix.Models;

using System.Collections.Generic;

using Fenvalix.Common;


public class TaskPanelRecord
{
    /// <summary>
    /// The constructor creates an empty Children list so callers can add to it without a null
    /// check; setting the IDs to null only restates their default.
    /// </summary>
    public TaskPanelRecord()
    {
        Children = new();
        ProjectID = null;
        ObjectiveID = null;
    }

    public long ID { get; set; }
    public string TypeStr { get; set; }
    public string ProjectTitle { get; set; }
    public string ObjectiveTitle { get; set; }
    public string TITLE { get; set; }
    public string DescStr { get; set; }             // Task description
    public string ALTERNATEID { get; set; }
    public bool COMPLETED { get; set; }
    public bool HIDDEN { get; set; }
    public long? USERRATING { get; set; }
    public long PRIORITYRATING { get; set; }
    public string STATUSNOTE { get; set; }
    public string COMMENTS { get; set; }
    public string URL { get; set; }
    public ETemplateLevelType LevelType { get; set; }
    public List<TaskPanelRecord> Children { get; set; }
    public long? ProjectID { get; set; }
    public long? ObjectiveID { get; set; }
    public RESEARCHOBJECTIVE Objective { get; set; }
}
