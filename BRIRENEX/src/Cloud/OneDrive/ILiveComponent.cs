/*
 * Extends ICloudComponent with a read-only OneDrive reference.
 */
namespace BRIRENEX.Cloud.OneDrive
{
   public interface ILiveComponent:Cloud.Base.ICloudComponent
   {
       OneDrive OneDrive { get; }
   }
}
