/*
 * Hosts media views for one owner type, taking its view model from the container under a key built
 * from that type and swapping frame content when a matching navigation message arrives. The
 * control listens on the shared messenger for string notices and navigation messages. On the
 * teardown string it detaches its drag handlers, unregisters from the messenger, cleans up the
 * view model and removes it from the container. Drag events go to the view model unless the owner
 * is a group.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using DevExpress.Mvvm;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for mediaViewerView.xaml
    /// </summary>
    public partial class MediaViewerView : UserControl
    {
        #region Private Fields
        /// <summary>
        /// Container key for this control's view model, kept so teardown can remove the same entry
        /// it resolved.
        /// </summary>
        string vmKey = "";
        #endregion

        #region constructor
        public MediaViewerView(EMediaOwnerType ownerType)
        {
            InitializeComponent();

            // For example, owner type Group gives "KeyGroup"; controls with the same owner type
            // therefore resolve under the same key.
            vmKey = "Key" + ownerType.ToString();

            DataContext = SimpleIoc.Default.GetInstance<MediaViewerViewModel>(vmKey);

            ((MediaViewerViewModel)DataContext).ViewerOwnerType = ownerType;

            // String messages carry lifecycle notices; only the teardown notice below is acted on.
            Messenger.Default.Register<string>(this, (MsgMonitor));

            Messenger.Default.Register<NavigateMessage>(this, (action) => ShowUserControl(action));

            DragEnter += new DragEventHandler(MediaViewerControl_DragEnter);
            DragOver += new DragEventHandler(MediaViewerControl_DragOver);
            Drop += new DragEventHandler(MediaViewerControl_Drop);
        }
        #endregion  constructor

        #region 
        private void MsgMonitor(string msg)
        {
            switch (msg)
            {
                // Any other string is ignored, so the control stays wired until this exact text
                // arrives.
                case "DOCUMENT BEING DESTROYED":
                    #region
                    DragEnter -= new DragEventHandler(MediaViewerControl_DragEnter);
                    DragOver -= new DragEventHandler(MediaViewerControl_DragOver);
                    Drop -= new DragEventHandler(MediaViewerControl_Drop);
                    Messenger.Default.Unregister<string>(this, MsgMonitor);

                    Messenger.Default.Unregister<NavigateMessage>(this, (action) => ShowUserControl(action));
                    ((MediaViewerViewModel)DataContext).Cleanup();
                    SimpleIoc.Default.Unregister<MediaViewerViewModel>(vmKey);
                    // Clearing the data context makes ShowUserControl skip later navigation
                    // messages through its null check.
                    DataContext = null;
                    #endregion
                    break;
            }
        }

        private void ShowUserControl(NavigateMessage nm)
        {
            if  (DataContext != null)
            { 
             // Scans the view model's supported views in order and shows the first one matching
             // both view type and display, then stops.
             for (int i = 0; i < ((MediaViewerViewModel)DataContext).SupportedMediaViews.Count; i++)
               {
                 if (nm.ViewType == ((MediaViewerViewModel)DataContext).SupportedMediaViews[i].viewVM.ViewType &&
                     nm.ViewDisplay == ((MediaViewerViewModel)DataContext).SupportedMediaViews[i].viewVM.ViewDisplay)
                  {
                    LogUtil.Log(string.Format("MediaViewerView xaml.cs:  ShowUserControl  Adding: {0} to {1}    {2} ",
                         nm.ViewDisplay.ToString(), ((MediaViewerViewModel)DataContext).ViewerOwnerType.ToString(), ((MediaViewerViewModel)DataContext).MediaViewerGUID.ToString()), ELogPriority.Information);

                    MediaViewerFrame.Content = nm.View;
                    // Copies the frame's height onto the incoming view so it matches the frame.
                    nm.View.Height = MediaViewerFrame.Height;
                    break;
                  }
               }
            }
        }
        private void MediaViewerControl_DragEnter(object sender, System.Windows.DragEventArgs e)
        {
            // Group owners ignore drag-and-drop; the over and drop handlers apply the same check.
            if (((MediaViewerViewModel)DataContext).ViewerOwnerType != EMediaOwnerType.Group)
            { 
               ((MediaViewerViewModel)DataContext).ProcessDragEnter(e);
            }
        }
        private void MediaViewerControl_DragOver(object sender, System.Windows.DragEventArgs e)
        {
            if (((MediaViewerViewModel)DataContext).ViewerOwnerType != EMediaOwnerType.Group)
            { 
               ((MediaViewerViewModel)DataContext).ProcessDragOver(e);
            }
        }
        private void MediaViewerControl_Drop(object sender, DragEventArgs e)
        {
            if (((MediaViewerViewModel)DataContext).ViewerOwnerType != EMediaOwnerType.Group)
            {
                ((MediaViewerViewModel)DataContext).ProcessDragDrop(e);
            }
        }
        #endregion
    }
}
