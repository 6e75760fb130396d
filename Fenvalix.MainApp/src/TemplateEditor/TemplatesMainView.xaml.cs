/*
 * Hosts the template editor's nine sub-editor views in named tabs and keeps them in step with
 * broadcast messages. A database path change rebuilds the editors when the path is set and the
 * view model allows template management, and otherwise tears them down. A visibility message shows
 * and collapses tabs, and a tab switch is turned into a TemplatesScreenChangedMessage naming the
 * old and new screens. The view fields are created together, and a non-null _TemplateEditorView is
 * what the code takes to mean that a set exists and must be cleaned up before reuse.
 */
using Fenvalix.Common;
using CommonServiceLocator;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Grid;
using System;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp.TemplateEditor
{
    // TemplatesMainView.xaml.cs
    public partial class TemplatesMainView : UserControl
    {
        private TemplateView _TemplateEditorView;
        private TemplateCommonView _TemplateCommonView;
        private TemplateDetailsView _TemplateDetailsView;
        private EventsEditorView _EventsRolesView;
        private InfoClassView _InfoClassView;
        private PlaceFormatView _PlaceFormatView;
        private SourceTemplateView _SourceTemplateView;
        private SourceCategoriesView _SourceCategoriesView;
        private NewsView _NewsView;

        public TemplatesMainView()
        {
            // InitializeComponent creates the named tabs that both message handlers write to, so
            // it has to run before the registrations.
            this.InitializeComponent();
            Messenger.Default.Register<DbPathChangeMessage>(this, DbPathChange);
            // Registered with this instance as recipient; the view model sends this message from
            // ShowTemplateDesigners.
            Messenger.Default.Register<SetTEScreenVisibilityMessage>(this, vmsg =>
            {
                SetTabVisibility(vmsg);
            });
        }

        private void DbPathChange(DbPathChangeMessage msg)
        {
            // DataContext must be a TemplatesMainViewModel or the cast throws. With a null or
            // empty path the && stops before the view model is asked, and control falls to the
            // teardown branch.
            if (!String.IsNullOrEmpty(msg.DbPath) && ((TemplatesMainViewModel)(DataContext)).AllowTemplateManagement())
            {
                // An earlier set of editors is cleaned up and detached from the tabs before a new
                // set is built, so views from the previous database do not stay on screen.
                if (_TemplateEditorView != null)
                {
                    CleanupTemplates(true);
                    TemplateTab.Content = null;
                    TemplateCommonTab.Content = null;
                    TemplateDetailsTab.Content = null;
                    EventTab.Content = null;
                    PlaceTab.Content = null;
                    InfoClassTab.Content = null;
                    SourcesTab.Content = null;
                    CategoriesTab.Content = null;
                    NewsTab.Content = null;
                }
                // ShowTemplateDesigners(false) with its default admin=true shows Template, Events,
                // InfoClass, Places, Sources, CiteCategories and News, and collapses Common and
                // Detail.
                InitializeTemplateEditors();
                ((TemplatesMainViewModel)DataContext).ShowTemplateDesigners(false);
            }
            else if (_TemplateEditorView != null)
            {
                // When there is no usable path or no permission, the existing editors are torn
                // down and the tabs are left empty. If no editors were built, nothing happens.
                CleanupTemplates(true);
                TemplateTab.Content = null;
                TemplateCommonTab.Content = null;
                TemplateDetailsTab.Content = null;
                EventTab.Content = null;
                PlaceTab.Content = null;
                InfoClassTab.Content = null;
                SourcesTab.Content = null;
                CategoriesTab.Content = null;
                NewsTab.Content = null;
            }
        }

        /// <summary>
        /// Builds a fresh instance of every editor view and puts each in its tab. DbPathChange
        /// cleans up any earlier set first, because the fields are overwritten here without calling
        /// Cleanup.
        /// </summary>
        private void InitializeTemplateEditors()
        {
            _TemplateEditorView = new TemplateView();
            _TemplateCommonView = new TemplateCommonView();
            _TemplateDetailsView = new TemplateDetailsView();
            _EventsRolesView = new EventsEditorView();
            _PlaceFormatView = new PlaceFormatView();
            _InfoClassView = new InfoClassView();
            _SourceTemplateView = new SourceTemplateView();
            _SourceCategoriesView = new SourceCategoriesView();
            _NewsView = new NewsView();
            TemplateTab.Content = _TemplateEditorView;
            TemplateCommonTab.Content = _TemplateCommonView;
            TemplateDetailsTab.Content = _TemplateDetailsView;
            EventTab.Content = _EventsRolesView;
            PlaceTab.Content = _PlaceFormatView;
            InfoClassTab.Content= _InfoClassView;
            SourcesTab.Content = _SourceTemplateView;
            CategoriesTab.Content = _SourceCategoriesView;
            NewsTab.Content = _NewsView;
        }

        /// <summary>
        /// Guarded by _TemplateEditorView, so a second call, or a call made before any editors
        /// exist, does nothing. It runs Cleanup on the template, events, place, info-class,
        /// categories, source and news views, nulls those fields, then passes reset to
        /// ViewModelLocator.CleanTemplateModels.
        /// </summary>
        public void CleanupTemplates(bool reset)
        {
            if (_TemplateEditorView != null)
            {
                _TemplateEditorView.Cleanup();
                _TemplateEditorView = null;
                _EventsRolesView.Cleanup();
                _EventsRolesView = null;
                _PlaceFormatView.Cleanup();
                _PlaceFormatView = null;
                _InfoClassView.Cleanup();
                _InfoClassView = null;
                _SourceCategoriesView.Cleanup();
                _SourceCategoriesView = null;
                _SourceTemplateView.Cleanup();
                _SourceTemplateView = null;
                _NewsView.Cleanup();
                _NewsView = null;
                ViewModelLocator.CleanTemplateModels(reset);
            }
        }

        /// <summary>
        /// Show is applied first and Hide second, so a screen listed in both ends up collapsed.
        /// Values with no matching case are ignored, and tabs in neither list keep their current
        /// visibility.
        /// </summary>
        private void SetTabVisibility(SetTEScreenVisibilityMessage vmsg)
        {
            foreach (var vis in vmsg.Show)
            {
                switch (vis)
                {
                    case TEScreenTypes.Template:
                        TemplateTab.Visibility = Visibility.Visible;
                        break;

                    case TEScreenTypes.Common:
                        TemplateCommonTab.Visibility = Visibility.Visible;
                        break;

                    case TEScreenTypes.Detail:
                        TemplateDetailsTab.Visibility = Visibility.Visible;
                        break;

                    case TEScreenTypes.Events:
                        EventTab.Visibility = Visibility.Visible;
                        break;

                    case TEScreenTypes.Places:
                        PlaceTab.Visibility = Visibility.Visible;
                        break;

                    case TEScreenTypes.InfoClass:
                        InfoClassTab.Visibility = Visibility.Visible;
                        break;

                    case TEScreenTypes.Sources:
                        SourcesTab.Visibility = Visibility.Visible;
                        break;

                    case TEScreenTypes.CiteCategories:
                        CategoriesTab.Visibility = Visibility.Visible;
                        break;

                    case TEScreenTypes.News:
                        NewsTab.Visibility = Visibility.Visible;
                        break;

                    default:
                        break;
                }
            }
            foreach (var vis in vmsg.Hide)
            {
                switch (vis)
                {
                    case TEScreenTypes.Template:
                        TemplateTab.Visibility = Visibility.Collapsed;
                        break;

                    case TEScreenTypes.Common:
                        TemplateCommonTab.Visibility = Visibility.Collapsed;
                        break;

                    case TEScreenTypes.Detail:
                        TemplateDetailsTab.Visibility = Visibility.Collapsed;
                        break;

                    case TEScreenTypes.Events:
                        EventTab.Visibility = Visibility.Collapsed;
                        break;

                    case TEScreenTypes.Places:
                        PlaceTab.Visibility = Visibility.Collapsed;
                        break;

                    case TEScreenTypes.InfoClass:
                        InfoClassTab.Visibility = Visibility.Collapsed;
                        break;
                    case TEScreenTypes.Sources:
                        SourcesTab.Visibility = Visibility.Collapsed;
                        break;
                    case TEScreenTypes.CiteCategories:
                        CategoriesTab.Visibility = Visibility.Collapsed;
                        break;
                    case TEScreenTypes.News:
                        NewsTab.Visibility = Visibility.Collapsed;
                        break;

                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Maps each tab item's Name to a screen type for both sides of the change, so the case
        /// strings must match the tab names declared in the XAML.
        /// </summary>
        private void templateViewsTab_SelectionChanged(object sender, TabControlSelectionChangedEventArgs e)
        {
            DXTabItem newBase = e.NewSelectedItem as DXTabItem;
            DXTabItem oldBase = e.OldSelectedItem as DXTabItem;

            // News is the fallback: a null item or an unknown name reports News, so a change with
            // no old tab item sends OldValue = News.
            TEScreenTypes newScreen = TEScreenTypes.News;
            if (newBase != null)
            {
                switch (newBase.Name)
                {
                    case "TemplateTab":
                        newScreen = TEScreenTypes.Template;
                        break;
                    case "TemplateCommonTab":
                        newScreen = TEScreenTypes.Common;
                        break;
                    case "TemplateDetailsTab":
                        newScreen = TEScreenTypes.Detail;
                        break;
                    case "EventTab":
                        newScreen = TEScreenTypes.Events;
                        break;
                    case "PlaceTab":
                        newScreen = TEScreenTypes.Places;
                        break;
                    case "InfoClassTab":
                        newScreen = TEScreenTypes.InfoClass;
                        break;
                    case "SourcesTab":
                        newScreen = TEScreenTypes.Sources;
                        break;
                    case "CategoriesTab":
                        newScreen = TEScreenTypes.CiteCategories;
                        break;
                    case "NewsTab":
                        newScreen = TEScreenTypes.News;
                        break;
                    default:
                        break;
                }
            }

            TEScreenTypes oldScreen = TEScreenTypes.News;
            if (oldBase != null)
            {
                switch (oldBase.Name)
                {
                    case "TemplateTab":
                        oldScreen = TEScreenTypes.Template;
                        break;
                    case "TemplateCommonTab":
                        oldScreen = TEScreenTypes.Common;
                        break;
                    case "TemplateDetailsTab":
                        oldScreen = TEScreenTypes.Detail;
                        break;
                    case "EventTab":
                        oldScreen = TEScreenTypes.Events;
                        break;
                    case "PlaceTab":
                        oldScreen = TEScreenTypes.Places;
                        break;
                    case "InfoClassTab":
                        oldScreen = TEScreenTypes.InfoClass;
                        break;
                    case "SourcesTab":
                        oldScreen = TEScreenTypes.Sources;
                        break;
                    case "CategoriesTab":
                        oldScreen = TEScreenTypes.CiteCategories;
                        break;
                    case "NewsTab":
                        oldScreen = TEScreenTypes.News;
                        break;
                    default:
                        break;
                }
            }
            Messenger.Default.Send(new TemplatesScreenChangedMessage() { NewValue = newScreen, OldValue = oldScreen });
        }
    }
}
