using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Text.RegularExpressions;
using DevExpress.Mvvm;
using DevExpress.Xpf.Editors;
using DevExpress.XtraEditors.DXErrorProvider;
using DevExpress.Xpf.Docking;
using DevExpress.XtraRichEdit.API.Native;
using Fenvalix.AccessSupport;
using Fenvalix.DataService;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for SubjectPanel.xaml
    /// </summary>
    public partial class SubjectPanel : UserControl
    {
        /// <summary>
        /// The template starts disabled and is turned on only by a form details load, a new subject
        /// document link, or a non-null link change.
        /// </summary>
        public SubjectPanel()
        {
            InitializeComponent();

            // Do not allow editing until the document form details have been loaded
            SubjectTemplate.IsEnabled = false;
            
            // Registrations are tied to this panel and are removed only when the document is
            // destroyed.
            Messenger.Default.Register<String>(this, MsgMonitor);
            Messenger.Default.Register<LoadFormDetailsDataMessage>(this, EnableEditing);
            Messenger.Default.Register<ChangeSubjDocMessage>(this, ChangedSubjDocLink);
        }
        private void EnableEditing(LoadFormDetailsDataMessage obj)
        {
            this.SubjectTemplate.IsEnabled = true;
        }

        private void ChangedSubjDocLink(ChangeSubjDocMessage msg)
        {
            // Editing is allowed only while a subject document link is selected; a null link locks
            // the template again.
            SubjectTemplate.IsEnabled = msg.CurrentSubjDocLink != null;
        }


        private void MsgMonitor(String msg)
        {
            // The same panel can be re-enabled for a new link after a document close disabled it.
            if (msg == "NEW SUBJECT DOC LINK")
            {
                // Always enable the subject template, it should have been disabled on a document being closed
                this.SubjectTemplate.IsEnabled = true;
            }
            else if (msg == "DOCUMENT BEING DESTROYED")
            {
                // All three registrations are dropped before the view model is torn down, so no
                // later message reaches a handler whose DataContext is now null.
                Messenger.Default.Unregister<String>(this, MsgMonitor);
                Messenger.Default.Unregister<LoadFormDetailsDataMessage>(this, EnableEditing);
                Messenger.Default.Unregister<ChangeSubjDocMessage>(this, ChangedSubjDocLink);

                ((SidePanelViewModel)DataContext).Cleanup();
                // Cleanup runs before the view model is removed from the container, and the
                // DataContext is cleared last, so the casts above still find the view model.
                SimpleIoc.Default.Unregister<SidePanelViewModel>((SidePanelViewModel)(DataContext));
                DataContext = null;
            }
            else if (msg == "DOCUMENT CLOSING")
            {
                // Editing stays locked until a new link or a form details load enables it again.
                this.SubjectTemplate.IsEnabled = false;
            }

        }
        private void NameBox_LostFocus(object sender, RoutedEventArgs e)
        {
            // With no subject selected there is nothing to save, so losing focus does nothing.
            if (((SidePanelViewModel)DataContext).SelectedSubject == null)
            {
                return;
            }
            // The subject type selects which data template's controls are read; any value other
            // than the five handled below saves nothing.
            ESubjectType subjType = (ESubjectType)((ExpandoVM)((SidePanelViewModel)DataContext).SelectedSubject).SubjectType;

            // Get the data template within the subject panel
            ContentPresenter cp = VisualTreeHelper.GetChild(SubjectTemplate, 0) as ContentPresenter;
            // Each branch looks up its named boxes inside the template's content presenter; a box
            // missing from that template comes back null and its Text access throws.
            if (subjType == ESubjectType.Person) // 1
            {
                // Get access to the custom controls on the datatemplate
                DataTemplate personSubjConfigPanel = this.Resources["PersonSubject"] as DataTemplate;
                ClzAutoCompleteEdit name1 = personSubjConfigPanel.FindName("Name1Box", cp) as ClzAutoCompleteEdit;
                ClzAutoCompleteEdit name2 = personSubjConfigPanel.FindName("Name2Box", cp) as ClzAutoCompleteEdit;
                ClzAutoCompleteEdit name3 = personSubjConfigPanel.FindName("Name3Box", cp) as ClzAutoCompleteEdit;
                ClzAutoCompleteEdit name4 = personSubjConfigPanel.FindName("Name4Box", cp) as ClzAutoCompleteEdit;

                // Update subject full name in memory and in a local subject doc
                ((SidePanelViewModel)DataContext).UpdateFullName(name1.Text, name2.Text, name3.Text, name4.Text);
            }
            else if (subjType == ESubjectType.Business) //2
            {
                // Get access to the custom controls on the datatemplate
                DataTemplate bizSubjConfigPanel = this.Resources["BusinessSubject"] as DataTemplate;
                ClzTextEdit mainName1 = bizSubjConfigPanel.FindName("Name1Box", cp) as ClzTextEdit;
                ClzAutoCompleteEdit mainName2 = bizSubjConfigPanel.FindName("Name2Box", cp) as ClzAutoCompleteEdit;
                ClzAutoCompleteEdit type2 = bizSubjConfigPanel.FindName("Type2Box", cp) as ClzAutoCompleteEdit;

                // Update some other subject fields because Access TblSubject relies on all fields beyond
                // 2 being blank or null for subject types BUSINESS and GROUP in order to asssign
                // second subordinate name as "type".
                ((SidePanelViewModel)DataContext).UpdateOtherSubjFields(mainName2.Text, "", "", type2.Text);

                // Update subject full name in memory and in a local subject doc
                ((SidePanelViewModel)DataContext).UpdateFullName(mainName1.Text, mainName2.Text, "", "");
            }
            else if (subjType == ESubjectType.Building)  //4
            {
                // Get access to the custom controls on the datatemplate
                DataTemplate bldgSubjConfigPanel = this.Resources["BuildingSubject"] as DataTemplate;
                ClzTextEdit complex = bldgSubjConfigPanel.FindName("Name1Box", cp) as ClzTextEdit;
                ClzTextEdit name = bldgSubjConfigPanel.FindName("Name2Box", cp) as ClzTextEdit;
                ClzAutoCompleteEdit street = bldgSubjConfigPanel.FindName("Name3Box", cp) as ClzAutoCompleteEdit;
                ClzAutoCompleteEdit town = bldgSubjConfigPanel.FindName("Name4Box", cp) as ClzAutoCompleteEdit;
                ClzAutoCompleteEdit type = bldgSubjConfigPanel.FindName("Type2Box", cp) as ClzAutoCompleteEdit;

                ((SidePanelViewModel)DataContext).UpdateOtherSubjFields(name.Text, street.Text, town.Text, type.Text);

                // Update subject full name in memory and in a local subject doc
                ((SidePanelViewModel)DataContext).UpdateFullName(complex.Text, name.Text, street.Text,town.Text);
            }
            else if (subjType == ESubjectType.Ship) //8
            {
                // Get access to the custom controls on the datatemplate
                DataTemplate shipSubjConfigPanel = this.Resources["ShipSubject"] as DataTemplate;
                ClzTextEdit name = shipSubjConfigPanel.FindName("Name1Box", cp) as ClzTextEdit;
                ClzAutoCompleteEdit captain = shipSubjConfigPanel.FindName("Name2Box", cp) as ClzAutoCompleteEdit;
                ClzTextEdit owner = shipSubjConfigPanel.FindName("Name3Box", cp) as ClzTextEdit;
                ClzAutoCompleteEdit ownerType = shipSubjConfigPanel.FindName("ShipOwnerBox", cp) as ClzAutoCompleteEdit;
                ClzAutoCompleteEdit type = shipSubjConfigPanel.FindName("shipTypeBox", cp) as ClzAutoCompleteEdit;

                ((SidePanelViewModel)DataContext).UpdateOtherSubjFields(captain.Text, owner.Text, ownerType.Text, type.Text);

                // Update subject full name in memory and in a local subject doc
                ((SidePanelViewModel)DataContext).UpdateFullName(name.Text, captain.Text, owner.Text, ownerType.Text);
            }
            else if (subjType == ESubjectType.Artifact) //16
            {
                // Get access to the custom controls on the datatemplate
                DataTemplate artSubjConfigPanel = this.Resources["ArtifactSubject"] as DataTemplate;
                ClzTextEdit prefix = artSubjConfigPanel.FindName("Name1Box", cp) as ClzTextEdit;
                ClzAutoCompleteEdit name = artSubjConfigPanel.FindName("Name2Box", cp) as ClzAutoCompleteEdit;
                ClzAutoCompleteEdit make = artSubjConfigPanel.FindName("Name3Box", cp) as ClzAutoCompleteEdit;
                ClzAutoCompleteEdit climate = artSubjConfigPanel.FindName("Name4Box", cp) as ClzAutoCompleteEdit;
                ClzAutoCompleteEdit type = artSubjConfigPanel.FindName("artTypeBox", cp) as ClzAutoCompleteEdit;

                ((SidePanelViewModel)DataContext).UpdateOtherSubjFields(name.Text, make.Text, climate.Text, type.Text);
                ((SidePanelViewModel)DataContext).UpdateFullName(prefix.Text, name.Text, make.Text, climate.Text);
            }
        }
        private void SexBox_Validate(object sender, ValidationEventArgs e)
        {
            // The result starts as valid with no error, so every path that is not rejected below
            // leaves the entry accepted.
            e.IsValid = true;
            e.ErrorContent = string.Empty;
            e.ErrorType = ErrorType.None;

            String sex = (e.Value ?? string.Empty).ToString();
            // An empty or blank value passes both checks; any value whose first character is one
            // of the listed letters or symbols passes regardless of what follows, so "Male" and
            // "x1" are both accepted.
            Regex regex = new Regex("^$|^[mMfFuUxX?!KkWw](.*)?$");
            if (!String.IsNullOrEmpty(sex)  && !regex.IsMatch(sex))
            {
                e.IsValid = false;
                e.ErrorContent = "Gender must begin with M, F, U, X, K, W, ! or ? (Upper or lower case)";
                e.ErrorType = ErrorType.Critical;
            }
            // The subject's sex is locked only after a value passes, including an empty one.
            if (e.IsValid)
            {
                ((SidePanelViewModel)DataContext).LockSubjectSex();
            }

        }

    }
}
