/*
 * Second wizard page: its code only sets multi-paragraph tooltips on its two import option
 * checkboxes.
 */
using System;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public partial class RIWizPage2 : UserControl
    {
        public RIWizPage2()
        {
            InitializeComponent();
            // Environment.NewLine keeps each tooltip line short, and a doubled break separates the
            // paragraphs.
            onlyUndocumentedSourcesChkBox.ToolTip = "When this box is checked, objectives will not be created when the source and all " + Environment.NewLine +
                "subjects associated with it have already been linked to Fenvalix information records. " + Environment.NewLine + Environment.NewLine +

            "If you desire to recheck your previous research, leave this box unchecked and " + Environment.NewLine +
            "new research objectives will be created.";

            // Explains merging new subjects into an existing objective's research targets instead
            // of creating another objective. It also says that leaving the box unchecked keeps
            // this import's objectives separate.
            useExistingObjectivesChkBox.ToolTip = "When this box is checked, Fenvalix attempts to avoid possible duplication of research objectives. " + Environment.NewLine +
            "If you are using a research project already in use and there are research objectives associated " + Environment.NewLine +
            "with the source being imported, any additional subjects will be added to the existing list of " + Environment.NewLine +
            "research targets instead of creating a new objective.  " + Environment.NewLine + Environment.NewLine +

            "Leave the box unchecked if you want new objectives to be created in this import action separate " + Environment.NewLine +
            "from any previous research planning items.";
        }
    }
}
