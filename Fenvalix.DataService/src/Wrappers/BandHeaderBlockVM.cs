/*
 * Wraps a BandHeaderBlock model and exposes its BandedPages list as a change-tracking collection
 * of GridBandedPageVM wrappers, which InitializeCollectionProperties builds and registers with the
 * ModelWrapper base.
 */
using Fenvalix.Models;
using System;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    public class BandHeaderBlockVM : ModelWrapper<BandHeaderBlock>
    {
        public BandHeaderBlockVM(BandHeaderBlock model) : base(model) { }
        public ChangeTrackingCollection<GridBandedPageVM> BandedPages { get; set; }
        protected override void InitializeCollectionProperties(BandHeaderBlock model)
        {
            // A null list is rejected with ArgumentException, while an empty list gives an empty
            // collection.
            if (model.BandedPages == null)
            {
                throw new ArgumentException(
                $"{nameof(model.BandedPages)} cannot be null");
            }

            BandedPages = new ChangeTrackingCollection<GridBandedPageVM>(
                model.BandedPages.Select(e => new GridBandedPageVM(e)));
            RegisterCollection(BandedPages, model.BandedPages);
        }
    }
}
