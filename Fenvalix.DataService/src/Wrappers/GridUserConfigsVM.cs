/*
 * Exposes a GridUserConfigs model's GridColumns list as a change-tracking collection of
 * GridColumnsVM wrappers, one wrapper per model entry.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using System;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Fenvalix.DataService.Wrappers
{
    //-- Begin Code 
    public class GridUserConfigsVM : ModelWrapper<GridUserConfigs>
    {
        public GridUserConfigsVM(GridUserConfigs model) : base(model)
        {
        }
        #region Collections

        //-- Begin Code 
        public ChangeTrackingCollection<GridColumnsVM>  GridColumns {get; set; }
        protected override void InitializeCollectionProperties(GridUserConfigs model)
        {
            // A null list throws ArgumentException, but an empty list is accepted and gives an
            // empty collection.
            if (model.GridColumns == null) { throw new System.ArgumentException("GridColumns cannot be null"); }
            GridColumns = new ChangeTrackingCollection<GridColumnsVM>(model.GridColumns.Select(e => new GridColumnsVM(e)));
            // Runs after the assignment, because it pairs the newly built wrapper collection with
            // the model's own list.
            RegisterCollection(GridColumns, model.GridColumns);
        }
        //-- End Code 
        #endregion
    }
    //-- End Code
}
