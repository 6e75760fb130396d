/*
 * Carries a single FullName string, which is null until the sender assigns it.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public class UpdateSubjectNameMessage
    {
        public string FullName { get; set; }
    }
}
