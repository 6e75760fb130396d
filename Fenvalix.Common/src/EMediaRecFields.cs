namespace Fenvalix.Common
{
    public enum EMediaRecFields
    {
        /// <summary>
        /// Two fields hold different things: FilePath holds the full path and FileName holds the
        /// name only. Caption and Description map to the RootsMagic fields noted.
        /// </summary>
        FilePath,               // "/filename",  // full PATH -> when filename property is assigned 
        FileName,               // "filename",    // filename only
        Caption,                // "caption",     // Caption/title (RootsMagic Media.Caption and .Desc(1-2))
        FDate,                  // "filedate",    // Dat recovered from the archived file
        Description,            // "description", // Description (RootsMagic Media.Caption and .Desc(3-9) 
        FileRef,                // "fileref",      // (Not in RM).  business use for name or number
        Include,                // "include",     // True/False include in importExport
        FileExists              // "exists"
    }
}
