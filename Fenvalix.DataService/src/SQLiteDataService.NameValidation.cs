/*
 * Fills the derived name fields of a dynamic subject record in place, unless its name is locked. A
 * non-empty ACTUALNAME is first copied into NAME. The subject type then decides which parts are
 * copied into Name1 to Name4, and whether HASDETAILS is set. For people, SEX is also filled from
 * FindDocSubjSex.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Dapper;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Every path returns true, a null record included; the work is done by editing
        /// subjectDetail in place.
        /// </summary>
        private bool NameValidationMonitor(dynamic subjectDetail, EFormViewTypes frmtype)
        {
            string surname;
            if (subjectDetail != null)
            {
                // A locked name leaves the whole record untouched.
                if (!subjectDetail.NameLocked)
                {
                    if (!string.IsNullOrEmpty(subjectDetail["ACTUALNAME"]))
                    {
                        // A non-empty ACTUALNAME replaces NAME before the type-specific fields are
                        // filled.
                        subjectDetail["NAME"] = string.Copy(subjectDetail["ACTUALNAME"].ToString());
                    }
                    switch ((ESubjectType)subjectDetail.SubjectType)
                    {
                        // Grouping subjects get no Name fields and no HASDETAILS flag.
                        case ESubjectType.Grouping:
                            break;
                        case ESubjectType.Person:
                            subjectDetail["Name1"] = string.Copy(subjectDetail.Surname);
                            subjectDetail["Name2"] = string.Copy(subjectDetail.GivenName);
                            subjectDetail["Name3"] = string.Copy(subjectDetail.Title);
                            subjectDetail["Name4"] = string.Copy(subjectDetail.Suffix);
                            if (!string.IsNullOrEmpty(subjectDetail.Surname) || !string.IsNullOrEmpty(subjectDetail.GivenName))
                            {
                                subjectDetail["HASDETAILS"] = true;
                            }
                            // SEX is written only when the lookup succeeds and gives a non-empty
                            // value; otherwise any existing SEX stays.
                            if (FindDocSubjSex(subjectDetail, out surname) && !string.IsNullOrEmpty(surname))
                            {
                                subjectDetail["SEX"] = surname;
                            }
                            break;
                        // These four types use only Surname, which goes into Name1 and alone
                        // decides HASDETAILS.
                        case ESubjectType.Organization:
                        case ESubjectType.Artifact:
                        case ESubjectType.Ship:
                        case ESubjectType.Location:
                            subjectDetail["Name1"] = string.Copy(subjectDetail.Surname);

                            if (!string.IsNullOrEmpty(subjectDetail.Surname))
                            {
                                subjectDetail["HASDETAILS"] = true;
                            }
                            break;
                    }
                }
            }
            return true;
        }
    }
}
