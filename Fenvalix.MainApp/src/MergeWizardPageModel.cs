/*
 * Holds one wizard page's title, hosted panel and page number, and raises a change notification
 * after each assignment so bound wizard controls refresh.
 */
using System.Windows.Controls;
using DevExpress.Mvvm;

namespace Fenvalix.MainApp
{
    public class MergeWizardPageModel : BindableBase
    {

        private string title;
        public string Title
        {
            get { return title; }
            set
            {
                title = value;
                // Notifies even when the value is unchanged, and the merge wizard's Next and
                // Finish handlers compare this title to the literal "Selection Page".
                RaisePropertyChanged("Title");
            }
        }

        private UserControl panelControl;
        public UserControl PanelControl
        {
            get { return panelControl; }
            set
            {
                panelControl = value;
                RaisePropertyChanged("PanelControl");
            }
        }

        private int pageNo;
        public int PageNo
        {
            get { return pageNo; }
            set
            {
                pageNo = value;
                RaisePropertyChanged("PageNo");
            }
        }
    }
}
