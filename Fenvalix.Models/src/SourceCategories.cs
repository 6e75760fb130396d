/*
 * Wraps a list of source category lookups; the list is null until assigned.
 */
namespace Fenvalix.Models
{
    using System.Collections.Generic;

    public class SourceCategories
    {
        public List<SOURCECATEGORYLOOKUP> Categories { get; set; }
    }
}
