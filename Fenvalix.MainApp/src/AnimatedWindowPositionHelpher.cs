using DevExpress.Xpf.Core;
using System;
using System.Windows;

namespace Fenvalix.MainApp {
    public static class AnimatedWindowPositionHelpher {
        /// <summary>
        /// Slides a window back to 50,50 when it is found off screen, and shrinks it first if it is
        /// wider or taller than the virtual screen.
        /// </summary>
        public static void EnsureWindowIsVisibleWithAnimation(ThemedWindow window, double durationSeconds = 0.3)
        {
            if (window == null)
            {
                return;
            }

            // 하단 메인 윈도우에서 창을 열었을 경우, 위치와 크기 조정을 하지 않음.
            if (window.WindowStartupLocation == System.Windows.WindowStartupLocation.CenterOwner || 
                window.WindowStartupLocation == System.Windows.WindowStartupLocation.CenterScreen)
            {
                return;
            }

            // Get bounds of the window
            System.Drawing.Rectangle windowRect = new System.Drawing.Rectangle(
                (int)window.Left,
                (int)window.Top,
                (int)window.Width,
                (int)window.Height
            );

            // Check if the window is completely out of bounds
            bool isVisible = true;
            // The window counts as out of view when Left is past the virtual screen width, its right
            // edge is left of the virtual screen, or Top is above 0 or below the virtual screen height.
            if (window.Left > SystemParameters.VirtualScreenWidth ||
                window.Left + window.Width < SystemParameters.VirtualScreenLeft ||
                window.Top < 0 ||
                window.Top > SystemParameters.VirtualScreenHeight)
            {
                isVisible = false;
            }

            if (!isVisible)
            {
                // If the window is off-screen, move it to a visible position
                var workingArea = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea;

                // The target is in device-independent units, measured from the origin of the
                // primary screen.
                double targetLeft = 50; // Padding to ensure it's not fully out of view
                double targetTop = 50;

                // Adjust size if window is too large
                if (windowRect.Width > SystemParameters.VirtualScreenWidth - 50)
                {
                    // The trigger margin is 50 but the shrink is 100. For example, a 1900-wide
                    // window on a 1920 virtual screen becomes 1820.
                    window.Width = SystemParameters.VirtualScreenWidth - 100; // Shrink if too big
                }
                if (windowRect.Height > SystemParameters.VirtualScreenHeight - 50)
                {
                    window.Height = SystemParameters.VirtualScreenHeight - 100; // Shrink if too big
                }

                // Animate position
                var animationLeft = new System.Windows.Media.Animation.DoubleAnimation
                {
                    To = targetLeft,
                    Duration = TimeSpan.FromSeconds(durationSeconds),
                    EasingFunction = new System.Windows.Media.Animation.QuadraticEase { EasingMode = System.Windows.Media.Animation.EasingMode.EaseOut }
                };

                var animationTop = new System.Windows.Media.Animation.DoubleAnimation
                {
                    To = targetTop,
                    Duration = TimeSpan.FromSeconds(durationSeconds),
                    EasingFunction = new System.Windows.Media.Animation.QuadraticEase { EasingMode = System.Windows.Media.Animation.EasingMode.EaseOut }
                };

                // When each animation completes it is removed and the final value is stored as the
                // base value, so later direct assignments to Left and Top take effect.
                animationLeft.Completed += (s, e) =>
                {
                    window.BeginAnimation(System.Windows.Window.LeftProperty, null);
                    window.Left = targetLeft;
                };
                animationTop.Completed += (s, e) =>
                {
                    window.BeginAnimation(System.Windows.Window.TopProperty, null);
                    window.Top = targetTop;
                };
                window.BeginAnimation(System.Windows.Window.LeftProperty, animationLeft);
                window.BeginAnimation(System.Windows.Window.TopProperty, animationTop);
            }
        }
    }
}
