/*
 * Represents a row in a tree grid with six text columns, a per-column edit flag for each, and a
 * child list for nesting. Each column setter calls its virtual SetColumnN hook only when the
 * matching EditableN flag is true. It then stores the value, turning null into an empty string.
 * The base hooks do nothing, so a subclass overrides them to push edits into its own data.
 * SequenceNo works the same way but calls its hook on every assignment.
 */
namespace Fenvalix.Models;
using System.Collections.Generic;
using Fenvalix.Common;

public class TreeGridRecord
{
    public TreeGridRecord()
    {

        // Children starts empty, so tree walks can iterate it safely unless a caller later assigns
        // null.
        Children = new();
    }
    /// <summary>
    /// The six SetColumn hooks are empty here. An override receives the raw value, which may still
    /// be null, because the setter only replaces null after the hook returns.
    /// </summary>
    public virtual void SetColumn1(string value)
    {


    }
    public virtual void SetColumn2(string value)
    {


    }
    public virtual void SetColumn3(string value)
    {


    }
    public virtual void SetColumn4(string value)
    {


    }
    public virtual void SetColumn5(string value)
    {


    }
    public virtual void SetColumn6(string value)
    {


    }
    /// <summary>
    /// Unlike the column hooks, this hook runs on every SequenceNo assignment with no edit flag
    /// check.
    /// </summary>
    public virtual void SetSequenceNo(long value)
    {
    }
    public int RowID { get; set; }
    private string _col1 = string.Empty;
    public string Column1Text
    {
        get { return _col1; }
        set
        {
            // The hook runs before the field is stored, so inside an override Column1Text still
            // returns the old text. For example, with Editable1 false, setting null skips the hook
            // and stores an empty string.
            if (Editable1)
            {
                SetColumn1(value);
            }
            _col1 = value ?? string.Empty;
        }
    }
    private string _col2 = string.Empty;
    public string Column2Text
    {
        get { return _col2; }
        set
        {
            if (Editable2)
            {
                SetColumn2(value);
            }
            _col2 = value ?? string.Empty;
        }
    }
    private string _col3 = string.Empty;
    public string Column3Text
    {
        get { return _col3; }
        set
        {
            if (Editable3)
            {
                SetColumn3(value);
            }
            _col3 = value ?? string.Empty;
        }
    }
    private string _col4 = string.Empty;
    public string Column4Text
    {
        get { return _col4; }
        set
        {
            if (Editable4)
            {
                SetColumn4(value);
            }
            _col4 = value ?? string.Empty;
        }
    }
    private string _col5 = string.Empty;
    public string Column5Text
    {
        get { return _col5; }
        set
        {
            if (Editable5)
            {
                SetColumn5(value);
            }
            _col5 = value ?? string.Empty;
        }
    }
    private string _col6 = string.Empty;
    public string Column6Text
    {
        get { return _col6; }
        set
        {
            if (Editable6)
            {
                SetColumn6(value);

            }
            _col6 = value ?? string.Empty;
        }
    }
    public bool IsForExport { get; set; }
    /// <summary>
    /// Edit flags default to false, so on a new record the column setters only store text. Turning
    /// a flag on later does not replay values that were set earlier.
    /// </summary>
    public bool Editable1 { get; set; }
    public bool Editable2 { get; set; }
    public bool Editable3 { get; set; }
    public bool Editable4 { get; set; }
    public bool Editable5 { get; set; }
    public bool Editable6 { get; set; }
    public ETreeSourceType SourceType { get; set; }
    public string Title { get; set; }
    public bool IsChecked { get; set; }
    public ETreeRecordType RecType { get; set; }
    private long _seqNo;
    public long SequenceNo
    {
        get { return _seqNo; }
        // The field is updated before the hook runs, so an override that reads SequenceNo sees the
        // new value.
        set { _seqNo = value; SetSequenceNo(_seqNo); }
    }
    public int Level { get; set; }
    public int ExportTypeCode { get; set; }
    public EInfoControlType ControlType { get; set; }
    public long TargetID { get; set; }
    public long SubjectID { get; set; }
    public long MediaID { get; set; }
    public long ItemType { get; set; }
    public bool Selectable { get; set; }
    public int NumPrincipals { get; set; }
    public int DocType { get; set; }
    public string ToolTip { get; set; }
    public int? ParentRowID { get; set; }
    public bool ActivePerson { get; set; }
    public bool IsExisting { get; set; }
    public List<TreeGridRecord> Children { get; set; }
}
