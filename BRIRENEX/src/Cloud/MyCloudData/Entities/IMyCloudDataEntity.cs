/*
 * Reads and writes entity fields by name with a caller-chosen type, and returns blob fields as
 * MyCloudDataBlob objects.
 */
using BRIRENEX.Cloud.MyCloudData.Blobs;

namespace BRIRENEX.Cloud.MyCloudData.Entities {
    public interface IMyCloudDataEntity {
        T GetValue<T>(string fieldName);

        void SetValue<T>(string fieldName, T value);

        MyCloudDataBlob GetBlobField(string name);
    }
}
