/*
 * Placeholder user control that only loads its markup and records the editor screen type of the
 * owner it sits in.
 */
using Fenvalix.Common;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for emptyView.xaml
    /// </summary>
    public partial class emptyView : UserControl
    {
        private EClzScreenTypes _OwnerEditorType;
        public EClzScreenTypes OwnerEditorType
        {
            get => _OwnerEditorType; 
            set { _OwnerEditorType = value; }
        }

        public emptyView()
        {
            InitializeComponent();
        }
    }
}
