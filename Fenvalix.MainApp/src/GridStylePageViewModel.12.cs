using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public partial class GridStylePageViewModel : FenvalixPanelViewModel
    {
    }
}
