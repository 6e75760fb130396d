/*
 * Hosts a project editor: a form view for the project in projContentFrame and an objectives grid
 * in childContentFrame, both driven by a ProjectEditorViewModel taken from the application's
 * "Locator" resource. The constructor registers messenger handlers and builds an empty form view.
 * Initialize must then be called to open a project, build and bind the grid, and broadcast an
 * EditorDataLoadedMessage. This view receives that message itself and only then loads the form's
 * data. String messages close the editor and tear down the grid, and a "CONFIRMING SHUTDOWN"
 * callback message asks the view model whether the editor may be destroyed.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;

using Fenvalix.Common;


namespace Fenvalix.MainApp
{
	/// <summary>
	/// Interaction logic for ProjectEditorView.xaml
	/// </summary>
	public partial class ProjectEditorView : UserControl
	{
		/// <summary>
		/// Form view for the project-level template; a refresh replaces the whole instance instead
		/// of reloading it.
		/// </summary>
		FormStyleView projectView;

		/// <summary>
		/// Per-instance id, used only in the construction log entry so separate editor instances
		/// can be told apart.
		/// </summary>
		private Guid ProjEditViewGUID;

		/// <summary>
		/// Created in Initialize; it stays null if no project was opened, and is set back to null
		/// after a close message tears it down, which the close handler checks before teardown.
		/// </summary>
		internal InfoGridView _ObjectivesList;


        public ProjectEditorView()
		{
            ProjEditViewGUID = Guid.NewGuid();
            LogUtil.Log(String.Format("ProjectEditView {0} constructed.", ProjEditViewGUID.ToString())
                            , ELogPriority.Information, null);
            this.InitializeComponent();

            // Every registration uses this instance as recipient; the shutdown handler also uses
            // the "CONFIRMING SHUTDOWN" token, so only callbacks sent with that token reach it.
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);
            Messenger.Default.Register<EditorRefreshMessage>(this, (action) =>
            {
                RefreshEditor(action);
            });
            Messenger.Default.Register<EditorDataLoadedMessage>(this, (action) =>
            {
                FillContentFrames(action);
            });

            // The "Locator" resource must already hold the view model, and its Initialize runs
            // before the form view below is created.
            this.DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).ProjectEditorContext;
            ((ProjectEditorViewModel)DataContext).Initialize();

            // The form is shown empty here; its data loads only when a Project-context
            // EditorDataLoadedMessage arrives.
            projectView = new FormStyleView(ETemplateLevelType.Project
                     , EEditorContext.Project);
            projContentFrame.Content = projectView;
 
        }

        /// <summary>
        /// A projectID of zero or less calls the parameterless OpenProject. If no CurrentProjectId
        /// results either way, a warning is logged and the method returns before the grid exists,
        /// so no data-loaded message is sent.
        /// </summary>
        public void Initialize(Int64 projectID = 0)
        {
            /***
             * the child lists need to be setup here, bindings need the child lists to work
             * ***/

            if (projectID > 0)
            {
                ((ProjectEditorViewModel)DataContext).OpenProject(projectID);
			}
            else
            {
                ((ProjectEditorViewModel)DataContext).OpenProject();
            }

            if (!((ProjectEditorViewModel)DataContext).CurrentProjectId.HasValue)
            {
                LogUtil.Log("Project edit requested, but no identification provided."
                                            , ELogPriority.Warning, null);
                return;
            }

            //create and setup the Objectives grid
            ((ProjectEditorViewModel)DataContext).SupportedViews[0].View = new InfoGridView(EEditorContext.Project);

            // The same grid is kept in SupportedViews[0] and in this field; its DataContext is the
            // editor's view model so the bindings below resolve against it.
            _ObjectivesList = (InfoGridView)((ProjectEditorViewModel)DataContext).SupportedViews[0].View;
            _ObjectivesList.DataContext = DataContext;
            _ObjectivesList.MyScreenType = EChildListTabType.Objectives;
            childContentFrame.Content = _ObjectivesList;

            //setup bindings ( no lookup column bindings for this grid )
            _ObjectivesList.childInfoGrid.SetBinding(DataControlBase.ItemsSourceProperty,
                            ((ProjectEditorViewModel)DataContext).ObjectiveItemsBinding);
            // These three bindings, for items, selection and columns, are the ones the close
            // handler clears before disposing the grid.
            _ObjectivesList.childInfoGrid.SetBinding(DataControlBase.SelectedItemProperty,
                 ((ProjectEditorViewModel)DataContext).ObjectiveSelectBinding);
            _ObjectivesList.childInfoGrid.SetBinding(DataControlBase.ColumnsSourceProperty,
                ((ProjectEditorViewModel)DataContext).ObjectiveColumnsBinding);

            //make sure no ORDER BY showing up 
            _ObjectivesList.childInfoGrid.SortInfo.Clear();

            ((ProjectEditorViewModel)DataContext).FinishDataSetup();

            // Sent through the global messenger, so this view's own registration calls
            // FillContentFrames and loads the form only after the grid and FinishDataSetup are
            // done.
            EditorDataLoadedMessage edLMsg = new EditorDataLoadedMessage
            {
                EditorContext = EEditorContext.Project
                ,
                TemplateCode = Constants.RESEARCH_PROJECT_TEMPLATE
                ,
                TemplateFormatType = ETemplateFormatType.Form
            };

            Messenger.Default.Send<EditorDataLoadedMessage>(edLMsg);

            DBUtils.DoEvents();

        }

        /// <summary>
        /// Messages for any other editor context are ignored.
        /// </summary>
        private void FillContentFrames(EditorDataLoadedMessage msg)
        {
            if (msg.EditorContext == EEditorContext.Project)
            {
                projectView.LoadData(ETemplateLevelType.Project, EEditorContext.Project);
            }
        }

        private void MsgMonitor(string nMsg)
        {
            // Both strings run the same teardown; they differ only in the WasSaved flag sent in
            // the overlay message.
            if (nMsg == "CLOSE PROJECT WINDOW" ||
               nMsg == "CLOSE SAVED PROJECT WINDOW")
            {
                // area added to remove child grids 
                if (_ObjectivesList != null)
                {
                    if (DataContext != null)
                    {
                        ((ProjectEditorViewModel)DataContext).UnregisterEvents();
                    }
                    _ObjectivesList.ReleaseMouseCapture();

                    //disconnect the GridControl binding - this is what keeps things wired up,
                    //  the ItemSource must be dissconnected before the grid is set to NULL
                    BindingOperations.ClearBinding(_ObjectivesList.childInfoGrid, DataControlBase.ItemsSourceProperty);
                    BindingOperations.ClearBinding(_ObjectivesList.childInfoGrid, DataControlBase.SelectedItemProperty);
                    BindingOperations.ClearBinding(_ObjectivesList.childInfoGrid, DataControlBase.ColumnsSourceProperty);

                    // Disposed and then nulled, so a later close message skips the grid teardown
                    // and only repeats the notifications.
                    _ObjectivesList.Dispose();
                    _ObjectivesList = null;
                }
                // Clears any cursor override set elsewhere, such as during loading.
                Mouse.OverrideCursor = null;

                // Other listeners hear "PROJECT CLOSING" before the overlay removal request is
                // sent.
                Messenger.Default.Send<string>("PROJECT CLOSING");

                var msg = new RemoveTopOverlayMessage
                {
                    WasSaved = nMsg == "CLOSE SAVED PROJECT WINDOW"
                };
                Messenger.Default.Send<RemoveTopOverlayMessage>(msg);

            }
        }

        /// <summary>
        /// The callback's argument is the answer: true when CanCloseEditor returns false, which
        /// leaves every registration in place. When closing is allowed, the view broadcasts
        /// "DOCUMENT BEING DESTROYED", drops its messenger registrations, cleans up and detaches
        /// the view model, and unregisters then re-registers ProjectEditorViewModel in the
        /// SimpleIoc container. With no DataContext it only answers false and unregisters.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (DataContext != null)
            {
                bool canClose;
                if (((ProjectEditorViewModel)DataContext).CanCloseEditor(out canClose))
                {
                    Messenger.Default.Send<string>("DOCUMENT BEING DESTROYED");
                    Messenger.Default.Unregister<NavigateMessage>(this);
                    // Removes all of this recipient's registrations, whatever their message type
                    // or token.
                    Messenger.Default.Unregister(this);
                    ((ProjectEditorViewModel)DataContext).Cleanup();
                    // With the DataContext gone, the mouse-up handler's null check skips saving
                    // settings.
                    DataContext = null;

                    Fenvalix.Common.Ioc.SimpleIoc.Default.Unregister<ProjectEditorViewModel>();
                    Fenvalix.Common.Ioc.SimpleIoc.Default.Register<ProjectEditorViewModel>();
                    LogUtil.Log("ProjectEditor xmal  Unregistered messages and events", ELogPriority.Information, null);

                    nMsg(false);
                }
                else
                {
                    // yes, message returned True, NOT false
                    nMsg(true);
                    return;
                }
            }

            // This runs unless closing was refused, so after the false answer above the callback
            // is called a second time with false.
            nMsg(false);

            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<Action<bool>>(this, "CONFIRMING SHUTDOWN", ShutdownActionMessageMonitor);
            Messenger.Default.Unregister<EditorRefreshMessage>(this, (action) =>
            {
                RefreshEditor(action);
            });
            Messenger.Default.Unregister<EditorDataLoadedMessage>(this, (action) =>
            {
                FillContentFrames(action);
            });

        }

        /// <summary>
        /// Rebuilds rather than reloads: the old form view is cleaned up, and a new one is placed
        /// in the frame and loaded at once.
        /// </summary>
        private void RefreshEditor(EditorRefreshMessage msg)
        {
            if (msg.EditorContext == EEditorContext.Project)
            {
                if (projectView != null)
                {
                    projectView.Cleanup();
                    projectView = null;
                }
                projectView = new FormStyleView(ETemplateLevelType.Project, EEditorContext.Project);
                projContentFrame.Content = projectView;
                projectView.LoadData(ETemplateLevelType.Project, EEditorContext.Project);
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Queued at Input priority so WindowFullyLoaded runs after pending higher-priority
            // dispatcher work, such as data binding and rendering.
            Dispatcher.InvokeAsync(() => { WindowFullyLoaded(); }, System.Windows.Threading.DispatcherPriority.Input);
        }

        internal void WindowFullyLoaded()
        {
            // Tells listeners the editor is shown and clears any cursor override.
            Messenger.Default.Send<string>("PROJECT WINDOW LOADED");
            Mouse.OverrideCursor = null;
        }


        private void ShowUserControl(NavigateMessage nm)
        {
        }


        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }

        private void UserControl_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // reads current values and saves to user settings in ProjectEditorview if dirty
            if ((DataContext != null) &&
                 (((ProjectEditorViewModel)DataContext).DirtyHgtSettings))
            {
                ((ProjectEditorViewModel)DataContext).SavePropertySettings();
            }
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Hiding the control does nothing; when it becomes visible it is made focusable and
            // takes keyboard focus, so the KeyDown handler below can see Escape.
            if ((bool)e.NewValue == false)
            {
                return;
            }
            this.Focusable = true;
            Keyboard.Focus(this);

        }

        private void UserControl_KeyDown(object sender, KeyEventArgs e)
        {
            // Escape runs the view model's cancel command with true as its parameter.
            if (e.Key == Key.Escape)
            {
                ((ProjectEditorViewModel)DataContext).CancelResearchEditCommand.Execute(true);
                e.Handled = false;      // false just to be consistent, this is a catchall
            }
        }

    }
}
