/*
 * Builds the root items of a file tree: each logical drive from a new FileSystemHelper becomes a
 * FileSystemItem of type "Drive", collected once into an array at construction.
 */
using DevExpress.Mvvm;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace Fenvalix.MainApp
{
    public class DynamicNodeLoadingViewModel
    {
        public IEnumerable<FileSystemItem> Items { get; set; }
        public FileSystemHelper DataProvider { get; private set; }

        public DynamicNodeLoadingViewModel()
        {
            DataProvider = new FileSystemHelper();
            Items = DataProvider.GetLogicalDrives().Select(x => new FileSystemItem(x, "Drive", "", x)).ToArray();
        }
    }
}
