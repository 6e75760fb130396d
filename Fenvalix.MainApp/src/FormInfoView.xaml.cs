using Fenvalix.Common;
using Fenvalix.Common.Ioc;

using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Main info view shown within the FormInfoPanel for a particular document editor
    /// </summary>
    public partial class FormInfoView : UserControl
    {
        FormSubjectListView _SubjListView;

        public FormInfoView()
        {
            InitializeComponent();

            // Created once here; after the destroy message it is null, so a later Form load would
            // fail.
            _SubjListView = new FormSubjectListView();
            SubjectListFrame.Content = _SubjListView;

            Messenger.Default.Register<NavigateMessage>(this, (action) => ShowUserControl(action));
            Messenger.Default.Register<string>(this, MsgMonitor);

            Messenger.Default.Register<EditorDataLoadedMessage>(this, (action) => FillContentFrames(action));

            // Sent after registering, so this control's own string handler also receives it and
            // ignores it.
            Messenger.Default.Send("SHOW COMMON DOCUMENT VIEW");
        }

        /// <summary>
        /// Monitor messages from the DOCUMENT EDITOR for closing and being destroyed.
        /// </summary>
        /// <param name="msg">DOCUMENT CLOSING or DOCUMENT BEING DESTROYED only for now.  Could need more later?</param>
        private void MsgMonitor(string msg)
        {
            if (msg == "DOCUMENT CLOSING")              // We're not destroyed yet, but time to cleanup and minimize memory usage?
            {
                // Assumes the DataContext is a FormInfoViewModel; any other value makes fivm null
                // and the call throws.
                FormInfoViewModel fivm = this.DataContext as FormInfoViewModel;
                fivm.ReInitialize();
            }
            else if (msg == "DOCUMENT BEING DESTROYED")
            {
                Messenger.Default.Unregister<NavigateMessage>(this);
                Messenger.Default.Unregister<string>(this);
                // All three are dropped before cleanup so no message reaches a half-released view.
                Messenger.Default.Unregister<EditorDataLoadedMessage>(this);

                FormInfoViewModel fivm = this.DataContext as FormInfoViewModel;
                fivm.Cleanup();
                // Removing and then registering the type again means the next panel gets a new
                // view model, not this cleaned one.
                SimpleIoc.Default.Unregister<FormInfoViewModel>();       // Keeps the View/VM pairs in synch.
                SubjectListFrame.Content = null;
                _SubjListView = null;
                // Cleared before the re-registration so this view holds no reference to the
                // cleaned view model.
                this.DataContext = null;
                SimpleIoc.Default.Register<FormInfoViewModel>();
            }
        }

        /// <summary>
        /// Show the desired user control in the panel content, using the ViewModel as a guide of the supported controls/views
        /// </summary>
        /// <param name="nm">NavigateMessage describing the VM, View and ViewType requested</param>
        private void ShowUserControl(NavigateMessage nm)
        {
            // Until a view model is bound, navigation requests are ignored.
            if (this.DataContext != null)
            {
                for (int z = 0; z < ((FormInfoViewModel)this.DataContext).SupportedViews.Count; z++)
                {
                    // Only views the view model lists are shown; an unlisted ViewType leaves the
                    // current screen in place.
                    if (nm.ViewType == ((FormInfoViewModel)this.DataContext).SupportedViews[z].ViewType)
                    {
                        FormScreenFrame.Content = nm.View;
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Populate the content frames, user control(s) to be displayed, now that the document data has been loaded.
        /// </summary>
        /// <param name="nm">EditorDataLoadedMessage from the Document Editor after loading document/form data.</param>
        private void FillContentFrames(EditorDataLoadedMessage nm)
        {
            if (nm.EditorContext != EEditorContext.DocumentEditor)
            {       // We're in form maintenance for the grid definition.  No data view(s).
                return;
            }

            // Grid template loads are handled by GridInfoView.
            if (nm.TemplateFormatType == ETemplateFormatType.Form)
            {
                _SubjListView.LoadSubjectListGrid();
            }
        }
    }
}
