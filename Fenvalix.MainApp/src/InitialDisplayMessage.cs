/*
 * Carries only a screen type, which defaults to the enum's zero value.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;

    public class InitialDisplayMessage
    {
        public EClzScreenTypes ScreenType { get; set; }
    }
}
