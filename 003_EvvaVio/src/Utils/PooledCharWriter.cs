using System;
using System.Buffers;
using System.IO;
using System.Text;

namespace EvvaVio.Utils
{
    /// <summary>
    /// A custom implementation of <see cref="TextWriter"/> that has been
    /// optimized to work with pooled memory.
    /// </summary>
    public sealed class PooledCharWriter : TextWriter
    {
        private readonly ArrayPool<char> _pool = ArrayPool<char>.Shared;

        private char[] _buffer;
        private int _pos;

        /// <inheritdoc />
        public override Encoding Encoding => Encoding.UTF8;

        /// <summary>
        /// Gets the underlying buffer containing the data written to the writer.
        /// Use <see cref="Length"/> to determine how much of the buffer is valid.
        /// </summary>
        public char[] Buffer => _buffer;

        /// <summary>
        /// Gets the amount of data has been written to the writer.
        /// </summary>
        public int Length => _pos;

        public PooledCharWriter(int size = 4 * 1024)
        {
            _buffer = _pool.Rent(size);
        }

        /// <inheritdoc />
        public override void Write(char value)
        {
            // Single-char writes grow only when the buffer is exactly full.
            if (_pos == _buffer.Length)
            {
                Grow();
            }
            _buffer[_pos++] = value;
        }

        /// <inheritdoc />
        public override void Write(char[] buffer, int index, int count)
        {
            Ensure(count);
            // BlockCopy works in bytes, so char offsets and counts are scaled by sizeof(char);
            // e.g. 10 chars copy 20 bytes.
            System.Buffer.BlockCopy(buffer, index * sizeof(char), _buffer, _pos * sizeof(char), count * sizeof(char));
            _pos += count;
        }

        private void Ensure(int needed)
        {
            // Doubles repeatedly until the write fits; 4096 chars with 10000 needed grows to 8192,
            // then 16384.
            while (_pos + needed > _buffer.Length)
            {
                Grow();
            }
        }

        private void Grow()
        {
            // Rent may return a larger array than asked, so capacity can exceed the doubled size.
            var next = _pool.Rent(_buffer.Length * 2);
            System.Buffer.BlockCopy(_buffer, 0, next, 0, _pos * sizeof(char));
            // The old array goes back to the shared pool uncleared, so its contents may be seen by
            // the next renter.
            _pool.Return(_buffer, clearArray: false);
            _buffer = next;
        }

        protected override void Dispose(bool disposing)
        {
            // The null check makes a second Dispose skip returning the same array twice.
            if (_buffer != null)
            {
                _pool.Return(_buffer, clearArray: false);
            }
            _buffer = null;

            base.Dispose(disposing);
        }
    }
}
