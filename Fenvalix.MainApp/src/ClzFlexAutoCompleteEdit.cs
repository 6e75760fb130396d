using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Editors.EditStrategy;

namespace Fenvalix.MainApp {
    // This version is a blend of a TextEdit control with AutoCompleteEdit features.  The display text, once set, is static, as with a TextEdit.
    // The menu can be opened, however, and will behave AND regenerate display text, as a comboEdit control does.   That is accomplished
    // through the RegenDisplayText().
    public class ClzFlexAutoCompleteEdit : ClzAutoCompleteEdit {
        ComboBoxEditStrategy strategy;
        protected override EditStrategyBase CreateEditStrategy() {
            strategy = new ComboBoxEditStrategy(this);

            return strategy;
        }
        public void RegenDisplayText() {
            strategy.UpdateDisplayText();
        }
    }
}
