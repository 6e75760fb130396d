/*
 * Template formats: Form (0) and Spreadsheet (1) stay browsable, and the nine hidden members from
 * DotNetCore take implicit values 2 to 10.
 */
using System.ComponentModel;
namespace Fenvalix.Common
{
    public enum ETemplateFormatType
    {
        /// <summary>
        /// Form is the zero default.
        /// </summary>
        Form,
        Spreadsheet,
        [Browsable(false)] DotNetCore,
        [Browsable(false)] System,
        [Browsable(false)] licon,
        [Browsable(false)] Document,
        [Browsable(false)] DocumentInfo,
        [Browsable(false)] Document_Detail,
        [Browsable(false)] Evidential,
        [Browsable(false)] MPE,
        [Browsable(false)] Standard
    }
}
