/*
 * Wraps a list of source category form lookups; the list is null until assigned.
 */
namespace Fenvalix.Models
{
    using System.Collections.Generic;

    public class SourceCategoryForms
    {
        public List<SOURCECATEGORYFORMLOOKUP> CategoryForms { get; set; }
    }
}
