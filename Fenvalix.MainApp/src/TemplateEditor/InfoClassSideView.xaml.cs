/*
 * Code-behind for the side panel. It changes which add buttons are shown as the user moves between
 * the info type tab and the C3 fields tab, and it controls dragging from the info class tree. A
 * drag may start only from records that are not group items. The tree refuses every drop, so
 * records can only be copied out to some other target.
 */
using System;
using System.Linq;
using System.Windows.Controls;
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Xpf.Core;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;


namespace Fenvalix.MainApp.TemplateEditor
   {
       /// <summary>
       /// Interaction logic for InfoClassSideView.xaml
       /// </summary>
       public partial class InfoClassSideView : UserControl
       {
           /// <summary>
           /// Holds the first record of the last drag that was allowed to start.
           /// </summary>
           private NavTreeViewModel DragItem;
         
           public InfoClassSideView()
           {
            InitializeComponent();
           }

           /// <summary>
           /// Event that gets action when the selection index of the Data/ C3 tabs change.
           /// Buttons will change visibility accordingly
           /// </summary>
           private void InfoListTabs_SelectedIndexChanged(object sender, TabControlSelectionChangedEventArgs e)
           {
            // The tab selection event can fire while the XAML is still loading, before the named
            // buttons are assigned, so returning here avoids touching an element that does not
            // exist yet.
            if (AddNewFieldBtnIT == null)
               {
                return;
               }

            // Index 0 shows the info type buttons, index 1 shows the C3 buttons, and any other
            // index hides all four. Hidden rather than Collapsed keeps their layout space, so the
            // panel does not shift.
            int NewlySelectedID = e.NewSelectedIndex;
            if (NewlySelectedID == 0)
               {
                //Info Type
                AddNewFieldBtnIT.Visibility = System.Windows.Visibility.Visible;
                AddNewFieldBtnC3.Visibility = System.Windows.Visibility.Hidden;
                AddToSelectedBtnIT.Visibility = System.Windows.Visibility.Visible;
                AddToSelectedBtnC3.Visibility = System.Windows.Visibility.Hidden;
               }
            else if (NewlySelectedID == 1)
               {
                //C3 Fields
                AddNewFieldBtnIT.Visibility = System.Windows.Visibility.Hidden;
                AddNewFieldBtnC3.Visibility = System.Windows.Visibility.Visible;
                AddToSelectedBtnIT.Visibility = System.Windows.Visibility.Hidden;
                AddToSelectedBtnC3.Visibility = System.Windows.Visibility.Visible;
               }
            else
               {
                //all of them
                AddNewFieldBtnIT.Visibility = System.Windows.Visibility.Hidden;
                AddNewFieldBtnC3.Visibility = System.Windows.Visibility.Hidden;
                AddToSelectedBtnIT.Visibility = System.Windows.Visibility.Hidden;
                AddToSelectedBtnC3.Visibility = System.Windows.Visibility.Hidden;
               }
           }

           private void AddNewFieldBtnIT2_Click(object sender, System.Windows.RoutedEventArgs e)
           {

           }

           //Grid Actions
           private void NavInfoClassTree_StartRecordDrag(object sender, StartRecordDragEventArgs e)
               {
                   // An empty selection has nothing to drag, so the drag is refused and marked
                   // handled.
                   if (e.Records.Count() == 0) {
                       e.AllowDrag = false;
                       e.Handled = true;
                       return;
                   }
                   else {
                       bool CancelDragdrop = false;
                       // A single group item anywhere in the selection cancels the whole drag,
                       // however many other records are selected.
                       foreach (var item in (e.Records))
                       {
                           if (((NavTreeViewModel)item).IsGroupItem)
                           {
                               CancelDragdrop = true;
                           }
                       }

                       if (CancelDragdrop) {
                           e.AllowDrag = false;
                           e.Handled = true;
                           return;
                       }

                       // Only the first record is kept even when several are selected. Copy is the
                       // only effect offered, so the source tree is left unchanged.
                       DragItem = (NavTreeViewModel)(e.Records)[0];
                       e.AllowedEffects = System.Windows.DragDropEffects.Copy;
                   }

               }

               private void NavInfoClassTree_DragRecordOver(object sender, DragRecordOverEventArgs e)
               {
                   // Every record in this tree rejects drops, which stops items being moved or
                   // copied within the tree itself.
                   e.Effects = System.Windows.DragDropEffects.None;
                   e.Handled = true;
               }
           }
   }
