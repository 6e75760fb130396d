using Fenvalix.Common;
using Fenvalix.DataAccess;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Grid;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for ObjectiveEditorView.xaml
    /// </summary>
    public partial class ObjectiveEditorView : UserControl
    {
        #region private members

        private FormStyleView objectiveView;

        private Guid                        RObjEditViewGUID;

        private TargetSubjectsView          subjectsView;
        private InfoGridView                _TasksList;

        #endregion private members

        #region constructor and destructor
        
        /// <summary>
        /// default
        /// </summary>
        public ObjectiveEditorView()
        {
            // A fresh GUID per instance tells apart log lines from several editors built over the
            // program's life.
            RObjEditViewGUID = Guid.NewGuid();

            LogUtil.Log(string.Format("ResearchObjEditView {0} constructed.", RObjEditViewGUID.ToString()), ELogPriority.Information);

            InitializeComponent();

            // event registration
            Messenger.Default.Register<string>(this, MsgMonitor);
            // Shutdown requests arrive under the "CONFIRMING SHUTDOWN" token; the callback is
            // answered with true to hold the shutdown and false to let it go ahead.
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);
            Messenger.Default.Register<EditorRefreshMessage>(this, action => RefreshEditor(action));
            Messenger.Default.Register<EditorDataLoadedMessage>(this, action => FillContentFrames(action));

            // The view model comes from the app-wide "Locator" resource; every cast in this class
            // assumes it is an ObjectiveEditorViewModel.
            this.DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).ObjectiveEditorContext;

            // The form view is created once here and only replaced when a refresh message arrives.
            objectiveView = new FormStyleView(ETemplateLevelType.Objective, EEditorContext.Objective);
            objContentFrame.Content = objectiveView;

            // build the child targets and subject child lists
            subjectsView = new TargetSubjectsView(this.DataContext);
            sidePanelSubjectsFrame.Content = subjectsView;

            // setup font typefaces for button display variations.
            Typeface ftFace = new Typeface(FontFamily, FontStyle, FontWeights.SemiBold, FontStretch);
            ((ObjectiveEditorViewModel)this.DataContext).Typeface2 = ftFace;
            ((ObjectiveEditorViewModel)this.DataContext).TypeFontSize2 = 18;
            ((ObjectiveEditorViewModel)this.DataContext).DpiScale = VisualTreeHelper.GetDpi(this).PixelsPerDip;

        }

        #endregion constructor and destructors

        #region public methods

        /// <summary>
        /// Opens and connects to the objective data and makes the objective form visible
        /// </summary>
        /// <param name="projectID"></param>
        /// <param name="objectiveID"></param>
        public void Initialize(long projectID, long objectiveID = 0)
        {
            if (objectiveID > 0)
            {
                ((ObjectiveEditorViewModel)this.DataContext).OpenResearchObjective(projectID, objectiveID);
            }
            else
            {
                ((ObjectiveEditorViewModel)this.DataContext).OpenResearchObjective(projectID, objectiveID);
            }

            // Without an objective id after opening, the task list is never built; _TasksList then
            // stays null and closing skips the binding release.
            if (((ObjectiveEditorViewModel)this.DataContext).CurrentResearchObjectiveId == null)
            {
                LogUtil.Log("Research objective edit requested, but no identification provided.", ELogPriority.Warning);
                return;
            }

            // construct the tabbed child list control
            ((ObjectiveEditorViewModel)this.DataContext).SupportedViews[0].View = new InfoGridView(EEditorContext.Objective);

            _TasksList = (InfoGridView)((ObjectiveEditorViewModel)this.DataContext).SupportedViews[0].View;
            _TasksList.DataContext = this.DataContext;
            _TasksList.MyScreenType = EChildListTabType.Tasks;
            childContentFrame.Content = _TasksList;

            // The grid's items, selection and columns all follow bindings owned by the view model;
            // the same three are cleared on close.
            _TasksList.childInfoGrid.SetBinding(DataControlBase.ItemsSourceProperty, ((ObjectiveEditorViewModel)this.DataContext).TaskItemsBinding);
            _TasksList.childInfoGrid.SetBinding(DataControlBase.SelectedItemProperty, ((ObjectiveEditorViewModel)this.DataContext).TaskSelectBinding);
            _TasksList.childInfoGrid.SetBinding(DataControlBase.ColumnsSourceProperty, ((ObjectiveEditorViewModel)this.DataContext).TaskColumnsBinding);
            // Clearing sort info leaves rows in the order the bound source supplies them.
            _TasksList.childInfoGrid.SortInfo.Clear();

            // Send message that the display frame has loaded
            ((ObjectiveEditorViewModel)this.DataContext).FinishDataSetup();
            // This view receives this message as well, so FillContentFrames renders the objective
            // form; handlers for other editor contexts ignore it.
            EditorDataLoadedMessage contentTargetMessage = new EditorDataLoadedMessage() { EditorContext = EEditorContext.Objective, TemplateCode = Constants.RESEARCH_OBJECTIVE_TEMPLATE, TemplateFormatType = ETemplateFormatType.Form };
            Messenger.Default.Send<EditorDataLoadedMessage>(contentTargetMessage);

            // Lets queued dispatcher work run before Initialize returns.
            DBUtils.DoEvents();

        }

        /// <summary>
        /// messages that the data related to the level is now loaded and the viewer should render
        /// </summary>
        /// <param name="msg"></param>
        private void FillContentFrames(EditorDataLoadedMessage msg)
        {
            // Refresh and load messages for other editors reach this view too and are ignored
            // here.
            if (msg.EditorContext == EEditorContext.Objective)
            {

                // render the display for objective type
                objectiveView.LoadData(ETemplateLevelType.Objective, EEditorContext.Objective);

            }

        }

        #endregion public methods

        #region private methods

        void MsgMonitor(string nMsg)
        {
            // Both messages close the editor; only the saved variant sets WasSaved on the overlay
            // message.
            if (nMsg == "CLOSE OBJECTIVE WINDOW" || nMsg == "CLOSE SAVED OBJECTIVE WINDOW")
            {
                // reset the side tab to the subjects/targets
                sideTabControl.SelectedIndex = 0;

                // Remove the fields namelist grid
                if (_TasksList != null)
                {
                    // View model events are unregistered before the grid bindings are cleared.
                    if (this.DataContext != null)
                    {
                        ((ObjectiveEditorViewModel)this.DataContext).UnregisterEvents();
                    }

                    // Any mouse capture held by the list is released before it is disposed.
                    _TasksList.ReleaseMouseCapture();

                    // Release the bindings info.namelist to this window
                    BindingOperations.ClearBinding(_TasksList.childInfoGrid, DataControlBase.ItemsSourceProperty);
                    BindingOperations.ClearBinding(_TasksList.childInfoGrid, DataControlBase.SelectedItemProperty);
                    BindingOperations.ClearBinding(_TasksList.childInfoGrid, DataControlBase.ColumnsSourceProperty);

                    // Disposing and nulling the list means a repeated close message skips this
                    // whole block.
                    _TasksList.Dispose();
                    _TasksList = null;
                }

                // Clears any busy cursor left from loading or saving.
                Mouse.OverrideCursor = null;

                // "OBJECTIVE CLOSING" goes out before the overlay removal is requested.
                Messenger.Default.Send<string>("OBJECTIVE CLOSING");
                Messenger.Default.Send<RemoveTopOverlayMessage>(new RemoveTopOverlayMessage() { WasSaved = (nMsg == "CLOSE SAVED OBJECTIVE WINDOW") });
            }
        }

        /// <summary>
        /// Monitors if the user may close the document
        /// </summary>
        /// <param name="nMsg"></param>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (this.DataContext != null)
            {
                bool mustWait = false;
                // The view model alone decides whether the editor may close; the mustWait value is
                // not read here.
                if(((ObjectiveEditorViewModel)this.DataContext).CanCloseEditor(out mustWait))
                {
                    Messenger.Default.Send<string>("DOCUMENT BEING DESTROYED");

                    // Unregister messengers
                    Messenger.Default.Unregister<NavigateMessage>(this);
                    // This drops every remaining registration of this view, string, shutdown,
                    // refresh and data-loaded messages alike, so no handler runs on the torn-down
                    // control.
                    Messenger.Default.Unregister(this);

                    if (this.DataContext != null)
                    {
                        ((ObjectiveEditorViewModel)this.DataContext).Cleanup();
                    }
                    // With DataContext null, the null checks in the mouse and shutdown handlers
                    // skip the view model from here on.
                    this.DataContext = null;

                    // The view model type is unregistered and registered again after its Cleanup,
                    // so the container is reset for the next editor.
                    Common.Ioc.SimpleIoc.Default.Unregister<ObjectiveEditorViewModel>();
                    // Reset the IOC registration.
                    Common.Ioc.SimpleIoc.Default.Register<ObjectiveEditorViewModel>();

                    LogUtil.Log("ObjectiveEditor xmal  Unregistered messages and events", ELogPriority.Information);
                    nMsg.Invoke(false);
                }
                else
                {
                    nMsg.Invoke(true);
                    return;
                }
            }

            nMsg.Invoke(false);

            // event registration
            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<Action<bool>>(this, "CONFIRMING SHUTDOWN", ShutdownActionMessageMonitor);
            Messenger.Default.Unregister<EditorRefreshMessage>(this, action => RefreshEditor(action));
            Messenger.Default.Unregister<EditorDataLoadedMessage>(this, action => FillContentFrames(action));

        }

        /// <summary>
        /// the editor needed the form view refreshed
        /// </summary>
        /// <param name="msg"></param>
        private void RefreshEditor(EditorRefreshMessage msg)
        {
            if (msg.EditorContext == EEditorContext.Objective)
            {

                // Remove and dispose the old container.
                if (objectiveView != null)
                {
                    // The previous form is cleaned up before a new one replaces it in the frame.
                    objectiveView.Cleanup();
                    objectiveView = null;
                }

                // A new form is built rather than reloading the old one, so the refreshed template
                // starts from an empty view.
                objectiveView = new FormStyleView(ETemplateLevelType.Objective, EEditorContext.Objective);
                objContentFrame.Content = objectiveView;

                // render the display for objective type
                objectiveView.LoadData(ETemplateLevelType.Objective, EEditorContext.Objective);
            }
        }

        #endregion private methods

        #region event handlers

        /// <summary>
        /// Control is loaded.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Input priority runs this only after pending layout and render work, so "OBJECTIVE
            // WINDOW LOADED" is sent and the busy cursor cleared once the control is actually on
            // screen rather than at the first Loaded event.
            this.Dispatcher.InvokeAsync(() => WindowFullyLoaded(), DispatcherPriority.Input);
        }

        internal void WindowFullyLoaded()
        {
            Messenger.Default.Send<string>("OBJECTIVE WINDOW LOADED");
            Mouse.OverrideCursor = null;
        }


        /// <summary>
        /// Size of the control changed.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }


        /// <summary>
        /// Mouse was released.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void UserControl_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if (this.DataContext != null)
            {
                // Row height settings are written only when flagged dirty; a mouse-up catches the
                // end of a splitter drag without saving on every move.
                if (((ObjectiveEditorViewModel)this.DataContext).DirtyHgtSettings)
                {
                    ((ObjectiveEditorViewModel)this.DataContext).SavePropertySettings();
                }
            }
        }


        /// <summary>
        /// this is used to set the focus to this control when it becomes
        /// the visible tab in a tab control.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                // The control must be focusable for Keyboard.Focus to succeed, otherwise Escape
                // never reaches UserControl_KeyDown.
                Focusable = true;  // make sure it can have focus
                Keyboard.Focus(this);  //Give focus to Window so all key handlers will work
            }
            else
            {
                return;
            }
        }


        /// <summary>
        /// trap actions for the control
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void UserControl_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                // close the window
                ((ObjectiveEditorViewModel)this.DataContext).CancelResearchEditCommand.Execute(true);
                // Leaving Handled false lets Escape keep routing to parent elements after the
                // cancel command runs.
                e.Handled = false;
            }
        }


        #endregion event handlers
    }
}
