/*
 * Carries a root media path string, which is null when not set.
 */
namespace Fenvalix.Common
{
    public class UpdateRootMediaPath
    {
        public string? RootMediaPath { get; set; }
    }
}
