/*
 * Wraps a news item list model and exposes its items as a ChangeTrackingCollection of
 * NewsItemModelVM. That collection is built from the model's list and registered with the base in
 * the InitializeCollectionProperties override.
 */
using System;
using System.Linq;
using System.Windows;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class NewsItemListVM : ModelWrapper<Fenvalix.Models.NewsItemList>
    {
        public NewsItemListVM(Fenvalix.Models.NewsItemList model) : base(model) { }

        public ChangeTrackingCollection<NewsItemModelVM> Items { get; set; }

        protected override void InitializeCollectionProperties(Fenvalix.Models.NewsItemList model)
        {
            // A null list throws ArgumentException, while an empty list passes and yields an empty
            // collection.
            if (model.Items == null)
            {
                throw new ArgumentException("Items cannot be null");
            }
            // Each model item gets its own NewsItemModelVM wrapper.
            Items = new ChangeTrackingCollection<NewsItemModelVM>(model.Items.Select(e => new NewsItemModelVM(e)));
            // Gives the base both the wrapper collection and the model's own list.
            RegisterCollection(Items, model.Items);
        }
    }
}
