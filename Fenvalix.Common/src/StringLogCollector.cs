using System.Collections.Generic;

namespace Fenvalix.Common
{
    /// <summary>Utility class to collect messages in batches before outputting them to the log as a group</summary>
    public sealed class StringLogCollector
    {
        /// <summary>
        /// Each list keeps messages in the order they were added; duplicates and null entries are
        /// kept as given.
        /// </summary>
        public List<string> Info { get; } = new List<string>();
        public List<string> Warnings { get; } = new List<string>();
        public List<string> Errors { get; } = new List<string>();

        public void LogInfo(string msg) { Info.Add(msg); }
        public void LogWarning(string msg) { Warnings.Add(msg); }
        public void LogError(string msg) { Errors.Add(msg); }

        /// <summary>Builds a basic overview of the collected information</summary>
        public override string ToString() =>
            $"INFO:\n{ string.Join("\n", Info) }\n\nWARNINGS:\n{ string.Join("\n", Warnings) }\n\nERRORS:\n{ string.Join("\n", Errors) }";
    }
}
