/*
 * Builds a star-rating cell editor for the DevExpress grid that holds a signed rating:
 * RatingValue's sign goes to IsNormalState and its magnitude goes to the base editor's Value. A
 * matching settings class registers the editor with DevExpress's editor provider. When those
 * settings are applied to an editor, the settings class copies IsNormalState and then RatingValue
 * onto it. RatingValue is set last, so its sign decides the final state.
 */
using Microsoft.Win32;
using System;
using System.Windows;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Editors.Settings;
using System.Security.Policy;

namespace Fenvalix.MainApp
{
    public class ClzRatingStars : RatingEdit
    {
        /// <summary>
        /// Copies the dependency-property value into _isNormalState, because the CLR IsNormalState
        /// reads and writes that field, not the dependency property. Setting through the CLR
        /// property does not update the dependency property.
        /// </summary>
        private static void OnIsNormalStateChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            bool newValue = (bool)e.NewValue;
            var c = d as ClzRatingStars;

            if (c.IsNormalState != newValue)
            {
                c.IsNormalState = newValue;
            }
        }

        public static readonly DependencyProperty IsNormalStateProperty =
            DependencyProperty.Register("IsNormalState", typeof(bool), typeof(ClzRatingStars),
                new FrameworkPropertyMetadata(true,
                    new PropertyChangedCallback(OnIsNormalStateChanged)));

        public bool IsNormalState
        {
            get { return _isNormalState; }
            set
            {
                _isNormalState = value;
            }
        }

        private bool _isNormalState = true;

        /// <summary>
        /// Splits values that arrive without the CLR setter: -2 gives IsNormalState false and Value
        /// 2, 3 gives true and 3, and 0 counts as normal.
        /// </summary>
        private static void OnRatingValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            double newValue = (double)e.NewValue;
            var c = d as ClzRatingStars;

            if (c.RatingValue != newValue)
            {
                // Update the original value
                c.RatingValue = newValue;
            }
            else if (c.RatingValue < 0.0)
            {
                // Update the state
                c.IsNormalState = false;

                // Update the value
                c.Value = Math.Abs(c.RatingValue);
            }
            else if (c.RatingValue > 0.0)
            {
                // Update the state
                c.IsNormalState = true;
                
                // Update the value
                c.Value = c.RatingValue;
            }
            else
            {
                // Update the state
                c.IsNormalState = true;

                // Update the value
                c.Value = c.RatingValue;
            }
        }

        public static readonly DependencyProperty RatingValueProperty =
            DependencyProperty.Register("RatingValue", typeof(double), typeof(ClzRatingStars),
                new FrameworkPropertyMetadata(0.0,
                    new PropertyChangedCallback(OnRatingValueChanged)));

        public double RatingValue
        {
            get { return (double)GetValue(RatingValueProperty); }
            set
            {
                // When the value changes, SetValue triggers OnRatingValueChanged, which does the
                // same split. It is repeated here so the split also runs when the value is
                // unchanged.
                SetValue(RatingValueProperty, value);

                if (value < 0.0)
                {
                    // Update the state
                    IsNormalState = false;

                    // Update the value
                    Value = Math.Abs(value);
                }
                else if (value > 0.0)
                {
                    // Update the state
                    IsNormalState = true;

                    // Update the value
                    Value = value;
                }
                else
                {
                    // Update the state
                    IsNormalState = true;

                    // Update the value
                    Value = value;
                }
            }
        }
    }

    public class ClzRatingStarsSettings : RatingEditSettings
    {
        public static readonly DependencyProperty RatingValueProperty;
        public static readonly DependencyProperty IsNormalStateProperty;

        /// <summary>
        /// Both properties are registered without metadata, so they default to 0.0 and false,
        /// unlike the editor's IsNormalState, which defaults to true. The editor registration runs
        /// when this type is first used.
        /// </summary>
        static ClzRatingStarsSettings()
        {
            RatingValueProperty = DependencyProperty.Register("RatingValue", typeof(double), typeof(ClzRatingStarsSettings));
            IsNormalStateProperty = DependencyProperty.Register("IsNormalState", typeof(bool), typeof(ClzRatingStarsSettings));
            RegisterCustomEdit();
        }

        public static void RegisterCustomEdit()
        {
            EditorSettingsProvider.Default.RegisterUserEditor(
                typeof(ClzRatingStars),
                typeof(ClzRatingStarsSettings),
                new CreateEditorMethod(() => { return new ClzRatingStars(); }),
                new CreateEditorSettingsMethod(() => { return new ClzRatingStarsSettings(); })
            );
        }
        public bool IsNormalState
        {
            get { return (bool)GetValue(IsNormalStateProperty); }
            set { base.SetValue(IsNormalStateProperty, value); }
        }
        public double RatingValue
        {
            get { return (double)GetValue(RatingValueProperty); }
            set { base.SetValue(RatingValueProperty, value); }
        }
        protected override void AssignToEditCore(IBaseEdit edit)
        {
            base.AssignToEditCore(edit);
            // Editors of any other type only get the base assignment.
            ClzRatingStars editor = edit as ClzRatingStars;
            if (editor == null)
                return;
            // IsNormalState is applied first, and the RatingValue setter then recomputes it from
            // the sign. A settings RatingValue of -2 therefore leaves the editor not normal with
            // Value 2, even if the settings' IsNormalState was true.
            SetValueFromSettings(IsNormalStateProperty, () => editor.IsNormalState = this.IsNormalState);
            SetValueFromSettings(RatingValueProperty, () => editor.RatingValue = this.RatingValue);
        }
    }
}
