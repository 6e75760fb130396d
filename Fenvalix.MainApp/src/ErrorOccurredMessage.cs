/*
 * Pairs a sender object with DevExpress PDF viewer ExceptionMessageEventArgs. Both start null.
 */
using DevExpress.Xpf.PdfViewer;

namespace Fenvalix.MainApp
{
    public class ErrorOccurredMessage
    {
        public object Sender { get; set; }
        public ExceptionMessageEventArgs ErrorArgs { get; set; }
    }
}
