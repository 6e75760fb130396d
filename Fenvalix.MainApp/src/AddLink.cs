/*
 * Three data-only carriers for adding links, one per target. None has logic, and every property is
 * null or the enum's zero value until the sender assigns it.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using System.Collections.ObjectModel;

    public class AddLinkDocumentMessage
    {
        public ObservableCollection<object> SelectedGridItems { get; set; }
        public EEditorContext EditorContext { get; set; }
    }

    public class AddLinkObjectiveMessage
    {
        public ObservableCollection<object> SelectedGridItems { get; set; }
    }

    public class AddLinkSubjectMessage
    {
        /// <summary>
        /// This is a typed List of SubjListItemModel, whereas the other two carriers use
        /// ObservableCollection of object, so receivers of this one need no casts.
        /// </summary>
        public System.Collections.Generic.List<SubjListItemModel> SelectedGridItems { get; set; }
        public ESubjectType SubjectType { get; set; }
        public ELinkMode LinkMode { get; set; }
    }
}
