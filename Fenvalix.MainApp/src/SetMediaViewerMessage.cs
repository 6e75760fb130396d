namespace Fenvalix.MainApp
{
    // Sent to tell MediaViewer to invoke EnableMediaButtons
    class SetMediaViewerMessage
    {
    }
}
