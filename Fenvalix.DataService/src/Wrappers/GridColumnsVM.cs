using Fenvalix.Common;
using Fenvalix.Models;
using System;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Fenvalix.DataService.Wrappers
{
    //-- Begin Code 
    public class GridColumnsVM : ModelWrapper<GridColumns>
    {
        /// <summary>
        /// Wraps one grid's column set; its columns are tracked as a nested collection.
        /// </summary>
        public GridColumnsVM(GridColumns model) : base(model)
        {
        }
        //-- End Code 

        //-- Begin Code 
        public long ConfigMapID
        {
            // Tracked key; changing it marks ConfigMapIDIsChanged.
            get => GetValue<long>();            set => SetValue(value);
        }

        public long ConfigMapIDOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long>();
        }

        public bool ConfigMapIDIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(ConfigMapID));
        }
        //-- End Code 

        //-- Begin Code 
        public EClzScreenTypes ScreenType
        {
            // Enum value is stored unchecked.
            get => GetValue<EClzScreenTypes>();            set => SetValue(value);
        }

        public EClzScreenTypes ScreenTypeOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<EClzScreenTypes>();
        }

        public bool ScreenTypeIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(ScreenType));
        }
        //-- End Code 

        //-- Begin Code 
        public long TargetType
        {
            // A long, not an enum, so any number is accepted.
            get => GetValue<long>();            set => SetValue(value);
        }

        public long TargetTypeOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long>();
        }

        public bool TargetTypeIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(TargetType));
        }
        //-- End Code 

        //-- Begin Code 
        public EListControlTypes ListType
        {
            // Enum value is stored unchecked.
            get => GetValue<EListControlTypes>();            set => SetValue(value);
        }

        public EListControlTypes ListTypeOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<EListControlTypes>();
        }

        public bool ListTypeIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(ListType));
        }
        //-- End Code 

        //-- Begin Code 
        public int Page
        {
            // An int here, while GridBandedPageVM.Page is a long.
            get => GetValue<int>();            set => SetValue(value);
        }

        public int PageOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<int>();
        }

        public bool PageIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(Page));
        }
        //-- End Code 

        #region Collections

        //-- Begin Code 
        public ChangeTrackingCollection<GridColumnModelVM>  ColumnModelSet {get; set; }
        /// <summary>
        /// Builds ColumnModelSet from the model and links the two.
        /// </summary>
        protected override void InitializeCollectionProperties(GridColumns model)
        {
            // Null fails construction with ArgumentException; an empty set is accepted.
            if (model.ColumnModelSet == null) { throw new System.ArgumentException("ColumnModelSet cannot be null"); }
            // Each column is wrapped in a new GridColumnModelVM in model order, so its own changes
            // are tracked per column.
            ColumnModelSet = new ChangeTrackingCollection<GridColumnModelVM>(model.ColumnModelSet.Select(e => new GridColumnModelVM(e)));
            // Registers the instance just assigned, keeping the tracked list and
            // model.ColumnModelSet paired.
            RegisterCollection(ColumnModelSet, model.ColumnModelSet);
        }
        //-- End Code 
        #endregion
    }
    //-- End Code
}
