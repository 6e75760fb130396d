namespace Fenvalix.Common
{
    public enum ETemplateFormatType
    {
        /// <summary>
        /// Form is the zero default.
        /// </summary>
        Form,
        Spreadsheet,
        DotNetCore,
        System,
        licon,
        Document,
        DocumentInfo,
        Document_Detail,
        Evidential,
        MPE,
        Standard
    }
}
