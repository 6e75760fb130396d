/*
 * Attaches to a tree list view and, whenever its DataProvider property is set, installs a
 * CustomAsyncChildNodeSelector built from that provider as the view's child node selector.
 */
using DevExpress.Mvvm.UI.Interactivity;
using DevExpress.Xpf.Grid;
using System.Windows;

namespace Fenvalix.MainApp
{
    public class FileSystemChildBehavior : Behavior<TreeListView>
    {

        public static readonly DependencyProperty DataProviderProperty =
            DependencyProperty.Register("DataProvider", typeof(IDataProvider),
                typeof(FileSystemChildBehavior), new PropertyMetadata(null, (s, e) => ((FileSystemChildBehavior)s).OnDataProviderChanged(e)));
        public IDataProvider DataProvider
        {
            get { return (IDataProvider)GetValue(DataProviderProperty); }
            set { SetValue(DataProviderProperty, value); }
        }
        void OnDataProviderChanged(DependencyPropertyChangedEventArgs e)
        {
            // Setting the provider to null keeps the previously installed selector.
            if (e.NewValue == null)
                return;
            AssociatedObject.ChildNodesSelector = new CustomAsyncChildNodeSelector(DataProvider);
        }
    }
}
