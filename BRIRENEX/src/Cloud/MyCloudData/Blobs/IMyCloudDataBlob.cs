using System.IO;

namespace BRIRENEX.Cloud.MyCloudData.Blobs
{
    /// <summary>
    /// A binary field of an entity, read and written through the service.
    /// </summary>
    public interface IMyCloudDataBlob
    {
        bool HasData { get; }

        Stream GetStream();

        void SetStream(Stream newStream);
    }
}
