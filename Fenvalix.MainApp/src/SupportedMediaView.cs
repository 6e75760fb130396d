/*
 * Groups a view model with its current file path and viewer type.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public class SupportedMediaView
    {
       public ViewVM viewVM { get; set; }
        public string currentFilePath { get; set; }

        public EMediaViewTypes viewerType { get; set; }

        public SupportedMediaView() { }
    }
}
