/*
 * Shows its single content child through a render transform instead of re-laying it out. The
 * transform rotates about the content centre, then translates by the content offset, then applies
 * a uniform scale. ContentScale and the two offsets are dependency properties. Their coerce
 * callbacks clamp the scale to the min and max, and each offset to between 0 and the extent minus
 * the viewport, both in content units. Their change callbacks rebuild the transform and ask the
 * owning ScrollViewer to refresh. Layout records the child's natural size as the extent and the
 * arranged size as the viewport. While the magnifier is on, a Border painted with a VisualBrush of
 * the content becomes an extra visual child placed over the pane.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace Fenvalix.Common
{
    /// <summary>
    /// Shows its content scaled by ContentScale and shifted by ContentOffsetX/Y (content
    /// coordinates of the viewport's top left corner); inside a ScrollViewer with CanContentScroll
    /// it is the scroll information. The image viewer keeps three of them in step: Main, and the
    /// frozen Left and Top panes, which follow the main pane along their shared axis only (Left: Y,
    /// Top: X). FullViewportWidth/Height hold the main pane's viewport, so fit and fill scale all
    /// three alike. A magnifier lens can be shown over the pane.
    /// </summary>
    public class ZoomAndPanControl : ContentControl, IScrollInfo
    {
        /// <summary>
        /// Main drives zoom and pan; Left follows it on Y only and Top on X only.
        /// </summary>
        public enum ViewerPanelType { Main, Left, Top }

        /// <summary>
        /// In viewport pixels; dividing by the scale gives content units, e.g. at scale 2 a line
        /// step moves the offset by 10.
        /// </summary>
        private const double LineStep = 20;
        /// <summary>
        /// Duration in seconds of every animated zoom or snap.
        /// </summary>
        private const double AnimationSeconds = 0.4;
        /// <summary>
        /// The child's desired size when measured without limits, in content units; it bounds the
        /// offsets, sizes the scroll extent and centres the rotation.
        /// </summary>
        private Size unScaledExtent = new Size(0, 0);
        /// <summary>
        /// The arranged size of this control, in device-independent pixels.
        /// </summary>
        private Size viewport = new Size(0, 0);
        private readonly Border lens;
        private readonly VisualBrush lensBrush;
        /// <summary>
        /// In viewport coordinates, relative to this control.
        /// </summary>
        private Point lensCenter;
        /// <summary>
        /// Lens zoom relative to the current ContentScale, so 2 shows twice what the pane shows.
        /// </summary>
        private double magnification = 2.0;

        public ViewerPanelType ViewerType { get; set; } = ViewerPanelType.Main;
        /// <summary>
        /// Zero or less means the pane's own viewport is used for fit, fill and rectangle zoom.
        /// </summary>
        public double FullViewportWidth { get; set; }
        public double FullViewportHeight { get; set; }
        /// <summary>
        /// Decides whether the lens is counted and returned as an extra visual child.
        /// </summary>
        public bool MagnifierMode { get; private set; }

        public event EventHandler ContentScaleChanged;

        /// <summary>
        /// Default 1; every value passes through ContentScale_Coerce.
        /// </summary>
        public static readonly DependencyProperty ContentScaleProperty = DependencyProperty.Register("ContentScale", typeof(double), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(1.0, ContentScale_PropertyChanged, ContentScale_Coerce));
        /// <summary>
        /// A change to either limit re-coerces the current scale at once.
        /// </summary>
        public static readonly DependencyProperty MinContentScaleProperty = DependencyProperty.Register("MinContentScale", typeof(double), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(0.01, MinOrMaxContentScale_PropertyChanged));
        public static readonly DependencyProperty MaxContentScaleProperty = DependencyProperty.Register("MaxContentScale", typeof(double), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(10.0, MinOrMaxContentScale_PropertyChanged));
        /// <summary>
        /// Offsets are in content units; the coerce callbacks keep them inside the content.
        /// </summary>
        public static readonly DependencyProperty ContentOffsetXProperty = DependencyProperty.Register("ContentOffsetX", typeof(double), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(0.0, ContentOffset_PropertyChanged, ContentOffsetX_Coerce));
        public static readonly DependencyProperty ContentOffsetYProperty = DependencyProperty.Register("ContentOffsetY", typeof(double), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(0.0, ContentOffset_PropertyChanged, ContentOffsetY_Coerce));
        /// <summary>
        /// An angle change only rebuilds the transform; the extent and offset limits ignore the
        /// rotation.
        /// </summary>
        public static readonly DependencyProperty ContentRotationAngleProperty = DependencyProperty.Register("ContentRotationAngle", typeof(double), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(0.0, (d, e) => ((ZoomAndPanControl)d).UpdateTransform()));
        /// <summary>
        /// This property has no change callback, so setting it alone alters neither layout nor
        /// transform.
        /// </summary>
        public static readonly DependencyProperty ContentOrientationProperty = DependencyProperty.Register("ContentOrientation", typeof(Rotation), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(Rotation.Rotate0));

        public ZoomAndPanControl()
        {
            // Scaled content reaching past the viewport is not drawn outside it.
            ClipToBounds = true;
            // Absolute units make the Viewbox set in UpdateLens a rectangle in the content's own
            // coordinates; Fill stretches that rectangle over the whole lens, which produces the
            // enlargement.
            lensBrush = new VisualBrush { ViewboxUnits = BrushMappingMode.Absolute, Stretch = Stretch.Fill };
            // The lens takes no hit tests, so mouse input reaches the pane beneath and the lens
            // can follow the pointer.
            lens = new Border { BorderBrush = Brushes.Black, BorderThickness = new Thickness(2), CornerRadius = new CornerRadius(4), Background = lensBrush, IsHitTestVisible = false };
        }

        public double ContentScale
        {
            get { return (double)GetValue(ContentScaleProperty); }
            set { SetValue(ContentScaleProperty, value); }
        }

        public double MinContentScale
        {
            get { return (double)GetValue(MinContentScaleProperty); }
            set { SetValue(MinContentScaleProperty, value); }
        }

        public double MaxContentScale
        {
            get { return (double)GetValue(MaxContentScaleProperty); }
            set { SetValue(MaxContentScaleProperty, value); }
        }

        public double ContentOffsetX
        {
            get { return (double)GetValue(ContentOffsetXProperty); }
            set { SetValue(ContentOffsetXProperty, value); }
        }

        public double ContentOffsetY
        {
            get { return (double)GetValue(ContentOffsetYProperty); }
            set { SetValue(ContentOffsetYProperty, value); }
        }

        /// <summary>
        /// Fine rotation in degrees about the content centre.
        /// </summary>
        public double ContentRotationAngle
        {
            get { return (double)GetValue(ContentRotationAngleProperty); }
            set { SetValue(ContentRotationAngleProperty, value); }
        }

        /// <summary>
        /// The quarter-turn orientation of the shown bitmap (the bitmap itself is already turned).
        /// </summary>
        public Rotation ContentOrientation
        {
            get { return (Rotation)GetValue(ContentOrientationProperty); }
            set { SetValue(ContentOrientationProperty, value); }
        }

        /// <summary>
        /// The viewport measured in content units, e.g. 800 px at scale 2 covers 400 content units.
        /// </summary>
        public double ContentViewportWidth { get { return viewport.Width / ContentScale; } }
        public double ContentViewportHeight { get { return viewport.Height / ContentScale; } }
        /// <summary>
        /// The content point at the centre of the viewport, about which zoom commands zoom.
        /// </summary>
        public double ContentZoomFocusX { get { return ContentOffsetX + ContentViewportWidth / 2; } }
        public double ContentZoomFocusY { get { return ContentOffsetY + ContentViewportHeight / 2; } }
        public double ViewportZoomFocusX { get { return viewport.Width / 2; } }
        public double ViewportZoomFocusY { get { return viewport.Height / 2; } }

        /// <summary>
        /// Fit width: the main pane's width when set, otherwise this pane's own.
        /// </summary>
        private double FitWidth { get { return FullViewportWidth > 0 ? FullViewportWidth : viewport.Width; } }
        private double FitHeight { get { return FullViewportHeight > 0 ? FullViewportHeight : viewport.Height; } }

        #region zoom and pan
        /// <summary>
        /// Zooms so that the content point contentZoomFocus stays where it is in the viewport. A
        /// Left or Top pane then takes followOffset (the main pane's offset) on its shared axis.
        /// </summary>
        public void ZoomAboutPoint(double newContentScale, Point contentZoomFocus, Point followOffset)
        {
            // The follow value replaces only the shared axis, so a frozen pane keeps its own
            // offset on the other axis.
            ZoomAboutPoint(newContentScale, contentZoomFocus);
            if (ViewerType == ViewerPanelType.Left)
                ContentOffsetY = followOffset.Y;
            else if (ViewerType == ViewerPanelType.Top)
                ContentOffsetX = followOffset.X;
        }

        public void ZoomTo(double newContentScale, Point contentZoomFocus)
        {
            ZoomAboutPoint(newContentScale, contentZoomFocus);
        }

        /// <summary>
        /// Keeps the focus on the same viewport pixel. Example: focus 100, offset 50, scale 2 puts
        /// it at 100 px; at scale 4 the offset becomes 100 - 100/4 = 75, and (100 - 75) * 4 = 100.
        /// ContentScale is read back after the set, so the coerced scale is used. The offset clamp
        /// can still move the focus near an edge.
        /// </summary>
        private void ZoomAboutPoint(double newContentScale, Point contentZoomFocus)
        {
            double viewportOffsetX = (contentZoomFocus.X - ContentOffsetX) * ContentScale;
            double viewportOffsetY = (contentZoomFocus.Y - ContentOffsetY) * ContentScale;
            ContentScale = newContentScale;
            ContentOffsetX = contentZoomFocus.X - viewportOffsetX / ContentScale;
            ContentOffsetY = contentZoomFocus.Y - viewportOffsetY / ContentScale;
        }

        /// <summary>
        /// Scale so the whole content fits the (main) viewport, from the top left corner.
        /// </summary>
        public void ScaleToFit(double contentWidth, double contentHeight)
        {
            if (contentWidth <= 0 || contentHeight <= 0) return;
            // Example: 1000x500 content in 800x600 gives min(0.8, 1.2) = 0.8, so all of it shows.
            // The result is still clamped to the min and max scale.
            ContentScale = Math.Min(FitWidth / contentWidth, FitHeight / contentHeight);
            ContentOffsetX = 0;
            ContentOffsetY = 0;
        }

        /// <summary>
        /// Scale so the content fills the (main) viewport, overflowing one side, from the top left.
        /// </summary>
        public void ScaleToFill(double contentWidth, double contentHeight)
        {
            if (contentWidth <= 0 || contentHeight <= 0) return;
            // With the same sizes, max(0.8, 1.2) = 1.2, so the height fills and the 1200-px width
            // overflows.
            ContentScale = Math.Max(FitWidth / contentWidth, FitHeight / contentHeight);
            ContentOffsetX = 0;
            ContentOffsetY = 0;
        }

        /// <summary>
        /// Animates the zoom so that contentRect fills the viewport.
        /// </summary>
        public void AnimatedZoomTo(Rect contentRect)
        {
            if (contentRect.Width <= 0 || contentRect.Height <= 0) return;
            // The scale is clamped here, before the offsets are derived from it, so the
            // rectangle's centre matches the scale actually reached.
            double newScale = Math.Min(Math.Max(Math.Min(FitWidth / contentRect.Width, FitHeight / contentRect.Height), MinContentScale), MaxContentScale);
            Point center = new Point(contentRect.X + contentRect.Width / 2, contentRect.Y + contentRect.Height / 2);
            // Example: a 200x100 rectangle at (400,300) with fit 800x600 gives scale min(4, 6) = 4
            // and centre (500,350). The offset is then (500 - 100, 350 - 75) = (400,275).
            AnimateTo(newScale, center.X - FitWidth / newScale / 2, center.Y - FitHeight / newScale / 2);
        }

        /// <summary>
        /// Animates the zoom to newScale about the centre of the viewport.
        /// </summary>
        public void AnimatedZoomTo(double newScale)
        {
            newScale = Math.Min(Math.Max(newScale, MinContentScale), MaxContentScale);
            // The focus is captured at the current scale, before any animation starts.
            double focusX = ContentZoomFocusX, focusY = ContentZoomFocusY;
            // Unlike the rectangle zoom, this uses the pane's own viewport rather than the fit
            // size.
            AnimateTo(newScale, focusX - viewport.Width / newScale / 2, focusY - viewport.Height / newScale / 2);
        }

        /// <summary>
        /// Animates the offset so that contentPoint comes to the centre of the viewport.
        /// </summary>
        public void AnimatedSnapTo(Point contentPoint)
        {
            // Only the offsets change target; the scale is passed back unchanged.
            AnimateTo(ContentScale, contentPoint.X - ContentViewportWidth / 2, contentPoint.Y - ContentViewportHeight / 2);
        }

        private void AnimateTo(double newScale, double newOffsetX, double newOffsetY)
        {
            // The frozen panes keep their own offset on the axis they do not share.
            if (ViewerType == ViewerPanelType.Left) newOffsetX = ContentOffsetX;
            if (ViewerType == ViewerPanelType.Top) newOffsetY = ContentOffsetY;
            // The three targets are started separately with the same duration; no step waits for
            // another.
            AnimationHelper.StartAnimation(this, ContentScaleProperty, newScale, AnimationSeconds, null);
            AnimationHelper.StartAnimation(this, ContentOffsetXProperty, newOffsetX, AnimationSeconds, null);
            AnimationHelper.StartAnimation(this, ContentOffsetYProperty, newOffsetY, AnimationSeconds, null);
        }

        /// <summary>
        /// Recomputes the viewport in content units after the content or viewport changed.
        /// </summary>
        public void UpdateContentViewportSize()
        {
            // A new scale or viewport changes the upper offset bound, e.g. zooming out shrinks it,
            // so both offsets are coerced again before the transform is rebuilt.
            CoerceValue(ContentOffsetXProperty);
            CoerceValue(ContentOffsetYProperty);
            UpdateTransform();
            // ScrollOwner is null when the control is not the scroll information of a
            // ScrollViewer.
            ScrollOwner?.InvalidateScrollInfo();
        }

        private static object ContentScale_Coerce(DependencyObject d, object baseValue)
        {
            ZoomAndPanControl c = (ZoomAndPanControl)d;
            // Example: 15 with a max of 10 gives 10.
            return Math.Min(Math.Max((double)baseValue, c.MinContentScale), c.MaxContentScale);
        }

        private static void ContentScale_PropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ZoomAndPanControl c = (ZoomAndPanControl)d;
            c.UpdateContentViewportSize();
            // Raised after the offsets are re-coerced and the transform is rebuilt, so handlers
            // see consistent values.
            c.ContentScaleChanged?.Invoke(c, EventArgs.Empty);
        }

        private static void MinOrMaxContentScale_PropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            d.CoerceValue(ContentScaleProperty);
        }

        private static object ContentOffsetX_Coerce(DependencyObject d, object baseValue)
        {
            ZoomAndPanControl c = (ZoomAndPanControl)d;
            // Example: extent 1000 and viewport 400 content units allow 0 to 600; content narrower
            // than the viewport allows only 0.
            return Math.Min(Math.Max((double)baseValue, 0.0), Math.Max(0.0, c.unScaledExtent.Width - c.ContentViewportWidth));
        }

        private static object ContentOffsetY_Coerce(DependencyObject d, object baseValue)
        {
            ZoomAndPanControl c = (ZoomAndPanControl)d;
            // Same clamp as X, using heights.
            return Math.Min(Math.Max((double)baseValue, 0.0), Math.Max(0.0, c.unScaledExtent.Height - c.ContentViewportHeight));
        }

        private static void ContentOffset_PropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ZoomAndPanControl c = (ZoomAndPanControl)d;
            c.UpdateTransform();
            c.ScrollOwner?.InvalidateScrollInfo();
        }

        private UIElement Presenter
        {
            // A ContentControl's first visual child holds the content; the lens, when shown, comes
            // after it.
            get { return base.VisualChildrenCount > 0 ? base.GetVisualChild(0) as UIElement : null; }
        }

        private void UpdateTransform()
        {
            UIElement presenter = Presenter;
            if (presenter == null) return;
            // A screen point is (p - offset) * scale, after rotating p about the unscaled centre.
            // This is why the offsets stay in content units.
            TransformGroup group = new TransformGroup();
            group.Children.Add(new RotateTransform(ContentRotationAngle, unScaledExtent.Width / 2, unScaledExtent.Height / 2));
            group.Children.Add(new TranslateTransform(-ContentOffsetX, -ContentOffsetY));
            group.Children.Add(new ScaleTransform(ContentScale, ContentScale));
            presenter.RenderTransform = group;
            // The lens viewbox depends on the scale and offset, so it is refreshed with them.
            if (MagnifierMode) UpdateLens();
        }
        #endregion

        #region layout
        protected override Size MeasureOverride(Size constraint)
        {
            // An unbounded measure makes the child report its natural size, which becomes the
            // unscaled extent.
            Size infinite = new Size(double.PositiveInfinity, double.PositiveInfinity);
            Size childSize = base.MeasureOverride(infinite);
            if (childSize != unScaledExtent)
            {
                unScaledExtent = childSize;
                // The scroll bars are refreshed only when the extent really changed.
                ScrollOwner?.InvalidateScrollInfo();
            }
            if (MagnifierMode) lens.Measure(infinite);
            // Takes all the space offered and falls back to the child's size only along an
            // unbounded axis.
            return new Size(double.IsInfinity(constraint.Width) ? childSize.Width : constraint.Width,
                            double.IsInfinity(constraint.Height) ? childSize.Height : constraint.Height);
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            UIElement presenter = Presenter;
            if (presenter != null)
                presenter.Arrange(new Rect(presenter.DesiredSize));
            if (viewport != arrangeBounds)
            {
                viewport = arrangeBounds;
                // A new viewport changes the offset bounds, so they are re-coerced.
                UpdateContentViewportSize();
            }
            if (MagnifierMode)
                lens.Arrange(new Rect(lensCenter.X - lens.Width / 2, lensCenter.Y - lens.Height / 2, lens.Width, lens.Height));
            return arrangeBounds;
        }

        protected override int VisualChildrenCount
        {
            // One extra child while the magnifier is shown.
            get { return base.VisualChildrenCount + (MagnifierMode ? 1 : 0); }
        }

        protected override Visual GetVisualChild(int index)
        {
            // Any index past the base children yields the lens, which is only counted while
            // MagnifierMode is true.
            return index < base.VisualChildrenCount ? base.GetVisualChild(index) : lens;
        }
        #endregion

        #region magnifier
        /// <summary>
        /// Shows a lens of lensSize centred on viewportPoint, enlarging what lies under it.
        /// </summary>
        public void Activate_Magnifier(Point viewportPoint, Size lensSize)
        {
            // A second activation is ignored, keeping the current lens size and position.
            if (MagnifierMode) return;
            // The lens is never smaller than 20 px a side.
            lens.Width = Math.Max(lensSize.Width, 20);
            lens.Height = Math.Max(lensSize.Height, 20);
            lensCenter = viewportPoint;
            // Set before AddVisualChild so VisualChildrenCount already includes the lens.
            MagnifierMode = true;
            AddVisualChild(lens);
            UpdateLens();
            // Remeasure and rearrange pick up and place the new child.
            InvalidateMeasure();
        }

        public void Deactivate_Magnifier()
        {
            if (!MagnifierMode) return;
            // Cleared before removal so the child count and GetVisualChild agree again.
            MagnifierMode = false;
            RemoveVisualChild(lens);
            InvalidateMeasure();
        }

        /// <summary>
        /// Grows (or with a negative delta shrinks) the lens by delta pixels each way.
        /// </summary>
        public void ResizeMagnifier(double delta)
        {
            if (!MagnifierMode) return;
            // Example: 100 with delta -90 gives 20, not 10.
            lens.Width = Math.Max(lens.Width + delta, 20);
            lens.Height = Math.Max(lens.Height + delta, 20);
            UpdateLens();
            InvalidateArrange();
        }

        /// <summary>
        /// Raises (or lowers) the lens magnification by delta; it stays at 1 or more.
        /// </summary>
        public void ResetMagification(double delta)
        {
            if (!MagnifierMode) return;
            // Example: 1.5 minus 0.5 gives 1; a further minus 0.5 stays at 1.
            magnification = Math.Max(magnification + delta, 1.0);
            UpdateLens();
        }

        private void UpdateLens()
        {
            // The brush paints the content object itself, whose coordinates exclude the transform
            // on its container; the viewbox is therefore computed in content units.
            lensBrush.Visual = Content as Visual;
            double scale = ContentScale * magnification;
            double w = lens.Width / scale, h = lens.Height / scale;
            double cx = ContentOffsetX + lensCenter.X / ContentScale, cy = ContentOffsetY + lensCenter.Y / ContentScale;
            // Example: scale 1, magnification 2, a 200x200 lens at (300,200) and offset (50,0)
            // give a 100x100 viewbox centred on content (350,200). That viewbox is
            // (300,150,100,100), drawn over 200 px, so it appears twice as large.
            lensBrush.Viewbox = new Rect(cx - w / 2, cy - h / 2, w, h);
        }

        /// <summary>
        /// With the lens shown, the wheel changes its magnification; returns true when handled.
        /// </summary>
        public bool Magnifier_MouseWheel(MouseWheelEventArgs e)
        {
            if (!MagnifierMode) return false;
            // Each wheel notch changes the magnification by 0.5 whatever the delta's size.
            ResetMagification(e.Delta > 0 ? 0.5 : -0.5);
            return true;
        }

        /// <summary>
        /// With the lens shown, a press moves the lens there and is not a pan or zoom.
        /// </summary>
        public bool Process_MouseDown(MouseButtonEventArgs e)
        {
            if (!MagnifierMode) return false;
            // The position relative to this control is in viewport coordinates, the same space as
            // lensCenter.
            MoveLens(e.GetPosition(this));
            return true;
        }

        /// <summary>
        /// Does nothing; releasing a button needs no lens handling.
        /// </summary>
        public void Process_MouseUp()
        {
        }

        /// <summary>
        /// With the lens shown, the lens follows the mouse.
        /// </summary>
        public bool Process_MouseMove()
        {
            if (!MagnifierMode) return false;
            // There are no event arguments, so the current mouse position is read directly.
            MoveLens(Mouse.GetPosition(this));
            return true;
        }

        /// <summary>
        /// With the lens shown, a double click closes it.
        /// </summary>
        public bool Process_MouseDblClick()
        {
            if (!MagnifierMode) return false;
            Deactivate_Magnifier();
            return true;
        }

        private void MoveLens(Point viewportPoint)
        {
            lensCenter = viewportPoint;
            UpdateLens();
            // The lens size is unchanged, so only a new arrange is needed.
            InvalidateArrange();
        }
        #endregion

        #region IScrollInfo
        /// <summary>
        /// These are stored for the ScrollViewer and not read by this control.
        /// </summary>
        public bool CanVerticallyScroll { get; set; }
        public bool CanHorizontallyScroll { get; set; }
        /// <summary>
        /// The extent in pixels, e.g. 1000 content units at scale 2 is 2000.
        /// </summary>
        public double ExtentWidth { get { return unScaledExtent.Width * ContentScale; } }
        public double ExtentHeight { get { return unScaledExtent.Height * ContentScale; } }
        public double ViewportWidth { get { return viewport.Width; } }
        public double ViewportHeight { get { return viewport.Height; } }
        /// <summary>
        /// The offset in pixels, matching the extent's units.
        /// </summary>
        public double HorizontalOffset { get { return ContentOffsetX * ContentScale; } }
        public double VerticalOffset { get { return ContentOffsetY * ContentScale; } }
        public ScrollViewer ScrollOwner { get; set; }

        /// <summary>
        /// Pixel offsets are turned back into content units and then pass through the coerce clamp.
        /// </summary>
        public void SetHorizontalOffset(double offset) { ContentOffsetX = offset / ContentScale; }
        public void SetVerticalOffset(double offset) { ContentOffsetY = offset / ContentScale; }
        /// <summary>
        /// One line is always 20 px on screen, e.g. 40 content units at scale 0.5.
        /// </summary>
        public void LineUp() { ContentOffsetY -= LineStep / ContentScale; }
        public void LineDown() { ContentOffsetY += LineStep / ContentScale; }
        public void LineLeft() { ContentOffsetX -= LineStep / ContentScale; }
        public void LineRight() { ContentOffsetX += LineStep / ContentScale; }
        /// <summary>
        /// A page is one viewport height in content units, i.e. the full viewport in pixels.
        /// </summary>
        public void PageUp() { ContentOffsetY -= ContentViewportHeight; }
        public void PageDown() { ContentOffsetY += ContentViewportHeight; }
        public void PageLeft() { ContentOffsetX -= ContentViewportWidth; }
        public void PageRight() { ContentOffsetX += ContentViewportWidth; }
        // The wheel is handled by the viewer itself.
        public void MouseWheelUp() { }
        public void MouseWheelDown() { }
        public void MouseWheelLeft() { }
        public void MouseWheelRight() { }

        /// <summary>
        /// Returns the rectangle unchanged and scrolls nothing to bring the visual into view.
        /// </summary>
        public Rect MakeVisible(Visual visual, Rect rectangle)
        {
            return rectangle;
        }
        #endregion
    }
}
