/*
 * Declares one yes-or-no duplicate check on a TreeGridRecordVM.
 */
using Fenvalix;

namespace Fenvalix.DataService.Wrappers
    {
    public interface IModelLookupService
        {
        bool HasDuplicateRecID (TreeGridRecordVM model);
        }
    }
