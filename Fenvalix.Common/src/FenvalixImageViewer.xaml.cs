/*
 * Shows one image in three ZoomAndPanControl panels (main, left and top) and keeps their scale,
 * offsets, rotation and magnifier in step, so that the left and top panels can act as frozen row
 * and column strips beside the main view. DisplayFile decodes the file, shrinks large images while
 * decoding, applies the stored orientation code, derives the zoom limits from the image resolution
 * and assigns one bitmap to all three panels. Mouse handlers and the public Do* commands then
 * change every panel together. A tool strip slides in and out by animating the width of
 * imageDisplayArea through Closed, Partial and Open states. Brightness, contrast and rotation are
 * saved as a pipe-separated string, and that string is sent over the DevExpress Messenger whenever
 * the mouse leaves the viewer after it has changed.
 */
using DevExpress.Mvvm;
using DevExpress.Xpf.Editors;
using Newtonsoft.Json;
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using static Fenvalix.Common.LogUtil;
using WPF = System.Windows.Media;
using WB = System.Windows.Controls.WebBrowser;

namespace Fenvalix.Common {
	public partial class FenvalixImageViewer : UserControl, INotifyPropertyChanged {
		#region vars
		/// <summary>
		/// Each state sets how much of the main viewport width the tool strip takes: Closed takes
		/// none, Partial takes LEFT_TOOLBOX_COLUMN_WIDTH (40) and Open takes
		/// RIGHT_TOOLBOX_COLUMN_WIDTH + 40 (217).
		/// </summary>
		private enum ToolboxPosition { Closed, Partial, Open };

		/// <summary>
		/// Mouse down sets this to Zooming or Panning. A Shift drag past the threshold turns it
		/// into DragZooming, and mouse up sets it back to None. While it is None, mouse moves have
		/// no effect.
		/// </summary>
		private MouseHandlingMode mouseHandlingMode;
		/// <summary>
		/// Panel that got the mouse down. Move and up use it to send the gesture back to that panel
		/// when events arrive from a different one.
		/// </summary>
		private ZoomAndPanControl.ViewerPanelType origZoomAndPanControlViewerType;
		/// <summary>
		/// Press point in the control's own coordinates. Only the drag threshold test uses it.
		/// </summary>
		private Point origZoomAndPanControlMouseDownPoint;
		/// <summary>
		/// Press point in content coordinates. It is the anchor for panning deltas, click zooms and
		/// the drag rectangle.
		/// </summary>
		private Point origContentMouseDownPoint;
		private MouseButton mouseButtonDown;
		private bool mouseIsOverControl = false;
		/// <summary>
		/// True from the start of a width animation until ToolboxChangeCompleted runs. The enter
		/// and leave handlers use it to tell a toolbox still moving from one at rest.
		/// </summary>
		private bool toolboxSizeAnimationInProgress = false;
		private DoubleAnimation opacityAnimation;
		private DoubleAnimation displayAreaWidthAnimation;
		private const double LEFT_TOOLBOX_COLUMN_WIDTH = 40;
		private const double RIGHT_TOOLBOX_COLUMN_WIDTH = 177;
		/// <summary>
		/// Width taken by the tool strip, which is viewport width minus image area width. It is
		/// recalculated when each width animation completes.
		/// </summary>
		private double currentToolboxWidth = 0;
		private ToolboxPosition currentToolboxPosition = ToolboxPosition.Closed;
		/// <summary>
		/// Last opacity requested. OpacityChangeCompleted writes it as the local value once the
		/// animation ends.
		/// </summary>
		private double currentToolboxOpacity = 0.2;
		private const double TRANSPARENT_OPACITY = 0.6;
		private const int SHORT_DELAY_MS = 200;
		private const int LONG_DELAY_MS = 800;
		private const int FAST_DURATION_MS = 200;
		private const int SLOWER_DURATION_MS = 300;
		private BitmapImage openIcon;
		private BitmapImage closeIcon;
		private BitmapImage folderIcon;
		private BitmapImage floatIcon;
		private BitmapImage dockIcon;
		private BitmapImage tofolderIcon;
		private BitmapImage closeViewerIcon;
		/// <summary>
		/// Coarse rotation in steps of 90 degrees, kept in the range 0 to 359 by ClampAngle360. It
		/// is separate from the fine ContentRotationAngle of the panels.
		/// </summary>
		private int currentOrientationAngle = 0;
		/// <summary>
		/// Decoded source image. The 90-degree rotations and DoResetRotation always start from this
		/// bitmap, so rotations never pile up on an already rotated copy.
		/// </summary>
		public BitmapImage origBitmap { get; set; } = null;
		private TransformedBitmap rotatedBitmap = null;
		/// <summary>
		/// Guard against re-entry for ZoomIn and ZoomOut. A zoom request that arrives while another
		/// is running is dropped.
		/// </summary>
		private bool ZoomProcessInProgress = false;

		private EMediaViewerUseModes _UseMode;
		private EMediaOwnerType _OwnerType = EMediaOwnerType.NONE;

		private GridLengthConverter gridLengthConverter = new GridLengthConverter();
		/// <summary>
		/// String forms of the panel sizes. They are reapplied to the dependency properties in the
		/// constructor and on each load.
		/// </summary>
		private string _LeftPanelWidth = "0";
		private string _TopPanelHeight = "0";
		/// <summary>
		/// Last settings string that was sent or loaded. The mouse-leave handler sends a change
		/// message only when the current settings differ from it.
		/// </summary>
		private string _ViewSettings = "";
		/// <summary>
		/// Path of the image now shown. DisplayFile sets it only after a successful load, and uses
		/// it to skip loading the same path twice.
		/// </summary>
		private string _FilePath = "";

		#endregion

		#region MVVM
		public event PropertyChangedEventHandler PropertyChanged;
		/// <summary>
		/// Raises PropertyChanged on every set, whether or not the value changed.
		/// </summary>
		public void RaisePropertyChanged(string propertyName) {
			if (PropertyChanged != null) {
				PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}

		public EMediaOwnerType OwnerType {
			get { return _OwnerType; }
			set { _OwnerType = value; }
		}

		public GridLength LeftPanelWidth {
			get { return (GridLength)GetValue(LeftPanelWidthProperty); }
			set { SetValue(LeftPanelWidthProperty, value); }
		}
		/// <summary>
		/// Registered without metadata, so it has no default or change callback. The constructor
		/// and the size setters give it its values.
		/// </summary>
		public static DependencyProperty LeftPanelWidthProperty =
			DependencyProperty.Register("LeftPanelWidth", typeof(GridLength), typeof(FenvalixImageViewer), null);

		public GridLength TopPanelHeight {
			get { return (GridLength)GetValue(TopPanelHeightProperty); }
			set { SetValue(TopPanelHeightProperty, value); }
		}
		public static DependencyProperty TopPanelHeightProperty =
			DependencyProperty.Register("TopPanelHeight", typeof(GridLength), typeof(FenvalixImageViewer), null);

		private double _CurrentScale = 0;
		/// <summary>
		/// The setter clamps to the range MinScale to MaxScale. It writes the scale to all three
		/// panels only when the new value differs from the stored one by more than 0.001. Callers
		/// that first assign _CurrentScale and then this property therefore only clamp and notify.
		/// For example, ZoomIn sets _CurrentScale to 1.05 and then CurrentScale = 1.05: the
		/// difference is 0, so the panels are left for the ZoomAboutPoint calls to update.
		/// </summary>
		public double CurrentScale {
			get { return _CurrentScale; }
			set {
				if (Math.Abs(_CurrentScale - value) > 0.001) {
					_CurrentScale = Math.Min(Math.Max(value, MinScale), MaxScale);
					mainzoomAndPanControl.ContentScale = _CurrentScale;
					leftzoomAndPanControl.ContentScale = _CurrentScale;
					topzoomAndPanControl.ContentScale = _CurrentScale;
				} else {
					_CurrentScale = Math.Min(Math.Max(value, MinScale), MaxScale);
				}
				RaisePropertyChanged("CurrentScale");

			}
		}

		private double _CurrentBrightness = 0;
		public double CurrentBrightness {
			get { return _CurrentBrightness; }
			set {
				_CurrentBrightness = value;
				RaisePropertyChanged("CurrentBrightness");
			}
		}

		private double _CurrentContrast = 0;
		public double CurrentContrast {
			get { return _CurrentContrast; }
			set {
				_CurrentContrast = value;
				RaisePropertyChanged("CurrentContrast");
			}
		}

		/// <summary>
		/// Set in the constructor from RenderCapability.Tier. A tier of 0 means WPF renders without
		/// hardware acceleration.
		/// </summary>
		public bool UseHardwareAccel { get; set; } = false;

		/// <summary>
		/// Placeholder limits. DisplayFile replaces them from the resolution and width of each
		/// loaded image.
		/// </summary>
		private double MaxScale = 5.0;
		private double MinScale = 0.2;
		/// <summary>
		/// Step for one zoom call. ZoomIn and ZoomOut choose it from the current scale.
		/// </summary>
		private double ScaleDelta = 0.01;

		/// <summary>
		/// Each assignment reconfigures the command buttons through SetupUseMode, so the icon
		/// fields must be loaded first.
		/// </summary>
		public EMediaViewerUseModes UseMode {
			get { return _UseMode; }
			set {
				_UseMode = value;
				SetupUseMode();
			}
		}
		#endregion
		public FenvalixImageViewer() {
			if (RenderCapability.Tier > 0) {
				UseHardwareAccel = true;
			} else {
				UseHardwareAccel = false;
			}

			// The panel sizes are set before InitializeComponent so the XAML sees the collapsed
			// "0" sizes from the start.
			SetValue(TopPanelHeightProperty, (GridLength)gridLengthConverter.ConvertFromString(_TopPanelHeight));
			SetValue(LeftPanelWidthProperty, (GridLength)gridLengthConverter.ConvertFromString(_LeftPanelWidth));
			InitializeComponent();
			((FenvalixImageViewerViewModel)DataContext).CurrentViewer = this;
			// Keeps CurrentScale in step with zooms that the main panel starts itself. Cleanup
			// removes this handler.
			mainzoomAndPanControl.ContentScaleChanged += MainzoomAndPanControl_ContentScaleChanged;
			controlPanels.Opacity = 0.4;
			currentToolboxOpacity = 0.2;
			currentToolboxWidth = 0;
			blockOutLayout.Width = 0;
			blockOutLayout.Height = 0;

			currentToolboxPosition = ToolboxPosition.Closed;

			// Icons are loaded once from pack URIs inside the assembly. SetupUseMode and the
			// toolbox code swap them onto the buttons.
			openIcon = new BitmapImage();
			openIcon.BeginInit();
			openIcon.UriSource = new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/open-tools.png");
			openIcon.EndInit();

			closeIcon = new BitmapImage();
			closeIcon.BeginInit();
			closeIcon.UriSource = new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/close-tools.png");
			closeIcon.EndInit();

			folderIcon = new BitmapImage();
			folderIcon.BeginInit();
			folderIcon.UriSource = new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/folder-open.png");
			folderIcon.EndInit();

			floatIcon = new BitmapImage();
			floatIcon.BeginInit();
			floatIcon.UriSource = new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/float_button@16px.png");
			floatIcon.EndInit();

			dockIcon = new BitmapImage();
			dockIcon.BeginInit();
			dockIcon.UriSource = new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/dock_button@16px.png");
			dockIcon.EndInit();

			tofolderIcon = new BitmapImage();
			tofolderIcon.BeginInit();
			tofolderIcon.UriSource = new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/folder_close@16px.png");
			tofolderIcon.EndInit();

			closeViewerIcon = new BitmapImage();
			closeViewerIcon.BeginInit();
			closeViewerIcon.UriSource = new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/viewer_cancel@16px.png");
			closeViewerIcon.EndInit();

			// This must come after the icons are created, because the UseMode setter assigns them
			// to the buttons.
			UseMode = EMediaViewerUseModes.Internal;
			showRowGuideBtn.IsChecked = false;
			rowGuide.Visibility = Visibility.Hidden;
			// Subscribes to plain string messages. MsgMonitor removes the subscription when the
			// document-destroyed message arrives.
			Messenger.Default.Register<string>(this, MsgMonitor);
			// Empty bitmap until DisplayFile decodes a real image.
			origBitmap = new BitmapImage();
		}

		#region MVVM & Theming Messages
		/// <summary>
		/// Reacts to two fixed message strings. Any other string is ignored.
		/// </summary>
		private void MsgMonitor(string msg) {
			if (msg == "DOCUMENT BEING DESTROYED") {
				Messenger.Default.Unregister<string>(this, MsgMonitor);
				return;
			}
			if (msg == "THEME CHANGED") {
				Log("Theme Change - Fenvalix Image Viewer", ELogPriority.Information);
			}
		}
		#endregion
		/// <summary>
		/// Only the main panel drives the scale. Assigning the backing field first makes the setter
		/// see no change, so it clamps and notifies without writing the scale back to the panels,
		/// which prevents a feedback loop.
		/// </summary>
		private void MainzoomAndPanControl_ContentScaleChanged(object sender, EventArgs e) {
			ZoomAndPanControl zoomctrl = (ZoomAndPanControl)sender;
			if (zoomctrl.ViewerType == ZoomAndPanControl.ViewerPanelType.Main) {
				_CurrentScale = zoomctrl.ContentScale;
				CurrentScale = _CurrentScale;
			}
		}
		#region general setup
		/// <summary>
		/// Sets the glyph and tooltip of the two command buttons for each mode. Only Internal mode
		/// shows exitButton, and GalleryPopup hides the first button completely.
		/// </summary>
		private void SetupUseMode() {
			switch (_UseMode) {
				case EMediaViewerUseModes.Standalone:
					commandButton1.Glyph = folderIcon;
					commandButton1.ToolTip = "Select file to open";
					commandButton1.InvalidateVisual();
					commandButton2.Glyph = tofolderIcon;
					commandButton2.ToolTip = "Save file";
					commandButton2.InvalidateVisual();
					exitButton.Visibility = Visibility.Collapsed;
					break;
				case EMediaViewerUseModes.Internal:
					commandButton1.Glyph = floatIcon;
					commandButton1.ToolTip = "Float viewer as a separate window.";
					commandButton1.InvalidateVisual();
					commandButton2.Glyph = closeViewerIcon;
					commandButton2.ToolTip = "Close the media viewer.";
					commandButton2.InvalidateVisual();
					exitButton.Visibility = Visibility.Visible;
					break;
				case EMediaViewerUseModes.External:
					commandButton1.Glyph = dockIcon;
					commandButton1.ToolTip = "Dock the viewer back into the editor window.";
					commandButton1.InvalidateVisual();
					commandButton2.Glyph = closeViewerIcon;
					commandButton2.ToolTip = "Close the media viewer.";
					commandButton2.InvalidateVisual();
					exitButton.Visibility = Visibility.Collapsed;
					break;
				case EMediaViewerUseModes.GalleryPopup:
					commandButton1.Visibility = Visibility.Collapsed;
					commandButton1.InvalidateVisual();
					commandButton2.Glyph = closeViewerIcon;
					commandButton2.ToolTip = "Close the media viewer.";
					commandButton2.InvalidateVisual();
					exitButton.Visibility = Visibility.Collapsed;
					break;
			}
		}

		/// <summary>
		/// "Auto" becomes "0", so an auto-sized strip is shown collapsed instead. The block-out
		/// layout is then resized to match.
		/// </summary>
		public void SetTopPanelHeight(string height) {
			_TopPanelHeight = height;
			if (_TopPanelHeight == "Auto") _TopPanelHeight = "0";
			SetValue(TopPanelHeightProperty, (GridLength)gridLengthConverter.ConvertFromString(_TopPanelHeight));
			ResizeBlockOutLayout();
		}
		/// <summary>
		/// Works like SetTopPanelHeight: "Auto" becomes "0", then the block-out layout is resized.
		/// </summary>
		public void SetLeftPanelWidth(string width) {
			_LeftPanelWidth = width;
			if (_LeftPanelWidth == "Auto") _LeftPanelWidth = "0";
			SetValue(LeftPanelWidthProperty, (GridLength)gridLengthConverter.ConvertFromString(_LeftPanelWidth));
			ResizeBlockOutLayout();
		}
		/// <summary>
		/// Reads the current dependency property value back, so sizes changed by a splitter or a
		/// binding are captured, and caches it as a string.
		/// </summary>
		public string GetTopPanelHeight() {
			_TopPanelHeight = gridLengthConverter.ConvertToString(TopPanelHeight);
			return _TopPanelHeight;
		}
		public string GetLeftPanelWidth() {
			_LeftPanelWidth = gridLengthConverter.ConvertToString(LeftPanelWidth);
			return _LeftPanelWidth;
		}

		public void SetAutoCloseBtn(bool isChecked) {
			autoCloseToolsBtn.IsChecked = isChecked;
		}

		/// <summary>
		/// Returns the panel type of the sender, or Main for any sender that is not a
		/// ZoomAndPanControl.
		/// </summary>
		private ZoomAndPanControl.ViewerPanelType ContentType(object sender) {
			ZoomAndPanControl.ViewerPanelType returnType = ZoomAndPanControl.ViewerPanelType.Main;
			if (sender is ZoomAndPanControl) {
				returnType = (sender as ZoomAndPanControl).ViewerType;
			}
			return returnType;
		}

		/// <summary>
		/// Takes keyboard focus on load so key commands reach the viewer without a click first.
		/// </summary>
		private void ClzImgViewer_Loaded(object sender, RoutedEventArgs e) {
			Focusable = true;
			Focus();
		}


		/// <summary>
		/// All three panels get the main panel's viewport as their full viewport. The toolbox width
		/// is then capped at the maximum for its current state, and the width animation is
		/// restarted. Example: with a 1000 px viewport and the strip Open, the width is capped at
		/// 217, the image area becomes 783 and DoToolboxMove animates to the same 783 after 100 ms.
		/// </summary>
		private void MainzoomAndPanControl_SizeChanged(object sender, SizeChangedEventArgs e) {
			if (leftzoomAndPanControl != null) {
				leftzoomAndPanControl.FullViewportHeight = mainzoomAndPanControl.ViewportHeight;
				leftzoomAndPanControl.FullViewportWidth = mainzoomAndPanControl.ViewportWidth;
			}
			if (topzoomAndPanControl != null) {
				topzoomAndPanControl.FullViewportHeight = mainzoomAndPanControl.ViewportHeight;
				topzoomAndPanControl.FullViewportWidth = mainzoomAndPanControl.ViewportWidth;
			}

			mainzoomAndPanControl.FullViewportHeight = mainzoomAndPanControl.ViewportHeight;
			mainzoomAndPanControl.FullViewportWidth = mainzoomAndPanControl.ViewportWidth;
			// adjust the toolbox widths to match any new layout
			if (currentToolboxPosition == ToolboxPosition.Open) {
				if (currentToolboxWidth > RIGHT_TOOLBOX_COLUMN_WIDTH + 40) {
					currentToolboxWidth = RIGHT_TOOLBOX_COLUMN_WIDTH + 40;
				}
			} else if (currentToolboxPosition == ToolboxPosition.Partial) {
				if (currentToolboxWidth > LEFT_TOOLBOX_COLUMN_WIDTH) {
					currentToolboxWidth = LEFT_TOOLBOX_COLUMN_WIDTH;
				}
			}
			else {currentToolboxWidth = 0;}

			imageDisplayArea.Width = mainzoomAndPanControl.ViewportWidth - currentToolboxWidth;

			DoToolboxMove(currentToolboxPosition, 100);
		}
		// keep underlying panel the same size as the outer panel for row guide
		private void ResizeBlockOutLayout() {
			blockOutLayout.Width = leftLayout.ColumnDefinitions[0].Width.Value;
			blockOutLayout.Height = topLayout.RowDefinitions[0].Height.Value;
			rowguiderowdef.MinHeight = blockOutLayout.Height + topSplitter.Height;
		}

		private void Topscroller_SizeChanged(object sender, SizeChangedEventArgs e) {
			ResizeBlockOutLayout();
		}

		private void Leftscroller_SizeChanged(object sender, SizeChangedEventArgs e) {
			ResizeBlockOutLayout();
		}

		#endregion
		#region Image Panning and Zooming
		/// <summary>
		/// The exact type check drops events from other senders. The panel's magnifier handles the
		/// press first, and if it takes the press nothing else happens. Shift with the left or
		/// right button on the main panel starts click-zooming. A plain left press starts panning.
		/// A plain right press leaves the mode unchanged. When a mode is set, the mouse is captured
		/// so that moves outside the panel still arrive.
		/// </summary>
		private void ZoomAndPanControl_MouseDown(object sender, MouseButtonEventArgs e) {
			if (sender.GetType() != typeof(ZoomAndPanControl)) return;
			ZoomAndPanControl zoomctrl = sender as ZoomAndPanControl;

			mouseButtonDown = e.ChangedButton;
			origZoomAndPanControlViewerType = zoomctrl.ViewerType;
			if (zoomctrl.Process_MouseDown(e)) {
				e.Handled = true;
				return;
			}

			switch (zoomctrl.ViewerType) {
				case ZoomAndPanControl.ViewerPanelType.Main:
					maincontent.Focus();
					Keyboard.Focus(maincontent);
					origZoomAndPanControlMouseDownPoint = e.GetPosition(zoomctrl);
					origContentMouseDownPoint = e.GetPosition(maincontent);
					break;
				case ZoomAndPanControl.ViewerPanelType.Left:
					leftcontent.Focus();
					Keyboard.Focus(leftcontent);
					origZoomAndPanControlMouseDownPoint = e.GetPosition(zoomctrl);
					origContentMouseDownPoint = e.GetPosition(leftcontent);
					break;
				case ZoomAndPanControl.ViewerPanelType.Top:
					topcontent.Focus();
					Keyboard.Focus(topcontent);
					origZoomAndPanControlMouseDownPoint = e.GetPosition(zoomctrl);
					origContentMouseDownPoint = e.GetPosition(topcontent);
					break;
			}

			if ((Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.None &&
				(e.ChangedButton == MouseButton.Left || e.ChangedButton == MouseButton.Right) &&
				zoomctrl.ViewerType == ZoomAndPanControl.ViewerPanelType.Main) {
				mouseHandlingMode = MouseHandlingMode.Zooming;
			} else if (mouseButtonDown == MouseButton.Left) {
				mouseHandlingMode = MouseHandlingMode.Panning;
				this.Cursor = Cursors.ScrollAll;
			}

			if (mouseHandlingMode != MouseHandlingMode.None) {
				zoomctrl.CaptureMouse();
				e.Handled = true;
			}
		}

		/// <summary>
		/// Ends the gesture. A click-zoom zooms in for the left button or out for the right button,
		/// centered on the press point. A drag-zoom applies the rectangle. A pan just stops.
		/// Capture is released on the sender and also on the origin panel when the release arrives
		/// from a different panel.
		/// </summary>
		private void ZoomAndPanControl_MouseUp(object sender, MouseButtonEventArgs e) {
			ZoomAndPanControl zoomctrl = sender as ZoomAndPanControl;
			ZoomAndPanControl.ViewerPanelType finalZoomAndPanType = zoomctrl.ViewerType;
			zoomctrl.Process_MouseUp();
			this.Cursor = null;

			if (mouseHandlingMode != MouseHandlingMode.None) {
				if (mouseHandlingMode == MouseHandlingMode.Zooming) {
					if (mouseButtonDown == MouseButton.Left) {
						ZoomIn(origContentMouseDownPoint);
					} else if (mouseButtonDown == MouseButton.Right) {
						ZoomOut(origContentMouseDownPoint);
					}
				} else if (mouseHandlingMode == MouseHandlingMode.DragZooming) {
					ApplyDragZoomRect();
				}

				zoomctrl.ReleaseMouseCapture();
				if (finalZoomAndPanType != origZoomAndPanControlViewerType) {
					switch (origZoomAndPanControlViewerType) {
						case ZoomAndPanControl.ViewerPanelType.Main:
							mainzoomAndPanControl.ReleaseMouseCapture();
							break;
						case ZoomAndPanControl.ViewerPanelType.Left:
							leftzoomAndPanControl.ReleaseMouseCapture();
							break;
						case ZoomAndPanControl.ViewerPanelType.Top:
							topzoomAndPanControl.ReleaseMouseCapture();
							break;
					}
				}

				mouseHandlingMode = MouseHandlingMode.None;
				e.Handled = true;
			}
		}

		/// <summary>
		/// When the event comes from a panel whose enum value is greater than that of the origin
		/// panel, the gesture is sent back to the origin panel. The comparison uses the numeric
		/// order of ViewerPanelType.
		/// </summary>
		private void ZoomAndPanControl_MouseMove(object sender, MouseEventArgs e) {
			ZoomAndPanControl zoomctrl = sender as ZoomAndPanControl;
			if (zoomctrl.Process_MouseMove()) {
				e.Handled = true;
				return;
			}

			if (mouseHandlingMode == MouseHandlingMode.None) return;

			ZoomAndPanControl.ViewerPanelType finalZoomAndPanType = zoomctrl.ViewerType;
			if(finalZoomAndPanType > origZoomAndPanControlViewerType) {
				finalZoomAndPanType = origZoomAndPanControlViewerType;
				switch(origZoomAndPanControlViewerType) {
					case ZoomAndPanControl.ViewerPanelType.Main:
						zoomctrl = mainzoomAndPanControl;
						break;
					case ZoomAndPanControl.ViewerPanelType.Left:
						zoomctrl = leftzoomAndPanControl;
						break;
					case ZoomAndPanControl.ViewerPanelType.Top:
						zoomctrl = topzoomAndPanControl;
						break;
				}
			}
			Point curContentMousePoint;
			switch (finalZoomAndPanType) {
				default:
					curContentMousePoint = e.GetPosition(maincontent);
					break;
				case ZoomAndPanControl.ViewerPanelType.Left:
					curContentMousePoint = e.GetPosition(leftcontent);
					break;
			    case ZoomAndPanControl.ViewerPanelType.Top:
					curContentMousePoint = e.GetPosition(topcontent);
					break;
				case ZoomAndPanControl.ViewerPanelType.Main:
					curContentMousePoint = e.GetPosition(maincontent);
					break;
			}

			//  use mouseDown point and result of all rotations done by each panel
			if (mouseHandlingMode == MouseHandlingMode.Panning) {
				// The user is left-dragging the mouse.
				// Pan the viewport by the appropriate amount.
				Vector dragOffset = curContentMousePoint - origContentMouseDownPoint;

				zoomctrl.ContentOffsetX -= dragOffset.X;
				zoomctrl.ContentOffsetY -= dragOffset.Y;

				switch (finalZoomAndPanType) {
					case ZoomAndPanControl.ViewerPanelType.Main:
						leftzoomAndPanControl.ContentOffsetY -= dragOffset.Y;
						topzoomAndPanControl.ContentOffsetX -= dragOffset.X;
						break;
					case ZoomAndPanControl.ViewerPanelType.Left:
						mainzoomAndPanControl.ContentOffsetY -= dragOffset.Y;
						break;
					case ZoomAndPanControl.ViewerPanelType.Top:
						mainzoomAndPanControl.ContentOffsetX -= dragOffset.X;
						break;
				}
				e.Handled = true;
			} else if (mouseHandlingMode == MouseHandlingMode.Zooming) {

				Point curZoomAndPanControlMousePoint = e.GetPosition(zoomctrl);
				Vector dragOffset = curZoomAndPanControlMousePoint - origZoomAndPanControlMouseDownPoint;
				// Measured in screen-space control coordinates, so 10 means 10 device-independent
				// pixels whatever the zoom. Only a left-button Shift drag becomes a rectangle
				// zoom; a right-button Shift drag stays a click zoom-out.
				double dragThreshold = 10;
				if (mouseButtonDown == MouseButton.Left &&
					(Math.Abs(dragOffset.X) > dragThreshold || Math.Abs(dragOffset.Y) > dragThreshold)) {
					// When Shift + left-down zooming mode and the user drags beyond the drag threshold,
					// initiate dragzooming mode where the user can drag out a rectangle to select the area
					// to zoom in on.
					mouseHandlingMode = MouseHandlingMode.DragZooming;
					InitDragZoomRect(origContentMouseDownPoint, curContentMousePoint);
				}
				e.Handled = true;
			} else if (mouseHandlingMode == MouseHandlingMode.DragZooming) {
				// When in drag zooming mode continously update the position of the rectangle
				// that the user is dragging out.
				SetDragZoomRect(origContentMouseDownPoint, curContentMousePoint);

				e.Handled = true;
			}
		}

		private void ZoomAndPanControl_MouseWheel(object sender, MouseWheelEventArgs e) {
			// Marked handled first so the enclosing scroll viewers never scroll on their own as
			// well.
			e.Handled = true; // stop propagation
			ZoomAndPanControl zoomctrl = sender as ZoomAndPanControl;
			if (zoomctrl.Magnifier_MouseWheel(e)) { e.Handled = true; return; }
			// The magnifier gets the wheel first. With Alt held, the wheel does nothing.
			if (Keyboard.Modifiers.HasFlag(ModifierKeys.Alt)) { return; }
			if (Keyboard.Modifiers.HasFlag(ModifierKeys.Control)) {
				// A Ctrl wheel always zooms about the pointer position in main-content
				// coordinates, even when the wheel turns over the left or top panel.
				if (e.Delta > 0) {
					Point curContentMousePoint3 = e.GetPosition(maincontent);
					ZoomIn(curContentMousePoint3);
					return;
				} else if (e.Delta < 0) {
					Point curContentMousePoint3 = e.GetPosition(maincontent);
					ZoomOut(curContentMousePoint3);
					return;
				}
			} else if (Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) ) {
				// A Shift wheel scrolls sideways: a positive delta moves left and a negative delta
				// moves right. The top panel follows the main panel horizontally, and the left
				// panel scrolls alone.
				if (e.Delta > 0) {
					switch (zoomctrl.ViewerType) {
						case ZoomAndPanControl.ViewerPanelType.Main:
							zoomctrl.LineLeft();
							topzoomAndPanControl.LineLeft();
							return;
						case ZoomAndPanControl.ViewerPanelType.Left:
							zoomctrl.LineLeft();
							return;
						case ZoomAndPanControl.ViewerPanelType.Top:
							zoomctrl.LineLeft();
							mainzoomAndPanControl.LineLeft();
							return;
					}
				} else if (e.Delta < 0) {
					switch (zoomctrl.ViewerType) {
						case ZoomAndPanControl.ViewerPanelType.Main:
							zoomctrl.LineRight();
							topzoomAndPanControl.LineRight();
							return;
						case ZoomAndPanControl.ViewerPanelType.Left:
							zoomctrl.LineRight();
							return;
						case ZoomAndPanControl.ViewerPanelType.Top:
							zoomctrl.LineRight();
							mainzoomAndPanControl.LineRight();
							return;
					}
				}
			} else {
				// A plain wheel scrolls up or down. The left panel and the main panel follow each
				// other vertically, and the top panel scrolls alone.
				if (e.Delta > 0) {
					switch (zoomctrl.ViewerType) {
						case ZoomAndPanControl.ViewerPanelType.Main:
							zoomctrl.LineUp();
							leftzoomAndPanControl.LineUp();
							return;
						case ZoomAndPanControl.ViewerPanelType.Left:
							zoomctrl.LineUp();
							mainzoomAndPanControl.LineUp();
							return;
						case ZoomAndPanControl.ViewerPanelType.Top:
							zoomctrl.LineUp();
							return;
					}
				} else if (e.Delta < 0) {
					switch (zoomctrl.ViewerType) {
						case ZoomAndPanControl.ViewerPanelType.Main:
							zoomctrl.LineDown();
							leftzoomAndPanControl.LineDown();
							return;
						case ZoomAndPanControl.ViewerPanelType.Left:
							zoomctrl.LineDown();
							mainzoomAndPanControl.LineDown();
							return;
						case ZoomAndPanControl.ViewerPanelType.Top:
							zoomctrl.LineDown();
							return;
					}
				}
			}
		}

		/// <summary>
		/// The magnifier handles the double click first. Otherwise a double click in the main panel
		/// without Shift snaps all three panels to the clicked content point.
		/// </summary>
		private void ZoomAndPanControl_MouseDoubleClick(object sender, MouseButtonEventArgs e) {
			ZoomAndPanControl zoomctrl = sender as ZoomAndPanControl;
			ZoomAndPanControl.ViewerPanelType finalZoomAndPanType = zoomctrl.ViewerType;

			if (zoomctrl.Process_MouseDblClick()) {
				e.Handled = true;
				return;
			}
			if (finalZoomAndPanType == ZoomAndPanControl.ViewerPanelType.Main) {
				if ((Keyboard.Modifiers & ModifierKeys.Shift) == 0) {
					// snap back to default
					Point pt = e.GetPosition(maincontent);
					mainzoomAndPanControl.AnimatedSnapTo(pt);
					leftzoomAndPanControl.AnimatedSnapTo(pt);
					topzoomAndPanControl.AnimatedSnapTo(pt);
				}
			}
		}
		#region Zoom in/out
		/// <summary>
		/// The step is 0.05 above a scale of 0.75 and 0.01 at or below it. For example, 0.8 goes to
		/// 0.75, and the next call steps 0.75 to 0.74. The setter clamps to MinScale. When the main
		/// panel has an offset, it zooms about the point first and the side panels reuse its
		/// resulting offset. With no offset, all three zoom toward the origin.
		/// </summary>
		private void ZoomOut(Point contentZoomCenter) {
			if (ZoomProcessInProgress) { return; }
			ZoomProcessInProgress = true;

			Point pt = new Point(0, 0);
			if (_CurrentScale > 0.75) {
				ScaleDelta = 0.05;
			} else {
				ScaleDelta = 0.01;
			}
			try {
				// Sets the field first so the setter sees no change and only clamps and notifies.
				// The ZoomAboutPoint and ZoomTo calls below do the actual zoom.
				_CurrentScale -= ScaleDelta;
				CurrentScale = _CurrentScale;
				if (Math.Abs(mainzoomAndPanControl.ContentOffsetX) > 0.00001
					|| Math.Abs(mainzoomAndPanControl.ContentOffsetY) > 0.00001) {
					mainzoomAndPanControl.ZoomAboutPoint(_CurrentScale, contentZoomCenter, pt);
					pt = new Point(mainzoomAndPanControl.ContentOffsetX, mainzoomAndPanControl.ContentOffsetY);
					leftzoomAndPanControl.ZoomAboutPoint(_CurrentScale, contentZoomCenter, pt);
					topzoomAndPanControl.ZoomAboutPoint(_CurrentScale, contentZoomCenter, pt);
				} else {
					mainzoomAndPanControl.ZoomTo(_CurrentScale, pt);
					leftzoomAndPanControl.ZoomTo(_CurrentScale, pt);
					topzoomAndPanControl.ZoomTo(_CurrentScale, pt);
				}

			} catch (Exception) {
				throw;
			}
			ZoomProcessInProgress = false;
			return;
		}

		/// <summary>
		/// Uses the same step rule as ZoomOut but always zooms about the point. For example, 0.74
		/// goes to 0.75, then 0.76, and then 0.81, because 0.76 is above 0.75. The main panel zooms
		/// first so that its resulting offset can be passed to the left and top panels.
		/// </summary>
		private void ZoomIn(Point contentZoomCenter) {
			if (ZoomProcessInProgress) { return; }
			ZoomProcessInProgress = true;

			Point pt = new Point(0, 0);
			if (_CurrentScale > 0.75) {
				ScaleDelta = 0.05;
			} else {
				ScaleDelta = 0.01;
			}

			try {
				_CurrentScale += ScaleDelta;
				CurrentScale = _CurrentScale;
				mainzoomAndPanControl.ZoomAboutPoint(_CurrentScale, contentZoomCenter, pt);
				pt = new Point(mainzoomAndPanControl.ContentOffsetX, mainzoomAndPanControl.ContentOffsetY);
				leftzoomAndPanControl.ZoomAboutPoint(_CurrentScale, contentZoomCenter, pt);
				topzoomAndPanControl.ZoomAboutPoint(_CurrentScale, contentZoomCenter, pt);
			} catch (Exception) {
				throw;
			}
			ZoomProcessInProgress = false;
		}

		#region dragzoom

		/// <summary>
		/// Draws the rectangle before making the canvas visible, so the rectangle never shows at a
		/// stale position. Opacity is set back to 0.5 because the earlier fade-out left it at 0.
		/// </summary>
		private void InitDragZoomRect(Point pt1, Point pt2) {
			SetDragZoomRect(pt1, pt2);
			maindragZoomCanvas.Visibility = Visibility.Visible;
			maindragZoomBorder.Opacity = 0.5;
		}

		/// <summary>
		/// Builds the rectangle from two corner points whatever the drag direction. For example, a
		/// press at (100,50) and a pointer at (40,80) give x 40, width 60, y 50 and height 30.
		/// </summary>
		private void SetDragZoomRect(Point pt1, Point pt2) {
			double x, y, width, height;

			if (pt2.X < pt1.X) {
				x = pt2.X;
				width = pt1.X - pt2.X;
			} else {
				x = pt1.X; width = pt2.X - pt1.X;
			}

			if (pt2.Y < pt1.Y) {
				y = pt2.Y; height = pt1.Y - pt2.Y;
			} else { y = pt1.Y; height = pt2.Y - pt1.Y; }
			Canvas.SetLeft(maindragZoomBorder, x);
			Canvas.SetTop(maindragZoomBorder, y);
			maindragZoomBorder.Width = width;
			maindragZoomBorder.Height = height;
		}

		/// <summary>
		/// The rectangle is read back from the canvas, which uses main-content coordinates, and the
		/// same rectangle is applied to all three panels. The scale is then copied into
		/// CurrentScale for the bindings.
		/// </summary>
		private void ApplyDragZoomRect() {
			// Retrieve the rectangle that the user draggged out and zoom in on it.
			double x = Canvas.GetLeft(maindragZoomBorder);
			double y = Canvas.GetTop(maindragZoomBorder);
			double width = maindragZoomBorder.Width;
			double height = maindragZoomBorder.Height;
			mainzoomAndPanControl.AnimatedZoomTo(new Rect(x, y, width, height));
			leftzoomAndPanControl.AnimatedZoomTo(new Rect(x, y, width, height));
			topzoomAndPanControl.AnimatedZoomTo(new Rect(x, y, width, height));
			_CurrentScale = mainzoomAndPanControl.ContentScale;
			CurrentScale = _CurrentScale;
			FadeOutDragZoomRect();
		}

		/// <summary>
		/// Fades the rectangle out, then collapses the canvas in the completion callback so the
		/// canvas stops taking space and input.
		/// </summary>
		private void FadeOutDragZoomRect() {
			AnimationHelper.StartAnimation(maindragZoomBorder, OpacityProperty, 0.0, 0.1, delegate {
				maindragZoomCanvas.Visibility = Visibility.Collapsed;
			});
		}
		#endregion
		#endregion
		#endregion
		#region Image Display functions

		/// <summary>
		/// Sizes each content grid to the bitmap's Width and Height, which are in
		/// device-independent units and not pixels. Every panel takes the main panel's viewport as
		/// its full viewport before it recalculates its content viewport.
		/// </summary>
		private void Reset_Layout(BitmapSource bitmapSource) {
			mainContentGrid.Width = bitmapSource.Width;
			mainContentGrid.Height = bitmapSource.Height;
			leftContentGrid.Width = bitmapSource.Width;
			leftContentGrid.Height = bitmapSource.Height;
			topContentGrid.Width = bitmapSource.Width;
			topContentGrid.Height = bitmapSource.Height;
			mainzoomAndPanControl.FullViewportHeight = mainzoomAndPanControl.ViewportHeight;
			mainzoomAndPanControl.FullViewportWidth = mainzoomAndPanControl.ViewportWidth;
			mainzoomAndPanControl.UpdateContentViewportSize();
			leftzoomAndPanControl.FullViewportHeight = mainzoomAndPanControl.ViewportHeight;
			leftzoomAndPanControl.FullViewportWidth = mainzoomAndPanControl.ViewportWidth;
			leftzoomAndPanControl.UpdateContentViewportSize();
			topzoomAndPanControl.FullViewportHeight = mainzoomAndPanControl.ViewportHeight;
			topzoomAndPanControl.FullViewportWidth = mainzoomAndPanControl.ViewportWidth;
			topzoomAndPanControl.UpdateContentViewportSize();
		}

		private bool IsToolboxOpen() {
			return false;
		}

		/// <summary>
		/// Removes any margin animation from the panels, so their margin goes back to its local
		/// value.
		/// </summary>
		private void PrepareToClose() {
			controlPanels.BeginAnimation(FrameworkElement.MarginProperty, null);
		}

		/// <summary>
		/// Stops any running opacity animation before starting the new one, so only one fade runs
		/// at a time. A fade to full opacity takes 200 ms and any other fade takes 300 ms. HoldEnd
		/// keeps the final value, and the completion handler then writes it as the local value.
		/// </summary>
		private void DoOpacityChange(double newOpacity, int delayMS) {
			controlPanels.BeginAnimation(FrameworkElement.OpacityProperty, null);
			opacityAnimation = new DoubleAnimation {
				To = newOpacity
			};
			if (delayMS > 0) {
				opacityAnimation.BeginTime = TimeSpan.FromMilliseconds(delayMS);
			}
			int duration = SLOWER_DURATION_MS;
			if (newOpacity == 1) {
				duration = FAST_DURATION_MS;
			}
			opacityAnimation.Duration = new Duration(TimeSpan.FromMilliseconds(duration));
			opacityAnimation.FillBehavior = FillBehavior.HoldEnd;
			opacityAnimation.Completed += OpacityChangeCompleted;
			currentToolboxOpacity = newOpacity;

			controlPanels.BeginAnimation(FrameworkElement.OpacityProperty, opacityAnimation);
		}

		private void OpacityChangeCompleted(object sender, EventArgs e) {
			controlPanels.Opacity = currentToolboxOpacity;
		}

		/// <summary>
		/// Works out the target image width for the new state, then animates to it. Example with a
		/// 1000 px viewport: Closed gives 1000, Partial gives 960 and Open gives 783. An infinite
		/// viewport width, as before layout has run, cancels the move without changing the state.
		/// The state is recorded when the animation starts and not when it ends, so handlers that
		/// run during the animation see the target state.
		/// </summary>
		private void DoToolboxMove(ToolboxPosition newPosition, int delayMS) {
			if (toolboxSizeAnimationInProgress) {
				toolboxSizeAnimationInProgress = false;
			}

			imageDisplayArea.BeginAnimation(FrameworkElement.WidthProperty, null);
			double finalWidth = 0;
			switch (newPosition) {
				case ToolboxPosition.Closed:
					finalWidth = mainzoomAndPanControl.ViewportWidth;
					break;
				case ToolboxPosition.Partial:
					finalWidth = mainzoomAndPanControl.ViewportWidth - LEFT_TOOLBOX_COLUMN_WIDTH;
					break;
				case ToolboxPosition.Open:
					finalWidth = mainzoomAndPanControl.ViewportWidth - (RIGHT_TOOLBOX_COLUMN_WIDTH + 40);
					break;
				default:
					finalWidth = mainzoomAndPanControl.ViewportWidth;
					break;
			}
			// An infinite viewport width cancels the move here, before the state or any animation
			// changes.
			if (Double.IsInfinity(finalWidth)) { return; }
			currentToolboxPosition = newPosition;
			// Create a animation to change the final value of Width.
			displayAreaWidthAnimation = new DoubleAnimation {
				To = finalWidth
			};
			if (delayMS > 0) {
				displayAreaWidthAnimation.BeginTime = TimeSpan.FromMilliseconds(delayMS);
			}
			displayAreaWidthAnimation.Duration = new Duration(TimeSpan.FromMilliseconds(FAST_DURATION_MS));
			displayAreaWidthAnimation.FillBehavior = FillBehavior.HoldEnd;
			displayAreaWidthAnimation.Completed += ToolboxChangeCompleted;
			if (currentToolboxPosition == ToolboxPosition.Open) {
				openToolsButton.Glyph = closeIcon;
			}
			toolboxSizeAnimationInProgress = true;
			imageDisplayArea.BeginAnimation(FrameworkElement.WidthProperty, displayAreaWidthAnimation);
		}

		/// <summary>
		/// Removes the handler from the most recent animation only, which may not be the one that
		/// fired. If the move was still flagged as running, the width is recalculated from the
		/// present viewport. Otherwise the stored toolbox width is used. The animation is removed
		/// only when the pointer is outside the viewer; while the pointer is inside, HoldEnd keeps
		/// holding the animated width. A Closed strip is hidden and faded to 0.6.
		/// </summary>
		private void ToolboxChangeCompleted(object sender, EventArgs e) {
			if (displayAreaWidthAnimation != null) {
				displayAreaWidthAnimation.Completed -= ToolboxChangeCompleted;
			}
			double finalWidth;
			if (toolboxSizeAnimationInProgress) {
				switch (currentToolboxPosition) {
					case ToolboxPosition.Closed:
						finalWidth = mainzoomAndPanControl.ViewportWidth;
						break;
					case ToolboxPosition.Partial:
						finalWidth = mainzoomAndPanControl.ViewportWidth - LEFT_TOOLBOX_COLUMN_WIDTH;
						break;
					case ToolboxPosition.Open:
						finalWidth = mainzoomAndPanControl.ViewportWidth - (RIGHT_TOOLBOX_COLUMN_WIDTH + 40);
						controlPanelsBorder.Visibility = Visibility.Visible;
						controlPanels.Visibility = Visibility.Visible;
						break;
					default:
						finalWidth = mainzoomAndPanControl.ViewportWidth;
						break;
				}
			} else { finalWidth = mainzoomAndPanControl.ViewportWidth - currentToolboxWidth; }
			if (Double.IsInfinity(finalWidth)) { return; }
			imageDisplayArea.Width = finalWidth;
			currentToolboxWidth = mainzoomAndPanControl.ViewportWidth - imageDisplayArea.Width;
			toolboxSizeAnimationInProgress = false;
			if (!rootViewerLayout.IsMouseOver) {
				imageDisplayArea.BeginAnimation(FrameworkElement.WidthProperty, null);  // remove any animation that is
																						// assigned on the width
			}
			if (currentToolboxPosition == ToolboxPosition.Closed) {
				controlPanels.Visibility = Visibility.Hidden;
				controlPanelsBorder.Visibility = Visibility.Hidden;
				DoOpacityChange(TRANSPARENT_OPACITY, 0);
			}
			if (currentToolboxPosition != ToolboxPosition.Open) {
				openToolsButton.Glyph = openIcon;
			}
		}

		/// <summary>
		/// Waits 600 ms instead of 200 ms while the strip is still sliding, so the fade-in does not
		/// run against the move.
		/// </summary>
		private void ControlPanels_MouseEnter(object sender, MouseEventArgs e) {
			if (toolboxSizeAnimationInProgress) {
				DoOpacityChange(1.0, SLOWER_DURATION_MS * 2);
			}else {
				DoOpacityChange(1.0, SHORT_DELAY_MS);
			}
		}

		/// <summary>
		/// Acts only when the pointer has moved from the panels back onto the image, while it is
		/// still inside the viewer. If the auto-close toggle is checked and the strip is Open, the
		/// strip drops to Partial after 300 ms and fades.
		/// </summary>
		private void ControlPanels_MouseLeave(object sender, MouseEventArgs e) {
			if (rootViewerLayout.IsMouseOver == true) {
				if (currentToolboxPosition == ToolboxPosition.Partial) {
					DoOpacityChange(TRANSPARENT_OPACITY, SHORT_DELAY_MS);
				}

				// if sticky toggle is set, keep the toolbox open, but fade
				// otherwise, partially close the toolbox
				if (autoCloseToolsBtn.IsChecked.HasValue) {
					if ((autoCloseToolsBtn.IsChecked.Value == true) &&
					(currentToolboxPosition == ToolboxPosition.Open)) {
						// partially close the toolbox
						DoToolboxMove(ToolboxPosition.Partial, SLOWER_DURATION_MS);
						DoOpacityChange(TRANSPARENT_OPACITY, SHORT_DELAY_MS);
					}
				}
			}
		}

		/// <summary>
		/// If a delayed close is still running, it is reversed: to Open when more than the 40 px
		/// narrow column is showing, otherwise to Partial. Any other running move is left to
		/// finish. An idle Closed strip slides to Partial after 300 ms.
		/// </summary>
		private void RootViewerLayout_MouseEnter(object sender, MouseEventArgs e) {
			controlPanelsBorder.Visibility = Visibility.Visible;
			controlPanels.Visibility = Visibility.Visible;
			mouseIsOverControl = true;
			if ((toolboxSizeAnimationInProgress == true)
				&& (currentToolboxPosition == ToolboxPosition.Closed)) {
				// if the toolbox is in the process of closing delayed,
				//  change the state based on toolbox width
				if (currentToolboxWidth > LEFT_TOOLBOX_COLUMN_WIDTH) {
					DoToolboxMove(ToolboxPosition.Open, 0);
					return;
				}else {
					DoToolboxMove(ToolboxPosition.Partial, 0);
				}
			} else if (toolboxSizeAnimationInProgress == true) {
				// allow anima on to finish 
				return;
			}

			if (currentToolboxPosition == ToolboxPosition.Closed) {
				DoToolboxMove(ToolboxPosition.Partial, SLOWER_DURATION_MS);
			}
		}

		/// <summary>
		/// Closes the strip after 800 ms when auto-close is checked or the strip is only Partial.
		/// The settings string is then compared with the last one sent, and the owner, file path
		/// and settings go out as a MediaSettingsChangeMessage only when they differ.
		/// </summary>
		private void RootViewerLayout_MouseLeave(object sender, MouseEventArgs e) {
			mouseIsOverControl = false;
			// Check for Preference Auto Close Setting
			if ((autoCloseToolsBtn.IsChecked.Value == true) ||
				(currentToolboxPosition == ToolboxPosition.Partial)) {
				DoToolboxMove(ToolboxPosition.Closed, LONG_DELAY_MS);
			}

			string settings = SaveViewerSettings();
			if (_ViewSettings != settings) {
				_ViewSettings = settings;

				MediaSettingsChangeMessage msg = new MediaSettingsChangeMessage {
					OwnerType = _OwnerType,
					filename = _FilePath,
					viewsettings = _ViewSettings
				};
					Messenger.Default.Send(msg);
			}
		}

		#endregion
		#region Image and View Manipulation

		/// <summary>
		/// Brings an angle into the range 0 to 359 by whole turns. For example, -90 becomes 270 and
		/// 450 becomes 90.
		/// </summary>
		private int ClampAngle360(int angle) {
			if (angle < 0) {
				while (angle < 0) { angle += 360; }
			}else if (angle >= 360) {
				while (angle >= 360) { angle -= 360; }
			}
			return angle;
		}

		/// <summary>
		/// Maps 0, 90, 180 and 270 to Rotation values. Any other angle gives Rotate0.
		/// </summary>
		private WPF.Imaging.Rotation SelectRotation(int angle) {
			WPF.Imaging.Rotation result = WPF.Imaging.Rotation.Rotate0;
			switch (angle) {
				case 0:
					result = WPF.Imaging.Rotation.Rotate0;
					break;
				case 90:
					result = WPF.Imaging.Rotation.Rotate90;
					break;
				case 180:
					result = WPF.Imaging.Rotation.Rotate180;
					break;
				case 270:
					result = WPF.Imaging.Rotation.Rotate270;
					break;
			}

			return result;
		}

		private void ShowRowGuideBtn_Click(object sender, RoutedEventArgs e) {
			if (showRowGuideBtn.IsChecked.Value) {
				rowGuide.Visibility = Visibility.Visible;
			}else {
				rowGuide.Visibility = Visibility.Hidden;
			}
		}
		#region Menu Commands
		/// <summary>
		/// Zooms about the main panel's current zoom focus rather than a mouse point.
		/// </summary>
		public void DoZoomIn() {
			ZoomIn(new Point(mainzoomAndPanControl.ContentZoomFocusX, mainzoomAndPanControl.ContentZoomFocusY));
		}

		public void DoZoomOut() {
			ZoomOut(new Point(mainzoomAndPanControl.ContentZoomFocusX, mainzoomAndPanControl.ContentZoomFocusY));
		}

		/// <summary>
		/// Fill and Fit each pass the source size in device-independent units to each panel's own
		/// scaling routine. Neither does anything when no image is loaded.
		/// </summary>
		public void DoImageFill() {
			if (mainimage.Source != null) {
				mainzoomAndPanControl.ScaleToFill(mainimage.Source.Width, mainimage.Source.Height);
				leftzoomAndPanControl.ScaleToFill(mainimage.Source.Width, mainimage.Source.Height);
				topzoomAndPanControl.ScaleToFill(mainimage.Source.Width, mainimage.Source.Height);
			}
		}

		public void DoImageFit() {
			if (mainimage.Source != null) {
				mainzoomAndPanControl.ScaleToFit(mainimage.Source.Width, mainimage.Source.Height);
				leftzoomAndPanControl.ScaleToFit(mainimage.Source.Width, mainimage.Source.Height);
				topzoomAndPanControl.ScaleToFit(mainimage.Source.Width, mainimage.Source.Height);
			}
		}

		/// <summary>
		/// Animates all three panels to a scale of 1 on their own. CurrentScale follows through the
		/// main panel's scale-changed event.
		/// </summary>
		public void DoOneHundredPercent() {
			mainzoomAndPanControl.AnimatedZoomTo(1);
			leftzoomAndPanControl.AnimatedZoomTo(1);
			topzoomAndPanControl.AnimatedZoomTo(1);
		}

		/// <summary>
		/// Loads and display a single image specified by the given path
		/// </summary>
		/// <param name="filePath">File path to the image</param>
		/// <param name="fitEntireImage">Flag if true at load the scaling of the displayed image with be set to fit the entire
		/// image.  Default is 100%, which will load the entire width (or height if the image is 
		/// vertical) </param>
		///<param name="viewSettings">String containing serialized image settings</param>
		public void DisplayFile(string filePath, bool fitEntireImage = false, string viewSettings = "") {
			try {
				// The same path only stores the new settings string and skips the reload. Because
				// _FilePath is set only at the end of a successful load, a failed load is tried
				// again on the next call.
				if (_FilePath == filePath) {
					_ViewSettings = viewSettings;
					return;
				}
				Log($"Load: Reinitializing", ELogPriority.Information);
				// Turns the 96 DPI base into the device DPI using the composition scale. For
				// example, 150% scaling gives 144. Before the control is in a visual tree, the
				// value stays at 96.
				PresentationSource source = PresentationSource.FromVisual(this);
				double ScreenDpiX = 96;
				double ScreenDpiY = 96;

				if (source != null) {
					ScreenDpiX = 96 * source.CompositionTarget.TransformToDevice.M11;
					ScreenDpiY = 96 * source.CompositionTarget.TransformToDevice.M22;
				}
				// ********************************************************************
				//   Process image size, dpi, etc to filter out large images
				//   max needs to target 5 screens widthe - e.g. 3840 on a 1920 wide display
				//  The digital display DPI is based on the zoom on that display so it is
				//  factored out of the initial concept of DPI to publish
				// ********************************************************************
				int orientation = 1;
				System.Drawing.Size dims = MediaService.GetImageDimensions(filePath, out double imgW, out double imgH, out int imgPxDepth,
						out bool isMultiplanar, out string errormsg, out orientation, MediaService.Get_DialogService());
				// Uncompressed size in MB. For example, 6000 × 4000 pixels at 24 bits per pixel is
				// 6000*4000*3/1048576, about 68.7 MB. A zero result, from zero dimensions or
				// depth, stops the load with a message.
				double imgSize = (double)dims.Width * (double)dims.Height * imgPxDepth / 8 / 1024 / 1024;
				if (imgSize == 0) {
					MessageBox.Show($"The media file can not be displayed." + Environment.NewLine + errormsg);
					return;
				}
				double scrnW = dims.Width / imgW * ScreenDpiX;
				double scrnH = dims.Height / imgH * ScreenDpiY;
				double size = scrnW * scrnH * imgPxDepth / 8 / 1024 / 1024;
				// All three limits scale with imgW: OneInchInPixels is 10 times imgW, the minimum
				// is 2 times imgW and the maximum is 60 times imgW.
				double OneInchInPixels = 10 * imgW;
				double maxMinResolution = 2 * imgW; // can not get below single inch on the highest dpi displayed  
				double maxMaxResolution = OneInchInPixels * 6;

				Log($"Original Size: {dims.Width} x {dims.Height} @ {imgW}   {imgPxDepth} bits/pixel  size: {imgSize} MB", ELogPriority.Information);
				Log($"Screen Size: {scrnW} x {scrnH} @ {ScreenDpiX}  size: {size} MB", ELogPriority.Information);
				// do preliminary scale for large images >50MB
				double Scaledimagepixelratio = (double)3;
				// Starting decode reduction is width divided by 30 times imgW. Over 50 MB, the
				// larger of that and size/50 is used. Example with a width of 6000, imgW 300 and
				// 68.7 MB: the start is 6000/9000 = 0.67, the alternative is 1.37, so 1.37 wins
				// and the decode width is about 4369.
				double maxreductionFactor = dims.Width / (OneInchInPixels * Scaledimagepixelratio);

				if (imgSize > 50) {
					double alternatereductionFactor = imgSize / 50;
					if (alternatereductionFactor > maxreductionFactor) {
						Log($"Reduction calc: Orig Target {maxreductionFactor.ToString()}  Alternate {alternatereductionFactor} ", ELogPriority.Information);
						maxreductionFactor = alternatereductionFactor;
					}
				}
				Log($"Reduction calc: Target {(OneInchInPixels * Scaledimagepixelratio).ToString()}   {maxreductionFactor} ", ELogPriority.Information);
				origBitmap = new BitmapImage();
				TransformedBitmap flippedBitmap = null;
				if (!string.IsNullOrEmpty(filePath)) {
					// Multiplanar files are decoded by MediaService at the reduced size, which is
					// never upscaled because the factor is at least 1. The result is re-encoded as
					// a WMP (JPEG XR) image in memory, and the BitmapImage is loaded from a copy
					// of those bytes. No orientation rotation or flip is applied on this path.
					if (isMultiplanar == true) {
						Log("FenvalixImageViewer: Alt Processing of bitmap was required.", filePath, ELogPriority.Information);
						BitmapSource bmpSrc;
						if (maxreductionFactor < 1) { maxreductionFactor = 1; }
						bmpSrc = MediaService.GetBitmapSourceFromFile(filePath, new System.Drawing.Size((int)(dims.Width / maxreductionFactor),
																															(int)(dims.Height / maxreductionFactor)));
						// for alternate rendering
						var encoder1 = new WmpBitmapEncoder();
						MemoryStream stream = new MemoryStream();
						encoder1.Frames.Add(BitmapFrame.Create(bmpSrc));
						encoder1.Save(stream);
						stream.Position = 0;
						origBitmap.BeginInit();
						origBitmap.StreamSource = new MemoryStream(stream.ToArray());
						origBitmap.EndInit();
					} else {
						origBitmap.BeginInit();
						origBitmap.UriSource = new Uri(filePath, UriKind.RelativeOrAbsolute);
						// Only the longer side is given a decode size, so WPF keeps the aspect
						// ratio. A factor below 1 decodes at full size.
						if (maxreductionFactor >= 1) {
							// tif files can have a width x height of 10000 B)
							if (dims.Width > dims.Height) {
								origBitmap.DecodePixelWidth = (int)(dims.Width / maxreductionFactor);
							} else {
								origBitmap.DecodePixelHeight = (int)(dims.Height / maxreductionFactor);
							}
						}
						// IgnoreImageCache stops WPF reusing an earlier decode of the same URI.
						// OnLoad decodes everything at EndInit, so the file is not held open
						// afterward.
						origBitmap.CreateOptions = BitmapCreateOptions.IgnoreImageCache;
						origBitmap.CacheOption = BitmapCacheOption.OnLoad;
						// IOrientation is available for images in PNG, JPG, TIFF and DNG format.
						// If the value is null, the image does not contain orientation information.
						// 1	The 0th row is at the visual top of the image, and the 0th column is the visual left-hand side.
						// 2	The 0th row is at the visual top of the image, and the 0th column is the visual right-hand side.
						// 3	The 0th row is at the visual bottom of the image, and the 0th column is the visual right-hand side.
						// 4	The 0th row is at the visual bottom of the image, and the 0th column is the visual left-hand side.
						// 5	The 0th row is the visual left-hand side of the image, and the 0th column is the visual top.
						// 6	The 0th row is the visual right-hand side of the image, and the 0th column is the visual top.
						// 7	The 0th row is the visual right-hand side of the image, and the 0th column is the visual bottom.
						// 8	The 0th row is the visual left-hand side of the image, and the 0th column is the visual bottom

						if ((orientation == 3) || (orientation == 4)) {
							origBitmap.Rotation = WPF.Imaging.Rotation.Rotate180;
						} else if ((orientation == 6) || (orientation == 5)) {
							origBitmap.Rotation = WPF.Imaging.Rotation.Rotate90;
						} else if ((orientation == 8) || (orientation == 7)) {
							origBitmap.Rotation = WPF.Imaging.Rotation.Rotate270;
						}
						origBitmap.EndInit();
						// Codes 2, 4, 5 and 7 are mirrored, so a horizontal flip is added on top
						// of the rotated decode.
						if ((orientation == 2)||(orientation == 4)||(orientation ==5)||(orientation ==7)) {
							// Apply the horizontal flip effect.
							flippedBitmap = new TransformedBitmap();
							flippedBitmap.BeginInit();
							flippedBitmap.Source = origBitmap;
							flippedBitmap.Transform = new ScaleTransform(-1, 1);
							flippedBitmap.EndInit();
						}
					}
				}
				// The maximum value is used to control the "Zoom In" amount. A value of 1 corresponds to a maximum level
				//  theoritically showing 10 pixels per logical inch (note: WPF uses separate dimensions for inch scaling
				// vs. DPI settings of the devices. 
				//  The minimum scaling value corresponds to the ability to show an image so it is twice as small as logical inch.
				// This might need to be increase slight for very large images, but so far the viewer has been able to handle 
				//  multi-GB images that are a thousand pixels wide.
				this.SetValue(TopPanelHeightProperty, (GridLength)gridLengthConverter.ConvertFromString(_TopPanelHeight));
				this.SetValue(LeftPanelWidthProperty, (GridLength)gridLengthConverter.ConvertFromString(_LeftPanelWidth));

				double olWidth = origBitmap.PixelWidth;
				double olHeight = origBitmap.PixelHeight;
				// For orientation codes above 4, the pixel height is used as the width when
				// working out the scale limits.
				if (orientation > 4) {
					olWidth = origBitmap.PixelHeight;
					olHeight = origBitmap.PixelWidth;
				}
				// Example with imgW 300 and a width of 4369: MaxScale is 18000/4369, about 4.12,
				// and MinScale is 600/4369, about 0.14. The slider shows these as percentages,
				// from about 14 to about 412.
				MaxScale = maxMaxResolution / olWidth;
				MinScale = maxMinResolution / olWidth;
				ScaleDelta = 0.01;
				zoomSlider.BeginInit();
				zoomSlider.Minimum = MinScale * 100;
				zoomSlider.Maximum = MaxScale * 100;
				zoomSlider.EndInit();
				// The field is set directly, without updating the panels. The fit or fill call
				// below sets the real scale, and the scale-changed event copies it back.
				_CurrentScale = MinScale;
				mainzoomAndPanControl.MaxContentScale = MaxScale;
				mainzoomAndPanControl.MinContentScale = MinScale;
				leftzoomAndPanControl.MaxContentScale = MaxScale;
				leftzoomAndPanControl.MinContentScale = MinScale;
				topzoomAndPanControl.MaxContentScale = MaxScale;
				topzoomAndPanControl.MinContentScale = MinScale;
				CurrentBrightness = 0.0;
				CurrentContrast = 1.5;

				// Orientation from the file is already part of origBitmap, so coarse rotation
				// starts again at 0 for each load.
				currentOrientationAngle = 0;
				if (flippedBitmap != null) {
					Reset_Layout(flippedBitmap);
					mainimage.Source = flippedBitmap;
					leftimage.Source = flippedBitmap;
					topimage.Source = flippedBitmap;
				} else {
					Reset_Layout(origBitmap);
					mainimage.Source = origBitmap;
					leftimage.Source = origBitmap;
					topimage.Source = origBitmap;
				}
				if (fitEntireImage == true) {
					this.DoImageFit();
				} else {
					this.DoImageFill();
				}
				// Measuring with unlimited space makes each panel recalculate its desired size for
				// the new content at once, without waiting for the next layout pass.
				Size size2 = new Size(Double.PositiveInfinity, Double.PositiveInfinity);
				mainzoomAndPanControl.Measure(size2);
				leftzoomAndPanControl.Measure(size2);
				topzoomAndPanControl.Measure(size2);
				_ViewSettings = viewSettings;
				_FilePath = filePath;
				Log($"Viewer Load Completed: {filePath}",ELogPriority.Information);
			} catch (Exception ex) {
				// Catch IO Exceptions like the following:
				// Catch BadImageFormat Exceptions when a malformed or unrecognized codec is on the drive.
				// 'Unrecognized image'
				// 'Invalid header'
				// 'File header does not contain valid info'
				// 'Premature EOF'
				// 'Not a TIFF file'
				MessageBox.Show($"The media file can not be displayed." + Environment.NewLine + ex.Message);
				return;
			}
		}
		#endregion
		/// <summary>
		/// Only Standalone mode sets loadFile, leaving the caller to open a file. Internal and
		/// External send float or dock messages and switch UseMode to the other mode, so the same
		/// button toggles between them. GalleryPopup only asks the owner to hide the viewer.
		/// </summary>
		public void DoControlCommand1(out bool loadFile) {
			loadFile = false;
			switch (_UseMode) {
				case EMediaViewerUseModes.Standalone:
					loadFile = true;
					break;
				case EMediaViewerUseModes.Internal:
					Messenger.Default.Send(new ViewerActionMessage { EditorType = OwnerType, ViewerAction = EViewerActions.FloatViewer });
					UseMode = EMediaViewerUseModes.External;
					break;
				case EMediaViewerUseModes.External:
					Messenger.Default.Send(new ViewerActionMessage { EditorType = OwnerType, ViewerAction = EViewerActions.DockViewer });
					UseMode = EMediaViewerUseModes.Internal;
					break;
				case EMediaViewerUseModes.GalleryPopup:
					Messenger.Default.Send(new ViewerActionMessage { EditorType = OwnerType, ViewerAction = EViewerActions.HideViewer });
					break;
			}
		}

		/// <summary>
		/// In every mode except Standalone, this sends HideViewer to the owner. In Standalone it
		/// does nothing.
		/// </summary>
		public void DoControlCommand2() {
			switch (_UseMode) {
				case EMediaViewerUseModes.Standalone:
					break;
				case EMediaViewerUseModes.Internal:
					Messenger.Default.Send(new ViewerActionMessage { EditorType = OwnerType, ViewerAction = EViewerActions.HideViewer });
					break;
				case EMediaViewerUseModes.External:
					Messenger.Default.Send(new ViewerActionMessage { EditorType = OwnerType, ViewerAction = EViewerActions.HideViewer });
					break;
				case EMediaViewerUseModes.GalleryPopup:
				default:
					Messenger.Default.Send(new ViewerActionMessage { EditorType = OwnerType, ViewerAction = EViewerActions.HideViewer });
					break;
			}
		}


		/// <summary>
		/// Same defaults as a new load: brightness 0 and contrast 1.5.
		/// </summary>
		public void DoDefaultBrightness() {
			CurrentBrightness = 0;
			CurrentContrast = 1.5;
		}

		/// <summary>
		/// Clears both the coarse 90-degree rotation and the fine rotation angle, and shows
		/// origBitmap again with its layout resized to fit.
		/// </summary>
		public void DoResetRotation() {
			currentOrientationAngle = 0;
			Reset_Layout(origBitmap);
			mainimage.Source = origBitmap;
			leftimage.Source = origBitmap;
			topimage.Source = origBitmap;
			mainzoomAndPanControl.ContentOrientation = WPF.Imaging.Rotation.Rotate0;
			leftzoomAndPanControl.ContentOrientation = WPF.Imaging.Rotation.Rotate0;
			topzoomAndPanControl.ContentOrientation = WPF.Imaging.Rotation.Rotate0;
			mainzoomAndPanControl.ContentRotationAngle = 0;
			leftzoomAndPanControl.ContentRotationAngle = 0;
			topzoomAndPanControl.ContentRotationAngle = 0;
		}

		/// <summary>
		/// An Open strip drops to Partial with a fade when the pointer is over the viewer, or
		/// closes completely when it is not. Any other state opens the strip fully.
		/// </summary>
		public void DoToggleToolbox() {
			if (currentToolboxPosition == ToolboxPosition.Open) {
				if (mouseIsOverControl == true) {
					DoToolboxMove(ToolboxPosition.Partial, 0);
					DoOpacityChange(TRANSPARENT_OPACITY, SHORT_DELAY_MS);
				}else {
					DoToolboxMove(ToolboxPosition.Closed, 0);
				}
			}else {
				DoToolboxMove(ToolboxPosition.Open, 0);
				DoOpacityChange(1.0, SHORT_DELAY_MS);
			}
		}

		/// <summary>
		/// Fine rotation in half-degree steps, applied the same way to all three panels.
		/// </summary>
		public void DoRotateLeft() {
			mainzoomAndPanControl.ContentRotationAngle = mainzoomAndPanControl.ContentRotationAngle - .5;
			leftzoomAndPanControl.ContentRotationAngle = leftzoomAndPanControl.ContentRotationAngle - .5;
			topzoomAndPanControl.ContentRotationAngle = topzoomAndPanControl.ContentRotationAngle - .5;
		}

		public void DoRotateRight() {
			mainzoomAndPanControl.ContentRotationAngle = mainzoomAndPanControl.ContentRotationAngle + .5;
			leftzoomAndPanControl.ContentRotationAngle = leftzoomAndPanControl.ContentRotationAngle + .5;
			topzoomAndPanControl.ContentRotationAngle = topzoomAndPanControl.ContentRotationAngle + .5;
		}

		/// <summary>
		/// The angle decreases by 90 and is clamped, so 0 becomes 270. A new TransformedBitmap
		/// applies that absolute angle to origBitmap, and the layout is reset because a quarter
		/// turn swaps width and height.
		/// </summary>
		public void DoRotateLeft90() {
			currentOrientationAngle -= 90;
			currentOrientationAngle = ClampAngle360(currentOrientationAngle);
			rotatedBitmap = new TransformedBitmap();
			rotatedBitmap.BeginInit();
			rotatedBitmap.Source = origBitmap;
			RotateTransform trans = new RotateTransform(currentOrientationAngle);
			rotatedBitmap.Transform = trans;
			rotatedBitmap.EndInit();
			Reset_Layout(rotatedBitmap);
			mainimage.Source = rotatedBitmap;
			leftimage.Source = rotatedBitmap;
			topimage.Source = rotatedBitmap;
			mainzoomAndPanControl.ContentOrientation = SelectRotation(currentOrientationAngle);
			leftzoomAndPanControl.ContentOrientation = SelectRotation(currentOrientationAngle);
			topzoomAndPanControl.ContentOrientation = SelectRotation(currentOrientationAngle);

		}
		/// <summary>
		/// Same as DoRotateLeft90 with +90, so 270 becomes 0.
		/// </summary>
		public void DoRotateRight90() {
			currentOrientationAngle += 90;
			currentOrientationAngle = ClampAngle360(currentOrientationAngle);
			rotatedBitmap = new TransformedBitmap();
			rotatedBitmap.BeginInit();
			rotatedBitmap.Source = origBitmap;
			RotateTransform trans = new RotateTransform(currentOrientationAngle);
			rotatedBitmap.Transform = trans;
			rotatedBitmap.EndInit();
			Reset_Layout(rotatedBitmap);
			mainimage.Source = rotatedBitmap;
			leftimage.Source = rotatedBitmap;
			topimage.Source = rotatedBitmap;
			mainzoomAndPanControl.ContentOrientation = SelectRotation(currentOrientationAngle);
			leftzoomAndPanControl.ContentOrientation = SelectRotation(currentOrientationAngle);
			topzoomAndPanControl.ContentOrientation = SelectRotation(currentOrientationAngle);
		}

		/// <summary>
		/// Vertical steps move the main and left panels together, and horizontal steps below move
		/// the main and top panels.
		/// </summary>
		public void DoNavUp() {
			mainzoomAndPanControl.LineUp();
			leftzoomAndPanControl.LineUp();
		}

		public void DoNavDown() {
			mainzoomAndPanControl.LineDown();
			leftzoomAndPanControl.LineDown();
		}

		public void DoNavLeft() {
			mainzoomAndPanControl.LineLeft();
			topzoomAndPanControl.LineLeft();
		}

		public void DoNavRight() {
			mainzoomAndPanControl.LineRight();
			topzoomAndPanControl.LineRight();
		}

		/// <summary>
		/// Turns off the first active magnifier found, in the order main, top, left. A new
		/// magnifier is always started on the main panel at its zoom focus, sized to a quarter of
		/// the scroller's width and a fifth of its height.
		/// </summary>
		public void DoToggleMagnifier() {
			// both panels can be magnified, but not simulatneously
			if (mainzoomAndPanControl.MagnifierMode) {
				mainzoomAndPanControl.Deactivate_Magnifier();
			} else if (topzoomAndPanControl.MagnifierMode) {
				topzoomAndPanControl.Deactivate_Magnifier();
			} else if (leftzoomAndPanControl.MagnifierMode) {
				leftzoomAndPanControl.Deactivate_Magnifier();
			} else {
				// activate
				Size sz = new Size(mainscroller.RenderSize.Width / 4, mainscroller.RenderSize.Height / 5);
				Point pt = new Point(mainzoomAndPanControl.ViewportZoomFocusX, mainzoomAndPanControl.ViewportZoomFocusY);
				mainzoomAndPanControl.Activate_Magnifier(pt, sz);
			}
		}

		/// <summary>
		/// Resizes the magnifier by 4 on every panel, and the shrink command below uses -4. What
		/// the step means is decided inside ZoomAndPanControl.
		/// </summary>
		public void DoEnlargeMagnifier() {
			mainzoomAndPanControl.ResizeMagnifier(4);
			leftzoomAndPanControl.ResizeMagnifier(4);
			topzoomAndPanControl.ResizeMagnifier(4);
		}

		public void DoShrinkMagnifier() {
			mainzoomAndPanControl.ResizeMagnifier(-4);
			leftzoomAndPanControl.ResizeMagnifier(-4);
			topzoomAndPanControl.ResizeMagnifier(-4);
		}

		/// <summary>
		/// Changes magnification by 0.5 on every panel, and the decrease command below uses -0.5.
		/// </summary>
		public void DoIncreaseMagnification() {
			mainzoomAndPanControl.ResetMagification(.5);
			leftzoomAndPanControl.ResetMagification(.5);
			topzoomAndPanControl.ResetMagification(.5);
		}

		public void DoDecreaseMagnification() {
			mainzoomAndPanControl.ResetMagification(-.5);
			leftzoomAndPanControl.ResetMagification(-.5);
			topzoomAndPanControl.ResetMagification(-.5);
		}
		#region RowGuide Helpers
		/// <summary>
		/// Flips the toggle button so it no longer matches the current visibility, then shows or
		/// hides the guide to match the button. Each time the guide is shown, it is placed at half
		/// the scroller height.
		/// </summary>
		public void DoToggleRowGuide() {
			if (rowGuide.Visibility == Visibility.Visible) {
				if (showRowGuideBtn.IsChecked.Value) {
					showRowGuideBtn.IsChecked = !showRowGuideBtn.IsChecked;
				}
			} else {
				if (!showRowGuideBtn.IsChecked.Value) {
					showRowGuideBtn.IsChecked = !showRowGuideBtn.IsChecked;
				}
			}
			if (showRowGuideBtn.IsChecked.Value == true) {
				rowguideGrid.RowDefinitions[0].Height = new GridLength(mainscroller.ActualHeight / 2);
				rowGuide.Visibility = Visibility.Visible;
			} else {
				rowGuide.Visibility = Visibility.Hidden;
			}
		}

		/// <summary>
		/// Moves the guide down 5 px. Past the bottom, it is set to 15 px above the bottom. For
		/// example, with a 400 px scroller, 398 becomes 403, which is clamped to 385.
		/// </summary>
		public void DoRowGuideDown() {
			double ht = rowguideGrid.RowDefinitions[0].ActualHeight;
			ht = ht + 5;
			if (ht > mainscroller.ActualHeight) {
				ht = mainscroller.ActualHeight - 15;
			}
			rowguideGrid.RowDefinitions[0].Height = new GridLength(ht);
		}

		/// <summary>
		/// Moves the guide up 5 px and stops at 6 px from the top.
		/// </summary>
		public void DoRowGuideUp() {
			double ht = rowguideGrid.RowDefinitions[0].ActualHeight;
			ht = ht - 5;
			if (ht < 6) {
				ht = 6;
			}
			rowguideGrid.RowDefinitions[0].Height = new GridLength(ht);
		}
		#endregion

		/// <summary>
		/// The help window is placed 5 px to the right of the control, using its Canvas position
		/// and Width, and is owned by the viewer's window.
		/// </summary>
		public void DoKeyCommandHelp() {
			HelpTextWindow htw = new HelpTextWindow();
			htw.Left = Canvas.GetLeft(this) + this.Width + 5;
			htw.Top = Canvas.GetTop(this);
			htw.Owner = Window.GetWindow(this);
			htw.Show();
		}

		/// <summary>
		/// Gives four fields, each followed by '|', for example "0|1.5|90|-1|". Numbers use the
		/// current culture, which matches the parsing in RestoreViewerSettings.
		/// </summary>
		public string SaveViewerSettings() {
			// Brightness
			// Contrast
			// Orientation
			// Fine rotation angle
			StringBuilder sb = new StringBuilder();
			sb.Append(CurrentBrightness.ToString() + "|");
			sb.Append(CurrentContrast.ToString() + "|");
			sb.Append(currentOrientationAngle.ToString() + "|");
			sb.Append(mainzoomAndPanControl.ContentRotationAngle.ToString() + "|");

			return sb.ToString();
		}
		public void RestoreViewerSettings(string VwrSettings) {
			string[] stringBuf;
			// Empty input, or input with no '|', is replaced by the default string.
			if ((string.IsNullOrEmpty(VwrSettings)) || (!VwrSettings.Contains('|'))) {
				VwrSettings = "0|1.5|0|0|";
			}
			stringBuf = VwrSettings.Split(new char[] { '|' });
			// Defaults are applied before parsing, so any missing or unreadable field keeps its
			// default.
			this.CurrentBrightness = 0;
			this.CurrentContrast = 1.5;
			currentOrientationAngle = 0;
			mainzoomAndPanControl.ContentRotationAngle = 0;
			topzoomAndPanControl.ContentRotationAngle = 0;
			leftzoomAndPanControl.ContentRotationAngle = 0;

			// A well-formed string has a trailing '|', so it splits into five entries with an
			// empty last one. Fewer than four entries stops here.
			if (stringBuf.Length < 4) return;
			double dlbvalue;
			double dlcvalue;
			int iOrientationvalue;
			double dlotvalue;
			if (Double.TryParse(stringBuf[0], out dlbvalue)) {
				CurrentBrightness = dlbvalue;
			}
			if (Double.TryParse(stringBuf[1], out dlcvalue)) {
				// A contrast at or below 0.2 is ignored, so the default of 1.5 stays.
				if (dlcvalue > 0.2) { CurrentContrast = dlcvalue; }
			}
			if (Int32.TryParse(stringBuf[2], out iOrientationvalue)) {
				currentOrientationAngle = iOrientationvalue;
			}
			// The 90 added here is taken back by DoRotateLeft90, which also rebuilds the rotated
			// bitmap. For example, stored 180 becomes 270, and the rotate brings it back to 180.
			if (currentOrientationAngle != 0) {
				currentOrientationAngle += 90;
				DoRotateLeft90();
			}
			if (Double.TryParse(stringBuf[3], out dlotvalue)) {
				mainzoomAndPanControl.ContentRotationAngle = dlotvalue;
				topzoomAndPanControl.ContentRotationAngle = dlotvalue;
				leftzoomAndPanControl.ContentRotationAngle = dlotvalue;
			}
		}

		/// <summary>
		/// Drops the image references from the bitmap and all three panels, and detaches the scale
		/// handler. A garbage collection and finalizer wait are then forced so the decoded image
		/// memory can be reclaimed before control returns.
		/// </summary>
		public void Cleanup() {
			if (origBitmap != null) {
				origBitmap.UriSource = null;
			}
			origBitmap = null;
			if (mainimage != null) { mainimage.Source = null; }
			if (leftimage != null) { leftimage.Source = null; }
			if (topimage != null) { topimage.Source = null; }
			this.UpdateLayout();
			if (mainzoomAndPanControl != null) {
				mainzoomAndPanControl.ContentScaleChanged -= MainzoomAndPanControl_ContentScaleChanged;
			}
			System.GC.Collect();
			System.GC.WaitForPendingFinalizers();
			DBUtils.DoEvents();
		}


		#endregion
	}
}
