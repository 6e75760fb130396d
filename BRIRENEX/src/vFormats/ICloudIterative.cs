/*
 * Add returns an object; items leave by index, by reference or through Clear.
 */
namespace BRIRENEX.vFormats
{
    public interface ICloudIterative
    {                
        object Add();

        void RemoveAt(int index);

        void Clear();

        void Remove(object item);        
    }
}
