/*
 * View model behind the template editor screen. It decides whether template management is allowed
 * and which editor tabs are shown, and tells the view through SetTEScreenVisibilityMessage
 * broadcasts. A TemplateStatusChangeMessage chooses the layout from its TemplateCode.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using CommonServiceLocator;
using DevExpress.Mvvm;
using System.Windows;

namespace Fenvalix.MainApp.TemplateEditor
{
    public class TemplatesMainViewModel : FenvalixPanelViewModel
    {
        private IConfigService _configService;
        private IDataService _dataService;

        public TemplatesMainViewModel(IDataService dataService, IConfigService configService): base()
        {
            _configService = configService;
            _dataService = dataService;

            Messenger.Default.Register<TemplateStatusChangeMessage>(this, ScreenUpdate);
        }

        public bool AllowTemplateManagement()
        {
            // Both conditions must hold: the config service allows report editing (asked with
            // true) and the database is ready. The && skips the database check when the config
            // refuses.
            if (_configService.CanEditReports(true) && _dataService.FenvalixDBReady())
            {
                return true;
            }
            return false;
        }

        private void ScreenUpdate(TemplateStatusChangeMessage msg)
        {
            // A non-negative code such as 0 shows the Template, Common and Detail designers. A
            // negative one such as -1 switches to the admin layout, since admin defaults to true.
            ShowTemplateDesigners(((msg.TemplateCode >= 0L) ? true : false));
        }

        /// <summary>
        /// Three layouts, each listing all nine screens across Show and Hide. A true bshow gives
        /// the template designer set; otherwise admin chooses between the full admin set and one
        /// that also hides InfoClass and News.
        /// </summary>
        public void ShowTemplateDesigners(bool bshow, bool admin = true)
        {
            if (bshow)
            {
                SetTEScreenVisibilityMessage tevis = new SetTEScreenVisibilityMessage()
                {
                    Show =
                        {
                            TEScreenTypes.Template, TEScreenTypes.Common, TEScreenTypes.Detail
                        },
                    Hide =
                        {
                            TEScreenTypes.Events, TEScreenTypes.InfoClass, TEScreenTypes.Places, TEScreenTypes.Sources,
                            TEScreenTypes.CiteCategories, TEScreenTypes.News
                        }
                };
                Messenger.Default.Send(tevis);
            }
            else if (admin)
            {
                SetTEScreenVisibilityMessage tevis = new SetTEScreenVisibilityMessage()
                {
                    Show =
                        {
                            TEScreenTypes.Template, TEScreenTypes.Events, TEScreenTypes.InfoClass, TEScreenTypes.Places, 
                            TEScreenTypes.Sources, TEScreenTypes.CiteCategories, TEScreenTypes.News
                        },
                    Hide =
                        {
                            TEScreenTypes.Common, TEScreenTypes.Detail
                        }
                };
                Messenger.Default.Send(tevis);
            }
            else
            {
                SetTEScreenVisibilityMessage tevis = new SetTEScreenVisibilityMessage()
                {
                    Show =
                        {
                            TEScreenTypes.Template, TEScreenTypes.Events, TEScreenTypes.Places,
                            TEScreenTypes.Sources, TEScreenTypes.CiteCategories
                        },
                    Hide =
                        {
                            TEScreenTypes.Common, TEScreenTypes.Detail, TEScreenTypes.InfoClass, TEScreenTypes.News
                        }
                };
                Messenger.Default.Send(tevis);
            }
        }
    }
}
