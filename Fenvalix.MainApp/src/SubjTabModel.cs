/*
 * Backs one tab with bindable state: header text, header font weight, hosted user control and
 * child-list tab type, each setter raising a change notification for its property. Assigning
 * content also classifies the control into a list-control type, which is exposed read-only.
 */
using Fenvalix.Common;
using DevExpress.Mvvm;
using System;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public class SubjTabModel : BindableBase
    {
        private string _Header;
        private UserControl _Content;
        private FontWeight _HdrFontWeight;
        private EListControlTypes _ListControlType;
        private EChildListTabType _ChildListType;

        public String Header 
        {
            get { return _Header; }
            set 
            { 
                _Header = value;
                RaisePropertyChanged("Header");
            }
        }
        public UserControl Content 
        {
            get { return _Content; }
            set 
            { 
                _Content = value;
                // A null assignment clears the stored control but leaves the previous list-control
                // type in place and raises no Content notification.
                if (_Content != null)
                {
                    // Matching uses the exact runtime type, so a subclass of InfoGridView or
                    // PlanningPanelView falls through to InfoWebPageTab.
                    if (Content.GetType() == typeof(InfoGridView))
                        _ListControlType = EListControlTypes.Grid;
                    else if (Content.GetType() == typeof(PlanningPanelView))
                        _ListControlType = EListControlTypes.Grid;
                    else
                        _ListControlType = EListControlTypes.InfoWebPageTab;
                    RaisePropertyChanged("Content");
                }
            }
        }

        public FontWeight HdrFontWeight
        {
            get { return _HdrFontWeight; }
            set
            {
                _HdrFontWeight = value;
                RaisePropertyChanged("HdrFontWeight");
            }
        }


        /// <summary>
        /// Derived only from the Content setter and raises no notification of its own.
        /// </summary>
        public EListControlTypes ListControlType
        {
            get { return _ListControlType; }
        }

        public EChildListTabType ChildListType
        {
            get { return _ChildListType; }
            set
            {
                _ChildListType = value;
                RaisePropertiesChanged(nameof(ChildListType));
            }
        }
    }
}
