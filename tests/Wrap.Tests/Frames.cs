/*
 * Builds test frames: a start marker, a type byte and fields, a 16-bit checksum of those, then an
 * end marker.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Wrap.Tests
{
    /// <summary>Builds meter frames in the layout of meter-frames.md.</summary>
    static class Frames
    {
        public static byte[] Frame(byte type, params object[] fields)
        {
            List<byte> body = new List<byte> { type };
            foreach (object f in fields)
            {
                // Fields are encoded by runtime type in BitConverter's native byte order; strings
                // get no length prefix, and any other type must be a byte array or the cast
                // throws.
                if (f is byte b) body.Add(b);
                else if (f is float v) body.AddRange(BitConverter.GetBytes(v));
                else if (f is int i) body.AddRange(BitConverter.GetBytes(i));
                else if (f is ushort u) body.AddRange(BitConverter.GetBytes(u));
                else if (f is string s) body.AddRange(Encoding.ASCII.GetBytes(s));
                else body.AddRange((byte[])f);
            }
            // Sums type and field bytes, wrapping past 65535; e.g. bytes 0x01, 0x02 give checksum
            // 3.
            ushort sum = (ushort)body.Sum(x => x);
            return new byte[] { 0xA0 }.Concat(body).Concat(BitConverter.GetBytes(sum)).Concat(new byte[] { 0xA1 }).ToArray();
        }

        /// <summary>
        /// Returns the bytes unchanged, so Frame appends them raw.
        /// </summary>
        public static byte[] Bcd(params byte[] bcd) => bcd;

        public static readonly byte[] Canned = { 0xa0, 0x80, 0x12, 0x02, 0x3d, 0x8a, 0x8b, 0x44, 0x00, 0x00, 0xfa, 0x43, 0x20, 0x6f, 0x40, 0x20, 0x03, 0x24, 0x08, 0x22, 0x07, 0x53, 0x54, 0x01, 0x56, 0x05, 0xa1 };
    }
}
