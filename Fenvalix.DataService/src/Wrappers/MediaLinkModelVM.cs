/*
 * Wraps a MediaLinkModel together with wrappers for its MediaLink and Media children. It also
 * holds view-only values such as IsSelected that live outside the model.
 * InitializeComplexProperties builds and registers the two child wrappers.
 */
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataService.Wrappers
{
    public class MediaLinkModelVM : ModelWrapper<MediaLinkModel>
    {
        private bool _isSelected;

        /// <summary>
        /// DateTaken, Subject, Size and UseSystemViewer are plain properties outside the model,
        /// with no OriginalValue, IsChanged or change notification.
        /// </summary>
        public string DateTaken { get; set; }
        public string Subject { get; set; }
        public string Size { get; set; }
        public bool UseSystemViewer { get; set; }
        /// <summary>
        /// Kept in _isSelected instead of the model, so it has no OriginalValue or IsChanged, and
        /// the setter raises change notification on every assignment, even when the value is the
        /// same.
        /// </summary>
        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                _isSelected = value;
                RaisePropertiesChanged(nameof(IsSelected));
            }
        }

        public MediaLinkModelVM(MediaLinkModel model)
            : base(model)
        {
        }

        public bool IsPrimary
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool IsPrimaryOriginalValue => GetOriginalValue<bool>(nameof(IsPrimary));
        public bool IsPrimaryIsChanged => GetIsChanged(nameof(IsPrimary));

        public bool DisplayOnEdit
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        public bool DisplayOnEditOriginalValue => GetOriginalValue<bool>(nameof(DisplayOnEdit));
        public bool DisplayOnEditIsChanged => GetIsChanged(nameof(DisplayOnEdit));

        public double Height
        {
            get { return GetValue<double>(); }
            set { SetValue(value); }
        }
        public double HeightOriginalValue => GetOriginalValue<double>(nameof(Height));
        public bool HeightIsChanged => GetIsChanged(nameof(Height));

        public double Width
        {
            get { return GetValue<double>(); }
            set { SetValue(value); }
        }
        public double WidthOriginalValue => GetOriginalValue<double>(nameof(Width));
        public bool WidthIsChanged => GetIsChanged(nameof(Width));

        public OWNERMEDIALINKVM MediaLink { get; set; }

        public MEDIAVM Media { get; set; }

        /// <summary>
        /// Both children are required. A null MediaLink is checked first, so a model missing both
        /// reports MediaLink. If only Media is null, MediaLink has already been wrapped and
        /// registered by the time the exception is thrown.
        /// </summary>
        protected override void InitializeComplexProperties(MediaLinkModel model)
        {
            if (model.MediaLink == null)
            {
                throw new ArgumentException("MediaLink cannot be null");
            }
            MediaLink = new OWNERMEDIALINKVM(model.MediaLink);
            RegisterComplex(MediaLink);

            if (model.Media == null)
            {
                throw new ArgumentException("Media cannot be null");
            }
            Media = new MEDIAVM(model.Media);
            RegisterComplex(Media);
        }
    }
}
