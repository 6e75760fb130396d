/*
 * Code-behind for a details panel that only loads its XAML, and its IDetailsPanel members do
 * nothing.
 */
using System.Windows;
using System.Windows.Controls;
using Fenvalix.Common;
using Fenvalix.Models;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for GroupDetailsPanel.xaml
    /// </summary>
    public partial class GroupDetailsPanel : UserControl, IDetailsPanel
    {
        public GroupDetailsPanel()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The panel keeps no fields or selection state, so there is nothing to release.
        /// </summary>
        public void ReleaseSelections()
        {
            
        }

        #region Interface implementation
        public void Cleanup()
        {
        }
        #endregion
    }
}
