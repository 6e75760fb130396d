/*
 * Binds one form field's value to a shared validated record. It reads field metadata for
 * validation, value type and lookups, broadcasts each edit through the DevExpress messenger, and
 * mirrors the record's errors for its own key under the Data property. Data assignments reach
 * ChangeProcessing and Validate through the base setter, so FieldModel and ContentRecord must be
 * set before Data is assigned.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

namespace Fenvalix.DataService
{
    public class FormFieldModel : BaseContentModel
    {
        private bool _ControlEnabled;

        public FieldModelVM FieldModel { get; set; }
        public ETemplateLevelType LevelType { get; set; }
        public EEditorContext EditorContext { get; set; }
        public string ControlName { get; set; }
        public double LabelWidth { get; set; }
        public double ControlWidth { get; set; }
        public ValidatingExpandoVM ContentRecord { get; set; }
        public bool ControlEnabled
        {
            get { return _ControlEnabled; }
            set
            {
                _ControlEnabled = value;
                RaisePropertyChanged("ControlEnabled");
            }
        }
        public string DisplayMemberPath { get; set; }
        public string SelectedValuePath { get; set; }
        /// <summary>
        /// Right when Data renders as non-empty text. Center when Data is null or renders as an
        /// empty string.
        /// </summary>
        public TextAlignment LabelAlignment
        {
            get
            {
                if (Data != null)
                {
                    if (!String.IsNullOrEmpty(Data.ToString()))
                    {
                        return TextAlignment.Right;
                    }
                }
                return TextAlignment.Center;
            }
        }
        public List<string> AutoFillList { get; set; }
        public IEnumerable<IndexedNameListItem> AutoFillSource { get; set; }
        public string SearchItemPath { get; set; }
        public bool IsLoading { get; set; }
        public bool CaseSensitiveNameLookups { get; set; } = true;
        public bool CapitalizeStartNames { get; set; } = true;
        public long InfoTypeCode { get; set; }
        /// <summary>
        /// Label width plus a fixed gap of 15 plus control width. For example, 120 and 200 give
        /// 335.
        /// </summary>
        public Double FlexGridWidth
        {
            get
            {
                return LabelWidth + 15 + ControlWidth;
            }
        }

        public FormFieldModel(ValidatingExpandoVM contentRec)
        {
            ControlEnabled = true;
            ContentRecord = contentRec;
        }
        /// <summary>
        /// Initializing is turned back on, so the next Data assignment is handled as an initial
        /// load and raises no change messages.
        /// </summary>
        public override void Cleanup()
        {
            Initializing = true;
            if (AutoFillSource != null)
                (AutoFillSource as ObservableCollection<IndexedNameListItem>).Clear();
            AutoFillSource = null;
            if (AutoFillList != null)
                AutoFillList.Clear();
            AutoFillList = null;
            FieldModel = null;
            base.Cleanup();
        }
        /// <summary>
        /// Loads name suggestions only for fields that are not history fields and that autofill or
        /// constrain edits. Every path is set to Name to match the name-based lookup items.
        /// Requires FieldModel to be set.
        /// </summary>
        public void FillAutoCompletionSource(IDataService dataService)
        {
            if (!FieldModel.HISTORY &&
                (FieldModel.AUTOFILL || FieldModel.CONSTRAINEDIT))
            {
                long InfoTypeCode = FieldModel.INFOTYPECODE;
                DisplayMemberPath = "Name";
                SelectedValuePath = "Name";
                SearchItemPath = "Name";
                AutoFillList = dataService.GetAutoCompletionSource(InfoTypeCode, (EValueLookupTable)FieldModel.TABLENAMEID, FieldModel.ISDETAIL, FieldModel.ISSOURCEFIELD).Select(t => t.Name).ToList();
                if (AutoFillList == null) AutoFillList = new List<string>();
            }
        }

        /// <summary>
        /// Does nothing while Initializing. After that, each change sends a FormFieldChangeMessage
        /// carrying the current Data and the field metadata, followed by the document update
        /// string.
        /// </summary>
        public override void ChangeProcessing(object newdata)
        {
            long infoDescCode = FieldModel.INFODESCCODE;
            EInfoValueType valType = FieldModel.VALUETYPE;
            if (!Initializing)
            {
                FormFieldChangeMessage msg = new FormFieldChangeMessage
                {
                    ID = infoDescCode,
                    Value = Data,
                    Level = LevelType,
                    EditorContext = this.EditorContext,
                    InfoType = FieldModel.INFOTYPECODE,
                    valueType = valType,
                    ResetAsCopySource = true,
                    Validation = FieldModel.VALIDATION
                };
                DevExpress.Mvvm.MessengerExtensions.Send(DevExpress.Mvvm.Messenger.Default, msg);
                DevExpress.Mvvm.MessengerExtensions.Send(DevExpress.Mvvm.Messenger.Default, "DOCUMENT DATA UPDATE");
            }
        }

        /// <summary>
        /// The field's errors live in ContentRecord under the string form of the description code,
        /// so code 17 looks up the key 17. They are copied here under Data so that a binding to
        /// Data can show them.
        /// </summary>
        public override void Validate()
        {
            base.Validate();
            string key = FieldModel.INFODESCCODE.ToString();
            // Removing old entries raises ErrorsChanged for each key, so a field that became valid
            // is still announced.
            ClearErrors();
            List<string> fieldErrors = new List<string>();
            if (ContentRecord.Errors.ContainsKey(key))
            {
                foreach (string err in ContentRecord.Errors[key])
                    fieldErrors.Add(err);
                if (fieldErrors.Any())
                    Errors.Add("Data", fieldErrors);
                if (HasErrors)
                {
                    OnErrorsChanged("Data");
                    RaisePropertyChanged("IsValid");
                }
            }
        }

        /// <summary>
        /// Returns an empty string when no FieldModel is attached. GetValueType falls back to the
        /// enum default in the same way.
        /// </summary>
        public override string GetValidationString()
        {
            if (FieldModel != null)
                return FieldModel.VALIDATION;
            return string.Empty;
        }

        public override EInfoValueType GetValueType()
        {
            if (FieldModel != null)
                return FieldModel.VALUETYPE;
            return default(EInfoValueType);
        }
    }
}
