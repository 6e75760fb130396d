/*
 * Carries the database path to open, which is null when not set.
 */
namespace Fenvalix.Common
{
    public class OpenDBMessage
    {
        public string? DBPath { get; set; }
    }
}
