/*
 * Handles messenger messages that push new values into the form's field models, matching each
 * field by INFOTYPECODE, and tears down the form state. UpdateFormValue writes incoming values for
 * the source-related editor contexts and asks the user before replacing non-empty data that
 * differs. ChangeInfoTypeValue writes without asking, but only for a Details-level view model
 * whose level and editor context match the message. ReInitialize clears the record and field
 * models but keeps message subscriptions. Cleanup also detaches ErrorsChanged handlers and
 * unregisters six message types.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

using DevExpress.Mvvm;

using WindowsInput;

namespace Fenvalix.MainApp
{
  public partial class FormStyleViewModel : FenvalixPanelViewModel
  {
    #region Messengers

    /// <summary>
    /// ShouldUpdate stays false for TypesAndTreatmentsUI and any unlisted context, so those
    /// messages change nothing. The three listed contexts also need a current source and a loaded
    /// field list.
    /// </summary>
    private void UpdateFormValue(FormUpdateNeededMessage message)
    {
      bool ShouldUpdate = false;
      // logic on whether to update should be based on type of form.
      switch (message.EditContext)
      {
        case EEditorContext.HierarchyPanel:
          ShouldUpdate = (_CurrentSource != null) && (FormFields != null);
          break;
        case EEditorContext.Source:
          ShouldUpdate = (_CurrentSource != null) && (FormFields != null);
          break;
        case EEditorContext.CodeHierarchyPanel:
          ShouldUpdate = (_CurrentSource != null) && (FormFields != null);
          break;
        case EEditorContext.TypesAndTreatmentsUI:
          break;
        default:
          break;
      }

      if (ShouldUpdate)
      {
        foreach (FormFieldModel ffmodel in FormFields)
        {
          if (ffmodel.FieldModel.INFOTYPECODE == message.InfoTypeCode)
          {
            // Empty or null data is filled directly, without prompting.
            if ((ffmodel.Data == null) ||
              string.IsNullOrEmpty(ffmodel.Data.ToString()))
            {
              ffmodel.Data = message.NewValue;
            }
            else
            {
              // The comparison ignores case and surrounding whitespace, so "Smith " and "smith"
              // count as equal and are overwritten silently at the else branch.
              if (string.Compare(ffmodel.Data.ToString().Trim(), message.NewValue.ToString().Trim(),
                true) != 0)
              {
                // The existing value fills the format's {0} slot. The dialog defaults to No, and
                // declining keeps the old data.
                if (_DialogService.ShowYesNoMessage(string.Format(message.ApprovalMessageFormat,
                ffmodel.Data.ToString()), "Overwrite Choice",
                  MessageBoxButtonDefault.No))
                {
                  ffmodel.Data = message.NewValue;
                }
              }
              else
              {
                ffmodel.Data = message.NewValue;
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// The break stops after the first matching field, so any later field with the same info type
    /// is not revalidated.
    /// </summary>
    private void RevalidateFieldModels(long infoType)
    {
      foreach (FormFieldModel ffmodel in FormFields)
      {
        if (ffmodel.FieldModel.INFOTYPECODE == infoType)
        {
          ffmodel.Validate();
          break;
        }
      }
    }

    private void ChangeInfoTypeValue(ChangeInfoTypeValueMessage msg)
    {
      if (ViewModelLevel == ETemplateLevelType.Details)
      {
        if (ViewModelLevel == msg.Level)
        {
          if (ViewModelEditorContext == msg.EditorContext && this.FormFields != null)
          {
            long infoTypeCode = msg.FieldInfoType;
            string newValue = msg.NewFieldValue;

            // Unlike UpdateFormValue, every matching field is overwritten with no confirmation
            // dialog.
            foreach(FormFieldModel ffModel in this.FormFields)
            {
              if (ffModel.FieldModel.INFOTYPECODE == infoTypeCode)
              {
                ffModel.Data = newValue;
              }
            }
          }
        }
      }
    }

    private void ExecuteOpenMediaPanel()
    {
      // The message is broadcast for whichever panel host is listening. This view model does not
      // switch tabs itself.
      Messenger.Default.Send<SwitchSidePanelMessage>(new SwitchSidePanelMessage {
        TabIndex = 2 // MEDIA TAB
      }); 
    }

    #endregion // Messengers

    #region IDisposable Support
    /// <summary>
    /// This is a quick cleanup to remove the form data on change of data (recordDataset)
    /// </summary>
    public void ReInitialize()
    {
      // Subscriptions and ErrorsChanged handlers stay attached, so the same instance can be
      // refilled with another record.
      ContentDataRecord = null;
      FieldsCollection = null;
      if (FormFields != null)
      {
        foreach (FormFieldModel ffm in FormFields)
        {
          // Each field model is cleaned up before the collection is cleared and nulled, while it
          // is still reachable.
          ffm.Cleanup();
        }

        _formFields.Clear();
      }
      FormFields = null;
    }

    /// <summary>
    /// Removes local form data and un-subscribes from messages
    /// </summary>
    public void Cleanup()
    {
      _contentData = null;
      _fieldsCollection = null;
      if (FormFields != null)
      {
        foreach (FormFieldModel ffm in FormFields)
        {
          // Detaching first stops a cleaned-up field from raising validation callbacks into this
          // view model.
          ffm.ErrorsChanged -= UpdateFormFieldValidation;
          ffm.Cleanup();
        }
        
        _formFields.Clear();
      }
      FormFields = null;
      // unsubscribe from all messages

      Messenger.Default.Unregister<FormFieldChangeMessage>(this);
      // Unregistering this recipient for each message type stops the messenger from delivering to
      // this instance after cleanup.
      Messenger.Default.Unregister<LoadFormDetailsDataMessage>(this);
      Messenger.Default.Unregister<ChangeInfoTypeValueMessage>(this);
      Messenger.Default.Unregister<UpdateHiddenFieldMessage>(this);
      Messenger.Default.Unregister<UpdateActualNameMessage>(this);
      Messenger.Default.Unregister<FormUpdateNeededMessage>(this);
    }
    #endregion // IDisposable Support
  }
}
