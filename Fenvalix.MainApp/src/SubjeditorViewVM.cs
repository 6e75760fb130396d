using Fenvalix.Common;
using System;
using System.Windows.Controls;
using System.Windows.Data;

namespace Fenvalix.MainApp 
{ 
    /// <summary>
    /// Contains important info tied to the View itself, that ViewModels need to keep track of to perform their operations...like setting up ItemSource Bindings or Column setup Strings...
    /// </summary>
    public class SubjEditorViewVM : ViewVM
    {
        /// <summary>
        /// Per-tab view settings that view models read to build item, selection and column
        /// bindings. The columns in CustomColumns and DefaultColumns are given as strings.
        /// </summary>
        public EListControlTypes ViewListType { get; set; }
        public EChildListTabType ViewTabType { get; set; }
        public string CustomColumns { get; set; }
        public string DefaultColumns { get; set; }
        public ContextMenu GridItemContextMenu { get; set; }
        public UserControl TabContentControl { get; set; }
        public Type TabContentType { get; set; }
        public Binding ItemsBinding { get; set; }
        public Binding SelectionsBinding { get; set; }
        public Binding ColumnsBinding { get; set; }
    }
}
