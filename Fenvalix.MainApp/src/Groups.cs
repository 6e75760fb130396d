/*
 * An observable list of group descriptions that adds nothing to its base collection.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace Fenvalix.MainApp
{
    public class Groups : ObservableCollection<GroupDescription>
    {
        public Groups()
        {
        }
    }

}
