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
}
