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
    public class GridBandedPageVM : ModelWrapper<GridBandedPage>
    {
        /// <summary>
        /// Wraps one banded grid page together with its header bands.
        /// </summary>
        public GridBandedPageVM(GridBandedPage model) : base(model)
        {
        }
        //-- End Code 

        //-- Begin Code 
        public long Page
        {
            // Page number as a long. Nothing here checks it against any other page.
            get => GetValue<long>();            set => SetValue(value);
        }

        public long PageOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long>();
        }

        public bool PageIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(Page));
        }
        //-- End Code 

        //-- Begin Code 
        public string PageLabel
        {
            // Null label is allowed and kept as null.
            get => GetValue<string>();            set => SetValue(value);
        }

        public string PageLabelOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<string>();
        }

        public bool PageLabelIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(PageLabel));
        }
        //-- End Code 

        //-- Begin Code 
        public long BaseHeaderHeight
        {
            // No lower bound is enforced, so zero or a negative value is stored as given.
            get => GetValue<long>();            set => SetValue(value);
        }

        public long BaseHeaderHeightOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<long>();
        }

        public bool BaseHeaderHeightIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(BaseHeaderHeight));
        }
        //-- End Code 

        #region Collections

        //-- Begin Code 
        public ChangeTrackingCollection<FenvalixTemplateHeaderBandVM>  PageBands {get; set; }
        /// <summary>
        /// Builds the tracked PageBands list and pairs it with model.PageBands.
        /// </summary>
        protected override void InitializeCollectionProperties(GridBandedPage model)
        {
            // Null bands fail construction; an empty list gives an empty PageBands.
            if (model.PageBands == null) { throw new System.ArgumentException("PageBands cannot be null"); }
            // A fresh FenvalixTemplateHeaderBandVM is made per band, keeping the model order.
            PageBands = new ChangeTrackingCollection<FenvalixTemplateHeaderBandVM>(model.PageBands.Select(e => new FenvalixTemplateHeaderBandVM(e)));
            // Registers the same instance that was just assigned to PageBands, so edits to it stay
            // tied to the model list.
            RegisterCollection(PageBands, model.PageBands);
        }
        //-- End Code 
        #endregion
    }
    //-- End Code
}
