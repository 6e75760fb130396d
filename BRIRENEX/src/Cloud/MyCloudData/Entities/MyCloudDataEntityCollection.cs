/*
 * Unit of work for one table: new and edited entities are gathered here, MarkAsDeleted queues ids
 * for removal, and Save pushes all of them through MyCloudDataContext.Service.
 */
using System.Collections.ObjectModel;
using System.Linq;

namespace BRIRENEX.Cloud.MyCloudData.Entities
{
    public class MyCloudDataEntityCollection : Collection<MyCloudDataEntity>
    {
        private readonly Collection<long> markedAsDeleted;

        public MyCloudDataEntityCollection(int tableId)
        {
            TableId = tableId;
            markedAsDeleted = new Collection<long>();
        }

        public int TableId { get; private set; }

        /// <summary>
        /// Saves each entity in turn, then sends the deletions in one batch; afterwards the
        /// collection and the delete list are emptied, so a second Save sends nothing. If a service
        /// call throws, neither is cleared.
        /// </summary>
        public void Save()
        {
            foreach (var dataEntity in this)
            {
                if (dataEntity.Id == 0)
                {
                    // The returned id replaces 0, and continue skips the update so a new entity is
                    // not also sent as changed.
                    dataEntity.Id = MyCloudDataContext.Service.AddEntity(dataEntity);
                    continue;
                }

                if (dataEntity.HasChanged)
                {
                    MyCloudDataContext.Service.UpdateEntity(dataEntity);
                }
            }

            Clear();

            if (markedAsDeleted.Any())
            {
                MyCloudDataContext.Service.DeleteEntities(TableId, markedAsDeleted);
            }

            markedAsDeleted.Clear();
        }

        public MyCloudDataEntity CreateNew()
        {
            var mydataentity = new MyCloudDataEntity(TableId);
            Add(mydataentity);
            return mydataentity;
        }

        public void MarkAsDeleted(long entityId)
        {
            markedAsDeleted.Add(entityId);
        }
    }
}
