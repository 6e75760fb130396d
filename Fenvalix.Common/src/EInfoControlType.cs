/*
 * Lists the control kinds an information field can be edited with. Members from Undefined through
 * Image stay browsable, and all of them except Undefined and Checkbox carry an EnumLabel caption.
 * The rest are marked Browsable(false) through System.ComponentModel, so tools that honour that
 * attribute leave them out of pickers, though each still has its own number. Numbers follow the
 * declared order, so inserting a member shifts every later value.
 */
using System.ComponentModel;
namespace Fenvalix.Common
{
    public enum EInfoControlType
    {
        /// <summary>
        /// Value 0, so a field of this type holds Undefined until it is set.
        /// </summary>
        Undefined,
        [EnumLabel("Text Editbox")]
        Editbox,
        [EnumLabel("Text w/ Dropdown List")]
        Combobox,           //  editbox + ComboBox,
        Checkbox,
        [EnumLabel("Multi-line Editor")]
        Memo,
        [EnumLabel("Readonly Text (Label)")]
        Label,              //	"LABEL => Readonly Value",
        [EnumLabel("Editbox w/ popup memo")]
        EditMemo,
        [EnumLabel("Button")]
        Button,             //  Initiates action and may launch popup
        [EnumLabel("Date Editor")]
        DateEditor,
        [EnumLabel("Special Use Combobox")]
        PCRCombobox,        // <<  Create as a variation of Combo-Combo.  Used specifically for L/P/C/R 
        [EnumLabel("Rating Stars")]
        RatingStars,
        [EnumLabel("Image")]
        Image,
        [Browsable(false)] CHECKED_LISTBOX,
        [Browsable(false)] COMBO,
        [Browsable(false)] COMBOBOX_BOUND,
        [Browsable(false)] COMBOBOX_EXCLUSIVE,
        [Browsable(false)] DIRECT,
        [Browsable(false)] DROPDOWN,
        [Browsable(false)] ERROR,
        [Browsable(false)] NUMERIC_BOX,
        [Browsable(false)] Notepad,
        [Browsable(false)] Numeric,
        [Browsable(false)] READONLYNUM,
        [Browsable(false)] STATE,
        [Browsable(false)] TEXTBOX,
        [Browsable(false)] TXTREADONLY,
        [Browsable(false)] Text,
        [Browsable(false)] MemoO,
        [Browsable(false)] MultiLine,
        [Browsable(false)] MultiLineText,
        [Browsable(false)] MultipleSelectBox,
        [Browsable(false)] NA,
        [Browsable(false)] SingleSelectBox,
        [Browsable(false)] String,
        [Browsable(false)] VerticalGrid
    }
}
