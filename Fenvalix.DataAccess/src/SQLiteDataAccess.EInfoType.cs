namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Info types that ConvertTableNameID treats apart from their table. Their INFOTYPECODEs
        /// stand nowhere in this program (Constants has no party, panel or plaintiff codes), so
        /// these are distinct placeholders that no stored code (a NewUniqueID value) matches.
        /// </summary>
        private enum EInfoType
        {
            DOC_AGREEDINGPARTY,
            DOC_REQPARTY,
            DOC_ACCPARTY,
            LEG_MEMBEROFPANEL,
            CASE_PARTY,
            LEG_SUBCORPARTEAM,
            ORG_SUPERIORORGANIZATION,
            LEG_SUBMITTEDBY,
            LEG_NAMEOFFILE,
            LEG_NAMEOFPLAINTIFF
        }
    }
}
