/*
 * Wraps an EventTypesModel and turns its EventTypes list into a ChangeTrackingCollection of
 * EVENTTYPELOOKUPVM wrappers, one per item. That collection is registered with the base against
 * the model's list.
 */
using Fenvalix.Models;
using System;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    public class EventTypesModelVM : ModelWrapper<EventTypesModel>
    {
        public EventTypesModelVM(EventTypesModel model)
        :base(model){ }

        public ChangeTrackingCollection<EVENTTYPELOOKUPVM> EventTypes { get; set; }

        protected override void InitializeCollectionProperties(EventTypesModel model)
        {
            // A null list throws ArgumentException before any wrapper is built.
            if (model.EventTypes == null) throw new ArgumentException("EventTypes cannot be null");
            EventTypes = new ChangeTrackingCollection<EVENTTYPELOOKUPVM>(
                model.EventTypes.Select(e => new EVENTTYPELOOKUPVM(e)));
            RegisterCollection(EventTypes, model.EventTypes);
        }
    }
}
