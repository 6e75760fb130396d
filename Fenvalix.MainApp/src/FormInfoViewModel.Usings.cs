using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Dialogs;

using Fenvalix.Common;
using Fenvalix.Common.Ioc;

using Fenvalix.DataService;

namespace Fenvalix.MainApp
{
    public partial class FormInfoViewModel : FenvalixPanelViewModel
    {
    }
}
