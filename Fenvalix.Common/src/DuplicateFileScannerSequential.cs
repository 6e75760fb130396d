/*
 * Groups every file under a root folder by file name, ignoring case, into lists of the directories
 * that hold that name. It returns only names seen at least minimumCount times, so a minimumCount
 * of 2 yields the duplicated names. GetExistingFiles prefixes the root for long paths and hands
 * ScanFolder one shared map and counters, which it passes by reference through its own recursion.
 * Each step checks CancellationPending and sets e.Cancel before returning; folders whose listing
 * throws are treated as empty.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;

public static class DuplicateFileScannerSequential
{
    public static Dictionary<string, List<string>>
        GetExistingFiles(string rootFolder, bool recurse, int minimumCount, BackgroundWorker worker, DoWorkEventArgs e)
    {
        rootFolder = NormalizeLongPath(rootFolder);
        // The processed count at which the next progress report is sent; ScanFolder raises it by
        // 5000 each time, so reports come at 5000, 10000 and so on.
        int fileCount = 5000; // file count for UI reporting intervals

        if (worker.CancellationPending)
        {
            e.Cancel = true;
            return new Dictionary<string, List<string>>();
        }

        var map = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
        int processed = 0;

        ScanFolder(rootFolder, recurse, map, worker, ref e, ref fileCount, ref processed);

        // The lists are copied, so the result shares none with the scan map; with a minimumCount
        // of 1 or less every name is kept.
        return map.Where(kvp => kvp.Value.Count >= minimumCount)
                  .ToDictionary(kvp => kvp.Key, kvp => kvp.Value.ToList());
    }

    static string NormalizeLongPath(string path)
    {
        if (path.StartsWith(@"\\?\UNC\")) { return path; }
        if (path.StartsWith(@"\\?\")) { return path; }
        // A UNC path keeps its server part after the UNC prefix, e.g. \\srv\share becomes
        // \\?\UNC\srv\share; the directories in the result carry the same prefix.
        if (path.StartsWith(@"\\")) { return @"\\?\UNC\" + path.Substring(2); }
        return @"\\?\" + path;
    }

    private static void ScanFolder(string folder, bool recurse, Dictionary<string, List<string>> map,
    BackgroundWorker worker, ref DoWorkEventArgs e, ref int totalFiles, ref int processed)
    {
        if (worker.CancellationPending)
        {
            e.Cancel = true;
            return;
        }

        IEnumerable<string> files = Enumerable.Empty<string>();
        try { files = Directory.EnumerateFiles(folder); } catch { }

        foreach (var file in files)
        {
            if (worker.CancellationPending)
            {
                e.Cancel = true;
                return;
            }

            string name = Path.GetFileName(file);
            string dir = Path.GetDirectoryName(file);

            if (!map.TryGetValue(name, out var list))
            {
                list = new List<string>();
                map[name] = list;
            }
            list.Add(dir);

            processed++;
            if (processed >= totalFiles)
            {
                // The value passed is the number of 5000-file blocks, not a percentage: 10000
                // files give 2.
                int percent = processed / 5000; // arbitrary scaling for UI progress
                worker.ReportProgress(percent, file);
                totalFiles += 5000;
            }
        }

        if (!recurse)
            return;

        if (worker.CancellationPending)
        {
            e.Cancel = true;
            return;
        }

        IEnumerable<string> subfolders = Enumerable.Empty<string>();
        try { subfolders = Directory.EnumerateDirectories(folder); } catch { }

        foreach (var sub in subfolders)
        {
            if (worker.CancellationPending)
            {
                e.Cancel = true;
                return;
            }
            ScanFolder(sub, recurse, map, worker, ref e, ref totalFiles, ref processed);
        }
    }
}
