/*
 * Satisfies IDetailsPanel with empty ReleaseSelections and Cleanup, so calling either changes
 * nothing; all other setup comes from InitializeComponent.
 */
using System.ComponentModel.Composition;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for LinkDetailsPanel.xaml
    /// </summary>
    public partial class LinkDetailsPanel : UserControl, IDetailsPanel
    {
        public LinkDetailsPanel()
        {
            InitializeComponent();
        }
        public void ReleaseSelections()
        {
        }
        public void Cleanup()
        {

        }
    }
}
