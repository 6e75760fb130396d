/*
 * Describes one external file entry with its path, name, type, primary flag, link count and audit
 * data. The audit IDs and dates are nullable and are held next to their display strings, which are
 * set on their own and are not derived here.
 */
using DevExpress.Mvvm;
using System;

namespace Fenvalix.Common;

public class ExtFileListItemModel : BindableBase
{
    public long SYNCFILEID { get; set; }
    public string SYNCFILEPATH { get; set; }
    public string SYNCFILENAME { get; set; }
    public long SYNCFILETYPE { get; set; }
    public long? CREATEDBYID { get; set; }
    public string CreatedBy { get; set; }
    public string CreatedDateStr { get; set; }
    public long? UPDATEDBYID { get; set; }
    public string UpdatedBy { get; set; }
    public string UpdatedDateStr { get; set; }
    /// <summary>
    /// IsPrimary is the only property that raises a change notice, and it does so on each set,
    /// whether or not the value changes.
    /// </summary>
    public bool IsPrimary
    {
        get => isPrimary;
        set
        {
            isPrimary = value;
            RaisePropertiesChanged("IsPrimary");
        }
    }
	public string SyncFileTypeName { get; set; }
    public int NumberRecordLinks { get; set; }
    public DateTime? CREATEDDATE { get; set; }
    public DateTime? UPDATEDDATE { get; set; }
    /// <summary>
    /// A plain integer with no range check here.
    /// </summary>
    public int DisplayLevel { get; set; }

    private bool isPrimary;
}
