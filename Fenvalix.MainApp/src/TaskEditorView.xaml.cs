/*
 * Hosts the research task editor: the form for the task template, a source side panel and a
 * results grid, all driven by the shared TaskEditorViewModel taken from the application's Locator
 * resource. The constructor registers messenger handlers, builds the form and passes font and DPI
 * metrics to the view model. Initialize opens the task, builds and binds the results grid, and
 * then broadcasts EditorDataLoadedMessage, which comes back into FillContentFrames to load the
 * form. Close messages tear down the grid bindings. The shutdown handler asks the view model
 * whether it can close, and it either vetoes the shutdown or unregisters everything.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using DevExpress.Mvvm;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for TaskEditorView.xaml
    /// </summary>
    public partial class TaskEditorView : UserControl
    {
        /// <summary>
        /// Replaced by a new instance in RefreshEditor.
        /// </summary>
        private FormStyleView tasksView;
        /// <summary>
        /// Used only to tell instances apart in the log.
        /// </summary>
        private Guid TaskEditViewGUID;
        /// <summary>
        /// Null until Initialize gets past its ID check and again after a close message; MsgMonitor
        /// uses the null to skip teardown.
        /// </summary>
        private InfoGridView ResultsList;

        public TaskEditorView()
        {
            TaskEditViewGUID = Guid.NewGuid();
            LogUtil.Log(string.Format("TaskEditView {0} constructed.", TaskEditViewGUID.ToString()), ELogPriority.Information);
            InitializeComponent();
            Messenger.Default.Register<string>(this, MsgMonitor);

            // Receives only Action<bool> messages sent with the "CONFIRMING SHUTDOWN" token; false
            // turns off delivery of messages of derived types.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);
            Messenger.Default.Register<EditorRefreshMessage>(this, (action) => RefreshEditor(action));
            Messenger.Default.Register<EditorDataLoadedMessage>(this, (action) => FillContentFrames(action));

            // Needs to be last because one message is reacted to with some of its processing done by objects above
            this.DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).TaskEditorContext;
            ((TaskEditorViewModel)this.DataContext).Initialize();
            // The form is created empty; its data is loaded later by FillContentFrames or
            // RefreshEditor.
            tasksView = new FormStyleView(ETemplateLevelType.Task, EEditorContext.Task);
            taskContentFrame.Content = tasksView;
            sidePanelDetailFrame.Content = new SourcePanelView(EEditorContext.Task);
            // The view model measures text with these values. PixelsPerDip is the display DPI
            // divided by 96, so a 144 DPI screen gives 1.5.
            var myScheme = new Typeface(this.FontFamily, this.FontStyle, this.FontWeight, this.FontStretch);
            ((TaskEditorViewModel)this.DataContext).Typeface = myScheme;
            ((TaskEditorViewModel)this.DataContext).TypeFontSize = this.FontSize;
            var myScheme2 = new Typeface(this.FontFamily, this.FontStyle, FontWeights.SemiBold, this.FontStretch);
            ((TaskEditorViewModel)this.DataContext).Typeface2 = myScheme2;
            ((TaskEditorViewModel)this.DataContext).TypeFontSize2 = 18;
            ((TaskEditorViewModel)this.DataContext).DpiScale = VisualTreeHelper.GetDpi(this).PixelsPerDip;
        }

        public void Initialize(long projectID, long objectiveID, long? sourceID, long taskID = 0)
        {
            // Both branches pass the task ID through, except that a zero or negative ID goes in as
            // 0 (for example, -3 becomes 0).
            if (taskID > 0)
            {
                ((TaskEditorViewModel)this.DataContext).OpenResearchTask(projectID, objectiveID, sourceID, taskID);
            }
            else
            {
                ((TaskEditorViewModel)this.DataContext).OpenResearchTask(projectID, objectiveID, sourceID, 0);
            }

            // If no task ID exists after opening, the results grid is never built and no loaded
            // message is sent, so the form stays empty.
            if (((TaskEditorViewModel)this.DataContext).CurrentResearchTaskId == null)
            {
                LogUtil.Log("Research task edit requested, but no identification provided.", ELogPriority.Warning);
                return;
            }

            ((TaskEditorViewModel)this.DataContext).SupportedViews[0].View = new InfoGridView(EEditorContext.Task);
            // The grid is stored in the view model's first supported view and read back from
            // there, so the view model and this field hold the same instance.
            ResultsList = (InfoGridView)((TaskEditorViewModel)this.DataContext).SupportedViews[0].View;
            ResultsList.DataContext = this.DataContext;
            ResultsList.MyScreenType = EChildListTabType.Results;
            bottomPanelFrame.Content = ResultsList;

            // The bindings come from the view model, and MsgMonitor clears these same three
            // properties on close.
            ResultsList.childInfoGrid.SetBinding(DevExpress.Xpf.Grid.DataControlBase.ItemsSourceProperty, ((TaskEditorViewModel)this.DataContext).ResultsItemsBinding);
            ResultsList.childInfoGrid.SetBinding(DevExpress.Xpf.Grid.DataControlBase.SelectedItemProperty, ((TaskEditorViewModel)this.DataContext).ResultsSelectBinding);
            ResultsList.childInfoGrid.SetBinding(DevExpress.Xpf.Grid.DataControlBase.ColumnsSourceProperty, ((TaskEditorViewModel)this.DataContext).ResultsColumnsBinding);
            
            // Clearing the sort info means rows appear in the order the items source supplies
            // them.
            ResultsList.childInfoGrid.SortInfo.Clear();

            ((TaskEditorViewModel)this.DataContext).FinishDataSetup();

            // Sent only after FinishDataSetup, so the form loads its data once the view model is
            // ready. Every registered editor receives it, which is why FillContentFrames filters
            // on EditorContext.
            EditorDataLoadedMessage msg = new EditorDataLoadedMessage();
            msg.EditorContext = EEditorContext.Task;
            msg.TemplateCode = Constants.RESEARCH_TASK_TEMPLATE;
            msg.TemplateFormatType = ETemplateFormatType.Form;
            Messenger.Default.Send(msg);
        }

        private void FillContentFrames(EditorDataLoadedMessage msg)
        {
            // Messages for other editor contexts are ignored.
            if (msg.EditorContext == EEditorContext.Task)
            {
                tasksView.LoadData(ETemplateLevelType.Task, EEditorContext.Task);
            }
        }

        private void MsgMonitor(string nMsg)
        {
            if (nMsg == "CLOSE ACTIVITY WINDOW" || nMsg == "CLOSE SAVED ACTIVITY WINDOW")
            {
                // After the first close, ResultsList is null, so a repeated close message skips
                // teardown but still sends the closing and overlay messages.
                if (ResultsList != null)
                {
                    if (this.DataContext != null)
                    {
                        ((TaskEditorViewModel)(this.DataContext)).UnregisterEvents();
                    }

                    // Bindings are cleared before Dispose, so the grid no longer reads the view
                    // model's sources while it is being disposed.
                    ResultsList.ReleaseMouseCapture();
                    BindingOperations.ClearBinding(ResultsList.childInfoGrid, DevExpress.Xpf.Grid.DataControlBase.ItemsSourceProperty);
                    BindingOperations.ClearBinding(ResultsList.childInfoGrid, DevExpress.Xpf.Grid.DataControlBase.SelectedItemProperty);
                    BindingOperations.ClearBinding(ResultsList.childInfoGrid, DevExpress.Xpf.Grid.DataControlBase.ColumnsSourceProperty);
                    ResultsList.Dispose();
                    ResultsList = null;
                }

                Mouse.OverrideCursor = null;
                Messenger.Default.Send("ACTIVITY CLOSING");
                // Resets the combo prompts shown when no project or objective is selected.
                projectCombo.NullText = "Choose Project for this task...";
                objectiveCombo.NullText = "Choose Objective for this task...";
                // WasSaved is true only for the "CLOSE SAVED ACTIVITY WINDOW" message.
                Messenger.Default.Send(new RemoveTopOverlayMessage() { WasSaved = nMsg == "CLOSE SAVED ACTIVITY WINDOW" });
            }
        }

        /// <summary>
        /// Invoking nMsg with true blocks the shutdown, and invoking it with false allows it.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (this.DataContext != null)
            {
                bool droppedData;

                // When the view model refuses to close, nMsg(true) is sent and the method returns
                // at once, so all handlers stay registered.
                if (((TaskEditorViewModel)(this.DataContext)).CanCloseEditor(out droppedData))
                {
                    Messenger.Default.Send("DOCUMENT BEING DESTROYED");
                    Messenger.Default.Unregister<NavigateMessage>(this);
                    // This removes every remaining registration held by this recipient, whatever
                    // the message type or token.
                    Messenger.Default.Unregister(this);

                    ((TaskEditorViewModel)(this.DataContext)).Cleanup();
                    // DataContext becomes null, so the null checks in MsgMonitor and the mouse
                    // handler skip the view model from then on.
                    this.DataContext = null;
                    // Re-register to make Singleton work as expected...
                    SimpleIoc.Default.Unregister<TaskEditorViewModel>();
                    SimpleIoc.Default.Register<TaskEditorViewModel>();
                    LogUtil.Log("TaskEditor xmal  Unregistered messages and events");
                    nMsg(false);
                }
                else
                {
                    nMsg(true);
                    return;
                }
            }

            // Runs whenever closing is not blocked, after any nMsg call made above.
            nMsg(false);
            // When DataContext was already null, these are the only unregistration calls made.
            Messenger.Default.Unregister<string>(this, MsgMonitor);

            Messenger.Default.Unregister<Action<bool>>(this, "CONFIRMING SHUTDOWN", ShutdownActionMessageMonitor);
            Messenger.Default.Unregister<EditorRefreshMessage>(this, (action) => RefreshEditor(action));
            Messenger.Default.Unregister<EditorDataLoadedMessage>(this, (action) => FillContentFrames(action));
        }

        /// <summary>
        /// Rebuilds the form from scratch: the old form is cleaned up first, and the new one loads
        /// its data right away without waiting for a loaded message.
        /// </summary>
        private void RefreshEditor(EditorRefreshMessage msg)
        {
            if (msg.EditorContext == EEditorContext.Task)
            {
                if (tasksView != null)
                {
                    tasksView.Cleanup();
                    tasksView = null;
                }

                tasksView = new FormStyleView(ETemplateLevelType.Task, EEditorContext.Task);
                taskContentFrame.Content = tasksView;
                tasksView.LoadData(ETemplateLevelType.Task, EEditorContext.Task);
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Input priority runs below layout and render, so the loaded message goes out only
            // after the control has been laid out and drawn.
            this.Dispatcher.InvokeAsync(() => WindowFullyLoaded(), DispatcherPriority.Input);
        }

        internal void WindowFullyLoaded()
        {
            Messenger.Default.Send("ACTIVITY WINDOW LOADED");
            Mouse.OverrideCursor = null;
        }
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }

        private void UserControl_MouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            if (this.DataContext != null)
            {
                // Settings are saved on mouse-up only when the view model's dirty flag is set.
                if (((TaskEditorViewModel)(this.DataContext)).DirtyHgtSettings)
                {
                    ((TaskEditorViewModel)(this.DataContext)).SavePropertySettings();
                }
            }
        }

        void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Only runs when the control becomes visible.
            if ((bool)e.NewValue != true)
                return;

            // A UserControl is not focusable by default; it must take keyboard focus so that
            // UserControl_KeyDown receives Escape.
            this.Focusable = true;
            Keyboard.Focus(this);
        }

        void UserControl_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                ((TaskEditorViewModel)this.DataContext).CancelResearchEditCommand.Execute(true);
                // The event stays unhandled, so other handlers along the route still see the
                // Escape key.
                e.Handled = false;
            }
        }
    }
}
