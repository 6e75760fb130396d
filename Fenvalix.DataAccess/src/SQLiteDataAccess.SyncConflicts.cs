using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Fenvalix.Common;
using Dapper;

namespace Fenvalix.DataAccess
{
	public partial class SQLiteDataAccess
	{      
      /// <summary>Determine if there are any file link conflicts between the names of external files associated with two specified Fenvalix files during a data sync. [a004;a015]</summary>
      /// <returns>List of conflicts</returns>
      public List<string> GetSyncConflicts(ESyncType syncType, long fenvalixID1, long fenvalixID2)
      {
        var returnValue = new List<string>();
        try
				{
					// The pair is normalised so every query gets the same (lower, higher) order
					// whichever way the caller passed the IDs; the row columns clz1/sync1 then
					// belong to the lower ID and clz2/sync2 to the higher.
					var lowerID = Math.Min(fenvalixID1, fenvalixID2);
					var higherID = Math.Max(fenvalixID1, fenvalixID2);

					// Comparing a file with itself cannot produce a conflict, so an empty list is
					// returned without touching the database.
					if (lowerID == higherID)
					{
						// Nothing to do.
						return returnValue;
					}

					// The remaining checks are done primarily for a001 and onward.  NOTE: a001 - a003 were not put into production.
					var conflictCheck1 = GetSync1Conflicts((int)syncType, lowerID, higherID);
					if (conflictCheck1 != null && conflictCheck1.Count() != 0)
					{
              // There are duplicate IDs.  We'll display IDs for all

						foreach (var row in conflictCheck1)
						{
							// The rows are dynamic, so these casts fail at run time if a query
							// returns a column of another type or a null; that exception lands in
							// the catch below.
							var rinLower = (long)row.clz1;
							var rinUpper = (long)row.clz2;
              var comparisonValueLower = (string)row.sync1.ToString();
              var comparisonValueUpper = (string)row.sync2.ToString();
							var path = (string)row.filepath.ToString();

							returnValue.Add($"Conflicting external Record IDs (RINs) for {syncType.MemberName()}: {comparisonValueLower} [{rinLower.ToString()}] / {comparisonValueUpper} [{rinUpper.ToString()}] in {path}.");
						}
					}

					// The unique-ID check runs only when the record-ID check found nothing, so its
					// messages never appear alongside record-ID conflicts.
					if (returnValue.Count == 0)
					{
						var conflictCheck2 = GetUniqueSyncConflicts((int)syncType, lowerID, higherID);
						if (conflictCheck2 != null && conflictCheck2.Count() != 0)
						{
							// There is a duplicated ID in a File / Record comparison, meaning two separate rows for the same ID.

							foreach (var row in conflictCheck2)
							{
								var id1 = (long)row.clz1;
								var id2 = (long)row.clz2;
								var at = (string)row.sync1.ToString();
								var comparisonValueUpper = (string)row.sync2.ToString();
								var path = (string)row.filepath.ToString();

								returnValue.Add($"Conflicting external IDs for {syncType.MemberName()}s  {id1.ToString()} & {id2.ToString()} in {path}.");
							}
						}
					}

					// The remaining checks always run, so a single call can report conflicts of
					// several kinds at once.
					var conflictCheck3 = GetSync2Conflicts((int)syncType, lowerID, higherID);
					if (conflictCheck3 != null && conflictCheck3.Count() != 0)
					{
						// There are duplicate User IDs.

						foreach (var row in conflictCheck3)
						{                      
							var uidLower = (long)row.clz1;
							var uidUpper = (long)row.clz2;
              var comparisonValueLower = (string)row.sync1.ToString();
              var comparisonValueUpper = (string)row.sync2.ToString();
							var path = (string)row.filepath.ToString();

							returnValue.Add($"Conflicting external User IDs for {syncType.MemberName()}s: {comparisonValueLower} [{uidLower.ToString()}] / {comparisonValueUpper} [{uidUpper.ToString()}] in {path}.");
						}
					}

					var conflictCheck4 = GetSync3Conflicts((int)syncType, lowerID, higherID);
					if (conflictCheck4 != null && conflictCheck4.Count() != 0)
					{
                      // There are duplicates in AFNs.

						foreach (var row in conflictCheck4)
						{
							var afnLower= (long)row.clz1;
							var afnUpper = (long)row.clz2;
              var comparisonValueLower = (string)row.sync1.ToString();
              var comparisonValueUpper = (string)row.sync2.ToString();
							var path = (string)row.filepath.ToString();

							returnValue.Add($"Conflicting AFN values for {syncType.MemberName()}s: {comparisonValueLower} [{afnLower.ToString()}] / {comparisonValueUpper} [{afnUpper.ToString()}] in {path}.");
						}
					}

					var conflictCheck5 = GetSync4Conflicts((int)syncType, lowerID, higherID);
					if (conflictCheck5 != null && conflictCheck5.Count() != 0)
					{

				       // There are duplicated IDs in one or both table entries resulting from the paths being different OR due to IDs having been created in data sync prior to a004.

						foreach (var row in conflictCheck5)
						{
							var idLower = (long)row.clz1;
							var idUpper = (long)row.clz2;
              var comparisonValueLower = (string)row.sync1.ToString();
              var comparisonValueUpper = (string)row.sync2.ToString();
							var path = (string)row.filepath.ToString();

							returnValue.Add($"Conflicting FSFT IDs for {syncType.MemberName()}s: {comparisonValueLower} [{idLower.ToString()}] / {comparisonValueUpper} [{idUpper.ToString()}] in {path}.");
						}
					}

					// Each check only appends to the list; message order follows the order of
					// these calls.
					var conflictCheck6 = GetUidConflicts((int)syncType, lowerID, higherID);
					if (conflictCheck6 != null && conflictCheck6.Count() != 0)
					{

				     // THere are duplicated IDs in one or both table entries resulting from the paths being different OR due to IDs having been created in data sync prior to a004.

						foreach (var row in conflictCheck6)
						{
							var idLower = (long)row.clz1;
							var idUpper = (long)row.clz2;
              var comparisonValueLower = (string)row.sync1.ToString();
              var comparisonValueUpper = (string)row.sync2.ToString();
              var path = (string)row.filepath.ToString();

							returnValue.Add($"Conflicting UIDs for {syncType.MemberName()}s: {comparisonValueLower} [{idLower.ToString()}] / {comparisonValueUpper} [{idUpper.ToString()}] in {path}.");
						}
					}
				}
				catch (Exception ex)
				{
					// On failure the user is shown a dialog, and the list gets one error line
					// added to any conflicts already collected. A non-empty list therefore does
					// not always mean that conflicts were found.
					LogUtil.LogException(ex);
					_DialogService.ShowExceptionMessage("Unable to complete the check of external file links.", "Contact Fenvalix support.", ex, true, null);
					returnValue.Add("An error interrupted the check for external file link conflicts.  Cannot continue.");
					return returnValue;
				}

				// An empty list means that every check ran and none found a conflict.
				return returnValue;      
      }      
    }
}
