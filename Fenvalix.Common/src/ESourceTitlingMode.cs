namespace Fenvalix.Common
{
    //	Meaning of SOURCE_NAME & SOURCE_TITLE, for bibliography purposes.
    public enum ESourceTitlingMode
    {              
        /// <summary>
        /// Chooses which column holds the formal title.
        /// </summary>
        SourceTitle,         // SOURCE_TITLE is formal title of source        
        SourceLabel,         // SOURCE_NAME is the formal title of Source
        CITESTYLE,
        Complex,
        EntrySequence,
        Full,
        Hybrid,
        MODSTYLE,
        ShowTitle,
        TitleFirst,
        TitleThenLabel,
        TitlingAsNormal,
        cByLabel,
        eUseTitle
    }
}
