// Stands in for WindowsInput (not served here): simulated keyboard input is a device this build does not drive, so keystrokes are dropped.
namespace WindowsInput.Native
{
    public enum VirtualKeyCode { TAB = 0x09, SHIFT = 0x10 }
}

namespace WindowsInput
{
    using WindowsInput.Native;

    public interface IKeyboardSimulator
    {
        IKeyboardSimulator ModifiedKeyStroke(VirtualKeyCode modifierKeyCode, VirtualKeyCode keyCode);
    }

    public class InputSimulator
    {
        class NoKeyboard : IKeyboardSimulator
        {
            public IKeyboardSimulator ModifiedKeyStroke(VirtualKeyCode modifierKeyCode, VirtualKeyCode keyCode) => this;
        }

        public IKeyboardSimulator Keyboard { get; } = new NoKeyboard();
    }
}
