/*
 * Code-behind for the information description form editor at one template level. The constructor
 * takes that level's view model from the container and hands it the control's font, DPI and level.
 * It then shows a FormDemoView for the same level and announces page 0 in Form format, so
 * InfoClassSideViewModel starts from that page. After that, grid events report the selected field,
 * pass on visibility edits and trigger a reload of the form fields.
 */
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Grid;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp.TemplateEditor
   {
   ///<summary>
   /// Represents a user control for editing the information description form
   ///</summary>
   public partial class TEInfoDescFormView : UserControl
   {
      private FormDemoView _formDemoView;

      public TEInfoDescFormView(ETemplateLevelType formLevel)
         {
         InitializeComponent();
         //Set the data context with the appropriate column datamodel
         var InstanceKey = "Key" + formLevel.ToString();
         // The view model is looked up by a key made of "Key" followed by the enum member's name,
         // so each level resolves through its own key.
         DataContext = SimpleIoc.Default.GetInstance<TEInfoDescFormViewModel>(InstanceKey);
         LogUtil.Log("InfoDescFormVM Constructing... Level: " + formLevel.ToString());

            //Set the values to the viewmodel
            Typeface _Typeface = new Typeface(this.FontFamily,this.FontStyle, this.FontWeight, this.FontStretch);
            ((TEInfoDescFormViewModel)DataContext).Typeface = _Typeface;
            ((TEInfoDescFormViewModel)DataContext).TypeFontSize = this.FontSize;
            ((TEInfoDescFormViewModel)DataContext).ViewModelLevel = formLevel;
            ((TEInfoDescFormViewModel)DataContext).DpiScale = VisualTreeHelper.GetDpi(this).PixelsPerDip;

            // Subscribes to every string message but reacts to only one exact text.
            DevExpress.Mvvm.Messenger.Default.Register<string>(this, MsgMonitor);

         //Attach the Form View page to the container ScreenFrame
         this._formDemoView = new FormDemoView(formLevel);
         FormScreenFrame.Content = _formDemoView;

            //Send the initial page index and format type
            DevExpress.Mvvm.Messenger.Default.Send(new PageSelectionMessage()
            {
                CurrentPage = 0,
                FormatType = ETemplateFormatType.Form
            });
        }

      private void MsgMonitor(string obj)
      {
         // The comparison is exact and case-sensitive, so any other string is ignored.
         if (obj =="REFRESH THE DOCUMENT HEADER VIEW")
         {
            this.InvalidateVisual();
         }
      }

      public void LoadData(ETemplateLevelType level, bool isCloning=false)
      {
         ((TEInfoDescFormViewModel)DataContext).LoadData(level, isCloning);
      }


      #region Event handlers

      private void ColumnSettingsGrid_SelectedItemChanged(object sender, SelectedItemChangedEventArgs e)
         {
         // Only a new item of exact type FieldModelVM is reported. A null or other item sends
         // nothing, so listeners keep the last field model.
         if ((((CurrentItemChangedEventArgs)e).NewItem != null) && (((CurrentItemChangedEventArgs)e).NewItem).GetType() == typeof(FieldModelVM))
         {
            //Identify the currently selected Model and send a field selection message
            FieldModelVM Model = ((CurrentItemChangedEventArgs)e).NewItem as FieldModelVM;
                // InfoClassSideViewModel.FieldSelected stores this model and the Form format,
                // which can enable its Assign commands.
                DevExpress.Mvvm.Messenger.Default.Send(new FieldSelectionMessage()
                {
                    FieldModel = Model,
                    FormatType = ETemplateFormatType.Form
                });
         }
      }

      /// <summary>
      /// Runs after a cell edit is committed and rebuilds the form fields from the updated data.
      /// </summary>
      private void tRView_CellValueChanged(object sender, CellValueChangedEventArgs e)
      {
         ((TEInfoDescFormViewModel)DataContext).ReloadFormFields();
      }

      private void tRView_CellValueChanging(object sender, CellValueChangedEventArgs e)
      {
         // Visibility is applied while the ISVISIBLE cell is still changing, passing the row and
         // the new value before the committed change triggers the reload.
         if (((CellValueEventArgs)e).Column.FieldName == "ISVISIBLE")
         {
            ((TEInfoDescFormViewModel)DataContext).ResetFieldVisibility(((RowEventArgs)e).Row, ((CellValueEventArgs)e).Value);
         }
      }
      #endregion
   }
}
