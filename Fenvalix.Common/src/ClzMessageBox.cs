/*
 * A replacement for the WPF message box. Every Show overload funnels into ShowCore, which picks
 * the button set and captions, works out which button is default, plays the system sound for the
 * image, and then builds and shows a modal window in code. Overloads taking WPF enums convert to
 * and from the extended enums by member name, so each name used must exist in both enums or
 * Enum.Parse throws. The silent flag and URL colour are static and shared by all later calls until
 * changed or reset.
 */
using System;
using System.Media;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Fenvalix.Common
{
    /// <summary>
    /// What ClzMessageBox returns: the button clicked, None when the box was closed without one.
    /// </summary>
    public enum MessageBoxResultEx
    {
        /// <summary>
        /// This is what ShowCore returns when the window is closed without a button click.
        /// </summary>
        None,
        OK,
        Cancel,
        Abort,
        Retry,
        Ignore,
        Yes,
        No
    }

    /// <summary>
    /// A check box shown under the message ("do not ask again"); ButtonResponse keeps the answer
    /// given while it was shown.
    /// </summary>
    public class MsgBoxExCheckBoxData
    {
        public string CheckBoxText { get; set; }
        public bool CheckBoxIsChecked { get; set; }
        public MessageBoxResultEx ButtonResponse { get; set; }
    }

    public class MsgBoxExtendedFunctionality
    {
        /// <summary>
        /// When CheckBoxData is set, ShowCore adds the check box and writes its final state back
        /// into CheckBoxIsChecked.
        /// </summary>
        public MsgBoxExCheckBoxData CheckBoxData { get; set; }
    }

    /// <summary>
    /// The program's message box: a modal window with the message, an optional check box and the
    /// buttons of the chosen set. Closing it without a button gives None.
    /// </summary>
    public static class ClzMessageBox
    {
        /// <summary>
        /// Static, so silencing lasts for every later box in the process; it mutes only the sound,
        /// and the window still shows.
        /// </summary>
        private static bool isSilent;
        private static Color? urlForegroundColor;

        /// <summary>
        /// Blue unless set; kept unset until read, so resetting touches no WPF member.
        /// </summary>
        public static Color DefaultUrlForegroundColor
        {
            // Colors.Blue is read only when no colour has been set.
            get { return urlForegroundColor ?? Colors.Blue; }
            set { urlForegroundColor = value; }
        }

        public static void ResetToDefaults()
        {
            isSilent = false;
            urlForegroundColor = null;
        }

        public static void SetAsSilent(bool quiet)
        {
            isSilent = quiet;
        }

        public static MessageBoxResult Show(string msg, string title, MessageBoxButton buttons, MessageBoxImage image)
        {
            // Button1 makes the first button of the set the default.
            return Show(msg, title, null, buttons, image, MessageBoxButtonDefault.Button1);
        }

        public static MessageBoxResult Show(string msg, string title, MessageBoxButton buttons, MessageBoxImage image, MessageBoxButtonDefault defaultBtn)
        {
            return Show(msg, title, null, buttons, image, defaultBtn);
        }

        public static MessageBoxResult Show(string msg, string title, Window owner, MessageBoxButton buttons, MessageBoxImage image)
        {
            return Show(msg, title, owner, buttons, image, MessageBoxButtonDefault.Button1);
        }

        public static MessageBoxResult Show(string msg, string title, Window owner, MessageBoxButton buttons, MessageBoxImage image, MessageBoxResult defaultResult)
        {
            // The result is converted by name, so MessageBoxResult.Yes becomes
            // MessageBoxButtonDefault.Yes, which ShowCore resolves to the index of the Yes button.
            return Show(msg, title, owner, buttons, image, (MessageBoxButtonDefault)Enum.Parse(typeof(MessageBoxButtonDefault), defaultResult.ToString()));
        }

        public static MessageBoxResult Show(string msg, string title, Window owner, MessageBoxButton buttons, MessageBoxButtonDefault defaultBtn, MessageBoxImage image)
        {
            // This differs from the overload above only in argument order.
            return Show(msg, title, owner, buttons, image, defaultBtn);
        }

        public static MessageBoxResult Show(string msg, string title, Window owner, MessageBoxButton buttons, MessageBoxImage image, MessageBoxButtonDefault defaultBtn)
        {
            // The WPF button set and the result both cross over by name; a result of None stays
            // None.
            MessageBoxResultEx result = ShowEx(msg, title, owner, (MessageBoxButtonEx)Enum.Parse(typeof(MessageBoxButtonEx), buttons.ToString()), image, defaultBtn);
            return (MessageBoxResult)Enum.Parse(typeof(MessageBoxResult), result.ToString());
        }

        public static MessageBoxResultEx Show(string msg, string title, Window owner, MessageBoxButtonEx buttons, MessageBoxImage image)
        {
            return ShowEx(msg, title, owner, buttons, image, MessageBoxButtonDefault.Button1);
        }

        public static MessageBoxResultEx ShowEx(string msg, string title, Window owner, MessageBoxButtonEx buttons, MessageBoxButtonDefault defaultBtn, MsgBoxExtendedFunctionality extFunctionality)
        {
            // No image is passed, so this form never plays a sound.
            return ShowCore(msg, title, owner, buttons, MessageBoxImage.None, defaultBtn, extFunctionality);
        }

        public static MessageBoxResultEx ShowEx(string msg, string title, Window owner, MessageBoxButtonEx buttons, MessageBoxImage image, MessageBoxButtonDefault defaultBtn)
        {
            return ShowCore(msg, title, owner, buttons, image, defaultBtn, null);
        }

        private static MessageBoxResultEx ShowCore(string msg, string title, Window owner, MessageBoxButtonEx buttons, MessageBoxImage image,
            MessageBoxButtonDefault defaultBtn, MsgBoxExtendedFunctionality extFunctionality)
        {
            MessageBoxResultEx[] results;
            string[] captions;
            switch (buttons)
            {
                // results and captions are parallel arrays: caption i labels the button that
                // returns results[i].
                case MessageBoxButtonEx.OKCancel: results = new[] { MessageBoxResultEx.OK, MessageBoxResultEx.Cancel }; captions = new[] { "OK", "Cancel" }; break;
                case MessageBoxButtonEx.AbortRetryIgnore: results = new[] { MessageBoxResultEx.Abort, MessageBoxResultEx.Retry, MessageBoxResultEx.Ignore }; captions = new[] { "Abort", "Retry", "Ignore" }; break;
                case MessageBoxButtonEx.YesNoCancel: results = new[] { MessageBoxResultEx.Yes, MessageBoxResultEx.No, MessageBoxResultEx.Cancel }; captions = new[] { "Yes", "No", "Cancel" }; break;
                case MessageBoxButtonEx.YesNo: results = new[] { MessageBoxResultEx.Yes, MessageBoxResultEx.No }; captions = new[] { "Yes", "No" }; break;
                case MessageBoxButtonEx.RetryCancel: results = new[] { MessageBoxResultEx.Retry, MessageBoxResultEx.Cancel }; captions = new[] { "Retry", "Cancel" }; break;
                // Continue and Skip report OK and Cancel, so callers test those results.
                case MessageBoxButtonEx.ContBUSkipBU: results = new[] { MessageBoxResultEx.OK, MessageBoxResultEx.Cancel }; captions = new[] { "Continue", "Skip" }; break;
                // OK and any set without a case get a single OK button.
                default: results = new[] { MessageBoxResultEx.OK }; captions = new[] { "OK" }; break;
            }
            int defaultIndex;
            switch (defaultBtn)
            {
                // The first button is the most positive in every set, because each set lists its
                // positive answer first.
                case MessageBoxButtonDefault.Button1: case MessageBoxButtonDefault.MostPositive: case MessageBoxButtonDefault.Forms: defaultIndex = 0; break;
                case MessageBoxButtonDefault.Button2: defaultIndex = 1; break;
                case MessageBoxButtonDefault.Button3: defaultIndex = 2; break;
                // LeastPositive picks the last button, for example Cancel in YesNoCancel.
                case MessageBoxButtonDefault.LeastPositive: defaultIndex = results.Length - 1; break;
                // An index of -1 matches no button, so none is made default or focused.
                case MessageBoxButtonDefault.None: defaultIndex = -1; break;
                // Other names are read as results, so No in YesNoCancel gives 1; a result missing
                // from the set gives -1 from IndexOf. Button3 on a two-button set likewise matches
                // nothing.
                default: defaultIndex = Array.IndexOf(results, (MessageBoxResultEx)Enum.Parse(typeof(MessageBoxResultEx), defaultBtn.ToString())); break;
            }

            if (!isSilent)
            {
                switch (image)
                {
                    // An image without a case here, such as None, plays no sound.
                    case MessageBoxImage.Error: SystemSounds.Hand.Play(); break;
                    case MessageBoxImage.Warning: SystemSounds.Exclamation.Play(); break;
                    case MessageBoxImage.Question: SystemSounds.Question.Play(); break;
                    case MessageBoxImage.Information: SystemSounds.Asterisk.Play(); break;
                }
            }

            // The window sizes to its content, and MaxWidth caps it at 640 so long messages wrap.
            // It shows in the taskbar only when no owner is given.
            Window win = new Window
            {
                Title = title,
                SizeToContent = SizeToContent.WidthAndHeight,
                ResizeMode = ResizeMode.NoResize,
                MaxWidth = 640,
                ShowInTaskbar = owner == null,
                WindowStartupLocation = owner != null ? WindowStartupLocation.CenterOwner : WindowStartupLocation.CenterScreen
            };
            // Only an owner that is already loaded is attached.
            if (owner != null && owner.IsLoaded)
                win.Owner = owner;

            StackPanel panel = new StackPanel { Margin = new Thickness(16) };
            panel.Children.Add(new TextBlock { Text = msg, TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 0, 0, 16) });
            CheckBox chkBox = null;
            if (extFunctionality != null && extFunctionality.CheckBoxData != null)
            {
                chkBox = new CheckBox { Content = extFunctionality.CheckBoxData.CheckBoxText, IsChecked = extFunctionality.CheckBoxData.CheckBoxIsChecked, Margin = new Thickness(0, 0, 0, 16) };
                panel.Children.Add(chkBox);
            }

            // Captured by the button handlers; it stays None if the box is closed from the title
            // bar or with Alt+F4.
            MessageBoxResultEx result = MessageBoxResultEx.None;
            StackPanel buttonPanel = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
            for (int i = 0; i < results.Length; i++)
            {
                // This is copied to a loop-local variable because every closure shares i, which
                // would equal results.Length by the time of a click.
                MessageBoxResultEx btnResult = results[i];
                // IsDefault lets Enter click this button.
                Button btn = new Button { Content = captions[i], MinWidth = 80, Padding = new Thickness(8, 2, 8, 2), Margin = new Thickness(8, 0, 0, 0), IsDefault = i == defaultIndex };
                btn.Click += (s, e) => { result = btnResult; win.Close(); };
                buttonPanel.Children.Add(btn);
                if (i == defaultIndex)
                    win.Loaded += (s, e) => btn.Focus();
            }
            panel.Children.Add(buttonPanel);
            win.Content = panel;
            // ShowDialog blocks until the window closes, so result holds the clicked button's
            // value here.
            win.ShowDialog();

            if (chkBox != null)
                extFunctionality.CheckBoxData.CheckBoxIsChecked = chkBox.IsChecked == true;
            return result;
        }
    }
}
