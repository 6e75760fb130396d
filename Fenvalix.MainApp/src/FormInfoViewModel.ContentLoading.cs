/*
 * Rebuilds the panel's subject list from the current document's detail records. LoadContentData
 * clears selection and command state, takes the records and the first layout page's fields, sets
 * ACTUALNAME on qualifying records from their identifying field, and validates every record. It
 * then calls AcceptChanges on the collection, marks the copy source in copy mode, and opens the
 * common form view. AddSortComparer registers a numeric-text comparer for a grid column and
 * returns the sort mode that column should use.
 */
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Data.Filtering;
using DevExpress.Mvvm;
using DevExpress.XtraGrid;
using System.Collections.Generic;
using System.Data.Common;
using System.Dynamic;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public partial class FormInfoViewModel : FenvalixPanelViewModel
    {
        public void LoadContentData()
        {
            // Selection and collection are cleared before any loading, so if a later call throws,
            // no subject from the previous document is left showing.
            SelectedSubject = null;
            _CommandInProgress = false;

            SubjectCollection = null;

            Messenger.Default.Send(new UserMessage { Message = "Loading content data." });

            SubjectCollection = _DataService.GetCurrentDocument().DetailContent.Records;
            // Only fields on the first layout page can supply ACTUALNAME; fields on other pages
            // are never checked.
            ChangeTrackingCollection<FieldModelVM> effectiveFieldModels = _DataService.GetCurrentDetailsLayout().Pages[0].Fields;

            foreach (dynamic detailFields in SubjectCollection)
            {
                ((ExpandoVM)detailFields).CopyFlag = false;

                var rowDict = detailFields.Model as IDictionary<string, object>;
                var detailFieldsConverted = (ExpandoVM)detailFields;
                // Records whose type is below CustomerSubject skip the name mapping but are still
                // validated below.
                if (detailFieldsConverted.SubjectType >= (long)ESubjectTypes.CustomerSubject)
                {
                    foreach (FieldModelVM effectiveFieldModel in effectiveFieldModels)
                    {
                        string dictionaryKey = effectiveFieldModel.INFODESCCODE.ToString();
                        if (rowDict.ContainsKey(dictionaryKey))
                        {
                            // A case applies only when the field's SUBJECTTYPE and the record's
                            // type are the same and the field has that type's identifying info
                            // type. For example, a PartySubject record takes ACTUALNAME from its
                            // PersonalId field. If several fields qualify, the last one in layout
                            // order wins. Types other than these four get no ACTUALNAME.
                            switch (effectiveFieldModel.SUBJECTTYPE)
                            {
                                case (long)ESubjectTypes.CustomerSubject:
                                    if (((ExpandoVM)detailFields).SubjectType == (long)ESubjectTypes.CustomerSubject && effectiveFieldModel.INFOTYPECODE == (long)EInfoTypes.CustomerId)
                                    {
                                        detailFields["ACTUALNAME"] = detailFields[dictionaryKey].ToString();
                                    }
                                    break;
                                case (long)ESubjectTypes.PolicyOtherInformationSubject:
                                    if (((ExpandoVM)detailFields).SubjectType == (long)ESubjectTypes.PolicyOtherInformationSubject && effectiveFieldModel.INFOTYPECODE == (long)EInfoTypes.FileIdentifierCode)
                                    {
                                        detailFields["ACTUALNAME"] = detailFields[dictionaryKey].ToString();
                                    }
                                    break;
                                case (long)ESubjectTypes.PartySubject:
                                    if (((ExpandoVM)detailFields).SubjectType == (long)ESubjectTypes.PartySubject && effectiveFieldModel.INFOTYPECODE == (long)EInfoTypes.PersonalId)
                                    {
                                        detailFields["ACTUALNAME"] = detailFields[dictionaryKey].ToString();
                                    }
                                    break;
                                case (long)ESubjectTypes.AddressSubject:
                                    if (((ExpandoVM)detailFields).SubjectType == (long)ESubjectTypes.AddressSubject && effectiveFieldModel.INFOTYPECODE == (long)EInfoTypes.AddressIdentifierCount)
                                    {
                                        detailFields["ACTUALNAME"] = detailFields[dictionaryKey].ToString();
                                    }
                                    break;
                            }
                        }
                    }
                }
                ((ValidatingExpandoVM)detailFields).Validate();
            }
            if (_subjectCollection?.Count > 0)
            {
                // This runs after the CopyFlag, ACTUALNAME and validation steps and before
                // COPYSOURCE is set, so those two groups of writes fall on opposite sides of this
                // call.
                _subjectCollection.AcceptChanges();

                for (int i = 0; i < _subjectCollection.Count; i++)
                {
                    dynamic subject = _subjectCollection[i];
                    // In copy mode, only the last record is flagged as the copy source. With three
                    // records, indices 0 and 1 get false and index 2 gets true. Outside copy mode,
                    // COPYSOURCE is left untouched.
                    if (_detailCopyMode == true)
                    {
                        subject["COPYSOURCE"] = (i == _subjectCollection.Count - 1);
                    }
                }
            }

            LogUtil.Log($"Loaded FormInfoViewModel Content Data:  SubjectCollection Count: {SubjectCollection.Count}");
            // The view is opened only after the records are loaded, validated and flagged.
            SupportedViews[0].NavigateExecute();
            CurrentViewType = EFormViewTypes.CommonForm;
        }
        /// <summary>
        /// Each numeric type adds one comparer bound to "RowData.Row." plus the field name and
        /// returns Custom, so the grid sorts that column with it. None adds nothing and returns
        /// Default. All three numeric types build the same comparer from FieldName alone. Calling
        /// this twice for one field adds a second entry.
        /// </summary>
        DevExpress.XtraGrid.ColumnSortMode AddSortComparer(ESortComparerType SortComparerType, string FieldName)
        {
            var columnSortMode = ColumnSortMode.Default;
            switch(SortComparerType)
            {
                case ESortComparerType.NumericCommaDecimalText:
                    SortComparers.Add(new SortComparer() { Comparer = new MappedNumericTextComparer(FieldName), PropertyName = "RowData.Row." + FieldName });
                    columnSortMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.NumericDotDecimalText:
                    SortComparers.Add(new SortComparer() { Comparer = new MappedNumericTextComparer(FieldName), PropertyName = "RowData.Row." + FieldName });
                    columnSortMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.NumericThousandCommaDecimalText:
                    SortComparers.Add(new SortComparer() { Comparer = new MappedNumericTextComparer(FieldName), PropertyName = "RowData.Row." + FieldName });
                    columnSortMode = ColumnSortMode.Custom;
                    break;
                case ESortComparerType.None:
                    break;
            }
            return columnSortMode;
        }
    }
}
