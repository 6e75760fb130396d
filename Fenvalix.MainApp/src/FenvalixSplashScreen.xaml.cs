using System.Windows;
using DevExpress.Xpf.Core;

namespace Fenvalix.MainApp
{
    public partial class FenvalixSplashScreen : SplashScreenWindow
    {
        public FenvalixSplashScreen()
        {
            InitializeComponent();
        }
    }

    public class ClzBusyIndicatorViewModel : DevExpress.Mvvm.DXSplashScreenViewModel
    {
        public ClzBusyIndicatorViewModel()
            : base()
        {
            base.Copyright = string.Empty;
        }
    }
}
