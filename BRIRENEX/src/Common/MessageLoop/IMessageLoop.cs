/*
 * Three handlers for a thread's start, each message and its closing, all taking a sender and a
 * MessagePacket.
 */
namespace BRIRENEX.Common.MessageLoop
{
    public interface IMessageLoop
    {
        void ThreadStartedProc(object sender, MessagePacket msg);
        void ThreadMessageProc(object sender, MessagePacket msg);
        void ThreadClosingProc(object sender, MessagePacket msg);
    }
}
