/*
 * Keeps the list of favourite navigation items, keyed by template code and taken from the
 * navigation item's ItemID.
 */
using System;
using System.Collections.Generic;

namespace Fenvalix.Common;

[Serializable]
public class Favorites
{
    public List<FavNavItem> FavNavItems { get; set; }

    public Favorites()
    {
        FavNavItems = new List<FavNavItem>();
    }
    /// <summary>
    /// Scans the list in order and returns the first item whose code matches, or null if none
    /// matches.
    /// </summary>
    public FavNavItem FindFavItem (long templateCode)
    {
        foreach (FavNavItem favItem in FavNavItems)
        {
            if (favItem.TemplateCode == templateCode)
                return favItem;
        }
        return null;
    }
    public void AddNewItem (NavTreeModel navItem)
    {
        // Checks for an existing code first, so adding the same navigation item twice leaves one
        // entry.
        FavNavItem favItem = FindFavItem(navItem.ItemID);
        if (favItem == null)
        {
            // Only TemplateCode is serialized, so after a load the NavModel reference is null and
            // must be set again.
            FavNavItem newItem = new() { TemplateCode = navItem.ItemID };
            newItem.NavModel = navItem;
            FavNavItems.Add(newItem);
        }
    }
    public void RemoveItem (NavTreeModel navItem)
    {
        // Stops after the first match, so this removes at most one entry.
        for (int i = 0; i < FavNavItems.Count; i++)
        {
            if (FavNavItems[i].TemplateCode == navItem.ItemID)
            {
                FavNavItems[i].NavModel = null;
                FavNavItems.RemoveAt(i);
                return;
            }
        }
    }
}
