/*
 * Gives a component a settable untyped parent and a read-only LiveContacts reference.
 */
using BRIRENEX.Cloud.LiveContacts;

namespace BRIRENEX.Cloud.LiveContacts
{
    public interface ILiveContactsComponent
    {
        object Parent { get; set; }
        LiveContacts LiveContacts { get; }
    }
}
