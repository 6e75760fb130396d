using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media.Animation;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Signature for handlers of ControlPanelCommand clicks.
    /// </summary>
    public delegate void ControlPanelCommandClickEventHandler(object sender, ControlPanelEventArgs e);

    public enum ControlPanelCommand
    {
        HorSize,
        VerSize,
        RotateLeft,
        RotateRight,
        Prior,
        Next,
        ZoomToOriginalSize,
        AutoSize,
        ZoomValueChanged
    }

    /// <summary>
    /// The command a ControlPanel button (or its zoom slider) asks for.
    /// </summary>
    public class ControlPanelEventArgs : EventArgs
    {
        public ControlPanelEventArgs(ControlPanelCommand command)
        {
            Command = command;
        }

        public ControlPanelCommand Command { get; private set; }
    }

    /// <summary>
    /// The media gallery viewer's tool strip: a button per ControlPanelCommand and a zoom slider in
    /// percent. Moving the slider raises ZoomValueChanged; setting ZoomValue from code does not.
    /// </summary>
    public class ControlPanel : UserControl
    {
        readonly Slider _zoomSlider;
        bool _settingZoom;

        public event ControlPanelCommandClickEventHandler CommandClick;

        public ControlPanel()
        {
            var panel = new StackPanel { Orientation = Orientation.Horizontal };
            AddButton(panel, ControlPanelCommand.Prior, "Previous");
            AddButton(panel, ControlPanelCommand.Next, "Next");
            AddButton(panel, ControlPanelCommand.RotateLeft, "Rotate left");
            AddButton(panel, ControlPanelCommand.RotateRight, "Rotate right");
            AddButton(panel, ControlPanelCommand.HorSize, "Fit width");
            AddButton(panel, ControlPanelCommand.VerSize, "Fit height");
            AddButton(panel, ControlPanelCommand.AutoSize, "Best fit");
            AddButton(panel, ControlPanelCommand.ZoomToOriginalSize, "100%");
            _zoomSlider = new Slider { Minimum = 1, Maximum = 800, Value = 100, Width = 150, Margin = new Thickness(4, 0, 4, 0), VerticalAlignment = VerticalAlignment.Center };
            _zoomSlider.ValueChanged += (s, e) =>
            {
                if (!_settingZoom)
                    OnCommandClick(ControlPanelCommand.ZoomValueChanged);
            };
            panel.Children.Add(_zoomSlider);
            Content = panel;
        }

        /// <summary>
        /// The zoom in percent (100 is the original size).
        /// </summary>
        public double ZoomValue
        {
            get { return _zoomSlider.Value; }
            set
            {
                _settingZoom = true;
                try { _zoomSlider.Value = value; }
                finally { _settingZoom = false; }
            }
        }

        /// <summary>
        /// Moves the slider to value over a short animation; the viewer follows each step through
        /// ZoomValueChanged.
        /// </summary>
        public void SetAndAnimateZoomValue(double value)
        {
            _zoomSlider.Value = value;
            _zoomSlider.BeginAnimation(RangeBase.ValueProperty,
                new DoubleAnimation(value, TimeSpan.FromMilliseconds(200)) { FillBehavior = FillBehavior.Stop });
        }

        void AddButton(Panel panel, ControlPanelCommand command, string text)
        {
            var button = new Button { Content = text, Margin = new Thickness(2, 0, 2, 0) };
            button.Click += (s, e) => OnCommandClick(command);
            panel.Children.Add(button);
        }

        void OnCommandClick(ControlPanelCommand command)
        {
            CommandClick?.Invoke(this, new ControlPanelEventArgs(command));
        }
    }
}
