/*
 * Code-behind for a card-style media list that passes user actions from a DevExpress card view to
 * a MediaPanelViewModel, which it gets from a keyed container. The constructor sets that view
 * model as the DataContext before the XAML loads. It then gives the view model the font and DPI
 * values it needs for measuring text. Drag, drop and context-menu events are forwarded or blocked
 * depending on the view model's ReadOnlyMode. A preview mouse-down records the link id of the
 * clicked row, and the checkbox handlers fall back on that id. Key handling moves Tab focus
 * through cards and uses Ctrl+plus and Ctrl+minus to expand or collapse them.
 */
#region Using directives
using System.Runtime;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using DevExpress.Utils;
using System.Windows.Threading;
using DexGrid = DevExpress.Xpf.Grid;
using DexRt = DevExpress.Xpf.RichEdit;
using DevExpress.Xpf.Editors;
#endregion // Using directives

using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for MediaPanel.xaml
    /// </summary>
    public partial class MediaPanel : UserControl
    {
        /// <summary>
        /// Holds the link id of the last row clicked; it is set on mouse down and read by the
        /// checkbox handlers only when the card the checkbox sits in cannot be found.
        /// </summary>
        long lastMediaIDClicked;

        bool readonlyMode;
        /// <summary>
        /// Owner type kept from the constructor; the add button reads it to choose which screen
        /// type to request from the media-use selector.
        /// </summary>
        EMediaOwnerType mediaOwnerType;

        /// <summary>
        /// The DataContext is set before InitializeComponent so the XAML bindings resolve against
        /// the view model as soon as they are created. The font properties are read after
        /// InitializeComponent so any values set in the XAML are included.
        /// </summary>
        public MediaPanel(EMediaOwnerType ownerType, bool readonlyMode = false)
        {
            // This seems to ensure that each copy gets its own.
            String key = "Key" + ownerType.ToString();
            // The view model is requested under a key built from the owner type's name. For
            // example, EMediaOwnerType.SOURCE gives "KeySOURCE", so each owner type asks the
            // container for its own instance.
            this.DataContext = Fenvalix.Common.Ioc.SimpleIoc.Default.GetInstance<MediaPanelViewModel>(key);

            ((MediaPanelViewModel)this.DataContext).PanelOwnerType = ownerType;

            mediaOwnerType = ownerType;


            InitializeComponent();

            // The typeface, font size and pixels-per-DIP are passed to the view model together so
            // it can measure text the way this control renders it.
            System.Windows.Media.Typeface tf = new Typeface(this.FontFamily, this.FontStyle, this.FontWeight, this.FontStretch);
            ((MediaPanelViewModel)this.DataContext).Typeface = tf;
            ((MediaPanelViewModel)this.DataContext).TypeFontSize = this.FontSize;
            ((MediaPanelViewModel)this.DataContext).DpiScale = VisualTreeHelper.GetDpi(this).PixelsPerDip;
            this.readonlyMode = readonlyMode;



        }

        private void ButtonAdv_Click(object sender, RoutedEventArgs e)
        {
            // The button's Tag carries the file name to view. An empty name leaves the event
            // unhandled, so it keeps routing to other handlers.
            string fName = ((System.Windows.FrameworkElement)(DevExpress.Xpf.Core.SimpleButton)sender).Tag.ToString();

            if (!string.IsNullOrEmpty(fName))
            {
                ((MediaPanelViewModel)this.DataContext).ViewMediaCommand.Execute(fName);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Walks up the visual tree one parent at a time and returns the nearest ancestor of type
        /// T. It returns null once a parent is null, which happens at the root. The starting
        /// element itself is never returned, because the search begins with its parent.
        /// </summary>
        private T FindParent<T>(DependencyObject child) where T : DependencyObject
        {
            DependencyObject parentObject = VisualTreeHelper.GetParent(child);

            if (parentObject == null) return null;

            T parent = parentObject as T;

            if (parent != null)
            {
                return parent;
            }
            else
            {
                return FindParent<T>(parentObject);
            }
        }



        /// <summary>
        /// The drag and drop handlers forward the event to the view model only when it is not
        /// read-only. Otherwise the event is left untouched, and WPF's default drag handling
        /// applies.
        /// </summary>
        private void UserControl_DragEnter(object sender, System.Windows.DragEventArgs e)
        {
            if (!((MediaPanelViewModel)this.DataContext).ReadOnlyMode)
            {
                ((MediaPanelViewModel)this.DataContext).ProcessDragEnter(e);
            }

        }

        private void UserControl_DragOver(object sender, System.Windows.DragEventArgs e)
        {
            if (!((MediaPanelViewModel)this.DataContext).ReadOnlyMode)
            {
                ((MediaPanelViewModel)this.DataContext).ProcessDragOver(e);
            }
        }

        private void UserControl_Drop(object sender, System.Windows.DragEventArgs e)
        {
            if (!((MediaPanelViewModel)this.DataContext).ReadOnlyMode)
            {
                ((MediaPanelViewModel)this.DataContext).ProcessDragDrop(e);
            }

        }

        /// <summary>
        /// Disable context menu operation in readonly mode.
        /// </summary>
        private void mView_ContextMenuOpening(object sender, System.Windows.Controls.ContextMenuEventArgs e)
        {
            if (((MediaPanelViewModel)this.DataContext).ReadOnlyMode)
            {
                e.Handled = true;
            }
        }



        /// <summary>
        /// This is primarily for the mediapanel on ActivityView, to ensure that when the screen is first
        /// loaded, that all the cards are collapsed.  We don't want that state to just be whatever was last
        /// set by the grid.
        /// </summary>
        private void mediaView_Loaded(object sender, RoutedEventArgs e)
        {
            mediaView.CollapseAllCards();
            

        }


        private void expandMenuItem_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
        {
            mediaView.ExpandAllCards();
        }

        private void collapseMenuItem_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
        {
            mediaView.CollapseAllCards();

        }

        private void mediaView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // The hit test uses the pointer position relative to this control and toggles
            // whichever card lies under it, so a double-click opens a collapsed card and closes an
            // expanded one.
            DevExpress.Xpf.Grid.CardViewHitInfo chi = mediaView.CalcHitInfo(e.GetPosition(this));

            if (chi != null)
            {
                    if (mediaView.IsCardExpanded(chi.RowHandle))
                    {
                        mediaView.CollapseCard(chi.RowHandle);
                    }
                    else
                    {
                        mediaView.ExpandCard(chi.RowHandle);
                    }

            }

        }

        /// <summary>
        /// Both checkbox handlers resolve the link id of the card containing the checkbox. The
        /// command runs only if CanExecute accepts that id; otherwise the check change reaches no
        /// command.
        /// </summary>
        private void primaryCB_Checked(object sender, RoutedEventArgs e)
        {
            long mediaID = MediaIDForElement(sender);
            if (((MediaPanelViewModel)this.DataContext).PrimaryMediaCommand.CanExecute(mediaID))
            {
                ((MediaPanelViewModel)this.DataContext).PrimaryMediaCommand.Execute(mediaID);
            }
        }

        private void displayCB_Checked(object sender, RoutedEventArgs e)
        {
            long mediaID = MediaIDForElement(sender);
            if (((MediaPanelViewModel)this.DataContext).InitialDisplayMediaCommand.CanExecute(mediaID))
            {
                ((MediaPanelViewModel)this.DataContext).InitialDisplayMediaCommand.Execute(mediaID);
            }
        }

        /// <summary>
        /// The hit test starts from the element itself rather than the pointer position, so it
        /// finds the card that holds the checkbox even when the check was changed from the
        /// keyboard. If the element is not in a row, or the row is not a MediaLinkModelVM, the id
        /// from the last mouse-down is used. That id is 0 if no row has been clicked yet.
        /// </summary>
        private long MediaIDForElement(object element)
        {
            DevExpress.Xpf.Grid.CardViewHitInfo chi = mediaView.CalcHitInfo((DependencyObject)element);

            if (chi != null && chi.InRow)
            {
                Fenvalix.DataService.Wrappers.MediaLinkModelVM mlm = ((DevExpress.Xpf.Grid.DataControlBase)mediaGrid).GetRow(chi.RowHandle) as Fenvalix.DataService.Wrappers.MediaLinkModelVM;

                if (mlm != null)
                {
                    return mlm.MediaLink.LINKID;
                }
            }

            return lastMediaIDClicked;
        }

        /// <summary>
        /// Track which media-row context menu is operating on, before it is displayed.
        /// </summary>

        private void mediaGrid_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            // PreviewMouseDown tunnels down before the card's own controls handle the click. The
            // id is therefore recorded before a context menu opens or a checkbox raises Checked.
            DevExpress.Xpf.Grid.CardViewHitInfo chi = mediaView.CalcHitInfo(e.GetPosition(this));

            if (chi.InRow)
            {
                Fenvalix.DataService.Wrappers.MediaLinkModelVM mlm = (Fenvalix.DataService.Wrappers.MediaLinkModelVM)((DevExpress.Xpf.Grid.DataControlBase)mediaGrid).GetRow(chi.RowHandle);

                this.lastMediaIDClicked = mlm.MediaLink.LINKID;
            }
        }


        private childItem FindVisualChild<childItem>(DependencyObject obj)
    where childItem : DependencyObject
        {
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(obj); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(obj, i);

                if (child != null && child is childItem)
                    return (childItem)child;
                else
                {
                    childItem childOfChild = FindVisualChild<childItem>(child);

                    if (childOfChild != null)
                        return childOfChild;
                }
            }

            return null;
        }

        /// <summary>
        /// Depth-first search for a named element, starting with the parent itself. The first match
        /// in child order wins, and the loop stops as soon as a subtree returns a match. It returns
        /// null for a null parent or an empty name. The key handler uses it to locate "teFilePath"
        /// inside a card.
        /// </summary>
        public static DependencyObject FindChild(DependencyObject parent, string name)
        {
            // confirm parent and name are valid.  
            if (parent == null || string.IsNullOrEmpty(name)) return null;

            if (parent is FrameworkElement && (parent as FrameworkElement).Name == name)
            {
                // if the parent is the droid we are looking for
                // then just return it and be done with it.
                return parent;
            }

            DependencyObject foundChild = null;

            //The recursive step
            if (parent is FrameworkElement)
            {
                // Need this call when the element is created in code to give it a 
                // chance to build out its template and what not
                // This can happen for example, when a button is added to a grid
                // via code.
                (parent as FrameworkElement).ApplyTemplate();
            }

            int childrenCount = VisualTreeHelper.GetChildrenCount(parent);

            for (int i = 0; i < childrenCount; i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(parent, i);

                //Another resursive step
                foundChild = FindChild(child, name);

                // if I actually found the child, there
                // is no need to keep cycling through.
                // Break out of the loop to prevent anymore work from taking place.
                if (foundChild != null) break;
            }

            return foundChild;
        }

        /// <summary>
        /// Handled is set only when a key actually triggers an action. Any other key, or a
        /// recognised key in a state where nothing applies, continues to the grid's default
        /// handling.
        /// </summary>
        private void mediaView_PreviewKeyDown(object sender, KeyEventArgs e)
        {


            try
            {
                if ((e != null) && (e.Key == Key.Tab))
                {
                    /*
                     * Keyboard.FocusedElement may not be what we think it is.  Confusion over what is the Card
                     * and what is the actual data record in the card -- currently, the data record isn't really
                     * a control, so the appropriate element to look at seems to be the Card.  
                     * 
                     */

                    FrameworkElement fe = Keyboard.FocusedElement as FrameworkElement;

                    // If we tab to the card itself, AND if the card is expanded, tab into whichever input field matches the media's ENTRYTYPE.
                    if ((fe is DevExpress.Xpf.Grid.GridCard) || (fe is DevExpress.Xpf.Grid.CardView))
                    {
                        // Only non-negative row handles are treated as data cards. For any other
                        // handle, Tab falls through to normal navigation.
                        int fh = mediaView.FocusedRowHandle;

                        if (fh >= 0)
                        {
                            if (mediaView.IsCardExpanded(fh))
                            {
                                // The file path editor is searched for only when the card is
                                // expanded. A collapsed card keeps Tab's default behaviour, so
                                // focus is never sent into hidden content.
                                TextEdit tEdit = FindChild(fe, "teFilePath") as TextEdit;

                                if (tEdit != null)
                                {
                                    tEdit.Focus();
                                    e.Handled = true;
                                }

                            }
                        }
                    }
                    else
                    {
                        // When a text box, check box or button inside a card has focus, focus is
                        // moved explicitly and the key is marked handled. This stops the grid from
                        // treating Tab as a move to another card.
                        if ((fe is System.Windows.Controls.TextBox) || (fe is DevExpress.Xpf.Editors.CheckEditBox) || (fe is DevExpress.Xpf.Core.SimpleButton))
                        {
                            // If you tab to the media entry text box, tab onward to the next control within the card.

                            TraversalRequest tReq;

                            // Shift+Tab moves focus to the previous control; Tab alone moves to
                            // the next.
                            if ((Keyboard.Modifiers & ModifierKeys.Shift) > 0)
                            {
                                tReq = new TraversalRequest(FocusNavigationDirection.Previous);

                            }
                            else
                            {
                                tReq = new TraversalRequest(FocusNavigationDirection.Next);

                            }

                            fe.MoveFocus(tReq);

                            e.Handled = true;

                        }
                    }


                }
                else if ((e != null) && ((e.Key == Key.Add) || (e.Key == Key.OemPlus)))
                {
                    // Ctrl is required, and the main-keyboard and keypad plus keys behave the
                    // same. The focused card is expanded only when keyboard focus lies inside the
                    // grid or its view.
                    if ((Keyboard.Modifiers & ModifierKeys.Control) > 0)
                    {
                        FrameworkElement fe = Keyboard.FocusedElement as FrameworkElement;

                        if ((mediaGrid != null) && (mediaView != null) && (mediaGrid.IsKeyboardFocusWithin || mediaView.IsKeyboardFocusWithin))
                        {
                            int fh = mediaView.FocusedRowHandle;

                            if (fh >= 0)
                            {
                                if (!mediaView.IsCardExpanded(fh))
                                {
                                    mediaView.ExpandCard(fh);
                                    e.Handled = true;
                                }

                                // With Ctrl+Shift+plus, the focused card is expanded first and
                                // then every card is expanded, so the result is the same whether
                                // or not the focused card was already open.
                                if ((Keyboard.Modifiers & ModifierKeys.Shift) > 0)
                                {
                                    mediaView.ExpandAllCards();
                                    e.Handled = true;
                                }
                            }
                        }
                    }
                }
                else if ((e != null) && ((e.Key == Key.Subtract) || (e.Key == Key.OemMinus)))
                {

                    // Mirrors the plus branch: Ctrl+minus collapses the focused card, and
                    // Ctrl+Shift+minus then collapses every card.
                    if ((Keyboard.Modifiers & ModifierKeys.Control) > 0)
                    {
                        FrameworkElement fe = Keyboard.FocusedElement as FrameworkElement;

                        if ((mediaGrid != null) && (mediaView != null) && (mediaGrid.IsKeyboardFocusWithin || mediaView.IsKeyboardFocusWithin))
                        {
                            int fh = mediaView.FocusedRowHandle;

                            if (fh >= 0)
                            {
                                if (mediaView.IsCardExpanded(fh))
                                {
                                    mediaView.CollapseCard(fh);
                                    e.Handled = true;
                                }

                                if ((Keyboard.Modifiers & ModifierKeys.Shift) > 0)
                                {
                                    mediaView.CollapseAllCards();
                                    e.Handled = true;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and not rethrown. The key keeps whatever Handled value was
                // set before the failure.
                LogUtil.Log("Error while attempting to move focus in media panel.", ELogPriority.Error);
                LogUtil.LogException(ex);
            }

        }



        private void ceSysViewer_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
        }

        private void ceSysViewer_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
        }


        /// <summary>
        /// IsChecked is nullable, and a null value is treated as unchecked.
        /// </summary>
        private void compressedGlyphMenuItem_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
        {
            ((MediaPanelViewModel)this.DataContext).CompressedGlyphMode = ((DevExpress.Xpf.Bars.BarCheckItem)e.Item).IsChecked.GetValueOrDefault();
        }


        /// <summary>
        /// Only height changes are pushed to the view model; a change in width alone does not
        /// update MediaGridHgt.
        /// </summary>
        private void mediaGrid_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Bubble the change so we can bind it

            if (e.HeightChanged)
            {
                ((MediaPanelViewModel)this.DataContext).MediaGridHgt = e.NewSize.Height;
            }
        }

        private void SimpleButton_Click(object sender, RoutedEventArgs e)
        {

            // Whether the media-use selector is used comes from the view model, and holding Ctrl
            // or Shift inverts that choice. For example, if UseMediaUseSelector returns true and
            // Shift is held, the flag becomes false and AddMediaCommand runs directly.
            bool useMUSFlag = (Keyboard.Modifiers & ModifierKeys.Control) > 0 || (Keyboard.Modifiers & ModifierKeys.Shift) > 0 ?  !((MediaPanelViewModel)this.DataContext).UseMediaUseSelector() : ((MediaPanelViewModel)this.DataContext).UseMediaUseSelector();

            // Both paths are gated by AddMediaCommand.CanExecute. When adding is not allowed, the
            // selector request is not sent either.
            if (!((MediaPanelViewModel)this.DataContext).AddMediaCommand.CanExecute(null)) return;

            if (useMUSFlag)
            {

                EClzScreenTypes ClzScreenType = EClzScreenTypes.sctNone;

                // Section and activity owners both map to the sections screen. NONE and any
                // unlisted owner type leave sctNone, and the message is still sent with that
                // value.
                switch (mediaOwnerType)
                {
                    case EMediaOwnerType.medpSECTION:
                        ClzScreenType = EClzScreenTypes.sctSections;
                        break;
                    case EMediaOwnerType.SOURCE:
                        ClzScreenType = EClzScreenTypes.sctSources;
                        break;
                    case EMediaOwnerType.medpFILE:
                        ClzScreenType = EClzScreenTypes.sctFiles;
                        break;
                    case EMediaOwnerType.medpPOSITION:
                        ClzScreenType = EClzScreenTypes.sctPositions;
                        break;
                    case EMediaOwnerType.medpACTIVITY:
                        ClzScreenType = EClzScreenTypes.sctSections;
                        break;
                    case EMediaOwnerType.NONE:
                    default:
                        break;
                }

                // The request is broadcast through the DevExpress default messenger. The panel
                // does not wait for any response before returning.
                DevExpress.Mvvm.Messenger.Default.Send<DisplayMediaUseViewMessage>(new DisplayMediaUseViewMessage() { RequestingDataType = ClzScreenType });
            }
            else
            {
                ((MediaPanelViewModel)this.DataContext).AddMediaCommand.Execute(null);

            }
        }

    }
}
