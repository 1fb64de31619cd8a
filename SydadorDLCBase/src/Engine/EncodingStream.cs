/*
 * Percent-encodes every buffer written to it and passes the encoded bytes to the inner stream in a
 * single write per call, counting the raw bytes as it goes. Flush and Dispose flush the inner
 * stream but never close it. Dispose also traces the raw byte count. Reading, seeking and length
 * all throw, so only sequential writing works.
 */
using System;
using System.IO;
using Sydador.DLC.Base.Common;

namespace Sydador.DLC.Base.Engine
{
    /// <summary>
    /// Write-only stream that form-encodes (x-www-form-urlencoded) what is written to it and
    /// passes it on. '=' passes unchanged, so the "XMLData=" prefix stays the field's name;
    /// a form field ends its name at the first '=', so those of the XML stay in the value.
    /// The inner stream stays open.
    /// </summary>
    internal class EncodingStream : Stream
    {
        /// <summary>
        /// These bytes, with ASCII letters and digits, pass unchanged. A space becomes '+', and
        /// every other byte, including each byte of a multi-byte UTF-8 character, becomes %XX.
        /// </summary>
        private const string Unchanged = "-_.!*()=";
        private const string HexDigits = "0123456789ABCDEF";

        private readonly Stream _stream;
        private readonly TraceHelper _trace;
        /// <summary>
        /// Counts input bytes, not encoded ones, so the traced request size is the size before
        /// encoding.
        /// </summary>
        private long _written;

        public EncodingStream(Stream stream, TraceHelper trace)
        {
            _stream = stream;
            _trace = trace;
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            // Each input byte gives at most three output bytes, so count*3 is enough room. For
            // example, the bytes of "a b%" become "a+b%25".
            var encoded = new MemoryStream(count * 3);
            for (int i = offset; i < offset + count; i++)
            {
                byte b = buffer[i];
                if ((b >= 'a' && b <= 'z') || (b >= 'A' && b <= 'Z') || (b >= '0' && b <= '9') || Unchanged.IndexOf((char)b) >= 0)
                {
                    encoded.WriteByte(b);
                }
                else if (b == ' ')
                {
                    encoded.WriteByte((byte)'+');
                }
                else
                {
                    encoded.WriteByte((byte)'%');
                    // The high nibble goes first, then the low nibble. Byte 0xC3 gives 12, which
                    // is 'C', and 3, which is '3', so it is written as "%C3".
                    encoded.WriteByte((byte)HexDigits[b >> 4]);
                    encoded.WriteByte((byte)HexDigits[b & 15]);
                }
            }
            // GetBuffer can be longer than what was written, so Length bounds the copy.
            _stream.Write(encoded.GetBuffer(), 0, (int)encoded.Length);
            _written += count;
        }

        public override void Flush()
        {
            _stream.Flush();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The inner stream is flushed but left open for whoever owns it.
                _stream.Flush();
                _trace.Show("Request size: {0} bytes", _written);
            }
            base.Dispose(disposing);
        }

        public override bool CanRead { get { return false; } }
        public override bool CanSeek { get { return false; } }
        public override bool CanWrite { get { return true; } }
        public override long Length { get { throw new NotSupportedException(); } }
        public override long Position
        {
            get { throw new NotSupportedException(); }
            set { throw new NotSupportedException(); }
        }
        public override int Read(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }
        public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
        public override void SetLength(long value) { throw new NotSupportedException(); }
    }
}
