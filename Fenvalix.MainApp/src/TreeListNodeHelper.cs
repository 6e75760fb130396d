/*
 * Adds an extension method that follows ParentNode links from any tree-list node up to the top
 * one. A node with no parent is returned as it is, and calling the method on null throws.
 */
using DevExpress.Xpf.Grid;

namespace Fenvalix.MainApp
{
    public static class TreeListNodeHelper
    {
        public static TreeListNode RootNode(this TreeListNode childNode)
        {
            TreeListNode rootNode = childNode;
            while (rootNode.ParentNode != null)
            {
                rootNode = rootNode.ParentNode;
            }
            return rootNode;
        }
    }
}
