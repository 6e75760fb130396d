/*
 * Loads the subjects tied to one family group by joining family assertion rows to their subject,
 * document and four name lookup tables, then maps each row to a SubjectInfo.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;

namespace Fenvalix.DataAccess
{
   public partial class SQLiteDataAccess
   {
      public List<SubjectInfo> GetFamilySubjectsList(long familyGroupID)
      {
         // LEFT JOINs keep an assertion even when its subject or document row is absent; those
         // columns then come back null. SortDate keeps the first four characters of the document
         // sort date, so "18540312" gives "1854", and a null date gives '0000'.
         const string sql = "SELECT fa.ASSERTIONID, fa.DOCUMENTID, fa.SUBJECTID, fa.PARENTCHILD, s.EVENT1SORTDATE, s.EVENT2SORTDATE, s.EVENT3SORTDATE, " +
                            "s.EVENT2SORTDATE, s.SUBJECTTYPE, IFNULL(SUBSTR(d.SORTDATE,1,4), '0000') as SortDate, " +
                            "N1.NAMETEXT AS Name1, N2.NAMETEXT as Name2, N3.NAMETEXT as Name3, N4.NAMETEXT as Name4 " +
                            "FROM FAMILYASSERTION fa LEFT JOIN SUBJECT s ON fa.SUBJECTID = s.SUBJECTID " +
                            "LEFT JOIN DOCUMENT d ON fa.DOCUMENTID = d.DOCUMENTID " +
                            "LEFT JOIN NAME1LOOKUP N1 ON s.NAMEID1 = N1.NAMEID " +
                            "LEFT JOIN NAME2LOOKUP N2 ON s.NAMEID2 = N2.NAMEID " +
                            "LEFT JOIN NAME3LOOKUP N3 ON s.NAMEID3 = N3.NAMEID " +
                            "LEFT JOIN NAME4LOOKUP N4 ON s.NAMEID4 = N4.NAMEID " +
                            "WHERE fa.FAMILYGROUPID = @famGroup";

         // Dapper returns dynamic rows here, so the ?? fallbacks cover null columns and SUBJECTID
         // falls back to 0.
         return _ClzConnection.Query(sql, new { famGroup = familyGroupID } ).Select(s =>
         {
            var retval = new SubjectInfo
            {
               SubjectID = s.SUBJECTID ?? 0,
               Name = StringBuilderHelpers.BuildExtdNameStr(s.Name1, s.Name2, s.Name3, s.Name4,
                  s.EVENT1SORTDATE, s.EVENT2SORTDATE, s.EVENT3SORTDATE, s.SUBJECTID ?? 0, s.SUBJECTTYPE),
               InfoRecYr = s.SortDate ?? string.Empty,
               FamilyRole = s.PARENTCHILD == 1? EFamilyRole.Parent : EFamilyRole.Child,
               RoleDesc = string.Empty
            };

            return retval;
         }).ToList();
      }
   }
}
