/*
 * Lists media kinds with implicit values from Picture = 0 to emtVital = 19; no member is pinned,
 * so inserting one renumbers every member after it.
 */
namespace Fenvalix.Common
{
    public enum EMediaType
    {
        /// <summary>
        /// Picture is the zero default.
        /// </summary>
        Picture,
        URL,
        PDF,
        Text,
        EXCEL,
        Audio,
        Video,
        Other,
        RichText,
        Transcript,
        Word,
        Document,
        Html,
        MSOFFICE,
        MUSIC,
        Text_OCR,
        Text_Transcript,
        emtForm,
        emtLetter,
        emtVital
    }
}
