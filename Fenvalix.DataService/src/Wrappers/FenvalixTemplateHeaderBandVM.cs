/*
 * Wraps a FenvalixTemplateHeaderBand model as a node in a tree of bands and columns. Scalar band
 * settings go through the inherited GetValue and SetValue, with paired OriginalValue and IsChanged
 * getters. InitializeCollectionProperties wraps the model's child columns and child bands into
 * ChangeTrackingCollection instances and registers each with its model list. Child bands are
 * wrapped with this same class, so the structure nests as deep as the model does.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    public class FenvalixTemplateHeaderBandVM : ModelWrapper<Fenvalix.Models.FenvalixTemplateHeaderBand>
    {
        /// <summary>
        /// Backing field for ActualFixed, held only on the wrapper. The setter calls
        /// RaisePropertiesChanged on every assignment, even when the new value equals the old one.
        /// </summary>
        private bool actualFixed = default;
        public bool ActualFixed
        {
            get { return actualFixed; }
            set
            {
                actualFixed = value;
                RaisePropertiesChanged(nameof(ActualFixed)); 
            }
        }

        public Guid BandID { get; set; }
        public bool Selected { get; set; }
        /// <summary>
        /// Plain lists, separate from the ChildBands and ChildColumns collections below.
        /// InitializeCollectionProperties does not fill them, so they stay null until a caller
        /// assigns them.
        /// </summary>
        public List<FenvalixTemplateHeaderBandVM> LChildBands { get; set; }
        public List<FenvalixTemplateColumnVM> LChildColumns { get; set; }

        public FenvalixTemplateHeaderBandVM(Fenvalix.Models.FenvalixTemplateHeaderBand model)
            : base(model)
        {
        }

        public string HeaderText
        {
            get { return GetValue<string>(nameof(HeaderText)); }
            set { SetValue(value, nameof(HeaderText)); }
        }
        public string HeaderTextOriginalValue => GetOriginalValue<string>(nameof(HeaderText));
        public bool HeaderTextIsChanged => GetIsChanged(nameof(HeaderText));

        public double HeaderHeight
        {
            get { return GetValue<double>(nameof(HeaderHeight)); }
            set { SetValue(value, nameof(HeaderHeight)); }
        }
        public double HeaderHeightOriginalValue => GetOriginalValue<double>(nameof(HeaderHeight));
        public bool HeaderHeightIsChanged => GetIsChanged(nameof(HeaderHeight));

        public int BandPosition
        {
            get { return GetValue<int>(nameof(BandPosition)); }
            set { SetValue(value, nameof(BandPosition)); }
        }
        public int BandPositionOriginalValue => GetOriginalValue<int>(nameof(BandPosition));
        public bool BandPositionIsChanged => GetIsChanged(nameof(BandPosition));

        public bool Frozen
        {
            get { return GetValue<bool>(nameof(Frozen)); }
            set { SetValue(value, nameof(Frozen)); }
        }
        public bool FrozenOriginalValue => GetOriginalValue<bool>(nameof(Frozen));
        public bool FrozenIsChanged => GetIsChanged(nameof(Frozen));

        public bool AllowChildOverlay
        {
            get { return GetValue<bool>(nameof(AllowChildOverlay)); }
            set { SetValue(value, nameof(AllowChildOverlay)); }
        }
        public bool AllowChildOverlayOriginalValue => GetOriginalValue<bool>(nameof(AllowChildOverlay));
        public bool AllowChildOverlayIsChanged => GetIsChanged(nameof(AllowChildOverlay));

        public ChangeTrackingCollection<FenvalixTemplateColumnVM> ChildColumns { get; set; }
        public ChangeTrackingCollection<FenvalixTemplateHeaderBandVM> ChildBands { get; set; }

        /// <summary>
        /// Rejects a null ChildColumns or ChildBands with ArgumentException; an empty list is
        /// accepted and yields an empty collection. Columns are checked and built first, so a model
        /// with columns but null bands throws after ChildColumns has already been assigned and
        /// registered.
        /// </summary>
        protected override void InitializeCollectionProperties(Fenvalix.Models.FenvalixTemplateHeaderBand model)
        {

            if (model.ChildColumns == null)
                throw new ArgumentException("ChildColumns cannot be null");

            ChildColumns = new ChangeTrackingCollection<FenvalixTemplateColumnVM>(
                model.ChildColumns.Select(e => new FenvalixTemplateColumnVM(e)));
            RegisterCollection(ChildColumns, model.ChildColumns);

            if (model.ChildBands == null)
                throw new ArgumentException("ChildBands cannot be null");

            // Each child band gets a new wrapper of this class around its own model element, so
            // its own child columns and bands are wrapped the same way.
            ChildBands = new ChangeTrackingCollection<FenvalixTemplateHeaderBandVM>(
                model.ChildBands.Select(e => new FenvalixTemplateHeaderBandVM(e)));
            RegisterCollection(ChildBands, model.ChildBands);
        }

    }
}
