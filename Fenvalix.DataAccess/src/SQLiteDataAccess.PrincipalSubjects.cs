/*
 * Builds a suffix naming the principal subjects of a list, in list order, with up to two names and
 * then "et al.". It builds two forms at once: DISPLAYNAME values joined by commas and TempStr
 * values joined by semicolons. A principal subject with the excluded ID makes the result empty.
 */
using Fenvalix.Common;
using System.Collections.Generic;
using System.Text;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public string GetPrincipalSubjects(IEnumerable<BaseListItemModel> subjList, bool showActual, long exclSubjID)
        {
            int iCount = 0;
            StringBuilder sterActual = new StringBuilder();
            StringBuilder sterDetail = new StringBuilder();
            // Set when a principal item matches exclSubjID; later items are then skipped and the
            // method returns empty.
            bool isExclAhead = false;

            foreach (BaseListItemModel it in subjList)
            {
                if (it.IsPrincipalSubj && !isExclAhead)
                {
                    if (it.ID == exclSubjID)
                    {
                        isExclAhead = true;
                    }

                    // Example: principals A, B, C, D give "A, B, et al."; D adds nothing because
                    // iCount stays at 3.
                    if (iCount == 0)
                    {
                        sterActual.Append(it.TempStr);
                        sterDetail.Append(it.DISPLAYNAME);
                        iCount += 1;
                    }
                    else if (iCount == 1)
                    {
                        sterActual.Append("; ");
                        sterActual.Append(it.TempStr);
                        sterDetail.Append(", ");
                        sterDetail.Append(it.DISPLAYNAME);
                        iCount += 1;
                    }
                    else if (iCount == 2)
                    {
                        sterActual.Append("; et al.");
                        sterDetail.Append(", et al.");
                        iCount += 1;
                    }
                }
            }

            if (!isExclAhead)
            {
                // A true showActual returns the DISPLAYNAME form; otherwise the TempStr form is
                // returned.
                if (showActual)
                {
                    if (!string.IsNullOrEmpty(sterDetail.ToString()))
                    {
                        return " - " + sterDetail.ToString();
                    }
                }
                else if (!string.IsNullOrEmpty(sterActual.ToString()))
                {
                    return " - " + sterActual.ToString();
                }
            }

            // Reached when no principal subject exists, or when one matched exclSubjID.
            return string.Empty;
        }
    }
}
