/*
 * Encodes a byte array as a CBOR byte string (major type 2): a length header followed by the
 * unchanged bytes.
 */
using System;
using System.Text;

namespace lantavel.selnozo.access.TransObjects.HealthCheck.Cbor
{
    public static class CborEncoder
    {
        public static byte[] encodeBytes(byte[] bytes)
        {
            byte[] header = new byte[] { 0x40 };

            // Null and empty input both give the single byte 0x40, an empty byte string.
            if (bytes == null || bytes.Length == 0)
                return header;

            // Lengths up to 23 fit in the header byte itself. Longer lengths use 0x58, 0x59 or
            // 0x5A followed by a 1-, 2- or 4-byte big-endian length: 30 bytes give 0x58 0x1E, and
            // 300 bytes give 0x59 0x01 0x2C.
            if (bytes.Length <= 23)
            {
                header = new byte[] { (byte)(0x40 + bytes.Length) };
            }
            else if (bytes.Length <= byte.MaxValue)
            {
                header = new byte[] { 0x58, (byte)bytes.Length };
            }
            else if (bytes.Length <= ushort.MaxValue)
            {
                byte[] len = BitConverter.GetBytes((ushort)bytes.Length);
                // BitConverter returns bytes in machine order, so on little-endian hosts they are
                // reversed to produce the big-endian order CBOR uses.
                if (BitConverter.IsLittleEndian)
                {
                    header = new byte[] { 0x59, len[1], len[0] };
                }
                else
                    header = new byte[] { 0x59, len[0], len[1] };
            }
            else if (bytes.Length <= uint.MaxValue)
            {
                byte[] len = BitConverter.GetBytes((uint)bytes.Length);
                if (BitConverter.IsLittleEndian)
                {
                    header = new byte[] { 0x5A, len[3], len[2], len[1], len[0] };
                }
                else
                    header = new byte[] { 0x5A, len[0], len[1], len[2], len[3] };
            }
            else
            {
                byte[] len = BitConverter.GetBytes((ulong)bytes.Length);
                if (BitConverter.IsLittleEndian)
                {
                    header = new byte[] { 0x5B, len[7], len[6], len[5], len[4], len[3], len[2], len[1], len[0] };
                }
                else
                    header = new byte[] { 0x5B, len[0], len[1], len[2], len[3], len[4], len[5], len[6], len[7] };
            }

            byte[] ret = new byte[header.Length + bytes.Length];
            Buffer.BlockCopy(header, 0, ret, 0, header.Length);
            Buffer.BlockCopy(bytes, 0, ret, header.Length, bytes.Length);
            return ret;
        }
    }
}
