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
        Image,
        MSOFFICE,
        MUSIC,
        Text_OCR,
        Text_Transcript,
        Uri,
        Wave,
        emtForm,
        emtLetter,
        emtMovie,
        emtVital
    }
}
