/*
 * Handle to one binary field of one entity, addressed by table id, entity id and field name; it
 * holds no bytes itself, so GetStream asks the service on every call and SetStream saves at once.
 */
using System.IO;

namespace BRIRENEX.Cloud.MyCloudData.Blobs
{
    public class MyCloudDataBlob : IMyCloudDataBlob
    {
        private readonly long entityId;
        private readonly string fieldName;
        private readonly int tableId;
        internal MyCloudDataBlob(int tableId, long entityId, string fieldName, bool hasData)
        {
            this.tableId = tableId;
            this.entityId = entityId;
            this.fieldName = fieldName;
            HasData = hasData;
        }

        public bool HasData { get; protected set; }

        public Stream GetStream()
        {
            return MyCloudDataContext.Service.GetBlob(tableId, entityId, fieldName);
        }

        public void SetStream(System.IO.Stream newStream)
        {
            // Reading Length needs a seekable stream; an empty stream marks the blob as having no
            // data.
            HasData = newStream.Length > 0;
            MyCloudDataContext.Service.SaveBlob(tableId, entityId, fieldName, newStream);
        }

        public override string ToString()
        {
            if (!HasData) return "[Empty blob]";
            return "[Binary data]";
        }
    }
}
