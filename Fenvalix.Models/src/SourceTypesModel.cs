/*
 * Wraps a list of source type lookups; the list is null until assigned.
 */
namespace Fenvalix.Models
{
    using System.Collections.Generic;

    public class SourceTypesModel
    {
        public List<SOURCETYPELOOKUP> SourceTypes { get; set; }
    }
}
