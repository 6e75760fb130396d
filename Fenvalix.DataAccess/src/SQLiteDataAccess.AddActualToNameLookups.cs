/*
 * Finds the id of a name in one of four name lookup tables, chosen by table number, and inserts
 * the name with its subject type when the lookup returns no id. A lookup failure is only logged
 * and returns null. An insert failure is logged, shown to the user and also returns null, so
 * callers cannot tell the two failures apart.
 */
using Fenvalix.Common;

namespace Fenvalix.DataAccess;

public partial class SQLiteDataAccess
{

    public long? AddActualToNameLookups(string nameText, int subjectType, int tableNum)
    {
        long? nameId;
        // Empty text returns 0 without querying or inserting. Null text is not caught here and
        // goes on to the lookup.
        if (nameText == "")
            return 0;

        // Check if the name already exists in table
        try
        {
            nameId = GetNameIDfromText(nameText, subjectType, tableNum);
        }
        catch (System.Exception e)
        {
            LogUtil.LogException(e);
            nameId = null;
            return nameId;
        }

        // A positive id means the name already exists. A value of zero or less skips both this
        // return and the insert and comes back unchanged at the end.
        if (nameId.HasValue && nameId.Value > 0)
            return nameId;

        // If we get here without an id, the name is unique so insert it into the target table
        if (!nameId.HasValue)
        {
            try
            {
                // Each case builds the matching entity with the same two fields, and the insert's
                // result becomes the returned id.
                switch (tableNum)
                {
                    case 1:
                        NAME1LOOKUP name1Lookup = new NAME1LOOKUP
                        {
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjectType
                        };
                        nameId = InsertRecord(name1Lookup);
                        break;
                    case 2:
                        NAME2LOOKUP name2Lookup = new NAME2LOOKUP
                        {
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjectType
                        };
                        nameId = InsertRecord(name2Lookup);
                        break;
                    case 3:
                        NAME3LOOKUP name3Lookup = new NAME3LOOKUP
                        {
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjectType
                        };
                        nameId = InsertRecord(name3Lookup);
                        break;
                    case 4:
                        NAME4LOOKUP name4Lookup = new NAME4LOOKUP
                        {
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjectType
                        };
                        nameId = InsertRecord(name4Lookup);
                        break;
                    // Any table number outside 1 to 4 leaves nameId null, so the method returns
                    // null without inserting.
                    default:
                        LogUtil.Log("Dataservice.AddNewName: Invalid name table index value.", ELogPriority.Error);
                        break;
                }
            }
            catch (System.Exception e)
            {
                LogUtil.LogException(e);
                // Unlike a lookup failure, an insert failure is also reported to the user through
                // the dialog service.
                _DialogService.ShowExceptionMessage("An attempt to update the subject details failed.", "Contact Fenvalix support.", e.Message, true, null);
                return null;
            }
        }

        return nameId;
    }
}
