/*
 * Picks a tree row's icon from its FileSystemItem type: drives get a disk image, folders an open
 * or closed folder image depending on expansion, and any other type a file image.
 */
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Grid.TreeList;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    public class FileSystemNodeImageSelector : TreeListNodeImageSelector
    {
        public override ImageSource Select(TreeListRowData rowData)
        {
            var item = rowData.Row as FileSystemItem;
            // Rows whose data is not a FileSystemItem show no icon.
            if (item == null)
                return null;

            if (item.ItemType == "Drive")
            {
                return FileSystemImages.DiskImage;
            }
            if (item.ItemType == "Folder")
            {
                if (!rowData.IsExpanded)
                    return FileSystemImages.ClosedFolderImage;
                return FileSystemImages.OpenedFolderImage;
            }
            return FileSystemImages.FileImage;
        }
    }
}
