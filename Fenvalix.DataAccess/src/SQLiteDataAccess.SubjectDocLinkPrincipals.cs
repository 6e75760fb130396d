/*
 * Promotes subject-document links to principal status. It reads each link flagged non-principal
 * along with its document's template code. It calls CheckForPrincipal once per distinct template
 * code. Each link whose template got a false answer is rewritten with ISPRINCIPALSUBJECT set to 1.
 * Links with no resolvable template are left untouched.
 */
using System.Collections.Generic;

using Fenvalix.Common;
using Fenvalix.Models;

using Dapper;

using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        public void UpdateSubjectDocLinkPrincipals()
        {
            // The LEFT JOINs keep links whose document or template is missing; those rows come
            // back with a null TemplateCode and are skipped below.
            string sql = @"SELECT SUBJECTDOCUMENTLINK.*, TEMPLATE.TEMPLATECODE as TemplateCode FROM SUBJECTDOCUMENTLINK LEFT JOIN DOCUMENT ON DOCUMENT.DOCUMENTID = SUBJECTDOCUMENTLINK.DOCUMENTID LEFT JOIN TEMPLATE ON TEMPLATE.TEMPLATECODE = DOCUMENT.TEMPLATECODE WHERE SUBJECTDOCUMENTLINK.ISPRINCIPALSUBJECT = 0;";
            var _NotPrincipals = _ClzConnection.Query(sql);
            // Caches the CheckForPrincipal result per template code, so ten links sharing one
            // template trigger a single check.
            Dictionary<long, bool> _DetailLines = new Dictionary<long, bool>();
            if (_NotPrincipals != null)
            {
                foreach (var _NotPrincipal in _NotPrincipals)
                {
                    if (_NotPrincipal.TemplateCode == null)
                    {
                        continue;
                    }
                    long TemplateCode = (long)_NotPrincipal.TemplateCode;
                    if (!_DetailLines.ContainsKey(TemplateCode))
                    {
                        _DetailLines.Add(TemplateCode, CheckForPrincipal(TemplateCode));
                    }
                    // A false result for the template is what selects the link for promotion.
                    if (!_DetailLines[TemplateCode])
                    {
                        // Every column is copied from the query row so the rebuilt entity keeps
                        // the stored values; only ISPRINCIPALSUBJECT differs, going from 0 to 1.
                        SUBJECTDOCUMENTLINK link = new SUBJECTDOCUMENTLINK()
                        {
                            SUBJECTDOCUMENTID = _NotPrincipal.SUBJECTDOCUMENTID,
                            DOCUMENTID = _NotPrincipal.DOCUMENTID,
                            SUBJECTID = _NotPrincipal.SUBJECTID,
                            ACTUALNAME1 = _NotPrincipal.ACTUALNAME1,
                            ACTUALNAME2 = _NotPrincipal.ACTUALNAME2,
                            ACTUALNAME3 = _NotPrincipal.ACTUALNAME3,
                            ACTUALNAME4 = _NotPrincipal.ACTUALNAME4,
                            COLNUMBER = _NotPrincipal.COLNUMBER,
                            CREATEDBYID = _NotPrincipal.CREATEDBYID,
                            CREATEDDATE = _NotPrincipal.CREATEDDATE,
                            UPDATEDBYID = _NotPrincipal.UPDATEDBYID,
                            UPDATEDDATE = _NotPrincipal.UPDATEDDATE,
                            ISPRINCIPALSUBJECT = 1,
                            ROLECODE = _NotPrincipal.ROLECODE,
                            ROLECODE2 = _NotPrincipal.ROLECODE2,
                            DETAILLINEID = _NotPrincipal.DETAILLINEID,
                            PAGE = _NotPrincipal.PAGE,
                            LINE = _NotPrincipal.LINE
                        };
                        _ClzConnection.Update(link);
                    }
                }
            }
        }

    }
}
