/*
 * Carries one flat row that joins a document, its template, its source and info classifications,
 * its place divisions and a linked subject with both recorded and actual name parts. It has no
 * logic of its own.
 */
namespace Fenvalix.Common;

//  Class used simply for view selector classes and multi-select drop downs
public class InfoSubjListModel
{
    /// <summary>
    /// Nothing here ties ID to DocumentID or SubjectID or makes it unique.
    /// </summary>
    public long ID { get; set; }
    public long DocumentID { get; set; }
    public string DocumentTitle { get; set; }
    public string ShortTemplateTitle { get; set; }
    public string TemplateType { get; set; }
    // source classifications
    public string SourceTitle { get; set; }
    public string SourceLabel { get; set; }
    // info classifications
    public string Year { get; set; }
    public string EventType { get; set; }
    public string SubEventType { get; set; }
    // place info type
    public string Country { get; set; }
    public string AdminDiv1 { get; set; }
    public string AdminDiv2 { get; set; }
    public string AdminDiv3 { get; set; }
    public string PlaceSummary { get; set; }
    public string PlaceSummaryRev { get; set; }
    // subject
    public string PersonalFileNum { get; set; }
    public long SubjectID { get; set; }
    public string AlternateID { get; set; }
    public string USERFIELD1 { get; set; }
    public string USERFIELD2 { get; set; }
    public string SubjectType { get; set; }
    /// <summary>
    /// The type text and its numeric ID are independent properties that nothing keeps in step.
    /// </summary>
    public int SubjectTypeID { get; set; }
    /// <summary>
    /// Setting a name part does not update SubjectName; whatever builds the row must fill the
    /// combined name itself.
    /// </summary>
    public string SubjectSurname { get; set; }
    public string SubjectGivenNames { get; set; }
    public string SubjectPrefix { get; set; }
    public string SubjectSuffix { get; set; }
    public string SubjectName { get; set; }  // used to concatenate subject name portions
    public bool IsPrincipal { get; set; }
    public string Role { get; set; }
    /// <summary>
    /// The same holds here: ActualName is not rebuilt when one of these parts changes.
    /// </summary>
    public string ActualSurname { get; set; }
    public string ActualGivenNames { get; set; }
    public string ActualPrefix { get; set; }
    public string ActualSuffix { get; set; }
    public string ActualName { get; set; }   // used to concatenate actual name parts
    public int DisplayLevel { get; set; }                                   // for Indexing
}
