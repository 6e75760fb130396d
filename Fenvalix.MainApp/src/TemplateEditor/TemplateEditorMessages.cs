/*
 * Plain data classes that the template editor passes between its parts as messages, such as the
 * FillTemplateFieldsMessage that TemplateFillListViewModel sends through Messenger.Default. None
 * of them holds logic, and none checks its values. Several carry an ETemplateFormatType or a page
 * number to identify which template format or page they concern. TemplateStatusChangeMessage and
 * ShowItemSettingsMessage have no access modifier, so only this assembly can use them.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;

namespace Fenvalix.MainApp.TemplateEditor
{
    public class FieldSelectionMessage
    {
        public FieldModelVM FieldModel { get; set; }
        public ETemplateFormatType FormatType { get; set; }
    }
    public class FillTemplateFieldsMessage
    {
        /// <summary>
        /// Filled from the ItemID of the navigation item selected in the fill list, together with
        /// its two include flags.
        /// </summary>
        public long SourceItemID { get; set; }
        public bool IncludeDocuments { get; set; }
        public bool IncludeDetails { get; set; }
    }
    public class GridFieldSetModMessage
    {
        public int PageNo { get; set; }
        public bool AddasNew { get; set; }
        public NavTreeViewModel InfoTypeInfo { get; set; }
        public IndexedNameListItem C3FieldInfo { get; set; }
        public ETemplateFormatType FormatType { get; set; }
    }
    public class PageSelectionMessage
    {
        public int CurrentPage { get; set; }
        public ETemplateFormatType FormatType { get; set; }
    }
    public class MoveColumnMessage
    {
        public int PageNo { get; set; }
        public int FromIndex { get; set; }
        public int ToIndex { get; set; }
    }
    /// <summary>
    /// Carries both the new and the previous screen, so a receiver can react to the change itself
    /// and not just to the final state.
    /// </summary>
    public class TemplatesScreenChangedMessage
    {
        public TEScreenTypes NewValue { get; set; }
        public TEScreenTypes OldValue { get; set; }
    }
    public class SetTemplatesScreenVisibilityMessage
    {
        public IList<TEScreenTypes> Show { get; set; }
        public IList<TEScreenTypes> Hide { get; set; }
        /// <summary>
        /// Both lists start empty rather than null, so a sender can add screens straight away and a
        /// receiver can iterate without null checks.
        /// </summary>
        public SetTemplatesScreenVisibilityMessage()
        {
            Show = new List<TEScreenTypes>();
            Hide = new List<TEScreenTypes>();          
        }
    }
    public class TemplateNavChangeMessage
    {
        public NavTreeViewModel NewNavViewModel { get; set; }
        public NavTreeViewModel OldNavViewModel { get; set; }
    }
    public class TemplateNavLoadedMessage
    {
        public NavTreeViewModel RootItem { get; set; }
    }
    public class TemplateStatusActionMessage
    {
        public Boolean ActivateTemplateEditors { get; set; }
    }
    class TemplateStatusChangeMessage
    {
        public Int64 TemplateCode { get; set; }
        public ETemplateFormatType TemplateFormatType { get; set; }
        public Boolean IsCloning { get; set; }
    }
    class ShowItemSettingsMessage
    {
        public int PageNo { get; set; }
        public FieldModelVM FieldModel { get; set; }
    }
}
