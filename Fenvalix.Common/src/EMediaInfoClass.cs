namespace Fenvalix.Common
{
    //	Used to indicate scope of JO/ISDPROP/INFODESC
    public enum EMediaInfoClass
    {
        /// <summary>
        /// Gives the scope of the descriptor records.
        /// </summary>
        Detail,
        Image,
        InfoRec,
        Source,
        Repository,
        Root
    }
}
