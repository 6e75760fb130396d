/*
 * Hosts a report preview window and supplies the value converters its bindings use. Each
 * constructor hands the report or cached report source to the view model taken from DataContext.
 * It then subscribes to busy-indicator messages and scales the window by the application zoom
 * factor. The busy handler shows or closes a wait indicator centred on this window. Closing undoes
 * the subscription, cleans up the view model and re-registers its IoC entry so that a later window
 * gets a fresh instance. The converters map row objects, enum codes and "value;unit" strings to
 * font weights, font styles and grid lengths.
 */
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Printing;
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using DevExpress.Mvvm;
using Fenvalix.AccessSupport;
using DevExpress.XtraReports.UI;
using DevExpress.XtraPrinting.Caching;

namespace Fenvalix.MainApp
{
  /// <summary>
  /// Interaction logic for ReportPreviewView.xaml
  /// </summary>
  public partial class ReportPreviewView : ThemedWindow
  {
    /// <summary>
    /// Its Status text is overwritten by each busy message aimed at child windows.
    /// </summary>
    private ClzBusyIndicatorViewModel busyIndicatorVM;

    /// <summary>
    /// Created in the constructor, used by the busy handler, and set to null on closing.
    /// </summary>
    public SplashScreenManager ClzBusyIndicatorMgr { get; set; }

    /// <summary>
    /// HostWindow is set before Initialize, so the view model already knows its window when it
    /// loads the report.
    /// </summary>
    public ReportPreviewView(XtraReport report)
    {
      this.InitializeComponent();

      ((ReportPreviewViewModel)this.DataContext).HostWindow = this;
      ((ReportPreviewViewModel)this.DataContext).Initialize(report);

      Messenger.Default.Register<BusyIndicatorStatusMessage>(this, UpdateBusyIndicatorStatus);
      busyIndicatorVM = new ClzBusyIndicatorViewModel();
      ClzBusyIndicatorMgr = SplashScreenManager.CreateWaitIndicator(busyIndicatorVM, false);

      // A ZoomScale of 1.25 enlarges the content by a quarter and turns an 800 by 600 window into
      // 1000 by 750.
      double zoom_scale = ((App)Application.Current).ZoomScale;
      (Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoom_scale, zoom_scale);
      this.Height *= zoom_scale;
      this.Width *= zoom_scale;
    }

    /// <summary>
    /// Same setup as the XtraReport constructor, but for a cached report source.
    /// </summary>
    public ReportPreviewView(CachedReportSource cachedsrc)
    {
      this.InitializeComponent();

      // When the report asks for parameters, the preview does not build the document
      // automatically.
      preview.RequestDocumentCreation = !((XtraReport)cachedsrc.Report).RequestParameters;
      ((ReportPreviewViewModel)this.DataContext).HostWindow = this;
      ((ReportPreviewViewModel)this.DataContext).Initialize(cachedsrc);

      Messenger.Default.Register<BusyIndicatorStatusMessage>(this, UpdateBusyIndicatorStatus);
      busyIndicatorVM = new ClzBusyIndicatorViewModel();
      ClzBusyIndicatorMgr = SplashScreenManager.CreateWaitIndicator(busyIndicatorVM, false);

      double zoom_scale = ((App)Application.Current).ZoomScale;
      (Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoom_scale, zoom_scale);
      this.Height *= zoom_scale;
      this.Width *= zoom_scale;
    }

    #region BusyIndication
    /// <summary>
    /// Messages for the main window are ignored here. The indicator opens only from the Closed
    /// state. A not-busy message closes it, unless it is already closing or closed.
    /// </summary>
    private void UpdateBusyIndicatorStatus(BusyIndicatorStatusMessage obj)
    {
      // only use busy indicator with child windows
      if (!obj.ForMainWindow)
      {
        // update status info
        this.busyIndicatorVM.Status = obj.Header;
        // Show or Close the Busy Indicator according to State
        if (obj.IsBusy && (this.ClzBusyIndicatorMgr.State == SplashScreenState.Closed))
        {
          // have to pass in an object that is visual
          this.ClzBusyIndicatorMgr.Show(this, System.Windows.WindowStartupLocation.CenterOwner, true, InputBlockMode.Owner);
        }
        else if (!obj.IsBusy && (this.ClzBusyIndicatorMgr.State != SplashScreenState.Closing) && (this.ClzBusyIndicatorMgr.State != SplashScreenState.Closed))
        {
          this.ClzBusyIndicatorMgr.Close();
        }
      }
    }
    #endregion

    /// <summary>
    /// Only the last selected item shows a count, so a multi-select box reads as one summary, not a
    /// joined list.
    /// </summary>
    private void combobox_CustomDisplayText(object sender, CustomDisplayTextEventArgs e)
    {
      // example for overriding default comboboxitemsource display text
      // need to specify the control name in the xaml
      // e.g. <dxe:ComboBoxEdit Name="combobox" ..Event="CustomDisplayText"
      ComboBoxEdit combobox = sender as ComboBoxEdit;
      // No selection leaves the default display text alone.
      if (combobox.EditValue == null)
        return;
      // With three items selected, the first two get empty text and the third shows "Items
      // selected: 3".
      if (((System.Collections.IList)combobox.EditValue).IndexOf(e.EditValue) == ((System.Collections.IList)combobox.EditValue).Count - 1)
      {
        e.DisplayText = "Items selected: " + ((System.Collections.IList)combobox.EditValue).Count;
        // Clearing the separator stops separators from appearing between the blanked items.
        combobox.SeparatorString = "";
      }
      else
      {
        e.DisplayText = string.Empty;
      }
      // Marks the text as handled so the custom value is used.
      e.Handled = true;
    }

    /// <summary>
    /// Clears any override cursor once the window has loaded.
    /// </summary>
    private void ThemedWindow_Loaded(object sender, RoutedEventArgs e)
    {
      Mouse.OverrideCursor = null;
      // The message is flagged for the main window, so this window's own handler ignores it.
      Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage() { IsBusy = false, Header = string.Empty, ForMainWindow = true });
    }

    /// <summary>
    /// Teardown happens in this order: stop receiving messages, drop indicator references, clean up
    /// and detach the view model, then reset its registration.
    /// </summary>
    private void ThemedWindow_Closing(object sender, CancelEventArgs e)
    {
      Messenger.Default.Unregister<BusyIndicatorStatusMessage>(this, UpdateBusyIndicatorStatus);
      this.ClzBusyIndicatorMgr = null;
      this.busyIndicatorVM = null;

      // Cleanup runs only if the view model is still attached, and it runs before DataContext is
      // cleared.
      if (this.DataContext != null)
        ((ReportPreviewViewModel)this.DataContext).Cleanup();
      this.DataContext = null;

      // reset this so it can be re-instantiated later (if required)
      SimpleIoc.Default.Unregister<ReportPreviewViewModel>();
      // Unregistering and registering again drops the old instance, so the next resolve creates a
      // new view model.
      SimpleIoc.Default.Register<ReportPreviewViewModel>();
    }
  }

  /// <summary>
  /// Turns a tree-grid row bold when it is an active-person entity or event wrapper, or an entity
  /// whose model is a principal. Every other row returns UnsetValue, which leaves the inherited
  /// weight in place.
  /// </summary>
  public class FamilyFontWeightConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      if (value == null)
        return DependencyProperty.UnsetValue;
      // The check needs the exact type, so a derived type also gets UnsetValue.
      if (value.GetType() != typeof(Fenvalix.DataService.Wrappers.TreeGridRecordVM))
        return DependencyProperty.UnsetValue;

      Fenvalix.DataService.Wrappers.TreeGridRecordVM cellvm = value as Fenvalix.DataService.Wrappers.TreeGridRecordVM;

      // set the principals and activeperson to bold
      if (cellvm.ActivePerson)
        if ((cellvm.RecType == Common.ETreeRecordType.Entity) ||
          (cellvm.RecType == Common.ETreeRecordType.EventWrapper))
          return FontWeights.Bold;
      // Entity rows expect the wrapped model to be a PeopleGridModel, reached through a cast via
      // object.
      if ((cellvm.RecType == Common.ETreeRecordType.Entity) && ((Fenvalix.DataService.PeopleGridModel)(object)((Fenvalix.DataService.Wrappers.ModelWrapper<Models.TreeGridRecord>)cellvm).Model).IsPrincipal)
        return FontWeights.Bold;

      return DependencyProperty.UnsetValue;
    }

    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotImplementedException();
    }
  }

  /// <summary>
  /// Makes rows whose HIDDEN flag is set italic, choosing the cast by the runtime type's simple
  /// name.
  /// </summary>
  public class FontStyleConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      if (value == null)
        return DependencyProperty.UnsetValue;

      Type t = value.GetType();
      bool isHidden = false;
      // A type name not listed keeps isHidden false and so returns UnsetValue.
      switch (t.Name)
      {
        case "PlanningListItemModel":
          isHidden = (value as PlanningListItemModel).HIDDEN;
          break;
        case "PROJECTVM":
          isHidden = (value as Fenvalix.DataService.Wrappers.PROJECTVM).HIDDEN;
          break;
        case "RESEARCHOBJECTIVEVM":
          isHidden = (value as Fenvalix.DataService.Wrappers.RESEARCHOBJECTIVEVM).HIDDEN;
          break;
        case "RESEARCHTASKVM":
          isHidden = (value as Fenvalix.DataService.Wrappers.RESEARCHTASKVM).HIDDEN;
          break;
        case "TaskPanelRecordVM":
          isHidden = (value as Fenvalix.DataService.Wrappers.TaskPanelRecordVM).HIDDEN;
          break;
      }

      if (isHidden)
        return FontStyles.Italic;

      return DependencyProperty.UnsetValue;
    }

    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotImplementedException();
    }
  }

  /// <summary>
  /// Multi-binding variant in which only values[1] is read, as a grid RowData whose Row object
  /// picks the case.
  /// </summary>
  public class HiddenFontStyleMultiConverter : IMultiValueConverter
  {
    public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      string t = string.Empty;
      object value = null;

      // Fewer than two values, or a second value that is not a RowData, leaves t empty and returns
      // UnsetValue.
      if (values.Count() >= 2)
      {
        if ((values[1] != null) && (values[1].GetType() == typeof(DevExpress.Xpf.Grid.RowData)))
        {
          value = ((DevExpress.Xpf.Grid.RowData)values[1]).Row;

          if (value != null)
          {
            t = value.GetType().Name;
          }
        }
      }

      bool isHidden = false;

      switch (t)
      {
        // Subject list rows are never italic.
        case "SubjListItemModel":
          isHidden = false;
          break;
        case "PlanningListItemModel":
          isHidden = (value as PlanningListItemModel).HIDDEN;
          break;
        case "PROJECTVM":
          isHidden = (value as Fenvalix.DataService.Wrappers.PROJECTVM).HIDDEN;
          break;
        case "RESEARCHOBJECTIVEVM":
          isHidden = (value as Fenvalix.DataService.Wrappers.RESEARCHOBJECTIVEVM).HIDDEN;
          break;
        case "RESEARCHTASKVM":
          isHidden = (value as Fenvalix.DataService.Wrappers.RESEARCHTASKVM).HIDDEN;
          break;
        case "TaskPanelRecordVM":
          isHidden = (value as Fenvalix.DataService.Wrappers.TaskPanelRecordVM).HIDDEN;
          break;
      }

      if (isHidden)
        return FontStyles.Italic;

      return DependencyProperty.UnsetValue;
    }

    public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotImplementedException();
    }
  }

  /// <summary>
  /// Converts a "number;unit" string into a GridLength, with the unit being Auto, Pixel or Star.
  /// </summary>
  internal class DoubleToGridLengthConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      // Fallback pixel width, replaced by the converter parameter when one is supplied.
      double width = 100;

      if (parameter != null)
      {
        width = (double)parameter;
      }

      // Null, empty, or any text starting with "0" gets the fallback width in pixels.
      if (value == null || string.IsNullOrEmpty(value.ToString()) || value.ToString().StartsWith("0"))
      {
        return new GridLength(width);
      }
      else
      {
        // For "250;Star" this gives a star length of 250.
        string[] strVals = value.ToString().Split(';');

        double dbl = 1;
        GridUnitType gu = GridUnitType.Pixel;

        // Text that is not a number, such as "abc;Star", falls back to 100 in the parsed unit.
        if (!Double.TryParse(strVals[0], out dbl))
        {
          dbl = 100;
        }

        // With no unit part, or an unknown unit, the length is in pixels.
        if (strVals.Length > 1)
        {
          switch (strVals[1])
          {
            case "Auto":
              gu = GridUnitType.Auto;
              break;
            case "Pixel":
              gu = GridUnitType.Pixel;
              break;
            case "Star":
              gu = GridUnitType.Star;
              break;
            default:
              gu = GridUnitType.Pixel;
              break;
          }
        }

        return new GridLength(dbl, gu);
      }
    }

    /// <summary>
    /// Builds the string form again, so 120 pixels becomes "120;Pixel".
    /// </summary>
    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      GridLength gl = (GridLength)value;

      string vl = gl.Value.ToString();

      switch (gl.GridUnitType)
      {
        case GridUnitType.Auto:
          // An Auto length always becomes "1.0;Auto", whatever its value.
          vl = "1.0;Auto";
          break;
        case GridUnitType.Pixel:
          vl += ";Pixel";
          break;
        case GridUnitType.Star:
          vl += ";Star";
          break;
      }

      return vl;
    }
  }
}
