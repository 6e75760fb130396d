/*
 * A plain holder for one item's text, readable and settable.
 */
namespace Fenvalix.MainApp
{
    using DevExpress.Xpf.Core;

    using Fenvalix.Common;
    using System.Windows;

    public class FolderItem
    {
        public string Text
        {
            get;
            set;
        }
    }
}
