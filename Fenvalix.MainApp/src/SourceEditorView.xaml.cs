/*
 * Hosts an editor for one source record: a form view in srcContentFrame, an info-record grid tab,
 * side tabs for media and tasks, and one media viewer that moves between the docked ViewerHostGrid
 * and a floating popup window. Most coordination runs through Messenger.Default. The constructor
 * registers the handlers, Initialize or InitializeCopy loads data into SourceEditorViewModel and
 * then broadcasts EditorDataLoadedMessage, which this view handles itself to fill the form. Close
 * and shutdown messages undo the grid bindings, viewer placement and registrations, and the view
 * model keeps the row heights and saves them through SaveHgtSettings.
 */
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Grid;
using System;
using System.Collections;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

namespace Fenvalix.MainApp
{
  public partial class SourceEditorView : UserControl
  {
    private MediaPanel _MediaPanel;
    private PlanningPanelView _PlanningPanel;
    private FormStyleView sourceView;
    /// <summary>
    /// Built in Initialize only once a source is identified, and disposed and set to null when the
    /// window closes, so it is null before loading and after closing.
    /// </summary>
    private InfoGridView InfoRecList;
    /// <summary>
    /// One-shot flag set by detailTab_PreviewMouseDown and consumed by
    /// overrideTextEditor_GotKeyboardFocus.
    /// </summary>
    private bool _suppressNextEditorFocus;
    /// <summary>
    /// Random per-instance id that appears only in the construction log entry, so log lines can be
    /// matched to one view instance.
    /// </summary>
    private Guid SrcEditViewGUID;
    /// <summary>
    /// Non-null only while the viewer is floated; the Hide and Dock paths set it back to null after
    /// closing it.
    /// </summary>
    public ViewerPopupWindow _MediaViewerPopupWindow;
    /// <summary>
    /// The single viewer instance; it is never recreated, only moved between ViewerHostGrid and the
    /// popup, and it is set to null at shutdown.
    /// </summary>
    public MediaViewerView _FenvalixMediaViewer;

    public SourceEditorView()
    {
      this.SrcEditViewGUID = Guid.NewGuid();
      LogUtil.Log(string.Format("SrcEditView {0} constructed.", (object) this.SrcEditViewGUID.ToString()), ELogPriority.Information, new Guid?());
      this.InitializeComponent();
      // The view model comes from the application-wide "Locator" resource, so its lifetime is tied
      // to the IoC registration that ShutdownActionMessageMonitor resets.
      this.DataContext = (object) ((ViewModelLocator) Application.Current.Resources[(object) "Locator"]).SourceEditorContext;
      ((SourceEditorViewModel) this.DataContext).Initialize();
      this.sourceView = new FormStyleView(ETemplateLevelType.Source, EEditorContext.Source);
      this.srcContentFrame.Content = (object) this.sourceView;
      this._FenvalixMediaViewer = new MediaViewerView(EMediaOwnerType.SOURCE);
      this.ViewerHostGrid.Children.Add((UIElement) this._FenvalixMediaViewer);
      // Each handler is registered for this instance; the shutdown path removes them so a
      // discarded view stops reacting to broadcasts.
      Messenger.Default.Register<string>((object) this, new Action<string>(this.MsgMonitor));
      Messenger.Default.Register<SwitchSidePanelMessage>((object) this, new Action<SwitchSidePanelMessage>(this.SwitchTabPanel));
      Messenger.Default.Register<Action<bool>>((object) this, "CONFIRMING SHUTDOWN", false, new Action<Action<bool>>(this.ShutdownActionMessageMonitor));
      Messenger.Default.Register<ViewerActionMessage>((object) this, new Action<ViewerActionMessage>(this.ViewerActionMonitor));
      // This view receives its own EditorDataLoadedMessage from Initialize or InitializeCopy,
      // which is how the form view gets filled.
      Messenger.Default.Register<EditorDataLoadedMessage>((object) this, (Action<EditorDataLoadedMessage>) (action => this.FillContentFrames(action)));
      Messenger.Default.Register<EditorRefreshMessage>((object) this, (Action<EditorRefreshMessage>) (action => this.RefreshEditor(action)));
      ((SourceEditorViewModel) this.DataContext).FullContentHgt = this.fullContentRow.ActualHeight;
      this._MediaPanel = new MediaPanel(EMediaOwnerType.SOURCE, false);
      this._PlanningPanel = new PlanningPanelView(EEditorContext.Source);
      this._PlanningPanel.MyScreenType = EChildListTabType.Tasks;
      // Tab order matters: index 0 is Media and index 1 is Tasks, and SwitchTabPanel and
      // MsgMonitor select tabs by index.
      this.sideTabControl.Items.Add((object) new DXTabItem()
      {
        Header = (object) "_Media",
        MinHeight = 20.0,
        Content = (object) this._MediaPanel
      });
      this.sideTabControl.Items.Add((object) new DXTabItem()
      {
        Header = (object) "_Tasks",
        MinHeight = 20.0,
        Content = (object) this._PlanningPanel
      });
    }

    /// <summary>
    /// The message carries a raw index into sideTabControl.Items, so 0 selects Media and 1 selects
    /// Tasks.
    /// </summary>
    private void SwitchTabPanel(SwitchSidePanelMessage msg)
    {
      this.sideTabControl.SelectedIndex = msg.TabIndex;
    }

    public void Initialize(long TemplateCode, long SourceID = 0)
    {
      // SourceID takes priority. With SourceID 12 and TemplateCode 3 an existing source opens.
      // With SourceID 0 and TemplateCode 3 a new source opens from template 3. With both 0 nothing
      // is opened, and the check below decides the outcome.
      if (SourceID > 0L)
        ((SourceEditorViewModel) this.DataContext).OpenSource(new long?(TemplateCode), new long?(SourceID));
      else if (TemplateCode > 0L)
        ((SourceEditorViewModel) this.DataContext).OpenSource(new long?(TemplateCode), new long?());
      long? currentSourceId = ((SourceEditorViewModel) this.DataContext).CurrentSourceId;
      // A missing id only logs a warning, so the grid stays unbuilt and no load messages are sent.
      if (!currentSourceId.HasValue)
      {
        LogUtil.Log("Source edit requested, but no identification provided.", ELogPriority.Warning, new Guid?());
      }
      else
      {
        // The parameter is overwritten with the view model's template code so the broadcast
        // matches the source actually opened, not the value the caller passed.
        TemplateCode = ((SourceEditorViewModel) this.DataContext).CurrentSourceTemplateCode;
        ((SourceEditorViewModel) this.DataContext).SupportedViews[0].View = (UserControl) new InfoGridView(EEditorContext.Source);
        this.InfoRecList = (InfoGridView) ((SourceEditorViewModel) this.DataContext).SupportedViews[0].View;
        this.InfoRecList.DataContext = this.DataContext;
        this.InfoRecList.MyScreenType = EChildListTabType.InfoRecs;
        this.infoRecTabItem.Content = (object) this.InfoRecList;
        // The grid's items, selection and columns are bound to bindings the view model supplies,
        // which keeps the view model as the owner of the data. MsgMonitor clears these same three
        // bindings on close.
        this.InfoRecList.childInfoGrid.SetBinding(DataControlBase.ItemsSourceProperty, ((SourceEditorViewModel) this.DataContext).InfoRecItemsBinding);
        this.InfoRecList.childInfoGrid.SetBinding(DataControlBase.SelectedItemProperty, ((SourceEditorViewModel) this.DataContext).InfoRecSelectBinding);
        this.InfoRecList.childInfoGrid.SetBinding(DataControlBase.ColumnsSourceProperty, ((SourceEditorViewModel) this.DataContext).InfoRecColumnsBinding);
        this.InfoRecList.childInfoGrid.SortInfo.Clear();
        ((SourceEditorViewModel) this.DataContext).FinishDataSetup();
        Messenger.Default.Send<EditorDataLoadedMessage>(new EditorDataLoadedMessage()
        {
          EditorContext = EEditorContext.Source,
          TemplateCode = TemplateCode,
          TemplateFormatType = ETemplateFormatType.System
        });
        Messenger.Default.Send<MediaLinksLoadedMessage>(new MediaLinksLoadedMessage()
        {
          EditorContext = EEditorContext.Source,
          MediaLinks = ((SourceEditorViewModel) this.DataContext).SourceData.SourceMediaLinks
        });
      }
    }

    /// <summary>
    /// Unlike Initialize, the copy path builds no info-record grid and does no id check; it only
    /// creates the copy and broadcasts the same two load messages.
    /// </summary>
    public void InitializeCopy(long copySourceID)
    {
      ((SourceEditorViewModel) this.DataContext).NewSourceFromCopy(copySourceID);
      long sourceTemplateCode = ((SourceEditorViewModel) this.DataContext).CurrentSourceTemplateCode;
      Messenger.Default.Send<EditorDataLoadedMessage>(new EditorDataLoadedMessage()
      {
        EditorContext = EEditorContext.Source,
        TemplateCode = sourceTemplateCode,
        TemplateFormatType = ETemplateFormatType.System
      });
      Messenger.Default.Send<MediaLinksLoadedMessage>(new MediaLinksLoadedMessage()
      {
        EditorContext = EEditorContext.Source,
        MediaLinks = ((SourceEditorViewModel) this.DataContext).SourceData.SourceMediaLinks
      });
    }

    private bool IsViewerExternal()
    {
      return ((SourceEditorViewModel) this.DataContext).CurrentMediaViewerUseMode == EMediaViewerUseModes.External;
    }

    /// <summary>
    /// The mode is always stored on the view model, but the broadcast to viewer listeners is sent
    /// only while a viewer instance exists.
    /// </summary>
    private void SetViewUseMode(EMediaViewerUseModes useMode)
    {
      ((SourceEditorViewModel) this.DataContext).CurrentMediaViewerUseMode = useMode;
      if (this._FenvalixMediaViewer == null)
        return;
      Messenger.Default.Send<ViewerUseModeMessage>(new ViewerUseModeMessage()
      {
        OwnerType = EMediaOwnerType.SOURCE,
        ViewerUseMode = useMode
      });
    }

    /// <summary>
    /// Ignores load messages from other editor contexts, since every editor shares the same
    /// messenger.
    /// </summary>
    private void FillContentFrames(EditorDataLoadedMessage msg)
    {
      if (msg.EditorContext != EEditorContext.Source)
        return;
      this.sourceView.LoadData(ETemplateLevelType.Source, EEditorContext.Source);
    }

    private void MsgMonitor(string nMsg)
    {
      // Only the two close strings act, and both run the same teardown. The saved variant differs
      // only in the WasSaved flag of the final overlay message.
      if (!(nMsg == "CLOSE SOURCE WINDOW") && !(nMsg == "CLOSE SAVED SOURCE WINDOW"))
        return;
      this.sideTabControl.SelectedIndex = 0;
      // The viewer is released from the popup before the popup is closed, so the control is
      // detached from the window it was hosted in.
      if (this._FenvalixMediaViewer != null && this._MediaViewerPopupWindow != null)
      {
        this._MediaViewerPopupWindow.ReleaseControl(this._FenvalixMediaViewer);
        if (this._MediaViewerPopupWindow != null)
          this._MediaViewerPopupWindow.Close();
      }
      if (this.InfoRecList != null)
      {
        // Column details are saved before the grid bindings are cleared and the grid disposed,
        // while the column state is still available.
        if (this.DataContext != null)
        {
          ((SourceEditorViewModel) this.DataContext).SaveColumnDetails();
          ((SourceEditorViewModel) this.DataContext).UnregisterEvents();
        }
        this.InfoRecList.ReleaseMouseCapture();
        BindingOperations.ClearBinding((DependencyObject) this.InfoRecList.childInfoGrid, DataControlBase.ItemsSourceProperty);
        BindingOperations.ClearBinding((DependencyObject) this.InfoRecList.childInfoGrid, DataControlBase.SelectedItemProperty);
        BindingOperations.ClearBinding((DependencyObject) this.InfoRecList.childInfoGrid, DataControlBase.ColumnsSourceProperty);
        this.InfoRecList.Dispose();
        this.InfoRecList = (InfoGridView) null;
      }
      Mouse.OverrideCursor = (Cursor) null;
      Messenger.Default.Send<string>("SOURCE CLOSING");
      Messenger.Default.Send<RemoveTopOverlayMessage>(new RemoveTopOverlayMessage()
      {
        WasSaved = (nMsg == "CLOSE SAVED SOURCE WINDOW")
      });
    }

    /// <summary>
    /// Rather than reloading in place, the old form view is cleaned up and replaced with a new one,
    /// which is then loaded.
    /// </summary>
    private void RefreshEditor(EditorRefreshMessage msg)
    {
      if (msg.EditorContext != EEditorContext.Source)
        return;
      if (this.sourceView != null)
      {
        this.sourceView.Cleanup();
        this.sourceView = (FormStyleView) null;
      }
      this.sourceView = new FormStyleView(ETemplateLevelType.Source, EEditorContext.Source);
      this.srcContentFrame.Content = (object) this.sourceView;
      this.sourceView.LoadData(ETemplateLevelType.Source, EEditorContext.Source);
    }

    private void ViewerActionMonitor(ViewerActionMessage obj)
    {
      if (obj.EditorType != EMediaOwnerType.SOURCE)
        return;
      switch (obj.ViewerAction)
      {
        // Hiding also ends floating. The popup's geometry is written to settings for the next
        // float, and the Closing handler is detached before Close so it does not run. The viewer
        // is then put back in the host grid only if it is not already a child.
        case EViewerActions.HideViewer:
          this.DeflateInternalViewer();
          if (this._FenvalixMediaViewer != null)
          {
            if (this.IsViewerExternal() && this._MediaViewerPopupWindow != null)
            {
              Properties.Settings.Default.ExtViewerTop = this._MediaViewerPopupWindow.Top;
              Properties.Settings.Default.ExtViewerHeight = this._MediaViewerPopupWindow.Height;
              Properties.Settings.Default.ExtViewerLeft = this._MediaViewerPopupWindow.Left;
              Properties.Settings.Default.ExtViewerWidth = this._MediaViewerPopupWindow.Width;
              this._MediaViewerPopupWindow.Closing -= new System.ComponentModel.CancelEventHandler(this.MediaViewerPopupWindow_Closing);
              this._MediaViewerPopupWindow.ReleaseControl(this._FenvalixMediaViewer);
              if (this._MediaViewerPopupWindow != null)
                this._MediaViewerPopupWindow.Close();
              this._MediaViewerPopupWindow = (ViewerPopupWindow) null;
            }
            if (this.ViewerHostGrid.Children.Contains((UIElement) this._FenvalixMediaViewer))
              break;
            this.ViewerHostGrid.Children.Add((UIElement) this._FenvalixMediaViewer);
            break;
          }
          break;
        case EViewerActions.ShowViewer:
          this.InflateInternalViewer();
          break;
        // Floats only when the viewer is docked, meaning it is a child of ViewerHostGrid. Repeated
        // float requests or a null viewer are ignored.
        case EViewerActions.FloatViewer:
          if (this._FenvalixMediaViewer == null || !this.ViewerHostGrid.Children.Contains((UIElement) this._FenvalixMediaViewer))
            break;
          this.ViewerHostGrid.Children.Remove((UIElement) this._FenvalixMediaViewer);
          // The popup reopens at the last saved position and size, and the animation helper moves
          // it into view when those saved values put it off-screen.
          this._MediaViewerPopupWindow = new ViewerPopupWindow(this._FenvalixMediaViewer)
          {
            Owner = Application.Current.MainWindow,
            Top = Properties.Settings.Default.ExtViewerTop,
            Height = Properties.Settings.Default.ExtViewerHeight,
            Left = Properties.Settings.Default.ExtViewerLeft,
            Width = Properties.Settings.Default.ExtViewerWidth,
            WindowState = WindowState.Normal
          };
          AnimatedWindowPositionHelpher.EnsureWindowIsVisibleWithAnimation(this._MediaViewerPopupWindow, 0.3);
          // Hooking Closing lets a user-closed popup return the viewer to the host grid through
          // MediaViewerPopupWindow_Closing.
          this._MediaViewerPopupWindow.Closing += new System.ComponentModel.CancelEventHandler(this.MediaViewerPopupWindow_Closing);
          this.DeflateInternalViewer();
          this._MediaViewerPopupWindow.Show();
          this.SetViewUseMode(EMediaViewerUseModes.External);
          break;
        case EViewerActions.DockViewer:
          // Docking needs an existing popup and External mode. Otherwise it logs and returns
          // without changing layout, so a second dock request does nothing.
          if (this._FenvalixMediaViewer != null && this.IsViewerExternal() && this._MediaViewerPopupWindow != null)
          {
            Properties.Settings.Default.ExtViewerTop = this._MediaViewerPopupWindow.Top;
            Properties.Settings.Default.ExtViewerHeight = this._MediaViewerPopupWindow.Height;
            Properties.Settings.Default.ExtViewerLeft = this._MediaViewerPopupWindow.Left;
            Properties.Settings.Default.ExtViewerWidth = this._MediaViewerPopupWindow.Width;
            this._MediaViewerPopupWindow.Closing -= new System.ComponentModel.CancelEventHandler(this.MediaViewerPopupWindow_Closing);
            this._MediaViewerPopupWindow.ReleaseControl(this._FenvalixMediaViewer);
            if (this._MediaViewerPopupWindow != null)
              this._MediaViewerPopupWindow.Close();
            this._MediaViewerPopupWindow = (ViewerPopupWindow) null;
            this.InflateInternalViewer();
            break;
          }
          LogUtil.Log("Attempted to dock viewer when already internal.", ELogPriority.Information, new Guid?());
          return;
      }
    }

    private void InflateInternalViewer()
    {
      if (this._FenvalixMediaViewer == null)
        return;
      double num1 = XTools.ConvertSettingsStrToGL((object) Properties.Settings.Default.SrcEditViewHgt, (object) null).Value;
      if (num1 < this.SrcContentRow.ActualHeight)
        num1 = this.SrcContentRow.ActualHeight;
      if (num1 > this.fullContentRow.ActualHeight * 0.95)
        num1 = this.fullContentRow.ActualHeight * 0.6;
      // A splitter row of 6 makes the splitter usable again; DeflateInternalViewer sets it back to
      // 0.
      this.ViewerDataSplitter.Visibility = Visibility.Visible;
      this.SrcViewerSplitterRow.Height = new GridLength(6.0);
      if (!this.ViewerHostGrid.Children.Contains((UIElement) this._FenvalixMediaViewer))
        this.ViewerHostGrid.Children.Add((UIElement) this._FenvalixMediaViewer);
      this.ViewerHostGrid.Visibility = Visibility.Visible;
      this.SetViewUseMode(EMediaViewerUseModes.Internal);
      // Pumping the dispatcher lets layout run so SrcContentRow.ActualHeight reflects the viewer
      // just shown before it is read.
      DBUtils.DoEvents();
      double num2 = this.SrcContentRow.ActualHeight;
      // A form row above 95% of the full height would leave almost no room for the viewer, so it
      // is reset to 60%. For example, with a full height of 1000 and a form row of 980, 980 > 950
      // and the row becomes 600.
      if (num2 > (double) this.fullContentRow.ActualHeight * 0.95)
        num2 = this.fullContentRow.ActualHeight * 0.6;
      ((SourceEditorViewModel) this.DataContext).SrcEditViewHgt = XTools.GetGridLength(num2, false);
      this.InvalidateVisual();
      ((SourceEditorViewModel) this.DataContext).SaveHgtSettings();
    }

    /// <summary>
    /// Collapses the viewer area and zeroes the splitter row so the form row takes the freed space.
    /// </summary>
    private void DeflateInternalViewer()
    {
      this.ViewerHostGrid.Visibility = Visibility.Collapsed;
      this.ViewerDataSplitter.Visibility = Visibility.Hidden;
      this.SrcViewerSplitterRow.Height = new GridLength(0.0);
      double num1 = ((SourceEditorViewModel) this.DataContext).SrcEditViewHgt.Value;
      // A stored height of 0 falls back to 60% of the full content height; for a full height of
      // 1000 that gives 600.
      if (num1 == 0.0)
        num1 = this.fullContentRow.ActualHeight * 0.6;
      // The stored length is turned into a star size when it is not star or is 0. A pixel length
      // of 400 becomes 400*, so the row scales proportionally while the viewer is hidden.
      if (!((SourceEditorViewModel) this.DataContext).SrcEditViewHgt.IsStar || ((SourceEditorViewModel) this.DataContext).SrcEditViewHgt.Value == 0.0)
        ((SourceEditorViewModel) this.DataContext).SrcEditViewHgt = new GridLength(num1, GridUnitType.Star);
      ((SourceEditorViewModel) this.DataContext).SaveHgtSettings();
    }

    /// <summary>
    /// Runs only when the popup closes without first being unhooked by the Hide or Dock paths, for
    /// example when the user closes the window. It hides the docked area and re-parents the viewer
    /// to the host grid.
    /// </summary>
    private void MediaViewerPopupWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
    {
      this.ViewerHostGrid.Visibility = Visibility.Collapsed;
      this.ViewerDataSplitter.Visibility = Visibility.Hidden;
      this.SrcViewerSplitterRow.Height = new GridLength(0.0);
      // Unhooking here keeps this handler from running again for the same window.
      this._MediaViewerPopupWindow.Closing -= new System.ComponentModel.CancelEventHandler(this.MediaViewerPopupWindow_Closing);
      this._MediaViewerPopupWindow.ReleaseControl(this._FenvalixMediaViewer);
      this.ViewerHostGrid.Children.Add((UIElement) this._FenvalixMediaViewer);
    }

    /// <summary>
    /// The callback receives true when the view model refuses to close the editor, and false after
    /// this view has torn itself down or when it has no view model.
    /// </summary>
    private void ShutdownActionMessageMonitor(Action<bool> nMsg)
    {
      if (this.DataContext != null)
      {
        if (((SourceEditorViewModel) this.DataContext).CanCloseEditor(out bool _))
        {
          if (this._FenvalixMediaViewer != null)
          {
            // The viewer is detached from whichever parent holds it, the host grid or the popup,
            // before the fields are set to null.
            if (this.ViewerHostGrid.Children.Contains((UIElement) this._FenvalixMediaViewer))
              this.ViewerHostGrid.Children.Remove((UIElement) this._FenvalixMediaViewer);
            else if (this._MediaViewerPopupWindow != null)
            {
              this._MediaViewerPopupWindow.ReleaseControl(this._FenvalixMediaViewer);
              if (this._MediaViewerPopupWindow != null)
                this._MediaViewerPopupWindow.Close();
            }
          }
          Messenger.Default.Send<string>("DOCUMENT BEING DESTROYED");
          // Tab contents are set to null before the items are cleared, so the panels lose their
          // tab parent before the references to them are dropped.
          foreach (DXTabItem dxTabItem in (IEnumerable) this.sideTabControl.Items)
            dxTabItem.Content = (object) null;
          this.sideTabControl.Items.Clear();
          this._FenvalixMediaViewer = (MediaViewerView) null;
          this._MediaPanel = (MediaPanel) null;
          this._PlanningPanel = (PlanningPanelView) null;
          this._MediaViewerPopupWindow = (ViewerPopupWindow) null;
          Messenger.Default.Unregister((object) this);
          ((SourceEditorViewModel) this.DataContext).Cleanup();
          this.DataContext = (object) null;
          // Unregistering and then registering the type again drops the container's current
          // instance, so the next resolution of SourceEditorViewModel creates a new view model
          // instead of returning this cleaned-up one.
          SimpleIoc.Default.Unregister<SourceEditorViewModel>();
          SimpleIoc.Default.Register<SourceEditorViewModel>();
          nMsg(false);
          return;
        }
        else
        {
          nMsg(true);
          return;
        }
      }
      nMsg(false);
      Messenger.Default.Unregister<string>((object) this, new Action<string>(this.MsgMonitor));
      Messenger.Default.Unregister<SwitchSidePanelMessage>((object) this, new Action<SwitchSidePanelMessage>(this.SwitchTabPanel));
      Messenger.Default.Unregister<Action<bool>>((object) this, "CONFIRMING SHUTDOWN", new Action<Action<bool>>(this.ShutdownActionMessageMonitor));
      Messenger.Default.Unregister<ViewerActionMessage>((object) this, new Action<ViewerActionMessage>(this.ViewerActionMonitor));
      Messenger.Default.Unregister<EditorDataLoadedMessage>((object) this, (Action<EditorDataLoadedMessage>) (action => this.FillContentFrames(action)));
      Messenger.Default.Unregister<EditorRefreshMessage>((object) this, (Action<EditorRefreshMessage>) (action => this.RefreshEditor(action)));
    }

    /// <summary>
    /// Input priority is lower than the dispatcher's layout and render priorities, so
    /// WindowFullyLoaded runs after the first layout pass, when ActualHeight has real values.
    /// </summary>
    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
      this.Dispatcher.InvokeAsync((Action) (() => this.WindowFullyLoaded()), DispatcherPriority.Input);
    }

    internal void WindowFullyLoaded()
    {
      Messenger.Default.Send<string>("SOURCE WINDOW LOADED");
      Mouse.OverrideCursor = (Cursor) null;
      if (this.DataContext == null || this.fullContentRow == null)
        return;
      ((SourceEditorViewModel) this.DataContext).FullContentHgt = this.fullContentRow.ActualHeight;
    }

    /// <summary>
    /// Heights are saved only when the view model marks them dirty, for example after a splitter
    /// drag ends with the mouse release.
    /// </summary>
    private void UserControl_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
    {
      if (this.DataContext == null || !((SourceEditorViewModel) this.DataContext).DirtyHgtSettings)
        return;
      ((SourceEditorViewModel) this.DataContext).SaveHgtSettings();
    }

    /// <summary>
    /// Keeps the view model's full-height value current, because the 95% and 60% rules in the
    /// viewer methods depend on this row's height.
    /// </summary>
    private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
    {
      if (this.DataContext == null)
        return;
      ((SourceEditorViewModel) this.DataContext).FullContentHgt = this.fullContentRow.ActualHeight;
    }

    /// <summary>
    /// Focus is taken only when the control becomes visible, so key presses such as Escape reach
    /// UserControl_KeyDown.
    /// </summary>
    private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
      if (!(bool) e.NewValue)
        return;
      this.Focusable = true;
      Keyboard.Focus((IInputElement) this);
    }

    private void UserControl_KeyDown(object sender, KeyEventArgs e)
    {
      if (e.Key != Key.Escape)
        return;
      ((SourceEditorViewModel) this.DataContext).CancelSourceEditCommand.Execute(true);
      // The event is left unhandled so it keeps routing to outer elements after the cancel command
      // runs.
      e.Handled = false;
    }

    /// <summary>
    /// SelectionChanged bubbles up from nested selectors, so only events raised by a TabControl
    /// itself are turned into a TabControlChangeMessage.
    /// </summary>
    private void bottomTabControl_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      if (!(e.Source is TabControl))
        return;
      TabControl source = (TabControl) e.Source;
      if (source == null || !source.HasItems)
        return;
      TabControlChangeMessage message = new TabControlChangeMessage();
      message.TabControlName = source.Name;
      message.ActiveTabName = ((TabItem) source.SelectedItem).Name;
      Messenger.Default.Send<TabControlChangeMessage>(message);
    }

    /// <summary>
    /// LostFocus also bubbles when focus moves between the control's own inner parts. The update
    /// runs only when keyboard focus has left the whole control.
    /// </summary>
    private void ClzAutoCompleteEdit_LostFocus(object sender, RoutedEventArgs e)
    {
      if (this.DataContext == null || ((UIElement) sender).IsKeyboardFocusWithin)
        return;
      ((SourceEditorViewModel) this.DataContext).ProcessQuickURLUpdate();
    }

    /// <summary>
    /// Consumes the flag on the first focus event after a tab-header click and clears keyboard
    /// focus, so the editor does not take focus from that click.
    /// </summary>
    private void overrideTextEditor_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
      if (!this._suppressNextEditorFocus)
        return;
      this._suppressNextEditorFocus = false;
      Keyboard.ClearFocus();
    }

    /// <summary>
    /// Walks up the visual tree from the clicked element. Reaching the TabItem first means the
    /// header was clicked, so the flag is set. Reaching a ContentPresenter that shows the tab's
    /// content first means the click was inside the tab body, so the flag stays unset.
    /// </summary>
    private void detailTab_PreviewMouseDown(object sender, MouseButtonEventArgs e)
    {
      TabItem tabItem = (TabItem) sender;
      DependencyObject reference = e.OriginalSource as DependencyObject;
      bool flag = false;
      for (; reference != null; reference = VisualTreeHelper.GetParent(reference))
      {
        if (reference == tabItem)
        {
          flag = true;
          break;
        }
        if (reference is ContentPresenter && Equals(((ContentPresenter) (object) reference).Content, tabItem.Content))
        {
          flag = false;
          break;
        }
      }
      if (!flag)
        return;
      this._suppressNextEditorFocus = true;
    }
  }
}
