/*
 * Refreshes the name fields of a dynamic content record after its name parts change. ACTUALNAME is
 * built from the four name arguments through the data service, and how it is built depends on the
 * record's subject type. Unless the record's name is locked, the Name1–Name4 slots, NAME and
 * ROWHEADER are then rebuilt from the record's own Surname, GivenName, Title and Suffix.
 * HASDETAILS is set last.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public partial class FormStyleViewModel : FenvalixPanelViewModel
    {

        private void ReloadActualSubjectName(dynamic contentRecord, string name1, string name2, string name3, string name4)
        {
            if (contentRecord != null)
            {
                // Only Physical subjects use all four parts; the other listed types pass name1
                // with three empty strings. A type matching no case leaves ACTUALNAME unchanged,
                // since there is no default branch.
                switch ((ESubjectType)contentRecord.SubjectType)
                {
                    case ESubjectType.Physical:
                        contentRecord["ACTUALNAME"] = _DataService.BuildFullName(name1, name2, name3, name4, ESubjectType.Physical);
                        break;
                    case ESubjectType.Business:
                        contentRecord["ACTUALNAME"] = _DataService.BuildFullName(name1, "", "", "", ESubjectType.Business);
                        break;
                    case ESubjectType.Postal:
                        contentRecord["ACTUALNAME"] = _DataService.BuildFullName(name1, "", "", "", ESubjectType.Postal);
                        break;
                    case ESubjectType.Phone:
                        contentRecord["ACTUALNAME"] = _DataService.BuildFullName(name1, "", "", "", ESubjectType.Phone);
                        break;
                    case ESubjectType.Web:
                        contentRecord["ACTUALNAME"] = _DataService.BuildFullName(name1, "", "", "", ESubjectType.Web);
                        break;
                    // Records with no subject type keep their existing ACTUALNAME.
                    case ESubjectType.ALL:
                        break;
                }

                // A locked record keeps its Name1–Name4, NAME and ROWHEADER, although ACTUALNAME
                // above has already been refreshed from the arguments.
                if (!contentRecord.NameLocked)
                {
                    string name = contentRecord["SUBJECTID"]?.ToString();
                    // A missing or non-positive SubjectID replaces the id text with New, so a
                    // record with SubjectID 0 gets a header ending in "[New]".
                    if ((contentRecord.SubjectID ?? 0) <= 0) name = "New";
                    
                    contentRecord["Name1"] = contentRecord.Surname;
                    contentRecord["Name2"] = contentRecord.GivenName;
                    contentRecord["Name3"] = contentRecord.Title;
                    contentRecord["Name4"] = contentRecord.Suffix;

                    contentRecord["NAME"] = _DataService.BuildFullName(contentRecord.Surname, 
                                                                       contentRecord.GivenName,
                                                                       contentRecord.Title,
                                                                       contentRecord.Suffix,
                                                                       (ESubjectType)contentRecord.SubjectType);
                    
                    // Reads the NAME assigned just above, so it must stay after that step; NAME
                    // "X" with id 42 gives "X  [42]".
                    contentRecord["ROWHEADER"] = string.Format("{0}  [{1}]", contentRecord["NAME"], name);
                }

                // Depends only on the name1 and name2 arguments, not the record's fields, and runs
                // whether or not the name is locked.
                contentRecord["HASDETAILS"] = !string.IsNullOrEmpty(name1) || !string.IsNullOrEmpty(name2);
            }
        }
    }
}
