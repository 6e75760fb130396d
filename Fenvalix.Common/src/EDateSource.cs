namespace Fenvalix.Common
{
    //	NOTE:  These values are stored in the database
    //          values represent provenance of data.
    public enum EDateSource
    {
        /// <summary>
        /// Values are stored in the database as integers, so never reorder these members or put new
        /// ones in the middle.
        /// </summary>
        dsUser,     //   0          Cloozed from user
        dsFenvalix,    //   1          exported by Fenvalix
        dsGEDCOM,   //   2          imported from GEDCOM
        dsLegacy,   //   3          imported from Legacy export
        dsRM,       //   4          imported from RootsMagic
        dsFH,       //   5          imported from FamilyHistorian
        dsFTM,      //   6          imported from FamilyTreeMaker
        None
    }
}
