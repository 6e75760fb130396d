// Stands in for DevExpress.Compression (not served here): hands on to System.IO.Compression, so archives are real zip files.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Z = System.IO.Compression;

namespace DevExpress.Compression
{
    public enum AllowFileOverwriteMode { Custom, Allow, Forbidden }

    public class ProgressEventArgs : EventArgs
    {
        public ProgressEventArgs(double progress) { Progress = progress; }
        public double Progress { get; }
        public bool CanContinue { get; set; } = true;
    }

    public class ErrorEventArgs : EventArgs
    {
        readonly Exception exception;
        public ErrorEventArgs(Exception exception, string itemName) { this.exception = exception; ItemName = itemName; }
        public string ItemName { get; }
        public bool CanContinue { get; set; } = true;
        public Exception GetException() => exception;
    }

    public delegate void ProgressEventHandler(object sender, ProgressEventArgs args);
    public delegate void ErrorEventHandler(object sender, ErrorEventArgs args);

    public class ZipItem
    {
        readonly string archivePath;
        readonly Encoding encoding;
        internal ZipItem(string archivePath, Encoding encoding, string name) { this.archivePath = archivePath; this.encoding = encoding; Name = name; }
        public string Name { get; }

        public void Extract(string path, AllowFileOverwriteMode mode)
        {
            string target = Path.Combine(path, Name.TrimStart('/'));
            if (File.Exists(target) && mode == AllowFileOverwriteMode.Forbidden) return;
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            using (var z = new Z.ZipArchive(File.OpenRead(archivePath), Z.ZipArchiveMode.Read, false, encoding))
            using (var src = z.GetEntry(Name).Open())
            using (var dst = File.Create(target))
                src.CopyTo(dst);
        }
    }

    public class ZipArchive : IDisposable, IEnumerable<ZipItem>
    {
        readonly List<KeyValuePair<string, string>> files = new List<KeyValuePair<string, string>>();
        readonly List<ZipItem> items = new List<ZipItem>();
        public ZipArchive(bool allowZip64 = true) { }
        public event ProgressEventHandler Progress;
        public event ErrorEventHandler Error;

        public void AddFile(string fileName, string relativePath) =>
            files.Add(new KeyValuePair<string, string>(fileName, (relativePath.Trim('/', '\\') + "/" + Path.GetFileName(fileName)).TrimStart('/')));

        public void Save(string fileName)
        {
            long total = 0, done = 0;
            foreach (var f in files) total += new FileInfo(f.Key).Length;
            using (var z = new Z.ZipArchive(File.Create(fileName), Z.ZipArchiveMode.Create))
                foreach (var f in files)
                {
                    try
                    {
                        using (var src = File.OpenRead(f.Key))
                        using (var dst = z.CreateEntry(f.Value).Open())
                        {
                            var buf = new byte[81920];
                            int n;
                            while ((n = src.Read(buf, 0, buf.Length)) > 0)
                            {
                                dst.Write(buf, 0, n);
                                done += n;
                                var a = new ProgressEventArgs(total == 0 ? 1 : (double)done / total);
                                Progress?.Invoke(this, a);
                                if (!a.CanContinue) return;
                            }
                        }
                    }
                    catch (Exception e) when (Error != null)
                    {
                        var a = new ErrorEventArgs(e, f.Value);
                        Error(this, a);
                        if (!a.CanContinue) return;
                    }
                }
        }

        public static ZipArchive Read(string fileName) => Read(fileName, Encoding.UTF8, false);
        public static ZipArchive Read(string fileName, Encoding encoding, bool allowZip64)
        {
            var r = new ZipArchive();
            using (var z = new Z.ZipArchive(File.OpenRead(fileName), Z.ZipArchiveMode.Read, false, encoding))
                foreach (var e in z.Entries) r.items.Add(new ZipItem(fileName, encoding, e.FullName));
            return r;
        }

        public IEnumerator<ZipItem> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public void Dispose() { }
    }
}
