/*
 * Declares the file-system queries a data provider must implement, plus a shared helper that
 * formats a byte count.
 */
using System.Collections.Generic;

namespace Fenvalix.MainApp
{
    public abstract class FileSystemDataProviderBase
    {

        public abstract string[] GetLogicalDrives();
        public abstract List<string> GetDirectories(string path);
        public abstract List<string> GetFiles(string path);
        public abstract string GetDirectoryName(string path);
        public abstract string GetFileName(string path);
        public abstract string GetFileSize(string path);

        internal string GetFileSize(long size)
        {
            // Sizes of 1024 or more are shown in whole kilobytes with grouped digits; for example,
            // 2500000 bytes becomes 2441 KB after integer division. Smaller sizes are shown in
            // bytes.
            if (size >= 1024)
                return string.Format("{0:### ### ###} KB", size / 1024);
            else
                return string.Format("{0} Bytes", size);
        }
    }
}
