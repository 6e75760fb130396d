/*
 * Collects named string values and renders them in two ways. Text joins them as an escaped
 * key=value query, and Stream builds a request body: form-urlencoded when no stream part was
 * added, and multipart/form-data otherwise. Reading Stream also sets ContentType, so callers read
 * Stream first and ContentType after it, as BoxDrive.UploadContent does.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace BRIRENEX.Cloud.Base
{
    /// <summary>
    /// Named request values, given as a URL query / form text (Text) or as a request body
    /// (Stream): form-urlencoded, or multipart/form-data once a stream part is added.
    /// </summary>
    public class RequestParameters : Dictionary<string, string>
    {
        /// <summary>
        /// Each tuple holds the part name, file name, content stream and content type of one file
        /// part, in the order they were added.
        /// </summary>
        private readonly List<Tuple<string, string, Stream, string>> _streams = new List<Tuple<string, string, Stream, string>>();

        public string ContentType { get; set; }

        public string Text
        {
            // A null value becomes empty, so {a: "x y", b: null} gives "a=x%20y&b=".
            get { return string.Join("&", this.Select(p => Uri.EscapeDataString(p.Key) + "=" + Uri.EscapeDataString(p.Value ?? ""))); }
        }

        public void AddStream(string name, string fileName, Stream stream, string contentType)
        {
            _streams.Add(Tuple.Create(name, fileName, stream, contentType));
        }

        /// <summary>
        /// The body; for multipart content ContentType gets the boundary that separates the parts.
        /// </summary>
        public Stream Stream
        {
            get
            {
                var result = new MemoryStream();
                // Multipart is chosen when any stream part exists or ContentType already starts
                // with "multipart/". In that case the preset ContentType is replaced by one with a
                // fresh boundary.
                if (_streams.Count == 0 && (ContentType == null || !ContentType.StartsWith("multipart/")))
                {
                    byte[] text = Encoding.UTF8.GetBytes(Text);
                    result.Write(text, 0, text.Length);
                    // Keeps a ContentType the caller set, and otherwise uses form-urlencoded.
                    ContentType = ContentType ?? "application/x-www-form-urlencoded";
                }
                else
                {
                    // A new GUID is made on every read, so each read gives a different boundary
                    // and ContentType.
                    string boundary = "----------" + Guid.NewGuid().ToString("N");
                    ContentType = "multipart/form-data; boundary=" + boundary;
                    foreach (KeyValuePair<string, string> p in this)
                        Write(result, "--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + p.Key + "\"\r\n\r\n" + p.Value + "\r\n");
                    foreach (Tuple<string, string, Stream, string> s in _streams)
                    {
                        Write(result, "--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + s.Item1 + "\"; filename=\"" + s.Item2 +
                                      "\"\r\nContent-Type: " + s.Item4 + "\r\n\r\n");
                        // CopyTo reads from the part stream's current position and leaves it at
                        // the end. Reading Stream again therefore gives that part empty unless the
                        // stream is rewound.
                        s.Item3.CopyTo(result);
                        Write(result, "\r\n");
                    }
                    // The closing delimiter ends with "--".
                    Write(result, "--" + boundary + "--\r\n");
                }
                // Rewound so the caller reads the body from its first byte.
                result.Position = 0;
                return result;
            }
        }

        private static void Write(Stream stream, string text)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}
