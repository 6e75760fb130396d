/*
 * Holds one wizard page's title, its panel control and its page number, and raises a change
 * notification by name after each set so bound views refresh.
 */
using System;using System.Linq;using System.Text;using DevExpress.Mvvm;using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp;

public class ResearchImportPageModel : BindableBase
{

    private string title;
    public string Title 
    {
        get { return title; }
        set
        {
            title = value;
            RaisePropertyChanged("Title");
        }
    }

    private UserControl panelControl;

    public UserControl PanelControl
    {
        get { return panelControl; }
        set {
            panelControl = value;
            RaisePropertyChanged("PanelControl");
        }
    }

    private int pageNo;
    /// <summary>
    /// The wizard window's Next handler reads this value and refreshes the source research list
    /// when page 2 is current.
    /// </summary>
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
