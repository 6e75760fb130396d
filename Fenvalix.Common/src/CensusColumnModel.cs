/*
 * Holds one census column: the record, subject and template IDs, a year, and a map from a long key
 * to an integer count.
 */
using System.Collections.Generic;

namespace Fenvalix.Common;

public class CensusColumnModel
{
    public long InfoRecID { get; set; }
    public long SubjectID { get; set; }
    public long SubjectInfoRecID { get; set; }
    public long TemplateCode { get; set; }
    public string Year { get; set; }
    /// <summary>
    /// This has no initializer, so it stays null until the code that fills the column assigns a
    /// dictionary.
    /// </summary>
    public Dictionary<long, int> CountValues { get; set; }
    public int RowMapperIndex { get; set; }                             // helps map data in correct column
}
