using System;
using System.Windows.Documents;
using System.Collections.Generic;
using System.Windows;
using DevExpress.Xpf.Core;
using DevExpress.Mvvm;

namespace Fenvalix.Common
{
    public static class ThemeManagerService
    {

        /* There are issues with the Dev Express applicationthemename */
        /* First of all, if we change it in the app.xaml, after first use */
        /* We still cannot programmatically access the value from our code */
        /* Second, if we want to alter the theme programmatically, we must save */
        /* the new ThemeName in Fenvalix Settings, NOT in Dev Express, so we can */
        /* keep some control on what values we get */

        public static string CurrentThemeName {get; set; } = "";
        /// <summary>
        /// Maps display names, listed by GetSupportedThemes and stored as CurrentThemeName, to the
        /// theme names applied through ApplicationThemeHelper. CurrentThemeName must be empty or
        /// one of these keys, or GetActualThemeName throws.
        /// </summary>
        private static readonly Dictionary<string, string> themesDict = new Dictionary<string, string>()
        {
            {"Default theme", "FenvalixTheme1"},
            {"Win 11 Light", "FenvalixThemeWin11Light"},
            {"Win 10 Light", "FenvalixWinLight"},
            {"Light Blue", "FenvalixThemeVS19Blue"},
            {"Dark Gray", "FenvalixThemeO19DG"},
            {"Dark Black", "FenvalixThemeO19Black"},
            {"Win 11 Dark", "FenvalixThemeWin11Dark"},
            {"Win 10 Dark", "FenvalixWinDark"},
            {"Dark High Contrast", "FenvalixThemeO19HC"}
        };

        public static List<string> GetSupportedThemes()
        {
            List<string> result = new List<string>();

            foreach(var theme in themesDict)
            {
                result.Add(theme.Key);
            }

            return result;
        }

        public const string DefaultThemeName = "Default theme"; 

        public static string GetActualThemeName()
        {
            if (string.IsNullOrEmpty(CurrentThemeName))
            {
                 return themesDict[DefaultThemeName];
            }
            return themesDict[CurrentThemeName];
        }

        public static Theme GetCurrentTheme()
        {
             return ThemeManager.GetTheme(Application.Current.MainWindow);
        }

        /// <summary>
        /// Ignores empty names and names equal to the current one ignoring case. The change runs
        /// later on the dispatcher, so CurrentThemeName still holds the old value when this method
        /// returns.
        /// </summary>
        public static void SetCurrentTheme(string newThemeName)
        {

            string currentApplicationTheme =  ApplicationThemeHelper.ApplicationThemeName;

            if (Application.Current.MainWindow == null)
            {
                if (String.IsNullOrEmpty(currentApplicationTheme) || currentApplicationTheme == "Win11Light")
                {
                    return;
                }
            } //Added above to prevent crash @Launch 
              //Not sure why it does, but it set ApplicationThemeName to "Win11light" before the MainWindow is completed.  Thus a crash in the SetCurrentTheme function using MainWindow below.

            if (String.Compare(newThemeName, CurrentThemeName, true) != 0 && string.IsNullOrEmpty(newThemeName) == false)
            {
                var dispatcher = System.Windows.Application.Current.Dispatcher;

                //      see https://supportcenter.devexpress.com/ticket/details/t1052510/grid-and-treelist-the-application-crashes-when-saving-an-applicationthemehelper-theme
                //      Basically, we need to wait until dispatcher finishes its job, BEFORE changing the theme.  Time required to 
                //      change theme is roughly 1/1000 of a second.  Note that for the intial load of a theme from blank (settings have
                //      no theme) the apparent time is about 25 millisecs. BUT, if there is actually a saved theme in settings and this
                //      routine is called after MainWindow exists, we go on from one dispatcher to the next in very quick order.
                //      Since the Windows dispatcher does guarantee execution "no sooner" than the required time for a itcket, as long
                //      as the dispatcher designates a priority aftre Render, we're OK.

                dispatcher.BeginInvoke(new Action(() =>
                {
                    // Avoid crash when themes name in offense
                    if (!themesDict.ContainsKey(newThemeName) && string.IsNullOrEmpty(newThemeName) == false)
                    {
                        // Key lookup is case-sensitive, so a name that differs from a key only in
                        // case also falls back to the default theme.
                        newThemeName = DefaultThemeName;
                    }
                    CurrentThemeName = newThemeName;


                    DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName = themesDict[newThemeName];

                    DevExpress.Xpf.Core.ApplicationThemeHelper.SaveApplicationThemeName();

                    // Sent only after the new theme has been applied and saved.
                    DevExpress.Mvvm.MessengerExtensions.Send<string>(DevExpress.Mvvm.Messenger.Default, "THEME CHANGED");

                }), System.Windows.Threading.DispatcherPriority.Input, Array.Empty<object>());
            }

        }
    }
}
