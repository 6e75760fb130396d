using Fenvalix.Common;

namespace Fenvalix.MainApp
{
  /// <summary>
  /// Simple Bulk Edit conflict model
  /// </summary>
  public class BulkEditConflictModel
  {
    /// <summary>
    /// Each field is set from data captured when the conflict was found, so the record can be acted
    /// on without another lookup.
    /// </summary>
    public long ID { get; set; }
    // The nav class could be retrieved directly from the id 
    //  but it is easier taking advantage of data captured for
    //  the conflict model
    public string NewValue { get; set; }
    public string OrigValue { get; set; }
    public ENavigation_Class NavClass { get; set; }
    public int ItemPsn { get; set; }
  }
}
