/*
 * Hosts a common document panel and an optional grid style panel, and wires them to the messenger.
 * The constructor always shows the common view, while InitGrid and CleanupGrid create or drop the
 * style view. When an editor data-loaded message arrives for a spreadsheet in the document editor,
 * each panel that still exists is initialized. A "DOCUMENT BEING DESTROYED" string ends both
 * subscriptions and drops both panel references.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Mvvm;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Hopefully temporary view to show common info, along with grid-related settings/customizations.
    /// </summary>
    public partial class GridInfoView : UserControl
    {
        DocCommonView   _DocCommonView;
        GridStyleView   _GridStyleView;
        Guid            _GridInfoViewGuid;                               // Used to help troubleshoot holes in behaviors!

        public GridInfoView()
        {
            // The id is set before the first log so that every log line from this instance can be
            // matched to it.
            _GridInfoViewGuid = Guid.NewGuid();
            LogUtil.Log(string.Format("GridInfoView {0} constructed.", _GridInfoViewGuid.ToString()), ELogPriority.Information);
            InitializeComponent();

            _DocCommonView = new DocCommonView();
            this.CommonFrame.Content = _DocCommonView;

            Messenger.Default.Register<EditorDataLoadedMessage>(this, (action) => FillContentFrames(action));
            Messenger.Default.Register<string>(this, MsgMonitor);
        }

        /// <summary>
        /// Only the field is cleared, so later spreadsheet loads skip style initialization until
        /// InitGrid runs again.
        /// </summary>
        public void CleanupGrid()
        {
            _GridStyleView = null;
        }
        public void InitGrid()
        {
            // The style view exists only after this call, so a spreadsheet load that comes first
            // initializes just the common panel.
            _GridStyleView = new GridStyleView();
            this.DetailsGridFrame.Content = _GridStyleView;
        }

        private void MsgMonitor(string msg)
        {
            if (msg == "DOCUMENT BEING DESTROYED")
            {
                Messenger.Default.Unregister<EditorDataLoadedMessage>(this);
                Messenger.Default.Unregister<string>(this);

                _DocCommonView = null;
                _GridStyleView = null;
            }
        }

        /// <summary>
        /// Other editor contexts and template types return without touching either panel.
        /// </summary>
        private void FillContentFrames(EditorDataLoadedMessage nm)
        {
            if (nm.EditorContext != EEditorContext.DocumentEditor)
            {       // We're in form maintenance for the grid definition.  No data view(s).
                return;
            }

            LogUtil.Log(string.Format("GridInfoView {0} FillContentFrames.", _GridInfoViewGuid.ToString()), ELogPriority.Information);

            if (nm.TemplateFormatType == ETemplateFormatType.Spreadsheet)
            {
                // Both checks are needed because the destroy message, CleanupGrid or a missing
                // InitGrid call can leave these fields null.
                if (_DocCommonView != null)         // Common panel is always visible for grid types.
                {
                    _DocCommonView.Initialize();
                }
                if (_GridStyleView != null)
                {
                    _GridStyleView.Initialize();
                }
            }
        }
    }
}
