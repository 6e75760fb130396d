/*
 * Wraps a TemplateNavTreeItem model as a tree node. The node's caption, level, order, image and ID
 * fields become tracked properties through the base accessors. Its SubGroups list becomes a
 * change-tracking collection of the same wrapper type. Each node links to its parent only through
 * ParentItemID, a number, and to its children through that SubGroups collection.
 */
using System;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    public class TemplateNavTreeItemVM : ModelWrapper<Fenvalix.Models.TemplateNavTreeItem>
    {
        public TemplateNavTreeItemVM(Fenvalix.Models.TemplateNavTreeItem model) : base(model) { }

        /// <summary>
        /// IsGroupItem is a plain bool under its own key. It is not derived from whether SubGroups
        /// has entries, so the two can disagree.
        /// </summary>
        public bool IsGroupItem
        {
            get { return GetValue<bool>("IsGroupItem"); }
            set { SetValue<bool>(value, "IsGroupItem"); }
        }
        public bool IsGroupItemOriginalValue
        {
            get { return GetOriginalValue<bool>("IsGroupItem"); }
        }
        public bool IsGroupItemIsChanged
        {
            get { return GetIsChanged("IsGroupItem"); }
        }

        public string Caption
        {
            get { return GetValue<string>("Caption"); }
            set { SetValue<string>(value, "Caption"); }
        }
        public string CaptionOriginalValue
        {
            get { return GetOriginalValue<string>("Caption"); }
        }
        public bool CaptionIsChanged
        {
            get { return GetIsChanged("Caption"); }
        }

        /// <summary>
        /// Level and SortOrder are plain ints set by callers. This class does not compute them from
        /// the item's position in the tree or in SubGroups.
        /// </summary>
        public int Level
        {
            get { return GetValue<int>("Level"); }
            set { SetValue<int>(value, "Level"); }
        }
        public int LevelOriginalValue
        {
            get { return GetOriginalValue<int>("Level"); }
        }
        public bool LevelIsChanged
        {
            get { return GetIsChanged("Level"); }
        }

        public int SortOrder
        {
            get { return GetValue<int>("SortOrder"); }
            set { SetValue<int>(value, "SortOrder"); }
        }
        public int SortOrderOriginalValue
        {
            get { return GetOriginalValue<int>("SortOrder"); }
        }
        public bool SortOrderIsChanged
        {
            get { return GetIsChanged("SortOrder"); }
        }

        /// <summary>
        /// ImageFilename is kept as a string only. Nothing here checks that it names an existing
        /// file.
        /// </summary>
        public string ImageFilename
        {
            get { return GetValue<string>("ImageFilename"); }
            set { SetValue<string>(value, "ImageFilename"); }
        }
        public string ImageFilenameOriginalValue
        {
            get { return GetOriginalValue<string>("ImageFilename"); }
        }
        public bool ImageFilenameIsChanged
        {
            get { return GetIsChanged("ImageFilename"); }
        }

        /// <summary>
        /// ItemID is a non-nullable long and always holds a number.
        /// </summary>
        public long ItemID
        {
            get { return GetValue<long>("ItemID"); }
            set { SetValue<long>(value, "ItemID"); }
        }
        public long ItemIDOriginalValue
        {
            get { return GetOriginalValue<long>("ItemID"); }
        }
        public bool ItemIDIsChanged
        {
            get { return GetIsChanged("ItemID"); }
        }

        /// <summary>
        /// ParentItemID is a non-nullable long, so there is no null to mark an item without a
        /// parent. Whatever stand-for-none number callers use must be handled by them, and no
        /// object reference to the parent is kept here.
        /// </summary>
        public long ParentItemID
        {
            get { return GetValue<long>("ParentItemID"); }
            set { SetValue<long>(value, "ParentItemID"); }
        }
        public long ParentItemIDOriginalValue
        {
            get { return GetOriginalValue<long>("ParentItemID"); }
        }
        public bool ParentItemIDIsChanged
        {
            get { return GetIsChanged("ParentItemID"); }
        }

        /// <summary>
        /// SubGroups is a plain auto-property outside the keyed accessors. Replacing it after
        /// construction bypasses the registration done in the hook below.
        /// </summary>
        public ChangeTrackingCollection<TemplateNavTreeItemVM> SubGroups { get; set; }

        /// <summary>
        /// Wraps each child item in a new TemplateNavTreeItemVM, in model order, and registers the
        /// result against the model list.
        /// </summary>
        protected override void InitializeCollectionProperties(Fenvalix.Models.TemplateNavTreeItem model)
        {
            // A null list throws ArgumentException. An empty list is accepted and gives a node
            // with no children.
            if (model.SubGroups == null)
                throw new ArgumentException("SubGroups cannot be null");

            SubGroups = new ChangeTrackingCollection<TemplateNavTreeItemVM>(model.SubGroups.Select(e => new TemplateNavTreeItemVM(e)));

            // The wrapper collection and model.SubGroups go to RegisterCollection together,
            // pairing the new collection with the list it was built from.
            RegisterCollection(SubGroups, model.SubGroups);
        }
    }
}
