/*
 * A vTextMemo collection whose Add just returns the item newly added by the base collection.
 */
namespace BRIRENEX.vFormats
{
    class vCommaCollection : vTypeCollection<vTextMemo>
    {
        public override vTextMemo Add()
        {
            return base.Add();
        }
    }
}
