namespace Fenvalix.Common
{
    public enum ETemplateFormatType
    {
        /// <summary>
        /// Form is the zero default.
        /// </summary>
        Form,
        Spreadsheet
    }
}
