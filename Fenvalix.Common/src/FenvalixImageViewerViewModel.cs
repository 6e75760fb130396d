/*
 * Exposes the image viewer's zoom, rotation, navigation, magnifier, row guide, help and exit
 * actions as DevExpress DelegateCommands that a view can bind to. The constructor builds every
 * command once, pairing it with a private handler and one shared can-execute check, and most
 * handlers just call the matching Do method on CurrentViewer. Two handlers do more: exit publishes
 * a ViewerActionMessage through the default Messenger, and the first control button can open a
 * file dialog and hand the chosen file to the viewer. CurrentViewer is the only state held here,
 * and each handler reads it when it runs.
 */
using DevExpress.Mvvm;
using System.Windows;

namespace Fenvalix.Common
{
    /// <summary>
    /// Each command forwards to CurrentViewer, which must be set before any command runs or the
    /// call throws NullReferenceException. Every command is always executable.
    /// </summary>
    public class FenvalixImageViewerViewModel : DevExpress.Mvvm.ViewModelBase
    {
        /// <summary>
        /// The commands are assigned only in the constructor, so each one is non-null as soon as
        /// the view model exists. Their private setters raise no property change, so bindings keep
        /// the instances created there.
        /// </summary>
        public DevExpress.Mvvm.DelegateCommand CmdZoomOut { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdZoomIn { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdFill { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdFit { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdOneHundredPercent { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdControlButton1Command { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdControlButton2Command { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdDefaultBrightness { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdResetRotation { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdToggleToolbox { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdRotateLeft { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdRotateRight { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdRotateLeft90 { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdRotateRight90 { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdNavUp { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdNavDown { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdNavLeft { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdNavRight { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdToggleMagnifier { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdEnlargeMagnifier { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdShrinkMagnifier { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdIncreaseMagnification { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdDecreaseMagnification { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdToggleRowGuide { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdRowGuideUp { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdRowGuideDown { get; private set; }
        public DevExpress.Mvvm.DelegateCommand CmdKeyCommandHelp { get; private set; }
        /// <summary>
        /// This is the only command without the Cmd prefix, and its handler calls no Do method on
        /// the viewer.
        /// </summary>
        public DevExpress.Mvvm.DelegateCommand ExitCommand { get; private set; }
        
        /// <summary>
        /// This is a plain auto property with no change notification. Handlers read it on every
        /// execution, so the viewer can be swapped between calls without rebuilding any command.
        /// </summary>
        public FenvalixImageViewer CurrentViewer { get; set; }


        /// <summary>
        /// Each handler is a method group bound to this instance, and every command shares the same
        /// _CanExecute. The order of creation has no effect.
        /// </summary>
        public FenvalixImageViewerViewModel()
        {
            CmdZoomOut = new DevExpress.Mvvm.DelegateCommand(ZoomOut_Executed, _CanExecute);
            CmdZoomIn = new DevExpress.Mvvm.DelegateCommand(ZoomIn_Executed, _CanExecute);
            CmdFill = new DevExpress.Mvvm.DelegateCommand(Fill_Executed, _CanExecute);
            CmdFit = new DevExpress.Mvvm.DelegateCommand(Fit_Executed, _CanExecute);
            CmdOneHundredPercent = new DevExpress.Mvvm.DelegateCommand(OneHundredPercent_Executed, _CanExecute);
            CmdControlButton1Command = new DevExpress.Mvvm.DelegateCommand(ControlCommand1_Executed, _CanExecute);
            CmdControlButton2Command = new DevExpress.Mvvm.DelegateCommand(ControlCommand2_Executed, _CanExecute);
            CmdDefaultBrightness = new DevExpress.Mvvm.DelegateCommand(DefaultBrightness_Executed, _CanExecute);
            CmdResetRotation = new DevExpress.Mvvm.DelegateCommand(ResetRotation_Executed, _CanExecute);
            CmdToggleToolbox = new DevExpress.Mvvm.DelegateCommand(ToggleToolbox_Executed, _CanExecute);
            CmdRotateLeft = new DevExpress.Mvvm.DelegateCommand(RotateLeft_Executed, _CanExecute);
            CmdRotateRight = new DevExpress.Mvvm.DelegateCommand(RotateRight_Executed, _CanExecute);
            CmdRotateLeft90 = new DevExpress.Mvvm.DelegateCommand(RotateLeft90_Executed, _CanExecute);
            CmdRotateRight90 = new DevExpress.Mvvm.DelegateCommand(RotateRight90_Executed, _CanExecute);
            CmdNavUp = new DevExpress.Mvvm.DelegateCommand(NavUp_Executed, _CanExecute);
            CmdNavDown = new DevExpress.Mvvm.DelegateCommand(NavDown_Executed, _CanExecute);
            CmdNavLeft = new DevExpress.Mvvm.DelegateCommand(NavLeft_Executed, _CanExecute);
            CmdNavRight = new DevExpress.Mvvm.DelegateCommand(NavRight_Executed, _CanExecute);
            CmdToggleMagnifier = new DevExpress.Mvvm.DelegateCommand(ToggleMagnifier_Executed, _CanExecute);
            CmdEnlargeMagnifier = new DevExpress.Mvvm.DelegateCommand(EnlargeMagnifier_Executed, _CanExecute);
            CmdShrinkMagnifier = new DevExpress.Mvvm.DelegateCommand(ShrinkMagnifier_Executed, _CanExecute);
            CmdIncreaseMagnification = new DevExpress.Mvvm.DelegateCommand(IncreaseMagnification_Executed, _CanExecute);
            CmdDecreaseMagnification = new DevExpress.Mvvm.DelegateCommand(DecreaseMagnification_Executed, _CanExecute);
            CmdToggleRowGuide = new DevExpress.Mvvm.DelegateCommand(ToggleRowGuide_Executed, _CanExecute);
            CmdRowGuideUp = new DevExpress.Mvvm.DelegateCommand(RowGuideUp_Executed, _CanExecute);
            CmdRowGuideDown = new DevExpress.Mvvm.DelegateCommand(RowGuideDown_Executed, _CanExecute);
            CmdKeyCommandHelp = new DevExpress.Mvvm.DelegateCommand(KeyCommandHelp_Executed, _CanExecute);
            ExitCommand = new DevExpress.Mvvm.DelegateCommand(ExitCommand_Executed, _CanExecute);
        }

        private void ExitCommand_Executed()
        {
            // Hiding is sent as a message tagged with the viewer's owner type, so the editor that
            // owns this viewer can hide it instead of the view model closing it.
            Messenger.Default.Send<ViewerActionMessage>(new ViewerActionMessage() { EditorType = CurrentViewer.OwnerType, ViewerAction = EViewerActions.HideViewer });
        }

        /// <summary>
        /// Because the check never looks at CurrentViewer, a bound control is enabled even before a
        /// viewer is assigned. Running it then throws inside the handler.
        /// </summary>
        private bool _CanExecute()
        { return true; }
        
        private void ZoomIn_Executed()
        {
            CurrentViewer.DoZoomIn();
        }
        
        private void ZoomOut_Executed()
        {
            CurrentViewer.DoZoomOut();
        }
        
        private void Fit_Executed()
        {
            CurrentViewer.DoImageFit();
        }
        
        private void Fill_Executed()
        {
            CurrentViewer.DoImageFill();
        }
        
        private void OneHundredPercent_Executed()
        {
            CurrentViewer.DoOneHundredPercent();
        }

        private void ControlCommand1_Executed()
        {
            // The viewer decides whether this button means "load a new image"; only then is the
            // file dialog shown here.
            bool loadNewImage;
            // The viewer sets the out flag, so whether a load happens is decided entirely by the
            // viewer's handling of button 1.
            CurrentViewer.DoControlCommand1(out loadNewImage);
            if (loadNewImage)
                Load_Executed();
        }
        
        /// <summary>
        /// Unlike button 1 this call has no out flag, so the second button never leads to the file
        /// dialog here.
        /// </summary>
        private void ControlCommand2_Executed()
        {
            CurrentViewer.DoControlCommand2();
        }

        // This is a method called when the Image Viewer is used outside of the Media Editor and the user presses [Load].
        // e.g. When used for Media, the Load will be moved into the Editor so that if the User selects Load they will
        // be asked if they want to save changes before loading a new image.
        private void Load_Executed()
        {
            // A new dialog is created on each load, so FileName starts empty and holds a value
            // only if the user picks a file. The empty check below relies on this.
            Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog();
            // The first filter is labelled *.jpeg but matches only *.jpg files.
            dlg.Filter = "Image Files (*.jpeg)|*.jpg|All Files (*.*)|*.*";
            dlg.Title = "Open Image File";
            // The dialog's result is ignored. Cancel is detected by FileName being empty, and the
            // image is shown only when a file was chosen.
            dlg.ShowDialog();
            if (dlg.FileName != string.Empty) // The Operation was Not Cancelled
                CurrentViewer.DisplayFile(dlg.FileName, false, "");
        }
        
        /// <summary>
        /// Brightness and rotation resets each go to their own viewer method. No brightness level
        /// or angle is kept here, so the viewer alone owns that state.
        /// </summary>
        private void DefaultBrightness_Executed()
        {
            CurrentViewer.DoDefaultBrightness();
        }
        
        private void ResetRotation_Executed()
        {
            CurrentViewer.DoResetRotation();
        }
        
        private void ToggleToolbox_Executed()
        {
            CurrentViewer.DoToggleToolbox();
        }
        
        /// <summary>
        /// The free and the 90-degree rotations are separate commands calling separate viewer
        /// methods. How far a free rotation turns is decided by the viewer.
        /// </summary>
        private void RotateLeft_Executed()
        {
            CurrentViewer.DoRotateLeft();
        }
        
        private void RotateRight_Executed()
        {
            CurrentViewer.DoRotateRight();
        }
        
        private void RotateLeft90_Executed()
        {
            CurrentViewer.DoRotateLeft90();
        }
        
        private void RotateRight90_Executed()
        {
            CurrentViewer.DoRotateRight90();
        }
        
        /// <summary>
        /// The four navigation handlers pass no distance or step. The amount moved per call comes
        /// from the viewer.
        /// </summary>
        private void NavUp_Executed()
        {
            CurrentViewer.DoNavUp();
        }
        
        private void NavDown_Executed()
        {
            CurrentViewer.DoNavDown();
        }
        
        private void NavLeft_Executed()
        {
            CurrentViewer.DoNavLeft();
        }
        
        private void NavRight_Executed()
        {
            CurrentViewer.DoNavRight();
        }
        
        /// <summary>
        /// The magnifier visibility, size and magnification level all live in the viewer. This view
        /// model cannot tell whether the magnifier is showing, so toggling twice relies on the
        /// viewer's own state.
        /// </summary>
        private void ToggleMagnifier_Executed()
        {
            CurrentViewer.DoToggleMagnifier();
        }
        
        private void EnlargeMagnifier_Executed()
        {
            CurrentViewer.DoEnlargeMagnifier();
        }
        
        private void ShrinkMagnifier_Executed()
        {
            CurrentViewer.DoShrinkMagnifier();
        }
        
        private void IncreaseMagnification_Executed()
        {
            CurrentViewer.DoIncreaseMagnification();
        }
        
        private void DecreaseMagnification_Executed()
        {
            CurrentViewer.DoDecreaseMagnification();
        }
        
        /// <summary>
        /// As with the magnifier, the row guide's visibility and position are kept by the viewer.
        /// Up and down are sent even when the guide is hidden, and the viewer decides what that
        /// does.
        /// </summary>
        private void ToggleRowGuide_Executed()
        {
            CurrentViewer.DoToggleRowGuide();
        }
        
        /// <summary>
        /// Down is declared before Up, but each is wired by name in the constructor, so declaration
        /// order does not matter.
        /// </summary>
        private void RowGuideDown_Executed()
        {
            CurrentViewer.DoRowGuideDown();
        }
        
        private void RowGuideUp_Executed()
        {
            CurrentViewer.DoRowGuideUp();
        }
        
        /// <summary>
        /// The help is shown by the viewer. If a key binding changes in the view, the viewer's help
        /// text has to be kept in step separately.
        /// </summary>
        private void KeyCommandHelp_Executed()
        {
            CurrentViewer.DoKeyCommandHelp();
        }
    }
}
