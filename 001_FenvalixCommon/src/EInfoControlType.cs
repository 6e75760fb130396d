namespace Fenvalix.Common
{
    /// <summary>
    /// Undefined is 0, so an unset control type reads as undefined. PCRCombobox is a variation of
    /// Combobox. Button may open a popup.
    /// </summary>
    public enum EInfoControlType
    {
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
        CHECKED_LISTBOX,
        COMBO,
        COMBOBOX_BOUND,
        COMBOBOX_EXCLUSIVE,
        DIRECT,
        DROPDOWN,
        ERROR,
        NUMERIC_BOX,
        Notepad,
        Numeric,
        READONLYNUM,
        STATE,
        TEXTBOX,
        TXTREADONLY,
        Text,
        ActionButton,
        Check,
        ComboPC,
        DateTime,
        Edit,
        MemoEdit,
        MemoO,
        MultiLine,
        MultiLineText,
        MultipleSelectBox,
        NA,
        Rating,
        SingleLineText,
        SingleSelectBox,
        String,
        TextDisplay,
        VerticalGrid
    }
}
