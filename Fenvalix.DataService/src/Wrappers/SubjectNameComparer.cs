/*
 * Orders SubjListItemModel values by Name1. When Name1 ties and either item is a Primary subject,
 * it breaks the tie with Name2, then Name4, then Name3. Null names compare as empty strings, and
 * the result is reduced to 1, -1 or 0.
 */
using Fenvalix.Common;
using System;
using System.Collections.Generic;

namespace Fenvalix.DataService.Wrappers
{
    public class SubjectNameComparer : IComparer<object>
    {
        public int Compare(object x, object y)
        {
            //0 = equal, < 0 x comes before y, > 0 x comes after y
            int comparisonResult = 0;
            string fullName1 = string.Empty;
            string fullName2 = string.Empty;
            string fName = string.Empty;
            string fName2 = string.Empty;
            string lName = string.Empty;
            string lName2 = string.Empty;
            string desigName = string.Empty;
            string desigName2 = string.Empty;
            SubjListItemModel item1PSN = null;
            SubjListItemModel item2PSN = null;

            // Any other type for x makes the result 0. x must be non-null. When x is a
            // SubjListItemModel, y must be one too or null; any other type makes the cast throw
            // InvalidCastException, and a null y leads to 0.
            if (x.GetType() == typeof(SubjListItemModel))
            {
                item1PSN = (SubjListItemModel)x;
                item2PSN = (SubjListItemModel)y;
            }
            else
            {
                comparisonResult = 0;
            }

            if (item1PSN != null && item2PSN != null)
            {
                fullName1 = (item1PSN.Name1 == null) ? "" : item1PSN.Name1;
                fullName2 = (item2PSN.Name1 == null) ? "" : item2PSN.Name1;

                comparisonResult = fullName1.CompareTo(fullName2);

                // The switch selects Primary when the first item is Primary and the type of the
                // second item otherwise. When neither is Primary, the Name1 tie stands and the
                // result is 0.
                if (comparisonResult == 0 )
                {
                    // Ties are broken further when either item is a Primary subject.
                    switch ((ESubjectType)item1PSN.SUBJECTTYPE == ESubjectType.Primary ? ESubjectType.Primary : (ESubjectType)item2PSN.SUBJECTTYPE)
                    {
                        case ESubjectType.Primary:
                            fName = (item1PSN.Name2 == null) ? "" : item1PSN.Name2;
                            fName2 = (item2PSN.Name2 == null) ? "" : item2PSN.Name2;

                            comparisonResult = fName.CompareTo(fName2);

                            if (comparisonResult == 0)
                            {
                                desigName = (item1PSN.Name4 == null) ? "" : item1PSN.Name4;
                                desigName2 = (item2PSN.Name4 == null) ? "" : item2PSN.Name4;

                                comparisonResult = desigName.CompareTo(desigName2);

                                if (comparisonResult == 0)
                                {
                                    lName = (item1PSN.Name3 == null) ? "" : item1PSN.Name3;
                                    lName2 = (item2PSN.Name3 == null) ? "" : item2PSN.Name3;

                                    comparisonResult = lName.CompareTo(lName2);
                                }
                            }
                            break;

                        default:
                            break;
                    }
                }
            }

            // Maps the string comparison result to 1, -1 or 0.
            if (comparisonResult > 0)
            {
                return (1);
            }
            else if (comparisonResult == -1)
            {
                return (-1);
            }
            else
            {
                return 0;
            }
        }
    }
}
