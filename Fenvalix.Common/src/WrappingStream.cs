using System;
using System.IO;

namespace Fenvalix.Common
{
    /// <summary>
    /// Passes every call on to the stream it wraps; disposing it only lets go of that stream
    /// (which stays open), so a BitmapImage holding the wrapper does not keep the buffer alive.
    /// </summary>
    public class WrappingStream : Stream
    {
        private Stream _streamBase;

        public WrappingStream(Stream streamBase)
        {
            _streamBase = streamBase ?? throw new ArgumentNullException(nameof(streamBase));
        }

        private Stream Base
        {
            get { return _streamBase ?? throw new ObjectDisposedException(GetType().Name); }
        }

        public override bool CanRead { get { return _streamBase != null && _streamBase.CanRead; } }
        public override bool CanSeek { get { return _streamBase != null && _streamBase.CanSeek; } }
        public override bool CanWrite { get { return _streamBase != null && _streamBase.CanWrite; } }
        public override long Length { get { return Base.Length; } }
        public override long Position { get { return Base.Position; } set { Base.Position = value; } }
        public override void Flush() { Base.Flush(); }
        public override int Read(byte[] buffer, int offset, int count) { return Base.Read(buffer, offset, count); }
        public override long Seek(long offset, SeekOrigin origin) { return Base.Seek(offset, origin); }
        public override void SetLength(long value) { Base.SetLength(value); }
        public override void Write(byte[] buffer, int offset, int count) { Base.Write(buffer, offset, count); }

        protected override void Dispose(bool disposing)
        {
            _streamBase = null;
            base.Dispose(disposing);
        }
    }
}
