using System.Windows;
using System.Windows.Controls;

using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Editors.EditStrategy;
using System.Windows.Automation.Peers;
using DevExpress.Xpf.Editors.Popups;

namespace Fenvalix.MainApp {
    // This version of a TextEdit control keeps its own edit strategy, so that its display text can be regenerated
    // through the RegenDisplayText().
    public class ClzFlexTextEdit : ClzTextEdit {
        TextEditStrategy strategy;
        protected override EditStrategyBase CreateEditStrategy() {
            strategy = new TextEditStrategy(this);

            return strategy;
        }
        public void RegenDisplayText() {
            strategy.UpdateDisplayText();
        }
    }
}
