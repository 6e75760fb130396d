/*
 * Adds an IsValid flag to revertible change tracking and property-change notification.
 */
using System.ComponentModel;

namespace Fenvalix.DataService.Wrappers
{
    public interface IValidatableTrackingObject : IRevertibleChangeTracking, INotifyPropertyChanged
        {
        bool IsValid { get; }
        }
}
