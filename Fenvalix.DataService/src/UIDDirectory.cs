/*
 * Maps each GUID parsed from a row's identifier string to that row number, so a row can be found
 * from any of its GUIDs and clashes between rows are logged.
 */
using System;
using System.Collections.Generic;
using Fenvalix.Common;

namespace Fenvalix.DataService;

public class UIDDirectory
{
    public Dictionary<Guid, int> UIDDict { get; set; }

    public UIDDirectory()
    {
        UIDDict = new Dictionary<Guid, int>();
    }

    //--returns true if all (partial) valid SUIDS encountered. No duplicates
    public bool Add(string uidStr,int rowID)
    {
        var guidArray = UIDUtils.GetGuidArrayFromString(uidStr);
        var noErrors = true;

        // Each GUID is handled on its own. An unseen GUID is mapped to rowID, and one already
        // mapped to the same row is accepted. One mapped to another row is logged as an error and
        // keeps its first mapping, while later GUIDs are still added.
        foreach (var guid in guidArray)
        {
            if (UIDDict.ContainsKey(guid))
            {
                var existingID = UIDDict[guid];
                if (rowID != existingID)
                {
                    LogUtil.Log($"Duplicate universal record IDs exist for Guid {guid.ToString()}:   {existingID.ToString()},  {rowID.ToString()}", ELogPriority.Error);
                    noErrors = false;
                }
            }
            else
            {
                UIDDict.Add(guid, rowID);
            }
        }
        return noErrors;
    }

    //--used in the UI Sandbox
    public int FindRowNo(string guidVals)
    {
        var guidArray = UIDUtils.GetGuidArrayFromString(guidVals);

        // The first parsed GUID found in the directory decides the row; the result is -1 when none
        // is found.
        foreach (var guid in guidArray)
        {
            if (UIDDict.ContainsKey(guid))
                return UIDDict[guid];
        }
        return -1; //--not found in directory
    }
}
